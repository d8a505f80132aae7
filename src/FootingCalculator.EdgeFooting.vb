Imports System.Math

Partial Public Class FootingCalculator

    Public Sub EFOOT(ByRef EXDJ, ByRef EXDJW, ByRef EXDJQ, ByRef DX, ByRef DY, ByRef ANC1, ByRef TP, ByRef DFT)
        Dim DFNS(24) As Single, SBC As Single, W1 As Single, W2 As Single
        Dim FTYP As String, WY As Single
        Dim NY1 As Integer, LX As Single, RDX As Integer, LY As Single, RDY As Integer, B As Single, BX As Single, BY As Single
        Dim AW As Single, AWP As Single, TUW As Single, TUWp As Single
        Dim NRX As Integer, DRX As Single, SPCX As Single, NRY As Integer, DRY As Single, SPCY As Single
        Dim F As Single, CC As Single, D As Single, INX As Integer, INI As Integer, DF1 As Single
        Dim ASX As Single, ASCX As Single, [AS] As Single, ASC As Single, ECCX As Single, ECCY As Single
        Dim ELBX As Single, ELBY As Single
        Dim arr(1)
        FTYP = NthField(FootingDesignForm.foottype, 2, "^") 'Footing type LX,Rx,BY,UY
        WY = NthField(FootingDesignForm.foottype, 3, "^") 'fixed other side of the footing, m
        INX = InStr(1, EXDJ, "MNO", CompareMethod.Text)
        If INX <> 0 Then
            INI = InStr(1, EXDJ, " ", CompareMethod.Text)
            NY1 = NthField(EXDJ, 2, "^")
        End If
        FDEPTH(DFNS)
        SBC = FootingDesignForm.sbc
        If EXDJW = "" Then W1 = 0.0
        If EXDJW <> "" Then W1 = Abs(CSng(NthField(EXDJW, 2, "^")))
        If EXDJQ = "" Then W2 = 0.0
        If EXDJQ <> "" Then W2 = Abs(CSng(NthField(EXDJQ, 2, "^")))
        '''''''''''''''''''CASE LX RX''''''''''''''''''
        INI = InStr(1, EXDJ, "TLD", CompareMethod.Text)
        ' arr(0) is passed back as the start of the next search, so the two values after "TLD"
        ' are read in order.
        arr = NEXTSTR(EXDJ, INI + 4, "^")
        TUW = arr(1)
        arr = NEXTSTR(EXDJ, arr(0), "^")
        TUWp = arr(1)
        BY = TUW + W1
        BX = TUW + W2
        TUW = TUW + TUWp
        ' AW takes the largest of TUW+W1, TUW+W2 and TUW+TUWp.
        If TUW >= BY Then AW = TUW Else AW = BY
        If BX >= AW Then AW = BX
        If AW < 0 Then AW = 10
        'Loaded area
        AWP = AW * 1.1 / SBC

        'Method1
        If FTYP = "LX" Or FTYP = "RX" Then
            If WY = 0 Then
                ' Square base sized from AWP = AW·1.1/SBC. For AW = 500 and SBC = 200, AWP =
                ' 2.75 and the root is 1.658.
                LX = AWP ^ 0.5
                ' LX goes up to the next 0.1, so the base is never smaller than AWP: 1.658 and
                ' 1.64 both give RDX = 17 and LX = 1.7. The 0.001 keeps a side that is already a
                ' whole tenth from going up.
                RDX = Ceiling(LX / 0.1 - 0.001)
                LX = RDX * 0.1
                If LX < 0.75 Then LX = 0.75
                LY = LX
            End If
            If WY > 0 Then
                LY = WY
                LX = AWP / LY
                RDX = Ceiling(LX / 0.1 - 0.001)
                LX = RDX * 0.1
                If LX < 0.9 Then LX = 0.9
                RDY = Ceiling(LY / 0.1 - 0.001)
                LY = RDY * 0.1
                If LY < 0.9 Then LY = 0.9
            End If

            ' Uniform soil pressure under the rounded base.
            B = AW / (LX * LY)
            ' The column sits at the X edge, so the cantilever runs the full LX less half the
            ' column (DX mm / 2000 gives m). In Y the column is central.
            BX = B * LY * (LX - DX / 2000) ^ 2 / 2 'Critical section X to Y
            BY = B * LX * (LY / 2 - DY / 2000) ^ 2 / 2 'Critical section Y to X
            'Determine the depth required
            INI = 0
            CC = FootingDesignForm.cover + 5
10:             D = DFNS(INI)
            F = D - CC
            ELBX = DX + F
            ELBY = LY * 1000
            If ELBY > LY * 1000 Then ELBY = LY * 1000
            If ELBX > LX * 1000 Then ELBX = LX * 1000
            'ASX in long direction
            FSTEEL(BX, ELBY, D, CC, ASX, ASCX)
            If ASCX = 0 And D = DFNS(INI) Then
                'BX in width direction 
                FSTEEL(BY, ELBX, D, CC, [AS], ASC)
                If ASC = 0 And D = DFNS(INI) Then GoTo 30 Else GoTo 20
            End If
20:             For INI = 0 To 24
                ' Takes the first table depth at or above D, so D + 10 moves to the next
                ' entry.
                If DFNS(INI) >= D Then GoTo 10
            Next
30:             FSTEEL2(LY, ASX, DRX, NRX, SPCX) 'Number of bars and spacing
            FSTEEL2(LX, [AS], DRY, NRY, SPCY) 'Number of bars and spacing
            ' Bars over 16 mm make the loop try a deeper footing, up to the last table depth,
            ' which is kept with its bars when no deeper entry is left.
            If (DRX > 16 Or DRY > 16) And D < DFNS(24) Then
                D = D + 10
                GoTo 20
            End If
            ' Offset from footing centre to column centre, negative for RX. LX = 1.7 and DX =
            ' 300 give 0.85 - 0.15 = 0.70.
            If FTYP = "LX" Then ECCX = LX / 2 - DX / 2000
            If FTYP = "RX" Then ECCX = DX / 2000 - LX / 2
            ECCY = 0
            If D > 450 Then
                DF1 = D / 2
            Else
                DF1 = 200
            End If

            If INX > 0 Then
                ' The "MNO:" field is written only when EXDJ held "MNO". "##" rounds to a
                ' whole number and writes nothing for zero, which leaves an empty field
                ' between delimiters.
                DFT = "IEFOOT^" _
                & "MNO:^" & NY1 & "^" _
                & "LFT^" & Format(AW, "####") & "^" _
                & "SBC^" & Format(SBC, "#0.00") & "^" _
                & "ELX^" & Format(LX, "#0.00") & "^" _
                & "ELY^" & Format(LY, "#0.00") & "^" _
                & "SP^" & Format(B, "#0.00") & "^" _
                & "BX^" & Format(ELBX, "##") & "^" _
                & "BY^" & Format(ELBY, "##") & "^" _
                & "TP^" & Format(TP, "##") & "^" _
                & "DX^" & Format(DX, "##") & "^" _
                & "DY^" & Format(DY, "##") & "^" _
                & "DFF^" & Format(D, "##") & "^" _
                & "DF1^" & Format(DF1, "##") & "^" _
                & "NRX^" & Format(NRX, "##") & "^" _
                & "DRX^" & Format(DRX, "##") & "^" _
                & "SPCX^" & Format(SPCX, "##") & "^" _
                & "NRY^" & Format(NRY, "##") & "^" _
                & "DRY^" & Format(DRY, "##") & "^" _
                & "SPCY^" & Format(SPCY, "##") & "^" _
                & "ECC^" & Format(ECCX, "#0.000") & "^" & Format(ECCY, "#0.000") & "^"
            Else
                DFT = "IEFOOT^" _
                & "LFT^" & Format(AW, "####") & "^" _
                & "SBC^" & Format(SBC, "#0.00") & "^" _
                & "ELX^" & Format(LX, "#0.00") & "^" _
                & "ELY^" & Format(LY, "#0.00") & "^" _
                & "SP^" & Format(B, "#0.00") & "^" _
                & "BX^" & Format(ELBX, "##") & "^" _
                & "BY^" & Format(ELBY, "##") & "^" _
                & "TP^" & Format(TP, "##") & "^" _
                & "DX^" & Format(DX, "##") & "^" _
                & "DY^" & Format(DY, "##") & "^" _
                & "DFF^" & Format(D, "##") & "^" _
                & "DF1^" & Format(DF1, "##") & "^" _
                & "NRX^" & Format(NRX, "##") & "^" _
                & "DRX^" & Format(DRX, "##") & "^" _
                & "SPCX^" & Format(SPCX, "##") & "^" _
                & "NRY^" & Format(NRY, "##") & "^" _
                & "DRY^" & Format(DRY, "##") & "^" _
                & "SPCY^" & Format(SPCY, "##") & "^" _
                & "ECC^" & Format(ECCX, "#0.000") & "^" & Format(ECCY, "#0.000") & "^"
            End If
        End If
        ''''''''''''''''''''''''''''''''''''CASE BY OR UY''''''''''''''''''''''''''
        If FTYP = "BY" Or FTYP = "UY" Then
            'Method1
            If WY = 0 Then
                LX = AWP ^ 0.5
                RDX = Ceiling(LX / 0.1 - 0.001)
                LX = RDX * 0.1
                If LX < 0.9 Then LX = 0.9
                LY = LX
            End If
            'Method2
            If WY > 0 Then
                LX = WY
                LY = AWP / LX
                RDX = Ceiling(LX / 0.1 - 0.001)
                LX = RDX * 0.1
                If LX < 0.9 Then LX = 0.9
                RDY = Ceiling(LY / 0.1 - 0.001)
                LY = RDY * 0.1
                If LY < 0.9 Then LY = 0.9
            End If

            B = AW / (LX * LY)
            ' Mirror of the LX/RX case: the column is at the Y edge and central in X.
            BX = B * LY * (LX / 2 - DX / 2000) ^ 2 / 2
            BY = B * LX * (LY - DY / 2000) ^ 2 / 2
            'Determine the depth
            INI = 0
            CC = FootingDesignForm.cover + 5
50:             D = DFNS(INI)
            F = D - CC
            ELBX = LX * 1000
            If ELBX > LX * 1000 Then ELBX = LX * 1000
            ELBY = DY + F
            If ELBY > LY * 1000 Then ELBY = LY * 1000
            'ASX in long direction
            FSTEEL(BX, ELBY, D, CC, ASX, ASCX)
            If ASCX = 0 And D = DFNS(INI) Then
                'BX in width direction 
                FSTEEL(BY, ELBX, D, CC, [AS], ASC)
                If ASC = 0 And D = DFNS(INI) Then GoTo 40 Else GoTo 35
            End If
35:             For INI = 0 To 24
                If DFNS(INI) >= D Then GoTo 50
            Next
40:             FSTEEL2(LY, ASX, DRX, NRX, SPCX) 'Number of bars and spacing
            FSTEEL2(LX, [AS], DRY, NRY, SPCY) 'Number of bars and spacing
            If (DRX > 16 Or DRY > 16) And D < DFNS(24) Then
                D = D + 10
                GoTo 35
            End If

            If FTYP = "BY" Then ECCY = LY / 2 - DY / 2000
            If FTYP = "UY" Then ECCY = DY / 2000 - LY / 2
            ECCX = 0
            If D > 450 Then
                DF1 = D / 2
            Else
                DF1 = 200
            End If
            If INX > 0 Then
                DFT = "IEFOOT^" _
                & "MNO:^" & NY1 & "^" _
                & "LFT^" & Format(AW, "####") & "^" _
                & "SBC^" & Format(SBC, "#0.00") & "^" _
                & "ELX^" & Format(LX, "#0.00") & "^" _
                & "ELY^" & Format(LY, "#0.00") & "^" _
                & "SP^" & Format(B, "#0.00") & "^" _
                & "BX^" & Format(ELBX, "##") & "^" _
                & "BY^" & Format(ELBY, "##") & "^" _
                & "TP^" & Format(TP, "##") & "^" _
                & "DX^" & Format(DX, "##") & "^" _
                & "DY^" & Format(DY, "##") & "^" _
                & "DFF^" & Format(D, "##") & "^" _
                & "DF1^" & Format(DF1, "##") & "^" _
                & "NRX^" & Format(NRX, "##") & "^" _
                & "DRX^" & Format(DRX, "##") & "^" _
                & "SPCX^" & Format(SPCX, "##") & "^" _
                & "NRY^" & Format(NRY, "##") & "^" _
                & "DRY^" & Format(DRY, "##") & "^" _
                & "SPCY^" & Format(SPCY, "##") & "^" _
                & "ECC^" & Format(ECCX, "#0.000") & "^" & Format(ECCY, "#0.000") & "^"
            Else
                DFT = "IEFOOT^" _
                & "LFT^" & Format(AW, "####") & "^" _
                & "SBC^" & Format(SBC, "#0.00") & "^" _
                & "ELX^" & Format(LX, "#0.00") & "^" _
                & "ELY^" & Format(LY, "#0.00") & "^" _
                & "SP^" & Format(B, "#0.00") & "^" _
                & "BX^" & Format(ELBX, "##") & "^" _
                & "BY^" & Format(ELBY, "##") & "^" _
                & "TP^" & Format(TP, "##") & "^" _
                & "DX^" & Format(DX, "##") & "^" _
                & "DY^" & Format(DY, "##") & "^" _
                & "DFF^" & Format(D, "##") & "^" _
                & "DF1^" & Format(DF1, "##") & "^" _
                & "NRX^" & Format(NRX, "##") & "^" _
                & "DRX^" & Format(DRX, "##") & "^" _
                & "SPCX^" & Format(SPCX, "##") & "^" _
                & "NRY^" & Format(NRY, "##") & "^" _
                & "DRY^" & Format(DRY, "##") & "^" _
                & "SPCY^" & Format(SPCY, "##") & "^" _
                & "ECC^" & Format(ECCX, "#0.000") & "^" & Format(ECCY, "#0.000") & "^"
            End If
        End If
    End Sub

    ''' <summary>
    ''' ByVal passes the array reference, so the caller's array is filled. The depths in mm must
    ''' stay ascending, because the depth searches take the first entry that is large enough.
    ''' </summary>
    Public Sub FDEPTH(ByVal DK)
        DK(0) = 300.0
        DK(1) = 350.0
        DK(2) = 400.0
        DK(3) = 450.0
        DK(4) = 500.0
        DK(5) = 550.0
        DK(6) = 600.0
        DK(7) = 650.0
        DK(8) = 700.0
        DK(9) = 750.0
        DK(10) = 800.0
        DK(11) = 850.0
        DK(12) = 900.0
        DK(13) = 950.0
        DK(14) = 1000.0
        DK(15) = 1100.0
        DK(16) = 1200.0
        DK(17) = 1300.0
        DK(18) = 1400.0
        DK(19) = 1500.0
        DK(20) = 1600.0
        DK(21) = 1700.0
        DK(22) = 1800.0
        DK(23) = 1900.0
        DK(24) = 2000.0
    End Sub

    ''' <summary>
    ''' Works out the tension steel area AST for a section of width DX mm, total depth DY mm and
    ''' cover DC under moment EM. DY is ByRef: if the depth is too shallow, DY is raised in
    ''' place to the next table depth (the last one at most), so the caller sees the new depth.
    ''' </summary>
    Sub FSTEEL(ByRef EM, ByRef DX, ByRef DY, ByRef DC, ByRef AST, ByRef ASCC)
        Dim DN(24) As Single, FY As Single
        Dim RB As Single, AMUY As Single
        Dim K As Single, STL As Single
        Dim FCK As Single, INX As Integer, E As Single
        Dim EPSC As Single, RB2 As Single, ICON1 As Single, ASCY As Single
        FDEPTH(DN)
        FCK = FootingDesignForm.fck
        FY = FootingDesignForm.fy1
Start:      E = DY - DC
        RB = DC / E
        ' Factored moment over b·d², taking EM times 1.5. The 1.0E6 turns kN·m into N·mm when
        ' width and depth are in mm.
        AMUY = 1.5 * EM * 1000000.0 / (DX * E ^ 2) ' AMUY OF THIS SECTION
        'Test EM is enough for this depth
        EPSC = 0.0035 / (0.0055 + 0.87 * FY / (200000))
        RB2 = 0.36 * EPSC * (1 - 0.416 * EPSC) * FCK
        ICON1 = 41.37931034482759 * EPSC * FCK / FY
        ' Above RB2 the section needs more depth. At or below it, the root at K has a real
        ' value, since 1 - 1.664·RB2/(0.36·FCK) equals (1 - 0.832·EPSC)².
        If AMUY <= RB2 Then
        ElseIf AMUY > RB2 Then
            GoTo Revise
        End If
        ' Solves AMUY = 0.36·FCK·K·(1 - 0.416·K) for K, the neutral-axis depth ratio.
        K = (1 - Sqrt(1 - (1.664 * AMUY) / (0.36 * FCK))) / 0.832 'Same for both senario
Steel:  STL = AMUY * 100 / (0.87 * FY * (1 - 0.416 * K)) 'Effect steel for this section
        ASCY = 0.0
        GoTo Pass
Revise:     'This is a varible code to revise EM
        'Input Minimum Bending moment DY for reading in the array

        For INX = 0 To 24 'Chages depth
            If DN(INX) > DY Then
                GoTo NEXTDEPTH
            End If
        Next
        ' No deeper table depth is left: the last one is kept, with the steel for the whole
        ' moment at the limiting neutral-axis ratio EPSC.
        K = EPSC
        GoTo Steel
' Takes the first table depth deeper than DY and rechecks from Start with the new effective depth.
NEXTDEPTH:  DY = DN(INX)
        GoTo Start
' STL is a percentage of width times effective depth, so this gives mm². ASCC is always 0.
Pass:       AST = STL * DX * E / 100
        ASCC = ASCY * DX * E / 100
    End Sub
End Class
