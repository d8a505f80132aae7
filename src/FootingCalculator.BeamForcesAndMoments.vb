' Builds and reads caret-separated records, each a three-letter tag followed by fields, and turns
' them into moment values at 21 stations along a sloped span. Records are walked with InStr and
' NEXTSTR: N(1) is the field read, and N(0) is where the next read starts. CARADD3 appends
' end-moment (FMD, FML, FMX) and adjusted shear (SFD, SFL) records to EXDB. FORADD4 reads the SFD
' or SFL pair back out, chosen by NX, and FORADD5 re-tags CFD and CFU records.
' ComputeDiagramSeries takes shears and end moments from EXDB1 and load records from EXDB, then
' appends the results to SMA and FMA.
Partial Public Class FootingCalculator

    Sub FORADD4(ByRef EXDB As String, ByRef DLA As Single, ByRef LLA As Single, ByRef NX As Integer)
        Dim LAY As Integer
        Dim N As Object() = New Object(1) {}
        Dim X1, Y1, X2, Y2 As Single
        Dim DLS, DLE, LLS, LLE As Single
        ' LAY + 4 skips the tag and its caret. Each loop overwrites its variables, so the last
        ' matching record wins, and with no match the values stay 0.
        LAY = InStr(1, EXDB, "SFS", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(EXDB, LAY + 4, "^")
            X1 = N(1)
            N = NEXTSTR(EXDB, N(0), "^")
            Y1 = N(1)
            N = NEXTSTR(EXDB, N(0), "^")
            X2 = N(1)
            N = NEXTSTR(EXDB, N(0), "^")
            Y2 = N(1)
            LAY = N(0)
            LAY = InStr(LAY, EXDB, "SFS", CompareMethod.Text)
        Loop

        LAY = InStr(1, EXDB, "SFD", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(EXDB, LAY + 4, "^")
            DLS = N(1)
            N = NEXTSTR(EXDB, N(0), "^")
            DLE = N(1)
            LAY = N(0)
            LAY = InStr(LAY, EXDB, "SFD", CompareMethod.Text)
        Loop

        LAY = InStr(1, EXDB, "SFL", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(EXDB, LAY + 4, "^")
            LLS = N(1)
            N = NEXTSTR(EXDB, N(0), "^")
            LLE = N(1)
            LAY = N(0)
            LAY = InStr(LAY, EXDB, "SFL", CompareMethod.Text)
        Loop

        ' NX = 1 returns the first value of each pair and NX = 2 the second; any other NX leaves
        ' DLA and LLA untouched.
        If NX = 1 Then
            DLA = DLS
            LLA = LLS
        End If
        If NX = 2 Then
            DLA = DLE
            LLA = LLE
        End If
    End Sub

    Sub FORADD5(ByRef CFS As String, ByRef CFX As String, ByRef NX As Integer)
        Dim LAY As Integer
        Dim N As Object() = New Object(1) {}
        ' CFX is added to, not cleared. All CFD copies come before all CFU copies, whatever their
        ' order in CFS.
        LAY = InStr(1, CFS, "CFD", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(CFS, LAY + 4, "^")
            If NX = 1 Then CFX = CFX & "DMD^" & N(1) & "^"
            If NX = 2 Then CFX = CFX & "LMD^" & N(1) & "^"
            N = NEXTSTR(CFS, N(0), "^")
            CFX = CFX & N(1) & "^"
            N = NEXTSTR(CFS, N(0), "^")
            CFX = CFX & N(1) & "^"
            N = NEXTSTR(CFS, N(0), "^")
            CFX = CFX & N(1) & "^"
            LAY = N(0)
            LAY = InStr(LAY, CFS, "CFD", CompareMethod.Text)
        Loop

        LAY = InStr(1, CFS, "CFU", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(CFS, LAY + 4, "^")
            If NX = 1 Then CFX = CFX & "DMU^" & N(1) & "^"
            If NX = 2 Then CFX = CFX & "LMU^" & N(1) & "^"
            N = NEXTSTR(CFS, N(0), "^")
            CFX = CFX & N(1) & "^"
            N = NEXTSTR(CFS, N(0), "^")
            CFX = CFX & N(1) & "^"
            N = NEXTSTR(CFS, N(0), "^")
            CFX = CFX & N(1) & "^"
            LAY = N(0)
            LAY = InStr(LAY, CFS, "CFU", CompareMethod.Text)
        Loop

    End Sub

    Sub ComputeDiagramSeries(ByRef P1 As Autodesk.AutoCAD.Geometry.Point3d, ByRef P2 As Autodesk.AutoCAD.Geometry.Point3d, ByRef EXDB As String, ByRef EXDB1 As String, ByRef SMA As String, ByRef FMA As String)
        Dim SM(21) As Single
        Dim FM(21) As Single
        Dim WLS(20) As Single
        Dim WD(20) As Single
        Dim X1, Y1, X2, Y2, DSLM, DSLX, FMDM, FMDX, MMX, MMN, FMM, FMX, SDC, TDC As Single
        Dim ITP, ISS, ITO, LAY, LC, NP, NPP, L, i As Integer
        Dim N As Object() = New Object(1) {}
        Dim RF, LD, XT, WO, WT As Single
        Dim X, DEL, WF, D1, WL1, D2, WL2, DD1, DD2, W1, W2, WA, WB, W, NW As Single
        ITP = NthField(EXDB, 4, "^")
        ISS = NthField(EXDB, 5, "^")
        ITO = NthField(EXDB, 6, "^")
        LAY = InStr(1, EXDB1, "SFS", CompareMethod.Text)
        N = NEXTSTR(EXDB1, LAY + 4, "^")
        X1 = N(1)
        N = NEXTSTR(EXDB1, N(0), "^")
        Y1 = N(1)
        N = NEXTSTR(EXDB1, N(0), "^")
        X2 = N(1)
        N = NEXTSTR(EXDB1, N(0), "^")
        Y2 = N(1)
        ' In the layout CARADD3 writes, an SFS record holds two pairs, so X1 + X2 sums the first
        ' values of both pairs and Y1 + Y2 the second values.
        DSLM = X1 + X2
        DSLX = Y1 + Y2
        LAY = InStr(1, EXDB1, "FMD", CompareMethod.Text)
        N = NEXTSTR(EXDB1, LAY + 4, "^")
        FMDM = N(1)
        N = NEXTSTR(EXDB1, N(0), "^")
        FMDX = N(1)
        N = NEXTSTR(EXDB1, N(0), "^")
        LAY = InStr(1, EXDB1, "FMX", CompareMethod.Text)
        N = NEXTSTR(EXDB1, LAY + 4, "^")
        MMX = N(1)
        N = NEXTSTR(EXDB1, N(0), "^")
        MMN = N(1)
        FMM = FMDM + MMX
        FMX = FMDX + MMN
        SDC = Dist2d(P1, P2)
        TDC = Dist3d(P1, P2)
        ' RF is true length over plan length, at least 1. Sloped load positions are divided by it
        ' and distributed loads multiplied by it. P1 and P2 must differ in plan or SDC is zero.
        RF = TDC / SDC
        ' ITO = 1 halves every load term; any ITO other than 0 or 1 leaves LD at 0.
        If ITO = 1 Then LD = 0.5
        If ITO = 0 Then LD = 1.0#
        XT = SDC
        WO = CSng(NthField(EXDB, 2, "^")) / 1000.0
        WT = CSng(NthField(EXDB, 3, "^")) / 1000.0
        For L = 1 To 21
            ' Stations run in steps of 5% of the span: with XT = 4, X = 0, 0.2, …, 4.0 for L = 1
            ' to 21. Index 0 of SM and FM stays unused.
            X = (L - 1) * 0.05 * XT
            DEL = FMM + (FMX - FMM) / SDC * X
            ' DEL runs linearly from FMM at X = 0 to FMX at X = SDC. It is dropped when ITP is 0
            ' and whenever ISS is 0, so FM then equals SM.
            If ITP = 0 Or ISS = 0 Then DEL = 0.0
            ' End shear times X, less the moment of the uniform self-weight over length X.
            If ISS = 1 Then SM(L) = DSLM * X - WO * WT * 25.0 * RF * LD * (X ^ 2) / 2
            If ISS = 0 Then SM(L) = DSLX * X - WO * WT * 25.0 * RF * LD * (X ^ 2) / 2
            LAY = InStr(1, EXDB, "WLD", CompareMethod.Text)
            Do Until LAY = 0
                N = NEXTSTR(EXDB, LAY + 4, "^")
                WF = N(1)
                N = NEXTSTR(EXDB, N(0), "^")
                D1 = CSng(N(1)) / RF
                N = NEXTSTR(EXDB, N(0), "^")
                WL1 = N(1)
                N = NEXTSTR(EXDB, N(0), "^")
                D2 = CSng(N(1)) / RF
                N = NEXTSTR(EXDB, N(0), "^")
                WL2 = N(1)
                ' For ISS = 0, positions are measured from the other end: both are mirrored, then
                ' swapped together with their intensities so D1 stays below D2.
                If ISS = 0 Then
                    DD1 = XT - D1
                    W1 = WL1
                    DD2 = XT - D2
                    W2 = WL2
                    D1 = DD2
                    D2 = DD1
                    WL1 = W2
                    WL2 = W1
                End If
                ' Load partly past X: with a = X − D1, the trapezoid from D1 to X has moment
                ' WL1·a²/3 + w(X)·a²/6 about X.
                If (D1 < X And D2 >= X) Then SM(L) = SM(L) - (WL1 * ((X - D1) ^ 2) / 3 + (WL1 + (WL2 - WL1) / (D2 - D1) * (X - D1)) * ((X - D1) ^ 2) / 6) * WF * 20 * RF * LD

                ' Load wholly before X: each end intensity's triangle acts at its centroid. D1 =
                ' 1, D2 = 3, WL1 = WL2 = 1, X = 4 gives 2.333 + 1.667 = 4, the full load of 2 at
                ' arm 2. Loads starting at or beyond X add nothing.
                If (D1 < X And D2 < X) Then SM(L) = SM(L) - (WL1 * (D2 - D1) / 2 * (X - D2 + (D2 - D1) * 2 / 3) + WL2 * (D2 - D1) / 2 * (X - D2 + (D2 - D1) / 3)) * WF * 20 * RF * LD

                LAY = N(0)
                LAY = InStr(LAY, EXDB, "WLD", CompareMethod.Text)
            Loop
            ' An SLD record is NP, then NP position–intensity pairs, then WA, WB and NW.
            ' Consecutive points form trapezoid pieces that reuse the WLD formulas, scaled by W.
            ' WLS and WD hold at most 20 points.
            LAY = InStr(1, EXDB, "SLD", CompareMethod.Text)
            Do Until LAY = 0
                N = NEXTSTR(EXDB, LAY + 4, "^")
                NP = N(1)
                LAY = LC + 1
                For NPP = 1 To NP
                    N = NEXTSTR(EXDB, N(0), "^")
                    WLS(NPP) = N(1)
                    N = NEXTSTR(EXDB, N(0), "^")
                    WD(NPP) = N(1)
                    LAY = N(0)
                Next
                N = NEXTSTR(EXDB, N(0), "^")
                WA = N(1)
                N = NEXTSTR(EXDB, N(0), "^")
                WB = N(1)
                W = (WA + WB) * RF * LD
                N = NEXTSTR(EXDB, N(0), "^")
                NW = N(1)
                For NPP = 1 To (NP - 1)
                    D1 = WLS(NPP) / RF
                    WL1 = WD(NPP)
                    D2 = WLS(NPP + 1) / RF
                    WL2 = WD(NPP + 1)
                    If ISS = 0 Then
                        DD1 = XT - D1
                        W1 = WL1
                        DD2 = XT - D2
                        W2 = WL2
                        D1 = DD2
                        D2 = DD1
                        WL1 = W2
                        WL2 = W1
                    End If
                    If (D1 < X And D2 >= X) Then SM(L) = SM(L) - (WL1 * ((X - D1) ^ 2) / 3 + (WL1 + (WL2 - WL1) / (D2 - D1) * (X - D1)) * ((X - D1) ^ 2) / 6) * W
                    If (D1 < X And D2 < X) Then SM(L) = SM(L) - (WL1 * (D2 - D1) / 2 * (X - D2 + (D2 - D1) * 2 / 3) + WL2 * (D2 - D1) / 2 * (X - D2 + (D2 - D1) / 3)) * W
                Next
                LAY = N(0)
                LAY = InStr(LAY, EXDB, "SLD", CompareMethod.Text)
            Loop
            LAY = InStr(1, EXDB, "PPL", CompareMethod.Text)
            Do Until LAY = 0
                N = NEXTSTR(EXDB, LAY + 4, "^")
                D1 = N(1) / RF
                N = NEXTSTR(EXDB, N(0), "^")
                WA = N(1)
                N = NEXTSTR(EXDB, N(0), "^")
                WB = N(1)
                W = (WA + WB) * LD
                If ISS = 0 Then D1 = XT - D1
                ' A point load acts only once X reaches it, with arm X - D1. Its position goes onto
                ' the plan span as the others do, but unlike the distributed loads the load itself
                ' is not scaled by RF.
                If D1 <= X Then SM(L) = SM(L) - W * (X - D1)
                LAY = N(0)
                LAY = InStr(LAY, EXDB, "PPL", CompareMethod.Text)
            Loop
            FM(L) = SM(L) - DEL
        Next

        For i = 1 To 21
            ' Each call appends 21 two-decimal fields, each ending in a caret, to SMA and FMA.
            SMA = SMA & Format(SM(i), "#0.00") & "^"
            FMA = FMA & Format(FM(i), "#0.00") & "^"
        Next

    End Sub

    ''' <summary>
    ''' Finds the CFB value keyed by AN1 in CF1 and by AN2 in CF2, compared as Single for exact
    ''' equality. It negates each value and appends the pair to EXDB as FMD (NX = 1) or FML (NX =
    ''' 2). The CF1 loop must run first, since it writes the tag that the CF2 value completes. An
    ''' unmatched key leaves its value out.
    ''' </summary>
    Sub CARADD3(ByRef AN1 As Single, ByRef AN2 As Single, ByRef EXDB As String, ByRef CF1 As String, ByRef CF2 As String, ByRef NX As Integer, ByRef SPN As Single, ByRef TBM As Integer, ByRef LCX As Integer)

        Dim LAY As Integer
        Dim CF1A, DX1, CF2A, DX2, DMX_R, DMN_R, DMX, DMIN As Single
        Dim CFA_STR As String
        Dim N As Object() = New Object(1) {}
        CFA_STR = ""
        LAY = InStr(1, CF1, "CFB", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(CF1, LAY + 4, "^")
            CF1A = N(1)
            N = NEXTSTR(CF1, N(0), "^")
            If AN1 = CF1A And NX = 1 Then DX1 = CSng(N(1)) * -1
            If AN1 = CF1A And NX = 1 Then EXDB = EXDB & "FMD^" & Format(DX1, "#0.00") & "^"
            If AN1 = CF1A And NX = 2 Then DX1 = CSng(N(1)) * -1
            If AN1 = CF1A And NX = 2 Then EXDB = EXDB & "FML^" & Format(DX1, "#0.00") & "^"
            ' For NX = 2 with LCX = 1, the pair is also staged as an FMX record, which is appended
            ' only at the very end.
            If AN1 = CF1A And NX = 2 And LCX = 1 Then CFA_STR = "FMX^" & Format(DX1, "#0.00") & "^"
            LAY = N(0)
            LAY = InStr(LAY, CF1, "CFB", CompareMethod.Text)
        Loop

        LAY = InStr(1, CF2, "CFB", CompareMethod.Text)
        Do Until LAY = 0
            N = NEXTSTR(CF2, LAY + 4, "^")
            CF2A = N(1)
            N = NEXTSTR(CF2, N(0), "^")
            If AN2 = CF2A And NX = 1 Then DX2 = CSng(N(1)) * -1
            If AN2 = CF2A And NX = 1 Then EXDB = EXDB & Format(DX2, "#0.00") & "^"
            If AN2 = CF2A And NX = 2 Then DX2 = CSng(N(1)) * -1
            If AN2 = CF2A And NX = 2 Then EXDB = EXDB & Format(DX2, "#0.00") & "^"
            If AN2 = CF2A And NX = 2 And LCX = 1 Then CFA_STR = CFA_STR & Format(DX2, "#0.00") & "^"
            LAY = N(0)
            LAY = InStr(LAY, CF2, "CFB", CompareMethod.Text)
        Loop

        If NX <> 3 Then
            ' With TBM = 1, the end-moment difference over the span shifts the shears. DX1 = 10,
            ' DX2 = 4 and SPN = 5 give DMX_R = 1.2 and DMN_R = −1.2, so SFS values 20 and 18
            ' become SFD^21.20^16.80^.
            If TBM = 1 Then DMX_R = (DX1 - DX2) / SPN
            If TBM = 1 Then DMN_R = (DX2 - DX1) / SPN
            If TBM = 0 Then DMX_R = 0.0
            If TBM = 0 Then DMN_R = 0.0
            DMX = 0.0
            DMIN = 0.0
            ' NX = 1 builds SFD from an SFS record's first pair, and NX = 2 builds SFL from its
            ' second. EXDB grows while it is scanned, but the new tags never match SFS, so the
            ' loop still ends.
            LAY = InStr(1, EXDB, "SFS", CompareMethod.Text)
            Do Until LAY = 0
                N = NEXTSTR(EXDB, LAY + 4, "^")
                DMX = N(1)
                N = NEXTSTR(EXDB, N(0), "^")
                DMIN = N(1)
                If NX = 1 Then EXDB = EXDB & "SFD^" & Format(DMX + DMX_R, "#0.00") & "^" & Format(DMIN + DMN_R, "#0.00") & "^"
                N = NEXTSTR(EXDB, N(0), "^")
                DMX = N(1)
                N = NEXTSTR(EXDB, N(0), "^")
                DMIN = N(1)
                If NX = 2 Then EXDB = EXDB & "SFL^" & Format(DMX + DMX_R, "#0.00") & "^" & Format(DMIN + DMN_R, "#0.00") & "^"
                LAY = N(0)
                LAY = InStr(LAY, EXDB, "SFS", CompareMethod.Text)
            Loop
        End If

        If NX = 2 And LCX = 1 Then EXDB = EXDB & CFA_STR


    End Sub

End Class
