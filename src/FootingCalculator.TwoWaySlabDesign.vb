' Designs a two-way slab from four corner points and returns its thickness, bar sizes, spacings
' and steel weights through slabstr1. TSLAB takes the first listed thickness whose factored
' short-span moment is within the limiting moment, then sizes short-span bars and checks
' deflection. If deflection fails, it adds 0.05 to the steel percentage and reselects bars. Once
' that percentage passes the limiting value, it restarts the thickness search at least 5 mm
' thicker. The long span is then sized from its own moment, or copied from the short span when
' both spans are equal. With NP = 1, the report file and SLABDESIGN.CSV are opened for append at
' the start and closed at the end, so every Print in between relies on that order.
Imports System.Math
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator

#Region "SLABS"

    ''' <summary>
    ''' exstr1 is split on '^': field 2 is the slab number, 4 the live load, 5 the floor finish, 6
    ''' the partition load and 7 the case N. Each field is converted implicitly to a number. Only NP
    ''' = 1 writes files, and slabstr1 receives the result.
    ''' </summary>
    Sub TSLAB(ByRef pt1 As Point3d, ByRef pt2 As Point3d, ByRef pt3 As Point3d, ByRef pt4 As Point3d, ByRef exstr1 As String, ByRef NP As Integer, ByRef CMX1FLNAME As String, ByRef slabstr1 As String)
        'Design two way slab for IS456-2000
        Dim STARR(6) As Single, SD(24) As Single, SFSC(10) As Single, XLYKBYLX(18, 10) As Single
        ' Only STARR indexes 0 to 6 and SD indexes 0 to 24 are read below. Both are scanned in
        ' index order and the first acceptable entry is taken.
        DIARODS(STARR)
        STHIC(SD)
        ' SFSC(1..8) are the Ly/Lx breakpoints matching table columns 1 to 8. Because LY is the
        ' longer span, any ratio from 1 to 2 falls in one of the seven intervals searched.
        SFSC(1) = 1
        SFSC(2) = 1.1
        SFSC(3) = 1.2
        SFSC(4) = 1.3
        SFSC(5) = 1.4
        SFSC(6) = 1.5
        SFSC(7) = 1.75
        SFSC(8) = 2
        SFSC(9) = 0
        SFSC(10) = 3
        'Coeff Table for case 1
        XLYKBYLX(1, 1) = 0.032
        ' Each case N owns two rows: row 2N-1 gives MX1 and P1, and row 2N gives MY1 and P2.
        ' Columns 1 to 8 follow SFSC, column 9 supplies P1/P2 for ratios up to 2, and column 10 is
        ' used when Ly/Lx exceeds 2.
        XLYKBYLX(1, 2) = 0.037
        XLYKBYLX(1, 3) = 0.043
        XLYKBYLX(1, 4) = 0.047
        XLYKBYLX(1, 5) = 0.051
        XLYKBYLX(1, 6) = 0.053
        XLYKBYLX(1, 7) = 0.06
        XLYKBYLX(1, 8) = 0.065
        XLYKBYLX(1, 9) = 0.032
        XLYKBYLX(1, 10) = 0.1
        XLYKBYLX(2, 1) = 0.024
        XLYKBYLX(2, 2) = 0.028
        XLYKBYLX(2, 3) = 0.032
        XLYKBYLX(2, 4) = 0.036
        XLYKBYLX(2, 5) = 0.039
        XLYKBYLX(2, 6) = 0.041
        XLYKBYLX(2, 7) = 0.045
        XLYKBYLX(2, 8) = 0.049
        XLYKBYLX(2, 9) = 0.024
        XLYKBYLX(2, 10) = 0.1
        'Coeff Table for case 2
        XLYKBYLX(3, 1) = 0.037
        XLYKBYLX(3, 2) = 0.043
        XLYKBYLX(3, 3) = 0.048
        XLYKBYLX(3, 4) = 0.051
        XLYKBYLX(3, 5) = 0.055
        XLYKBYLX(3, 6) = 0.057
        XLYKBYLX(3, 7) = 0.064
        XLYKBYLX(3, 8) = 0.068
        XLYKBYLX(3, 9) = 0.037
        XLYKBYLX(3, 10) = 0.1
        XLYKBYLX(4, 1) = 0.028
        XLYKBYLX(4, 2) = 0.032
        XLYKBYLX(4, 3) = 0.036
        XLYKBYLX(4, 4) = 0.039
        XLYKBYLX(4, 5) = 0.041
        XLYKBYLX(4, 6) = 0.044
        XLYKBYLX(4, 7) = 0.048
        XLYKBYLX(4, 8) = 0.052
        XLYKBYLX(4, 9) = 0.028
        XLYKBYLX(4, 10) = 0.1
        'Coeff Table for case 3
        XLYKBYLX(5, 1) = 0.037
        XLYKBYLX(5, 2) = 0.044
        XLYKBYLX(5, 3) = 0.052
        XLYKBYLX(5, 4) = 0.057
        XLYKBYLX(5, 5) = 0.063
        XLYKBYLX(5, 6) = 0.067
        XLYKBYLX(5, 7) = 0.077
        XLYKBYLX(5, 8) = 0.085
        XLYKBYLX(5, 9) = 0.037
        XLYKBYLX(5, 10) = 0.1
        XLYKBYLX(6, 1) = 0.028
        XLYKBYLX(6, 2) = 0.033
        XLYKBYLX(6, 3) = 0.039
        XLYKBYLX(6, 4) = 0.044
        XLYKBYLX(6, 5) = 0.047
        XLYKBYLX(6, 6) = 0.051
        XLYKBYLX(6, 7) = 0.059
        XLYKBYLX(6, 8) = 0.065
        XLYKBYLX(6, 9) = 0.028
        XLYKBYLX(6, 10) = 0.1
        'Coeff Table for case 4
        XLYKBYLX(7, 1) = 0.047
        XLYKBYLX(7, 2) = 0.053
        XLYKBYLX(7, 3) = 0.06
        XLYKBYLX(7, 4) = 0.065
        XLYKBYLX(7, 5) = 0.071
        XLYKBYLX(7, 6) = 0.075
        XLYKBYLX(7, 7) = 0.084
        XLYKBYLX(7, 8) = 0.091
        XLYKBYLX(7, 9) = 0.047
        XLYKBYLX(7, 10) = 0.1
        XLYKBYLX(8, 1) = 0.035
        XLYKBYLX(8, 2) = 0.04
        XLYKBYLX(8, 3) = 0.045
        XLYKBYLX(8, 4) = 0.049
        XLYKBYLX(8, 5) = 0.053
        XLYKBYLX(8, 6) = 0.056
        XLYKBYLX(8, 7) = 0.063
        XLYKBYLX(8, 8) = 0.069
        XLYKBYLX(8, 9) = 0.035
        XLYKBYLX(8, 10) = 0.1
        'Coeff Table for case 5
        XLYKBYLX(9, 1) = 0.045
        XLYKBYLX(9, 2) = 0.049
        XLYKBYLX(9, 3) = 0.052
        XLYKBYLX(9, 4) = 0.056
        XLYKBYLX(9, 5) = 0.059
        XLYKBYLX(9, 6) = 0.06
        XLYKBYLX(9, 7) = 0.065
        XLYKBYLX(9, 8) = 0.069
        XLYKBYLX(9, 9) = 0
        XLYKBYLX(9, 10) = 0.1
        XLYKBYLX(10, 1) = 0.035
        XLYKBYLX(10, 2) = 0.037
        XLYKBYLX(10, 3) = 0.04
        XLYKBYLX(10, 4) = 0.043
        XLYKBYLX(10, 5) = 0.044
        XLYKBYLX(10, 6) = 0.045
        XLYKBYLX(10, 7) = 0.049
        XLYKBYLX(10, 8) = 0.052
        XLYKBYLX(10, 9) = 0.035
        XLYKBYLX(10, 10) = 0.1
        'Coeff Table for case 6
        XLYKBYLX(11, 1) = 0
        ' With row 11 zero in columns 1 to 8, case 6 gets MX1 = 0 up to a ratio of 2, so the
        ' larger row-12 coefficient drives the short-span moment through the maximum taken below.
        XLYKBYLX(11, 2) = 0
        XLYKBYLX(11, 3) = 0
        XLYKBYLX(11, 4) = 0
        XLYKBYLX(11, 5) = 0
        XLYKBYLX(11, 6) = 0
        XLYKBYLX(11, 7) = 0
        XLYKBYLX(11, 8) = 0
        XLYKBYLX(11, 9) = 0.045
        XLYKBYLX(11, 10) = 0.125
        XLYKBYLX(12, 1) = 0.035
        XLYKBYLX(12, 2) = 0.043
        XLYKBYLX(12, 3) = 0.051
        XLYKBYLX(12, 4) = 0.057
        XLYKBYLX(12, 5) = 0.063
        XLYKBYLX(12, 6) = 0.068
        XLYKBYLX(12, 7) = 0.08
        XLYKBYLX(12, 8) = 0.088
        XLYKBYLX(12, 9) = 0.035
        XLYKBYLX(12, 10) = 0.125
        'Coeff Table for case 7
        XLYKBYLX(13, 1) = 0.057
        XLYKBYLX(13, 2) = 0.064
        XLYKBYLX(13, 3) = 0.071
        XLYKBYLX(13, 4) = 0.076
        XLYKBYLX(13, 5) = 0.08
        XLYKBYLX(13, 6) = 0.084
        XLYKBYLX(13, 7) = 0.091
        XLYKBYLX(13, 8) = 0.097
        XLYKBYLX(13, 9) = 0
        XLYKBYLX(13, 10) = 0.1
        XLYKBYLX(14, 1) = 0.043
        XLYKBYLX(14, 2) = 0.048
        XLYKBYLX(14, 3) = 0.053
        XLYKBYLX(14, 4) = 0.057
        XLYKBYLX(14, 5) = 0.06
        XLYKBYLX(14, 6) = 0.064
        XLYKBYLX(14, 7) = 0.069
        XLYKBYLX(14, 8) = 0.073
        XLYKBYLX(14, 9) = 0.043
        XLYKBYLX(14, 10) = 0.1
        'Coeff Table for case 8
        XLYKBYLX(15, 1) = 0
        XLYKBYLX(15, 2) = 0
        XLYKBYLX(15, 3) = 0
        XLYKBYLX(15, 4) = 0
        XLYKBYLX(15, 5) = 0
        XLYKBYLX(15, 6) = 0
        XLYKBYLX(15, 7) = 0
        XLYKBYLX(15, 8) = 0
        XLYKBYLX(15, 9) = 0.057
        XLYKBYLX(15, 10) = 0.1
        XLYKBYLX(16, 1) = 0.043
        XLYKBYLX(16, 2) = 0.051
        XLYKBYLX(16, 3) = 0.059
        XLYKBYLX(16, 4) = 0.065
        XLYKBYLX(16, 5) = 0.071
        XLYKBYLX(16, 6) = 0.076
        XLYKBYLX(16, 7) = 0.087
        XLYKBYLX(16, 8) = 0.096
        XLYKBYLX(16, 9) = 0.043
        XLYKBYLX(16, 10) = 0.125
        'Coeff Table for case 9
        XLYKBYLX(17, 1) = 0
        XLYKBYLX(17, 2) = 0
        XLYKBYLX(17, 3) = 0
        XLYKBYLX(17, 4) = 0
        XLYKBYLX(17, 5) = 0
        XLYKBYLX(17, 6) = 0
        XLYKBYLX(17, 7) = 0
        XLYKBYLX(17, 8) = 0
        XLYKBYLX(17, 9) = 0
        XLYKBYLX(17, 10) = 0.125
        XLYKBYLX(18, 1) = 0.056
        XLYKBYLX(18, 2) = 0.064
        XLYKBYLX(18, 3) = 0.072
        XLYKBYLX(18, 4) = 0.079
        XLYKBYLX(18, 5) = 0.085
        XLYKBYLX(18, 6) = 0.089
        XLYKBYLX(18, 7) = 0.1
        XLYKBYLX(18, 8) = 0.107
        XLYKBYLX(18, 9) = 0.056
        XLYKBYLX(18, 10) = 0.125

        'SLAB SPECS

        Dim LO As Single, L1 As Single, L2 As Single, L3 As Single, LSD As Single, LLD As Single, NLOOP3 As Single
        Dim MX1 As Single, MY1 As Single, TLOAD As Single
        Dim P1 As Single, P2 As Single
        Dim ER As Single, NLOOP1 As Integer, NLOOP2 As Integer, NC As Integer
        Dim SDIA As Integer, LDIA As Integer, I As Integer
        Dim BL As Single, BND As Single, BSP As Single, LSPACING As Integer
        Dim LNTP As Single, LLDA As Single
        Dim MX1P As Single, MY1P As Single, DMN As Single, DM1A As Single, EDG As Single, PDEST4 As Single, EPS As Single, PDEST6 As Single, AST1 As Single
        Dim XUR As Single, PSTEEL As Single, ACRR As Single, AL As Single, SPACING As Integer, BAR As Single
        Dim ILG As Single, FCR As Single, YC As Single, MCR As Single, M3 As Single, EC As Single, MM3 As Single, EB As Single
        Dim PM1 As Single, QM1 As Single, XUIT1 As Single, XUIT3 As Single, ICR As Single, Ie As Single
        Dim DISPL1 As Single, SH As Single, CUR2 As Single, DELFS6 As Single, DISPL2 As Single, CON3 As Single, MDL As Single, DISPL3 As Single, DISPL4 As Single
        Dim DCHK As Single, TINSP As Single, DCHK1 As Single, LLNPR As Single

        If NP = 1 Then
            FileOpen(2, CMX1FLNAME, OpenMode.Append)
            FileOpen(3, "SLABDESIGN.CSV", OpenMode.Append)
        End If

        Dim STR As String
        ' Opposite sides are paired (pt1-pt2 with pt3-pt4, pt2-pt3 with pt4-pt1) and the longer of
        ' each pair is kept; the smaller of the two kept is the short span. This pass uses 3D
        ' lengths, the next one plan lengths.
        LO = Dist3d(pt1, pt2)
        L1 = Dist3d(pt2, pt3)
        L2 = Dist3d(pt3, pt4)
        L3 = Dist3d(pt4, pt1)
        LSD = Math.Max(LO, L2)
        LLD = Math.Max(L1, L3)
        LNTP = Min(LSD, LLD)
        LLDA = Math.Max(LSD, LLD)
        LO = Dist2d(pt1, pt2)
        L1 = Dist2d(pt2, pt3)
        L2 = Dist2d(pt3, pt4)
        L3 = Dist2d(pt4, pt1)
        LSD = Math.Max(LO, L2)
        LLD = Math.Max(L1, L3)
        LO = Min(LSD, LLD)
        L1 = Math.Max(LSD, LLD)
        Dim LX, LY, P5, TL1, TL2 As Single
        Dim I21 As Integer, AOR As Single
        LX = LO
        LY = L1
        ' AOR is the larger ratio of sloped to plan length, which is 1 for a flat slab. For
        ' example, a 4.0 m sloped span over 3.2 m in plan gives 1.25. It scales self-weight,
        ' finish and the steel weights at the end.
        P5 = LNTP / LO
        TL1 = LLDA / L1
        AOR = Math.Max(P5, TL1)

        Dim LL, FF As Single, LP As Single
        ' N selects the coefficient row pair (2N-1, 2N) and, when it is 6 or 9, skips the 0.3
        ' deflection factor.
        Dim N As Integer = NthField(exstr1, 7, "^")
        LL = NthField(exstr1, 4, "^")
        FF = NthField(exstr1, 5, "^")
        LP = NthField(exstr1, 6, "^")

        If NP = 1 Then
            Print(2, "SLAB NO:" & NthField(exstr1, 2, "^") & vbLf & "TYPE OF SLAB:TWOWAY SLAB" & vbLf & "DESIGN SPAN(Lx)=" & CONVAL(LX, 8, 2) & " M." & "DESIGN SPAN(Ly)=" & CONVAL(LY, 8, 2) & " M." & vbLf)
            Print(3, "SLAB NO:," & NthField(exstr1, 2, "^") & ",," & vbLf & "TYPE OF SLAB:TWOWAY SLAB,,," & vbLf & "DESIGN SPAN(Lx)=," & Format(LX, "#0.00") & ",M.," & vbLf & "DESIGN SPAN(Ly)=," & Format(LY, "#0.00") & ",M.," & vbLf)
            Print(2, "LIVE LOAD=" & CONVAL(LL, 5, 2) & "KN/M2" & "FLOOR FINISH=" & CONVAL(FF, 5, 2) & "KN/M2" & "LIGHT PARTITION=" & CONVAL(LP, 5, 2) & "KN/M2" & vbLf)
            Print(3, "LIVE LOAD=," & Format(LL, "#0.00") & ",KN/M2," & vbLf & "FLOOR FINISH=," & Format(FF, "#0.00") & ",KN/M2," & vbLf & "LIGHT PARTITION=," & Format(LP, "#0.00") & ",KN/M2," & vbLf)
        End If

        ' STR collects key^value pairs that end up after the ';' in slabstr1.
        STR = "LX^" & Format(LX, "#0.00") & "^LY^" & Format(LY, "#0.00") & "^"

        Dim fck As Single, fy1 As Single, fy2 As Single, stk As Single, cover As Single, mrd As Single, mspmin As Single, mspmax As Single
        Dim drd As Single, dspmin As Single, dspmax As Single

        fck = pfslabinput.fck
        fy1 = pfslabinput.fy1
        fy2 = pfslabinput.fy2
        stk = pfslabinput.stk

        ' EDG = TN - cover is the effective depth used for every moment and deflection, so the 10
        ' added here reduces it directly.
        cover = pfslabinput.cover + 10.0
        mrd = pfslabinput.mrd
        mspmin = pfslabinput.mspmin
        mspmax = pfslabinput.mspmax
        drd = pfslabinput.drd
        dspmin = pfslabinput.dspmin
        dspmax = pfslabinput.dspmax

        Dim NLOOP As Integer = 0

        Dim NYREPLY As String = "Y"

        Dim J As Integer
        Dim TN As Single

' The deflection check jumps back here with stk raised to the failed thickness plus 5, so the scan
' resumes from a thicker entry.
LABSTL:
        For J = 0 To 24
            ' Thicknesses below stk are skipped. If no thickness passes the moment limit, the loop
            ' ends holding TN and its derived values from SD(24).
            If SD(J) < stk Then GoTo LABSTL2
            If NYREPLY = "N" AndAlso SD(J) < LX * 1000# / 40# Then GoTo LABSTL2
            TN = SD(J)
            ' Self-weight uses 25 kN/m3. For example, TN = 125, FF = 1, AOR = 1, LP = 1 and LL = 3
            ' give TL1 = 5.125 and TLOAD = 8.125 kN/m2.
            TL1 = (TN / 1000# * 25 + FF) * AOR + LP
            TLOAD = TL1 + LL

            BND = LY / LX
            TL2 = LX

            ' N = 1 reads rows 1 and 2; N = 9 reads rows 17 and 18.
            I21 = (N - 1) * 2 + 1
            NC = I21 + 1
            If BND <= 2 Then
                I = 1
BOX3:
                ' A ratio exactly on a breakpoint, such as 1.1, matches the lower interval with a
                ' fraction of 1, which gives the same value as the next interval would.
                If BND >= SFSC(I) And BND <= SFSC(I + 1) Then GoTo BOX4
                I += 1
                If I <= 7 Then GoTo BOX3
BOX4:
                NLOOP1 = I
                NLOOP2 = I + 1

                'Linear Interpolation
                NLOOP3 = (BND - SFSC(NLOOP1)) / (SFSC(NLOOP2) - SFSC(NLOOP1))
                ' For N = 1 and BND = 1.15, the interval is 1.1 to 1.2 and NLOOP3 = 0.5. That
                ' gives MX1 = 0.037 + 0.5 × 0.006 = 0.040 and MY1 = 0.030, while P1 = 0.032 and P2
                ' = 0.024 come from column 9.
                MX1 = XLYKBYLX(I21, NLOOP1) + NLOOP3 * (XLYKBYLX(I21, NLOOP2) - XLYKBYLX(I21, NLOOP1))
                MY1 = XLYKBYLX(NC, NLOOP1) + NLOOP3 * (XLYKBYLX(NC, NLOOP2) - XLYKBYLX(NC, NLOOP1))
                P1 = XLYKBYLX(I21, 9)
                P2 = XLYKBYLX(NC, 9)

            Else
                ' Beyond a ratio of 2 there is no interpolation: column 10 is used directly, and
                ' both P values become a tenth of MX1.
                MX1 = XLYKBYLX(I21, 10)
                MY1 = XLYKBYLX(NC, 10)
                P1 = MX1 / 10
                P2 = MX1 / 10
            End If
            ' The larger coefficient times TLOAD × LX² gives the service moment per metre width.
            ' For example, 0.040 × 8.125 × 4² = 5.2 kN·m.
            If MX1 >= MY1 Then MX1P = MX1 * TLOAD * Pow(TL2, 2)
            If MX1 < MY1 Then MX1P = MY1 * TLOAD * Pow(TL2, 2)

            If P1 >= P2 Then MY1P = P1 * TLOAD * Pow(TL2, 2)
            If P1 < P2 Then MY1P = P2 * TLOAD * Pow(TL2, 2)
            'reinforcement change based on large Moment
            If MX1 < MY1 Then MX1 = MY1
            If P1 < P2 Then P1 = P2
            ' This applies the factor 1.5 and converts kN·m to N·mm; PDEST4 is then Mu/(b d²) with
            ' b = 1000 mm.
            DMN = 1.5 * MX1P * 1000000.0
            EDG = TN - cover
            PDEST4 = DMN / (1000 * Pow(EDG, 2))
            ' For fy1 = 415, EPS ≈ 0.479. With fck = 20, that gives PDEST6 ≈ 2.76 N/mm2 and AST1 ≈
            ' 0.955 %, and AST1 caps the deflection-driven steel increase.
            EPS = 0.0035 / (0.0055 + 0.87 * fy1 / 200000)
            PDEST6 = 0.36 * EPS * (1 - 0.416 * EPS) * fck
            AST1 = PDEST6 * 100 / (0.87 * fy1 * (1 - 0.416 * EPS))
            ' A thickness is kept once PDEST4 ≤ PDEST6; otherwise the next listed thickness is
            ' tried.
            If PDEST4 > PDEST6 Then GoTo LABSTL2
            Exit For
LABSTL2:
        Next

        ' XUR solves PDEST4 = 0.36 fck x (1 - 0.416 x) for x = xu/d. For example, PDEST4 = 1.0 and
        ' fck = 20 give XUR ≈ 0.148 and PSTEEL ≈ 0.295 %.
        XUR = (1 - Sqrt(1 - 1.664 * PDEST4 / (0.36 * fck))) / 0.832
        PSTEEL = PDEST4 * 100 / (0.87 * fy1 * (1 - 0.416 * XUR))
' The deflection retry comes back here with PSTEEL raised, so the 0.15 % floor, the area and the
' bar choice are all recomputed.
BOX21:
        If PSTEEL < 0.15 Then PSTEEL = 0.15
        ACRR = PSTEEL * 1000# * EDG / 100


        '***********BAR SELECTION

        For I = 0 To 6
            ' Bars smaller than mrd are skipped. For ACRR = 295 mm2 with an 8 mm bar, BSP ≈ 170,
            ' which rounds down to 150. If every bar falls below mspmin, the last bar and its
            ' spacing are kept.
            If STARR(I) < mrd Then GoTo NEXTJ
            BL = STARR(I)
            AL = 3.14 * Pow(BL, 2) / 4
            BSP = 1000 / (ACRR / AL)
            SPACING = Int(BSP / 25.0)
            SPACING = SPACING * 25
            If SPACING < mspmin Then GoTo NEXTJ
            Exit For
NEXTJ:
        Next

        ' Clamping to mspmax can only widen the spacing check downstream, because ACRR is rebuilt
        ' from the clamped spacing.
        If SPACING > mspmax Then SPACING = mspmax

        ' Moment of Inertia
        ILG = 1000 * Pow(TN, 3) / 12
        ' ILG is the gross inertia of a 1000 mm strip, and MCR is the cracking moment, FCR × ILG
        ' over half the depth.
        FCR = 0.7 * Sqrt(fck)
        YC = TN / 2
        MCR = FCR * ILG / YC
        M3 = 200000 '   MODULUS OF ELASTICITY OF STEEL
        EC = 5000 * Sqrt(fck)
        MM3 = M3 / EC
        ' ACRR now becomes the area actually provided by BL at SPACING, replacing the required
        ' area.
        ACRR = 0.785 * Pow(BL, 2) * (1000.0 / SPACING)
        EB = 500
        PM1 = MM3 * ACRR
        QM1 = -MM3 * ACRR * EDG
        ' This is the positive root of 500x² + m·As·x - m·As·d = 0, the cracked neutral axis for b
        ' = 1000. XUIT3 is the lever arm d - x/3.
        XUIT1 = (-PM1 + Sqrt(Pow(PM1, 2) - (4 * EB * QM1))) / (2 * EB)
        XUIT3 = EDG - XUIT1 / 3.0
        ICR = 1000 * Pow(XUIT1, 3) / 3 + MM3 * ACRR * Pow((EDG - XUIT1), 2)
        If ICR > ILG Then ICR = ILG
        ' Ie uses the unfactored service moment MX1P in N·mm and is capped at ILG.
        Ie = ICR / (1.2 - (MCR / (MX1P * 1000000.0)) * ((XUIT3 / EDG)) * (1 - XUIT1 / EDG))
        If Ie > ILG Then Ie = ILG ' Take lower MIN Value Effective Moment of inertia

        'INSTANTHIC EXCLUDING SHRINK'
        DISPL1 = 0.013020833333333334 * (MX1 / 0.125) * TLOAD * Pow((LX * 1000#), 4) / (EC * Ie)
        ' The term MX1/0.125 scales the constant, so a coefficient of 0.0625 halves it. All
        ' deflections are in mm and are cut to 30 % unless N is 6 or 9.
        If Not (N = 9 Or N = 6) Then DISPL1 = DISPL1 * 0.3

        'DEFLECTION DUE TO SHRINK'
        PSTEEL = 100# * ACRR / (1000# * EDG)
        ' PSTEEL is overwritten with the provided percentage, which the retry then increases. ER
        ' equals 0.72·√PSTEEL, so 0.36 % gives 0.432.
        ER = 0.72 * PSTEEL / Sqrt(PSTEEL)
        SH = 0.0003
        CUR2 = ER * SH / TN
        DELFS6 = MX1 / 0.125
        ' Curvature CUR2 times LX² in mm, scaled like DISPL1, gives the shrinkage deflection.
        DISPL2 = DELFS6 * CUR2 * Pow((LX * 1000#), 2)
        If Not (N = 9 Or N = 6) Then DISPL2 = DISPL2 * 0.3

        'LONG TERM CHK DEFL FOR LOAD
        CON3 = EC / 2.6
        ' Dividing EC by 2.6 makes the modular ratio 2.6 times larger, which deepens the neutral
        ' axis before ICR is recomputed.
        MM3 = M3 / CON3
        EB = 500
        PM1 = MM3 * ACRR
        QM1 = -MM3 * ACRR * EDG
        XUIT1 = (-PM1 + Sqrt(Pow(PM1, 2) - (4 * EB * QM1))) / (2 * EB)
        XUIT3 = EDG - XUIT1 / 3.0
        ICR = 1000 * Pow(XUIT1, 3) / 3 + MM3 * ACRR * Pow((EDG - XUIT1), 2)
        If ICR > ILG Then ICR = ILG
        ' MDL scales the service moment by TL1/TLOAD, the share of load without LL, and Ie is
        ' recomputed for it.
        MDL = (MX1P * TL1 / TLOAD) * 1000000.0
        Ie = ICR / (1.2 - (MCR / MDL) * ((XUIT3 / EDG)) * (1 - XUIT1 / EDG))
        If Ie > ILG Then Ie = ILG ' Take lower MIN Value effective Moment of inertia

        'INSTANTHIC OF LL AND DEAD'
        DISPL3 = 0.013020833333333334 * (MX1 / 0.125) * TL1 * Pow((LX * 1000#), 4) / (EC * Ie)

        'CREEP OF CONCRETE FOR TOTAL LOAD'
        DISPL4 = DISPL3 * 1.6

        If Not (N = 9 Or N = 6) Then
            DISPL3 = DISPL3 * 0.3
            DISPL4 = DISPL4 * 0.3
        End If

        ' For LX = 4 m, DCHK = 16 mm applies to DISPL1 + DISPL2 + DISPL4.
        DCHK = LX * 1000# / 250
        TINSP = DISPL1 + DISPL2 + DISPL4

        'check deflection is smaller of span/350 or 20mm
        DCHK1 = LX * 1000# / 350
        ' For LX = 4 m, DCHK1 = 11.43 mm. From about 7 m upward, the 20 mm cap governs.
        If DCHK1 > 20 Then DCHK1 = 20

        LLNPR = DISPL3 + DISPL2 + DISPL4

        'DEFLECTION OVERSTRESS FOR LOADS'
        If Not (TINSP > DCHK Or LLNPR > DCHK1) Then GoTo BOXHGH
        ' At the largest listed thickness, where no thicker one is left, the design ends with the
        ' steel provided.
        If TN >= SD(24) And CSng(PSTEEL + 0.05) > AST1 Then GoTo BOXHGH
        ' When either deflection limit fails, steel rises 0.05 % per pass and each pass is counted
        ' in NLOOP.
        NLOOP = NLOOP + 1
        PSTEEL = PSTEEL + 0.05
        If PSTEEL > AST1 Then
            ' Once the raised percentage passes AST1, the thickness search restarts, keeping
            ' NLOOP.
            stk = TN + 5
            GoTo LABSTL
        End If
        ' Otherwise the same thickness is kept and bars are reselected for the larger area.
        GoTo BOX21
BOXHGH:

        If NP = 1 Then
            Print(2, "SLAB THICKNESS=" & CONVAL(TN, 5, 0) & "mm." & "TOTAL LOAD=" & CONVAL(TLOAD, 5, 2) & "KN/M2" & vbLf)
            Print(3, "SLAB THICKNESS=," & Format(TN, "##") & ",mm.," & vbLf & "TOTAL LOAD=," & Format(TLOAD, "#0.00") & ",KN/M2," & vbLf)

            Print(2, "DESIGN MOMENT(Mx)=" & CONVAL(MX1P, 8, 2) & "KN.M." & "Mux/bd2=" & CONVAL(PDEST4, 5, 3) & "N/mm2" & vbLf)
            Print(3, "DESIGN MOMENT(Mx)=," & Format(MX1P, "#0.00") & ",KN.M.," & vbLf & "Mux/bd2=," & Format(PDEST4, "#0.000") & ",N/mm2," & vbLf)
            Print(2, "% STEEL REQUIREMENT=" & CONVAL(PSTEEL, 6, 3) & "AREA OF STEEL/M.WIDTH=" & CONVAL(ACRR, 8, 0) & "mm2" & vbLf)
            Print(3, "% STEEL REQUIREMENT=," & Format(PSTEEL, "#0.000") & ",," & vbLf & "AREA OF STEEL/M.WIDTH=," & Format(ACRR, "##") & ",mm2," & vbLf)
        End If

        ' The printed and stored ACRR and PSTEEL are the values provided after the deflection
        ' loop.
        STR = STR & "TS^" & Format(TN, "##") & "^" & "TL^" & Format(TLOAD, "#0.00") & "^"
        STR = STR & "MX^" & Format(MX1P, "#0.00") & "^" & "MUX^" & Format(PDEST4, "#0.000") & "^"
        STR = STR & "PT^" & Format(PSTEEL, "#0.000") & "^" & "AST^" & Format(ACRR, "##") & "^"
        ' When the spans are equal, the long direction copies the short-span moment, bar and
        ' spacing. PDEST4, PSTEEL and ACRR also keep their short-span values, so both output
        ' blocks match.
        If Not ApproximatelyEqual(LX, LY) Then GoTo BOXHGH2

        MY1P = MX1P
        BAR = BL
        LSPACING = SPACING
        GoTo BOXHGH3

BOXHGH2:

        ' The long span uses fy2 with the same effective depth EDG.
        DM1A = 1.5 * MY1P * 1000000.0
        PDEST4 = DM1A / (1000 * Pow(EDG, 2))

        XUR = (1 - Sqrt(1 - 1.664 * PDEST4 / (0.36 * fck))) / 0.832        ' 'Xu/d ratio
        PSTEEL = PDEST4 * 100 / (0.87 * fy2 * (1 - 0.416 * XUR))
        If PSTEEL < 0.15 Then PSTEEL = 0.15
        ACRR = PSTEEL * 1000# * EDG / 100

        ' Selection works as for the short span, using drd and dspmin, and again keeps the last
        ' bar if none fits.
        For I = 0 To 6
            If STARR(I) < drd Then GoTo NEXTO3
            BAR = STARR(I)
            AL = 3.14 * Pow(BAR, 2) / 4
            BSP = 1000 / (ACRR / AL)
            ' The long-span spacing is rounded down to a multiple of 25 mm.
            LSPACING = Int(BSP / 25.0)
            LSPACING = LSPACING * 25
            If LSPACING < dspmin Then GoTo NEXTO3
            Exit For
NEXTO3:
        Next

        ' The long-span spacing is clamped to dspmax in the same way.
        If LSPACING > dspmax Then LSPACING = dspmax

BOXHGH3:
        ' Both branches meet at BOXHGH3 and print whichever My values they left behind.
        If NP = 1 Then
            Print(2, "DESIGN MOMENT(My)=" & CONVAL(MY1P, 8, 2) & "KN.M." & "Muy/bd2=" & CONVAL(PDEST4, 5, 3) & "N/mm2" & vbLf)
            Print(3, "DESIGN MOMENT(My)=," & Format(MY1P, "#0.00") & ",KN.M.," & vbLf & "Muy/bd2=," & Format(PDEST4, "#0.000") & ",N/mm2," & vbLf)
            Print(2, "% STEEL REQUIREMENT=" & CONVAL(PSTEEL, 6, 3) & "AREA OF STEEL/M.WIDTH=" & CONVAL(ACRR, 8, 0) & "mm2" & vbLf)
            Print(3, "% STEEL REQUIREMENT=," & Format(PSTEEL, "#0.000") & ",," & vbLf & "AREA OF STEEL/M.WIDTH=," & Format(ACRR, "##") & ",mm2," & vbLf)
        End If

        STR = STR & "MY^" & Format(MY1P, "#0.00") & "^" & "MUY^" & Format(PDEST4, "#0.000") & "^"
        STR = STR & "PT^" & Format(PSTEEL, "#0.000") & "^" & "AST^" & Format(ACRR, "##")

        ' Diameters are truncated to whole numbers for output and for weights.
        SDIA = Int(BL)
        LDIA = Int(BAR)
        If NP = 1 Then
            Print(2, "SHORT SPAN RODS=" & "#" & SDIA & "@" & SPACING & "LONG SPAN RODS=" & "#" & LDIA & "@" & LSPACING & vbLf)
            Print(3, "SHORT SPAN RODS=,#" & SDIA & "@" & SPACING & ",," & vbLf & "LONG SPAN RODS=,#" & LDIA & "@" & LSPACING & ",," & vbLf)
            ' The files are closed only here, so an exception earlier leaves both channels open.
            If NLOOP > 0 Then Print(2, "Reinforcement increased due to delection check" & vbLf)
            FileClose(2)
            FileClose(3)
        End If

        Dim BCL, BOL, PSB, PSB1 As Single
        ' BCL is the number of short-span bars across LY. BOL is kg per metre, for example 0.616
        ' for a 10 mm bar.
        BCL = LY * 1000# / SPACING
        BOL = 3.14 * Pow(SDIA, 2) / 4 * 0.00785        'weight of one metre length
        PSB = BCL * LX * 1.3 * BOL * 1.1 * AOR


        ' This adds a further set of bars at 200 spacing across half of LY, each LX long.
        BCL = LY * 0.5 * 1000 / 200
        PSB = PSB + BCL * LX * BOL * AOR

        BCL = LX * 1000# / LSPACING
        BOL = 3.14 * Pow(LDIA, 2) / 4 * 0.00785        'weight of one metre length
        PSB1 = BCL * LY * 1.3 * BOL * 1.1 * AOR


        BCL = LX * 0.5 * 1000 / 200
        PSB1 = PSB1 + BCL * LY * BOL * AOR

        ' The slabstr1 layout is TN^SDIA^SPACING^LDIA^LSPACING^SDIA^PSB^LDIA^PSB1^, followed by
        ' ';' and STR.
        slabstr1 = Format(TN, "####") & "^" & Format(SDIA, "####") & "^" & Format(SPACING, "####") & "^" &
            Format(LDIA, "####") & "^" & Format(LSPACING, "####") & "^" &
            Format(SDIA, "####") & "^" &
            Format(PSB, "#.0") & "^" &
            Format(LDIA, "####") & "^" &
            Format(PSB1, "#.0") & "^"

        slabstr1 = slabstr1 & ";" & STR

    End Sub


#End Region


End Class
