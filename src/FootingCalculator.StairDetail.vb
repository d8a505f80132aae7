' Implements the STAIRD command, which draws a side section of a staircase for each selected 3D
' face. For each face it measures the rise and run of the sloped edge and passes them to the
' pfstaird form. It then reads the slab design from the face's "VALLETRO" extended data and asks
' for a start point. From the form's tread, riser, step count, landing length and layer it draws
' the steps, landing, dimensions, end boxes, waist soffit and bar lines into model space. Every
' entity goes through one transaction that is committed once, after all faces are processed.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Partial Public Class FootingCalculator

    <CommandMethod("STAIRD")>
    Public Sub STAIRD()

        Dim FirstCorner, TopCorner, SecCorner, BottomCorner As Point3d
        Dim a, b, c, d As Point3d
        Dim slabno, mainwt, waistthk, a1, a2, a3, a4, Steps, labelstep, PStep, Hstep As Integer
        Dim VD, HD, TR, RS, LD, diffrnc, Vdiff, pitchang, Hyp2 As Single
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDB As Database = acDoc.Database
        Dim selSet As SelectionSet
        ' Pressing Esc or selecting nothing ends the command before any transaction is opened.
        Dim promptResult As PromptSelectionResult = acDoc.Editor.GetSelection
        If promptResult.Status <> PromptStatus.OK Then Exit Sub
        selSet = promptResult.Value
        Dim cnt As Integer = selSet.Count
        Dim selObjects(cnt - 1) As SelectedObject
        Dim slabrec, slabdesign, pan1, pan2, current_layer, annotat As String
        Dim databuf(1) As Object
        Dim resblk_result(1) As Object
        Dim dbobject As DBObject

        ' Model space is opened for write once, and each drawing helper below adds its entities
        ' through acTrans.
        Using acTrans As Transaction = acCurDB.TransactionManager.StartTransaction()
        Dim acBlkTbl As BlockTable
        acBlkTbl = acTrans.GetObject(acCurDB.BlockTableId, OpenMode.ForRead)
        Dim btrecord As BlockTableRecord
        btrecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim objclsname As String
        Dim i As Integer
        For i = 0 To cnt - 1
            selObjects(i) = selSet(i)
            ' DxfName tests the type before the object is read. Only "3DFACE" entries produce a
            ' drawing, and every other selected object is opened and then skipped.
            objclsname = selObjects(i).ObjectId.ObjectClass.DxfName
            dbobject = acTrans.GetObject(selObjects(i).ObjectId, OpenMode.ForRead)

            If objclsname = "3DFACE" Then
                Dim face As Face
                face = dbobject
                ' Gets the vertices of the 3D face
                a = face.GetVertexAt(0)
                b = face.GetVertexAt(1)
                c = face.GetVertexAt(2)
                d = face.GetVertexAt(3)
                ' Format rounds each coordinate to three decimals as text, which converts back to
                ' Double. Z values that differ by less than 0.0005, such as 1.2344 and 1.2341
                ' (both "1.234"), then compare equal in the next test.
                a = New Point3d(Format(a.X, "#0.000"), Format(a.Y, "#0.000"), Format(a.Z, "#0.000"))
                b = New Point3d(Format(b.X, "#0.000"), Format(b.Y, "#0.000"), Format(b.Z, "#0.000"))
                c = New Point3d(Format(c.X, "#0.000"), Format(c.Y, "#0.000"), Format(c.Z, "#0.000"))
                d = New Point3d(Format(d.X, "#0.000"), Format(d.Y, "#0.000"), Format(d.Z, "#0.000"))
                ' If a and b share a Z, edge a-b is level, so edge b-c is measured instead. For
                ' example, a=(0,0,0) and b=(3,0,1.5) give VD 1.5 and HD 3.
                If b.Z <> a.Z Then
                    VD = Math.Abs(b.Z - a.Z)
                    HD = CSng(Dist2d(a, b))
                Else
                    VD = Math.Abs(c.Z - b.Z)
                    HD = CSng(Dist2d(b, c))
                End If
                ' The form receives the measured run and rise. Its LRNAME, tr, rs, ns and ld
                ' values are read after the start point is picked.
                pfstaird.Hdist = HD
                pfstaird.Vdist = VD

                pfstaird.Show()

                Dim startres As PromptPointResult
                Dim startopts As PromptPointOptions
                Dim startpt_stair As Point3d
                Dim endbox1, endbox2, endbox3, endbox4 As Point2d
                Dim steppt, Thrdhgt, lastpt As Point2d
                Dim startbox1, startbox2, startbox3, startbox4 As Point2d
                Dim ldrstartpt, ldrendpt, MidptofLdr, MidptofLdr2, ldrstartpt2, ldrendpt2 As Point3d
                Dim dimpt1, dimpt2, dimtxtpt As Point3d
                Dim interior_corner1, interior_corner2, interior_corner3, interior_corner4 As Point3d
                Dim fct2_ldr1, fct2_ldr2, dtxtpnt, st_pl2 As Point3d
                Dim tpobj11, tpobj12, xpt As Point3d
                Dim landbar1, landbar2, xpt2 As Point3d
                Dim flighttop, landingend As Point3d

                ' Reads the "VALLETRO" extended data. Field 1 of the ";" list is a "^" list
                ' holding slabno at position 2. Field 2 is a "^" list holding
                ' waistthk (1), a1 to a4 (2-5) and mainwt (7). CInt throws if any of these
                ' fields is empty or not numeric.
                GETEXTDATA(dbobject, databuf, resblk_result, "VALLETRO")
                slabrec = NthField(resblk_result(1), 1, ";")
                slabdesign = NthField(resblk_result(1), 2, ";")
                slabno = CInt(NthField(slabrec, 2, "^"))
                mainwt = CInt(NthField(slabdesign, 7, "^"))
                waistthk = CInt(NthField(slabdesign, 1, "^"))
                a1 = CInt(NthField(slabdesign, 2, "^"))
                a2 = CInt(NthField(slabdesign, 3, "^"))
                a3 = CInt(NthField(slabdesign, 4, "^"))
                a4 = CInt(NthField(slabdesign, 5, "^"))
                ' These bar labels are built from the extended data. For example, a1=12 and a2=150
                ' give "#12@150", and PlaceText places them along the sloped bottom bar.
                pan1 = "#" & a1 & "@" & a2
                pan2 = "#" & a3 & "@" & a4

                startopts = New PromptPointOptions("")
                startopts.Message = vbLf & "pick point to start staircase detailing:"
                startres = acDoc.Editor.GetPoint(startopts)
                ' Cancel ends the run; sections already drawn are kept.
                If startres.Status = PromptStatus.Cancel Then Exit For
                startpt_stair = startres.Value
                current_layer = pfstaird.LRNAME
                ' The layer is set before any entity of this section is drawn.
                SetLayer(current_layer)
                endbox1 = New Point2d(startpt_stair.X, startpt_stair.Y)
                steppt = New Point2d(startpt_stair.X, startpt_stair.Y)
                ' The form values go through ToString and then a numeric conversion, so a
                ' non-numeric entry throws here.
                TR = CSng(pfstaird.tr.ToString)
                RS = CSng(pfstaird.rs.ToString)
                Steps = CInt(pfstaird.ns.ToString)
                ' CInt rounds halves to even. So 5 steps label step 2, 7 steps label step 4, and 1
                ' step gives 0, which means no step gets leaders.
                labelstep = CInt(Steps / 2)
                PStep = 0
                ' Each step is a riser of RS then a tread of TR. steppt moves to the
                ' tread end, so after the loop it is Steps*TR right of and Steps*RS above the
                ' picked point. For example, 3 steps of 0.3 by 0.15 end at +0.9, +0.45.
                For Hstep = 1 To Steps

                    PStep = PStep + 1
                    Thrdhgt = New Point2d(steppt.X, steppt.Y + RS)
                    lastpt = New Point2d(Thrdhgt.X + TR, Thrdhgt.Y)
                    ' Riser and tread are drawn as one colour-4 polyline from the current step
                    ' corner.
                    drawpline2(steppt, Thrdhgt, lastpt, 4, btrecord, acTrans)
                    If PStep = labelstep Then

                        ' The riser leader starts mid-riser and bends 0.25 left and 0.05 up to
                        ' carry the RS text. The tread leader starts mid-tread and rises 0.25 to
                        ' carry the TR text.
                        ldrstartpt = New Point3d(steppt.X, steppt.Y + (RS / 2), 0.0#)
                        ldrendpt = New Point3d(Thrdhgt.X + (TR / 2), Thrdhgt.Y, 0.0#)
                        MidptofLdr = New Point3d(ldrstartpt.X - 0.25, ldrstartpt.Y + 0.05, 0.0#)
                        MidptofLdr2 = New Point3d(MidptofLdr.X - 0.05, MidptofLdr.Y, 0.0#)
                        drawldr(ldrstartpt, MidptofLdr, MidptofLdr2, 7, 0.5, btrecord, acTrans)
                        actext1(CStr(RS), MidptofLdr2, 0.09, 0, 7, 2, btrecord, acTrans)
                        ldrstartpt2 = New Point3d(ldrendpt.X - 0.05, ldrendpt.Y + 0.25, 0)
                        ldrendpt2 = New Point3d(ldrstartpt2.X - 0.05, ldrstartpt2.Y, 0)
                        drawldr(ldrendpt, ldrstartpt2, ldrendpt2, 7, 0.5, btrecord, acTrans)
                        actext1(CStr(TR), ldrendpt2, 0.09, 0, 7, 2, btrecord, acTrans)
                    End If
                    steppt = lastpt

                Next
                ' This horizontal dimension sits 0.5 above the top tread end and runs back to the
                ' picked X, so its value is Steps*TR. For example, 3 treads of 0.3 show "0.90".
                dimpt1 = New Point3d(steppt.X, steppt.Y + 0.5, 0)
                dimpt2 = New Point3d(startpt_stair.X, dimpt1.Y, 0)
                dimtxtpt = New Point3d((dimpt1.X + dimpt2.X) / 2, dimpt1.Y, 0)
                diffrnc = dimpt1.X - dimpt2.X
                ' Assigning the formatted string back to a Single stores the value rounded to two
                ' decimals.
                diffrnc = Format(diffrnc, "#0.00")
                annotat = Format(diffrnc, "#0.00")
                drawdim(dimpt2, dimpt1, dimtxtpt, 7, 0.5, annotat, btrecord, acTrans, acCurDB)

                LD = pfstaird.ld.ToString
                ' The landing is a level line of length LD from the top tread end. Thrdhgt now
                ' holds the landing end, which the end box and soffit lines below depend on.
                Thrdhgt = New Point2d(steppt.X + LD, steppt.Y)
                drawpline2(steppt, Thrdhgt, Thrdhgt, 4, btrecord, acTrans)
                dimpt2 = New Point3d(Thrdhgt.X, Thrdhgt.Y + 0.5, 0.0#)
                dimtxtpt = New Point3d((dimpt1.X + dimpt2.X) / 2, dimpt1.Y, 0.0#)
                diffrnc = dimpt2.X - dimpt1.X
                diffrnc = Format(diffrnc, "#0.00")
                annotat = Format(diffrnc, "#0.00")
                drawdim(dimpt1, dimpt2, dimtxtpt, 7, 0.5, annotat, btrecord, acTrans, acCurDB)

                'vertical dimension of the stair rise
                dimpt1 = startpt_stair
                ' The vertical dimension runs from the picked point to the top tread height, so
                ' its value is Steps*RS.
                dimpt2 = New Point3d(startpt_stair.X, steppt.Y, 0.0#)
                dimtxtpt = New Point3d(dimpt1.X, (dimpt1.Y + dimpt2.Y) / 2, 0.0#)
                Vdiff = dimpt2.Y - dimpt1.Y
                Vdiff = Format(Vdiff, "#0.00")
                annotat = Format(Vdiff, "#0.00")
                drawdim(dimpt1, dimpt2, dimtxtpt, 7, 0.5, annotat, btrecord, acTrans, acCurDB)

                ' The start box is 0.25 wide and 0.5 deep. Its right edge lies on the picked X and
                ' its top lies at the picked Y, and two diagonals cross it. Its left and right
                ' edges are reused below as cut lines for the soffit and bars.
                startbox1 = New Point2d(startpt_stair.X - 0.25, startpt_stair.Y)
                startbox2 = New Point2d(startbox1.X, startbox1.Y - 0.5)
                startbox3 = New Point2d(startbox2.X + 0.25, startbox2.Y)
                startbox4 = New Point2d(startbox3.X, startbox3.Y + 0.5)
                drawpline1(startbox1, startbox2, startbox3, startbox4, 4, True, btrecord, acTrans)
                interior_corner1 = New Point3d(startbox1.X, startbox1.Y, 0.0#)
                interior_corner2 = New Point3d(startbox2.X, startbox2.Y, 0.0#)
                interior_corner3 = New Point3d(startbox3.X, startbox3.Y, 0.0#)
                interior_corner4 = New Point3d(startbox4.X, startbox4.Y, 0.0#)
                acline1(interior_corner1, interior_corner3, 4, btrecord, acTrans)
                acline1(interior_corner2, interior_corner4, 4, btrecord, acTrans)

                ' to get angle of two pts
                fct2_ldr1 = startpt_stair
                ' pitchang is the angle of the line from the picked point to the top tread end.
                ' It is passed through RadiansToDegrees wherever polar3d takes it.
                fct2_ldr2 = New Point3d(steppt.X, steppt.Y, 0.0#)
                pitchang = GETANG(fct2_ldr1, fct2_ldr2)
                Hyp2 = CSng(Dist2d(fct2_ldr1, fct2_ldr2))
                dtxtpnt = polar3d(fct2_ldr1, RadiansToDegrees(pitchang), Hyp2 * 0.75)
                ' waistthk is in millimetres and is divided by 1000 for drawing units, so
                ' 150 becomes 0.15. This offset runs perpendicular to the pitch line, on the
                ' side 90 degrees clockwise from it.
                st_pl2 = polar3d(dtxtpnt, RadiansToDegrees(pitchang) - 90, waistthk / 1000)
                ' The dimension spans exactly waistthk/1000 across the waist, with text such as
                ' "150mm".
                drawdim(dtxtpnt, st_pl2, st_pl2, 7, 0.5, waistthk & "mm", btrecord, acTrans, acCurDB)

                ' The end box has the same size as the start box, with its right edge on the
                ' landing end.
                endbox1 = New Point2d(Thrdhgt.X - 0.25, Thrdhgt.Y)
                endbox2 = New Point2d(endbox1.X, endbox1.Y - 0.5)
                endbox3 = New Point2d(endbox2.X + 0.25, endbox2.Y)
                endbox4 = New Point2d(endbox3.X, endbox3.Y + 0.5)

                drawpline1(endbox1, endbox2, endbox3, endbox4, 4, True, btrecord, acTrans)
                interior_corner1 = New Point3d(endbox1.X, endbox1.Y, 0.0#)
                interior_corner2 = New Point3d(endbox2.X, endbox2.Y, 0.0#)
                interior_corner3 = New Point3d(endbox3.X, endbox3.Y, 0.0#)
                interior_corner4 = New Point3d(endbox4.X, endbox4.Y, 0.0#)
                acline1(interior_corner1, interior_corner3, 4, btrecord, acTrans)
                acline1(interior_corner2, interior_corner4, 4, btrecord, acTrans)

                ' The landing soffit lies waistthk/1000 below the landing top and spans from the
                ' flight top X to the landing end X.
                tpobj11 = New Point3d(steppt.X, steppt.Y - waistthk / 1000, 0.0#)
                tpobj12 = New Point3d(Thrdhgt.X, Thrdhgt.Y - waistthk / 1000, 0.0#)
                ' Both pitch-line ends are shifted by the same perpendicular offset, which gives
                ' the sloped soffit line.
                fct2_ldr1 = polar3d(fct2_ldr1, RadiansToDegrees(pitchang) - 90, waistthk / 1000)
                fct2_ldr2 = polar3d(fct2_ldr2, RadiansToDegrees(pitchang) - 90, waistthk / 1000)
                ' xpt is the kink where the sloped soffit meets the landing soffit. The soffit is
                ' drawn from the shifted start point to the kink and then on to the landing end.
                xpt = INTERS(fct2_ldr1, fct2_ldr2, tpobj11, tpobj12)
                acline1(fct2_ldr1, xpt, 4, btrecord, acTrans)
                acline1(xpt, tpobj12, 4, btrecord, acTrans)
                ' The segment startbox3-startbox4 is the vertical through the picked point, so
                ' this extends the sloped soffit back to the picked X.
                xpt = INTERS(fct2_ldr1, fct2_ldr2, startbox3, startbox4)
                acline1(fct2_ldr1, xpt, 4, btrecord, acTrans)

                fct2_ldr1 = polar3d(fct2_ldr1, RadiansToDegrees(pitchang) + 90, 0.02)
                fct2_ldr2 = polar3d(fct2_ldr2, RadiansToDegrees(pitchang) + 90, 0.02)
                landbar1 = polar3d(tpobj11, 90, 0.02)
                landbar2 = polar3d(tpobj12, 90, 0.02)
                ' The sloped bottom bar runs from the start box's left edge, 0.25 left of the
                ' picked X, to the kink of the two bar lines. The landing bar then continues to
                ' the landing end. Both are drawn in colour 5.
                xpt = INTERS(fct2_ldr1, fct2_ldr2, startbox1, startbox2)
                xpt2 = INTERS(fct2_ldr1, fct2_ldr2, landbar1, landbar2)
                acline1(xpt, xpt2, 5, btrecord, acTrans)
                distri(xpt, xpt2, 1, btrecord, acTrans)
                PlaceText(xpt, xpt2, pan1, pan2, btrecord, acTrans)
                acline1(xpt2, landbar2, 5, btrecord, acTrans)
                distri(xpt2, landbar2, 1, btrecord, acTrans)

                flighttop = New Point3d(steppt.X, steppt.Y, 0.0#)
                landingend = New Point3d(Thrdhgt.X, Thrdhgt.Y, 0.0#)
                ' The top bar line lies 0.02 below the pitch line. It is drawn only over the first
                ' 20% of its length, from the start box edge, and from 80% onward to the landing
                ' end. For example, with Hyp2 = 1.0 the gap runs from 0.2 to 0.8.
                fct2_ldr1 = polar3d(startpt_stair, RadiansToDegrees(pitchang) - 90, 0.02)
                fct2_ldr2 = polar3d(flighttop, RadiansToDegrees(pitchang) - 90, 0.02)
                Hyp2 = CSng(Dist2d(fct2_ldr1, fct2_ldr2))
                xpt = polar3d(fct2_ldr1, RadiansToDegrees(pitchang), 0.2 * Hyp2)
                xpt2 = INTERS(fct2_ldr1, fct2_ldr2, startbox1, startbox2)
                acline1(xpt2, xpt, 5, btrecord, acTrans)
                distri(xpt2, xpt, 2, btrecord, acTrans)

                ' Only fct2_ldr1 moves, to the 80% point. fct2_ldr2 keeps the line's direction for
                ' the INTERS call.
                fct2_ldr1 = polar3d(fct2_ldr1, RadiansToDegrees(pitchang), 0.8 * Hyp2)
                ' Using 270 places both points 0.02 straight below the landing top, which gives
                ' the top bar line along the landing.
                tpobj11 = polar3d(landingend, 270, 0.02)
                tpobj12 = polar3d(flighttop, 270, 0.02)
                xpt = INTERS(fct2_ldr1, fct2_ldr2, tpobj11, tpobj12)
                acline1(fct2_ldr1, xpt, 5, btrecord, acTrans)
                distri(fct2_ldr1, xpt, 2, btrecord, acTrans)
                acline1(xpt, tpobj11, 5, btrecord, acTrans)
                distri(xpt, tpobj11, 2, btrecord, acTrans)
            End If
        Next
        ' A single commit saves the drawings of every face processed. If an exception occurs
        ' first, the Using block disposes the uncommitted transaction and nothing from this run is
        ' kept.
        acTrans.Commit()
        End Using
    End Sub

End Class
