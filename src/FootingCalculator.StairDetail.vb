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
        Dim towardsClassrm, smallgap, pntonstair, a1, a2, a3, a4, Steps, NosSteps, PStep, Hstep As Integer
        Dim VD, HD, TR, RS, LD, diffrnc, Vdiff, hold1, Hyp2 As Single
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDB As Database = acDoc.Database
        Dim electionSetresult As SelectionSet
        Dim promptResult As PromptSelectionResult = acDoc.Editor.GetSelection
        If promptResult.Status <> PromptStatus.OK Then Exit Sub
        electionSetresult = promptResult.Value
        Dim cnt As Integer = electionSetresult.Count
        Dim selObjects(cnt - 1) As SelectedObject
        Dim blkrefname, tmp1underpan, pan1, pan2, current_layer, annotat As String
        Dim databuf(1) As Object
        Dim resblk_result(1) As Object
        Dim dbobject As DBObject

        Using acTrans As Transaction = acCurDB.TransactionManager.StartTransaction()
        Dim acBlkTbl As BlockTable
        acBlkTbl = acTrans.GetObject(acCurDB.BlockTableId, OpenMode.ForRead)
        Dim btrecord As BlockTableRecord
        btrecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim objclsname As String
        Dim i As Integer
        For i = 0 To cnt - 1
            selObjects(i) = electionSetresult(i)
            objclsname = selObjects(i).ObjectId.ObjectClass.DxfName
            dbobject = acTrans.GetObject(selObjects(i).ObjectId, OpenMode.ForRead)

            ' Only 3DFACE entities are drawn; other selected objects are opened but skipped.
            ' Each face gets its own form values and its own start point prompt.
            If objclsname = "3DFACE" Then
                Dim face As Face
                face = dbobject
                ' Gets the vertices of the 3D face
                a = face.GetVertexAt(0)
                b = face.GetVertexAt(1)
                c = face.GetVertexAt(2)
                d = face.GetVertexAt(3)
                ' The vertices are rounded to three decimals before the Z comparison below. Z
                ' values closer than 0.0005 count as level: 1.2344 and 1.2341 both become
                ' 1.234.
                a = New Point3d(Format(a.X, "#0.000"), Format(a.Y, "#0.000"), Format(a.Z, "#0.000"))
                b = New Point3d(Format(b.X, "#0.000"), Format(b.Y, "#0.000"), Format(b.Z, "#0.000"))
                c = New Point3d(Format(c.X, "#0.000"), Format(c.Y, "#0.000"), Format(c.Z, "#0.000"))
                d = New Point3d(Format(d.X, "#0.000"), Format(d.Y, "#0.000"), Format(d.Z, "#0.000"))
                ' If edge a-b is level, the slope is measured on edge b-c instead. Math.Abs
                ' makes the rise independent of which end is higher.
                If b.Z <> a.Z Then
                    VD = Math.Abs(b.Z - a.Z)
                    HD = CSng(Dist2d(a, b))
                Else
                    VD = Math.Abs(c.Z - b.Z)
                    HD = CSng(Dist2d(b, c))
                End If
                pfstaird.Hdist = HD
                pfstaird.Vdist = VD

                pfstaird.Show()

                Dim getstairheight As PromptPointResult
                Dim CLS_Point As PromptPointOptions
                Dim startpt_stair As Point3d
                Dim landingArea2ndsetTRLdr_interiorcorner1, landingArea2ndsetTRLdr_interiorcorner2, landingArea2ndsetTRLdr_interiorcorner3, landingArea2ndsetTRLdr_interiorcorner4 As Point2d
                Dim StrtPt_stair, Thrdhgt, lastpt As Point2d
                Dim landingArea_interiorcorner1, landingArea_interiorcorner2, landingArea_interiorcorner3, landingArea_interiorcorner4 As Point2d
                Dim ldrstartpt, ldrendpt, MidptofLdr, MidptofLdr2, ldrstartpt2, ldrendpt2 As Point3d
                Dim dimpt1, dimpt2, SemiColpt As Point3d
                Dim interior_corner1, interior_corner2, interior_corner3, interior_corner4 As Point3d
                Dim fct2_ldr1, fct2_ldr2, dtxtpnt, st_pl2 As Point3d
                Dim tpobj11, tpobj12, btm_landingexdata_secndset_TR_ldr_end As Point3d
                Dim tpobj11_detailng_false, tpobj12_detailng_false, fct2_ldr2fnd_ldr2 As Point3d
                Dim besideindx_pt, besideindx_pt1 As Point3d

                ' Reads the "VALLETRO" extended data. Field 1 of the ";" list is a "^" list
                ' holding towardsClassrm at position 2. Field 2 is a "^" list holding
                ' pntonstair (1), a1 to a4 (2-5) and smallgap (7). CInt throws if any of these
                ' fields is empty or not numeric.
                GETEXTDATA(dbobject, databuf, resblk_result, "VALLETRO")
                blkrefname = NthField(resblk_result(1), 1, ";")
                tmp1underpan = NthField(resblk_result(1), 2, ";")
                towardsClassrm = CInt(NthField(blkrefname, 2, "^"))
                smallgap = CInt(NthField(tmp1underpan, 7, "^"))
                pntonstair = CInt(NthField(tmp1underpan, 1, "^"))
                a1 = CInt(NthField(tmp1underpan, 2, "^"))
                a2 = CInt(NthField(tmp1underpan, 3, "^"))
                a3 = CInt(NthField(tmp1underpan, 4, "^"))
                a4 = CInt(NthField(tmp1underpan, 5, "^"))
                ' This turns the values into labels. For example, a1 = 10 and a2 = 150 give
                ' "#10@150".
                pan1 = "#" & a1 & "@" & a2
                pan2 = "#" & a3 & "@" & a4

                CLS_Point = New PromptPointOptions("")
                CLS_Point.Message = vbLf & "pick point to start staircase detailing:"
                getstairheight = acDoc.Editor.GetPoint(CLS_Point)
                ' Cancel ends the run; sections already drawn are kept.
                If getstairheight.Status = PromptStatus.Cancel Then Exit For
                startpt_stair = getstairheight.Value
                current_layer = pfstaird.LRNAME
                SetLayer(current_layer)
                landingArea2ndsetTRLdr_interiorcorner1 = New Point2d(startpt_stair.X, startpt_stair.Y)
                StrtPt_stair = New Point2d(startpt_stair.X, startpt_stair.Y)
                TR = CSng(pfstaird.tr.ToString)
                RS = CSng(pfstaird.rs.ToString)
                Steps = CInt(pfstaird.ns.ToString)
                ' Steps / 2 is a Double, and CInt rounds halves to even, so 7 steps gives 4
                ' and 5 steps gives 2. With 1 step the result is 0, PStep never matches it,
                ' and no rise or tread leaders are drawn.
                NosSteps = CInt(Steps / 2)
                PStep = 0
                ' Each step is a riser of RS then a tread of TR. StrtPt_stair moves to the
                ' tread end, so after the loop it is Steps*TR right of and Steps*RS above the
                ' picked point. For example, 3 steps of 0.3 by 0.15 end at +0.9, +0.45.
                For Hstep = 1 To Steps

                    PStep = PStep + 1
                    Thrdhgt = New Point2d(StrtPt_stair.X, StrtPt_stair.Y + RS)
                    lastpt = New Point2d(Thrdhgt.X + TR, Thrdhgt.Y)
                    drawpline2(StrtPt_stair, Thrdhgt, lastpt, 4, btrecord, acTrans)
                    If PStep = NosSteps Then

                        ldrstartpt = New Point3d(StrtPt_stair.X, StrtPt_stair.Y + (RS / 2), 0.0#)
                        ldrendpt = New Point3d(Thrdhgt.X + (TR / 2), Thrdhgt.Y, 0.0#)
                        ' The rise label sits 0.25 left of and 0.05 above the riser midpoint.
                        ' The tread label sits 0.25 above the tread midpoint.
                        MidptofLdr = New Point3d(ldrstartpt.X - 0.25, ldrstartpt.Y + 0.05, 0.0#)
                        MidptofLdr2 = New Point3d(MidptofLdr.X - 0.05, MidptofLdr.Y, 0.0#)
                        drawldr(ldrstartpt, MidptofLdr, MidptofLdr2, 7, 0.5, btrecord, acTrans)
                        actext1(CStr(RS), MidptofLdr2, 0.09, 0, 7, 2, btrecord, acTrans)
                        ldrstartpt2 = New Point3d(ldrendpt.X - 0.05, ldrendpt.Y + 0.25, 0)
                        ldrendpt2 = New Point3d(ldrstartpt2.X - 0.05, ldrstartpt2.Y, 0)
                        drawldr(ldrendpt, ldrstartpt2, ldrendpt2, 7, 0.5, btrecord, acTrans)
                        actext1(CStr(TR), ldrendpt2, 0.09, 0, 7, 2, btrecord, acTrans)
                    End If
                    StrtPt_stair = lastpt

                Next
                dimpt1 = New Point3d(StrtPt_stair.X, StrtPt_stair.Y + 0.5, 0)
                dimpt2 = New Point3d(startpt_stair.X, dimpt1.Y, 0)
                SemiColpt = New Point3d((dimpt1.X + dimpt2.X) / 2, dimpt1.Y, 0)
                diffrnc = dimpt1.X - dimpt2.X
                ' Assigning the formatted string back to a Single rounds the value to 0.01
                ' before it is formatted again for the label.
                diffrnc = Format(diffrnc, "#0.00")
                annotat = Format(diffrnc, "#0.00")
                drawdim(dimpt2, dimpt1, SemiColpt, 7, 0.5, annotat, btrecord, acTrans, acCurDB)

                LD = pfstaird.ld.ToString
                ' Thrdhgt is reused as the far end of the landing, which is LD along from the
                ' top of the flight. The later landing box and landing lines are placed
                ' relative to it.
                Thrdhgt = New Point2d(StrtPt_stair.X + LD, StrtPt_stair.Y)
                drawpline2(StrtPt_stair, Thrdhgt, Thrdhgt, 4, btrecord, acTrans)
                dimpt2 = New Point3d(Thrdhgt.X, Thrdhgt.Y + 0.5, 0.0#)
                ' dimpt1 still sits 0.5 above the top tread end, so the landing dimension
                ' chains on from the flight dimension at the same height.
                SemiColpt = New Point3d((dimpt1.X + dimpt2.X) / 2, dimpt1.Y, 0.0#)
                diffrnc = dimpt2.X - dimpt1.X
                diffrnc = Format(diffrnc, "#0.00")
                annotat = Format(diffrnc, "#0.00")
                drawdim(dimpt1, dimpt2, SemiColpt, 7, 0.5, annotat, btrecord, acTrans, acCurDB)

                'vertical dimension of the stair rise
                dimpt1 = startpt_stair
                dimpt2 = New Point3d(startpt_stair.X, StrtPt_stair.Y, 0.0#)
                SemiColpt = New Point3d(dimpt1.X, (dimpt1.Y + dimpt2.Y) / 2, 0.0#)
                Vdiff = dimpt2.Y - dimpt1.Y
                Vdiff = Format(Vdiff, "#0.00")
                annotat = Format(Vdiff, "#0.00")
                drawdim(dimpt1, dimpt2, SemiColpt, 7, 0.5, annotat, btrecord, acTrans, acCurDB)

                ' This is a 0.25 wide by 0.5 deep box whose top-right corner is the picked
                ' point. It is drawn with both diagonals.
                landingArea_interiorcorner1 = New Point2d(startpt_stair.X - 0.25, startpt_stair.Y)
                landingArea_interiorcorner2 = New Point2d(landingArea_interiorcorner1.X, landingArea_interiorcorner1.Y - 0.5)
                landingArea_interiorcorner3 = New Point2d(landingArea_interiorcorner2.X + 0.25, landingArea_interiorcorner2.Y)
                landingArea_interiorcorner4 = New Point2d(landingArea_interiorcorner3.X, landingArea_interiorcorner3.Y + 0.5)
                drawpline1(landingArea_interiorcorner1, landingArea_interiorcorner2, landingArea_interiorcorner3, landingArea_interiorcorner4, 4, True, btrecord, acTrans)
                interior_corner1 = New Point3d(landingArea_interiorcorner1.X, landingArea_interiorcorner1.Y, 0.0#)
                interior_corner2 = New Point3d(landingArea_interiorcorner2.X, landingArea_interiorcorner2.Y, 0.0#)
                interior_corner3 = New Point3d(landingArea_interiorcorner3.X, landingArea_interiorcorner3.Y, 0.0#)
                interior_corner4 = New Point3d(landingArea_interiorcorner4.X, landingArea_interiorcorner4.Y, 0.0#)
                acline1(interior_corner1, interior_corner3, 4, btrecord, acTrans)
                acline1(interior_corner2, interior_corner4, 4, btrecord, acTrans)

                ' to get angle of two pts
                fct2_ldr1 = startpt_stair
                ' hold1 is the angle of the line from the picked point to the top tread end.
                ' It is passed through RadiansToDegrees wherever polar3d takes it.
                fct2_ldr2 = New Point3d(StrtPt_stair.X, StrtPt_stair.Y, 0.0#)
                hold1 = GETANG(fct2_ldr1, fct2_ldr2)
                Hyp2 = CSng(Dist2d(fct2_ldr1, fct2_ldr2))
                ' The thickness dimension is placed 75% of the way up the flight.
                dtxtpnt = polar3d(fct2_ldr1, RadiansToDegrees(hold1), Hyp2 * 0.75)
                ' pntonstair is in millimetres and is divided by 1000 for drawing units, so
                ' 150 becomes 0.15. This offset runs perpendicular to the pitch line, on the
                ' side 90 degrees clockwise from it.
                st_pl2 = polar3d(dtxtpnt, RadiansToDegrees(hold1) - 90, pntonstair / 1000)
                drawdim(dtxtpnt, st_pl2, st_pl2, 7, 0.5, pntonstair & "mm", btrecord, acTrans, acCurDB)

                landingArea2ndsetTRLdr_interiorcorner1 = New Point2d(Thrdhgt.X - 0.25, Thrdhgt.Y)
                landingArea2ndsetTRLdr_interiorcorner2 = New Point2d(landingArea2ndsetTRLdr_interiorcorner1.X, landingArea2ndsetTRLdr_interiorcorner1.Y - 0.5)
                landingArea2ndsetTRLdr_interiorcorner3 = New Point2d(landingArea2ndsetTRLdr_interiorcorner2.X + 0.25, landingArea2ndsetTRLdr_interiorcorner2.Y)
                landingArea2ndsetTRLdr_interiorcorner4 = New Point2d(landingArea2ndsetTRLdr_interiorcorner3.X, landingArea2ndsetTRLdr_interiorcorner3.Y + 0.5)

                drawpline1(landingArea2ndsetTRLdr_interiorcorner1, landingArea2ndsetTRLdr_interiorcorner2, landingArea2ndsetTRLdr_interiorcorner3, landingArea2ndsetTRLdr_interiorcorner4, 4, True, btrecord, acTrans)
                interior_corner1 = New Point3d(landingArea2ndsetTRLdr_interiorcorner1.X, landingArea2ndsetTRLdr_interiorcorner1.Y, 0.0#)
                interior_corner2 = New Point3d(landingArea2ndsetTRLdr_interiorcorner2.X, landingArea2ndsetTRLdr_interiorcorner2.Y, 0.0#)
                interior_corner3 = New Point3d(landingArea2ndsetTRLdr_interiorcorner3.X, landingArea2ndsetTRLdr_interiorcorner3.Y, 0.0#)
                interior_corner4 = New Point3d(landingArea2ndsetTRLdr_interiorcorner4.X, landingArea2ndsetTRLdr_interiorcorner4.Y, 0.0#)
                acline1(interior_corner1, interior_corner3, 4, btrecord, acTrans)
                acline1(interior_corner2, interior_corner4, 4, btrecord, acTrans)

                ' Both the landing underside and the pitch line are offset down by the same
                ' depth. Their intersection is where the sloped soffit meets the landing
                ' soffit.
                tpobj11 = New Point3d(StrtPt_stair.X, StrtPt_stair.Y - pntonstair / 1000, 0.0#)
                tpobj12 = New Point3d(Thrdhgt.X, Thrdhgt.Y - pntonstair / 1000, 0.0#)
                fct2_ldr1 = polar3d(fct2_ldr1, RadiansToDegrees(hold1) - 90, pntonstair / 1000)
                fct2_ldr2 = polar3d(fct2_ldr2, RadiansToDegrees(hold1) - 90, pntonstair / 1000)
                btm_landingexdata_secndset_TR_ldr_end = INTERS(fct2_ldr1, fct2_ldr2, tpobj11, tpobj12)
                acline1(fct2_ldr1, btm_landingexdata_secndset_TR_ldr_end, 4, btrecord, acTrans)
                acline1(btm_landingexdata_secndset_TR_ldr_end, tpobj12, 4, btrecord, acTrans)
                ' Extends the soffit back to the vertical through the picked point, which is
                ' the right edge of the first crossed box.
                btm_landingexdata_secndset_TR_ldr_end = INTERS(fct2_ldr1, fct2_ldr2, landingArea_interiorcorner3, landingArea_interiorcorner4)
                acline1(fct2_ldr1, btm_landingexdata_secndset_TR_ldr_end, 4, btrecord, acTrans)

                fct2_ldr1 = polar3d(fct2_ldr1, RadiansToDegrees(hold1) + 90, 0.02)
                fct2_ldr2 = polar3d(fct2_ldr2, RadiansToDegrees(hold1) + 90, 0.02)
                tpobj11_detailng_false = polar3d(tpobj11, 90, 0.02)
                tpobj12_detailng_false = polar3d(tpobj12, 90, 0.02)
                ' The inner sloped line runs from the left edge of the first box to where it
                ' meets the inner landing line.
                btm_landingexdata_secndset_TR_ldr_end = INTERS(fct2_ldr1, fct2_ldr2, landingArea_interiorcorner1, landingArea_interiorcorner2)
                fct2_ldr2fnd_ldr2 = INTERS(fct2_ldr1, fct2_ldr2, tpobj11_detailng_false, tpobj12_detailng_false)
                acline1(btm_landingexdata_secndset_TR_ldr_end, fct2_ldr2fnd_ldr2, 5, btrecord, acTrans)
                distri(btm_landingexdata_secndset_TR_ldr_end, fct2_ldr2fnd_ldr2, 1, btrecord, acTrans)
                PlaceText(btm_landingexdata_secndset_TR_ldr_end, fct2_ldr2fnd_ldr2, pan1, pan2, btrecord, acTrans)
                acline1(fct2_ldr2fnd_ldr2, tpobj12_detailng_false, 5, btrecord, acTrans)
                distri(fct2_ldr2fnd_ldr2, tpobj12_detailng_false, 1, btrecord, acTrans)

                besideindx_pt = New Point3d(StrtPt_stair.X, StrtPt_stair.Y, 0.0#)
                besideindx_pt1 = New Point3d(Thrdhgt.X, Thrdhgt.Y, 0.0#)
                ' These lines are offset 0.02 on the soffit side of the line through the step
                ' inner corners, where each riser starts.
                fct2_ldr1 = polar3d(startpt_stair, RadiansToDegrees(hold1) - 90, 0.02)
                fct2_ldr2 = polar3d(besideindx_pt, RadiansToDegrees(hold1) - 90, 0.02)
                Hyp2 = CSng(Dist2d(fct2_ldr1, fct2_ldr2))
                ' Only the first 20% and the last 20% of this offset line are drawn, each with
                ' distri type 2.
                btm_landingexdata_secndset_TR_ldr_end = polar3d(fct2_ldr1, RadiansToDegrees(hold1), 0.2 * Hyp2)
                fct2_ldr2fnd_ldr2 = INTERS(fct2_ldr1, fct2_ldr2, landingArea_interiorcorner1, landingArea_interiorcorner2)
                acline1(fct2_ldr2fnd_ldr2, btm_landingexdata_secndset_TR_ldr_end, 5, btrecord, acTrans)
                distri(fct2_ldr2fnd_ldr2, btm_landingexdata_secndset_TR_ldr_end, 2, btrecord, acTrans)

                fct2_ldr1 = polar3d(fct2_ldr1, RadiansToDegrees(hold1), 0.8 * Hyp2)
                tpobj11 = polar3d(besideindx_pt1, 270, 0.02)
                tpobj12 = polar3d(besideindx_pt, 270, 0.02)
                btm_landingexdata_secndset_TR_ldr_end = INTERS(fct2_ldr1, fct2_ldr2, tpobj11, tpobj12)
                acline1(fct2_ldr1, btm_landingexdata_secndset_TR_ldr_end, 5, btrecord, acTrans)
                distri(fct2_ldr1, btm_landingexdata_secndset_TR_ldr_end, 2, btrecord, acTrans)
                acline1(btm_landingexdata_secndset_TR_ldr_end, tpobj11, 5, btrecord, acTrans)
                distri(btm_landingexdata_secndset_TR_ldr_end, tpobj11, 2, btrecord, acTrans)
            End If
        Next
        ' Entities for every selected face are created in this single transaction and
        ' committed together once the loop ends.
        acTrans.Commit()
        End Using
    End Sub

End Class
