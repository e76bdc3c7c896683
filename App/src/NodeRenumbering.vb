''' <summary>
''' Node renumbering for TriangulationDriver. The node graph is given in compressed rows: the
''' neighbours of node i are adj(adjRow(i)) to adj(adjRow(i + 1) - 1). Arrays are 1-based, slot 0
''' unused.
''' </summary>
Module NodeRenumbering

    ''' <summary>
    ''' Reverse Cuthill-McKee: perm(new) = old. Each connected component is numbered in turn from a
    ''' pseudo-peripheral root, breadth first with the unnumbered neighbours of each node taken by
    ''' increasing degree, and the component's numbering is then reversed.
    ''' </summary>
    Public Sub ReverseCuthillMcKee(ByRef n As Integer, ByRef adjNum As Integer, ByRef adjRow() As Integer, ByRef adj() As Integer, ByRef perm() As Integer)
        Dim i, j, k, m, node, nb, root, start, count, first, last, lastLevel, depth, bestDepth, stamp, numbered, componentStart, tmp As Integer
        ' mask 1 marks a node not yet numbered; seen holds the stamp of the last search that reached it.
        Dim mask(n) As Integer
        Dim seen(n) As Integer
        Dim level(n) As Integer

        For i = 1 To n
            mask(i) = 1
        Next
        numbered = 0
        stamp = 0

        For i = 1 To n
            If mask(i) = 1 Then
                ' Pseudo-peripheral root: the level structure is rebuilt from the lowest-degree node
                ' of the last level for as long as that makes it deeper.
                root = i
                start = i
                bestDepth = -1
                Do
                    stamp += 1
                    level(1) = root
                    seen(root) = stamp
                    count = 1
                    first = 1
                    depth = 0
                    Do
                        last = count
                        lastLevel = first
                        depth += 1
                        For j = first To last
                            node = level(j)
                            For k = adjRow(node) To adjRow(node + 1) - 1
                                nb = adj(k)
                                If mask(nb) = 1 And seen(nb) <> stamp Then
                                    seen(nb) = stamp
                                    count += 1
                                    level(count) = nb
                                End If
                            Next
                        Next
                        first = last + 1
                    Loop While count > last
                    If depth <= bestDepth Then Exit Do
                    bestDepth = depth
                    start = root
                    For j = lastLevel To count
                        node = level(j)
                        If j = lastLevel OrElse adjRow(node + 1) - adjRow(node) < adjRow(root + 1) - adjRow(root) Then root = node
                    Next
                Loop

                ' Cuthill-McKee from start, through the queue perm(componentStart..numbered).
                componentStart = numbered + 1
                numbered += 1
                perm(numbered) = start
                mask(start) = 0
                j = componentStart
                Do While j <= numbered
                    node = perm(j)
                    first = numbered + 1
                    For k = adjRow(node) To adjRow(node + 1) - 1
                        nb = adj(k)
                        If mask(nb) = 1 Then
                            mask(nb) = 0
                            numbered += 1
                            perm(numbered) = nb
                        End If
                    Next
                    ' The nodes just added are sorted by increasing degree (insertion sort).
                    For k = first + 1 To numbered
                        tmp = perm(k)
                        m = k - 1
                        Do While m >= first AndAlso adjRow(perm(m) + 1) - adjRow(perm(m)) > adjRow(tmp + 1) - adjRow(tmp)
                            perm(m + 1) = perm(m)
                            m -= 1
                        Loop
                        perm(m + 1) = tmp
                    Next
                    j += 1
                Loop

                ' Reversed, component by component.
                k = componentStart
                m = numbered
                Do While k < m
                    tmp = perm(k)
                    perm(k) = perm(m)
                    perm(m) = tmp
                    k += 1
                    m -= 1
                Loop
            End If
        Next
    End Sub

    ''' <summary>
    ''' The inverse permutation: inv(perm(i)) = i, so inv(old) = new.
    ''' </summary>
    Public Sub InvertPermutation(ByRef n As Integer, ByRef perm() As Integer, ByRef inv() As Integer)
        Dim i As Integer
        For i = 1 To n
            inv(perm(i)) = i
        Next
    End Sub

    ''' <summary>
    ''' The half band width after renumbering: the largest difference between the new numbers of two
    ''' neighbouring nodes.
    ''' </summary>
    Public Function HalfBandwidth(ByRef n As Integer, ByRef adjNum As Integer, ByRef adjRow() As Integer, ByRef adj() As Integer, ByRef perm() As Integer, ByRef inv() As Integer) As Integer
        Dim i, m, node As Integer
        HalfBandwidth = 0
        For i = 1 To n
            node = perm(i)
            For m = adjRow(node) To adjRow(node + 1) - 1
                If Math.Abs(i - inv(adj(m))) > HalfBandwidth Then HalfBandwidth = Math.Abs(i - inv(adj(m)))
            Next
        Next
    End Function

    ''' <summary>
    ''' Puts the coordinate columns a(1..2, 1..n) in the new order: new column i = old column perm(i).
    ''' </summary>
    Public Sub PermuteCoordinates(ByRef n As Integer, ByRef a(,) As Double, ByRef perm() As Integer)
        Dim i As Integer
        Dim old(,) As Double = CType(a.Clone(), Double(,))
        For i = 1 To n
            a(1, i) = old(1, perm(i))
            a(2, i) = old(2, perm(i))
        Next
    End Sub

    ''' <summary>
    ''' Sorts rows 1..m of a (columns 1..n) in ascending lexicographic order (heap sort), so that rows
    ''' with the same leading columns end up next to each other.
    ''' </summary>
    Public Sub SortRows(ByRef m As Integer, ByRef n As Integer, ByRef a(,) As Integer)
        Dim col, top, last, parent, child, cmp As Integer
        Dim row(n) As Integer
        top = m \ 2 + 1
        last = m
        Do While last > 1
            If top > 1 Then
                ' Building the heap: row top is sifted down through rows top..last.
                top -= 1
                For col = 1 To n
                    row(col) = a(top, col)
                Next
            Else
                ' Sorting: the largest row moves to the end and the row it displaces is sifted.
                For col = 1 To n
                    row(col) = a(last, col)
                    a(last, col) = a(1, col)
                Next
                last -= 1
            End If
            parent = top
            child = 2 * parent
            Do While child <= last
                If child < last Then
                    cmp = 0
                    For col = 1 To n
                        If cmp = 0 Then cmp = Math.Sign(a(child + 1, col) - a(child, col))
                    Next
                    If cmp > 0 Then child += 1
                End If
                cmp = 0
                For col = 1 To n
                    If cmp = 0 Then cmp = Math.Sign(a(child, col) - row(col))
                Next
                If cmp <= 0 Then Exit Do
                For col = 1 To n
                    a(parent, col) = a(child, col)
                Next
                parent = child
                child = 2 * parent
            Loop
            For col = 1 To n
                a(parent, col) = row(col)
            Next
        Loop
    End Sub

End Module
