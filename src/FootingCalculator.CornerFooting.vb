' Sizes a square footing under a column from loads read out of caret-delimited strings, then
' writes the design to DFT as a caret-delimited record. CFOOT takes the governing load, derives
' plan size and soil pressure, then steps through the depth table that FDEPTH fills. At each depth
' it calls FSTEEL for the steel in each direction. For the accepted depth it calls FSTEEL2 for bar
' size, count and spacing, and computes offsets whose signs follow the second field of foottype.
Option Strict Off
Option Explicit On

Partial Public Class FootingCalculator

    Public Sub CFOOT(ByRef EXDJ As Object, ByRef EXDJW As Object, ByRef EXDJQ As Object, ByRef DX As Object, ByRef DY As Object, ByRef ANC1 As Object, ByRef TP As Object, ByRef DFT As Object)
        Dim DMF(24) As Single
        Dim MRX As Integer
        Dim PX, PY, AB, A1, A, DF1, ASB, ET, SP As Single
        Dim EV, EF, CI, CJ, CK, CC, CD, X1, Y1 As Single
        Dim CA, CB, CX, CY, CT, SPX As Single
        Dim DRX, SPCX, DRY, SPCY As Single
        Dim NRX, NRY As Integer
        Dim DA As String
        Dim L As Integer
        Dim H As Integer
        Dim H1 As Integer
        Dim H5 As Integer
        Dim FTN As Single
        Dim O(1) As Object
        DA = NthField(FootingDesignForm.foottype, 2, "^")
        ASB = FootingDesignForm.sbc
        ' L is nonzero only when EXDJ contains "MNO"; H5 then takes its second caret field.
        L = InStr(1, EXDJ, "MNO", vbTextCompare)
        If L <> 0 Then
            H1 = InStr(1, EXDJ, " ", vbTextCompare)
            H5 = NthField((EXDJ), 2, "^")
        End If


        FDEPTH(DMF)

        ' An empty EXDJW or EXDJQ adds no load; otherwise the absolute value of its second field
        ' is used.
        If EXDJW = "" Then EV = 0 : GoTo 40
        EV = System.Math.Abs(CSng(NthField((EXDJW), 2, "^")))
40:
        If EXDJQ = "" Then EF = 0 : GoTo 45
        EF = System.Math.Abs(CSng(NthField((EXDJQ), 2, "^")))
45:
        H1 = InStr(1, EXDJ, "TLD", vbTextCompare)

        ' PX and PY are the two fields that follow the "TLD" marker, read in order.
        O = NEXTSTR(EXDJ, (H1 + 4), "^")
        PX = CSng(O(1))
        O = NEXTSTR(EXDJ, O(0), "^")
        PY = CSng(O(1))
        ' AB is the largest of PX+PY, PX+EV and PX+EF; PX=400, PY=100 and EV=150 give 500 and 550,
        ' so AB=550.
        CI = PX + EV
        CJ = PX + EF
        PX = PX + PY
        If PX >= CI Then AB = PX : GoTo 50
        AB = CI
50:
        If CJ >= AB Then AB = CJ
        ' Plan area uses 1.1 times the governing load over ASB, and its square root is rounded
        ' up to the next 0.1 with a 0.9 minimum; AB=500 and ASB=150 give 3.667, then 1.915,
        ' then 2.0.
        A = CSng(AB * 1.1 / ASB)
        DF1 = CSng(A ^ 0.5)
        ' Subtracting 0.001 stops an exact multiple of 0.1 from rising one step through Single
        ' rounding: 20.0 stays 20.
        H = System.Math.Ceiling(DF1 / 0.1 - 0.001)
        DF1 = H * 0.1
        If DF1 < 0.9 Then DF1 = 0.9
        ' A1 equals DF1, so the plan is square; AB=500 on 2.0 by 2.0 gives SP=125.
        A1 = DF1
        SP = AB / (DF1 * A1)
        ' Each moment is pressure times width times projection squared over 2; SP=125, sides 2.0
        ' and DX=400 give 125*2*1.8^2/2=405.
        CA = CSng((SP * A1 * ((DF1 - (DX / 2000.0)) ^ 2)) / 2)
        CB = CSng((SP * DF1 * ((A1 - (DY / 2000.0)) ^ 2)) / 2)
        MRX = 0
        ' ET is the depth A less cover plus 5.
        CK = FootingDesignForm.cover + 5

30:
        A = DMF(MRX) : ET = A - CK
        CX = CSng(DX + ET)
        SPX = CSng(DY + ET)
        Call FSTEEL(CA, SPX, A, CK, CC, CD)
        ' A depth is kept only when CD and Y1 are both zero. Otherwise label 35 rescans the table
        ' from index 0 and re-enters at the first entry not below A, or falls through to 37 if
        ' there is none.
        If CD = 0 And A = DMF(MRX) Then
        Else
            GoTo 35
        End If
        Call FSTEEL(CB, CX, A, CK, X1, Y1)
        If Y1 = 0 And A = DMF(MRX) Then
        Else
            GoTo 35
        End If
        GoTo 37
35:
        For MRX = 0 To 24
            If DMF(MRX) >= A Then GoTo 30
        Next MRX
37:
        Call FSTEEL2(A1, CC, DRX, NRX, SPCX)
        Call FSTEEL2(DF1, X1, DRY, NRY, SPCY)

        ' CY and CT stay zero for any DA other than these four; LL with DF1=2 and DX=400 gives
        ' CY=1.0-0.2=0.8.
        If DA = "LL" Then CY = (DF1 / 2.0) - (DX / 2000.0) : CT = (A1 / 2.0) - (DY / 2000.0)
        If DA = "LR" Then CY = (DX / 2000.0) - (DF1 / 2.0) : CT = (A1 / 2.0) - (DY / 2000.0)
        If DA = "UL" Then CY = (DF1 / 2.0) - (DX / 2000.0) : CT = (DY / 2000.0) - (A1 / 2.0)
        If DA = "UR" Then CY = (DX / 2000.0) - (DF1 / 2.0) : CT = (DY / 2000.0) - (A1 / 2.0)
        ' FTN is half the depth above 450, else 200: A=600 gives 300.
        If A > 450 Then FTN = (A / 2) Else FTN = 200

        ' The two records differ only in the leading MNO field.
        If L Then
            DFT = "ICFOOT^MNO:^" + CStr(H5) + "^LFT^" + Format$(AB, "##") + "^SBC^" + Format$(ASB, "#0.00") + "^ELX^" + Format$(DF1, "#0.00") + "^ELY^" + Format$(A1, "#0.00") + "^SP^" + Format$(SP, "#0.00") + "^BX^" + Format$(CX, "##") + "^BY^" + Format$(SPX, "##") + "^TP^" + Format$(TP, "##") + "^DX^" + Format$(DX, "##") + "^DY^" + Format$(DY, "##") + "^DFF^" + Format$(A, "##") + "^DF1^" + Format$(FTN, "##") + "^NRX^" + Format$(NRX, "##") + "^DRX^" + Format$(DRX, "##") + "^SPCX^" + Format$(SPCX, "##") + "^NRY^" + Format$(NRY, "##") + "^DRY^" + Format$(DRY, "##") + "^SPCY^" + Format$(SPCY, "##") + "^ECC^" + Format$(CY, "#0.000") + "^" + Format$(CT, "#0.000") + "^"
        Else
            DFT = "ICFOOT^LFT^" + Format$(AB, "##") + "^SBC^" + Format$(ASB, "#0.00") + "^ELX^" + Format$(DF1, "#0.00") + "^ELY^" + Format$(A1, "#0.00") + "^SP^" + Format$(SP, "#0.00") + "^BX^" + Format$(CX, "##") + "^BY^" + Format$(SPX, "##") + "^TP^" + Format$(TP, "##") + "^DX^" + Format$(DX, "##") + "^DY^" + Format$(DY, "##") + "^DFF^" + Format$(A, "##") + "^DF1^" + Format$(FTN, "##") + "^NRX^" + Format$(NRX, "##") + "^DRX^" + Format$(DRX, "##") + "^SPCX^" + Format$(SPCX, "##") + "^NRY^" + Format$(NRY, "##") + "^DRY^" + Format$(DRY, "##") + "^SPCY^" + Format$(SPCY, "##") + "^ECC^" + Format$(CY, "#0.000") + "^" + Format$(CT, "#0.000") + "^"
        End If
    End Sub
End Class
