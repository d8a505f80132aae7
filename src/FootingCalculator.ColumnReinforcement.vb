' Sizes column steel for a footing design. STEEL2COL turns a required steel area into a bar
' arrangement and a tie spacing. CDEPTH fills a table of trial depths.
' FindReinforcementRatioCircular and FINDPBYFCKREC search for the smallest steel ratio over fck
' whose capacity covers a given axial load and moment, all in nondimensional form. Both searches
' start from pure compression and move the neutral axis up through the section, using stlstress
' and concstress to turn strain into stress. No method writes a field, so all results return
' through ByRef parameters.
Partial Public Class FootingCalculator
    Public Sub STEEL2COL(ByRef DX, ByRef DY, ByRef AST, ByRef TDR1, ByRef TNR1, ByRef TDR2, ByRef TNR2, ByRef DRT, ByRef SPT, ByRef DRMIN, ByRef DRSMIN)

        Dim KOUNT2 As Integer

        Dim STLBAR(6) As Single

        Dim DRBAR(6) As Single

        Dim ZZ1, ZZ2, Z3 As Integer

        Dim CRMAX, CRMAX1, CRMAX2, CRMAX3, CRMAX4, CRMAX5 As Single


        ' DIARODS must fill DRBAR indices 0 to 6. Areas use 3.14 for pi, so the area written back
        ' at the end uses the same constant.
        Call DIARODS(DRBAR)


        For KOUNT2 = 0 To 6

            STLBAR(KOUNT2) = 3.14 * (DRBAR(KOUNT2) ^ 2) / 4
        Next KOUNT2

        ' Tries each size in index order and takes the first pattern whose area reaches AST. The
        ' mixed patterns pair size KOUNT2 with size KOUNT2 + 1.
        For KOUNT2 = 0 To 6

            ' Sizes below DRMIN jump to Next and are never used.
            If DRBAR(KOUNT2) < DRMIN Then GoTo 111

            ' Index 6 has no following size, so the mixed patterns are skipped there and it falls
            ' to the round-up branch below.
            If KOUNT2 < 6 Then

                If AST <= 4 * STLBAR(KOUNT2) Then GoTo 1

                If AST <= 6 * STLBAR(KOUNT2) Then GoTo 2

                If AST <= 8 * STLBAR(KOUNT2) Then GoTo 3

                If AST <= 4 * STLBAR(KOUNT2) + 2 * STLBAR(KOUNT2 + 1) Then GoTo 4

                If AST <= 6 * STLBAR(KOUNT2) + 2 * STLBAR(KOUNT2 + 1) Then GoTo 5

                If AST <= 4 * STLBAR(KOUNT2) + 4 * STLBAR(KOUNT2 + 1) Then GoTo 6

                If AST <= 2 * STLBAR(KOUNT2) + 6 * STLBAR(KOUNT2 + 1) Then GoTo 7

                ' Patterns of 12 and 16 bars are allowed only when both sides are at least 300.
                If DX >= 300 And DY >= 300 Then

                    If AST <= 12 * STLBAR(KOUNT2) Then GoTo 8

                    If AST <= 8 * STLBAR(KOUNT2) + 4 * STLBAR(KOUNT2 + 1) Then GoTo 9

                    If AST <= 4 * STLBAR(KOUNT2) + 8 * STLBAR(KOUNT2 + 1) Then GoTo 10

                    If AST <= 16 * STLBAR(KOUNT2) Then GoTo 11

                    If AST <= 12 * STLBAR(KOUNT2) + 4 * STLBAR(KOUNT2 + 1) Then GoTo 12

                    If AST <= 8 * STLBAR(KOUNT2) + 8 * STLBAR(KOUNT2 + 1) Then GoTo 13

                    If AST <= 4 * STLBAR(KOUNT2) + 12 * STLBAR(KOUNT2 + 1) Then GoTo 14
                End If

            End If

            If KOUNT2 = 6 Then

                ' For the last size, the count is rounded up and an odd count is raised by one
                ' so bars stay in pairs. Example: 9.4 gives 10, and 10.2 gives 11, then 12.
                ZZ1 = -Int(-AST / STLBAR(KOUNT2))
                ZZ2 = ZZ1 Mod 2
                If (ZZ2 = 1) Then ZZ1 = ZZ1 + 1
                TNR1 = ZZ1
                TDR1 = DRBAR(KOUNT2)
                TNR2 = 0
                TDR2 = 0
                GoTo 15
            End If
111:
        Next KOUNT2
1:

        ' Reached by GoTo from inside the loop, so KOUNT2 still indexes the size that passed.
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 4
        TDR2 = 0
        TNR2 = 0
        GoTo 15
2:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 6
        TDR2 = 0
        TNR2 = 0
        GoTo 15
3:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 8
        TDR2 = 0
        TNR2 = 0
        GoTo 15
4:

        TDR1 = DRBAR(KOUNT2)
        TNR1 = 4
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 2
        GoTo 15
5:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 6
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 2
        GoTo 15
6:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 4
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 4
        GoTo 15

7:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 2
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 6
        GoTo 15
8:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 12
        TDR2 = 0
        TNR2 = 0
        GoTo 15
9:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 8
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 4
        GoTo 15
10:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 4
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 8
        GoTo 15
11:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 16
        TDR2 = 0
        TNR2 = 0
        GoTo 15
12:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 12
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 4
        GoTo 15
13:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 8
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 8
        GoTo 15
14:
        TDR1 = DRBAR(KOUNT2)
        TNR1 = 4
        TDR2 = DRBAR(KOUNT2 + 1)
        TNR2 = 12

15:
        ' AST is overwritten with the area actually provided by the chosen bars, which the caller
        ' sees through ByRef.
        AST = ((TNR1 * 3.14 * TDR1 ^ 2) / 4) + ((TNR2 * 3.14 * TDR2 ^ 2) / 4)


        DRT = DRSMIN


        ' Tie spacing is the least of the smaller side, 16 times the smaller main bar and 48 times
        ' the tie bar. Example: sides 300 by 400, one 16 bar size and an 8 tie give min(300, 256,
        ' 384) = 256, then 250 and a cap of 200.
        CRMAX = Math.Min(DX, DY)

        CRMAX2 = TDR1

        If TDR2 <> 0 Then CRMAX1 = TDR2
        If TDR2 = 0 Then CRMAX1 = TDR1

        CRMAX3 = 16 * Math.Min(CRMAX2, CRMAX1)

        CRMAX4 = 48 * DRT

        CRMAX5 = Math.Min(CRMAX, CRMAX3)

        SPT = Math.Min(CRMAX5, CRMAX4)

        ' Int rounds down, so spacing goes to the multiple of 25 at or below the limit.
        Z3 = Int(SPT / 25)


        SPT = Z3 * 25

        If SPT > 200 Then

            SPT = 200
        End If


    End Sub

    ''' <summary>
    ''' Writes 25 depths, so DK needs at least indices 0 to 24. DK is passed ByVal, but its element
    ''' writes still reach the caller's array. Steps are 50 up to 1000 and 100 after that.
    ''' </summary>
    Public Sub CDEPTH(ByVal DK)

        DK(0) = 230
        DK(1) = 300
        DK(2) = 380
        DK(3) = 450
        DK(4) = 500
        DK(5) = 550
        DK(6) = 600
        DK(7) = 650
        DK(8) = 700
        DK(9) = 750
        DK(10) = 800
        DK(11) = 850
        DK(12) = 900
        DK(13) = 950
        DK(14) = 1000
        DK(15) = 1100
        DK(16) = 1200
        DK(17) = 1300
        DK(18) = 1400
        DK(19) = 1500
        DK(20) = 1600
        DK(21) = 1700
        DK(22) = 1800
        DK(23) = 1900
        DK(24) = 2000


    End Sub
    ''' <summary>
    ''' pu1fckd2 and muxfckd3 are the demand. pfck1 is the starting p/fck on entry and the result on
    ''' exit. mux1fckd3 returns the interpolated moment capacity at that ratio.
    ''' </summary>
    Public Sub FindReinforcementRatioCircular(ByRef fck, ByRef fy, ByRef dcd, ByRef pu1fckd2, ByRef muxfckd3, ByRef pfck1, ByRef mux1fckd3)

        Dim KOUNT As Integer

        Dim PI, XU, SSTFNI, SCFNI, SFI, DS1, DS, SD, S1, TS As Single

        Dim MUFI(20), PROY(20), SOM(9), DOM(9) As Single

        Dim P, CFC, D, MU1FI, SSFNI, SCFNI1, SSTFNI1, MUFINI, PROYNI, STLFORCE As Single

        Dim CXU1, CXU2, SUM2, TS1, PROYNI1, STLMOMENT, CONCMOMENT As Single

        PI = 3.14

        ' Splits the diameter into 20 strips 0.05 deep, centred at 0.025 to 0.975. PROY is each
        ' strip's chord width times 0.05, giving its area as a fraction of D squared. Example: the
        ' first strip gives about 0.0156.
        For KOUNT = 1 To 20

            MUFI(KOUNT) = (((KOUNT - 1) * 1) / 20) + 0.025

            PROY(KOUNT) = Math.Sqrt(((0.5 ^ 2) - ((0.5 - MUFI(KOUNT)) ^ 2))) * 2 * 0.05

        Next KOUNT

        '**************************************
        '  1.  TO FIND COMPRESSION STEEL FACTOR
        '*****************************************

        SOM(1) = 0.125 * (PI / 4)
        ' Together with SOM(1), spreads the steel over five levels in shares 0.125, 0.25, 0.25,
        ' 0.25 and 0.125, which sum to 1, scaled by the gross circle area.
        SOM(2) = 0.25 * (PI / 4)
        SOM(3) = 0.25 * (PI / 4)
        SOM(4) = 0.25 * (PI / 4)
        SOM(5) = 0.125 * (PI / 4)

        ' Bar level depths at 0 to 180 degrees around the ring, running from dcd at the top to 1
        ' minus dcd at the bottom.
        DOM(1) = 0.5 - ((0.5 - dcd) * Math.Cos((0 * PI) / 180))
        DOM(2) = 0.5 - ((0.5 - dcd) * Math.Cos((45 * PI) / 180))
        DOM(3) = 0.5 - ((0.5 - dcd) * Math.Cos((90 * PI) / 180))
        DOM(4) = 0.5 - ((0.5 - dcd) * Math.Cos((135 * PI) / 180))
        DOM(5) = 0.5 - ((0.5 - dcd) * Math.Cos((180 * PI) / 180))


        Dim I As Single = pfck1
        ' After a normal finish P holds the first value past 0.26. Exit For keeps the value that
        ' worked.
        For P = I To 0.26 Step 0.01

            SSTFNI = stlstress(0.002, fy)

            ' Pure compression capacity over fck D squared, with the steel term net of the
            ' concrete it displaces. It is the first point of the capacity curve.
            SCFNI = (0.446 * PI / 4) + ((((PI / 4) * (SSTFNI - (0.446 * fck))) / 100) * P)

            CFC = 0

            ' Neutral axis depth over D, starting outside the section at 1.3 and lowered by 0.05
            ' per pass through label 91.
            D = 1.3

91:

            DS1 = 0

            DS = 0

            If D >= 1 Then


                For KOUNT = 1 To 20

                    ' With the axis outside the section, strain pivots at 3/7 of the depth at
                    ' 0.002.
                    XU = (0.002 / (D - 0.42857142857142855)) * (D - MUFI(KOUNT))

                    SFI = (concstress(XU, fck) / fck) * PROY(KOUNT)

                    SD = ((concstress(XU, fck) / fck) * PROY(KOUNT)) * MUFI(KOUNT)

                    DS1 = DS1 + SFI

                    DS = DS + SD

                Next KOUNT
            End If

            If D < 1 Then



                For KOUNT = 1 To 20

                    ' With the axis inside the section, the top strain is fixed at 0.0035.
                    XU = (0.0035 / D) * (D - MUFI(KOUNT))

                    SFI = (concstress(XU, fck) / fck) * PROY(KOUNT)

                    SD = ((concstress(XU, fck) / fck) * PROY(KOUNT)) * MUFI(KOUNT)

                    DS1 = DS1 + SFI

                    DS = DS + SD

                Next KOUNT

            End If

            S1 = DS1
            ' Depth of the concrete force centroid, from first moment over force.
            MU1FI = (DS / DS1)

            If D >= 1 Then

                CXU1 = ((0.002 / (D - 0.42857142857142855)) * D)
                CXU2 = (0.002 / (D - 0.42857142857142855)) * (D - 1)

            End If

            If D < 1 Then

                CXU1 = 0.0035
                CXU2 = (0.0035 / D) * (D - 1)

            End If

            Dim XI(9) As Single

            SUM2 = 0
            PROYNI = 0

            For KOUNT = 1 To 5

                ' Strain at each bar level, interpolated linearly between the top strain CXU1 and
                ' the bottom strain CXU2.
                XI(KOUNT) = CXU1 - ((CXU1 - CXU2) * DOM(KOUNT))

                SSFNI = (stlstress(XI(KOUNT), fy))

                SCFNI1 = (concstress(XI(KOUNT), fck))

                SSTFNI1 = (SSFNI - SCFNI1)

                MUFINI = (SSTFNI1 * SOM(KOUNT))

                PROYNI1 = ((SSTFNI1 * SOM(KOUNT)) * (0.5 - DOM(KOUNT)))

                SUM2 = SUM2 + MUFINI

                PROYNI = PROYNI + PROYNI1

            Next KOUNT

            ' Steel terms are scaled by P / 100 so they share the fck D squared units of the
            ' concrete terms.
            STLFORCE = (SUM2 * P) / 100

            STLMOMENT = PROYNI * P / 100

            CONCMOMENT = S1 * (0.5 - MU1FI)

            TS = STLFORCE + S1
            TS1 = STLMOMENT + CONCMOMENT

            ' Demand above the previous curve point at this ratio, or above squash load at the
            ' start, cannot be met, so the next ratio is tried.
            If pu1fckd2 > SCFNI Then

                GoTo 666
            End If


            If pu1fckd2 < SCFNI And pu1fckd2 >= TS Then

                ' Linear interpolation between the previous point (SCFNI, CFC) and this one (TS,
                ' TS1). Example: points (0.6, 0.05) and (0.4, 0.12) with demand 0.5 give 0.085.
                mux1fckd3 = (CFC + (((TS1 - CFC) / (TS - SCFNI)) * (pu1fckd2 - SCFNI)))
                If mux1fckd3 < muxfckd3 Then

                    GoTo 666
                End If
                Exit For

            Else

                ' The current point becomes the previous one for the next, shallower axis.
                SCFNI = TS
                CFC = TS1
                If SCFNI < 0 Then

                    GoTo 666
                End If
            End If

            ' Once D falls below 0.09 without bracketing the demand, control falls to label 666
            ' and the next ratio.
            D = D - 0.05
            If D >= 0.09 Then

                GoTo 91
            End If


666:


        Next P
        ' Returns the ratio found, or the value past 0.26 when none worked.
        pfck1 = P


    End Sub
    ''' <summary>
    ''' Rectangular counterpart of the circular search. Loads are over fck b D, moments over fck b D
    ''' squared, and bending is about the axis that puts bar rows across the depth.
    ''' </summary>
    Public Sub FINDPBYFCKREC(ByRef fck, ByRef fy, ByRef dcd, ByRef pu1fckbd, ByRef muxfckbd2, ByRef pfck1, ByRef mux1fckbd2)

        Dim rowshare(6), bar(6) As Single

        Dim pfck, fsc, steel, cfc, fc, fc2, area, moarea, cr, mcr, z, x1, x2 As Single

        Dim sum, summation, stlsf, conccompstr, stlsubs, rowforce, rowmoment, stlforce, stlmoment, concmoment, ts, totalmoment As Single

        Dim nof As Integer

        ' Steel shares per row. Each face row takes 0.3 and each of four inner rows 0.1, for a
        ' total of 1.
        rowshare(1) = 0.3
        rowshare(2) = 0.1
        rowshare(3) = 0.1
        rowshare(4) = 0.1
        rowshare(5) = 0.1
        rowshare(6) = 0.3

        bar(1) = dcd ' Right face bars
        ' Rows are equally spaced from dcd to 1 minus dcd.
        bar(2) = dcd + ((1 - (2 * dcd)) * 1 / 5)
        bar(3) = dcd + ((1 - (2 * dcd)) * 2 / 5)
        bar(4) = dcd + ((1 - (2 * dcd)) * 3 / 5)
        bar(5) = dcd + ((1 - (2 * dcd)) * 4 / 5)
        bar(6) = dcd + ((1 - (2 * dcd)) * 5 / 5)


        Dim i As Single = pfck1

        For pfck = i To 0.26 Step 0.01

            fsc = stlstress(0.002, fy)
            ' Pure compression capacity in these units, the starting point of the curve.
            steel = 0.446 + (((fsc - (0.446 * fck)) / 100) * pfck)
            cfc = 0
            ' Neutral axis depth ratio, starting at 1.2 and lowered 0.05 per pass through label
            ' 88.
            fc = 1.2

88:

            If fc >= 1 Then

                ' At fc = 1 both branches give area 0.8095 and moarea 0.3367, so the curve
                ' is continuous. Example: fc 1.2 gives fc2 about 0.549 and area about 0.895.
                fc2 = (4 / ((7 * fc) - 3)) ^ 2
                area = 1 - (0.19047619047619047 * fc2)
                moarea = 0.5 - (0.16326530612244897 * fc2)
                cr = area * 0.446
                mcr = moarea * 0.446
                z = moarea / area
                x1 = (0.002 / (fc - 0.42857142857142855)) * fc
                x2 = (0.002 / (fc - 0.42857142857142855)) * (fc - 1)


            End If

            If fc < 1 Then

                ' Closed forms of the stress block area and first moment about the top, as
                ' fractions of depth, used in place of strip sums.
                area = fc * 0.8095238095238095
                moarea = fc ^ 2 * 0.33673469387755106
                cr = area * 0.446
                mcr = moarea * 0.446
                z = moarea / area
                x1 = 0.0035
                x2 = (0.0035 / fc) * (fc - 1)

            End If

            Dim xi(6) As Single

            sum = 0
            summation = 0

            For nof = 1 To 6

                ' Row strain interpolated between the top strain x1 and the bottom strain x2.
                xi(nof) = x1 - ((x1 - x2) * bar(nof))

                stlsf = stlstress(xi(nof), fy)

                conccompstr = concstress(xi(nof), fck)

                stlsubs = stlsf - conccompstr

                rowforce = stlsubs * rowshare(nof)

                rowmoment = (stlsubs * rowshare(nof)) * (0.5 - bar(nof))

                sum = sum + rowforce

                summation = summation + rowmoment

            Next nof

            stlforce = sum * pfck / 100

            stlmoment = summation * pfck / 100

            ' Concrete force times the lever arm from mid-depth to its centroid.
            concmoment = cr * (0.5 - (mcr / cr))

            ts = stlforce + cr

            totalmoment = stlmoment + concmoment

            ' Same bracketing rule as the circular search. Demand above the previous point moves
            ' on to the next ratio.
            If pu1fckbd > steel Then

                GoTo 121

            End If

            If pu1fckbd < steel And pu1fckbd >= ts Then

                ' Linear interpolation between the previous and current curve points at the
                ' demanded axial load.
                mux1fckbd2 = cfc + ((totalmoment - cfc) / (ts - steel)) * (pu1fckbd - steel)

                If mux1fckbd2 < muxfckbd2 Then

                    GoTo 121

                End If

                Exit For

            Else

                ' Unlike the circular search, no check stops the curve when the axial load turns
                ' negative.
                steel = ts
                cfc = totalmoment

            End If

            fc = fc - 0.05

            ' Below 0.09 the axis sweep ends, and the ratio is raised.
            If fc < 0.09 Then

                GoTo 121

            End If

            GoTo 88

121:

        Next pfck

        ' Holds the ratio that met the demand, or the first value past 0.26.
        pfck1 = pfck

    End Sub
End Class
