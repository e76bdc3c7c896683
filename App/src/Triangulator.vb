' Builds a triangular mesh of a polygonal region with holes. GenerateMesh drives it: it allocates
' fixed-capacity work arrays and converts the angle bounds to radians. It then fills the edge
' cycle table through InitializeBoundary (mode 1) or GenerateFromBoundary (mode 2), and runs
' ExploreBranches, SplitReflexAngles, Solve, ComputeSubtreeSums and BuildIndexTable in that order,
' each one reading and growing the same node, edge and angle arrays passed by reference. Some
' capacity overflows make GenerateMesh return silently; others set ErrorCode, whose setter throws.
' The geometric helpers depend only on their arguments, Center and Tolerance.
Imports System.Math

Partial Friend Class Triangulator

    Private Const _machineEpsilon As Double = 2.220446049250313E-16

    ''' <summary>
    ''' Holds pi: every degree-to-radian conversion, angle bound and full-turn value in this class
    ''' uses it, so it must keep that value.
    ''' </summary>
    Private Center As Double = 3.141592653589793
    ''' <summary>
    ''' Relative tolerance for the angle and circle tests. It is 100 times _machineEpsilon once
    ''' GenerateMesh sets it and zero before that, so helpers called first compare exactly.
    ''' </summary>
    Private Tolerance As Double
    Private _errorCode As Integer
    Private Status As Integer

    Public Cursor, LowerBound, Phase, OutputCount As Integer
    Public CentreX, PivotX, CentreY, PivotY As Double

    Public EndsDiffer As Boolean
    ''' <summary>
    ''' Allocated once per instance and passed to ComputeSubtreeSums, unlike the work arrays
    ''' GenerateMesh allocates afresh on each call.
    ''' </summary>
    Private _lookupTable(3, 10000) As Integer

    ''' <summary>
    ''' Storing a non-zero code keeps it in _errorCode and then throws, so any path that assigns a
    ''' failure code leaves through an exception. That includes the ByRef copy-back after
    ''' GenerateFromBoundary. Only zero is stored quietly.
    ''' </summary>
    Private Property ErrorCode As Integer
        Get
            Return _errorCode
        End Get
        Set(ByVal value As Integer)
            _errorCode = value
            If value <> 0 Then Throw New System.Exception("MathOperationException: " & value.ToString())
        End Set
    End Property

    ''' <summary>
    ''' The numbered stages communicate only through the shared arrays and counts below. Each stage
    ''' runs only if the previous one left ErrorCode at zero, so their order matters: boundary
    ''' setup, then reflex handling, then Solve, then triangle output and indexing.
    ''' </summary>
    Public Sub GenerateMesh(ByRef nodeCount As Integer, ByRef nodes(,) As Double, ByRef elementCount As Integer, ByRef elements(,) As Integer, ByRef sizeFactor As Double,
                  ByRef minAngle As Double, ByRef maxAngle As Double, ByRef smoothing As Double, ByRef gradation As Double, ByRef maxIterations As Integer,
                  ByRef iterationMode As Integer, ByRef boundaryCount As Integer, ByRef boundarySizes() As Integer, ByRef boundaryIndices() As Integer, ByRef boundaryFlags() As Integer,
                  ByRef mode As Integer, ByRef nodeMarkers() As Integer, ByRef boundaryStarts() As Integer, ByRef segmentCount As Integer)

        Dim maxNodes As Integer
        Dim maxEdges As Integer
        Dim maxBoundaries As Integer
        Dim maxSegments As Integer
        Dim maxCells As Integer
        Dim maxWork As Integer
        Dim maxBoundaryNodes As Integer
        Dim maxTriangles As Integer
        Dim maxFront As Integer
        Dim sectorCount As Integer
        Dim sectorCounts() As Integer
        Dim cellTable(,) As Integer
        Dim cellHeads() As Integer
        Dim segmentNodes() As Integer
        Dim workList() As Integer
        Dim boundaryList() As Integer
        Dim edgeTable(,) As Integer
        Dim triangleLinks(,) As Integer
        Dim edgeMarksA() As Integer
        Dim edgeMarksB() As Integer
        Dim extraCount As Integer
        Dim holeCount As Integer
        Dim edgeTotal As Integer
        Dim relaxWeights() As Double
        Dim nodeWeights() As Double
        Dim edgeAngles() As Double
        Dim scratch() As Double
        Dim frontValues() As Double

        Dim smoothingValid As Boolean

        Dim relaxation As Double

        Dim startIndex As Integer
        Dim capacity As Integer = 10000

        Dim idx, sector, totalNodes, negativeCount, primeSize, savedNodeCount, baseCount, obtuseCount As Integer
        Dim smallestAngle As Double
        Dim sectorAngle, startAngle As Double
        Dim edgeSlots As Integer

        ' Every work array is sized from these capacities, and the stages receive the same limits
        ' so they can reject input that would overflow them.
        maxCells = 1201
        maxSegments = 350
        maxWork = 900
        maxBoundaries = 30
        maxBoundaryNodes = 400
        maxEdges = 2000
        maxTriangles = 8000
        maxNodes = 5000
        maxFront = 1500
        sectorCount = 12
        ReDim sectorCounts(sectorCount - 1)
        ReDim cellTable(4, maxCells)
        ReDim cellHeads(maxCells - 1)
        ReDim segmentNodes(maxSegments)
        ReDim workList(maxWork)
        ReDim boundaryList(maxBoundaries)
        ReDim edgeTable(4, maxEdges)
        ReDim triangleLinks(3, maxTriangles)
        ReDim edgeMarksA(maxEdges)
        ReDim edgeMarksB(maxEdges)
        ReDim relaxWeights(maxSegments)
        ReDim nodeWeights(maxSegments)
        ReDim edgeAngles(maxEdges)
        ReDim scratch(maxSegments)
        ReDim frontValues(maxFront)
        Dim labels(20) As String
        relaxation = 1.0
        Tolerance = 2.220446049250313E-14
        ' Both angles are ByRef, so the caller's variables come back in radians; for example, 30
        ' becomes about 0.5236.
        minAngle = minAngle * Center / 180.0
        maxAngle = maxAngle * Center / 180.0
        ' Solve receives this flag together with smoothing; values outside 0 to 1 are passed along
        ' but marked as not valid.
        smoothingValid = smoothing >= 0.0 And smoothing <= 1.0
        ' Too many nodes or boundaries ends the call without setting ErrorCode, so the caller gets
        ' no mesh and no exception.
        If maxNodes < nodeCount Then Exit Sub
        If maxBoundaries < boundaryCount Then Exit Sub

        If mode = 1 Then
            ' In mode 1 the first boundary is the outer loop and each further one is a hole.
            holeCount = boundaryCount - 1
            InitializeBoundary(holeCount, boundarySizes, nodes, maxSegments, maxEdges, maxWork, nodeCount, segmentCount, edgeTotal, extraCount, boundaryStarts, segmentNodes, edgeTable, edgeAngles, workList)
        ElseIf mode = 2 Then
            ' Sums the curve sizes to get the number of entries in boundaryFlags, which mode 2
            ' reads as vertex entries.
            totalNodes = 0
            For idx = 1 To boundaryCount
                totalNodes += boundarySizes(idx)
            Next
            If maxBoundaryNodes < totalNodes Then Exit Sub
            ' Each shared edge is flagged once in each of its two curves, so half the negative
            ' entries is the number of edge pairs; for example, 6 negatives give 3.
            negativeCount = 0
            For idx = 1 To totalNodes
                If boundaryFlags(idx) < 0 Then negativeCount += 1
            Next
            negativeCount = CInt(negativeCount / 2)
            If maxCells < negativeCount Then Exit Sub
            ' The hash table size is half the pair count raised to a table entry: 40 negatives
            ' give 20 pairs, and NextPrime(10) returns 17.
            primeSize = NextPrime(CInt(Int(negativeCount / 2)))
            If primeSize > maxCells Then primeSize = maxCells
            ' boundaryIndices supplies the region codes and boundaryFlags the signed vertex
            ' entries. Because ErrorCode is passed ByRef, VB writes errorValue back through the
            ' setter on return, so a non-zero code throws here.
            GenerateFromBoundary(nodeCount, nodes, capacity, boundaryCount, boundarySizes, boundaryIndices, boundaryFlags, maxSegments, maxEdges, maxWork, segmentCount, edgeTotal, holeCount, extraCount, boundaryStarts, segmentNodes, edgeTable, edgeAngles, workList, primeSize, negativeCount, cellHeads, cellTable, boundaryList, ErrorCode)
        End If

        If ErrorCode = 0 Then
            savedNodeCount = nodeCount
            ' Two workList entries are used per hole, plus extraCount, which ExploreBranches gets
            ' as its starting index.
            baseCount = holeCount * 2 + extraCount
            obtuseCount = 0
            smallestAngle = 2.0 * Center
            ' A reflex count (above pi plus Tolerance) and the smallest interior angle, converted
            ' to degrees after the loop.
            For idx = 1 To edgeTotal
                ' Angles above pi plus Tolerance are reflex; SplitReflexAngles later handles the same
                ' set.
                If edgeAngles(idx) > Center + Tolerance Then obtuseCount += 1
                If smallestAngle > edgeAngles(idx) Then smallestAngle = edgeAngles(idx)
            Next
            smallestAngle = smallestAngle * 180.0 / Center
            startIndex = baseCount
            ' ExploreBranches is handed only the workList capacity that remains after the hole
            ' entries, and receives workList in two argument positions.
            ExploreBranches(minAngle, maxAngle, nodeCount, segmentCount, edgeTotal, holeCount, extraCount, maxNodes, maxSegments, maxEdges, maxWork - baseCount, maxFront, workList, nodes, boundaryStarts, segmentNodes, edgeTable, edgeAngles, workList, startIndex, frontValues)
            ' Runs after ExploreBranches, so the edges that call adds are scanned too.
            SplitReflexAngles(minAngle, maxAngle, nodeCount, segmentCount, edgeTotal, maxNodes, maxSegments, maxEdges, maxWork, maxFront, nodes, boundaryStarts, segmentNodes, edgeTable, edgeAngles, workList, frontValues)

            If ErrorCode = 0 Then
                smallestAngle = 2.0 * Center
                For idx = 1 To edgeTotal
                    If smallestAngle > edgeAngles(idx) Then smallestAngle = edgeAngles(idx)
                Next
                smallestAngle = smallestAngle * 180.0 / Center
                ' Solve receives the radian angle bounds and the smoothing and gradation settings,
                ' and works on the same node and edge arrays.
                Solve(smoothingValid, relaxation, smoothing, minAngle, maxAngle, gradation, maxIterations, iterationMode, nodeCount, segmentCount, edgeTotal, maxNodes, maxSegments, maxEdges, maxWork, maxFront, nodes, boundaryStarts, segmentNodes, edgeTable, edgeAngles, relaxWeights, scratch, nodeWeights, workList, frontValues)

                If ErrorCode = 0 Then
                    smallestAngle = Double.MaxValue
                    For edgeIdx As Integer = 1 To edgeTotal
                        If edgeAngles(edgeIdx) < smallestAngle Then smallestAngle = edgeAngles(edgeIdx)
                    Next
                    smallestAngle = smallestAngle * 180.0 / Center
                    ' Sized from the node count recorded before ExploreBranches, SplitReflexAngles
                    ' and Solve added nodes, doubled and capped at maxCells: 300 nodes give
                    ' NextPrime(600) = 613. savedNodeCount then takes the current count.
                    primeSize = CInt(MinOf2(NextPrime(savedNodeCount * 2), maxCells))
                    savedNodeCount = nodeCount
                    ' Fills elementCount and elements, which the index table below is built from.
                    ComputeSubtreeSums(nodeCount, segmentCount, edgeTotal, maxNodes, maxTriangles, maxWork, maxFront, nodeWeights, nodes, segmentNodes, edgeTable, edgeAngles, elementCount, elements, edgeMarksB, edgeMarksA, nodeMarkers, workList, frontValues, _lookupTable)

                    If ErrorCode = 0 Then
                        BuildIndexTable(nodeCount, elementCount, elements, triangleLinks, primeSize, maxCells, cellHeads, cellTable)

                        If ErrorCode = 0 Then
                            ' Twelve sectors of pi/12 (15 degrees) each, starting at pi/2, with
                            ' their counts cleared. edgeSlots counts three edges per triangle.
                            smallestAngle = Center
                            sectorAngle = Center / sectorCount
                            startAngle = Center / 2.0
                            For sector = 0 To sectorCount - 1
                                sectorCounts(sector) = 0
                            Next
                            edgeSlots = 3 * elementCount
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mode 1 of GenerateMesh: one outer loop (counter-clockwise) and nhole holes (clockwise), given
    ''' one after another in vcl with their sizes in nvbc, make polygon 1 with vertex i on edge i. pvl
    ''' rows: 1 vertex, 2 polygon, 3 successor edge, 4 twin edge (0, none). hvl(1) is the outer head
    ''' edge and hvl(npolg + h) the head of hole h, whose edges also belong to polygon 1. iang(i) is the
    ''' interior angle at vertex i, and holv gets the top and bottom edges of the holes from BuildHull.
    ''' Error codes: 4 means hvl is too small, 5 pvl, 6 holv.
    ''' </summary>
    Public Sub InitializeBoundary(ByRef nhole As Integer, ByRef nvbc() As Integer, ByRef vcl(,) As Double, ByRef maxhv As Integer, ByRef maxpv As Integer, ByRef maxho As Integer,
                                  ByRef nvc As Integer, ByRef npolg As Integer, ByRef nvert As Integer, ByRef nhola As Integer, ByRef regnum() As Integer,
                                  ByRef hvl() As Integer, ByRef pvl(,) As Integer, ByRef iang() As Double, ByRef holv() As Integer)
        Dim loopIdx, first, last, vertex As Integer

        ' hvl needs one head for the outer loop and one per hole, pvl one entry per vertex, and
        ' holv two entries per hole. Each failed check throws through the ErrorCode setter.
        If nhole + 1 > maxhv Then
            ErrorCode = 4
            Return
        End If
        If nvc > maxpv Then
            ErrorCode = 5
            Return
        End If
        If nhole + nhole > maxho Then
            ErrorCode = 6
            Return
        End If
        ' All loops form the single polygon 1 with region code 1; holes belong to it and are not
        ' added as polygons.
        npolg = 1
        nvert = nvc
        nhola = 0
        regnum(1) = 1

        ' Vertex i sits on edge i, so the sizes in nvbc must add up to nvc. With sizes 4 and 3,
        ' edges 1 to 4 form the outer cycle and edges 5 to 7 the hole, with hvl(2) = 5.
        first = 1
        For loopIdx = 1 To nhole + 1
            last = first + nvbc(loopIdx) - 1
            hvl(loopIdx) = first
            For vertex = first To last
                pvl(1, vertex) = vertex
                pvl(2, vertex) = 1
                pvl(3, vertex) = vertex + 1
                pvl(4, vertex) = 0
            Next
            ' Closes the cycle: the last edge's successor is the loop's first edge (4 to 1 and 7
            ' to 5 in the example).
            pvl(3, last) = first
            first = last + 1
        Next
        SetVertexAngles(nvert, vcl, pvl, iang)
        ' npolg + 1 = 2 is where the first hole head sits in hvl.
        If nhole > 0 Then BuildHull(nhole, vcl, hvl, npolg + 1, pvl, holv)
    End Sub

    ''' <summary>
    ''' Mode 2 of GenerateMesh: ncur closed curves, each of nvbc(c) entries of ivrt taken one after
    ''' another, with region code icur(c). A counter-clockwise curve makes a polygon with that code, a
    ''' clockwise one a hole of the first polygon with the same code. A negative entry -v is vertex v
    ''' where the edge to the next vertex is shared with another curve: the two are matched in the
    ''' hash table (LookupEdge, tableSize buckets, edgeCount entries) and become twin edges. Edge k is
    ''' ivrt entry k, and the rest is set as by InitializeBoundary (nhola stays 0: every clockwise curve
    ''' is a hole joined by ExploreBranches); work(c) keeps the polygon of curve c, or minus its hole number. Error codes in errorValue: 3 means nvc is over capacity, 4 hvl is
    ''' too small, 5 pvl, 6 holv.
    ''' </summary>
    Public Sub GenerateFromBoundary(ByRef nvc As Integer, ByRef vcl(,) As Double, ByRef capacity As Integer, ByRef ncur As Integer, ByRef nvbc() As Integer,
                                    ByRef icur() As Integer, ByRef ivrt() As Integer, ByRef maxhv As Integer, ByRef maxpv As Integer, ByRef maxho As Integer,
                                    ByRef npolg As Integer, ByRef nvert As Integer, ByRef nhole As Integer, ByRef nhola As Integer, ByRef regnum() As Integer,
                                    ByRef hvl() As Integer, ByRef pvl(,) As Integer, ByRef iang() As Double, ByRef holv() As Integer, ByRef tableSize As Integer,
                                    ByRef edgeCount As Integer, ByRef heads() As Integer, ByRef entries(,) As Integer, ByRef work() As Integer, ByRef errorValue As Integer)
        ' Edge numbers are positions in ivrt, so the vertices do not have to be numbered in curve
        ' order here.
        Dim curve, first, last, entry, vertex, nextVertex, polygon, freeHead, lastEntry, match As Integer
        Dim twiceArea As Double

        If nvc > capacity Then
            errorValue = 3
            Return
        End If
        npolg = 0
        nhole = 0
        nhola = 0
        nvert = 0
        first = 1
        For curve = 1 To ncur
            last = first + nvbc(curve) - 1
            ' The sign of the curve's area tells an outer boundary from a hole.
            twiceArea = 0.0
            ' Shoelace sum over the curve, wrapping the last entry to the first. For the square
            ' (0,0), (1,0), (1,1), (0,1) the terms are 0, 1, 1, 0, giving 2.
            For entry = first To last
                vertex = Abs(ivrt(entry))
                If entry = last Then nextVertex = Abs(ivrt(first)) Else nextVertex = Abs(ivrt(entry + 1))
                twiceArea += vcl(1, vertex) * vcl(2, nextVertex) - vcl(1, nextVertex) * vcl(2, vertex)
            Next
            ' Only a strictly positive (counter-clockwise) area makes a polygon; zero area counts
            ' as a hole.
            If twiceArea > 0.0 Then
                npolg += 1
                work(curve) = npolg
                regnum(npolg) = icur(curve)
            Else
                nhole += 1
                work(curve) = -nhole
            End If
            first = last + 1
        Next
        ' After the first pass, first points one past the last entry, so nvert is the total entry
        ' count.
        nvert = first - 1
        If npolg + nhole > maxhv Then
            errorValue = 4
            Return
        End If
        If nvert > maxpv Then
            errorValue = 5
            Return
        End If
        If nhole + nhole > maxho Then
            errorValue = 6
            Return
        End If

        ' Empties every bucket and resets the free list before any lookup, so the table holds only
        ' the edges of this call.
        For entry = 0 To tableSize - 1
            heads(entry) = 0
        Next
        freeHead = 0
        lastEntry = 0
        first = 1
        For curve = 1 To ncur
            last = first + nvbc(curve) - 1
            If work(curve) > 0 Then
                polygon = work(curve)
                hvl(polygon) = first
            Else
                ' A hole's head goes after all polygon heads, at npolg + h. The search stops at
                ' npolg, so a hole whose code matches no polygon joins polygon npolg.
                hvl(npolg - work(curve)) = first
                polygon = 1
                Do While regnum(polygon) <> icur(curve) And polygon < npolg
                    polygon += 1
                Loop
            End If
            For entry = first To last
                pvl(1, entry) = Abs(ivrt(entry))
                pvl(2, entry) = polygon
                pvl(3, entry) = entry + 1
                pvl(4, entry) = 0
            Next
            ' The cycle is closed before the twin lookup, so the last entry's successor is the
            ' curve's first vertex when its edge key is formed.
            pvl(3, last) = first
            For entry = first To last
                If ivrt(entry) < 0 Then
                    ' Only flagged entries are looked up, keyed on the edge's start and end
                    ' vertices. A positive match already in the table is linked both ways as a
                    ' twin.
                    LookupEdge(pvl(1, entry), pvl(1, pvl(3, entry)), entry, nvc, tableSize, edgeCount, freeHead, lastEntry, heads, entries, match)
                    If match > 0 Then
                        pvl(4, entry) = match
                        pvl(4, match) = entry
                    End If
                End If
            Next
            first = last + 1
        Next
        ' Angles and hole data are computed only after every twin is known.
        SetVertexAngles(nvert, vcl, pvl, iang)
        If nhole > 0 Then BuildHull(nhole, vcl, hvl, npolg + 1, pvl, holv)
    End Sub

    ''' <summary>
    ''' iang(e) = interior angle at the vertex of edge e, between its predecessor and successor
    ''' vertices, for the edges 1 to nvert of closed cycles in pvl.
    ''' </summary>
    Private Sub SetVertexAngles(ByRef nvert As Integer, ByRef vcl(,) As Double, ByRef pvl(,) As Integer, ByRef iang() As Double)
        Dim edge, previous, vertex, following As Integer
        For edge = 1 To nvert
            ' following is the vertex at the start of the successor edge.
            following = pvl(1, pvl(3, edge))
            ' The predecessor of edge is the entry whose successor is edge.
            previous = pvl(3, edge)
            ' Walks forward around the cycle, so each call costs the cycle length. It ends only if
            ' pvl row 3 forms closed cycles.
            Do While pvl(3, previous) <> edge
                previous = pvl(3, previous)
            Loop
            previous = pvl(1, previous)
            vertex = pvl(1, edge)
            ' Measuring from following around to previous gives the angle on the left of the
            ' direction of travel. That is inside the region both for counter-clockwise outer
            ' loops and for clockwise holes; for the square's corner (1,0) it gives pi/2.
            iang(edge) = VertexAngle(vcl(1, previous), vcl(2, previous), vcl(1, vertex), vcl(2, vertex), vcl(1, following), vcl(2, following))
        Next
    End Sub

    ''' <summary>
    ''' Returns the smallest table entry not below target, clamped to the first and last entries:
    ''' 100 gives 113, 1 gives 17 and 20000 gives 14011.
    ''' </summary>
    Public Function NextPrime(ByRef target As Integer) As Integer
        Dim primes() As Integer
        Dim size As Integer = 150
        Dim low, high, middle As Integer

        ' The table is rebuilt on every call; index 0 is not used.
        ReDim primes(size)
        primes(1) = 17
        primes(2) = 31
        primes(3) = 47
        primes(4) = 61
        primes(5) = 79
        primes(6) = 97
        primes(7) = 113
        primes(8) = 127
        primes(9) = 149
        primes(10) = 163
        primes(11) = 179
        primes(12) = 193
        primes(13) = 211
        primes(14) = 227
        primes(15) = 241
        primes(16) = 257
        primes(17) = 271
        primes(18) = 293
        primes(19) = 307
        primes(20) = 331
        primes(21) = 353
        primes(22) = 379
        primes(23) = 401
        primes(24) = 431
        primes(25) = 457
        primes(26) = 479
        primes(27) = 503
        primes(28) = 541
        primes(29) = 563
        primes(30) = 587
        primes(31) = 613
        primes(32) = 641
        primes(33) = 673
        primes(34) = 701
        primes(35) = 727
        primes(36) = 751
        primes(37) = 773
        primes(38) = 797
        primes(39) = 821
        primes(40) = 853
        primes(41) = 877
        primes(42) = 907
        primes(43) = 929
        primes(44) = 953
        primes(45) = 977
        primes(46) = 1009
        primes(47) = 1049
        primes(48) = 1087
        primes(49) = 1123
        primes(50) = 1163
        primes(51) = 1201
        primes(52) = 1237
        primes(53) = 1277
        primes(54) = 1319
        primes(55) = 1361
        primes(56) = 1399
        primes(57) = 1433
        primes(58) = 1471
        primes(59) = 1511
        primes(60) = 1543
        primes(61) = 1579
        primes(62) = 1613
        primes(63) = 1657
        primes(64) = 1699
        primes(65) = 1741
        primes(66) = 1783
        primes(67) = 1831
        primes(68) = 1873
        primes(69) = 1931
        primes(70) = 1973
        primes(71) = 2017
        primes(72) = 2069
        primes(73) = 2129
        primes(74) = 2203
        primes(75) = 2267
        primes(76) = 2333
        primes(77) = 2389
        primes(78) = 2441
        primes(79) = 2503
        primes(80) = 2557
        primes(81) = 2609
        primes(82) = 2663
        primes(83) = 2719
        primes(84) = 2789
        primes(85) = 2851
        primes(86) = 2917
        primes(87) = 2999
        primes(88) = 3061
        primes(89) = 3137
        primes(90) = 3209
        primes(91) = 3299
        primes(92) = 3371
        primes(93) = 3449
        primes(94) = 3527
        primes(95) = 3613
        primes(96) = 3697
        primes(97) = 3779
        primes(98) = 3863
        primes(99) = 3947
        primes(100) = 4049
        primes(101) = 4211
        primes(102) = 4421
        primes(103) = 4621
        primes(104) = 4813
        primes(105) = 5011
        primes(106) = 5227
        primes(107) = 5413
        primes(108) = 5623
        primes(109) = 5813
        primes(110) = 6011
        primes(111) = 6211
        primes(112) = 6421
        primes(113) = 6619
        primes(114) = 6823
        primes(115) = 7013
        primes(116) = 7211
        primes(117) = 7411
        primes(118) = 7621
        primes(119) = 7817
        primes(120) = 8011
        primes(121) = 8219
        primes(122) = 8419
        primes(123) = 8623
        primes(124) = 8819
        primes(125) = 9011
        primes(126) = 9221
        primes(127) = 9413
        primes(128) = 9613
        primes(129) = 9811
        primes(130) = 10037
        primes(131) = 10211
        primes(132) = 10427
        primes(133) = 10613
        primes(134) = 10831
        primes(135) = 11027
        primes(136) = 11213
        primes(137) = 11411
        primes(138) = 11617
        primes(139) = 11813
        primes(140) = 12011
        primes(141) = 12211
        primes(142) = 12413
        primes(143) = 12611
        primes(144) = 12821
        primes(145) = 13033
        primes(146) = 13217
        primes(147) = 13411
        primes(148) = 13613
        primes(149) = 13829
        primes(150) = 14011

        If target <= primes(1) Then
            Return primes(1)
        ElseIf target >= primes(size) Then
            Return primes(size)
        End If
        ' Binary search that keeps primes(low - 1) < target < primes(high + 1) and returns at once
        ' on an exact hit.
        low = 1
        high = size
        Do
            ' CInt rounds halves to even, but the midpoint still stays between low and high.
            middle = CInt((low + high) / 2)
            If target < primes(middle) Then
                high = middle - 1
            ElseIf target > primes(middle) Then
                low = middle + 1
            Else
                Return primes(middle)
            End If
        Loop While low <= high
        ' The search ended without a hit, so high + 1 equals low, the first entry above target.
        Return primes(high + 1)
    End Function

    ''' <summary>
    ''' Twice the signed shoelace area of count points starting at xStart and yStart: positive for
    ''' counter-clockwise order. The triangle (0,0), (1,0), (0,1) gives 1. It needs at least three
    ''' points.
    ''' </summary>
    Public Function TwiceSignedArea(ByRef count As Integer, ByRef xs() As Double, ByVal xStart As Integer, ByRef ys() As Double, ByVal yStart As Integer) As Double
        Dim k As Integer
        ' The first and last points are summed outside the loop because their neighbours wrap
        ' around the ends.
        Dim total As Double = xs(xStart) * (ys(yStart + 1) - ys(yStart + count - 1)) + xs(xStart + count - 1) * (ys(yStart) - ys(count - 2 + yStart))
        For k = 2 To count - 1
            total += xs(xStart + k - 1) * (ys(k + yStart) - ys(k - 2 + yStart))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Twice the signed area of triangle 1, 2, 3: positive when point 3 is left of the direction
    ''' from 1 to 2, zero when collinear. (0,0), (1,0), (0,1) gives 1.
    ''' </summary>
    Public Function Orientation(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x3 As Double, ByRef y3 As Double) As Double
        Orientation = (x2 - x1) * (y3 - y1) - (x3 - x1) * (y2 - y1)
    End Function

    ''' <summary>
    ''' Adds evenly spaced nodes along each boundary edge, at most once per twin pair. It records
    ''' per edge where those nodes start and how many there are, which is 0 for none and negative on
    ''' the twin.
    ''' </summary>
    Public Sub SubdivideBoundary(ByRef nodeCount As Integer, ByRef loopCount As Integer, ByRef edgeCount As Integer, ByRef maxNodes As Integer, ByRef spacing() As Double, ByRef coords(,) As Double, ByRef loopStarts() As Integer, ByRef edges(,) As Integer, ByRef firstInserted() As Integer, ByRef insertedCount() As Integer)
        Dim rowStart As Integer = 1, rowEnd As Integer = 2, rowNext As Integer = 3, rowTwin As Integer = 4
        Dim startNode, endNode, segments, nextEdge, edge, twin, loopIdx, stepIdx As Integer
        Dim localSpacing, stepX, stepY, x, y As Double

        ' -1 marks an edge not yet handled; the twin step below clears it so shared edges are not
        ' subdivided twice.
        For edge = 1 To edgeCount
            firstInserted(edge) = -1
        Next

        For loopIdx = 1 To loopCount
            edge = loopStarts(loopIdx)

            ' Follows the successor row around each loop until it returns to the loop's start
            ' edge.
            Do
                nextEdge = edges(rowNext, edge)

                If firstInserted(edge) = -1 Then
                    startNode = edges(rowStart, edge)
                    endNode = edges(rowStart, nextEdge)
                    x = coords(1, startNode)
                    y = coords(2, startNode)

                    Dim length As Double = Sqrt((coords(1, endNode) - x) ^ 2 + (coords(2, endNode) - y) ^ 2)
                    twin = edges(rowTwin, edge)
                    ' A shared edge uses the geometric mean of this loop's spacing and the spacing
                    ' indexed by row 2 of its twin, so both sides get the same count.
                    If twin <= 0 Then
                        localSpacing = spacing(loopIdx)
                    Else
                        localSpacing = Sqrt(spacing(loopIdx) * spacing(edges(rowEnd, twin)))
                    End If
                    ' The segment count rounds length over spacing up when its fraction exceeds
                    ' n/(2n+1). 2.45 has fraction 0.45 > 2/5 and gives 3, while 2.35 stays at 2.
                    ' For n = 0, any fraction gives 1.
                    segments = CInt(Int(length / localSpacing))
                    If length / localSpacing - segments > segments / (2 * segments + 1) Then segments += 1

                    ' One segment or fewer means no new nodes; the 0 entries mark the edge as
                    ' handled.
                    If segments <= 1 Then
                        firstInserted(edge) = 0
                        insertedCount(edge) = 0
                    Else
                        stepX = (coords(1, endNode) - x) / segments
                        stepY = (coords(2, endNode) - y) / segments
                        ' n segments need n - 1 interior nodes: length 10 with spacing 3 gives 3
                        ' segments and 2 nodes at thirds. The capacity check is made before any
                        ' node is written, and failure throws.
                        segments -= 1
                        If nodeCount + segments > maxNodes Then
                            ErrorCode = 3
                            Return
                        End If

                        firstInserted(edge) = nodeCount + 1
                        insertedCount(edge) = segments

                        ' New nodes are appended in order from the start vertex towards the end
                        ' vertex, numbered from firstInserted upwards.
                        For stepIdx = 1 To segments
                            x += stepX
                            y += stepY
                            nodeCount += 1
                            coords(1, nodeCount) = x
                            coords(2, nodeCount) = y
                        Next
                    End If

                    ' The twin runs the other way, so it shares the same nodes with a negated
                    ' count marking reverse order, and is no longer -1 when the walk reaches it.
                    If twin > 0 Then
                        firstInserted(twin) = firstInserted(edge)
                        insertedCount(twin) = -insertedCount(edge)
                    End If
                End If

                edge = nextEdge
            Loop While edge <> loopStarts(loopIdx)
        Next

    End Sub

    ''' <summary>
    ''' Every edge whose angle exceeds pi plus Tolerance goes to VisitNode, which returns one or two
    ''' new edges, and UpdateLinks then inserts each of them into the tables.
    ''' </summary>
    Public Sub SplitReflexAngles(ByRef minAngle As Double, ByRef maxAngle As Double, ByRef nodeCount As Integer, ByRef segmentCount As Integer, ByRef edgeTotal As Integer, ByRef maxNodes As Integer, ByRef maxSegments As Integer, ByRef maxEdges As Integer, ByRef maxWork As Integer, ByRef maxFront As Integer, ByRef nodes(,) As Double, ByRef segmentStarts() As Integer, ByRef segmentNodes() As Integer, ByRef edgeTable(,) As Integer, ByRef edgeAngles() As Double, ByRef workList() As Integer, ByRef frontValues() As Double)
        Dim leftEdge As Integer
        Dim rightEdge As Integer
        Dim visitMode As Integer
        Dim idx As Integer
        ' The same threshold as the reflex count in GenerateMesh.
        Dim limit As Double = Center + Tolerance
        idx = 1

        ' edgeTotal is re-read on each pass, so edges appended by these calls are checked in the
        ' same scan.
        Do While idx <= edgeTotal
            If limit < edgeAngles(idx) Then
                visitMode = 0
                VisitNode(idx, minAngle, maxAngle, nodeCount, edgeTotal, maxNodes, maxEdges, maxWork, maxFront, nodes, edgeTable, edgeAngles, leftEdge, rightEdge, workList, visitMode, frontValues)
                If ErrorCode <> 0 Then Exit Do

                UpdateLinks(idx, leftEdge, segmentCount, edgeTotal, maxSegments, maxEdges, nodes, segmentStarts, segmentNodes, edgeTable, edgeAngles)
                If ErrorCode <> 0 Then Exit Do

                If rightEdge > 0 Then UpdateLinks(idx, rightEdge, segmentCount, edgeTotal, maxSegments, maxEdges, nodes, segmentStarts, segmentNodes, edgeTable, edgeAngles)
                If ErrorCode <> 0 Then Exit Do
            End If
            idx += 1
        Loop
    End Sub

    ''' <summary>
    ''' Starts a chain from each node in turn and runs MatchPattern and then RebuildAdjacency on
    ''' each entry. For an open chain it stops before the last node.
    ''' </summary>
    Public Sub LinkNodes(ByRef isClosed As Boolean, ByRef triangleCount As Integer, ByRef nodeCount As Integer, ByRef nodes(,) As Double, ByRef elements(,) As Integer, ByRef neighbors(,) As Integer, ByVal seed As Integer, ByRef links() As Integer, ByVal linkOffset As Integer)
        Dim node As Integer
        Dim work() As Integer
        Dim firstPass As Boolean
        Dim seedValue As Integer
        Dim startColumn As Integer
        Dim current As Integer
        Dim following As Integer
        Dim pattern(2) As Integer

        ReDim work(2)
        firstPass = True

        ' -1 marks nodes not yet started; a started node gets 0, which also ends its chain.
        For node = 1 To nodeCount
            links(node + linkOffset - 1) = -1
        Next

        For node = 1 To nodeCount
            startColumn = node + 1

            If node = nodeCount Then
                ' Open chains stop before the last node. MatchPattern searches down from startColumn,
                ' so the last node of a closed chain starts at its own column.
                If Not isClosed Then Exit Sub
                startColumn = nodeCount
                firstPass = False
            End If
            following = node
            ' The chain starts as this node alone, and seedValue is reset to seed for every node.
            links(node + linkOffset - 1) = 0
            seedValue = seed

            Do
                current = following
                ' The next entry is read before the calls, and RebuildAdjacency receives it by
                ' reference, so the loop goes on while the value left there is positive.
                following = links(current + linkOffset - 1)
                MatchPattern(current, startColumn, firstPass, neighbors, seedValue, work, pattern)
                If ErrorCode <> 0 Then Exit Sub
                RebuildAdjacency(work, pattern, node, following, triangleCount, nodes, elements, neighbors, links, linkOffset)
            Loop While following > 0

        Next
    End Sub

    ''' <summary>
    ''' These helpers nest Math.Max and Math.Min. Integer arguments widen to Double, as in
    ''' GenerateMesh's use of MinOf2 with CInt.
    ''' </summary>
    Public Function MaxOf2(ByVal first As Double, ByVal second As Double) As Double
        MaxOf2 = Max(first, second)
    End Function
    Public Function MaxOf3(ByVal first As Double, ByVal second As Double, ByVal third As Double) As Double
        MaxOf3 = Max(MaxOf2(first, second), third)
    End Function
    Public Function MaxOf4(ByVal first As Double, ByVal second As Double, ByVal third As Double, ByVal fourth As Double) As Double
        MaxOf4 = Max(MaxOf3(first, second, third), fourth)
    End Function
    Public Function MaxOf5(ByVal first As Double, ByVal second As Double, ByVal third As Double, ByVal fourth As Double, ByVal fifth As Double) As Double
        MaxOf5 = Max(MaxOf4(first, second, third, fourth), fifth)
    End Function
    Public Function MinOf2(ByVal first As Double, ByVal second As Double) As Double
        MinOf2 = Min(first, second)
    End Function
    Public Function MinOf3(ByVal first As Double, ByVal second As Double, ByVal third As Double) As Double
        MinOf3 = Min(MinOf2(first, second), third)
    End Function
    Public Function MinOf4(ByVal first As Double, ByVal second As Double, ByVal third As Double, ByVal fourth As Double) As Double
        MinOf4 = Min(MinOf3(first, second, third), fourth)
    End Function

    ''' <summary>
    ''' The interior angle at B of the corner A, B, C: from ray B to C counter-clockwise to ray B
    ''' to A, in [0, 2*pi). Collinear points with B between A and C give pi (Center); A or C on B
    ''' gives 0. For example, A (0,1), B (0,0), C (1,0) give pi/2.
    ''' </summary>
    Public Function VertexAngle(ByRef xa As Double, ByRef ya As Double, ByRef xb As Double, ByRef yb As Double, ByRef xc As Double, ByRef yc As Double) As Double
        ' Vectors from B to A and from B to C.
        Dim ax As Double = xa - xb, ay As Double = ya - yb
        Dim cx As Double = xc - xb, cy As Double = yc - yb
        ' A zero vector has no direction, so 0 is returned instead of an Atan2 result.
        If (ax = 0.0 And ay = 0.0) Or (cx = 0.0 And cy = 0.0) Then Return 0.0
        ' Atan2 of the cross and dot products of C and A gives the signed turn from ray C to ray
        ' A: for A (-1,0), B (0,0), C (1,0) it is Atan2(0, -1) = pi.
        VertexAngle = Atan2(cx * ay - cy * ax, cx * ax + cy * ay)
        ' A negative turn becomes a reflex angle: A (0,-1), B (0,0), C (1,0) gives -pi/2 and then
        ' 3*pi/2.
        If VertexAngle < 0.0 Then VertexAngle += 2.0 * Center
    End Function

    ''' <summary>
    ''' For the quadrilateral 0, 1, 2, 3 (counter-clockwise) with diagonal 1-3: returns 1 when
    ''' diagonal 0-2 should replace it by the empty-circumcircle criterion, -1 when 1-3 stays, and 0
    ''' when the four points lie on one circle (within Tolerance).
    ''' </summary>
    Public Function DiagonalTest(ByRef x0 As Double, ByRef y0 As Double, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x3 As Double, ByRef y3 As Double) As Integer
        ' The angles at 0 and 2 face diagonal 1-3, which must go when they add up to more than pi,
        ' that is when sin(angle0 + angle2) < 0. Sines and cosines are scaled by the side lengths.
        Dim cos0 As Double = (x1 - x0) * (x3 - x0) + (y1 - y0) * (y3 - y0)
        Dim sin0 As Double = (x1 - x0) * (y3 - y0) - (x3 - x0) * (y1 - y0)
        Dim cos2 As Double = (x3 - x2) * (x1 - x2) + (y3 - y2) * (y1 - y2)
        Dim sin2 As Double = (x3 - x2) * (y1 - y2) - (x1 - x2) * (y3 - y2)
        Dim sinSum As Double = sin0 * cos2 + cos0 * sin2
        ' The tolerance scales with the two products, so the result does not change when all
        ' coordinates are scaled together.
        Dim limit As Double = Tolerance * (Abs(sin0 * cos2) + Abs(cos0 * sin2))
        If sinSum < -limit Then Return 1
        If sinSum > limit Then Return -1
        ' The unit square 0 (0,0), 1 (1,0), 2 (1,1), 3 (0,1) gives cos0 = cos2 = 0 and sin0 = sin2
        ' = 1, so sinSum is 0 and the result is 0.
        Return 0
    End Function
End Class
