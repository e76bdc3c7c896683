' Supplies Gauss points and weights on the reference square from -1 to 1 in r and s, and evaluates
' four-node bilinear shape functions and their r and s derivatives at one point. A caller fills a
' point table with FillIntegrationPointData, then passes that table as Points with Ipt from 1 to
' Iset. All arrays are indexed from 1, so they must be sized to match.
Option Strict Off
Option Explicit On

Module FiniteElementMath2
Public Sub FillIntegrationPointData(ByRef L As Double(,), _
                            ByRef H As Double(), _
                            ByRef Iset As Integer)
'   Gauss integration points and weights of a quadrilateral.

    Dim a As Double
    Dim b As Double

    ' An Iset other than 1, 4 or 9 leaves L and H unchanged; L holds r in column 1 and s in column
    ' 2.
    Select Case Iset
    
    Case 1 '   one-point scheme

        L(1, 1) = 0.0
        L(1, 2) = 0.0
    
        ' Weight 4 is the area of the reference square, and each scheme's weights sum to 4.
        H(1) = 4    

    Case 4 '   four-point scheme
        
        a = 1.0 / System.Math.Sqrt(3.0)
        
        L(1, 1) = -a
        L(1, 2) = -a
        L(2, 1) = a
        L(2, 2) = -a
        L(3, 1) = a
        L(3, 2) = a
        L(4, 1) = -a
        L(4, 2) = a
    
        H(1) = 1.0
        H(2) = 1.0
        H(3) = 1.0
        H(4) = 1.0

    Case 9 '   nine-point scheme

        b = System.Math.Sqrt(0.6)
        
        L(1, 1) = -b
        L(1, 2) = -b
        L(2, 1) = b
        L(2, 2) = -b
        L(3, 1) = b
        L(3, 2) = b
        L(4, 1) = -b
        L(4, 2) = b
        L(5, 1) = 0.0
        L(5, 2) = -b
        L(6, 1) = b
        L(6, 2) = 0.0
        L(7, 1) = 0.0
        L(7, 2) = b
        L(8, 1) = -b
        L(8, 2) = 0.0
        L(9, 1) = 0.0
        L(9, 2) = 0.0

        ' These are products of the one-dimensional weights 5/9 and 8/9: corners get 25/81, edge
        ' midpoints 40/81 and the centre 64/81, totalling 4.
        H(1) = 0.30864197530864196
        H(2) = 0.30864197530864196
        H(3) = 0.30864197530864196
        H(4) = 0.30864197530864196
        H(5) = 0.49382716049382713
        H(6) = 0.49382716049382713
        H(7) = 0.49382716049382713
        H(8) = 0.49382716049382713
        H(9) = 0.7901234567901234

    End Select
    End Sub
Public Sub ComputeElementJacobian(ByRef L As Double(,), _
                            ByRef Shape As Double(), _
                            ByRef Points As Double(,), _
                            ByRef Ipt As Integer)
'   Bilinear shape functions and their derivatives at an integration point.

    Dim r As Double
    Dim s As Double
    Dim rm As Double
    Dim rp As Double
    Dim sm As Double
    Dim sp As Double

    r = Points(Ipt, 1)
    s = Points(Ipt, 2)

    ' Row 1 of L gets the r-derivatives and row 2 the s-derivatives, with nodes ordered (-1,-1),
    ' (1,-1), (1,1), (-1,1).
    sm = 0.25 * (1.0 - s)
    sp = 0.25 * (1.0 + s)
    rm = 0.25 * (1.0 - r)
    rp = 0.25 * (1.0 + r)

    ' At r = s = 0 every factor is 0.25, so each shape value is 0.25 and they sum to 1.
    Shape(1) = 4.0 * rm * sm
    Shape(2) = 4.0 * rp * sm
    Shape(3) = 4.0 * rp * sp
    Shape(4) = 4.0 * rm * sp

    L(1, 1) = -sm
    L(1, 2) = sm
    L(1, 3) = sp
    L(1, 4) = -sp
    L(2, 1) = -rm
    L(2, 2) = -rp
    L(2, 3) = rp
    L(2, 4) = rm
    
    End Sub
End Module
