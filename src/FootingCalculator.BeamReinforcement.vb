' Sizes beam reinforcement and writes tagged points for a drawing. STEEL turns a moment and a
' section into tension and compression steel percentages and areas. When total steel passes 5
' percent, STEEL deepens the section from the BDEPTH list. TSTEEL picks the width STEEL should
' use, STEEL1 reads a table by steel percentage and FCK and then grows BAR and LD, and STEEL2
' picks bar counts and sizes for a required area. Results return as "^"-separated strings in EXX
' and EXX2, and a depth that STEEL changes reaches callers through ByRef DY. GETEXTDATA, JOINTX
' and FMSUM read XData, write XData and sum projected values from a tagged string.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math
Imports Microsoft.VisualBasic
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface
Imports ValletroForms
Partial Public Class FootingCalculator

#Region "HMCH1"

    ''' <summary>
    ''' Material values are read from BeamDesignForm on every call, and DCON is COVER plus 18. As an
    ''' example, take EM 100, DX 230, DY 500, COVER 25, FCK 20 and FY1 415. That gives DSUBD 457,
    ''' MULIM 2.082 and K2 2.762, so the label 10 path runs. ASTREQ comes to 0.670 percent and ASTT1
    ''' to about 705.
    ''' </summary>
    Public Sub STEEL(ByRef EM As Single, ByRef DX As Single, ByRef DY As Single, ByRef EXX As String)
        Dim FCK As Single, FY1 As Single, FY2 As Single, DIAMAIN As Single, DIASTR As Single, DCON As Single
        Dim DSUBD As Single, DRATIO As Single, MULIM As Single, ASTREQ As Single, ASCREQ As Single
        Dim ASC1 As Single, ASC As Single, MTLIM As Single
        Dim ASTT1 As Single, ASCT1 As Single, ASCT2 As Single, SX As Single, K1 As Single, K2 As Single
        FCK = BeamDesignForm.FCK : FY1 = BeamDesignForm.FY1
        FY2 = BeamDesignForm.FY2 : DIAMAIN = BeamDesignForm.DIAMAIN
        DIASTR = BeamDesignForm.DIASTR : DCON = BeamDesignForm.COVER + 8 + 10
11:     DSUBD = DY - DCON
        ' DRATIO is DCON/DSUBD, the cover-to-depth ratio. It only picks the 0.05-wide bands below.
        DRATIO = DCON / DSUBD
        MULIM = EM * (10 ^ 6) / (DX * (DSUBD ^ 2))
        ' Very small ratios skip the design. ASTREQ 0.1 is lifted to the 0.15 floor at label 100.
        If MULIM <= 0.1 Then ASTREQ = 0.1 : ASCT1 = 0 : GoTo 100
        ' K1, K2 and MTLIM depend only on FY1 and FCK. K2 is the MULIM limit between the two
        ' paths, and MTLIM is the base of ASTREQ on the second path. For FY1 415 and FCK 20, K1 is
        ' 0.479, K2 is 2.762 and MTLIM is 0.955.
        K1 = 0.0035 / (0.0055 + 0.87 * FY1 / 200000)
        K2 = 0.36 * K1 * (1 - 0.416 * K1) * FCK
        MTLIM = 0.36 * 100 / 0.87 * K1 * FCK / FY1
        If MULIM <= K2 Then GoTo 10
        ' ASC is the part of MULIM above K2. Each DRATIO band divides it by a smaller factor, so a
        ' larger cover-to-depth ratio needs more steel. For MULIM 3.0, K2 2.762, FY1 415 and
        ' DRATIO 0.08, ASC1 = 0.238/(361.05*0.9)*100 = 0.0732.
        ASC = (MULIM - K2)
        If DRATIO <= 0.05 Then ASC1 = ASC / (0.87 * FY1 * 0.95) * 100
        If DRATIO > 0.05 And DRATIO <= 0.1 Then ASC1 = ASC / (0.87 * FY1 * 0.9) * 100
        If DRATIO > 0.1 And DRATIO <= 0.15 Then ASC1 = ASC / (0.87 * FY1 * 0.85) * 100
        If DRATIO > 0.15 Then ASC1 = ASC / (0.87 * FY1 * 0.8) * 100
        ' ASCT1 scales ASC1 by a factor chosen from FY1 and DRATIO. An FY1 that is not 250, 415 or
        ' at least 500 leaves ASCT1 at 0.
        If FY1 = 250 Then ASCT1 = ASC1 * 1.04
        If FY1 = 415 Then
            If DRATIO <= 0.1 Then ASCT1 = ASC1 * 0.63 / 0.6
            If DRATIO > 0.1 And DRATIO <= 0.15 Then ASCT1 = ASC1 * 0.65 / 0.6
            If DRATIO > 0.15 Then ASCT1 = ASC1 * 0.68 / 0.6
        End If
        If FY1 >= 500 Then
            If DRATIO <= 0.05 Then ASCT1 = ASC1 * 0.52 / 0.5
            If DRATIO > 0.05 And DRATIO <= 0.1 Then ASCT1 = ASC1 * 0.54 / 0.5
            If DRATIO > 0.1 And DRATIO <= 0.15 Then ASCT1 = ASC1 * 0.56 / 0.5
            If DRATIO > 0.15 Then ASCT1 = ASC1 * 0.6 / 0.5
        End If
        ' SX adds the tension and compression percentages for the 5 percent test.
        ASTREQ = MTLIM + ASC1 : SX = ASTREQ + ASCT1
        ' Above 5 percent total steel, DY steps up to the first BDEPTH size strictly greater than
        ' it, and the design restarts at label 11. For DY 500 the next try is 550. DY is ByRef, so
        ' the caller gets the deepened depth. With no deeper size the steel found is kept.
        If SX > 5 Then
            Dim NO() As Single, J2 As Integer
            ' NO has 27 slots, matching the indexes BDEPTH fills. DY only grows on each restart
            ' and the list is finite, so the restarts end.
            ReDim NO(26)
            BDEPTH(NO)
            J2 = 0
            Do While J2 <= 26
                If DY < NO(J2) Then GoTo 20
                J2 = J2 + 1
            Loop
            GoTo 100
20:         DY = NO(J2)
            GoTo 11
        End If
        GoTo 100
10:     ASCREQ = (1 - Sqrt(1 - 1.664 * MULIM / (0.36 * FCK))) / 0.832
        ASTREQ = MULIM * 100 / (0.87 * FY1 * (1 - 0.416 * ASCREQ))
        ASCT1 = 0
100:    If ASTREQ < 0.15 Then ASTREQ = 0.15
        ASTT1 = ASTREQ * DX * DSUBD / 100 : ASCT2 = ASCT1 * DX * DSUBD / 100
        EXX = Format$(MULIM, "#0.000") & "^" & Format$(ASTREQ, "#0.000") & "^" & Format$(ASCT1, "#0.000") & "^" & Format$(ASTT1, "#0.000") & "^" & Format$(ASCT2, "#0.000") & "^"
    End Sub

    ''' <summary>
    ''' Solves 0.1512*x^2 - 0.36*x + A = 0 for its smaller root XUMAX, a ratio of DSUBD, and
    ''' compares XUMAX*DSUBD with DF. Within DF, STEEL runs with BF1 (WF*1000) as the width; beyond
    ''' DF, it runs with DX. EXX and any deepened DY come back through STEEL. For EM 100, WF 1, FCK
    ''' 20 and DSUBD 457, A is 0.0359, XUMAX is 0.104 and EX2 is 47.7, so a DF of 150 gives the BF1
    ''' width.
    ''' </summary>
    Public Sub TSTEEL(ByRef EM As Single, ByRef WF As Single, ByRef DF As Single, ByRef DX As Single, ByRef DY As Single, ByRef EXX As String)
        Dim FCK As Single, FY1 As Single, EX1 As Single, EX2 As Single, JAY As Single
        Dim DCON As Single, DSUBD As Single, XUMAX As Single, A As Single
        Dim B As Single
        Dim BF1 As Single
        BF1 = WF * 1000 : FCK = BeamDesignForm.FCK : FY1 = BeamDesignForm.FY1
        DCON = BeamDesignForm.COVER + 8 + 10 : DSUBD = DY - DCON
        EX1 = 0.48 * DSUBD : A = 1.5 * EM * 1000000 / (FCK * BF1 * (DSUBD ^ 2))
        B = -0.36 : JAY = 0.1512
        If ((B ^ 2) - 4 * JAY * A) >= 0 Then
            XUMAX = (-B - ((B ^ 2) - 4 * JAY * A) ^ 0.5) / (2 * JAY)
        Else
            ' A negative discriminant sets XUMAX to 1, so EX2 equals DSUBD.
            XUMAX = 1
        End If
        EX2 = XUMAX * DSUBD
        If EX2 <= DF Then STEEL(EM, BF1, DY, EXX)
        If EX2 > DF Then STEEL(EM, DX, DY, EXX)
    End Sub

    ''' <summary>
    ''' PER is AST as a percentage of DX*DSUBD. TEN is read from TABLE at PER in the column for FCK,
    ''' then K = TEN*DX*DSUBD and Z = SF*1000 - K. EXX returns SXT, K and Z, each divided by 1000.
    ''' EXX2 returns the final BAR, LD and ASTP.
    ''' </summary>
    Public Sub STEEL1(ByRef SF As Single, ByRef AST As Single, ByRef DX As Single, ByRef DY As Single, ByRef EXX As String, ByRef EXX2 As String)
        Dim TABLE(28, 6) As Single
        Dim FCK As Single, FY2 As Single, DIAMAIN As Single, DIASTR As Single
        Dim DCON As Single, DSUBD As Single, LL As Integer, PER As Single
        Dim K As Single, Z As Single, TEE As Single, TEN As Single
        Dim ASTP As Single, IP As Single, LD As Single, JD As Single
        Dim BAR As Single, SXT As Single, ASRF As Single
        ' Column 0 is a steel percentage from 0.2 to 3.0 in steps of 0.1. Columns 1 to 6 are
        ' picked by FCK 15, 20, 25, 30, 35, and 40 or more.
        TABLE(0, 0) = 0.2 : TABLE(0, 1) = 0.32 : TABLE(0, 2) = 0.33 : TABLE(0, 3) = 0.33 : TABLE(0, 4) = 0.33 : TABLE(0, 5) = 0.34 : TABLE(0, 6) = 0.34
        TABLE(1, 0) = 0.3 : TABLE(1, 1) = 0.38 : TABLE(1, 2) = 0.39 : TABLE(1, 3) = 0.39 : TABLE(1, 4) = 0.4 : TABLE(1, 5) = 0.4 : TABLE(1, 6) = 0.41
        TABLE(2, 0) = 0.4 : TABLE(2, 1) = 0.43 : TABLE(2, 2) = 0.44 : TABLE(2, 3) = 0.45 : TABLE(2, 4) = 0.45 : TABLE(2, 5) = 0.46 : TABLE(2, 6) = 0.46
        TABLE(3, 0) = 0.5 : TABLE(3, 1) = 0.46 : TABLE(3, 2) = 0.48 : TABLE(3, 3) = 0.49 : TABLE(3, 4) = 0.5 : TABLE(3, 5) = 0.5 : TABLE(3, 6) = 0.51
        TABLE(4, 0) = 0.6 : TABLE(4, 1) = 0.5 : TABLE(4, 2) = 0.51 : TABLE(4, 3) = 0.53 : TABLE(4, 4) = 0.54 : TABLE(4, 5) = 0.54 : TABLE(4, 6) = 0.55
        TABLE(5, 0) = 0.7 : TABLE(5, 1) = 0.53 : TABLE(5, 2) = 0.55 : TABLE(5, 3) = 0.56 : TABLE(5, 4) = 0.57 : TABLE(5, 5) = 0.58 : TABLE(5, 6) = 0.59
        TABLE(6, 0) = 0.8 : TABLE(6, 1) = 0.55 : TABLE(6, 2) = 0.57 : TABLE(6, 3) = 0.59 : TABLE(6, 4) = 0.6 : TABLE(6, 5) = 0.61 : TABLE(6, 6) = 0.62
        TABLE(7, 0) = 0.9 : TABLE(7, 1) = 0.57 : TABLE(7, 2) = 0.6 : TABLE(7, 3) = 0.62 : TABLE(7, 4) = 0.63 : TABLE(7, 5) = 0.64 : TABLE(7, 6) = 0.65
        TABLE(8, 0) = 1 : TABLE(8, 1) = 0.6 : TABLE(8, 2) = 0.62 : TABLE(8, 3) = 0.64 : TABLE(8, 4) = 0.66 : TABLE(8, 5) = 0.67 : TABLE(8, 6) = 0.68
        TABLE(9, 0) = 1.1 : TABLE(9, 1) = 0.62 : TABLE(9, 2) = 0.64 : TABLE(9, 3) = 0.66 : TABLE(9, 4) = 0.68 : TABLE(9, 5) = 0.69 : TABLE(9, 6) = 0.7
        TABLE(10, 0) = 1.2 : TABLE(10, 1) = 0.63 : TABLE(10, 2) = 0.66 : TABLE(10, 3) = 0.69 : TABLE(10, 4) = 0.7 : TABLE(10, 5) = 0.72 : TABLE(10, 6) = 0.73
        TABLE(11, 0) = 1.3 : TABLE(11, 1) = 0.65 : TABLE(11, 2) = 0.68 : TABLE(11, 3) = 0.71 : TABLE(11, 4) = 0.72 : TABLE(11, 5) = 0.74 : TABLE(11, 6) = 0.75
        TABLE(12, 0) = 1.4 : TABLE(12, 1) = 0.67 : TABLE(12, 2) = 0.7 : TABLE(12, 3) = 0.72 : TABLE(12, 4) = 0.74 : TABLE(12, 5) = 0.76 : TABLE(12, 6) = 0.77
        TABLE(13, 0) = 1.5 : TABLE(13, 1) = 0.68 : TABLE(13, 2) = 0.72 : TABLE(13, 3) = 0.74 : TABLE(13, 4) = 0.76 : TABLE(13, 5) = 0.78 : TABLE(13, 6) = 0.79
        TABLE(14, 0) = 1.6 : TABLE(14, 1) = 0.69 : TABLE(14, 2) = 0.73 : TABLE(14, 3) = 0.76 : TABLE(14, 4) = 0.78 : TABLE(14, 5) = 0.8 : TABLE(14, 6) = 0.81
        TABLE(15, 0) = 1.7 : TABLE(15, 1) = 0.71 : TABLE(15, 2) = 0.75 : TABLE(15, 3) = 0.77 : TABLE(15, 4) = 0.8 : TABLE(15, 5) = 0.81 : TABLE(15, 6) = 0.83
        TABLE(16, 0) = 1.8 : TABLE(16, 1) = 0.71 : TABLE(16, 2) = 0.76 : TABLE(16, 3) = 0.79 : TABLE(16, 4) = 0.81 : TABLE(16, 5) = 0.83 : TABLE(16, 6) = 0.85
        TABLE(17, 0) = 1.9 : TABLE(17, 1) = 0.71 : TABLE(17, 2) = 0.77 : TABLE(17, 3) = 0.8 : TABLE(17, 4) = 0.83 : TABLE(17, 5) = 0.85 : TABLE(17, 6) = 0.86
        TABLE(18, 0) = 2 : TABLE(18, 1) = 0.71 : TABLE(18, 2) = 0.79 : TABLE(18, 3) = 0.82 : TABLE(18, 4) = 0.84 : TABLE(18, 5) = 0.86 : TABLE(18, 6) = 0.88
        TABLE(19, 0) = 2.1 : TABLE(19, 1) = 0.71 : TABLE(19, 2) = 0.8 : TABLE(19, 3) = 0.83 : TABLE(19, 4) = 0.86 : TABLE(19, 5) = 0.88 : TABLE(19, 6) = 0.9
        TABLE(20, 0) = 2.2 : TABLE(20, 1) = 0.71 : TABLE(20, 2) = 0.81 : TABLE(20, 3) = 0.84 : TABLE(20, 4) = 0.87 : TABLE(20, 5) = 0.89 : TABLE(20, 6) = 0.91
        TABLE(21, 0) = 2.3 : TABLE(21, 1) = 0.71 : TABLE(21, 2) = 0.82 : TABLE(21, 3) = 0.86 : TABLE(21, 4) = 0.88 : TABLE(21, 5) = 0.91 : TABLE(21, 6) = 0.93
        TABLE(22, 0) = 2.4 : TABLE(22, 1) = 0.71 : TABLE(22, 2) = 0.82 : TABLE(22, 3) = 0.87 : TABLE(22, 4) = 0.9 : TABLE(22, 5) = 0.92 : TABLE(22, 6) = 0.94
        TABLE(23, 0) = 2.5 : TABLE(23, 1) = 0.71 : TABLE(23, 2) = 0.82 : TABLE(23, 3) = 0.88 : TABLE(23, 4) = 0.91 : TABLE(23, 5) = 0.93 : TABLE(23, 6) = 0.95
        TABLE(24, 0) = 2.6 : TABLE(24, 1) = 0.71 : TABLE(24, 2) = 0.82 : TABLE(24, 3) = 0.89 : TABLE(24, 4) = 0.92 : TABLE(24, 5) = 0.94 : TABLE(24, 6) = 0.97
        TABLE(25, 0) = 2.7 : TABLE(25, 1) = 0.71 : TABLE(25, 2) = 0.82 : TABLE(25, 3) = 0.9 : TABLE(25, 4) = 0.93 : TABLE(25, 5) = 0.96 : TABLE(25, 6) = 0.98
        TABLE(26, 0) = 2.8 : TABLE(26, 1) = 0.71 : TABLE(26, 2) = 0.82 : TABLE(26, 3) = 0.91 : TABLE(26, 4) = 0.94 : TABLE(26, 5) = 0.97 : TABLE(26, 6) = 0.99
        TABLE(27, 0) = 2.9 : TABLE(27, 1) = 0.71 : TABLE(27, 2) = 0.82 : TABLE(27, 3) = 0.92 : TABLE(27, 4) = 0.95 : TABLE(27, 5) = 0.98 : TABLE(27, 6) = 1
        TABLE(28, 0) = 3 : TABLE(28, 1) = 0.71 : TABLE(28, 2) = 0.82 : TABLE(28, 3) = 0.92 : TABLE(28, 4) = 0.96 : TABLE(28, 5) = 0.99 : TABLE(28, 6) = 1.01
        FCK = BeamDesignForm.FCK : FY2 = BeamDesignForm.FY2
        DIAMAIN = BeamDesignForm.DIAMAIN : DIASTR = BeamDesignForm.DIASTR
        DCON = BeamDesignForm.COVER + 8 + 10
        ' JD, the upper bound on ASTP, is 0.75*DSUBD capped at 200.
        BAR = DIASTR : DSUBD = DY - DCON : JD = 0.75 * DSUBD
        If JD > 200.0 Then JD = 200.0
        SXT = SF * 1000 : PER = 100 * AST / (DX * DSUBD)
        ' Finds the rows in column 0 that bracket PER. PER at or below 0.2 uses row 0 directly,
        ' and PER above 3.0 uses the last row.
        If PER > TABLE(28, 0) Then PER = TABLE(28, 0)
        ' LL starts at 0, the default for a local Integer.
        Do While LL <= 28
            If LL = 0 And PER <= TABLE(LL, 0) Then GoTo 14
            If LL > 0 Then
                If PER > TABLE(LL - 1, 0) And PER <= TABLE(LL, 0) Then GoTo 13
            End If
            LL = LL + 1
        Loop
14:     If FCK = 15 Then TEN = TABLE(0, 1)
        If FCK = 20 Then TEN = TABLE(0, 2)
        If FCK = 25 Then TEN = TABLE(0, 3)
        If FCK = 30 Then TEN = TABLE(0, 4)
        If FCK = 35 Then TEN = TABLE(0, 5)
        If FCK >= 40 Then TEN = TABLE(0, 6)
        GoTo 20
13:     If FCK = 15 Then TEN = TABLE(LL - 1, 1) + (TABLE(LL, 1) - TABLE(LL - 1, 1)) / (TABLE(LL, 0) - TABLE(LL - 1, 0)) * (PER - TABLE(LL - 1, 0))
        If FCK = 20 Then TEN = TABLE(LL - 1, 2) + (TABLE(LL, 2) - TABLE(LL - 1, 2)) / (TABLE(LL, 0) - TABLE(LL - 1, 0)) * (PER - TABLE(LL - 1, 0))
        If FCK = 25 Then TEN = TABLE(LL - 1, 3) + (TABLE(LL, 3) - TABLE(LL - 1, 3)) / (TABLE(LL, 0) - TABLE(LL - 1, 0)) * (PER - TABLE(LL - 1, 0))
        If FCK = 30 Then TEN = TABLE(LL - 1, 4) + (TABLE(LL, 4) - TABLE(LL - 1, 4)) / (TABLE(LL, 0) - TABLE(LL - 1, 0)) * (PER - TABLE(LL - 1, 0))
        If FCK = 35 Then TEN = TABLE(LL - 1, 5) + (TABLE(LL, 5) - TABLE(LL - 1, 5)) / (TABLE(LL, 0) - TABLE(LL - 1, 0)) * (PER - TABLE(LL - 1, 0))
        If FCK >= 40 Then TEN = TABLE(LL - 1, 6) + (TABLE(LL, 6) - TABLE(LL - 1, 6)) / (TABLE(LL, 0) - TABLE(LL - 1, 0)) * (PER - TABLE(LL - 1, 0))
20:     K = TEN * DX * DSUBD : Z = SXT - K
        ' A Z at or below zero is replaced by 10, so the division below stays positive.
        If Z <= 0 Then Z = 10
        LD = 2
11:     IP = LD * 3.14 * (BAR) ^ 2 / 4 : ASTP = 0.87 * (FY2) * IP * DSUBD / Z
        If ASTP < 100 And BAR <= 10 Then BAR = BAR + 2
        If ASTP < 100 And BAR > 10 Then LD = LD + 2
        If ASTP < 100 Then GoTo 11
        If ASTP > JD Then ASTP = JD
        ' ASTP is rounded down to a multiple of 25 and capped at 225.
        ASTP = Int(ASTP / 25) : ASTP = ASTP * 25
        If ASTP > 225 Then ASTP = 225
        TEE = BAR : ASRF = LD
        EXX = Format$(SXT / 1000, "#0") & "^" & Format$(K / 1000, "#0") & "^" & Format$(Z / 1000, "#0") & "^"
        EXX2 = Format$(TEE, "#0") & "^" & Format$(ASRF, "#0") & "^" & Format$(ASTP, "#0") & "^"
    End Sub

    ''' <summary>
    ''' ASTRA holds the circle area for each diameter that DIARODS puts in ARION. Starting at the
    ''' DIAMAIN size, a size is tried only if two of it plus three of the next size reach ASMAX. The
    ''' code then tests 2 to 5 bars of that size alone, and then mixes of 2+2, 3+2 and 2+3 with the
    ''' next size, against AST. EXX returns the count and diameter of the first size, then the count
    ''' and diameter of the second, which are 0 and 0 when one size is enough.
    ''' </summary>
    Public Sub STEEL2(ByRef ASMAX As Single, ByRef AST As Single, ByRef EXX As String)
        ' Every name in this Dim is Integer, so PIF holds DIAMAIN rounded, and DR1 and IB take
        ' rounded diameters.
        Dim IDIA, PIF, TA, TB, IA, IB, DR1 As Integer
        Dim ARION() As Single, ASTRA() As Single
        Dim DIA As Single, TAREA As Single, TEMP As Single
        ReDim ARION(6) : ReDim ASTRA(6)
        DIARODS(ARION)
        For IDIA = 0 To 6
            ASTRA(IDIA) = 3.14 * ARION(IDIA) ^ 2 / 4
        Next IDIA
        DIA = BeamDesignForm.DIAMAIN : PIF = DIA
        ' A bar that is not in the table takes the next size up, and one above it the last, 25 mm.
        For IDIA = 0 To 5
            If ARION(IDIA) >= PIF Then GoTo 9
        Next IDIA
9:      Do While IDIA < 6
            TEMP = 2 * ASTRA(IDIA) + 3 * ASTRA(IDIA + 1)
            If TEMP >= ASMAX Then
                For TB = 2 To 5
                    ' For example, with 201 per bar and AST 500, two bars give 402 and three give
                    ' 603, so TB ends at 3 and control jumps to label 10.
                    TAREA = TB * ASTRA(IDIA)
                    If TAREA >= AST Then GoTo 10
                Next TB
                TB = 2
                TA = 2
                TAREA = TB * ASTRA(IDIA) + TA * ASTRA(IDIA + 1)
                If TAREA >= AST Then GoTo 11
                TB = 3 : TA = 2
                TAREA = TB * ASTRA(IDIA) + TA * ASTRA(IDIA + 1)
                If TAREA >= AST Then GoTo 11
                TB = 2
                TA = 3
                TAREA = TB * ASTRA(IDIA) + TA * ASTRA(IDIA + 1)
                If TAREA >= AST Then GoTo 11
            End If
            IDIA = IDIA + 1
        Loop
        ' This runs when the loop over size pairs finds nothing, or when the search starts at
        ' index 6. Bars of the largest size are then counted up from 2 until AST is reached.
        If IDIA = 6 Then
            TB = 2
            Do
                TAREA = TB * ASTRA(IDIA)
                If TAREA >= AST Then GoTo 10
                TB = TB + 1
            Loop
        End If
10:     DR1 = ARION(IDIA) : IA = TB : IB = 0 : TA = 0 : GoTo 12
11:     DR1 = ARION(IDIA) : IA = TB : IB = ARION(IDIA + 1) : TA = TA
12:     EXX = Format$(IA, "#0") & "^" & Format$(DR1, "#0") & "^" & Format$(TA, "#0") & "^" & Format$(IB, "#0") & "^"
    End Sub

    ''' <summary>
    ''' Fills the passed array with 27 ascending depths from 230 to 2000; STEEL's search for the
    ''' next larger depth relies on that order. DY1 is untyped and passed ByVal, but an array is a
    ''' reference, so the writes land in the caller's array, which needs at least 27 slots.
    ''' </summary>
    Public Sub BDEPTH(ByVal DY1)
        DY1(0) = 230 : DY1(1) = 250 : DY1(2) = 300 : DY1(3) = 350 : DY1(4) = 400 : DY1(5) = 450 : DY1(6) = 500
        DY1(7) = 550 : DY1(8) = 600 : DY1(9) = 650 : DY1(10) = 700 : DY1(11) = 750 : DY1(12) = 800 : DY1(13) = 850 : DY1(14) = 900
        DY1(15) = 950 : DY1(16) = 1000 : DY1(17) = 1100 : DY1(18) = 1200 : DY1(19) = 1300 : DY1(20) = 1400 : DY1(21) = 1500 : DY1(22) = 1600
        DY1(23) = 1700 : DY1(24) = 1800 : DY1(25) = 1900 : DY1(26) = 2000
    End Sub

    ''' <summary>
    ''' Returns the largest of the six values by pairwise comparison. The arguments are late-bound
    ''' Objects until the final conversion to Single.
    ''' </summary>
    Public Function MAX(ByRef AST1 As Single, ByRef ASC1 As Single, ByRef AST2 As Single, ByRef ASC2 As Single, ByRef ASTM As Single, ByRef ASCM As Single) As Single
        Dim A, B, C, D, E
        If AST1 >= ASC1 Then A = AST1 Else A = ASC1
        If AST2 >= ASC2 Then B = AST2 Else B = ASC2
        If ASTM >= ASCM Then C = ASTM Else C = ASCM
        If A >= B Then D = A Else D = B
        If D >= C Then E = D Else E = C
        MAX = CType(E, Single)
    End Function

    ''' <summary>
    ''' Puts the type code and value of the first XData entry under extname into exdaty, and those
    ''' of the second entry into exdata, then stops. Later entries are ignored. With only one entry,
    ''' exdata is left as the caller passed it. Both arrays need index 1.
    ''' </summary>
    Public Sub GETEXTDATA(ByRef obj As DBObject, ByRef exdaty() As Object, ByRef exdata() As Object, ByRef extname As String)
        Dim xdataBuffer As ResultBuffer = Nothing
        Dim typedValueEnumerator As ResultBufferEnumerator = Nothing
        Dim typedValue As TypedValue

        xdataBuffer = obj.GetXDataForApplication(extname)
        Dim i As Integer = 0
        ' An object without data under this name gives an empty string.
        If xdataBuffer Is Nothing Then exdata(1) = "" : Return

        typedValueEnumerator = xdataBuffer.GetEnumerator()
        While typedValueEnumerator.MoveNext()

            typedValue = typedValueEnumerator.Current
            If i = 0 Then
                exdaty(0) = typedValue.TypeCode
                exdaty(1) = typedValue.Value
            Else
                exdata(0) = typedValue.TypeCode
                exdata(1) = typedValue.Value

                Return
            End If
            i = i + 1
        End While
        Return
    End Sub

    ''' <summary>
    ''' Calls SetLayer("JOINT"), then adds a point at X1, Y1, Z1 with color index 6 to acBlkTblRec
    ''' and registers it with acTrans. It then reopens the point for write and attaches XData
    ''' holding the VALLETRO name and the EXT string. Committing acTrans is left to the caller.
    ''' </summary>
    Public Sub JOINTX(ByRef X1, ByRef Y1, ByRef Z1, ByRef [EXT], ByRef acBlkTblRec, ByRef acTrans)
        SetLayer("JOINT")
        Dim exdaty(1) As Object, exdata(1) As Object
        Dim dbpt As New DBPoint(New Point3d(X1, Y1, Z1))
        dbpt.SetDatabaseDefaults()
        dbpt.ColorIndex = 6
        acBlkTblRec.AppendEntity(dbpt)
        acTrans.AddNewlyCreatedDBObject(dbpt, True)
        Dim ent As DBObject
        Dim rb As New ResultBuffer()
        ent = acTrans.GetObject(dbpt.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
        ' The VALLETRO name must already be in the drawing's RegAppTable for the XData to be
        ' accepted.
        rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
        rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, [EXT]))
        ent.XData = rb
    End Sub

    ''' <summary>
    ''' Each "DMB" marker in KFSI, found without regard to case, is followed by two "^"-separated
    ''' fields read through NEXTSTR: A1, which is compared with ANX, and A2. FS sums A2 times the
    ''' cosine of A1 - ANX after DegreesToRadians. An entry with A1 equal to ANX adds A2 in full,
    ''' and a string with no marker gives 0.
    ''' </summary>
    Public Function FMSUM(ByRef ANX As Single, ByRef KFSI As String) As Single
        Dim DATA1(1) As Object
        Dim FS, A1, A2, ANGA As Single
        Dim FTI As Integer
        FTI = 1 : FS = 0
        FTI = InStr(FTI, KFSI, "DMB", CompareMethod.Text)
        Do While FTI <> 0
            DATA1 = NEXTSTR(KFSI, FTI + 3, "^")
            A1 = DATA1(1)
            DATA1 = NEXTSTR(KFSI, DATA1(0), "^")
            A2 = DATA1(1)
            ANGA = A1 - ANX
            FS = FS + A2 * Cos(DegreesToRadians(ANGA))
            ' The search resumes one past the position NEXTSTR returned, so the next marker is
            ' looked for after the fields just read.
            FTI = DATA1(0) + 1
            FTI = InStr(FTI, KFSI, "DMB", CompareMethod.Text)
        Loop
        FMSUM = FS
    End Function

#End Region

End Class
