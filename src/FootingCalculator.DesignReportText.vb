' Writes a plain-text design report for footings, beams or columns picked in the drawing,
' appending it to a file named after the drawing. The DESPROC command shows pfdespro. Its memb
' value chooses one of three branches, and its lzv and uzv values bound the Z range used for beams
' and columns. Each branch reads the selected entities in one read-only transaction and pulls
' their caret-delimited, tagged records through GETEXTDATA. It then prints report lines to file
' channel 12, or, for beams, passes each member to PROBEAM. Coordinates are rounded to three
' decimals so that points on the same column line compare exactly equal.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator
    <CommandMethod("DESPROC")>
    Public Sub DESPROC()
        ' pfdespro is shown before the selection prompt, and its memb, lzv and uzv values are read
        ' only after a selection has succeeded.
        pfdespro.Show()
        ' i collects, for one column line, the indices of its matching level points in slots 1 to
        ' 100. The other scalars are reused across branches and segments.
        Dim i(100) As Integer, j As Integer, k As Integer, k1 As Integer, l As Integer, i1 As Integer
        Dim m As Integer, n As Integer, X As Integer, i2 As Integer, i3 As Integer
        Dim B As Single, t As Single, dx As Single, dy As Single, df As Single, df1 As Single
        Dim bx, by, C As Single, nrx, drx, spcx, nry, dry, spcy As Single
        Dim lft, sbc, psv, dxe, eu, ey, mux, muy As Single
        Dim ang, pdl, pll, pd As Single
        Dim pd_fckd2, mux_fckd3, muy_fckd3, pc, mux1_fckd3, muy1_fckd3, puz, pu_puz, alfa, intrx, areq, asx2 As Single
        Dim nbar1, dbar1, nbar2, dbar2, tiedia, tiespc As Integer
        Dim sss As String = "", sss1 As String = "", sss2 As String = ""
        Dim nut As String, str As String
        Dim lzv, uzv As Single
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim AcadSelectionSet As SelectionSet
        Dim PromptSelectionRes As PromptSelectionResult = doc.Editor.GetSelection()
        If PromptSelectionRes.Status <> PromptStatus.OK Then Exit Sub
        AcadSelectionSet = PromptSelectionRes.Value
        Dim NumSelected As Integer = AcadSelectionSet.Count
        ' The ent and selPt arrays are filled from index 1 upward, so each kind of entity can hold
        ' at most 5000 entries per run.
        Dim ent(5000) As String
        Dim ent1(5000) As String
        Dim ent2(5000) As String
        Dim ent3(5000) As String
        Dim ent4(5000) As String
        Dim ent5(5000) As String
        Dim ent6(5000) As String
        Dim ent7(5000) As String
        Dim ent8(5000) As String
        Dim ent9(5000) As String
        Dim ent10(5000) As String
        Dim ent11(5000) As String
        Dim selPt(5000) As Point3d
        Dim selPt1(5000) As Point3d
        Dim selPt2(5000) As Point3d
        ' ent_r has one slot per selected object and is indexed from 0, unlike the ent arrays.
        Dim ent_r(NumSelected) As SelectedObject
        Dim bpost(1) As Object
        Dim apost(1) As Object
        Dim hpost(1) As Object
        Dim function1 As String
        Dim imofile As String = doc.Name
        Dim pos As Integer = InStrRev(imofile, ".", -1, vbTextCompare)
        ' The output name is the drawing path up to and including the last dot, plus OUT. For
        ' example, C:\proj\plan.dwg gives C:\proj\plan.OUT.
        Dim outfile As String = Left(imofile, pos) + "OUT"
        function1 = pfdespro.memb
        lzv = pfdespro.lzv
        uzv = pfdespro.uzv
        Dim acspacedel As DBObject
        ' Every entity is opened ForRead in this single transaction. It is committed after all
        ' output is written, and the Finally block disposes it.
        Dim tr As Transaction = db.TransactionManager.StartTransaction
        Try
        Dim pline As Polyline
        Dim n01 As Integer
        Dim n02 As Integer
        Dim m01 As Integer
        Dim m02 As Integer
        Dim entType As String
        ' n01 counts accepted footings, beams or column lines; m01 counts level points. Both start
        ' at 0 so the first entry lands at index 1.
        n01 = 0
        m01 = 0

        If function1 = "FOOT" Then
            For X = 0 To NumSelected - 1
                ent_r(X) = AcadSelectionSet(X)
                entType = ent_r(X).ObjectId.ObjectClass.DxfName
                ' Only lightweight polylines whose VALLETRO record contains FOOT are treated as
                ' footings.
                If entType = "LWPOLYLINE" Then
                    acspacedel = tr.GetObject(ent_r(X).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    pline = acspacedel
                    GETEXTDATA(acspacedel, bpost, apost, "VALLETRO")
                    If InStr(1, apost(1), "FOOT", vbTextCompare) Then
                        n01 = n01 + 1
                        ' The footing outline needs at least four vertices, because vertices 0 to
                        ' 3 are read directly.
                        Dim ptpl As Point2d = pline.GetPoint2dAt(0)
                        Dim ptpl1 As Point2d = pline.GetPoint2dAt(1)
                        Dim ptpl2 As Point2d = pline.GetPoint2dAt(2)
                        Dim ptpl3 As Point2d = pline.GetPoint2dAt(3)
                        ' Each vertex is rounded to three decimals through Format and converted
                        ' back to a number, which keeps the grid positions stable in the report.
                        ptpl = New Point2d(Format(ptpl.X, "#0.000"), Format(ptpl.Y, "#0.000"))
                        ptpl1 = New Point2d(Format(ptpl1.X, "#0.000"), Format(ptpl1.Y, "#0.000"))
                        ptpl2 = New Point2d(Format(ptpl2.X, "#0.000"), Format(ptpl2.Y, "#0.000"))
                        ptpl3 = New Point2d(Format(ptpl3.X, "#0.000"), Format(ptpl3.Y, "#0.000"))
                        ' The centre takes X as the mean of vertices 0 and 1, and Y as the mean of
                        ' vertices 0 and 2. For example, (0,0), (2,0), (2,3), (0,3) gives (1,
                        ' 1.5).
                        Dim ptpl4 As Point2d = New Point2d((ptpl.X + ptpl1.X) / 2, (ptpl.Y + ptpl2.Y) / 2)
                        ptpl4 = New Point2d(Format(ptpl4.X, "#0.000"), Format(ptpl4.Y, "#0.000"))
                        ent(n01) = apost(1)
                        ' Adding 4 to the ECC position steps past the three-letter tag and its
                        ' delimiter. NEXTSTR is used here as returning the next start in element 0
                        ' and the field value in element 1. With eu = 0.2 and ey = 0.1, the centre
                        ' (1, 1.5) moves to (0.8, 1.4).
                        k = InStr(1, ent(n01), "ECC", vbTextCompare)
                        If k Then
                            hpost = NEXTSTR(ent(n01), k + 4, "^")
                            eu = hpost(1)
                            hpost = NEXTSTR(ent(n01), hpost(0), "^")
                            ey = hpost(1)
                            ptpl4 = New Point2d(ptpl4.X - eu, ptpl4.Y - ey)
                        End If
                        ' The shifted centre is stored as "X^Y^", the same form the column branch
                        ' passes to GRIDP.
                        ent9(n01) = ptpl4.X & "^" & ptpl4.Y & "^"
                    End If
                End If
            Next
            n02 = n01
            ' Append mode keeps any earlier reports in the .OUT file and adds this run's text at
            ' the end.
            FileOpen(12, outfile, Microsoft.VisualBasic.OpenMode.Append)
            For j = 1 To n02
                Print(12, "DESIGN OF FOOTING:" & GRIDP(ent9(j)) & vbLf)
                k = InStr(1, ent(j), "MNO", vbTextCompare)
                If k Then
                    ' When an MNO tag is present, field 3 of the record is printed as the member
                    ' number.
                    m = NthField(ent(j), 3, "^")
                    Print(12, "STAAD MEMBER NO:" & m & vbLf)
                End If
                nut = NthField(ent(j), 1, "^")
                ' Field 1 of the record picks the footing type. A value other than the four listed
                ' prints no type line.
                If nut = "ISFOOT" Then Print(12, "TYPE OF FOOTING: ISOLATED SQUARE FOOTING" & vbLf)
                If nut = "IRFOOT" Then Print(12, "TYPE OF FOOTING: ISOLATED RECTANGULAR FOOTING" & vbLf)
                If nut = "IEFOOT" Then Print(12, "TYPE OF FOOTING: ISOLATED ECCENTRIC FOOTING" & vbLf)
                If nut = "ICFOOT" Then Print(12, "TYPE OF FOOTING: ISOLATED CORNER FOOTING" & vbLf)
                lft = SUBSTR(ent(j), "LFT", "^")
                sbc = SUBSTR(ent(j), "SBC", "^")
                Print(12, "LOAD ON FOOTING=" & CONVAL(lft, 8, 0) & "KN. SBC OF SOIL=" & CONVAL(sbc, 8, 2) & "KN/M2" & vbLf)
                B = SUBSTR(ent(j), "ELX", "^")
                dxe = SUBSTR(ent(j), "ELY", "^")
                psv = SUBSTR(ent(j), "SP", "^")
                Print(12, "SIZE OF FOOTING=" & CONVAL(B, 5, 2) & "x" & CONVAL(dxe, 5, 2) & "M. SOIL PRESSURE=" & CONVAL(psv, 7, 2) & "KN/M2" & vbLf)
                bx = SUBSTR(ent(j), "BX", "^")
                by = SUBSTR(ent(j), "BY", "^")
                ' TP selects the column shape for the printout: 1 prints dx by dy, and 2 prints dx
                ' as a diameter. Any other value prints no column size.
                C = CInt(SUBSTR(ent(j), "TP", "^"))
                dx = SUBSTR(ent(j), "DX", "^")
                dy = SUBSTR(ent(j), "DY", "^")
                df = SUBSTR(ent(j), "DFF", "^")
                df1 = SUBSTR(ent(j), "DF1", "^")
                nrx = SUBSTR(ent(j), "NRX", "^")
                drx = SUBSTR(ent(j), "DRX", "^")
                spcx = SUBSTR(ent(j), "SPCX", "^")
                nry = SUBSTR(ent(j), "NRY", "^")
                dry = SUBSTR(ent(j), "DRY", "^")
                spcy = SUBSTR(ent(j), "SPCY", "^")
                ' Eccentricity is reset for each footing so that one footing's ECC values never
                ' carry over to the next.
                eu = 0
                ey = 0
                k = InStr(1, ent(j), "ECC", vbTextCompare)
                If k Then
                    hpost = NEXTSTR(ent(j), k + 4, "^")
                    eu = hpost(1)
                    hpost = NEXTSTR(ent(j), hpost(0), "^")
                    ey = hpost(1)
                End If
                ' With no eccentricity, the cantilever runs from the column face to the edge.
                ' Column sizes are in mm, so dx / 2000 is half the column in metres. For example,
                ' psv = 150, dxe = 2, B = 2 and dx = 400 gives (1 - 0.2)^2 = 0.64, and mux = 150 ×
                ' 2 × 0.64 / 2 = 96.
                If eu = 0 Then mux = psv * dxe * (B / 2 - dx / 2000) ^ 2 / 2
                If ey = 0 Then muy = psv * B * (dxe / 2 - dy / 2000) ^ 2 / 2
                ' With an eccentricity the cantilever spans the full width B less half the
                ' column.
                If eu <> 0 Then mux = psv * dxe * (B - dx / 2000) ^ 2 / 2
                ' With the same numbers and eu nonzero, (2 - 0.2)^2 = 3.24, so mux = 150 × 2 ×
                ' 3.24 / 2 = 486. Each direction is chosen separately, from eu for X and ey for Y.
                If ey <> 0 Then muy = psv * B * (dxe - dy / 2000) ^ 2 / 2
                Print(12, "MOMENT ALONG X-DIRN.=" & CONVAL(mux, 10, 2) & "KN.M." & vbLf)
                Print(12, "MOMENT ALONG Y-DIRN.=" & CONVAL(muy, 10, 2) & "KN.M." & vbLf)
                Print(12, "DEPTH OF FOOTING=" & CONVAL(df, 5, 0) & "mm. EDGE DEPTH=" & CONVAL(df1, 5, 0) & "mm." & vbLf)
                Print(12, "TOP SIZE OF FOOTING=" & CONVAL(bx, 5, 0) & "x" & CONVAL(by, 5, 0) & "mm." & vbLf)
                If C = 1 Then Print(12, "SIZE OF COLUMN=" & CONVAL(dx, 5, 0) & "x" & CONVAL(dy, 5, 0) & "mm." & vbLf)
                If C = 2 Then Print(12, "SIZE OF COLUMN=" & CONVAL(dx, 5, 0) & "mm. DIA." & vbLf)
                ' Bar counts, diameters and spacings are printed exactly as stored, with no
                ' rounding through CONVAL.
                Print(12, "REINFORCEMENT ALONG X-DIRECTION=" & nrx & "#" & drx & "@" & spcx & "mm." & vbLf)
                Print(12, "REINFORCEMENT ALONG Y-DIRECTION=" & nry & "#" & dry & "@" & spcy & "mm." & vbLf)
                Print(12, "--------------------------------------------------------------" & vbLf)
            Next
            FileClose(12)
        End If
        If function1 = "BEAM" Then
            For X = 0 To NumSelected - 1
                ent_r(X) = AcadSelectionSet(X)
                entType = ent_r(X).ObjectId.ObjectClass.DxfName
                If entType = "LINE" Then
                    acspacedel = tr.GetObject(ent_r(X).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim linexd As Line
                    linexd = acspacedel
                    Dim stpt As New Point3d
                    Dim endpt As New Point3d
                    stpt = linexd.StartPoint
                    endpt = linexd.EndPoint
                    stpt = New Point3d(Format(stpt.X, "#0.000"), Format(stpt.Y, "#0.000"), Format(stpt.Z, "#0.000"))
                    endpt = New Point3d(Format(endpt.X, "#0.000"), Format(endpt.Y, "#0.000"), Format(endpt.Z, "#0.000"))
                    GETEXTDATA(acspacedel, bpost, apost, "VALLETRO")
                    If InStr(1, apost(1), "BEAM", vbTextCompare) Then
                        ' Both end Z values must lie within lzv to uzv inclusive. For example,
                        ' with lzv = 0 and uzv = 10, a line from Z 3 to Z 12 is skipped.
                        If lzv <= stpt.Z And uzv >= stpt.Z And lzv <= endpt.Z And uzv >= endpt.Z Then
                            n01 = n01 + 1
                            selPt(n01) = stpt
                            selPt1(n01) = endpt
                            ent6(n01) = apost(1)
                            ' apost is reused by each GETEXTDATA call, so the VALLETRO text must
                            ' already be copied into ent6 before ELTAVIO overwrites it.
                            GETEXTDATA(acspacedel, bpost, apost, "ELTAVIO")
                            ent7(n01) = apost(1)
                            ' Wind and earthquake data are read only when the VALLETRO record
                            ' contains the ;WL^ or ;EL^ tags. Otherwise empty strings are
                            ' stored, and those entries are skipped later.
                            k = InStr(1, ent6(n01), ";WL^", vbTextCompare)
                            If k Then
                                GETEXTDATA(acspacedel, bpost, apost, "CADMAXW")
                                ent8(n01) = apost(1)
                            Else
                                ent8(n01) = ""
                            End If
                            k = InStr(1, ent6(n01), ";EL^", vbTextCompare)
                            If k Then
                                GETEXTDATA(acspacedel, bpost, apost, "CADMAXQ")
                                ent9(n01) = apost(1)
                            Else
                                ent9(n01) = ""
                            End If
                            ' CADMAX2 and CADMAX3 are read for every accepted beam, unlike the
                            ' wind and earthquake records.
                            GETEXTDATA(acspacedel, bpost, apost, "CADMAX2")
                            ent10(n01) = apost(1)
                            GETEXTDATA(acspacedel, bpost, apost, "CADMAX3")
                            ent11(n01) = apost(1)
                            ' Each beam is passed on as soon as it is read, together with outfile.
                            ' This branch never opens channel 12 itself.
                            PROBEAM(outfile, selPt(n01), selPt1(n01), ent6(n01), ent7(n01), ent8(n01), ent9(n01), ent10(n01), ent11(n01), 1)
                        End If
                    End If
                End If
            Next
        End If
        ' The column branch makes two kinds of list in one pass: column lines within the Z range,
        ' and tagged level points within the same range. It then matches them by plan position.
        If function1 = "COLUMN" Then
            For X = 0 To NumSelected - 1
                ent_r(X) = AcadSelectionSet(X)
                entType = ent_r(X).ObjectId.ObjectClass.DxfName
                If entType = "LINE" Then
                    acspacedel = tr.GetObject(ent_r(X).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim linexd As Line
                    linexd = acspacedel
                    Dim stpt As New Point3d
                    Dim endpt As New Point3d
                    stpt = linexd.StartPoint
                    endpt = linexd.EndPoint
                    stpt = New Point3d(Format(stpt.X, "#0.000"), Format(stpt.Y, "#0.000"), Format(stpt.Z, "#0.000"))
                    endpt = New Point3d(Format(endpt.X, "#0.000"), Format(endpt.Y, "#0.000"), Format(endpt.Z, "#0.000"))
                    GETEXTDATA(acspacedel, bpost, apost, "VALLETRO")
                    If InStr(1, apost(1), "COLUMN", vbTextCompare) Then
                        If lzv <= stpt.Z And uzv >= stpt.Z And lzv <= endpt.Z And uzv >= endpt.Z Then
                            n01 = n01 + 1
                            selPt(n01) = stpt
                            selPt1(n01) = endpt
                            ent5(n01) = apost(1)
                        End If
                    End If
                End If
                ' A POINT counts as a level point only when its VALLETRO record contains TLD and
                ' its Z lies within lzv to uzv.
                If entType = "POINT" Then
                    acspacedel = tr.GetObject(ent_r(X).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim point2 As DBPoint
                    point2 = acspacedel
                    Dim ptpt As New Point3d
                    ptpt = point2.Position
                    ptpt = New Point3d(Format(ptpt.X, "#0.000"), Format(ptpt.Y, "#0.000"), Format(ptpt.Z, "#0.000"))
                    GETEXTDATA(acspacedel, bpost, apost, "VALLETRO")
                    k = InStr(1, apost(1), "TLD", vbTextCompare)
                    If k Then
                        If lzv <= ptpt.Z And uzv >= ptpt.Z Then
                            m01 = m01 + 1
                            selPt2(m01) = ptpt
                            ent1(m01) = apost(1)
                            ' An empty string is stored when a tag is absent, and the WIND and EQ
                            ' lines further down test for it.
                            k = InStr(1, ent1(m01), ";WL", vbTextCompare)
                            If k Then
                                GETEXTDATA(acspacedel, bpost, apost, "CADMAXW")
                                ent2(m01) = apost(1)
                            Else
                                ent2(m01) = ""
                            End If
                            k = InStr(1, ent1(m01), ";EL", vbTextCompare)
                            If k Then
                                GETEXTDATA(acspacedel, bpost, apost, "CADMAXQ")
                                ent3(m01) = apost(1)
                            Else
                                ent3(m01) = ""
                            End If
                            GETEXTDATA(acspacedel, bpost, apost, "ELTAVIO")
                            ent4(m01) = apost(1)
                        End If
                    End If
                End If
            Next
            n02 = n01
            m02 = m01
            FileOpen(12, outfile, Microsoft.VisualBasic.OpenMode.Append)
            ' For each column line, level points are matched by exact equality of X and Y with the
            ' line's start point. The three-decimal rounding applied to both makes this equality
            ' reliable.
            For j = 1 To n02
                m = 0
                For k = 1 To m02
                    If selPt(j).X = selPt2(k).X And selPt(j).Y = selPt2(k).Y Then
                        m = m + 1
                        i(m) = k
                    End If
                Next
                ' This pair of loops orders the matched indices by ascending Z, swapping in place,
                ' so that i(1) is the lowest level point.
                For k = 1 To m
                    For k1 = k + 1 To m
                        If selPt2(i(k1)).Z < selPt2(i(k)).Z Then
                            l = i(k1)
                            i(k1) = i(k)
                            i(k) = l
                        End If
                    Next
                Next
                ' n consecutive pairs form the storey segments. For example, points at Z 0, 3 and
                ' 6 give m = 3 and two segments, 0-3 and 3-6. With fewer than two matches the loop
                ' does not run and the line prints nothing.
                n = m - 1
                For k = 1 To n
                    str = selPt2(i(k)).X & "^" & selPt2(i(k)).Y & "^"
                    Print(12, "DESIGN DETAILS OF COLUMN:" & GRIDP(str) & "-" & selPt2(i(k)).Z & "-" & selPt2(i(k + 1)).Z & vbLf)

                    ' The member number is field 2 of the upper point's record. It is printed only
                    ' when TLD does not start that record.
                    i1 = InStr(1, ent1(i(k + 1)), "TLD", vbTextCompare)
                    If i1 <> 0 And i1 > 1 Then
                        l = NthField(ent1(i(k + 1)), 2, "^")
                        Print(12, "STAAD ANALYSIS MEMBER NO:" & l & vbLf)
                    End If
                    ' Field 2 of the column line's record is R for rectangular, with width, depth
                    ' and angle in fields 3 to 5, or C for circular, with the diameter in field 3.
                    If NthField(ent5(j), 2, "^") = "R" Then
                        t = NthField(ent5(j), 3, "^")
                        dy = NthField(ent5(j), 4, "^")
                        ang = NthField(ent5(j), 5, "^")
                        Print(12, "SIZE OF COLUMN:" & t & "x" & dy & "mm.ANGLE OF ORIENTATION:" & ang & vbLf)
                    End If
                    If NthField(ent5(j), 2, "^") = "C" Then
                        t = CInt(NthField(ent5(j), 3, "^"))
                        Print(12, "SIZE OF COLUMN:" & t & "mm. DIA. CIRCULAR COLUMN" & vbLf)
                    End If
                    i1 = InStr(1, ent1(i(k + 1)), "TLD", vbTextCompare)
                    ' The axial dead and live loads for a segment come from the upper point's TLD
                    ' values.
                    hpost = NEXTSTR(ent1(i(k + 1)), i1 + 4, "^")
                    pdl = hpost(1)
                    hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                    pll = hpost(1)
                    Print(12, "RESULTS AFTER ANALYSIS:" & vbLf)
                    Print(12, "AXIAL LOADS: PDL=" & CONVAL(pdl, 10, 2) & "KN. PLL=" & CONVAL(pll, 10, 2) & "KN." & vbLf)
                    ' The moments from lower to upper (DMU, LMU) are read from the lower point,
                    ' and those from upper to lower (DMD, LMD) from the upper point. Each takes
                    ' the four values that follow its tag.
                    i1 = InStr(1, ent1(i(k)), "DMU", vbTextCompare)
                    If i1 Then
                        hpost = NEXTSTR(ent1(i(k)), i1 + 4, "^")
                        sss = "DMU " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        Print(12, "D.L.M.FROM LOWER TO UPPER:" & sss & vbLf)
                    End If
                    i1 = InStr(1, ent1(i(k)), "LMU", vbTextCompare)
                    If i1 Then
                        hpost = NEXTSTR(ent1(i(k)), i1 + 4, "^")
                        sss = "LMU " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        Print(12, "L.L.M.FROM LOWER TO UPPER:" & sss & vbLf)
                    End If

                    i1 = InStr(1, ent1(i(k + 1)), "DMD", vbTextCompare)
                    If i1 Then
                        hpost = NEXTSTR(ent1(i(k + 1)), i1 + 4, "^")
                        sss = "DMD " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        Print(12, "D.L.M.FROM UPPER TO LOWER:" & sss & vbLf)

                    End If
                    i1 = InStr(1, ent1(i(k + 1)), "LMD", vbTextCompare)
                    If i1 Then
                        hpost = NEXTSTR(ent1(i(k + 1)), i1 + 4, "^")
                        sss = "LMD " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        hpost = NEXTSTR(ent1(i(k + 1)), hpost(0), "^")
                        sss = sss + " " & hpost(1)
                        Print(12, "L.L.M.FROM UPPER TO LOWER:" & sss & vbLf)
                    End If
                    ' LP lines use the lower point's wind and earthquake records and UP lines the
                    ' upper point's. Empty records are skipped.
                    If ent2(i(k)) <> "" Then Print(12, "WIND FORCES AT LP:" & ent2(i(k)) & vbLf)
                    If ent3(i(k)) <> "" Then Print(12, "EQ.  FORCES AT LP:" & ent3(i(k)) & vbLf)
                    If ent2(i(k + 1)) <> "" Then Print(12, "WIND FORCES AT UP:" & ent2(i(k + 1)) & vbLf)
                    If ent3(i(k + 1)) <> "" Then Print(12, "EQ.  FORCES AT UP:" & ent3(i(k + 1)) & vbLf)
                    ' The load combination number is field 1 of the upper point's ELTAVIO
                    ' data. Values outside 1 to 10 print no combination line.
                    n = NthField(ent4(i(k + 1)), 1, "^")
                    ' n now holds the combination number. This does not change the count of
                    ' segments, because a Visual Basic For loop evaluates its upper bound once on
                    ' entry. DS1 gives Pu, Mux and Muy in that order.
                    i1 = InStr(1, ent4(i(k + 1)), "DS1", vbTextCompare)
                    hpost = NEXTSTR(ent4(i(k + 1)), i1 + 4, "^")
                    pd = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    mux = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    muy = hpost(1)
                    Print(12, "DESIGN PROCEDURE:" & vbLf)
                    If n = 1 Then Print(12, "LOAD COMBINATION:1.5DL+1.5LL" & vbLf)
                    If n = 2 Then Print(12, "LOAD COMBINATION:1.5DL+1.5WL" & vbLf)
                    If n = 3 Then Print(12, "LOAD COMBINATION:1.5DL-1.5WL" & vbLf)
                    If n = 4 Then Print(12, "LOAD COMBINATION:1.5DL+1.5EQ" & vbLf)
                    If n = 5 Then Print(12, "LOAD COMBINATION:1.5DL-1.5EQ" & vbLf)
                    If n = 6 Then Print(12, "LOAD COMBINATION:1.2DL+1.2LL+1.2WL" & vbLf)
                    If n = 7 Then Print(12, "LOAD COMBINATION:1.2DL+1.2LL-1.2WL" & vbLf)
                    If n = 8 Then Print(12, "LOAD COMBINATION:1.2DL+1.2LL+1.2EQ" & vbLf)
                    If n = 9 Then Print(12, "LOAD COMBINATION:1.2DL+1.2LL-1.2EQ" & vbLf)
                    If n = 10 Then Print(12, "LOAD COMBINATION:0.9DL+1.5EQ" & vbLf)
                    Print(12, "DESIGN FACTORED LOADS: Pu=" & pd & "KN. Mux=" & mux & "KN.M. Muy=" & muy & "KN.M." & vbLf)
                    ' DS2 supplies, in order: the two slenderness flags, the three load and moment
                    ' ratios, the steel percentage pc, the two chart moment ratios, Puz, Pu/Puz,
                    ' alfa and the interaction value.
                    i1 = InStr(1, ent4(i(k + 1)), "DS2", vbTextCompare)
                    hpost = NEXTSTR(ent4(i(k + 1)), i1 + 4, "^")
                    i2 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    i3 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    pd_fckd2 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    mux_fckd3 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    muy_fckd3 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    pc = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    mux1_fckd3 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    muy1_fckd3 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    puz = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    pu_puz = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    alfa = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    intrx = hpost(1)
                    sss = ""
                    ' A flag equal to 1 marks slenderness in that direction. If both are 1 the
                    ' text reads SLENDER-X+SLENDER-Y, and if neither is 1 the column is reported
                    ' as short.
                    If i2 = 1 Then sss = "SLENDER-X"
                    If i3 = 1 Then sss = sss + "+SLENDER-Y"
                    If sss = "" Then Print(12, "Short Column" & vbLf)
                    If sss <> "" Then Print(12, "Long Column-" & sss & vbLf)
                    ' 0.785 × t^2 is the area of a circle of diameter t. For example, pc = 1.2 and
                    ' t = 400 gives 0.012 × 0.785 × 160000 = 1507.2 mm2.
                    If NthField(ent5(j), 2, "^") = "C" Then
                        areq = (pc / 100) * 0.785 * t ^ 2
                        Print(12, "Pu/FckD2=" & CONVAL(pd_fckd2, 5, 3) & "Mux/FckD3=" & CONVAL(mux_fckd3, 5, 3) & "Muy/FckD3=" & CONVAL(muy_fckd3, 5, 3) & vbLf)
                        Print(12, "pc=" & pc & "% Areq=" & CONVAL(areq, 8, 0) & "mm2" & vbLf)
                        Print(12, "FROM CHARTS Mux1/FckD3=" & CONVAL(mux1_fckd3, 5, 3) & " Muy1/FckD3=" & CONVAL(muy1_fckd3, 5, 3) & vbLf)
                    Else
                        ' The rectangular area uses the width t and depth dy from the ent5 record.
                        ' For example, pc = 1 with 300 by 450 gives 1350 mm2.
                        areq = (pc / 100) * t * dy
                        Print(12, "Pu/Fckbd=" & CONVAL(pd_fckd2, 5, 3) & "Mux/Fckbd2=" & CONVAL(mux_fckd3, 5, 3) & "Muy/Fckbd2=" & CONVAL(muy_fckd3, 5, 3) & vbLf)
                        Print(12, "pc=" & pc & "% Areq=" & CONVAL(areq, 8, 0) & "mm2" & vbLf)
                        Print(12, "FROM CHARTS Mux1 / Fckbd2 = " & CONVAL(mux1_fckd3, 5, 3) & " Muy1 / Fckbd2 = " & CONVAL(muy1_fckd3, 5, 3) & vbLf)
                    End If
                    Print(12, "Puz=" & puz & "KN.Pu/Puz=" & pu_puz & "ALFA=" & alfa & vbLf)
                    Print(12, "(Mux/Mux1)^ALFA+(Muy/Muy1)^ALFA=" & intrx & "< 1.0 HENCE SAFE" & vbLf)
                    ' t and dy are overwritten here with DS3 values after areq has used them. The
                    ' next segment sets them again from ent5 when its type is R or C.
                    i1 = InStr(1, ent4(i(k + 1)), "DS3", vbTextCompare)
                    hpost = NEXTSTR(ent4(i(k + 1)), i1 + 4, "^")
                    t = CInt(hpost(1))
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    dy = CInt(hpost(1))
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    asx2 = CInt(hpost(1))
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    nbar1 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    dbar1 = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    ' The second bar group is optional. An empty field sets its count and diameter
                    ' to 0, which then selects the single-group text.
                    If hpost(1) <> "" Then nbar2 = hpost(1)
                    If hpost(1) = "" Then nbar2 = 0
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    If hpost(1) <> "" Then dbar2 = hpost(1)
                    If hpost(1) = "" Then dbar2 = 0
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    tiedia = hpost(1)
                    hpost = NEXTSTR(ent4(i(k + 1)), hpost(0), "^")
                    tiespc = hpost(1)
                    sss = "AREA OF STEEL=" & asx2 & "mm2"
                    ' For example, nbar1 = 4, dbar1 = 16, nbar2 = 2 and dbar2 = 12 print "MAIN
                    ' REINFORCEMENT:4#16+2#12".
                    If nbar2 = 0 Then sss1 = "MAIN REINFORCEMENT:" & nbar1 & "#" & dbar1
                    If nbar2 > 0 Then sss1 = "MAIN REINFORCEMENT:" & nbar1 & "#" & dbar1 & "+" & nbar2 & "#" & dbar2
                    ' sss2 contains an embedded line feed, so this one Print call writes both the
                    ' lateral and the ductile reinforcement lines.
                    sss2 = "LATERAL REINFORCEMENT: #" & tiedia & "TIES @" & tiespc & "mm. SPACING" & vbLf & "DUCTILE REINFORCEMENT: #" & tiedia & "TIES @ 110mm. SPACING 1/6 th Height of column"
                    Print(12, sss & vbLf)
                    Print(12, sss1 & vbLf)
                    Print(12, sss2 & vbLf)
                    Print(12, "--------------------------------------------------------------" & vbLf)
                Next
            Next
            FileClose(12)
        End If
        ' Committing a transaction that only read objects leaves the drawing unchanged.
        AcadSelectionSet.Dispose()
        tr.Commit()
        Finally
            ' The Finally block closes channel 12 and disposes the transaction whenever control
            ' leaves the Try block, including when an exception is thrown.
            FileClose(12)
            tr.Dispose()
        End Try
    End Sub
End Class
