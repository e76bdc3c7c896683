''' <summary>
''' The 4-node quad counterparts of TriangulationIndexer.CountNeighbors and FillNeighbors. Both
''' diagonals (1-3, 2-4) are node pairs of every element; a side (1-2, 2-3, 3-4, 4-1) is added only
''' by the element that owns it: no neighbour across it (negative entry) or the lower number.
''' </summary>
Module QuadIndexer

    Public Sub CountNeighbors(ByRef nv As Integer, ByRef nt As Integer, ByRef ibenb As Integer(,), ByRef ibvbet As Integer(,), ByRef ibbe As Integer, ByRef ibfn As Integer())
        Dim i1, i2, i3, i4, ien, ir, it As Integer
        Dim idx = New Integer(nv) {}

        ibbe = 0
        For ir = 1 To nv
            ibfn(ir) = 0
        Next

        For it = 1 To nt
            i1 = ibenb(1, it)
            i2 = ibenb(2, it)
            i3 = ibenb(3, it)
            i4 = ibenb(4, it)

            ' The same pairs, in the same order, as the writes in FillNeighbors.
            ibfn(i1) = ibfn(i1) + 1
            ibfn(i3) = ibfn(i3) + 1
            ibfn(i2) = ibfn(i2) + 1
            ibfn(i4) = ibfn(i4) + 1

            ien = ibvbet(1, it)
            If ien < 0 Or it < ien Then
                ibfn(i1) = ibfn(i1) + 1
                ibfn(i2) = ibfn(i2) + 1
            End If
            ien = ibvbet(2, it)
            If ien < 0 Or it < ien Then
                ibfn(i2) = ibfn(i2) + 1
                ibfn(i3) = ibfn(i3) + 1
            End If
            ien = ibvbet(3, it)
            If ien < 0 Or it < ien Then
                ibfn(i3) = ibfn(i3) + 1
                ibfn(i4) = ibfn(i4) + 1
            End If
            ien = ibvbet(4, it)
            If ien < 0 Or it < ien Then
                ibfn(i4) = ibfn(i4) + 1
                ibfn(i1) = ibfn(i1) + 1
            End If
        Next

        ' Counts shifted up one slot and summed from 1 give the start of each node's row.
        For ir = 1 To nv
            idx(ir) = ibfn(ir)
        Next
        For ir = 2 To nv + 1
            ibfn(ir) = idx(ir - 1)
        Next
        ibfn(1) = 1
        For ir = 2 To nv + 1
            ibfn(ir) = ibfn(ir - 1) + ibfn(ir)
        Next
        ibbe = ibfn(nv + 1) - 1
    End Sub

    Public Sub FillNeighbors(ByRef nv As Integer, ByRef nt As Integer, ByRef ibenb As Integer(,), ByRef ibvbet As Integer(,), ByRef ibbe As Integer, ByRef ibfn As Integer(), ByRef ibadj As Integer())
        Dim i1, i2, i3, i4, ien, ir, it As Integer
        ' ipos holds the next free slot of each node's row.
        Dim ipos = New Integer(nv) {}

        For ir = 1 To ibbe
            ibadj(ir) = -1
        Next
        For ir = 1 To nv
            ipos(ir) = ibfn(ir)
        Next

        For it = 1 To nt
            i1 = ibenb(1, it)
            i2 = ibenb(2, it)
            i3 = ibenb(3, it)
            i4 = ibenb(4, it)

            ibadj(ipos(i1)) = i3
            ipos(i1) = ipos(i1) + 1
            ibadj(ipos(i3)) = i1
            ipos(i3) = ipos(i3) + 1
            ibadj(ipos(i2)) = i4
            ipos(i2) = ipos(i2) + 1
            ibadj(ipos(i4)) = i2
            ipos(i4) = ipos(i4) + 1

            ien = ibvbet(1, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i1)) = i2
                ipos(i1) = ipos(i1) + 1
                ibadj(ipos(i2)) = i1
                ipos(i2) = ipos(i2) + 1
            End If
            ien = ibvbet(2, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i2)) = i3
                ipos(i2) = ipos(i2) + 1
                ibadj(ipos(i3)) = i2
                ipos(i3) = ipos(i3) + 1
            End If
            ien = ibvbet(3, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i3)) = i4
                ipos(i3) = ipos(i3) + 1
                ibadj(ipos(i4)) = i3
                ipos(i4) = ipos(i4) + 1
            End If
            ien = ibvbet(4, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i4)) = i1
                ipos(i4) = ipos(i4) + 1
                ibadj(ipos(i1)) = i4
                ipos(i1) = ipos(i1) + 1
            End If
        Next
    End Sub

End Module
