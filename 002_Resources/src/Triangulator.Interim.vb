' Interim declarations of the mesh-generation builders that issue 4 writes, so that 002_Resources
' compiles meanwhile. Each throws NotImplementedException; issue 4 replaces this file.
Partial Friend Class Triangulator

    Public Sub FindEndpoints(ByRef count As Integer, ByRef xs() As Double, ByVal xOffset As Integer, ByRef ys() As Double, ByVal yOffset As Integer, ByRef i1 As Integer, ByRef i2 As Integer, ByRef diamSq As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub FindExtremePair(ByRef count As Integer, ByRef xs() As Double, ByVal xOffset As Integer, ByRef ys() As Double, ByVal yOffset As Integer, ByRef i1 As Integer, ByRef i2 As Integer, ByRef diamSq As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub LookupEdge(ByRef a As Integer, ByRef b As Integer, ByRef value As Integer, ByRef n As Integer, ByRef tableSize As Integer, ByRef capacity As Integer, ByRef freeHead As Integer, ByRef last As Integer, ByRef heads() As Integer, ByRef entries(,) As Integer, ByRef match As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub InitializeBoundary(ByRef nhole As Integer, ByRef nvbc() As Integer, ByRef vcl(,) As Double, ByRef maxhv As Integer, ByRef maxpv As Integer, ByRef maxho As Integer, ByRef nvc As Integer, ByRef npolg As Integer, ByRef nvert As Integer, ByRef nhola As Integer, ByRef regnum() As Integer, ByRef hvl() As Integer, ByRef pvl(,) As Integer, ByRef iang() As Double, ByRef holv() As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub GenerateFromBoundary(ByRef nvc As Integer, ByRef vcl(,) As Double, ByRef capacity As Integer, ByRef ncur As Integer, ByRef nvbc() As Integer, ByRef icur() As Integer, ByRef ivrt() As Integer, ByRef maxhv As Integer, ByRef maxpv As Integer, ByRef maxho As Integer, ByRef npolg As Integer, ByRef nvert As Integer, ByRef nhole As Integer, ByRef nhola As Integer, ByRef regnum() As Integer, ByRef hvl() As Integer, ByRef pvl(,) As Integer, ByRef iang() As Double, ByRef holv() As Integer, ByRef tableSize As Integer, ByRef edgeCount As Integer, ByRef heads() As Integer, ByRef entries(,) As Integer, ByRef work() As Integer, ByRef errorValue As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub BuildInitialMesh(ByRef hflag As Boolean, ByRef nvc As Integer, ByRef npolg As Integer, ByRef maxwk As Integer, ByRef vcl(,) As Double, ByRef hvl() As Integer, ByRef pvl(,) As Integer, ByRef iang() As Double, ByRef ivrt() As Integer, ByVal ivrtOff As Integer, ByRef xivrt() As Integer, ByVal xivrtOff As Integer, ByRef widsq() As Double, ByVal widsqOff As Integer, ByRef edgval() As Double, ByVal edgvalOff As Integer, ByRef vrtval() As Double, ByVal vrtvalOff As Integer, ByRef area() As Double, ByRef wk() As Double, ByVal wkOff As Integer)
        Throw New NotImplementedException()
    End Sub

End Class
