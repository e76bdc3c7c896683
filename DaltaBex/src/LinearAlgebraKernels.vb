''' <summary>
''' Solves symmetric linear systems and symmetric eigenvalue problems on matrices held in compact
''' band or skyline (variable-band) form, overwriting the caller's arrays with results. GaussSolve
''' eliminates a banded system directly. CholeskyFactor must run on a skyline array before
''' CholeskySolve reuses that factor for a load vector. BandReduce turns a symmetric band matrix
''' into diagonal and off-diagonal vectors, and TridiagonalEigenvalues expects exactly that e(i)
''' layout. Most routines report progress through Solver.FrmAnalysisEventManager while they run.
''' </summary>
Module LinearAlgebraKernels

    ''' <summary>
    ''' Gaussian elimination without pivoting on a symmetric band matrix that stores only the upper
    ''' half: a(i,1) is the diagonal and a(i,l) is entry (i, i+l-1). It overwrites a with the
    ''' reduced band, and b returns the solution.
    ''' </summary>
    Public Sub GaussSolve(ByRef iw As Integer, ByRef neq As Integer, ByRef a(,) As Double, ByRef b() As Double)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim p As Integer
        Dim n As Integer = neq
        Dim nbw As Integer = iw
        Dim nm1 As Integer = n - 1
        Dim cf As Double

        Solver.FrmAnalysisEventManager.RaiseProgressBar4MaxChanged(nm1)
        For k = 1 To nm1
            Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(k)
            ' Each later row within the band takes the elimination. Row i = k+l-1 uses a(k,l) as
            ' its column-k entry, which relies on symmetry.
            i = k + 1
            For l = 2 To nbw
                ' With nbw=3, for k=1 and l=2: cf = a(1,2)/a(1,1). Then a(2,1) -= cf*a(1,2) and
                ' a(2,2) -= cf*a(1,3), and the third term is skipped because j reaches 4.
                cf = a(k, l) / a(k, 1)
                j = l
                For m = 1 To nbw
                    ' Offset j of row k and offset m of row i refer to the same column. Past the
                    ' band edge, row k has no stored entry.
                    If j <= nbw Then
                        a(i, m) = a(i, m) - cf * a(k, j)
                        j = j + 1
                    End If
                Next m
                b(i) = b(i) - cf * b(k)
                i = i + 1
                ' Near the last rows, fewer than nbw-1 rows remain below k.
                If i > n Then Exit For
            Next l
        Next k

        Solver.FrmAnalysisEventManager.RaiseProgressBar4MinChanged(0)
        Solver.FrmAnalysisEventManager.RaiseProgressBar4MaxChanged(n)
        For k = 1 To n
            Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(n - 1)
            j = n + 1
            ' Back substitution runs i from n down to 1, because j-k = n+1-k.
            i = j - k
            b(i) = b(i) / a(i, 1)
            For p = 1 To i - 1
                ' l is the band offset of column i within row p. Rows farther than nbw-1 above i
                ' have no entry in that column.
                l = i + 1 - p
                If l <= nbw Then
                    b(p) = b(p) - a(p, l) * b(i)
                End If
            Next p
        Next k
    End Sub

    ''' <summary>
    ''' Factors a symmetric positive definite skyline matrix in place into its lower Cholesky
    ''' factor. Row i occupies kv(kdiag(i-1)+1 .. kdiag(i)) and ends at its diagonal. For example,
    ''' kdiag = 1,3,4 gives row 2 columns 1..2 and row 3 only its diagonal. A non-positive pivot
    ''' produces the square root of a negative number.
    ''' </summary>
    Public Sub CholeskyFactor(ByRef kv() As Double, ByRef kdiag() As Integer, ByRef neq As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim ki As Integer
        Dim kj As Integer
        Dim l As Integer
        Dim ll As Integer
        Dim m As Integer
        Dim x As Double

        Solver.FrmAnalysisEventManager.RaiseProgressBar4MaxChanged(neq)
        kv(1) = System.Math.Sqrt(kv(1))
        For i = 2 To neq
            Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(i)
            ' Entry (i,j) lives at kv(ki+j). l is the first stored column of row i; for row 2
            ' above, ki=1 and l=1.
            ki = kdiag(i) - i
            l = kdiag(i - 1) - ki + 1
            For j = l To i
                x = kv(ki + j)
                kj = kdiag(j) - j
                If j <> 1 Then
                    ll = kdiag(j - 1) - kj + 1
                    ' The dot product covers only the columns that both row i and row j store.
                    If l > ll Then ll = l
                    If ll <> j Then
                        m = j - 1
                        For k = ll To m
                            x = x - kv(ki + k) * kv(kj + k)
                        Next k
                    End If
                End If
                ' When j reaches i, this divides by the old diagonal, but the next step overwrites
                ' that value with the square root of x.
                kv(ki + j) = x / kv(kj + j)
            Next j
            kv(ki + i) = System.Math.Sqrt(x)
        Next i
    End Sub

    ''' <summary>
    ''' Uses the factor from CholeskyFactor to solve in place: a forward pass with L, then a
    ''' backward pass with its transpose. loads returns the solution.
    ''' </summary>
    Public Sub CholeskySolve(ByRef kv() As Double, ByRef loads() As Double, ByRef kdiag() As Integer, ByRef neq As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim ki As Integer
        Dim l As Integer
        Dim m As Integer
        Dim it As Integer
        Dim x As Double

        Solver.FrmAnalysisEventManager.RaiseProgressBar4MinChanged(0)
        Solver.FrmAnalysisEventManager.RaiseProgressBar4MaxChanged(neq)
        ' The forward pass takes each row's stored entries as a dot product against the unknowns
        ' already solved.
        loads(1) = loads(1) / kv(1)
        For i = 2 To neq
            Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(i)
            ki = kdiag(i) - i
            l = kdiag(i - 1) - ki + 1
            x = loads(i)
            If l <> i Then
                m = i - 1
                For j = l To m
                    x = x - kv(ki + j) * loads(j)
                Next j
            End If
            loads(i) = x / kv(ki + i)
        Next i

        ' The backward pass goes column-wise. i runs from neq down to 2, and each solved x is
        ' subtracted from the rows above through row i's stored entries.
        For it = 2 To neq
            i = neq + 2 - it
            ki = kdiag(i) - i
            x = loads(i) / kv(ki + i)
            loads(i) = x
            l = kdiag(i - 1) - ki + 1
            If l <> i Then
                m = i - 1
                For k = l To m
                    loads(k) = loads(k) - x * kv(ki + k)
                Next k
            End If
        Next it
        ' Row 1 has no entries to the left, so it is finished last with a single division.
        loads(1) = loads(1) / kv(1)
    End Sub

    ''' <summary>
    ''' Applies symmetric Gaussian elimination updates to a skyline matrix in place: a(k,i) -=
    ''' a(i,j)/a(j,j) * a(k,j) for every pair that lies inside the profile. The size comes from
    ''' kdiag's upper bound, not from the other arguments.
    ''' </summary>
    Public Sub SparseColumnUpdate(ByRef kv() As Double, ByRef kdiag() As Integer, ByRef neq As Integer, ByRef nb As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim cnt As Integer
        Dim ip As Integer
        Dim off As Integer
        Dim kk As Integer
        Dim kc As Integer
        Dim prev As Integer
        Dim piv As Double
        Dim fac As Double
        Dim n As Integer = UBound(kdiag, 1)

        For j = 1 To n - 1
            piv = kv(kdiag(j))
            cnt = 0
            For i = j + 1 To n
                cnt = cnt + 1
                ' cnt = i-j, so ip addresses entry (i,j) in row i. If ip is not beyond kdiag(i-1),
                ' column j lies left of row i's profile and there is nothing to eliminate.
                ip = kdiag(i) - cnt
                If ip - kdiag(i - 1) <= 0 Then Continue For
                fac = kv(ip) / piv
                off = -1
                For k = i To n
                    off = off + 1
                    ' off = k-i, so kk addresses (k,i) and kc addresses (k,j). The update is
                    ' skipped when column j is outside row k's profile.
                    kk = kdiag(i + off) - off
                    kc = kk - cnt
                    prev = kdiag(i + off - 1)
                    If kc - prev <= 0 Then Continue For
                    kv(kk) = kv(kk) - fac * kv(kc)
                Next k
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' Finds all eigenvalues of a symmetric tridiagonal matrix by implicit QL iteration with
    ''' shifts. d returns them in ascending order. ifail=1 means some eigenvalue needed more than
    ''' itmax sweeps, and in that case d is left partly processed.
    ''' </summary>
    Public Sub TridiagonalEigenvalues(ByRef d() As Double, ByRef e() As Double, ByRef acheps As Double, ByRef ifail As Integer, ByRef nn As Integer, ByRef itmax As Integer)
        Dim i As Integer
        Dim m As Integer
        Dim l As Integer
        Dim iter As Integer
        Dim l1 As Integer
        Dim mml As Integer
        Dim ii As Integer
        Dim found As Integer
        Dim b As Double
        Dim f As Double
        Dim h As Double
        Dim g As Double
        Dim p As Double
        Dim r As Double
        Dim c As Double
        Dim s As Double
        Dim n As Integer = UBound(d, 1)

        If n <> 1 Then
            For i = 2 To n
                ' The input e(i) couples rows i-1 and i. After the shift, e(i) couples i and i+1.
                e(i - 1) = e(i)
            Next i
        End If
        ' The zero at e(n) guarantees that the search for a negligible off-diagonal always stops
        ' at m <= n.
        e(n) = 0.0#
        b = 0.0#
        f = 0.0#
        For l = 1 To n
            iter = 0
            h = acheps * (System.Math.Abs(d(l)) + System.Math.Abs(e(l)))
            ' b is the largest tolerance seen so far, so an off-diagonal is treated as zero
            ' relative to the bigger rows already handled.
            If b < h Then b = h
            For m = l To n
                If System.Math.Abs(e(m)) <= b Then Exit For
            Next m
            If m <> l Then
                Do
                    If iter = itmax Then
                        ifail = 1
                        Exit Sub
                    End If
                    iter = iter + 1
                    g = d(l)
                    h = d(l + 1) - g
                    ' The two branches compute the same root of the leading 2x2 block. The branch
                    ' is chosen by which of h and e(l) is larger, which keeps p from overflowing.
                    If System.Math.Abs(h) < System.Math.Abs(e(l)) Then
                        p = h * 0.5# / e(l)
                        r = System.Math.Sqrt(p * p + 1.0#)
                        h = p + r
                        If p < 0.0# Then h = p - r
                        d(l) = e(l) / h
                    Else
                        p = 2.0# * e(l) / h
                        r = System.Math.Sqrt(p * p + 1.0#)
                        d(l) = e(l) * p / (1.0# + r)
                    End If
                    ' h is the shift, removed from the whole active diagonal. f accumulates the
                    ' shifts, and d(l)+f later restores the true eigenvalue.
                    h = g - d(l)
                    l1 = l + 1
                    If l1 <= n Then
                        For i = l1 To n
                            d(i) = d(i) - h
                        Next i
                    End If
                    f = f + h
                    p = d(m)
                    c = 1.0#
                    s = 0.0#
                    mml = m - 1
                    For ii = l To mml
                        ' Plane rotations sweep from row m-1 up to row l. Each step picks the
                        ' ratio with magnitude at most 1 before taking the square root.
                        i = mml - ii + l
                        g = c * e(i)
                        h = c * p
                        If System.Math.Abs(p) >= System.Math.Abs(e(i)) Then
                            c = e(i) / p
                            r = System.Math.Sqrt(c * c + 1.0#)
                            e(i + 1) = s * p * r
                            s = c / r
                            c = 1.0# / r
                        Else
                            c = p / e(i)
                            r = System.Math.Sqrt(c * c + 1.0#)
                            e(i + 1) = s * e(i) * r
                            s = 1.0# / r
                            c = c / r
                        End If
                        p = c * d(i) - s * g
                        d(i + 1) = h + s * (c * g + s * d(i))
                    Next ii
                    e(l) = s * p
                    d(l) = c * p
                Loop Until System.Math.Abs(e(l)) <= b
            End If
            ' Insertion sort places the new eigenvalue into d(1..l), keeping that prefix
            ' ascending.
            p = d(l) + f
            found = 0
            If l <> 1 Then
                For ii = 2 To l
                    i = l - ii + 2
                    If p >= d(i - 1) Then
                        found = 1
                        Exit For
                    End If
                    d(i) = d(i - 1)
                Next ii
            End If
            If found = 0 Then i = 1
            d(i) = p
            ifail = 0
        Next l
    End Sub

    ''' <summary>
    ''' Reduces a symmetric band matrix with m superdiagonals to tridiagonal form using Givens
    ''' rotations. a(i,1) is the diagonal and a(i,k+1) is entry (i,i+k). Each rotation that creates
    ''' an entry outside the band is chased down by steps of m. d and e end up in the layout that
    ''' TridiagonalEigenvalues reads.
    ''' </summary>
    Public Sub BandReduce(ByRef a(,) As Double, ByRef d() As Double, ByRef e() As Double, ByRef nd As Integer, ByRef ne As Integer)
        Dim k As Integer
        Dim maxr As Integer
        Dim ir As Integer
        Dim irr As Integer
        Dim kr As Integer
        Dim j As Integer
        Dim jm As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i As Integer
        Dim jj As Integer
        Dim lim As Integer
        Dim x As Double
        Dim g As Double
        Dim c As Double
        Dim s As Double
        Dim s2 As Double
        Dim c2 As Double
        Dim cs As Double
        Dim u As Double
        Dim u1 As Double
        Dim n As Integer = UBound(a, 1)
        Dim m As Integer = UBound(a, 2) - 1
        Dim n2 As Integer = n - 2

        If n2 >= 1 Then
            For k = 1 To n2
                Solver.ControlloInterruzione()
                maxr = m
                ' In the last columns, fewer than m superdiagonals remain.
                If n - k < m Then maxr = n - k
                For ir = 2 To maxr
                    ' Entries of row k are annihilated from the outermost one inward. Each
                    ' rotation acts in the plane of columns kr-1 and kr.
                    irr = 2 + maxr - ir
                    kr = k + irr
                    For j = kr To n Step m
                        If j <> kr Then
                            ' x is the out-of-band entry at (j-m-1, j) left by the previous
                            ' rotation. Once it is negligible, chasing stops.
                            If System.Math.Abs(x) < 1.1754943508222875E-38 Then Exit For
                            jm = j - m
                            g = -a(jm - 1, m + 1) / x
                            i1 = j - m
                        Else
                            If System.Math.Abs(a(k, irr + 1)) < 1.1754943508222875E-38 Then Exit For
                            g = -a(k, irr) / a(k, irr + 1)
                            i1 = k
                        End If
                        c = 1.0# / System.Math.Sqrt(1.0# + g * g)
                        s = g * c
                        s2 = s * s
                        c2 = c * c
                        cs = s * c
                        ' This applies the similarity rotation to the 2x2 diagonal block of rows
                        ' j-1 and j.
                        u = s2 * a(j - 1, 1) - 2.0# * cs * a(j - 1, 2) + c2 * a(j, 1)
                        u1 = c2 * a(j - 1, 1) + 2.0# * cs * a(j - 1, 2) + s2 * a(j, 1)
                        a(j - 1, 2) = cs * (a(j - 1, 1) - a(j, 1)) + (s2 - c2) * a(j - 1, 2)
                        a(j - 1, 1) = u
                        a(j, 1) = u1
                        i2 = j - 2
                        ' Entries above the block in columns j-1 and j sit at offsets jj and jj+1
                        ' of row i.
                        For i = i1 To i2
                            jj = j - i
                            u = s * a(i, jj) - c * a(i, jj + 1)
                            a(i, jj + 1) = c * a(i, jj) + s * a(i, jj + 1)
                            a(i, jj) = u
                        Next i
                        jm = j - m
                        If j <> kr Then
                            ' Rotating zeroes x and leaves the rotated value here.
                            a(jm - 1, m + 1) = s * a(jm - 1, m + 1) - c * x
                        End If
                        lim = m - 1
                        If n - j < m - 1 Then lim = n - j
                        If lim > 0 Then
                            For i = 1 To lim
                                ' Entries to the right: (j-1, j+i) is at offset i+2 and (j, j+i)
                                ' is at offset i+1.
                                u = s * a(j - 1, i + 2) - c * a(j, i + 1)
                                a(j, i + 1) = c * a(j - 1, i + 2) + s * a(j, i + 1)
                                a(j - 1, i + 2) = u
                            Next i
                        End If
                        If j + m <= n Then
                            ' The rotation spills into (j-1, j+m), just outside the band. It is
                            ' kept in x for the next j.
                            x = -c * a(j, m + 1)
                            a(j, m + 1) = s * a(j, m + 1)
                        End If
                    Next j
                Next ir
            Next k
        End If
        ' e(1) is unused padding. e(i) holds the coupling between rows i-1 and i.
        e(1) = 0.0#
        For i = 1 To n
            d(i) = a(i, 1)
        Next i
        If 2 <= n Then
            For i = 2 To n
                e(i) = a(i - 1, 2)
            Next i
        End If
    End Sub

End Module
