' Designs a one-way slab from four corner points and a caret-separated input string, and returns
' the result in slabstr1. The corner lengths set the span and a slope factor. The thickness table
' is scanned until the limiting moment check passes, then steel ratio, main bars and distribution
' bars are chosen. Short- and long-term deflection are checked, which may raise steel or thickness
' and repeat those steps. When NP is 1, reports go to file numbers 2 and 3, which are opened on
' entry and closed after the report.
Imports Autodesk.AutoCAD.Geometry
Imports System.Math

Partial Public Class FootingCalculator
#Region "OSLAB"
    ''' <summary>
    ''' Of the ByRef parameters, only slabstr1 is assigned. exstr1 supplies fields 2 and 4 to 7, and
    ''' pt1 to pt4 are taken as consecutive corners.
    ''' </summary>
    Public Sub OSLAB(ByRef pt1 As Point3d, ByRef pt2 As Point3d, ByRef pt3 As Point3d, ByRef pt4 As Point3d, ByRef exstr1 As String, ByRef NP As Integer, ByRef CMX1FLNAME As String, ByRef slabstr1 As String)
        Dim als(6) As Single
        Dim aw(24) As Single
        Dim c As Single, D As Single, E As Single, f As Single, g As Single, h As Single, i As Single, j As Single, K As Single
        Dim L As Single, m As Single, n As Single, q As Single, r As Single, t As Single
        Dim u As Single, v As Single, w As Single, y As Single, lx As Single, ly As Single, rx As Single, ry As Single, slbn As String
        Dim s As String
        Dim AM As Single
        Dim AZ As Single
        Dim BA As Single
        Dim NPM As Single
        Dim dmin As Single
        Dim ai As Integer
        Dim loop0 As Integer
        Dim loop1 As Integer
        Dim loopdia As Integer
        Dim thk As Single, dl1 As Single, tl As Single, p As Single, dm As Single, mu As Single, ed As Single, mub As Single
        Dim xul As Single, mulim As Single, ptmax As Single, xud As Single, pt As Single, dd As Single
        Dim aq As Single, av As Single, area As Single, spc As Single, dd2 As Single
        Dim bb As Integer, bc As Integer, lama As Integer, lamd As Integer
        Dim Igr As Single, Fctk As Single, Zb As Single, Mcr As Single, Es As Single, Ec As Single, mr As Single
        Dim A As Single, B As Single, Cc As Single, X As Single, Z As Single, Icr As Single, Ie As Single
        Dim DS As Single, FS As Single, Esc As Single, St As Single, Kc As Single, AE As Single, mc As Single, Mdl As Single
        Dim DP As Single, DL As Single, DSA As Single, DST As Single, DLA As Single, DLT As Single
        Dim NMS As Single, WMS As Single, PN As Single, NMD As Single, WMD As Single, PN1 As Single

        ' The tables must be filled before the scans below, which take the first entry that fits:
        ' als has indices 0 to 6 and aw has 0 to 24.
        DIARODS(als)
        STHIC(aw)
        '/////////////////////////////////////////////
        If NP = 1 Then
            FileOpen(2, CMX1FLNAME, OpenMode.Append)
            FileOpen(3, "SLABDESIGN.CSV", OpenMode.Append)
        End If
        '//////////////////////////////////////////////////////
        c = Dist3d(pt1, pt2)
        D = Dist3d(pt2, pt3)
        E = Dist3d(pt3, pt4)
        f = Dist3d(pt4, pt1)
        g = Math.Max(c, E)
        h = Math.Max(D, f)
        i = Min(g, h)
        j = Math.Max(g, h)
        c = Dist2d(pt1, pt2)
        D = Dist2d(pt2, pt3)
        E = Dist2d(pt3, pt4)
        f = Dist2d(pt4, pt1)
        g = Math.Max(c, E)
        h = Math.Max(D, f)
        c = Min(g, h)
        D = Math.Max(g, h)
        ' ai 1 or 2 takes the short plan span as lx, while 3 or 4 take the long one. ai 1 or 3
        ' also pick moment divisor 10 and span/32; 2 or 4 pick 8 and span/26.
        ai = NthField(exstr1, 7, "^")
        If ai = 1 Or ai = 2 Then
            lx = c
            ly = D
            rx = i / c
            ry = j / D
            K = Math.Max(rx, ry)

        Else
            lx = D
            ly = c
            rx = j / D
            ry = i / c
            K = Math.Max(rx, ry)

        End If

        L = NthField(exstr1, 4, "^")
        m = NthField(exstr1, 5, "^")
        n = NthField(exstr1, 6, "^")
        s = ""
        If NP = 1 Then
            Print(2, "SLAB NO:" & NthField(exstr1, 2, "^") & Chr(10) & "TYPE OF SLAB:" & "ONEWAY SLAB" & Chr(10) & "DESIGN SPAN(Lx)=" & CONVAL(lx, 8, 2) & " M." & Chr(10))
            Print(3, "SLAB No:," & NthField(exstr1, 2, "^"), "," & "," & Chr(10) & "TYPE OF SLAB:" & "ONEWAY SLAB" & "," & "," & "," & Chr(10) & "DESIGN SPAN(Lx)=," & Format(lx, "#0.00") & "," & "M." & Chr(10))
            Print(2, "LIVE LOAD=" & CONVAL(L, 5, 2) & "KN/M2FLOOR FINISH=" & CONVAL(m, 5, 2) & "KN/M2LIGHT PARTITION=" & CONVAL(n, 5, 2) & "KN/M2" & Chr(10))
            Print(3, "LIVE LOAD=," & Format(L, "#0.00") & "," & "KN/M2," & Chr(10) & "FLOOR FINISH=," & Format(m, "#0.00") & "," & "KN/M2," & Chr(10) & "LIGHT PARTITION=," & Format(n, "#0.00") & "," & "KN/M2," & Chr(10))
        End If
        s = "LX^" & lx & "^"
        t = pfslabinput.fck
        u = pfslabinput.fy1
        v = pfslabinput.fy2
        w = pfslabinput.stk
        ' Effective depth ed is later thickness minus this value, e.g. cover 20 gives 25 and thk
        ' 150 gives ed 125.
        y = pfslabinput.cover + 5
        q = pfslabinput.mrd
        AM = pfslabinput.mspmin
        AZ = pfslabinput.mspmax
        r = pfslabinput.drd
        BA = pfslabinput.dspmin
        NPM = pfslabinput.dspmax
        loop0 = 0
        slbn = "Y"
        If ai = 1 Or ai = 3 Then dmin = lx * 1000 / 32
        If ai = 2 Or ai = 4 Then dmin = lx * 1000 / 26
' Re-entered with w raised, so the scan restarts at the first listed thickness of at least w.
THKLOOP:
        '//////////////////////////////////////////////////////////
        For loop1 = 0 To 24
            ' The first thickness not below w whose mub is within mulim is kept. If none passes,
            ' the loop ends with the last entry's values.
            If aw(loop1) >= w Then

            Else
                GoTo SKP1
            End If
            If slbn = "N" Then
                If aw(loop1) < dmin Then GoTo SKP1
            End If
            '/////////////////////////////////////////////////////
            thk = aw(loop1)
            ' Self-weight is 25 kN/m³ times thickness in m, plus finish, scaled by slope K, plus
            ' partition load. Example: thk 150, m 1, K 1, n 1 gives 5.75; with L 3, tl is 8.75.
            dl1 = (thk / 1000 * 25 + m) * K + n
            tl = dl1 + L

            If ai = 1 Or ai = 3 Then
                p = 10
            End If
            If ai = 2 Or ai = 4 Then
                p = 8
            End If

            ' Example: tl 8.75, lx 4, p 10 gives dm 14 kN·m per metre and mu 21e6 N·mm. With ed
            ' 125, mub = 21e6/(1000·125²) = 1.344.
            dm = tl * lx ^ 2 / p
            mu = 1.5 * dm * 1000000
            ed = thk - y


            mub = mu / (1000 * ed ^ 2)
            ' xul is the limiting neutral-axis ratio for steel strength u. For u = 415 it is about
            ' 0.479. With t = 20, mulim is about 2.76 and ptmax about 0.955%.
            xul = 0.0035 / (0.0055 + 0.87 * u / 200000)
            mulim = 0.36 * xul * (1 - 0.416 * xul) * t

            ptmax = mulim * 100 / (0.87 * u * (1 - 0.416 * xul))
            If mub > mulim Then GoTo SKP1

            GoTo SKP2
SKP1:
        Next
SKP2:
        '/////////////////////////////////////////////////////////////
        xud = (1 - Sqrt(1 - 1.664 * mub / (0.36 * t))) / 0.832
        pt = mub * 100 / (0.87 * u * (1 - 0.416 * xud))
PER:
        If pt < 0.15 Then pt = 0.15
        ' Steel area per metre width, e.g. pt 0.407, ed 125 gives about 508 mm².
        dd = pt * 1000 * ed / 100
        '///////////////////////////////////////////////////////////
        For loopdia = 0 To 6
            If als(loopdia) >= q Then
            Else
                GoTo SKPDIA2
            End If
            aq = als(loopdia)
            area = 3.14 * aq ^ 2 / 4
            spc = 1000 / (dd / area)
            bb = Int(spc / 25)
            bb = bb * 25
            If bb < AM Then GoTo SKPDIA2
            GoTo SKPDIA3
SKPDIA2:
        Next
SKPDIA3:
        If bb > AZ Then bb = AZ
        For loopdia = 0 To 6
            If als(loopdia) >= r Then
            Else
                GoTo SKPDIA4
            End If
            ' Distribution steel is fixed at 0.15% of a 1000 mm strip: ed 125 gives 187.5 mm², and
            ' an 8 mm bar then spaces at 250.
            dd2 = 150 * ed / 100
            av = als(loopdia)
            area = 3.14 * av ^ 2 / 4
            spc = 1000 / (dd2 / area)
            bc = Int(spc / 25)
            bc = bc * 25
            If bc < BA Then GoTo SKPDIA4
            GoTo SKPDIA5
SKPDIA4:
        Next
SKPDIA5:
        If bc > NPM Then bc = NPM
        lama = Int(aq) '////VARIOUS MAIN BAR DIAMETERS
        lamd = Int(av) '////VARIOUS DISTRIBUTION BAR DIAMETERS

        '///  CHECK FOR SHORT TERM DEFLECTION
        Igr = 1000 * thk ^ 3 / 12
        Fctk = 0.7 * Sqrt(t)
        Zb = thk / 2
        Mcr = Fctk * Igr / Zb
        Es = 200000
        Ec = 5000 * Sqrt(t)
        mr = Es / Ec
        ' dd now holds the steel provided, not the steel required. Example: 10 mm at 150 gives
        ' 0.785·100·6.67 ≈ 523 mm².
        dd = 0.785 * lama ^ 2 * (1000 / bb)

        ' Neutral axis from 1000·X²/2 = mr·dd·(ed − X), taking the positive root of 500X² + B·X +
        ' Cc = 0.
        A = 500
        B = mr * dd
        Cc = -mr * dd * ed
        X = (-B + Sqrt(B ^ 2 - (4 * A * Cc))) / (2 * A)
        Z = ed - X / 3
        Icr = 1000 * X ^ 3 / 3 + mr * dd * (ed - X) ^ 2
        If Icr > Igr Then Icr = Igr
        ' Effective inertia uses the unfactored moment dm in N·mm and is capped at the gross value
        ' Igr.
        Ie = Icr / (1.2 - (Mcr / (dm * 1000000)) * (Z / ed) * (1 - X / ed))
        If Ie > Igr Then Ie = Igr
        ' 0.0130208 is 5/384. tl in kN/m² over a 1 m strip is N/mm, so with the span in mm and Ec
        ' in N/mm² the result is in mm.
        DS = 0.013020833333333334 * tl * (lx * 1000) ^ 4 / (Ec * Ie)
        ' The same ai cases that used divisor 10 scale the deflection by 0.4.
        If ai = 1 Or ai = 3 Then DS = DS * 0.4

        ' pt is replaced by the provided ratio, so any later 0.05 step starts from provided steel.
        ' FS reduces to 0.72·√pt.
        pt = (100 * dd) / (1000 * ed)
        FS = (0.72 * pt) / Sqrt(pt)
        Esc = 0.0003
        St = (FS * Esc) / thk
        Kc = 0.125
        AE = Kc * St * (lx * 1000) ^ 2

        If ai = 1 Or ai = 3 Then AE = AE * 0.4
        ' Long-term modulus Ec/2.6 for the creep case.
        mc = Ec / 2.6
        mr = Es / mc
        A = 500
        B = mr * dd
        Cc = -mr * dd * ed
        X = (-B + Sqrt(B ^ 2 - (4 * A * Cc))) / (2 * A)
        Z = ed - X / 3
        Icr = 1000 * X ^ 3 / 3 + mr * dd * (ed - X) ^ 2
        If Icr > Igr Then Icr = Igr
        ' Dead-load moment uses divisor 8 whatever ai is, converted to N·mm.
        Mdl = (dl1 * lx ^ 2 / 8) * 1000000
        Ie = Icr / (1.2 - (Mcr / Mdl) * (Z / ed) * (1 - X / ed))
        If Ie > Igr Then Ie = Igr
        DP = 0.013020833333333334 * dl1 * (lx * 1000) ^ 4 / (Ec * Ie)
        DL = DP * 1.6
        If ai = 1 Or ai = 3 Then
            DP = DP * 0.4
            DL = DL * 0.4
        End If
        ' Example: lx 4 gives limits of 16 mm short term and about 11.4 mm long term.
        DSA = lx * 1000 / 250    'DSA = permissible short term design deflection
        DST = DS + AE + DL
        DLA = lx * 1000 / 350    'DLA = admissible long term design deflection
        DLT = DP + AE + DL

        ' If either deflection limit is exceeded, steel is raised by 0.05% and bars are reselected
        ' from PER. Past ptmax, the thickness search restarts 5 mm thicker. loop0 is never reset,
        ' so any increase prints the report note. At the largest listed thickness, where no
        ' thicker one is left, the design ends with the steel provided.
        If Not (DST > DSA Or DLT > DLA) Then GoTo DEFLEND1
        If thk >= aw(24) And CSng(pt + 0.05) > ptmax Then GoTo DEFLEND1
        loop0 = loop0 + 1
        pt = pt + 0.05
        If pt > ptmax Then
            w = thk + 5
            GoTo THKLOOP
        End If
        GoTo PER
DEFLEND1:

        ' The report prints only when NP is 1, and the files are closed here after the last write.
        If NP = 1 Then
            Print(2, "SLAB THICKNESS=" & CONVAL(thk, 5, 0) & "mm." & "TOTAL LOAD=" & CONVAL(tl, 5, 2) & "KN/M2" & Chr(10))
            Print(3, "SLAB THICKNESS=," & Format(thk, "##") & ",mm.," & Chr(10) & "TOTAL LOAD=," & Format(tl, "#0.00") & ",KN/M2," & Chr(10))
            Print(2, "DESIGN MOMENT=" & CONVAL(dm, 8, 2) & "KN.M." & "Mu/bd2=" & CONVAL(mub, 5, 3) & "N/mm2" & Chr(10))
            Print(3, "DESIGN MOMENT=," & Format(dm, "#0.00") & ",KN.M.," & Chr(10) & "Mu/bd2=," & Format(mub, "#0.000") & ",N/mm2," & Chr(10))
            Print(2, "% STEEL REQUIREMENT=" & CONVAL(pt, 5, 3) & "AREA OF STEEL/M.WIDTH=" & CONVAL(dd, 8, 0) & "mm2" & Chr(10))
            Print(3, "% STEEL REQUIREMENT=," & Format(pt, "#0.000") & ",," & Chr(10) & "AREA OF STEEL/M.WIDTH=," & Format(dd, "##") & ",mm2," & Chr(10))
            Print(2, "MAIN RODS=" & "#" & lama & "@" & bb & "DIST RODS=" & "#" & lamd & "@" & bc & Chr(10))
            Print(3, "MAIN RODS=," & "#" & lama & "@" & bb & "," & "," & Chr(10) & "DIST RODS=," & "#" & lamd & "@" & bc & "," & "," & Chr(10))
            If Not loop0 < 1 Then
                Print(2, "Reinforcement increased due to deflection check." & Chr(10))
            End If
            FileClose(2)
            FileClose(3)
        End If

        s = s & "ST^" & Format(thk, "##") & "^" & "TL^" & Format(tl, "") & "^"
        s = s & "DM^" & Format(dm, "#0.00") & "^" & "MUB^" & Format(mub, "#0.000") & "^"
        s = s & "PT^" & Format(pt, "#0.000") & "^" & "AST^" & Format(dd, "##") & "^"
        ' The main bar count comes from ly divided by spacing. Each bar weighs area in mm² times
        ' 0.00785 kg/m, e.g. 10 mm gives about 0.616 kg/m. Length lx·1.3 and factors 1.1 and K
        ' give the total.
        NMS = (ly * 1000 / bb) 'NMS = No of main bars
        WMS = (3.14 * lama ^ 2 / 4) * 0.00785 '//////////// kg/rm
        PN = NMS * lx * 1.3 * (WMS) * 1.1 * K

        NMD = (lx * 1000 / bc)
        WMD = (3.14 * lamd ^ 2 / 4) * 0.00785
        PN1 = NMD * ly * 1 * WMD * 1.1 * K

        ' The extra distribution bars cover half of lx at 200 mm, e.g. lx 4 gives 10 bars of
        ' length ly.
        NMD = lx * 0.5 * 1000 / 200
        PN1 = PN1 + NMD * ly * WMD * K
        ' Fields in order: thickness, main diameter and spacing, distribution diameter and
        ' spacing, then each diameter with its total weight. After ';' comes the key/value string
        ' s.
        slabstr1 = Format(thk, "####") & "^" & Format(lama, "####") & "^" & Format(bb, "####") & "^" & Format(lamd, "####") & "^" & Format(bc, "####") & "^" & Format(lama, "####") & "^" & Format(PN, "#.0") & "^" & Format(lamd, "####") & "^" & Format(PN1, "#.0") & "^"
        slabstr1 = slabstr1 & ";" & s
    End Sub
#End Region
End Class
