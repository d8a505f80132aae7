' Designs a rectangular ("R") or circular ("C") column section for axial load P and moments EMX
' and EMY, with the design settings read from ColumnDesignForm. Each pass adds slenderness moments
' and raises moments to the minimum-eccentricity value. It then steps the ratio OMEGA up by 0.01
' until a biaxial interaction check passes. Past 0.26, DX or DY grows to the next CDEPTH size and
' the pass restarts at SPOT. The final steel area is raised to at least PMIN and passed to
' STEEL2COL for the bar layout, and STRX returns the intermediate values joined by carets.
Option Strict Off
Option Explicit On

Partial Public Class FootingCalculator

    ''' <summary>
    ''' DX, DY, P and AST are ByRef, so the caller sees the grown section, the final steel and a
    ''' negative P replaced by 10; EMX and EMY are ByVal, so added moments stay local.
    ''' </summary>
    Sub DCOL(ByRef MN, ByRef DX, ByRef DY, ByRef P, ByVal EMX, ByVal EMY, ByRef AST, ByRef TNR1, ByRef TDR1, ByRef TNR2, ByRef TDR2, ByRef DRT, ByRef SPT, ByRef H, ByRef STRX)
        Dim PCAPREC(13, 10) As Single, TPRECI(13, 10) As Single, RED(13, 10) As Single, DD(13, 10) As Single
        Dim PMIN, DIAM, TDIAM, FCK, FY1, COVER, KX, KY, W, Z, EX, EY, OMEGA, PU, PUZ, PBX, PBY, PBC, ALPHAX, ALPHAY, EXX, EYY, XX, YY, ZZ, MUX, MUY, A, B, IOV, EMX0, EMY0 As Single
        Dim EMIN, SLENDER As Boolean
        Dim SLENDX, SLENDY, GROWDX, GROWDY, j As Integer
        PMIN = ColumnDesignForm.pmin
        DIAM = ColumnDesignForm.diamain
        TDIAM = ColumnDesignForm.diatie
        EMIN = ColumnDesignForm.emin
        SLENDER = ColumnDesignForm.slender
        FCK = ColumnDesignForm.fck
        FY1 = ColumnDesignForm.fy1
        COVER = ColumnDesignForm.cover
        ' The adjusted cover over each side gives the ratios KX and KY that the chart routines
        ' take, so they are recomputed whenever a side changes.
        COVER = COVER + 10

        ''''''''''''''''''''''''''''''
        '''' INPUT CONSTANT DATA ''''
        If P < 0 Then P = 10
        EMX0 = EMX : EMY0 = EMY

' Sizing restarts here each time DX or DY grows. EMX and EMY go back to the moments passed in, so
' each pass adds the slenderness moments of its own size only once.
SPOT:
        EMX = EMX0 : EMY = EMY0
        KX = COVER / DX
        KY = COVER / DY
        ' W and Z are height over side in metres; with H = 3 and DX = 250, W = 12, which is not
        ' above 12, so the X axis is not treated as slender.
        W = H / (DX / 1000)
        Z = H / (DY / 1000)
        SLENDY = 0
        SLENDX = 0

        ''''''''''''''''''''''''''''''''''
        '''' INPUT EMEPI'S OF SLENDER ''''
        ''''''''''''''''''''''''''''''''''

        If SLENDER = True Then

            ' With one axis slender, its added moment is used in full, e.g. P = 1000, DX = 300, W
            ' = 16 gives EX = 1000 * 0.3 * 256 / 2000 = 38.4.
            If W > 12 And Z <= 12 Then
                SLENDX = 1
                EX = (P * (DX / 1000) * W ^ 2) / 2000
                EMX = EMX + EX
            End If

            If Z > 12 And W <= 12 Then
                SLENDY = 1
                EY = (P * (DY / 1000) * Z ^ 2) / 2000
                EMY = EMY + EY
            End If

            ' With both axes slender, each added moment is scaled by (PUZ - P) / (PUZ - PB),
            ' capped at 1, using an assumed OMEGA of 0.1 for the steel.
            If W > 12 And Z > 12 Then
                SLENDX = 1
                SLENDY = 1

                OMEGA = 0.1

                If MN = "R" Then
                    PU = (OMEGA * FCK)

                    '''''''''''''''''''''''
                    '''' AS TOTAL STEEL ''''
                    '''''''''''''''''''''''

                    AST = (PU / 100) * DX * DY
                    PUZ = ((0.45 * FCK) * (DX * DY - AST) + (0.75 * FY1) * AST) / 1000

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''' MAX CREEP COLLAPSE LOAD CAPACITY (X AXIS) ''''
                    '''' MAX CREEP COLLAPSE LOAD CAPACITY (Y AXIS) ''''
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Call FINDPBREC(FCK, FY1, DX, COVER, OMEGA, PBX)
                    Call FINDPBREC(FCK, FY1, DY, COVER, OMEGA, PBY)
                    ' FINDPBREC returns a factor that is scaled here by FCK * DX * DY / 1000 into
                    ' the same units as PUZ and P.
                    PBX = (PBX * FCK * DX * DY) / 1000
                    PBY = (PBY * FCK * DX * DY) / 1000

                    ALPHAX = ((PUZ - P) / (PUZ - PBX))
                    ALPHAY = ((PUZ - P) / (PUZ - PBY))

                    If ALPHAX > 1 Then ALPHAX = 1
                    If ALPHAY > 1 Then ALPHAY = 1

                    EX = (P * (DX / 1000) * W ^ 2) / 2000
                    EY = (P * (DY / 1000) * Z ^ 2) / 2000

                    EX = ALPHAX * EX
                    EY = ALPHAY * EY

                    EMX = EMX + EX
                    EMY = EMY + EY
                End If

                If MN = "C" Then
                    PU = (OMEGA * FCK)

                    '''''''''''''''''''''''
                    '''' AS TOTAL STEEL ''''
                    '''''''''''''''''''''''

                    AST = (PU / 100) * (3.14 / 4) * DX * DY
                    PUZ = ((0.45 * FCK) * (3.14 / 4 * DX * DY - AST) + (0.75 * FY1) * AST) / 1000

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '''' MAX CREEP COLLAPSE LOAD CAPACITY (X AXIS) ''''
                    '''' MAX CREEP COLLAPSE LOAD CAPACITY (Y AXIS) ''''
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Call FINDPBCIR(FCK, FY1, DX, COVER, OMEGA, PBC)
                    PBX = (PBC * FCK * DX * DY) / 1000
                    PBY = (PBC * FCK * DX * DY) / 1000

                    ALPHAX = ((PUZ - P) / (PUZ - PBX))
                    ALPHAY = ((PUZ - P) / (PUZ - PBY))

                    If ALPHAX > 1 Then ALPHAX = 1
                    If ALPHAY > 1 Then ALPHAY = 1

                    EX = (P * (DX / 1000) * W ^ 2) / 2000
                    EY = (P * (DY / 1000) * Z ^ 2) / 2000

                    EX = ALPHAX * EX
                    EY = ALPHAY * EY

                    EMX = EMX + EX
                    EMY = EMY + EY
                End If
            End If
        End If

        '''''''''''''''''
        '''' MIN MOMS ''''
        '''''''''''''''''
        EXX = ((H * 1000 / 500) + (DX / 30)) / 1000
        EYY = ((H * 1000 / 500) + (DY / 30)) / 1000

        If EXX <= 0.02 Then EXX = 0.02
        If EYY <= 0.02 Then EYY = 0.02

        EXX = P * EXX
        EYY = P * EYY

        ' The minimum moment applies only when EMIN is set and only raises a moment, never lowers
        ' it.
        If EMIN = True And EMX < EXX Then EMX = EXX
        If EMIN = True And EMY < EYY Then EMY = EYY

        ''''''''''''''''''''''''''''''''
        '''' OPTIMUM OMEGA ACCORDING
        '''' TO MAX LOAD
        ''''''''''''''''''''''''''''''''
        XX = (P * 1000) / ((FCK * DX * DY))
        YY = (EMX * 1000 ^ 2) / (FCK * DY * DX ^ 2)
        ZZ = (EMY * 1000 ^ 2) / (FCK * DX * DY ^ 2)

        ' Any MN other than "R" or "C" falls through into the rectangular branch.
        If MN = "R" Then GoTo RECT
        If MN = "C" Then GoTo CIRCUL

RECT:
        OMEGA = 0.01
LOOP1:
        ' Both capacities are read at the current OMEGA before the 0.26 limit is checked.
        Call FINDPBYFCKREC(FCK, FY1, KX, XX, YY, OMEGA, MUX)
        Call FINDPBYFCKREC(FCK, FY1, KY, XX, ZZ, OMEGA, MUY)

        If OMEGA > 0.26 Then GoTo GROWSECTION
        PU = OMEGA * FCK

        ''''''''''''''''''''''''''''''
        '''' ASTOTAL
        ''''''''''''''''''''''''''''''
        AST = (PU / 100) * DX * DY
        PUZ = ((0.45 * FCK) * (DX * DY - AST) + (0.75 * FY1) * AST) / 1000

        ''''''''''''''''''''''''''''''
        '''' ALPHA
        ''''''''''''''''''''''''''''''
        A = P / PUZ

        ' The exponent rises linearly with load ratio A; e.g. A = 0.5 gives B = 1 + 0.3 / 0.6 =
        ' 1.5.
        If A <= 0.2 Then B = 1
        If A > 0.2 And A <= 0.8 Then B = 1 + (A - 0.2) / 0.6
        If A > 0.8 Then B = 2

        ' The section passes when the summed ratios of demand to capacity for both axes do not
        ' exceed 1.
        IOV = (YY / MUX) ^ B + (ZZ / MUY) ^ B

        If IOV <= 1 Then GoTo SETSTEEL Else OMEGA = OMEGA + 0.01
        GoTo LOOP1

CIRCUL:
        OMEGA = 0.01
LOOP2:
        Call FindReinforcementRatioCircular(FCK, FY1, KX, XX, YY, OMEGA, MUX)
        Call FindReinforcementRatioCircular(FCK, FY1, KY, XX, ZZ, OMEGA, MUY)

        If OMEGA > 0.26 Then GoTo GROWSECTION
        PU = OMEGA * FCK

        ''''''''''''''''''''''''''''''
        '''' ASTOTAL
        ''''''''''''''''''''''''''''''
        AST = (PU / 100) * (3.14 / 4) * DX * DY
        PUZ = ((0.45 * FCK) * (3.14 / 4 * DX * DY - AST) + (0.75 * FY1) * AST) / 1000

        ''''''''''''''''''''''''''''''
        '''' ALPHA
        ''''''''''''''''''''''''''''''
        A = P / PUZ

        If A <= 0.2 Then B = 1
        If A > 0.2 And A <= 0.8 Then B = 1 + (A - 0.2) / 0.6
        If A > 0.8 Then B = 2

        IOV = (YY / MUX) ^ B + (ZZ / MUY) ^ B

        If IOV <= 1 Then GoTo SETSTEEL Else OMEGA = OMEGA + 0.01
        GoTo LOOP2

GROWSECTION:
        ' The side carrying the larger moment grows; equal moments grow DX.
        If EMX >= EMY Then GROWDX = 1 Else GROWDX = 0
        If EMX < EMY Then GROWDY = 1 Else GROWDY = 0

SPC:
        ' X is filled by CDEPTH with 25 candidate sizes; the loop takes the first entry larger
        ' than the growing side.
        Dim X(24) As Single
        CDEPTH(X)
SPOT3:
        For j = 0 To 24
            If GROWDX = 1 And X(j) > DX Then Exit For
            If GROWDY = 1 And X(j) > DY Then GoTo SPOT5
        Next j
        ' Past the largest entry the other side grows instead, as for the 2:1 limit below. With
        ' both sides the largest, the section keeps its size and takes the largest steel tried.
        If j > 24 And GROWDX = 1 And DY < X(24) Then GROWDX = 0 : GROWDY = 1 : GoTo SPOT3
        If j > 24 And GROWDY = 1 And DX < X(24) Then GROWDY = 0 : GROWDX = 1 : GoTo SPOT3
        If j > 24 Then
            PU = 0.26 * FCK
            AST = (PU / 100) * DX * DY
            If MN = "C" Then AST = AST * 3.14 / 4
            GoTo SETSTEEL
        End If

        ' A rectangle's long side is kept within twice the short side, so a larger step switches
        ' growth to the other side.
        If X(j) > 2 * DY And MN = "R" Then

            GROWDX = 0
            GROWDY = 1

            GoTo SPOT3

        End If

        ' A circle keeps DX and DY equal, so both take the new size.
        DX = X(j)
        If MN = "C" Then DY = X(j)
        GoTo SPOT

SPOT5:
        If X(j) > 2 * DX And MN = "R" Then
            GROWDY = 0
            GROWDX = 1
            GoTo SPOT3
        End If

        DY = X(j)
        If MN = "C" Then DX = X(j)
        GoTo SPOT

SETSTEEL:
        ' PMIN is a percentage of the gross area, using 3.14/4 * DX * DY for a circle.
        If PU < PMIN And MN = "R" Then AST = (PMIN / 100) * DX * DY
        If PU < PMIN And MN = "C" Then AST = (PMIN / 100) * (3.14 / 4) * DX * DY

        Call STEEL2COL(DX, DY, AST, TDR1, TNR1, TDR2, TNR2, DRT, SPT, DIAM, TDIAM)

        ' STRX order: slenderness flags X and Y, XX, YY, ZZ, PU, MUX, MUY, PUZ, A, B and IOV, each
        ' followed by a caret.
        STRX = SLENDX & "^" & SLENDY & "^" & Format(XX, "#0.000") & "^" & Format(YY, "#0.000") & "^" & Format(ZZ, "#0.000") & "^" & Format(PU, "#0.000") & "^" & Format(MUX, "#0.000") & "^" & Format(MUY, "#0.000") & "^" & Format(PUZ, "###") & "^" & Format(A, "#0.000") & "^" & Format(B, "#0.000") & "^" & Format(IOV, "#0.000") & "^"

    End Sub

End Class
