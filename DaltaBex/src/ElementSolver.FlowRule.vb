' Computes stress-invariant terms for a Mohr-Coulomb elastoplastic law: a yield-function value,
' the derivatives of a potential that uses a dilation angle, and three 4x4 matrices built from one
' stress vector. The routines share no state and work only through their ByRef arguments. Angles
' phi and psi are in degrees, and theta is in radians.
Imports System.Math

Partial Module ElementSolver
    ''' <summary>
    ''' Reads stress as 1-based (sx, sy, txy, sz), with shear third. It zeroes m1, m2 and m3 first,
    ''' so only the entries set below are nonzero. Example: sx=30 with the rest 0 gives a mean of
    ''' 10, so m1's nine ones become 1/90, and m3(1,1)=20/3.
    ''' </summary>
    Public Sub BuildInvariantMatrices(ByRef stress() As Double, ByRef m1(,) As Double, ByRef m2(,) As Double, ByRef m3(,) As Double)
        Dim i As Short
        Dim j As Short
        Dim sx As Double
        Dim sy As Double
        Dim txy As Double
        Dim sz As Double
        Dim dx As Double
        Dim dy As Double
        Dim dz As Double
        Dim sigm As Double
        sx = stress(1)
        sy = stress(2)
        txy = stress(3)
        sz = stress(4)
        ' These are the deviatoric normal stresses, and they always sum to zero.
        dx = (2 * sx - sy - sz) / 3
        dy = (2 * sy - sz - sx) / 3
        dz = (2 * sz - sx - sy) / 3
        sigm = (sx + sy + sz) / 3
        For i = 1 To 4
            For j = 1 To 4
                m1(i, j) = 0
                m2(i, j) = 0
                m3(i, j) = 0
            Next j
        Next i
        m1(1, 1) = 1
        m1(1, 2) = 1
        m1(2, 1) = 1
        m1(1, 4) = 1
        m1(4, 1) = 1
        m1(2, 2) = 1
        m1(2, 4) = 1
        m1(4, 2) = 1
        m1(4, 4) = 1
        ' With zero mean stress, m1 is left as unscaled ones.
        If 9 * sigm <> 0 Then
            For i = 1 To 4
                For j = 1 To 4
                    m1(i, j) = m1(i, j) / (9 * sigm)
                Next j
            Next i
        End If
        ' Normal rows hold 2/3 on the diagonal and -1/3 between pairs, and the shear diagonal
        ' holds 2.
        m2(1, 1) = 0.666666666666
        m2(2, 2) = 0.666666666666
        m2(4, 4) = 0.666666666666
        m2(3, 3) = 2
        m2(2, 4) = -0.333333333333
        m2(4, 2) = -0.333333333333
        m2(1, 2) = -0.333333333333
        m2(2, 1) = -0.333333333333
        m2(1, 4) = -0.333333333333
        m2(4, 1) = -0.333333333333
        m3(1, 1) = dx / 3
        m3(2, 4) = dx / 3
        m3(4, 2) = dx / 3
        m3(2, 2) = dy / 3
        m3(1, 4) = dy / 3
        m3(4, 1) = dy / 3
        m3(4, 4) = dz / 3
        m3(1, 2) = dz / 3
        m3(2, 1) = dz / 3
        m3(3, 3) = -dz
        m3(3, 4) = -2 * txy / 3
        m3(4, 3) = -2 * txy / 3
        m3(1, 3) = txy / 3
        m3(3, 1) = txy / 3
        m3(2, 3) = txy / 3
        m3(3, 2) = txy / 3
    End Sub

    ''' <summary>
    ''' 4*Atan(1) is pi. Example: phi=30 gives sin 0.5 and cos 0.866, so at theta=0, f = 0.5*sigm +
    ''' dsbar/sqrt(3) - 0.866*cohesion.
    ''' </summary>
    Public Sub ComputeYieldFunction(ByRef phi As Double, ByRef cohesion As Double, ByRef sigm As Double, ByRef dsbar As Double, ByRef theta As Double, ByRef f As Double)
        Dim phiRad As Double
        Dim snph As Double
        Dim csph As Double
        Dim csth As Double
        Dim snth As Double
        phiRad = phi * 4 * Atan(1) / 180
        snph = Sin(phiRad)
        csph = Cos(phiRad)
        csth = Cos(theta)
        snth = Sin(theta)
        f = snph * sigm + dsbar * (csth / Sqrt(3) - snth * snph / 3) - cohesion * csph
    End Sub

    ''' <summary>
    ''' dq1 is set before any check, so an early exit on a zero divisor leaves dq2 and dq3 at the
    ''' caller's values.
    ''' </summary>
    Public Sub ComputeLodeDerivatives(ByRef psi As Double, ByRef dsbar As Double, ByRef theta As Double, ByRef dq1 As Double, ByRef dq2 As Double, ByRef dq3 As Double)
        Dim psiRad As Double
        Dim snth As Double
        Dim snps As Double
        Dim sq3 As Double
        Dim c1 As Double
        Dim csth As Double
        Dim cs3th As Double
        Dim tn3th As Double
        Dim tnth As Double
        psiRad = psi * 4 * Atan(1) / 180
        snth = Sin(theta)
        snps = Sin(psiRad)
        sq3 = Sqrt(3)
        dq1 = snps
        ' Past about 29.3 degrees, tan(3*theta) grows without bound near ±30 degrees, so a fixed
        ' corner form is used, with c1 carrying theta's sign and dq3 set to 0.
        If Abs(snth) > 0.49 Then
            c1 = 1
            If snth < 0 Then
                c1 = -1
            End If
            If dsbar = 0 OrElse sq3 = 0 Then Exit Sub 'possible divide by 0
            dq2 = (sq3 * 0.5 - c1 * snps * 0.5 / sq3) * sq3 * 0.5 / dsbar
            dq3 = 0
            Exit Sub
        End If
        csth = Cos(theta)
        cs3th = Cos(3 * theta)
        tn3th = Tan(3 * theta)
        If csth = 0 Then Exit Sub 'possible divide by 0
        tnth = snth / csth
        If dsbar = 0 Then Exit Sub 'possible divide by 0
        If sq3 = 0 Then Exit Sub 'possible divide by 0
        ' Example: psi=0 and theta=0 give dq2 = 0.866/dsbar and dq3 = 0.
        dq2 = sq3 * csth / dsbar * (1 + tnth * tn3th + snps * (tn3th - tnth) / sq3) * 0.5
        If cs3th * dsbar * dsbar = 0 Then Exit Sub 'possible divide by 0
        dq3 = 1.5 * (sq3 * snth + snps * csth) / (cs3th * dsbar * dsbar)
    End Sub
End Module
