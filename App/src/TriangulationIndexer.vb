''' <summary>
''' Builds vertex connectivity for a triangulated mesh in three passes that share arrays through
''' ByRef arguments. BuildEdgeTable pairs matching triangle sides to fill ibvbet with the triangle
''' across each side, or -1 on the boundary. CountNeighbors then counts each vertex's links and
''' turns ibfn into 1-based start offsets, with the total in ibbe, and FillNeighbors writes the
''' links into ibadj at those offsets. The passes must run in that order on the same ibenb and
''' ibvbet, and ibadj must hold at least ibbe entries. The second module repeats the scheme for
''' six-node elements, linking every pair of an element's nodes.
''' </summary>
Module TriangulationIndexer

    ' ----------------------------------------------------------CountNeighbors

    Public Sub CountNeighbors(ByRef nv As Integer, ByRef nt As Integer,
                              ByRef ibenb As Integer(,),
                              ByRef ibvbet As Integer(,),
                              ByRef ibbe As Integer,
                              ByRef ibfn As Integer())

        Dim i1, i2, i3, ien, ir, it As Integer

        ' idx has upper bound nv, but ibfn is read and written up to index nv+1, so callers must
        ' give ibfn an upper bound of at least nv+1.
        Dim idx = New Integer(nv) {}

        ibbe = 0
        ' Counts accumulate into ibfn, so it is cleared first and earlier contents do not leak
        ' into the offsets.
        For ir = 1 To nv
            ibfn(ir) = 0
        Next

        ' Side k of triangle it joins its vertices 1-2, 2-3 and 3-1 for k = 1, 2, 3, matching the
        ' side numbers BuildEdgeTable stores in ibvbet.
        For it = 1 To nt

            i1 = ibenb(1, it)
            i2 = ibenb(2, it)
            i3 = ibenb(3, it)

            ien = ibvbet(1, it)
            ' A side is counted once. On the boundary (ien = -1) its only triangle counts it; when
            ' shared, only the lower-numbered triangle does, so triangles 4 and 9 sharing a side
            ' add one link to each endpoint only while it = 4.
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
                ibfn(i1) = ibfn(i1) + 1
                ibfn(i3) = ibfn(i3) + 1
            End If
        Next

        ' Shifts the counts up one slot so the prefix sum below yields start offsets rather than
        ' end offsets; idx holds a copy because shifting in place would overwrite counts still to
        ' be read.
        For ir = 1 To nv
            idx(ir) = ibfn(ir)
        Next
        For ir = 2 To nv + 1
            ibfn(ir) = idx(ir - 1)
        Next

        ' Example: one isolated triangle with nv = 3 has counts 2, 2, 2; after the shift and
        ' prefix sum ibfn(1..4) = 1, 3, 5, 7, so vertex r's neighbours occupy ibadj(ibfn(r)) to
        ' ibadj(ibfn(r+1)-1).
        ibfn(1) = 1
        For ir = 2 To nv + 1
            ibfn(ir) = ibfn(ir - 1) + ibfn(ir)
        Next

        ' ibbe is the total number of directed links, 6 in that example, since each kept edge
        ' contributes one entry at each endpoint.
        ibbe = ibfn(nv + 1) - 1

    End Sub

    ' ----------------------------------------------------------FillNeighbors

    Public Sub FillNeighbors(ByRef nv As Integer, ByRef nt As Integer,
                             ByRef ibenb As Integer(,),
                             ByRef ibvbet As Integer(,),
                             ByRef ibbe As Integer,
                             ByRef ibfn As Integer(),
                             ByRef ibadj As Integer())

        Dim i1, i2, i3, ien, ir, it As Integer

        ' ipos is a per-vertex write cursor starting at the offsets from CountNeighbors; if ibenb
        ' and ibvbet are unchanged since then, ipos(r) ends at ibfn(r+1).
        Dim ipos = New Integer(nv) {}

        ' Pre-fills every slot with -1 so any slot the loop does not reach stays recognisable.
        For ir = 1 To ibbe
            ibadj(ir) = -1
        Next
        For ir = 1 To nv
            ipos(ir) = ibfn(ir)
        Next

        ' The visiting order and the ien test must stay identical to CountNeighbors, because each
        ' write consumes a slot counted there and an extra write would spill into the next
        ' vertex's segment.
        For it = 1 To nt

            i1 = ibenb(1, it)
            i2 = ibenb(2, it)
            i3 = ibenb(3, it)

            ien = ibvbet(1, it)
            If ien < 0 Or it < ien Then
                ' Each kept side writes both directions, so a vertex's list holds each neighbour
                ' once per distinct edge.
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
                ibadj(ipos(i1)) = i3
                ipos(i1) = ipos(i1) + 1
                ibadj(ipos(i3)) = i1
                ipos(i3) = ipos(i3) + 1
            End If
        Next

    End Sub

    ' ----------------------------------------------------------BuildEdgeTable

    Public Sub BuildEdgeTable(ByRef nt As Integer, ByRef ibenb As Integer(,), ByRef ibvbet As Integer(,))

        Dim nx1 As Integer
        Dim nx2 As Integer
        Dim iv1 As Integer
        Dim iv2 As Integer
        Dim iv3 As Integer
        Dim itc As Integer
        Dim itr As Integer
        Dim it As Integer
        Dim ix As Integer
        Dim iwork As Integer(,)
        ' One row per triangle side, row 3*(itc-1)+k for side k, holding the lower vertex, higher
        ' vertex, side number and triangle in columns 1 to 4.
        iwork = New Integer(3 * nt, 4) {}

        For itc = 1 To nt
            iv1 = ibenb(1, itc)
            iv2 = ibenb(2, itc)
            iv3 = ibenb(3, itc)

            ' .... store triangle side 1
            If iv1 < iv2 Then
                ' Storing endpoints as (min, max) gives the same side identical keys from both
                ' triangles; side 5-2 of one triangle and side 2-5 of its neighbour both become
                ' (2, 5).
                iwork(3 * (itc - 1) + 1, 1) = iv1
                iwork(3 * (itc - 1) + 1, 2) = iv2
                iwork(3 * (itc - 1) + 1, 3) = 1
                iwork(3 * (itc - 1) + 1, 4) = itc
            Else
                iwork(3 * (itc - 1) + 1, 1) = iv2
                iwork(3 * (itc - 1) + 1, 2) = iv1
                iwork(3 * (itc - 1) + 1, 3) = 1
                iwork(3 * (itc - 1) + 1, 4) = itc
            End If
            ' .... store triangle side 2
            If iv2 < iv3 Then
                iwork(3 * (itc - 1) + 2, 1) = iv2
                iwork(3 * (itc - 1) + 2, 2) = iv3
                iwork(3 * (itc - 1) + 2, 3) = 2
                iwork(3 * (itc - 1) + 2, 4) = itc
            Else
                iwork(3 * (itc - 1) + 2, 1) = iv3
                iwork(3 * (itc - 1) + 2, 2) = iv2
                iwork(3 * (itc - 1) + 2, 3) = 2
                iwork(3 * (itc - 1) + 2, 4) = itc
            End If
            ' .... store triangle side 3
            If iv3 < iv1 Then
                iwork(3 * (itc - 1) + 3, 1) = iv3
                iwork(3 * (itc - 1) + 3, 2) = iv1
                iwork(3 * (itc - 1) + 3, 3) = 3
                iwork(3 * (itc - 1) + 3, 4) = itc
            Else
                iwork(3 * (itc - 1) + 3, 1) = iv1
                iwork(3 * (itc - 1) + 3, 2) = iv3
                iwork(3 * (itc - 1) + 3, 3) = 3
                iwork(3 * (itc - 1) + 3, 4) = itc
            End If
        Next

        ' Set neighbours

        SortRows(3 * nt, 4, iwork)

        ' Every side starts as boundary (-1); only sides found twice below receive a neighbour.
        For itr = 1 To 3
            For it = 1 To nt
                ibvbet(itr, it) = -1
            Next
        Next

        ' The pairing pass expects rows with equal first two columns to be adjacent after
        ' SortRows; stopping at 3*nt - 1 keeps it+1 within the filled rows.
        it = 1

        While it < 3 * nt

            ' A matching pair links both triangles: each records the other in the slot for its own
            ' side number, which can differ between the two, and both rows are consumed.
            If iwork(it, 1) = iwork(it + 1, 1) And iwork(it, 2) = iwork(it + 1, 2) Then

                ix = iwork(it, 3)
                itc = iwork(it, 4)
                nx2 = iwork(it + 1, 3)
                nx1 = iwork(it + 1, 4)
                ibvbet(ix, itc) = nx1
                ibvbet(nx2, nx1) = itc
                it = it + 2
            Else
                ' An unmatched row is a boundary side, so its ibvbet slot keeps -1.
                it = it + 1
            End If
        End While

    End Sub

    ' Control-flow key of ComputeIntegral's dispatch (see ControlFlowKeys.vb).
    Public Function GetStateKey(ByVal site As Integer) As Integer
        ' Returns -3 only for site 134; any other site reaches End Function without a Return and
        ' yields Integer's default value 0.
        If site = 134 Then Return -3
    End Function

End Module

''' <summary>
''' Same count-then-fill scheme as the first module, but each element has six nodes in ibenb and all
''' 15 node pairs of an element become links.
''' </summary>
Module TriangulationIndexerVariant

    ' ----------------------------------------------------------CountEdgeIncidence

    Public Sub CountEdgeIncidence(ByRef nv As Integer, ByRef nt As Integer,
                                  ByRef ibenb As Integer(,),
                                  ByRef ibvbet As Integer(,),
                                  ByRef ibbe As Integer,
                                  ByRef ibfn As Integer())

        Dim i1, i2, i3, i4, i5, i6, ien, ir, it As Integer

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
            i5 = ibenb(5, it)
            i6 = ibenb(6, it)

            ' These six pairs, (3,4), (1,5), (4,5), (2,6), (4,6) and (5,6), belong to no side
            ' test, so each element always adds them regardless of ibvbet.
            ibfn(i3) = ibfn(i3) + 1
            ibfn(i4) = ibfn(i4) + 1
            ibfn(i1) = ibfn(i1) + 1
            ibfn(i5) = ibfn(i5) + 1
            ibfn(i4) = ibfn(i4) + 1
            ibfn(i5) = ibfn(i5) + 1
            ibfn(i2) = ibfn(i2) + 1
            ibfn(i6) = ibfn(i6) + 1
            ibfn(i4) = ibfn(i4) + 1
            ibfn(i6) = ibfn(i6) + 1
            ibfn(i5) = ibfn(i5) + 1
            ibfn(i6) = ibfn(i6) + 1

            ' Side 1 carries nodes 1, 2 and 4, side 2 nodes 2, 3 and 5, and side 3 nodes 1, 3 and
            ' 6; the three pairs on a side follow the same once-per-shared-side rule as
            ' CountNeighbors.
            ien = ibvbet(1, it)
            If ien < 0 Or it < ien Then
                ibfn(i1) = ibfn(i1) + 1
                ibfn(i2) = ibfn(i2) + 1
                ibfn(i1) = ibfn(i1) + 1
                ibfn(i4) = ibfn(i4) + 1
                ibfn(i2) = ibfn(i2) + 1
                ibfn(i4) = ibfn(i4) + 1
            End If

            ien = ibvbet(2, it)
            If ien < 0 Or it < ien Then
                ibfn(i2) = ibfn(i2) + 1
                ibfn(i3) = ibfn(i3) + 1
                ibfn(i2) = ibfn(i2) + 1
                ibfn(i5) = ibfn(i5) + 1
                ibfn(i3) = ibfn(i3) + 1
                ibfn(i5) = ibfn(i5) + 1
            End If

            ien = ibvbet(3, it)
            If ien < 0 Or it < ien Then
                ibfn(i1) = ibfn(i1) + 1
                ibfn(i3) = ibfn(i3) + 1
                ibfn(i1) = ibfn(i1) + 1
                ibfn(i6) = ibfn(i6) + 1
                ibfn(i3) = ibfn(i3) + 1
                ibfn(i6) = ibfn(i6) + 1
            End If
        Next

        ' Example: a single boundary element with nodes 1 to 6 gives every node 5 links, so
        ' ibfn(1..7) = 1, 6, 11, 16, 21, 26, 31 and ibbe = 30.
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

    ' ----------------------------------------------------------FillEdgeAdjacency

    Public Sub FillEdgeAdjacency(ByRef nv As Integer, ByRef nt As Integer,
                                 ByRef ibenb As Integer(,),
                                 ByRef ibvbet As Integer(,),
                                 ByRef ibbe As Integer,
                                 ByRef ibfn As Integer(),
                                 ByRef ibadj As Integer())

        Dim i1, i2, i3, i4, i5, i6, ien, ir, it As Integer

        ' Per-node write cursor, starting at the offsets CountEdgeIncidence left in ibfn.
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
            i5 = ibenb(5, it)
            i6 = ibenb(6, it)

            ' These twelve writes mirror the twelve unconditional increments in CountEdgeIncidence
            ' pair for pair; changing one without the other lets writes overrun into a
            ' neighbouring node's segment.
            ibadj(ipos(i3)) = i4
            ipos(i3) = ipos(i3) + 1
            ibadj(ipos(i4)) = i3
            ipos(i4) = ipos(i4) + 1
            ibadj(ipos(i1)) = i5
            ipos(i1) = ipos(i1) + 1
            ibadj(ipos(i5)) = i1
            ipos(i5) = ipos(i5) + 1
            ibadj(ipos(i4)) = i5
            ipos(i4) = ipos(i4) + 1
            ibadj(ipos(i5)) = i4
            ipos(i5) = ipos(i5) + 1
            ibadj(ipos(i2)) = i6
            ipos(i2) = ipos(i2) + 1
            ibadj(ipos(i6)) = i2
            ipos(i6) = ipos(i6) + 1
            ibadj(ipos(i4)) = i6
            ipos(i4) = ipos(i4) + 1
            ibadj(ipos(i6)) = i4
            ipos(i6) = ipos(i6) + 1
            ibadj(ipos(i5)) = i6
            ipos(i5) = ipos(i5) + 1
            ibadj(ipos(i6)) = i5
            ipos(i6) = ipos(i6) + 1

            ' The ien test and the three pairs written for each side must match the increments in
            ' CountEdgeIncidence exactly, or the cursors drift from the counted offsets.
            ien = ibvbet(1, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i1)) = i2
                ipos(i1) = ipos(i1) + 1
                ibadj(ipos(i2)) = i1
                ipos(i2) = ipos(i2) + 1
                ibadj(ipos(i1)) = i4
                ipos(i1) = ipos(i1) + 1
                ibadj(ipos(i4)) = i1
                ipos(i4) = ipos(i4) + 1
                ibadj(ipos(i2)) = i4
                ipos(i2) = ipos(i2) + 1
                ibadj(ipos(i4)) = i2
                ipos(i4) = ipos(i4) + 1
            End If

            ien = ibvbet(2, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i2)) = i3
                ipos(i2) = ipos(i2) + 1
                ibadj(ipos(i3)) = i2
                ipos(i3) = ipos(i3) + 1
                ibadj(ipos(i2)) = i5
                ipos(i2) = ipos(i2) + 1
                ibadj(ipos(i5)) = i2
                ipos(i5) = ipos(i5) + 1
                ibadj(ipos(i3)) = i5
                ipos(i3) = ipos(i3) + 1
                ibadj(ipos(i5)) = i3
                ipos(i5) = ipos(i5) + 1
            End If

            ien = ibvbet(3, it)
            If ien < 0 Or it < ien Then
                ibadj(ipos(i1)) = i3
                ipos(i1) = ipos(i1) + 1
                ibadj(ipos(i3)) = i1
                ipos(i3) = ipos(i3) + 1
                ibadj(ipos(i1)) = i6
                ipos(i1) = ipos(i1) + 1
                ibadj(ipos(i6)) = i1
                ipos(i6) = ipos(i6) + 1
                ibadj(ipos(i3)) = i6
                ipos(i3) = ipos(i3) + 1
                ibadj(ipos(i6)) = i3
                ipos(i6) = ipos(i6) + 1
            End If
        Next

    End Sub

    ' ----------------------------------------------------------BuildEdgeTableAlt

    Public Sub BuildEdgeTableAlt(ByRef nt As Integer, ByRef ibenb As Integer(,), ByRef ibvbet As Integer(,))

        Dim nx1 As Integer
        Dim nx2 As Integer
        Dim iv1 As Integer
        Dim iv2 As Integer
        Dim iv3 As Integer
        Dim itc As Integer
        Dim itr As Integer
        Dim it As Integer
        Dim ix As Integer
        Dim iwork As Integer(,)
        ' Only rows 1 to 3 of ibenb are read, so for six-node elements the side keys and side
        ' numbers come from nodes 1, 2 and 3, matching the side tests in CountEdgeIncidence and
        ' FillEdgeAdjacency.
        iwork = New Integer(3 * nt, 4) {}

        For itc = 1 To nt
            iv1 = ibenb(1, itc)
            iv2 = ibenb(2, itc)
            iv3 = ibenb(3, itc)

            ' .... store triangle side 1
            If iv1 < iv2 Then
                iwork(3 * (itc - 1) + 1, 1) = iv1
                iwork(3 * (itc - 1) + 1, 2) = iv2
                iwork(3 * (itc - 1) + 1, 3) = 1
                iwork(3 * (itc - 1) + 1, 4) = itc
            Else
                iwork(3 * (itc - 1) + 1, 1) = iv2
                iwork(3 * (itc - 1) + 1, 2) = iv1
                iwork(3 * (itc - 1) + 1, 3) = 1
                iwork(3 * (itc - 1) + 1, 4) = itc
            End If
            ' .... store triangle side 2
            If iv2 < iv3 Then
                iwork(3 * (itc - 1) + 2, 1) = iv2
                iwork(3 * (itc - 1) + 2, 2) = iv3
                iwork(3 * (itc - 1) + 2, 3) = 2
                iwork(3 * (itc - 1) + 2, 4) = itc
            Else
                iwork(3 * (itc - 1) + 2, 1) = iv3
                iwork(3 * (itc - 1) + 2, 2) = iv2
                iwork(3 * (itc - 1) + 2, 3) = 2
                iwork(3 * (itc - 1) + 2, 4) = itc
            End If
            ' .... store triangle side 3
            If iv3 < iv1 Then
                iwork(3 * (itc - 1) + 3, 1) = iv3
                iwork(3 * (itc - 1) + 3, 2) = iv1
                iwork(3 * (itc - 1) + 3, 3) = 3
                iwork(3 * (itc - 1) + 3, 4) = itc
            Else
                iwork(3 * (itc - 1) + 3, 1) = iv1
                iwork(3 * (itc - 1) + 3, 2) = iv3
                iwork(3 * (itc - 1) + 3, 3) = 3
                iwork(3 * (itc - 1) + 3, 4) = itc
            End If
        Next

        ' Set neighbours

        SortRows(3 * nt, 4, iwork)

        For itr = 1 To 3
            For it = 1 To nt
                ibvbet(itr, it) = -1
            Next
        Next

        it = 1

        ' As in BuildEdgeTable, matching sides must sit in adjacent rows after SortRows, and an
        ' unmatched row leaves that side at -1.
        While it < 3 * nt

            If iwork(it, 1) = iwork(it + 1, 1) And iwork(it, 2) = iwork(it + 1, 2) Then

                ix = iwork(it, 3)
                itc = iwork(it, 4)
                nx2 = iwork(it + 1, 3)
                nx1 = iwork(it + 1, 4)
                ibvbet(ix, itc) = nx1
                ibvbet(nx2, nx1) = itc
                it = it + 2
            Else
                it = it + 1
            End If
        End While

    End Sub

End Module
