' Sizes isolated column footings from a load record and writes each design as a ^-delimited string
' of tag and value pairs. IFOOT designs a square footing and RFOOT a rectangular one with one side
' fixed on the form. Both take the largest of three load cases, size the plan area from the
' bearing capacity, and compute the bending moment at each column face. They then walk a table of
' trial depths filled by FDEPTH until FSTEEL accepts one in both directions, and FSTEEL2 turns
' each steel area into a bar diameter, count and spacing.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Picks a bar for steel area AST across width ELX in metres. It returns the diameter in TDR1,
    ''' the bar count in TNR1 and the spacing in mm in SP.
    ''' </summary>
    Public Sub FSTEEL2(ByRef ELX, ByRef AST, ByRef TDR1, ByRef TNR1, ByRef SP)
        Dim A(6) As Single
        Dim M(6) As Single
        Dim QDIA, TSP As Single
        Dim JJK As Integer
        ' DIARODS fills the seven-entry diameter table. When no entry reaches the form's diameter,
        ' the loop ends with JJK at 6.
        DIARODS(A)
        QDIA = FootingDesignForm.diamain
        ' A bar that is not in the table takes the next size up, and one above it the last, 25 mm.
        For JJK = 0 To 5
            If A(JJK) >= QDIA Then Exit For
        Next
Mloop:
        M(JJK) = 3.14 * A(JJK) ^ 2 / 4
        ' TSP is the number of bars needed. For example, AST 1000 with diameter 12 gives a bar
        ' area of 113.04 and 8.85 bars. Over ELX 1.7 that is 192 mm, which rounds to 200 and is
        ' then capped.
        TSP = AST / M(JJK)
        SP = ELX / TSP * 1000
        ' CInt rounds to the nearest whole number of 25 mm steps, with ties going to the even
        ' count.
        SP = CInt(SP / 25) * 25
        ' Below 100 mm spacing, the next entry of the diameter table is tried with the same steel
        ' area; the last entry, 25 mm, is kept at its spacing. Spacing above 150 mm is capped
        ' without changing the bar.
        If SP < 100 And JJK < 6 Then JJK = JJK + 1 : GoTo Mloop
        If SP > 150 Then SP = 150
        ' The count comes from the capped spacing, so a cap adds bars. In the example, 1700/150
        ' gives 11.
        TNR1 = CInt(ELX * 1000 / SP)
        TDR1 = A(JJK)
    End Sub
    ''' <summary>
    ''' Designs a square footing and returns its record in DFT. DX and DY are column sizes in mm,
    ''' and the footing sides are in metres.
    ''' </summary>
    Public Sub IFOOT(ByRef EXDJ, ByRef EXDJW, ByRef EXDJQ, ByRef DX, ByRef DY, ByRef ANC1, ByRef TP, ByRef DFT)
        Dim A(24) As Single
        Dim SBC, PBX, PBY, TLD, DF, DFWL, DFEL, DFF, ELX, ELY, SP, BDP, BDP2 As Single
        Dim CTF, LOCT, TD, ELBX, ELBY, AST1, TDR, AST2, TDR2, ASTMAX, DF1, TRDX, SPACX As Single
        Dim B, TMNO, MNO, NSTEP, I, NRX As Integer
        Dim FDT(1) As Object
        'INSERTION OF INDIVIDUAL FOOTING UNIT
        SBC = FootingDesignForm.sbc
        ' A nonzero B means EXDJ carries a member number. It selects which DFT layout is written
        ' below.
        B = InStr(1, EXDJ, "MNO", 1)
        If B <> 0 Then TMNO = InStr(1, EXDJ, " ", 1) : MNO = NthField(EXDJ, 2, "^")

        FDEPTH(A)
        ' An empty load string counts as no extra load in that direction, and a negative value
        ' counts by its size.
        If EXDJW = "" Then PBX = 0
        If EXDJW <> "" Then PBX = Abs(CSng(NthField(EXDJW, 2, "^")))
        If EXDJQ = "" Then PBY = 0
        If EXDJQ <> "" Then PBY = Abs(CSng(NthField(EXDJQ, 2, "^")))
        TMNO = InStr(1, EXDJ, "TLD", 1)
        ' NEXTSTR returns the next position in FDT(0) and the value in FDT(1). Chaining FDT(0)
        ' makes DF the field after TLD's value.
        FDT = NEXTSTR(EXDJ, TMNO + 4, "^") : TLD = FDT(1)
        FDT = NEXTSTR(EXDJ, FDT(0), "^") : DF = FDT(1)
        DFWL = TLD + PBX
        DFEL = TLD + PBY
        DF = DF + TLD
        If DF >= DFWL Then DFF = DF Else DFF = DFWL
        If DFEL >= DFF Then DFF = DFEL   'DFF IS THE  MAX  DF HT BETWEEN 3 CASES
        ' If every case is negative, a nominal load of 10 is used so the area stays positive.
        If DFF < 0 Then DFF = 10
        Dim BAA As Single
        ' The area carries 10 percent over the load. DFF 500 on SBC 200 gives 2.75, a side of
        ' 1.658 that rounds up to 1.7.
        BAA = DFF * 1.1 / SBC
        ELX = BAA ^ 0.5
        ' NSTEP counts the side in 0.1 steps, rounded up. The side ELX never goes below 0.9.
        NSTEP = Ceiling(ELX / 0.1 - 0.001)
        ELX = NSTEP * 0.1
        If ELX < 0.9 Then ELX = 0.9
        ELY = ELX
        ' SP is the soil pressure on the rounded area. 500 on 1.7 by 1.7 gives 173.0.
        SP = DFF / (ELX * ELY)

        'CALCULATION OF BDP
        BDP = SP * ELY * ((ELX / 2 - DX / 2000) ^ 2) / 2 ''NOMENCLATURE OF DRAWING BDP x-x DIR X-DIR fixed ON 12/02/05
        BDP2 = SP * ELX * ((ELY / 2 - DY / 2000) ^ 2) / 2
        ' CTF is the cover plus 5. Subtracting it from the trial depth LOCT gives TD, which also
        ' widens each column section.
        I = 0 : CTF = FootingDesignForm.cover : CTF = CTF + 5
Aloop:
        LOCT = A(I) : TD = LOCT - CTF : ELBX = DX + TD : ELBY = DY + TD
        Call FSTEEL(BDP, ELBY, LOCT, CTF, AST1, TDR)
        ' A depth is accepted only when FSTEEL leaves TDR at zero and LOCT unchanged, and both
        ' directions must pass.
        If TDR <> 0 Or LOCT <> A(I) Then GoTo Bloop
        Call FSTEEL(BDP2, ELBX, LOCT, CTF, AST2, TDR2)
        If TDR2 <> 0 Or LOCT <> A(I) Then GoTo Bloop
        GoTo Cloop
Bloop:
        ' The trial restarts at the first table depth no smaller than LOCT. If there is none, the
        ' loop ends and control falls into Cloop with the last trial's results.
        For I = 0 To 24
            If A(I) >= LOCT Then GoTo Aloop
        Next
' One bar layout serves both directions, sized from the larger steel area. The record therefore
' repeats the X bars as NRY, DRY and SPCY.
Cloop: ASTMAX = Math.Max(AST1, AST2)
        ' DF1 is 200 up to a depth of 450 and half the depth above that.
        If LOCT <= 450 Then DF1 = 200 Else DF1 = LOCT / 2
        Call FSTEEL2(ELX, ASTMAX, TRDX, NRX, SPACX)


        '-------------
        If B > 0 Then
            ' LFT carries the design load DFF, while the tag DFF carries the chosen depth LOCT.
            DFT = "ISFOOT" & "^" & "MNO:" & "^" & MNO & "^" & "LFT" & "^" & Format(DFF, "####") & "^" & "SBC" & "^" & Format(SBC, "###0.00") & "^" & "ELX" & "^" & Format(ELX, "#0.00") & "^" & "ELY" & "^" & Format(ELY, "#0.00") & "^" & "SP" & "^" & Format(SP, "#0.00") & "^" & "BX" & "^" & Format(ELBX, "###") & "^" & "BY" & "^" & Format(ELBY, "###") & "^" & "TP" & "^" & Format(TP, "##") & "^" & "DX" & "^" & Format(DX, "###") & "^" & "DY" & "^" & Format(DY, "###") & "^" & "DFF" & "^" & Format(LOCT, "###") & "^" & "DF1" & "^" & Format(DF1, "###") & "^" & "NRX" & "^" & Format(NRX, "###") & "^" & "DRX" & "^" & Format(TRDX, "###") & "^" & "SPCX" & "^" & Format(SPACX, "###") & "^" & "NRY" & "^" & Format(NRX, "###") & "^" & "DRY" & "^" & Format(TRDX, "##") & "^" & "SPCY" & "^" & Format(SPACX, "###") & "^"
        Else
            DFT = "ISFOOT" & "^" & "" & "^" & "LFT" & "^" & Format(DFF, "####") & "^" & "SBC" & "^" & Format(SBC, "###0.00") & "^" & "ELX" & "^" & Format(ELX, "#0.00") & "^" & "ELY" & "^" & Format(ELY, "#0.00") & "^" & "SP" & "^" & Format(SP, "#0.00") & "^" & "BX" & "^" & Format(ELBX, "###") & "^" & "BY" & "^" & Format(ELBY, "###") & "^" & "TP" & "^" & Format(TP, "##") & "^" & "DX" & "^" & Format(DX, "###") & "^" & "DY" & "^" & Format(DY, "###") & "^" & "DFF" & "^" & Format(LOCT, "###") & "^" & "DF1" & "^" & Format(DF1, "###") & "^" & "NRX" & "^" & Format(NRX, "###") & "^" & "DRX" & "^" & Format(TRDX, "###") & "^" & "SPCX" & "^" & Format(SPACX, "###") & "^" & "NRY" & "^" & Format(NRX, "###") & "^" & "DRY" & "^" & Format(TRDX, "##") & "^" & "SPCY" & "^" & Format(SPACX, "###") & "^"
        End If


    End Sub
    ''' <summary>
    ''' Designs a rectangular footing in the same way as IFOOT. One side comes from the form's
    ''' footing type, and the steel is laid out separately for each direction.
    ''' </summary>
    Public Sub RFOOT(ByRef EXDJ, ByRef EXDJW, ByRef EXDJQ, ByRef DX, ByRef DY, ByRef ANC1, ByRef TP, ByRef DFT)
        Dim A(24) As Single
        Dim ELX, ELY, SBC, PBX, PBY, TLD, DF, DFWL, DFEL, DFF, SP, BDP, BDP2 As Single
        Dim CTF, LOCT, TD, ELBX, ELBY, AST1, TDR, AST2, TDR2, DF1 As Single
        Dim TRDX, SPACX, TRDY, SPACY As Single
        Dim B, TMNO, MNO, NXF, NYF, I, NRX, NRY As Integer
        Dim FDT(1) As Object

        'INSERTION OF INDIVIDUAL FOOTING UNIT
        Dim NOFLEG As String
        ''UNPACK
        NOFLEG = NthField(FootingDesignForm.foottype, 2, "^")
        ' The second field names the fixed side, LX or LY, and the third gives its length. With
        ' any other code, both sides stay 0 and end at the 0.9 minimum.
        If NOFLEG = "LX" Then ELX = NthField(FootingDesignForm.foottype, 3, "^")
        If NOFLEG = "LY" Then ELY = NthField(FootingDesignForm.foottype, 3, "^")
        SBC = FootingDesignForm.sbc
        B = InStr(1, EXDJ, "MNO", 1)
        If B <> 0 Then TMNO = InStr(1, EXDJ, " ", 1) : MNO = NthField(EXDJ, 2, "^")

        FDEPTH(A)
        If EXDJW = "" Then PBX = 0
        If EXDJW <> "" Then PBX = Abs(CSng(NthField(EXDJW, 2, "^")))
        If EXDJQ = "" Then PBY = 0
        If EXDJQ <> "" Then PBY = Abs(CSng(NthField(EXDJQ, 2, "^")))

        TMNO = InStr(1, EXDJ, "TLD", 1)
        FDT = NEXTSTR(EXDJ, TMNO + 4, "^") : TLD = FDT(1)
        FDT = NEXTSTR(EXDJ, FDT(0), "^") : DF = FDT(1)
        DFWL = TLD + PBX
        DFEL = TLD + PBY
        DF = DF + TLD
        If DF >= DFWL Then DFF = DF Else DFF = DFWL
        If DFEL >= DFF Then DFF = DFEL   'DFF IS THE  MAX  DF HT BETWEEN 3 CASES
        If DFF < 0 Then DFF = 10
        Dim BAA As Single
        BAA = DFF * 1.1 / SBC
        ' The free side is area over the fixed side. For example, LX 1.2 with an area of 2.75
        ' gives 2.29, which rounds up to 2.3. The fixed side is rounded too.
        If NOFLEG = "LX" Then ELY = BAA / ELX
        If NOFLEG = "LY" Then ELX = BAA / ELY
        NXF = Ceiling(ELX / 0.1 - 0.001)
        ELX = NXF * 0.1
        If ELX < 0.9 Then ELX = 0.9
        NYF = Ceiling(ELY / 0.1 - 0.001)
        ELY = NYF * 0.1
        If ELY < 0.9 Then ELY = 0.9
        SP = DFF / (ELX * ELY)
        'CALCULATION OF BDP
        BDP = SP * ELY * ((ELX / 2 - DX / 2000) ^ 2) / 2   ''NOMENCLATURE OF DRAWING BDP x-x DIR Y-DIR  fixed on 12/02/05
        BDP2 = SP * ELX * ((ELY / 2 - DY / 2000) ^ 2) / 2
        I = 0
        CTF = FootingDesignForm.cover : CTF = CTF + 5
Aloop:
        LOCT = A(I) : TD = LOCT - CTF : ELBX = DX + TD : ELBY = DY + TD
        Call FSTEEL(BDP, ELBY, LOCT, CTF, AST1, TDR)
        If TDR <> 0 Or LOCT <> A(I) Then GoTo Bloop
        Call FSTEEL(BDP2, ELBX, LOCT, CTF, AST2, TDR2)
        If TDR2 <> 0 Or LOCT <> A(I) Then GoTo Bloop
        GoTo Cloop
Bloop:
        For I = 0 To 24
            If A(I) >= LOCT Then GoTo Aloop
        Next
Cloop:
        ' AST1 comes from the moment in X and is spread across ELY. AST2 is spread across ELX.
        Call FSTEEL2(ELY, AST1, TRDX, NRX, SPACX)
        Call FSTEEL2(ELX, AST2, TRDY, NRY, SPACY)
        If LOCT <= 450 Then DF1 = 200 Else DF1 = LOCT / 2
        If B > 0 Then
            DFT = "IRFOOT" & "^" & "MNO:" & "^" & MNO & "^" & "LFT" & "^" & Format(DFF, "####") & "^" & "SBC" & "^" & Format(SBC, "###0.00") & "^" & "ELX" & "^" & Format(ELX, "#0.00") & "^" & "ELY" & "^" & Format(ELY, "#0.00") & "^" & "SP" & "^" & Format(SP, "##0.00") & "^" & "BX" & "^" & Format(ELBX, "###") & "^" & "BY" & "^" & Format(ELBY, "###") & "^" & "TP" & "^" & Format(TP, "##") & "^" & "DX" & "^" & Format(DX, "###") & "^" & "DY" & "^" & Format(DY, "###") & "^" & "DFF" & "^" & Format(LOCT, "###") & "^" & "DF1" & "^" & Format(DF1, "###") & "^" & "NRX" & "^" & Format(NRX, "###") & "^" & "DRX" & "^" & Format(TRDX, "##") & "^" & "SPCX" & "^" & Format(SPACX, "###") & "^" & "NRY" & "^" & Format(NRY, "###") & "^" & "DRY" & "^" & Format(TRDY, "##") & "^" & "SPCY" & "^" & Format(SPACY, "###") & "^"
        Else
            ' Without a member number, this record omits the MNO pair entirely. Its tags therefore
            ' sit one field earlier than in the IFOOT record, which keeps an empty field.
            DFT = "IRFOOT" & "^" & "LFT" & "^" & Format(DFF, "####") & "^" & "SBC" & "^" & Format(SBC, "###0.00") & "^" & "ELX" & "^" & Format(ELX, "#0.00") & "^" & "ELY" & "^" & Format(ELY, "#0.00") & "^" & "SP" & "^" & Format(SP, "##0.00") & "^" & "BX" & "^" & Format(ELBX, "###") & "^" & "BY" & "^" & Format(ELBY, "###") & "^" & "TP" & "^" & Format(TP, "##") & "^" & "DX" & "^" & Format(DX, "###") & "^" & "DY" & "^" & Format(DY, "###") & "^" & "DFF" & "^" & Format(LOCT, "###") & "^" & "DF1" & "^" & Format(DF1, "###") & "^" & "NRX" & "^" & Format(NRX, "###") & "^" & "DRX" & "^" & Format(TRDX, "##") & "^" & "SPCX" & "^" & Format(SPACX, "###") & "^" & "NRY" & "^" & Format(NRY, "###") & "^" & "DRY" & "^" & Format(TRDY, "##") & "^" & "SPCY" & "^" & Format(SPACY, "###") & "^"
        End If
    End Sub
End Class
