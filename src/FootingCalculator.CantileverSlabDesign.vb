' Designs a cantilever slab panel from its four corner points and a caret-delimited record of
' loads, slab type and fascia data. The spans come from the corners, the loads from the record,
' and the material limits from pfslabinput. It then searches for a thickness and computes the
' steel percentage, bar diameters and spacings, and steel weights. When NP is 1, each stage is
' also written to a fixed-width report on channel 2 and to a CSV on channel 3, which are opened at
' the start and closed before the quantities are computed. The result is returned through
' slabstr1.
Imports Autodesk.AutoCAD.Geometry
Imports CadmaxForms
Partial Public Class FootingCalculator




    ''' <summary>
    ''' Corners are taken in order pt1..pt4, so pt1-pt2 and pt3-pt4 are the length sides and pt2-pt3
    ''' and pt4-pt1 are the width sides. Only slabstr1 is assigned for the caller.
    ''' </summary>
    Sub CSLAB(ByRef pt1 As Point3d, ByRef pt2 As Point3d, ByRef pt3 As Point3d, ByRef pt4 As Point3d, ByRef exstr1 As String, ByRef NP As Integer, ByRef CMX1FLNAME As String, ByRef slabstr1 As String)

        Dim RODDIA(0 To 6) As Single
        Dim THIC(0 To 24) As Single
        Dim slabdesign1 As String = ""
        ' Fills the seven bar diameters and 25 candidate thicknesses that the two search loops
        ' scan in index order.
        DIARODS(RODDIA)
        STHIC(THIC)
        ' Channels 2 and 3 stay open only while NP is 1; every later Print and the FileClose calls
        ' are guarded by the same test.
        If NP = 1 Then
            FileOpen(2, CMX1FLNAME, OpenMode.Append)
            FileOpen(3, "SLABDESIGN.CSV", OpenMode.Append)
        End If

        ' True 3D side lengths, taking the longer of each pair of opposite sides, so a sloping
        ' slab keeps its slope length.
        Dim length1 As Single = Dist3d(pt1, pt2)
        Dim width1 As Single = Dist3d(pt2, pt3)
        Dim length2 As Single = Dist3d(pt3, pt4)
        Dim width2 As Single = Dist3d(pt4, pt1)
        Dim length As Single = Math.Max(length1, length2)
        Dim width As Single = Math.Max(width1, width2)
        Dim LX As Single = length
        Dim WY As Single = width

        ' Plan lengths of the same sides; the 3D/plan ratios below measure slope. A flat slab
        ' gives ratios of 1.
        length1 = Dist2d(pt1, pt2)
        width1 = Dist2d(pt2, pt3)
        length2 = Dist2d(pt3, pt4)
        width2 = Dist2d(pt4, pt1)
        length = Math.Max(length1, length2)
        width = Math.Max(width1, width2)
        length1 = length
        width1 = width
        '********************************************

        Dim LEN1 As Single
        Dim WIDTH_SPAN As Single

        Dim aspect As Single = LX / length1

        Dim aspect2 As Single = WY / width1

        ' The larger slope ratio scales both the dead load and the steel weights.
        Dim max_aspect As Single = Math.Max(aspect, aspect2)
        Dim STYPE As Integer
        Dim LL1 As Single
        Dim PARTI As Single
        Dim FLOOR_F As Single
        ' Record fields: 2 slab number, 4 live load, 5 floor finish, 6 partition load, 7 slab
        ' type, 8 to 10 fascia width, height and unit weight.
        STYPE = NthField(exstr1, 7, "^")
        LL1 = NthField(exstr1, 4, "^")
        FLOOR_F = NthField(exstr1, 5, "^")
        PARTI = NthField(exstr1, 6, "^")

        ' For types 1 and 3 the cantilever runs along the width and the bars are spread along the
        ' length; for other types the roles swap.
        If STYPE = 1 Or STYPE = 3 Then
            LEN1 = width1
            WIDTH_SPAN = length1
        Else
            LEN1 = length1
            WIDTH_SPAN = width1
        End If
        If NP = 1 Then
            Print(2, "SLAB NO:" & NthField(exstr1, 2, "^") & vbLf _
                 & "TYPE OF SLAB:" & "CANTILEVER SLAB" & vbLf _
                 & "DESIGN SPAN(Lx)=" & CONVAL(LEN1, 8, 2) & "M." & vbLf)
            ' slabdesign1 gets its LX prefix only in the reporting pass.
            slabdesign1 = "LX^" & Format(LEN1, "#0.00") & "^"
            Print(3, "SLAB NO:" & "," & NthField(exstr1, 2, "^") & "," & "," & vbLf _
               & "TYPE OF SLAB:" & "CANTILEVER SLAB" & "," & "," & "," & vbLf _
               & "DESIGN SPAN(Lx)=" & "," & Format(LEN1, "#0.00") & "," & "M." & "," & vbLf)
            Print(2, "LIVE LOAD=" & CONVAL(LL1, 5, 2) & "KN/M2" _
                & "FLOOR FINISH=" & CONVAL(FLOOR_F, 5, 2) & "KN/M2" _
                 & "LIGHT PARTITION=" & CONVAL(PARTI, 5, 2) & "KN/M2" & vbLf)
            Print(3, "LIVE LOAD=" & "," & Format(LL1, "#0.00") & "," & "KN/M2" & "," & vbLf _
             & "FLOOR FINISH=" & "," & Format(FLOOR_F, "#0.00") & "," & "KN/M2" & "," & vbLf _
              & "LIGHT PARTITION=" & "," & Format(PARTI, "#0.00") & "," & "KN/M2" & "," & vbLf)
        End If
        Dim FCK1 As Single = pfslabinput.fck
        Dim FY11 As Single = pfslabinput.fy1
        Dim FY12 As Single = pfslabinput.fy2
        Dim CONCVO1 As Single = pfslabinput.stk
        ' Adds 5 mm to the input cover before the effective depth is found.
        Dim COVER1 As Single = pfslabinput.cover + 5
        Dim MRD1 As Single = pfslabinput.mrd
        Dim RSPMIN As Single = pfslabinput.mspmin
        Dim RSPMAX As Single = pfslabinput.mspmax
        Dim DRD1 As Single = pfslabinput.drd
        Dim DSPMIN As Single = pfslabinput.dspmin
        Dim DSPMAX As Single = pfslabinput.dspmax
        Dim FACIAW1 As Single = NthField(exstr1, 8, "^")
        Dim FACIAH1 As Single = NthField(exstr1, 9, "^")
        Dim FACIAUW1 As Single = NthField(exstr1, 10, "^")

        If NP = 1 Then
            Print(2, "FACIA WIDTH=" & CONVAL(FACIAW1, 5, 3) & "M." _
             & " HEIGHT=" & CONVAL(FACIAH1, 5, 2) & "M." _
             & " UNIT WEIGHT=" & CONVAL(FACIAUW1, 5, 2) & "KN/M3" & vbLf)
            Print(3, "FACIA WIDTH=" & "," & Format(FACIAW1, "#0.000") & "," & "M." & "," & vbLf _
           & " FACIA HEIGHT=" & "," & Format(FACIAH1, "#0.00") & "," & "M." & "," & vbLf _
           & "FACIA UNIT WEIGHT=" & "," & Format(FACIAUW1, "#0.00") & "," & "KN/M3" & "," & vbLf)
        End If
        Dim I, J As Integer
        Dim DM1 As Single
        Dim dm2 As Single
        Dim TD1 As Single
        Dim MOM1 As Single
        Dim d1 As Single
        Dim MUBYD21 As Single

        For I = 0 To 24
            If THIC(I) >= CONCVO1 Then

                ' Rejects thicknesses under span/10. For a 1.5 m span, anything under 150 mm is
                ' skipped.
                If THIC(I) < LEN1 * 1000# / 10 Then GoTo 10
                DM1 = THIC(I)
                dm2 = DM1 / 2
                ' The edge thickness is half the root thickness but not below 100 mm. A 150 mm
                ' root gives 75, which is raised to 100.
                If dm2 < 100 Then dm2 = 100
                ' Self weight uses the mean of root and edge thickness at 25 kN/m³. For 150/100 mm
                ' this is 250/2000*25 = 3.125 kN/m² before floor finish and slope.
                Dim WT1 As Single = ((DM1 + dm2) / 2000# * 25 + FLOOR_F) * max_aspect + PARTI
                TD1 = WT1 + LL1
                Dim L1 As Single = LEN1
                ' Moment per metre width is the UDL term wL²/2 plus the fascia line load
                ' (width*height*unit weight) acting at the tip, times L.
                MOM1 = (TD1 * L1 ^ 2 / 2) + (FACIAW1 * FACIAH1 * FACIAUW1 * L1)
                ' Factors the moment by 1.5 and converts kN·m to N·mm, so dividing by 1000*d²
                ' gives N/mm².
                Dim MUYKEY As Single = 1.5 * MOM1 * 1000000
                d1 = DM1 - COVER1
                MUBYD21 = MUYKEY / (1000 * d1 ^ 2)
                ' Neutral-axis depth limit with Es = 200000. For fy 415 this gives
                ' 0.0035/0.00730525 ≈ 0.479, and the limit below becomes ≈ 0.138*fck.
                Dim XU_MAX_BYD1 As Single = 0.0035 / (0.0055 + (0.87 * FY11 / 200000))
                Dim MUBYD_LIM1 As Single = 0.36 * XU_MAX_BYD1 * (1 - 0.416 * XU_MAX_BYD1) * FCK1
                Dim PLIM1 As Single = MUBYD_LIM1 * 100 / (0.87 * FY11 * (1 - 0.416 * XU_MAX_BYD1))
                ' The first thickness within the limit is kept. If none passes, the values from
                ' the last thickness tried remain.
                If MUBYD21 <= MUBYD_LIM1 Then Exit For
            End If
10:
        Next

        Dim XU_BYD1 As Single
        Dim PTREQ As Single
        ' Root of 0.416x² − x + Mu/(0.36·fck·bd²) = 0, taking the smaller root for xu/d.
        XU_BYD1 = (1 - Math.Sqrt(1 - (1.664 * MUBYD21 / (0.36 * FCK1)))) / 0.832
        PTREQ = MUBYD21 * 100 / (0.87 * FY11 * (1 - 0.416 * XU_BYD1))
        ' Steel is never below 0.15 % of b·d. For d = 120 mm this gives 0.15*1000*120/100 = 180
        ' mm² per metre.
        If PTREQ < 0.15 Then PTREQ = 0.15
        Dim ast1 As Single = PTREQ * 1000# * d1 / 100
        If NP = 1 Then
            Print(2, "SLAB THICKNESS=" & CONVAL(DM1, 5, 0) & "mm." _
             & CONVAL(dm2, 5, 0) & "mm." _
             & "TOTAL LOAD=" & CONVAL(TD1, 5, 2) & "KN/M2" & vbLf)
            Print(3, "SLAB THICKNESS=" & "," & Format(DM1, "##") & "," & "mm." & "," & vbLf _
            & "SLAB THICKNESS AT EDGE=" & "," & Format(dm2, "##") & "," & "mm." & "," & vbLf _
             & "TOTAL LOAD=" & "," & Format(TD1, "#0.00") & "," & "KN/M2" & "," & vbLf)
            Print(2, "DESIGN MOMENT(M)=" & CONVAL(MOM1, 8, 2) & "KN.M." _
                & "Mu/bd2=" & CONVAL(MUBYD21, 5, 3) & "N/mm2" & vbLf)
            Print(3, "DESIGN MOMENT(M)=" & "," & Format(MOM1, "#0.00") & "," & "KN.M." & "," & vbLf _
               & "Mu/bd2=" & "," & Format(MUBYD21, "#0.000") & "," & "N/mm2" & "," & vbLf)
            Print(2, "% STEEL REQUIREMENT=" & CONVAL(PTREQ, 6, 3) _
             & "AREA OF STEEL/M.WIDTH=" & CONVAL(ast1, 8, 0) & "mm2" & vbLf)
            Print(3, "% STEEL REQUIREMENT=" & "," & Format(PTREQ, "#0.000") & "," & "," & vbLf _
               & "AREA OF STEEL/M.WIDTH=" & "," & Format(ast1, "##") & "," & "mm2" & "," & vbLf)
        End If
        ' Appends design values as tag^value pairs after any LX pair.
        slabdesign1 = slabdesign1 & "TS^" & Format(DM1, "##") & "^TS1^" & Format(dm2, "##") & "^" & "TL^" & Format(TD1, "#0.00") & "^"
        slabdesign1 = slabdesign1 & "M^" & Format(MOM1, "#0.00") & "^" & "MUB^" & Format(MUBYD21, "#0.000") & "^"
        slabdesign1 = slabdesign1 & "PT^" & Format(PTREQ, "#0.000") & "^" & "AST^" & Format(ast1, "##")
        Dim SAREA As Single
        Dim MBDIA As Single
        Dim MSPC As Integer
        Dim MSST As Single
        ' Uses the first bar at or above MRD1 whose spacing, rounded down to 25 mm, reaches
        ' RSPMIN. A 10 mm bar with ast 393 gives 199.7, which rounds to 175.
        For J = 0 To 6
            If RODDIA(J) >= MRD1 Then
                MBDIA = RODDIA(J)
                SAREA = 3.14 * (MBDIA ^ 2) / 4
                MSST = 1000 / (ast1 / SAREA)
                MSPC = Int(MSST / 25#)
                MSPC = MSPC * 25
                If MSPC >= RSPMIN Then Exit For
            End If
        Next
        ' Caps the spacing at RSPMAX. If no bar met RSPMIN, the last diameter scanned and its
        ' spacing are used.
        If MSPC > RSPMAX Then MSPC = RSPMAX
        Dim ASTDICH As Single
        Dim DBDIA As Single
        Dim DSPC As Integer
        Dim DSST As Single
        For J = 0 To 6
            If RODDIA(J) >= DRD1 Then
                ' Distribution steel is always the 0.15 % minimum of the same effective depth.
                ASTDICH = 0.15 * 1000 * d1 / 100
                DBDIA = RODDIA(J)
                SAREA = 3.14 * (DBDIA ^ 2) / 4
                DSST = 1000 / (ASTDICH / SAREA)
                ' Rounded down to 25 mm. A 10 mm bar (78.5 mm²) for 180 mm² gives 436.1, which
                ' becomes 425 before the DSPMAX cap.
                DSPC = Int(DSST / 25#)
                DSPC = DSPC * 25
                If DSPC >= DSPMIN Then Exit For
            End If
        Next
        If DSPC > DSPMAX Then DSPC = DSPMAX
        Dim MRODD As Integer
        Dim DRRODD As Integer
        ' Diameters are truncated to integers for the bar marks and the weight formulas.
        MRODD = Int(MBDIA)
        DRRODD = Int(DBDIA)
        If NP = 1 Then
            Print(2, "MAIN RODS=#" & MRODD & "@" & MSPC & "(TOP)DIST RODS=#" & DRRODD & "@" & DSPC & "(TOP)" & vbLf)
            Print(3, "MAIN RODS=" & "," & "#" & MRODD & "@" & MSPC & "(TOP)" & "," & "," & vbLf _
                & "DIST RODS=" & "," & "#" & DRRODD & "@" & DSPC & "(TOP)" & "," & "," & vbLf)
            FileClose(2)
            FileClose(3)
        End If


        ' Main bars are counted across WIDTH_SPAN at MSPC; distribution bars are counted along
        ' LEN1 at DSPC.
        Dim MRODS As Single = WIDTH_SPAN * 1000# / MSPC
        ' Weight per metre is bar area times 0.00785 kg per mm² per metre. For a 10 mm bar that is
        ' 78.5*0.00785 ≈ 0.616 kg/m.
        Dim MROWT As Single = 3.14 * (MRODD ^ 2) / 4 * 0.00785
        ' Main bar length is LEN1 times 1.3, then the total is scaled by 1.1 and the slope ratio.
        Dim Matqty As Single = MRODS * LEN1 * 1.3 * MROWT * 1.1 * max_aspect
        Dim DISRODS As Single = LEN1 * 1000# / DSPC
        Dim DISROWT As Single = 3.14 * (DRRODD ^ 2) / 4 * 0.00785
        Dim Matqty1 As Single = DISRODS * WIDTH_SPAN * 1.0 * DISROWT * 1.1 * max_aspect
        ' Fields in order: thickness, main diameter, main spacing, distribution diameter,
        ' distribution spacing, main diameter, main weight, distribution diameter, distribution
        ' weight.
        slabstr1 = Format(DM1, "####") & "^" + Format(MRODD, "####") & "^" + Format(MSPC, "####") & "^" + Format(DRRODD, "####") & "^" + Format(DSPC, "####") & "^" + Format(MRODD, "####") _
         & "^" + Format(Matqty, "#.0") & "^" + Format(DRRODD, "####") & "^" + Format(Matqty1, "#.0") & "^"
        ' A semicolon separates the bar summary from the tagged design values.
        slabstr1 = slabstr1 & ";" & slabdesign1

    End Sub

End Class
