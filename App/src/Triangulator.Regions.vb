' Region routines for the triangulator that work on rings of points around an origin, producing
' chords, boundary envelopes and density statistics. Most inputs and results pass through ByRef
' arguments, and arrays are read through base offsets. RotateAndShift rotates a ring and renumbers
' it so that a chosen point comes last, with slot 0 repeating that point as a closing point.
' FindSupportPair and ClipPolygon each pick two short lists of candidate points and hand them to
' ResolvePairs, which keeps the chord whose split angles are largest. SelectPeakIndex builds
' signed node and edge lists of the kind ComputeCentroidMoments reads. TraceBoundary keeps a stack
' of segments with centers from SolveCircleIntersection and reports a failure as ErrorCode 202
' with an empty result.
Partial Friend Class Triangulator

    ''' <summary>
    ''' Rotates points 1..count about the origin and renumbers them so the pivot, the one of first
    ''' and second with the larger y, ends at position count. shift returns the other point's new
    ''' index, and cosine and sine return the rotation that was applied.
    ''' </summary>
    Public Sub RotateAndShift(ByRef count As Integer,
                              ByRef xs As Double(),
                              xBase As Integer,
                              ByRef ys As Double(),
                              yBase As Integer,
                              ByRef first As Integer,
                              ByRef second As Integer,
                              ByRef shift As Integer,
                              ByRef cosine As Double,
                              ByRef sine As Double)
        Dim pivot As Integer
        Dim theta As Double
        Dim index As Integer
        Dim stepIndex As Integer
        Dim savedX As Double
        Dim savedY As Double
        Dim target As Integer
        Dim source As Integer
        Dim divisor As Integer
        Dim remainder As Integer
        Dim gcd As Integer
        Dim cycleLength As Integer

        ' After these increments each i + base - 1 expression addresses xs(i + original base), so
        ' index 0 is a real slot, written at the end.
        xBase += 1
        yBase += 1
        pivot = first
        shift = second
        ' When the ys differ, the higher point becomes the pivot. When they are equal, first stays
        ' the pivot and theta is +/- Center/2, depending on which x is smaller.
        If ys(first + yBase - 1) <> ys(second + yBase - 1) Then
            If ys(first + yBase - 1) < ys(second + yBase - 1) Then
                pivot = second
                shift = first
            End If
            ' theta is Center/2 minus the Angle of the vector from the shift point to the pivot.
            theta = Center / 2.0 - Angle(ys(pivot + yBase - 1) - ys(shift + yBase - 1), xs(pivot + xBase - 1) - xs(shift + xBase - 1))
        ElseIf xs(first + xBase - 1) < xs(second + xBase - 1) Then
            theta = -Center / 2.0
        Else
            theta = Center / 2.0
        End If

        ' Rotate all points.
        cosine = Math.Cos(theta)
        sine = Math.Sin(theta)
        ' Counter-clockwise rotation by theta. savedX keeps the old x because the y update still
        ' needs it after xs has been overwritten.
        For index = 1 To count
            savedX = xs(index + xBase - 1)
            xs(index + xBase - 1) = cosine * savedX - sine * ys(index + yBase - 1)
            ys(index + yBase - 1) = sine * savedX + cosine * ys(index + yBase - 1)
        Next

        ' Renumber the points cyclically so that the pivot comes last.
        If pivot <> count Then
            ' Euclid's algorithm. gcd(count, pivot) is the number of separate cycles in the shift,
            ' and each cycle holds count / gcd points.
            gcd = count
            divisor = pivot
            Do
                remainder = gcd Mod divisor
                gcd = divisor
                divisor = remainder
            Loop While remainder > 0
            ' One point of each cycle is held in savedX/savedY, so count / gcd - 1 moves remain.
            ' The division is exact because gcd divides count.
            cycleLength = CInt(count / gcd - 1)
            ' Example: count = 6 and pivot = 4 give gcd 2 and cycleLength 2. The cycle starting at
            ' 1 moves old 5 into 1, old 3 into 5, then the saved old 1 into 3.
            For index = 1 To gcd
                savedX = xs(index + xBase - 1)
                savedY = ys(index + yBase - 1)
                target = index
                For stepIndex = 1 To cycleLength
                    source = target + pivot
                    If source > count Then
                        source = source - count
                    End If
                    xs(target + xBase - 1) = xs(source + xBase - 1)
                    ys(target + yBase - 1) = ys(source + yBase - 1)
                    target = source
                Next
                xs(target + xBase - 1) = savedX
                ys(target + yBase - 1) = savedY
            Next
            ' The other point follows the same renumbering. With count 6, pivot 4 and shift 2 it
            ' becomes 2 - 4 + 6 = 4.
            shift = shift - pivot
            If shift < 0 Then
                shift = shift + count
            End If
        End If
        ' Slot 0 receives a copy of the last point, the pivot, so the ring can be read as closed
        ' starting from index 0.
        xs(0 + xBase - 1) = xs(count + xBase - 1)
        ys(0 + yBase - 1) = ys(count + yBase - 1)
    End Sub

    ''' <summary>
    ''' Sweeps the segments i -&gt; i + 1 and keeps in hullPoints the segments that stay on the
    ''' envelope. centerXs/centerYs(k) holds the point SolveCircleIntersection finds for entries k -
    ''' 1 and k. On success the indices are 0-based, hullCount counts the kept entries, and slot
    ''' hullCount repeats entry 0. On failure hullCount is 0.
    ''' </summary>
    Public Sub TraceBoundary(ByRef pointCount As Integer,
                             ByRef xs As Double(),
                             xBase As Integer,
                             ByRef ys As Double(),
                             yBase As Integer,
                             ByRef radii As Double(),
                             radiiBase As Integer,
                             ByRef hullCount As Integer,
                             ByRef centerXs As Double(),
                             centerXBase As Integer,
                             ByRef centerYs As Double(),
                             centerYBase As Integer,
                             ByRef hullPoints As Integer(),
                             hullBase As Integer)
        Dim startAngle As Double
        Dim failed As Boolean
        Dim previous As Integer
        Dim current As Integer
        Dim low As Integer
        Dim fullTurn As Double = 2.0 * Center
        Dim turn As Double
        Dim firstPass As Boolean
        Dim last As Integer

        ' startAngle is the direction of the first segment. Later directions are measured relative
        ' to it to decide when the first phase ends.
        startAngle = Angle(ys(1 + yBase) - ys(0 + yBase), xs(1 + xBase) - xs(0 + xBase))
        ' The center between segments 0 and 1 seeds the stack. A failed solve sets ErrorCode 202
        ' and empties the result.
        SolveCircleIntersection(xs(0 + xBase), ys(0 + yBase), xs(1 + xBase), ys(1 + yBase), xs(1 + xBase), ys(1 + yBase), xs(2 + xBase), ys(2 + yBase), radii(0 + radiiBase), radii(1 + radiiBase), centerXs(1 + centerXBase), centerYs(1 + centerYBase), failed)
        If failed Then
            ErrorCode = 202
            hullCount = 0
            Return
        End If

        ' The stack starts with segments 0 and 1, with its top at index hullCount = 1. Each center
        ' is stored at the index of the entry it closes.
        hullPoints(0 + hullBase) = 0
        hullPoints(1 + hullBase) = 1
        current = 2
        low = 0
        hullCount = 1
        firstPass = True
        Do
            ' A negative difference is lifted by one full turn (2 * Center) before it is compared.
            turn = Angle(ys(current + 1 + yBase) - ys(current + yBase), xs(current + 1 + xBase) - xs(current + xBase)) - startAngle
            If turn < 0.0 Then
                turn += fullTurn
            End If
            ' Once a segment has turned more than Center + Tolerance from the first one, the sweep
            ' moves to the second phase, which can also drop entries from the bottom.
            If turn > Center + Tolerance Then
                Exit Do
            End If
            ' Entries whose center gives a non-negative ComputeCost against the new segment are
            ' popped. The loop stops at a negative cost or once hullCount reaches 0.
            Do
                If ComputeCost(centerXs(hullCount + centerXBase), centerYs(hullCount + centerYBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(current + radiiBase)) < 0 Then
                    Exit Do
                End If
                hullCount = hullCount - 1
            Loop While hullCount >= 1
            ' If the stack is empty and the segment has turned almost exactly Center, the trace
            ' ends with hullCount 0 and ErrorCode is left unchanged.
            If hullCount < 1 And Math.Abs(turn - Center) < Tolerance Then
                hullCount = 0
                Return
            End If
            ' The new segment is pushed together with the center it shares with the entry now on
            ' top.
            previous = hullPoints(hullCount + hullBase)
            hullCount = hullCount + 1
            SolveCircleIntersection(xs(previous + xBase), ys(previous + yBase), xs(previous + 1 + xBase), ys(previous + 1 + yBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(previous + radiiBase), radii(current + radiiBase), centerXs(hullCount + centerXBase), centerYs(hullCount + centerYBase), failed)
            If failed Then
                ErrorCode = 202
                hullCount = 0
                Return
            End If
            hullPoints(hullCount + hullBase) = current
            current = current + 1
        Loop

        ' In the second phase the stack becomes a deque whose bottom is low. firstPass forces the
        ' first segment through; after that, a segment is handled only if it gives a positive cost
        ' against the bottom center.
        Do
            If firstPass OrElse ComputeCost(centerXs(low + centerXBase), centerYs(low + centerYBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(current + radiiBase)) > 0 Then
                firstPass = False
                Do
                    ' If popping reaches the bottom, no consistent envelope remains, so the result
                    ' is emptied.
                    If hullCount <= low Then
                        hullCount = 0
                        Return
                    End If
                    If ComputeCost(centerXs(hullCount + centerXBase), centerYs(hullCount + centerYBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(current + radiiBase)) < 0 Then
                        Exit Do
                    End If
                    hullCount = hullCount - 1
                Loop
                previous = hullPoints(hullCount + hullBase)
                hullCount = hullCount + 1
                SolveCircleIntersection(xs(previous + xBase), ys(previous + yBase), xs(previous + 1 + xBase), ys(previous + 1 + yBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(previous + radiiBase), radii(current + radiiBase), centerXs(hullCount + centerXBase), centerYs(hullCount + centerYBase), failed)
                If failed Then
                    ErrorCode = 202
                    hullCount = 0
                    Return
                End If
                hullPoints(hullCount + hullBase) = current
                ' After the push, bottom entries whose next center has a non-negative cost are
                ' dropped by raising low.
                Do
                    If ComputeCost(centerXs(low + 1 + centerXBase), centerYs(low + 1 + centerYBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(current + radiiBase)) < 0 Then
                        Exit Do
                    End If
                    low = low + 1
                Loop
                ' center(low) is recomputed between the bottom entry and the new top, which closes
                ' the ring.
                previous = hullPoints(low + hullBase)
                SolveCircleIntersection(xs(previous + xBase), ys(previous + yBase), xs(previous + 1 + xBase), ys(previous + 1 + yBase), xs(current + xBase), ys(current + yBase), xs(current + 1 + xBase), ys(current + 1 + yBase), radii(previous + radiiBase), radii(current + radiiBase), centerXs(low + centerXBase), centerYs(low + centerYBase), failed)
                If failed Then
                    ErrorCode = 202
                    hullCount = 0
                    Return
                End If
                ' The bottom entry and its center are copied one slot past the top, so slot
                ' hullCount + 1 holds the wrap-around entry. A later push overwrites this copy.
                centerXs(hullCount + 1 + centerXBase) = centerXs(low + centerXBase)
                centerYs(hullCount + 1 + centerYBase) = centerYs(low + centerYBase)
                hullPoints(hullCount + 1 + hullBase) = hullPoints(low + hullBase)
            End If
            current = current + 1
        Loop While current < pointCount

        ' Entries low..hullCount + 1, including the wrap copy, are moved down to 0. Example: low 2
        ' and hullCount 5 copy slots 2..6 to 0..4, and the final hullCount is 4.
        If low > 0 Then
            last = hullCount + 1 - low
            For current = 0 To last
                centerXs(current + centerXBase) = centerXs(current + low + centerXBase)
                centerYs(current + centerYBase) = centerYs(current + low + centerYBase)
                hullPoints(current + hullBase) = hullPoints(current + low + hullBase)
            Next
        End If
        ' When low is 0 the count becomes hullCount + 1, and the wrap copy already sits at that
        ' index.
        hullCount = hullCount + 1 - low
    End Sub

    ''' <summary>
    ''' Scans the entries of node from ranges(node) to ranges(node + 1) - 1, reading neighbors and
    ''' values per entry through 1-based offsets. A neighbor is appended negated when its radius is
    ''' below the values of both this entry and the previous one. The entry index itself is appended
    ''' when its value is below threshold. This is the sign convention ComputeCentroidMoments reads.
    ''' </summary>
    Public Sub SelectPeakIndex(ByRef node As Integer,
                               ByRef threshold As Double,
                               ByRef neighbors As Integer(),
                               neighborsBase As Integer,
                               ByRef ranges As Integer(),
                               rangesBase As Integer,
                               ByRef values As Double(),
                               valuesBase As Integer,
                               ByRef radii As Double(),
                               radiiBase As Integer,
                               ByRef selectedCount As Integer,
                               ByRef peak As Integer,
                               ByRef selected As Integer(),
                               selectedBase As Integer)
        Dim index As Integer
        Dim previous As Integer
        Dim lastIndex As Integer
        Dim neighbor As Integer

        peak = 0
        selectedCount = 0
        ' previous starts at the last entry, so the first entry is compared with it as in a ring.
        ' With an empty range the loop does not run and both outputs stay 0.
        previous = ranges(node + 1 + rangesBase - 1) - 1
        lastIndex = previous
        For index = ranges(node + rangesBase - 1) To lastIndex
            neighbor = neighbors(index + neighborsBase - 1)
            ' Example: entry values 3 and 5 around a neighbor of radius 2 select it as -neighbor.
            ' A radius of 3 is not selected, because the test is strict.
            If radii(neighbor + radiiBase - 1) < Min(values(index + valuesBase - 1), values(previous + valuesBase - 1)) Then
                selectedCount = selectedCount + 1
                selected(selectedCount + selectedBase - 1) = 0 - neighbor
            End If
            If values(index + valuesBase - 1) < threshold Then
                selectedCount = selectedCount + 1
                selected(selectedCount + selectedBase - 1) = index
            End If
            previous = index
        Next
        ' peak is set to the first entry of the range only when the list ends with the last entry,
        ' so that a closing edge can wrap back to the start. Otherwise peak stays 0.
        If selectedCount > 0 AndAlso selected(selectedCount + selectedBase - 1) = lastIndex Then
            peak = ranges(node + rangesBase - 1)
        End If
    End Sub

    ''' <summary>
    ''' Integrates a value over the fan triangles (0,0), P(tri), P(tri + 1) for tri =
    ''' 0..triangleCount - 1, reading points given relative to originX/originY. densities receives
    ''' each triangle's mean value, total the area integral, and mean and deviation the statistics
    ''' over totalArea.
    ''' </summary>
    Public Sub ComputeCentroidMoments(ByRef triangleCount As Integer,
                                      ByRef xs As Double(),
                                      xBase As Integer,
                                      ByRef ys As Double(),
                                      yBase As Integer,
                                      ByRef originX As Double,
                                      ByRef originY As Double,
                                      ByRef totalArea As Double,
                                      ByRef useDistances As Boolean,
                                      ByRef defaultValue As Double,
                                      ByRef maxDistance As Double,
                                      ByRef entryCount As Integer,
                                      ByRef closingEntry As Integer,
                                      ByRef entries As Integer(),
                                      entriesBase As Integer,
                                      ByRef edgeNodes As Integer(),
                                      edgeNodesBase As Integer,
                                      ByRef edgeLimits As Double(),
                                      edgeLimitsBase As Integer,
                                      ByRef nodeLimits As Double(),
                                      nodeLimitsBase As Integer,
                                      ByRef nodes As Double(,),
                                      ByRef total As Double,
                                      ByRef mean As Double,
                                      ByRef deviation As Double,
                                      ByRef densities As Double(),
                                      densitiesBase As Integer)
        Dim tri As Integer
        Dim sample As Integer
        Dim cellSum As Double
        Dim sumSquares As Double
        Dim area As Double
        Dim distance As Double
        Dim cellSquareSum As Double
        Dim edgeY As Double
        Dim edgeX As Double
        Dim toX As Double
        Dim toY As Double
        Dim sampleX As Double
        Dim sampleY As Double
        Dim weights As Double()
        Dim shape As Double(,)
        Dim lastTri As Integer
        Dim sampleCount As Integer
        Dim quadratureCount As Integer = 3
        Dim entryIndex As Integer
        Dim entry As Integer
        Dim nodeIndex As Integer
        Dim nextEntry As Integer
        Dim weighted As Double
        Dim nearest As Double
        Dim value As Double
        Dim pointX As Double
        Dim pointY As Double
        Dim lastEntry As Integer

        ' Three-point quadrature rule.
        weights = New Double(quadratureCount) {}
        shape = New Double(3, quadratureCount) {}
        ' Each of the three samples has weight 1/3 and barycentric coordinates (2/3, 1/6, 1/6) or
        ' a permutation of them. This rule integrates quadratics exactly.
        weights(1) = 0.333333333333333
        weights(2) = 0.333333333333333
        weights(3) = 0.333333333333333
        shape(1, 1) = 0.666666666666667
        shape(1, 2) = 0.166666666666667
        shape(1, 3) = 0.166666666666667
        shape(2, 1) = 0.166666666666667
        shape(2, 2) = 0.666666666666667
        shape(2, 3) = 0.166666666666667
        shape(3, 1) = 0.166666666666667
        shape(3, 2) = 0.166666666666667
        shape(3, 3) = 0.666666666666667
        total = 0.0
        sumSquares = 0.0
        lastTri = triangleCount - 1
        For tri = 0 To lastTri
            ' The signed area comes from the cross product, because the third vertex is the
            ' origin. Example: (3, 0) and (0, 3) give 4.5; clockwise order would make it negative.
            area = 0.5 * (xs(tri + xBase) * ys(tri + 1 + yBase) - xs(tri + 1 + xBase) * ys(tri + yBase))
            cellSum = 0.0
            cellSquareSum = 0.0
            sampleCount = quadratureCount
            For sample = 1 To sampleCount
                ' The third barycentric weight multiplies the origin vertex, so it adds nothing.
                ' With the points above, sample 1 is (2, 0.5).
                sampleX = shape(1, sample) * xs(tri + xBase) + shape(2, sample) * xs(tri + 1 + xBase)
                sampleY = shape(1, sample) * ys(tri + yBase) + shape(2, sample) * ys(tri + 1 + yBase)
                ' In distance mode, value is the reciprocal of the smallest bounded distance term
                ' over all entries, with maxDistance as the starting cap.
                If useDistances Then
                    pointX = sampleX + originX
                    pointY = sampleY + originY
                    nearest = maxDistance
                    lastEntry = entryCount
                    For entryIndex = 1 To lastEntry
                        entry = entries(entryIndex + entriesBase - 1)
                        ' Negative entries name nodes. The term is a quarter of the squared
                        ' distance, that is (d/2)^2, bounded below by nodeLimits.
                        If entry < 0 Then
                            entry = 0 - entry
                            distance = (nodes(1, entry) - pointX) ^ 2 + (nodes(2, entry) - pointY) ^ 2
                            distance = Max(0.25 * distance, nodeLimits(entry + nodeLimitsBase - 1))
                            nearest = Min(nearest, distance)
                        Else
                            ' Positive entries name the edge from edgeNodes(entry) to
                            ' edgeNodes(entry + 1). On the last entry a positive closingEntry
                            ' replaces entry + 1, so the final edge can wrap to the start.
                            nextEntry = entry + 1
                            If entryIndex = entryCount And closingEntry > 0 Then
                                nextEntry = closingEntry
                            End If
                            nodeIndex = edgeNodes(nextEntry + edgeNodesBase - 1)
                            toX = pointX - nodes(1, nodeIndex)
                            toY = pointY - nodes(2, nodeIndex)
                            edgeX = nodes(1, edgeNodes(entry + edgeNodesBase - 1)) - nodes(1, nodeIndex)
                            edgeY = nodes(2, edgeNodes(entry + edgeNodesBase - 1)) - nodes(2, nodeIndex)
                            ' This is the squared point-to-segment distance. A negative projection
                            ' from the edge's second node means that node is nearest. After
                            ' shifting to the first node, a non-negative projection means the
                            ' first node is nearest. Otherwise the distance is cross^2 / |edge|^2.
                            If toX * edgeX + toY * edgeY < 0.0 Then
                                distance = toX ^ 2 + toY ^ 2
                            Else
                                toX -= edgeX
                                toY -= edgeY
                                If toX * edgeX + toY * edgeY >= 0.0 Then
                                    distance = toX ^ 2 + toY ^ 2
                                Else
                                    distance = (edgeX * toY - edgeY * toX) ^ 2 / (edgeX ^ 2 + edgeY ^ 2)
                                End If
                            End If
                            ' Edge terms get the same halving, bounded below by edgeLimits.
                            distance = Max(0.25 * distance, edgeLimits(entry + edgeLimitsBase - 1))
                            nearest = Min(nearest, distance)
                        End If
                    Next
                    value = 1.0 / nearest
                Else
                    value = defaultValue
                End If
                ' cellSum becomes the quadrature mean of value over the triangle, and
                ' cellSquareSum the mean of value^2.
                weighted = weights(sample) * value
                cellSum += weighted
                cellSquareSum += weighted * value
            Next
            densities(tri + densitiesBase) = cellSum
            ' Each mean times the signed area adds to the integrals of value and value^2 over the
            ' fan.
            total = total + cellSum * area
            sumSquares += cellSquareSum * area
        Next
        mean = total / totalArea
        ' Variance is E[v^2] - mean^2. Rounding can make it slightly negative, so it is clamped to
        ' 0 before the square root.
        deviation = sumSquares / totalArea - mean ^ 2
        deviation = Math.Sqrt(Max(deviation, 0.0))
    End Sub

    ''' <summary>
    ''' Grows a run of fan triangles (origin, P(i), P(i + 1)) outward from the one with the largest
    ''' value, taking the side with the larger value at each step. Growth stops when a value falls
    ''' below valueLimit or the accumulated area passes areaLimit. The two ends of the run then seed
    ''' ResolvePairs.
    ''' </summary>
    Public Sub FindSupportPair(ByRef minAngle As Double,
                               ByRef pointCount As Integer,
                               ByRef xs As Double(),
                               xBase As Integer,
                               ByRef ys As Double(),
                               yBase As Integer,
                               ByRef areaLimit As Double,
                               ByRef valueLimit As Double,
                               ByRef values As Double(),
                               valuesBase As Integer,
                               ByRef links As Integer(),
                               linksBase As Integer,
                               ByRef linkAngles As Double(),
                               ByRef first As Integer,
                               ByRef second As Integer)
        Dim lower As Integer
        Dim peak As Integer
        Dim candidate As Integer
        Dim upper As Integer
        Dim lowerPair As Integer() = New Integer(2) {}
        Dim upperPair As Integer() = New Integer(2) {}
        Dim increment As Double
        Dim swept As Double
        Dim originX As Double
        Dim originY As Double
        Dim lastIndex As Integer

        peak = 0
        lastIndex = pointCount - 1
        ' peak is the first index holding the maximum, because only a strictly larger value
        ' replaces it.
        For candidate = 1 To lastIndex
            If values(peak + valuesBase) < values(candidate + valuesBase) Then
                peak = candidate
            End If
        Next
        ' swept accumulates x_i*y_{i+1} - x_{i+1}*y_i, which is twice each fan triangle's signed
        ' area. areaLimit is therefore compared with double the area. Index pointCount is read
        ' when peak is the last point.
        swept = xs(peak + xBase) * ys(peak + 1 + yBase) - xs(peak + 1 + xBase) * ys(peak + yBase)
        ' lower and upper are the next triangles on either side, wrapping over 0..pointCount - 1.
        ' The run covers the triangles from lower + 1 to upper - 1.
        lower = peak - 1
        If lower < 0 Then
            lower = pointCount - 1
        End If
        upper = peak + 1
        If pointCount <= upper Then
            upper = 0
        End If
        Do
            ' Ties go to the lower side.
            If values(upper + valuesBase) <= values(lower + valuesBase) Then
                candidate = lower
            Else
                candidate = upper
            End If
            If values(candidate + valuesBase) < valueLimit Then
                Exit Do
            End If
            increment = xs(candidate + xBase) * ys(candidate + 1 + yBase) - xs(candidate + 1 + xBase) * ys(candidate + yBase)
            swept += increment
            ' The triangle that overshoots has already been added to swept, but its side is not
            ' advanced, so it stays outside the run.
            If areaLimit < swept Then
                Exit Do
            End If
            If candidate <> lower Then
                upper = upper + 1
                If pointCount <= upper Then
                    upper = 0
                End If
            Else
                lower = lower - 1
                If lower < 0 Then
                    lower = pointCount - 1
                End If
            End If
        Loop
        ' The run now spans points lower + 1 through upper, so lower is moved onto its first
        ' point, wrapping if needed.
        lower = lower + 1
        If pointCount <= lower Then
            lower = 0
        End If
        Dim limit As Double = Center
        originX = 0.0
        originY = 0.0
        ' If the VertexAngle at the origin between upper and lower exceeds Center, the two ends
        ' are swapped.
        If limit < VertexAngle(xs(upper + xBase), ys(upper + yBase), originX, originY, xs(lower + xBase), ys(lower + yBase)) Then
            candidate = lower
            lower = upper
            upper = candidate
        End If
        ' Each end is paired with its neighbor outside the run, so ResolvePairs tries four chords.
        ' Slot 0 of each pair array is unused.
        lowerPair(1) = lower
        lowerPair(2) = lower - 1
        If lowerPair(2) < 0 Then
            lowerPair(2) = pointCount - 1
        End If
        upperPair(1) = upper
        upperPair(2) = upper + 1
        If pointCount <= upperPair(2) Then
            upperPair(2) = 0
        End If
        ResolvePairs(minAngle, xs, xBase, ys, yBase, links, linksBase, linkAngles, lowerPair, upperPair, first, second)
    End Sub

    ''' <summary>
    ''' Tries each chord between lowerCandidates(1..2) and upperCandidates(1..2), skipping identical
    ''' points, and keeps the pair whose smallest split angle is largest. At each end the angle
    ''' limit is the point's linkAngles value, or Center when its link is not positive. The chord
    ''' splits that limit into VertexAngle to the next point and the remainder.
    ''' </summary>
    Public Sub ResolvePairs(ByRef minAngle As Double,
                            ByRef xs As Double(),
                            xBase As Integer,
                            ByRef ys As Double(),
                            yBase As Integer,
                            ByRef links As Integer(),
                            linksBase As Integer,
                            ByRef linkAngles As Double(),
                            ByRef lowerCandidates As Integer(),
                            ByRef upperCandidates As Integer(),
                            ByRef first As Integer,
                            ByRef second As Integer)
        Dim link As Integer
        Dim angleAtUpper As Double
        Dim score As Double
        Dim lowerLimit As Double
        Dim upperLimit As Double
        Dim angleAtLower As Double
        Dim lowerPoint As Integer
        Dim upperPoint As Integer
        Dim lowerSlot As Integer
        Dim upperSlot As Integer
        Dim best As Double = 0.0

        For lowerSlot = 1 To 2
            lowerPoint = lowerCandidates(lowerSlot)
            link = links(lowerPoint + linksBase)
            If 0 >= link Then
                lowerLimit = Center
            Else
                lowerLimit = linkAngles(link)
            End If
            For upperSlot = 1 To 2
                upperPoint = upperCandidates(upperSlot)
                If lowerPoint <> upperPoint Then
                    link = links(upperPoint + linksBase)
                    If link <= 0 Then
                        upperLimit = Center
                    Else
                        upperLimit = linkAngles(link)
                    End If
                    ' angleAtLower is the VertexAngle from upperPoint through lowerPoint to
                    ' lowerPoint + 1, so xs/ys must hold that next index even for the last point.
                    angleAtLower = VertexAngle(xs(upperPoint + xBase), ys(upperPoint + yBase), xs(lowerPoint + xBase), ys(lowerPoint + yBase), xs(lowerPoint + 1 + xBase), ys(lowerPoint + 1 + yBase))
                    angleAtUpper = VertexAngle(xs(lowerPoint + xBase), ys(lowerPoint + yBase), xs(upperPoint + xBase), ys(upperPoint + yBase), xs(upperPoint + 1 + xBase), ys(upperPoint + 1 + yBase))
                    ' Example: angleAtLower 0.5 under limit 2.0 and angleAtUpper 1.0 under limit
                    ' 1.2 give min(0.5, 1.5, 1.0, 0.2) = 0.2.
                    score = MinOf4(angleAtLower, lowerLimit - angleAtLower, angleAtUpper, upperLimit - angleAtUpper)
                    ' With <=, a later pair wins a tie, and a score of exactly 0 still records.
                    ' Negative scores never record, so first and second then keep their incoming
                    ' values.
                    If best <= score Then
                        best = score
                        first = lowerPoint
                        second = upperPoint
                    End If
                End If
            Next
        Next
        ' first = -1 signals that no chord reached minAngle. second may still hold the upper point
        ' of the best pair.
        If best < minAngle Then
            first = -1
        End If
    End Sub

    ''' <summary>
    ''' Keeps the points whose linked angle is below Center - Tolerance and lets FindEndpoints
    ''' choose two of them, then maps those back to indices in xs/ys. It then finds where the ring
    ''' crosses the chord's midpoint on each side, and passes the edges found there to ResolvePairs.
    ''' </summary>
    Public Sub ClipPolygon(ByRef minAngle As Double,
                           ByRef pointCount As Integer,
                           ByRef xs As Double(),
                           xBase As Integer,
                           ByRef ys As Double(),
                           yBase As Integer,
                           ByRef links As Integer(),
                           linksBase As Integer,
                           ByRef linkAngles As Double(),
                           ByRef first As Integer,
                           ByRef second As Integer,
                           ByRef work As Double(),
                           workBase As Integer)
        Dim midX As Double
        Dim deltaX As Double
        Dim side As Double
        Dim midY As Double
        Dim link As Integer
        Dim index As Integer
        Dim kept As Integer
        Dim lowerPair As Integer() = New Integer(2) {}
        Dim upperPair As Integer() = New Integer(2) {}
        Dim deltaY As Double
        Dim limit As Double = Center - Tolerance
        Dim yOffset As Integer
        Dim lastIndex As Integer

        ' work holds the kept x values at workBase + 1 .. workBase + kept, and the y values
        ' pointCount slots later.
        kept = 0
        lastIndex = pointCount - 1
        For index = 0 To lastIndex
            link = links(index + linksBase)
            If link > 0 AndAlso linkAngles(link) < limit Then
                kept = kept + 1
                work(kept + workBase) = xs(index + xBase)
                work(kept + pointCount + workBase) = ys(index + yBase)
            End If
        Next
        yOffset = workBase + pointCount + 1
        ' first and second are then used as 1-based positions in the kept list. The rest runs only
        ' while ErrorCode is 0; it is not reset here, so an earlier nonzero code also skips it.
        FindEndpoints(kept, work, workBase + 1, work, yOffset, first, second, side)
        If ErrorCode = 0 Then
            If first > second Then
                index = first
                first = second
                second = index
            End If
            ' (midX, midY) is the chord's midpoint moved perpendicular to the chord by half its
            ' length.
            deltaY = work(second + pointCount + workBase) - work(first + pointCount + workBase)
            deltaX = work(first + workBase) - work(second + workBase)
            midX = 0.5 * (work(first + workBase) + work(second + workBase) - deltaY)
            midY = 0.5 * (work(first + pointCount + workBase) + work(second + pointCount + workBase) - deltaX)

            ' Kept position k came from an xs index of at least k - 1, so the search starts there.
            ' Coordinates must match exactly, and the first equal point wins.
            index = first - 1
            Do
                If xs(index + xBase) = work(first + workBase) And ys(index + yBase) = work(first + pointCount + workBase) Then
                    first = index
                    Exit Do
                End If
                index = index + 1
            Loop
            ' The second point comes after the first in xs, so its search starts at the larger of
            ' second - 1 and first + 1. Max returns a Double, hence the CInt.
            index = CInt(Max(second - 1, first + 1))
            Do
                If xs(index + xBase) = work(second + workBase) And ys(index + yBase) = work(second + pointCount + workBase) Then
                    second = index
                    Exit Do
                End If
                index = index + 1
            Loop

            index = first + 1
            Do
                ' side is the dot product of (P - mid) with the chord direction from first to
                ' second. It is negative before the midpoint along that direction and non-negative
                ' at or past it.
                side = deltaY * (ys(index + yBase) - midY) - deltaX * (xs(index + xBase) - midX)
                If side >= 0.0 Then
                    ' The edge whose end first reaches the midpoint becomes the lower pair.
                    lowerPair(1) = index - 1
                    lowerPair(2) = index
                    Exit Do
                End If
                index = index + 1
            Loop

            ' Scanning from second onward, and wrapping to 0 at pointCount, the first point at or
            ' before the midpoint ends the upper pair. When that point is 0, its predecessor is
            ' pointCount - 1.
            index = second + 1
            Do
                If index >= pointCount Then
                    index = 0
                End If
                side = deltaY * (ys(index + yBase) - midY) - deltaX * (xs(index + xBase) - midX)
                If side <= 0.0 Then
                    upperPair(1) = index - 1
                    upperPair(2) = index
                    If index <= 0 Then
                        upperPair(1) = pointCount - 1
                    End If
                    Exit Do
                End If
                index = index + 1
            Loop

            ResolvePairs(minAngle, xs, xBase, ys, yBase, links, linksBase, linkAngles, lowerPair, upperPair, first, second)
        End If
    End Sub

End Class
