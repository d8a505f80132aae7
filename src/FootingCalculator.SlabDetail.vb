' The SLABD command draws slab reinforcement bars and their labels onto 3D faces that carry slab
' data. It shows the slab form, asks for a selection, and then reads the layer name and the
' elevation limits from the form. It then opens model space for writing inside one transaction.
' For each selected 3DFACE, GETEXTDATA reads its VALLETRO extended data. Faces whose data contains
' "SLAB" and whose four corners all lie within the elevation limits are parsed, and crank, strgt
' and slbtx then draw bars and a label for slab types O, T and C. Every drawing call shares the
' same transaction and model space record, and these become permanent only at the single Commit
' after the loop.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Partial Public Class FootingCalculator
''' <summary>
''' The command runs in the active document, and every entity it creates goes into that document's
''' model space.
''' </summary>
<CommandMethod("SLABD")> Public Sub SLABD()
        SlabDetailForm.Show()
        ' Main SLABD routine. The settings are read from the slab selection form, the selected
        ' 3D faces whose "VALLETRO" extended data marks them as slabs are filtered by elevation,
        ' and the reinforcement bars are generated for each of them.

        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        ' Selection happens before any transaction is started, so a cancelled or empty prompt
        ' exits without creating anything.
        Dim acCurDb As Database = acDoc.Database
        Dim acSSet As SelectionSet
        Dim acSSPrompt As PromptSelectionResult
        acSSPrompt = acDoc.Editor.GetSelection()
        If acSSPrompt.Status <> PromptStatus.OK Then Exit Sub
        acSSet = acSSPrompt.Value
        Dim ss_count As Integer
        ss_count = acSSet.Count

        ' VB array bounds are inclusive, so this holds ss_count + 1 slots, while the loop fills
        ' only indexes 0 to ss_count - 1.
        Dim sel_memb(ss_count) As SelectedObject
        ' Matched slab strings are stored from index 1 upward, because nmemb is incremented before
        ' each store, so slot 0 is never written.
        Dim memb(5000) As String
        ' GETEXTDATA fills these buffers, and only draw_data(1) is read afterwards, as the slab
        ' description string.
        Dim rdata(1) As Object
        Dim draw_data(1) As Object
        Dim c_data(1) As Object
        Dim lrname As String, sdesc1 As String, sdesc2 As String, bardesc1 As String, bardesc2 As String
        Dim lzv As Single, uzv As Single, theta_real As Single, theta As Single, length_real As Single, length As Single
        Dim nslab As Integer, nmemb As Integer, slabno As Integer, bartp As Integer, lbsharp As Integer
        Dim lbar1 As Integer, lspac1 As Integer, lbar2 As Integer, lspac2 As Integer
        Dim p1 As Point3d, p2 As Point3d, p3 As Point3d, p4 As Point3d, p5 As Point3d, p6 As Point3d, p7 As Point3d, p8 As Point3d

        ' Now read in the settings and options from the slab selection form fields

        lrname = SlabDetailForm.lrname
        ' Both elevation limits are inclusive, and they are compared against the Z values of all
        ' four face corners further down.
        lzv = SlabDetailForm.lzv
        uzv = SlabDetailForm.uzv
        ' SetLayer is called before any bar or label is drawn.
        SetLayer(lrname)

        ' Loop to search the selected members (sel_memb) for faces in the proper elevation range

        Dim i As Integer
        Dim tr As Transaction
        ' One transaction covers every read and every entity drawn for all faces; if an exception
        ' escapes the loop before Commit, nothing is saved.
        tr = acCurDb.TransactionManager.StartTransaction()
        Dim acmemb As DBObject
        Dim etype As String
        Dim acBlkTblm As BlockTable
        Dim acBlkTblRecm As BlockTableRecord
        acBlkTblm = tr.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)
        ' Model space is opened for write once and the same record is passed to every crank, strgt
        ' and slbtx call, which add their entities through tr.
        acBlkTblRecm = tr.GetObject(acBlkTblm(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim face1 As Face
        ' nmemb counts only the faces that pass both the SLAB test and the elevation test.
        nmemb = 0

        For i = 0 To ss_count - 1
            sel_memb(i) = acSSet(i)
            ' The DXF class name identifies 3D faces without opening or casting the object first.
            etype = sel_memb(i).ObjectId.ObjectClass.DxfName
            acmemb = tr.GetObject(sel_memb(i).ObjectId, OpenMode.ForRead)

            ' Check whether the selected member(s) belong to the elevation range (lzv to uzv)

            If (etype = "3DFACE") Then
                ' The cast to Face succeeds because the DXF name was checked on the line above.
                face1 = acmemb
                p5 = face1.GetVertexAt(0)
                p6 = face1.GetVertexAt(1)
                p7 = face1.GetVertexAt(2)
                p8 = face1.GetVertexAt(3)
                ' Rounding to three decimals goes through a formatted string that is converted
                ' back to Double; for example, a Z of 2.9999997 becomes 3.000, so a face sitting
                ' at uzv = 3 passes the range test.
                p5 = New Point3d(Format(p5.X, "#0.000"), Format(p5.Y, "#0.000"), Format(p5.Z, "#0.000"))
                p6 = New Point3d(Format(p6.X, "#0.000"), Format(p6.Y, "#0.000"), Format(p6.Z, "#0.000"))
                p7 = New Point3d(Format(p7.X, "#0.000"), Format(p7.Y, "#0.000"), Format(p7.Z, "#0.000"))
                p8 = New Point3d(Format(p8.X, "#0.000"), Format(p8.Y, "#0.000"), Format(p8.Z, "#0.000"))
                ' Read the extended data corresponding to the member and check for "SLAB" type member
                Call GETEXTDATA(acmemb, rdata, draw_data, "VALLETRO")
                ' InStr returns the match position, and any non-zero position counts as True;
                ' vbTextCompare makes the match ignore case, so "slab" also qualifies.
                If (InStr(1, draw_data(1), "SLAB", vbTextCompare)) Then
                    ' All four corners must lie within lzv to uzv inclusive, so a face that
                    ' crosses either limit is skipped entirely.
                    If (p5.Z <= uzv And p6.Z <= uzv And p7.Z <= uzv And p8.Z <= uzv And p5.Z >= lzv And p6.Z >= lzv And p7.Z >= lzv And p8.Z >= lzv) Then
                        nmemb = nmemb + 1
                        memb(nmemb) = draw_data(1)

                        ' sdesc1 holds the slab type

                        sdesc1 = NthField(memb(nmemb), 3, "^")

                        ' Extended data layout: split on "^", field 2 is the slab number, field 3 is
                        ' the slab type and field 7 is bartp. The second ";" section holds lbsharp
                        ' and then size and spacing for two bars.
                        If (sdesc1 = "O") Then

                            ' Type O slabs

                            slabno = CInt(NthField(memb(nmemb), 2, "^"))
                            ' CInt throws on a non-numeric field, which ends the command before
                            ' Commit, so nothing from this run is kept.
                            bartp = CInt(NthField(memb(nmemb), 7, "^"))
                            sdesc2 = NthField(memb(nmemb), 2, ";")
                            lbsharp = CInt(NthField(sdesc2, 1, "^"))
                            lbar1 = CInt(NthField(sdesc2, 2, "^"))          ' First bar size
                            lspac1 = CInt(NthField(sdesc2, 3, "^"))         ' First bar spacing
                            lbar2 = CInt(NthField(sdesc2, 4, "^"))          ' Second bar size
                            lspac2 = CInt(NthField(sdesc2, 5, "^"))         ' Second bar spacing
                            ' Worked example: if sdesc2 is "2^12^150^10^200", then lbsharp = 2,
                            ' bardesc1 = "#12@150" and bardesc2 = "#10@200".
                            bardesc1 = "#" & lbar1 & "@" & lspac1           ' First bar description
                            bardesc2 = "#" & lbar2 & "@" & lspac2        ' Second bar description

                            ' Calculate the mid points of the face edges

                            p1 = New Point3d((p5.X + p6.X) / 2.0, (p5.Y + p6.Y) / 2.0, (p5.Z + p6.Z) / 2.0)
                            p2 = New Point3d((p6.X + p7.X) / 2.0, (p6.Y + p7.Y) / 2.0, (p6.Z + p7.Z) / 2.0)
                            p3 = New Point3d((p7.X + p8.X) / 2.0, (p7.Y + p8.Y) / 2.0, (p7.Z + p8.Z) / 2.0)
                            p4 = New Point3d((p8.X + p5.X) / 2.0, (p8.Y + p5.Y) / 2.0, (p8.Z + p5.Z) / 2.0)

                            ' Angles and lengths of the two center lines of the face

                            theta_real = GETANG(p4, p2)
                            theta = GETANG(p1, p3)
                            length_real = Dist3d(p4, p2)
                            length = Dist3d(p1, p3)

                            ' Case 1 : length_real <= length and bartp <= 2

                            If ((length_real <= length) And (bartp <= 2)) Then

                                ' Here the cranked bar runs along the shorter center line and the
                                ' straight bar along the longer one. In all four O cases, the
                                ' crank argument is a quarter of the shorter center line.
                                crank(p4, p2, bardesc1, length_real / 4.0, acBlkTblRecm, tr)

                                strgt(p1, p3, bardesc2, acBlkTblRecm, tr)

                                ' The two angle tests are complementary, so exactly one label is
                                ' written per case. At 180 degrees or more, the label is anchored
                                ' at p1 and its second angle is turned by 180 degrees.
                                If (RadiansToDegrees(theta_real)) < 180.0 Then
                                    slbtx(p4, theta_real, theta, slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If (RadiansToDegrees(theta_real)) >= 180.0 Then
                                    slbtx(p1, theta, theta_real + DegreesToRadians(180), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                            ' Case 2: length_real > length and bartp <= 2

                            If (length_real > length) And (bartp <= 2) Then

                                ' For the 4 by 2 rectangle, this case applies: a crank along p1-p3
                                ' with argument 2 / 4 = 0.5, and a straight bar along p4-p2.
                                crank(p1, p3, bardesc1, length / 4, acBlkTblRecm, tr)

                                strgt(p4, p2, bardesc2, acBlkTblRecm, tr)

                                If RadiansToDegrees(theta_real) < 180.0 Then
                                    slbtx(p4, theta_real, theta, slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If RadiansToDegrees(theta_real) >= 180.0 Then
                                    slbtx(p1, theta, theta_real + DegreesToRadians(180), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                            ' Case 3: length_real <= length and bartp > 2

                            If (length_real <= length) And (bartp > 2) Then

                                ' With bartp above 2, the cranked bar moves to the longer center
                                ' line, while its crank argument stays a quarter of the shorter
                                ' one.
                                crank(p1, p3, bardesc1, length_real / 4.0, acBlkTblRecm, tr)

                                strgt(p4, p2, bardesc2, acBlkTblRecm, tr)

                                If RadiansToDegrees(theta_real) < 180.0 Then
                                    slbtx(p4, theta_real, theta, slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If RadiansToDegrees(theta_real) >= 180.0 Then
                                    slbtx(p1, theta, theta_real + DegreesToRadians(180), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                            ' Case 4: length_real > length and bartp > 2

                            If (length_real > length) And (bartp > 2) Then

                                ' The four O cases are mutually exclusive and cover every
                                ' combination of length comparison and bartp, so each O slab gets
                                ' exactly one cranked bar and one straight bar.
                                crank(p4, p2, bardesc1, length / 4, acBlkTblRecm, tr)

                                strgt(p1, p3, bardesc2, acBlkTblRecm, tr)

                                If RadiansToDegrees(theta_real) < 180.0 Then
                                    slbtx(p4, theta_real, theta, slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If RadiansToDegrees(theta_real) >= 180.0 Then
                                    slbtx(p1, theta, theta_real + DegreesToRadians(180), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                        End If

                        If (sdesc1 = "T") Then

                            ' Type T slabs

                            slabno = CInt(NthField(memb(nmemb), 2, "^"))
                            bartp = CInt(NthField(memb(nmemb), 7, "^"))
                            ' T slabs read the same field layout as O slabs, but here bartp does
                            ' not affect which bars are drawn.
                            sdesc2 = NthField(memb(nmemb), 2, ";")
                            lbsharp = CInt(NthField(sdesc2, 1, "^"))
                            lbar1 = CInt(NthField(sdesc2, 2, "^"))            ' First bar size
                            lspac1 = CInt(NthField(sdesc2, 3, "^"))           ' First bar spacing
                            lbar2 = CInt(NthField(sdesc2, 4, "^"))            ' Second bar size
                            lspac2 = CInt(NthField(sdesc2, 5, "^"))           ' Second bar spacing
                            bardesc1 = "#" & lbar1 & "@" & lspac1             ' First bar description
                            bardesc2 = "#" & lbar2 & "@" & lspac2          ' Second bar description

                            ' Calculate the mid points of the face edges

                            p1 = New Point3d((p5.X + p6.X) / 2.0, (p5.Y + p6.Y) / 2.0, (p5.Z + p6.Z) / 2.0)
                            p2 = New Point3d((p6.X + p7.X) / 2.0, (p6.Y + p7.Y) / 2.0, (p6.Z + p7.Z) / 2.0)
                            p3 = New Point3d((p7.X + p8.X) / 2.0, (p7.Y + p8.Y) / 2.0, (p7.Z + p8.Z) / 2.0)
                            p4 = New Point3d((p8.X + p5.X) / 2.0, (p8.Y + p5.Y) / 2.0, (p8.Z + p5.Z) / 2.0)

                            ' Angles and lengths of the two center lines of the face

                            theta_real = GETANG(p4, p2)
                            theta = GETANG(p1, p3)
                            length_real = Dist3d(p4, p2)
                            length = Dist3d(p1, p3)

                            ' Case 1 : length_real <= length

                            If (length_real <= length) Then

                                ' Case 1a: length <= 2 * length_real

                                If (length / length_real <= 2.0) Then
                                    ' Both center lines get cranked bars when neither is more than
                                    ' twice the other. For example, length 3 and length_real 2
                                    ' give a ratio of 1.5, so this branch runs.
                                    crank(p4, p2, bardesc1, length_real / 4.0, acBlkTblRecm, tr)

                                    crank(p1, p3, bardesc2, length / 4.0, acBlkTblRecm, tr)
                                End If

                                ' Case 1b : length > 2 * length_real

                                If (length / length_real) > 2.0 Then
                                    ' When the longer line is more than twice the shorter, only
                                    ' the shorter line is cranked. For example, length 5 and
                                    ' length_real 2 give 2.5, so p1-p3 gets a straight bar. A zero
                                    ' length_real makes this Single division give infinity, which
                                    ' also lands here.
                                    crank(p4, p2, bardesc1, length_real / 4.0, acBlkTblRecm, tr)

                                    strgt(p1, p3, bardesc2, acBlkTblRecm, tr)

                                End If

                                If (RadiansToDegrees(theta_real)) < 180.0 Then
                                    slbtx(p4, theta_real, theta, slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If (RadiansToDegrees(theta_real)) >= 180.0 Then
                                    slbtx(p1, theta, theta_real + DegreesToRadians(180), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                            ' Case 2 : length_real > length

                            If (length_real > length) Then

                                ' Case 2a: length_real <= 2 * length

                                If (length_real / length) <= 2.0 Then
                                    ' This mirrors case 1a with the roles of the two center lines
                                    ' swapped, and the crank argument for each bar is a quarter of
                                    ' its own line.
                                    crank(p1, p3, bardesc1, length / 4.0, acBlkTblRecm, tr)

                                    crank(p4, p2, bardesc2, length_real / 4.0, acBlkTblRecm, tr)

                                End If

                                ' Case 2b: length_real > 2 * length

                                If (length_real / length) > 2.0 Then

                                    ' Only the shorter p1-p3 line is cranked here, and the longer
                                    ' p4-p2 line gets a straight bar.
                                    crank(p1, p3, bardesc1, length / 4.0, acBlkTblRecm, tr)
                                    strgt(p4, p2, bardesc2, acBlkTblRecm, tr)

                                End If

                                ' The label placement is the same as in the O slab cases and is
                                ' applied once, after whichever sub-case drew the bars.
                                If RadiansToDegrees(theta_real) < 180.0 Then
                                    slbtx(p4, theta_real, theta, slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If RadiansToDegrees(theta_real) >= 180.0 Then
                                    slbtx(p1, theta, theta_real + DegreesToRadians(180), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                        End If

                        ' Type C slabs: bartp (1 to 4) selects the edge from which the bars start.

                        If (sdesc1 = "C") Then

                            slabno = CInt(NthField(memb(nmemb), 2, "^"))
                            bartp = CInt(NthField(memb(nmemb), 7, "^"))
                            sdesc2 = NthField(memb(nmemb), 2, ";")
                            lbsharp = CInt(NthField(sdesc2, 1, "^"))
                            lbar1 = CInt(NthField(sdesc2, 2, "^"))            ' First bar size
                            lspac1 = CInt(NthField(sdesc2, 3, "^"))           ' First bar spacing
                            lbar2 = CInt(NthField(sdesc2, 4, "^"))            ' Second bar size
                            lspac2 = CInt(NthField(sdesc2, 5, "^"))           ' Second bar spacing
                            ' C slabs use only straight bars, so "(top)" is appended to both
                            ' descriptions.
                            bardesc1 = "#" & lbar1 & "@" & lspac1 & "(top)"   ' First bar description
                            bardesc2 = "#" & lbar2 & "@" & lspac2 & "(top)" ' Second bar description

                            ' Calculate the mid points of the face edges

                            p1 = New Point3d((p5.X + p6.X) / 2.0, (p5.Y + p6.Y) / 2.0, (p5.Z + p6.Z) / 2.0)
                            p2 = New Point3d((p6.X + p7.X) / 2.0, (p6.Y + p7.Y) / 2.0, (p6.Z + p7.Z) / 2.0)
                            p3 = New Point3d((p7.X + p8.X) / 2.0, (p7.Y + p8.Y) / 2.0, (p7.Z + p8.Z) / 2.0)
                            p4 = New Point3d((p8.X + p5.X) / 2.0, (p8.Y + p5.Y) / 2.0, (p8.Z + p5.Z) / 2.0)

                            ' Case 1: bartp = 1

                            If (bartp = 1) Then
                                ' theta_real is reused here as the direction from p1 toward p3,
                                ' not as the p4-p2 angle used for O and T slabs.
                                theta_real = GETANG(p1, p3)
                                ' polar3d takes the angle in degrees, so adding 180 moves p1 0.1
                                ' units away from p3. The first bar therefore starts just beyond
                                ' the v0-v1 edge midpoint.
                                p1 = polar3d(p1, RadiansToDegrees(theta_real) + 180.0, 0.1)

                                strgt(p1, p3, bardesc1, acBlkTblRecm, tr)

                                strgt(p4, p2, bardesc2, acBlkTblRecm, tr)

                                ' The label follows the second bar's line. Its second angle is the
                                ' line angle plus 90 degrees, or plus 270 degrees when anchored at
                                ' p2.
                                theta = GETANG(p4, p2)
                                If (RadiansToDegrees(theta)) < 180.0 Then
                                    slbtx(p4, theta, theta + DegreesToRadians(90), slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If (RadiansToDegrees(theta)) >= 180.0 Then
                                    slbtx(p2, theta + DegreesToRadians(180), theta + DegreesToRadians(270), slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                            End If

                            ' Case 2: bartp = 2
                            If (bartp = 2) Then
                                ' bartp 2 extends the first bar past p2 on edge v1-v2, and the
                                ' second bar and the label follow p1-p3.
                                theta_real = GETANG(p2, p4)
                                p2 = polar3d(p2, RadiansToDegrees(theta_real) + 180.0, 0.1)

                                strgt(p2, p4, bardesc1, acBlkTblRecm, tr)

                                strgt(p1, p3, bardesc2, acBlkTblRecm, tr)

                                theta = GETANG(p1, p3)
                                If (RadiansToDegrees(theta)) < 180.0 Then
                                    slbtx(p1, theta, theta + DegreesToRadians(90), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                                If RadiansToDegrees(theta) >= 180.0 Then
                                    slbtx(p3, theta + DegreesToRadians(180), theta + DegreesToRadians(270), slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                            End If


                            ' Case 3: bartp = 3

                            If (bartp = 3) Then
                                ' bartp 3 extends the first bar past p3 on edge v2-v3 and
                                ' otherwise matches bartp 1.
                                theta_real = GETANG(p3, p1)
                                p3 = polar3d(p3, RadiansToDegrees(theta_real) + 180.0, 0.1)

                                strgt(p3, p1, bardesc1, acBlkTblRecm, tr)

                                strgt(p4, p2, bardesc2, acBlkTblRecm, tr)
                                theta = GETANG(p4, p2)
                                If (RadiansToDegrees(theta)) < 180.0 Then
                                    slbtx(p4, theta, theta + DegreesToRadians(90), slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If RadiansToDegrees(theta) >= 180.0 Then
                                    slbtx(p2, theta + DegreesToRadians(180), theta + DegreesToRadians(270), slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                            End If

                            ' Case 4: bartp = 4

                            If (bartp = 4) Then
                                ' bartp 4 extends the first bar past p4 on edge v3-v0 and
                                ' otherwise matches bartp 2. A bartp outside 1 to 4 draws nothing
                                ' for a C slab.
                                theta_real = GETANG(p4, p2)
                                p4 = polar3d(p4, RadiansToDegrees(theta_real) + 180.0, 0.1)

                                strgt(p4, p2, bardesc1, acBlkTblRecm, tr)

                                strgt(p1, p3, bardesc2, acBlkTblRecm, tr)
                                theta = GETANG(p1, p3)
                                If (RadiansToDegrees(theta)) < 180.0 Then
                                    slbtx(p1, theta, theta + DegreesToRadians(90), slabno, lbsharp, acBlkTblRecm, tr)
                                End If
                                If RadiansToDegrees(theta) >= 180.0 Then
                                    slbtx(p3, theta + DegreesToRadians(180), theta + DegreesToRadians(270), slabno, lbsharp, acBlkTblRecm, tr)
                                End If

                            End If

                        End If

                    End If

                End If

            End If

        Next i

        ' nmemb equals the number of faces that passed both the SLAB test and the elevation test.
        nslab = nmemb   ' Number of slab members found
        acSSet.Dispose()
        ' Commit makes every bar and label drawn during the loop permanent in one step.
        tr.Commit()


    End Sub

End Class
