' Draws a reinforced beam cross-section into acBlkTblRec within acTrans, with psk1 as the
' top-centre point. Every point is built from psk1 with polar3d offsets, and sizes are scaled to
' drawing units: value/1000 for a half width and value/500 for a full size, so a beam with wb =
' 230 is 0.46 units wide. The outline is drawn first, chosen by the flange count nf. Then come the
' width and depth dimensions, then the bar circles counted by nt1 and nc1, and last the stirrup
' rectangle with its hook strokes. The drawing helpers all receive the same acBlkTblRec and
' acTrans.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.GraphicsSystem
Imports Autodesk.AutoCAD.Windows
Imports Eltavio.ValletroForms

Partial Public Class FootingCalculator

    ''' <summary>
    ''' psk1 must hold a Point3d. wb, db and df are sizes and nf, nt1, nc1 are counts; all are
    ''' late-bound Objects that are compared and divided directly. Because nf is ByRef, the cap
    ''' applied to it below reaches the caller.
    ''' </summary>
    Sub secbeam(ByRef psk1 As Object, ByRef nf As Object, ByRef df As Object, ByRef wb As Object, ByRef db As Object, ByRef nt1 As Object, ByRef nc1 As Object, ByRef txt1 As Object, ByRef txc1 As Object, ByRef txst As Object, ByRef acBlkTblRec As Object, ByRef acTrans As Object, ByRef acCurDb As Object)
    'SECTION OF BEAM VIEW
        Dim beamp1, beamp2, beamp3, beamp4 As Point3d
        Dim beamp5, beamp6 As Point3d
        ' beamp5 to beamp8 are the points where a flange meets the beam faces and bottom. beamp9
        ' and beamp10 are reused for both dimensions. beamp11 to beamp16 mark a rectangle inset
        ' 0.06 inside the outline.
        Dim beamp7, beamp8, beamp9, beamp10 As Point3d
        Dim beamp11, beamp12, beamp13, beamp14, beamp15, beamp16 As Point3d
        ' ellps1 and ellps2 are reused as the end points of each bar row and then of each stirrup
        ' line.
        Dim ellps1, ellps2 As Point3d
        Dim psk2 As Point3d
        ' dst1 is the row length, dx1 the bar pitch, and ndst1 and ndst2 the bar counts of the
        ' first and second rows.
        Dim dst1, dx1, ndst1, ndst2 As Single
        Dim len1 As Single

        '###################################################################################################################
        'TOP SECTION OF BEAM
        If nf > 2 Then
            ' More than two flanges is drawn as two. Since nf is ByRef, the caller's variable also
            ' becomes 2.
            nf = 2
        End If


        ' Flanges on both sides: the top line runs 0.15 past each face, steps down df/500, comes
        ' in 0.15 to the faces and drops to db/500 below psk1. With wb=230, df=100 and db=450, the
        ' top spans x ±0.38, the flange underside is at -0.2 and the bottom at -0.9.
        If nf = 2 Then
            beamp1 = polar3d(psk1, 180, (wb / 1000) + 0.15)
            beamp2 = polar3d(psk1, 0, (wb / 1000) + 0.15)
            beamp3 = New Point3d(beamp1.X, beamp1.Y - (df / 500), beamp1.Z)
            beamp4 = New Point3d(beamp2.X, beamp2.Y - (df / 500), beamp2.Z)
            beamp5 = polar3d(beamp3, 0, 0.15)
            beamp6 = polar3d(beamp4, 180, 0.15)
            beamp7 = polar3d(beamp5, 270, (db / 500) - (df / 500))
            beamp8 = polar3d(beamp6, 270, (db / 500) - (df / 500))
            ' The top edge is a separate line. The polyline runs from the left flange tip, down
            ' the left face and along the bottom, and drawpline2 climbs the right face back to the
            ' right flange tip.
            acline1(beamp1, beamp2, 4, acBlkTblRec, acTrans)
            drawpline1(beamp3, beamp5, beamp7, beamp8, 4, False, acBlkTblRec, acTrans)
            drawpline2(beamp8, beamp6, beamp4, 4, acBlkTblRec, acTrans)
        End If

        ' One flange, on the right only. The left end of the top, beamp1, sits on the face rather
        ' than 0.15 past it, so one polyline goes from the right tip across the top, down the left
        ' face and along the bottom. The right side repeats the two-flange step.
        If nf = 1 Then
            beamp1 = polar3d(psk1, 180, (wb / 1000))
            beamp2 = polar3d(psk1, 0, (wb / 1000) + 0.15)
            beamp3 = polar3d(beamp1, 270, (db / 500))

            beamp4 = New Point3d(beamp2.X, beamp2.Y - (df / 500), beamp2.Z)
            beamp6 = polar3d(beamp4, 180, 0.15)
            beamp8 = polar3d(beamp6, 270, (db / 500) - (df / 500))
            drawpline1(beamp2, beamp1, beamp3, beamp8, 4, False, acBlkTblRec, acTrans)
            drawpline2(beamp8, beamp6, beamp4, 4, acBlkTblRec, acTrans)
        End If

        ' No flange gives a plain wb by db rectangle. This is the only outline call passing True;
        ' its points run top-left, bottom-left, bottom-right, top-right. An nf below 0 or with a
        ' fraction matches no case, so no outline is drawn, but the dimensions and bars below
        ' still are.
        If nf = 0 Then
            beamp1 = polar3d(psk1, 180, (wb / 1000))
            beamp2 = polar3d(psk1, 0, (wb / 1000))
            beamp3 = polar3d(beamp1, 270, (db / 500))
            beamp4 = polar3d(beamp2, 270, (db / 500))
            drawpline1(beamp1, beamp3, beamp4, beamp2, 4, True, acBlkTblRec, acTrans)
        End If

        'SECTION OF BEAM DIMENSIONING##################################################################################################

        beamp9 = polar3d(psk1, 180, (wb / 1000) + 0.15)
        ' The depth dimension starts 0.15 left of the left face at top level, runs db/500 down,
        ' and is labelled with the raw db value.
        beamp10 = polar3d(beamp9, 270, (db / 500))
        drawdim(beamp9, beamp10, beamp9, 7, 0.5, CStr(db), acBlkTblRec, acTrans, acCurDb)
        ' The width dimension starts at the left face 0.1 below the bottom, runs wb/500 to the
        ' right, and is labelled with wb.
        beamp9 = polar3d(psk1, 180, (wb / 1000))
        beamp9 = polar3d(beamp9, 270, (db / 500) + 0.1)
        beamp10 = polar3d(beamp9, 0, (wb / 500))
        drawdim(beamp9, beamp10, beamp9, 7, 0.5, CStr(wb), acBlkTblRec, acTrans, acCurDb)
        beamp11 = polar3d(psk1, 270, 0.06)
        beamp12 = polar3d(psk1, 270, (db / 500) - 0.06)
        beamp13 = polar3d(beamp11, 180, (wb / 1000) - 0.06)
        beamp14 = polar3d(beamp11, 0, (wb / 1000) - 0.06)
        beamp15 = polar3d(beamp12, 180, (wb / 1000) - 0.06)
        beamp16 = polar3d(beamp12, 0, (wb / 1000) - 0.06)

        'BOTTOM REINFORCEMENT IRON AND KEY OF BEAM#######################################################################
        If wb <= 230 Then
            ' One row spread end to end, with pitch = dst1/(nt1-1). For wb=230 the row runs from x
            ' -0.15 to +0.15, so dst1 = 0.30; nt1=4 gives dx1 = 0.1 and centres at -0.15, -0.05,
            ' 0.05 and 0.15. If nt1 is 0 or less, the loop draws nothing.
            If nt1 <= 4 Then
                ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y - 0.02, beamp13.Z)
                ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y - 0.02, beamp14.Z)
                dst1 = Dist2d(ellps1, ellps2)
                dx1 = dst1 / (nt1 - 1)
                For len1 = 1 To nt1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            ' Five bars become three in the first row and two in a second row. The two are spread
            ' over the same length, so they land below the end bars.
            If nt1 = 5 Then
                ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y - 0.02, beamp13.Z)
                ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y - 0.02, beamp14.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 3
                ndst2 = 2
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ' The second row moves 0.04 down, one bar diameter, so its circles touch those of
                ' the first row.
                ellps1 = polar3d(ellps1, 270, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            ' Four bars go in the first row and the rest in the second, which is also spread end
            ' to end. With nt1=6, the two second-row bars sit below the outer ones.
            If nt1 > 5 Then
                ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y - 0.02, beamp13.Z)
                ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y - 0.02, beamp14.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 4
                ndst2 = nt1 - 4
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ellps1 = polar3d(ellps1, 270, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            ' The nc1 bars use the same scheme from beamp15 and beamp16, with centres 0.02 above
            ' the inner bottom edge.
            If nc1 <= 4 Then
                ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y + 0.02, beamp15.Z)
                ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y + 0.02, beamp16.Z)
                dst1 = Dist2d(ellps1, ellps2)
                dx1 = dst1 / (nc1 - 1)
                For len1 = 1 To nc1
                    psk2 = New Point3d(ellps1.X + (len1 - 1.0) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nc1 = 5 Then
                ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y + 0.02, beamp15.Z)
                ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y + 0.02, beamp16.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 3
                ndst2 = 2
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ' This second row moves up (90), stacking toward the beam centre instead of
                ' outward.
                ellps1 = polar3d(ellps1, 90, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nc1 > 5 Then
                ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y + 0.02, beamp15.Z)
                ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y + 0.02, beamp16.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 4
                ndst2 = nc1 - 4
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ellps1 = polar3d(ellps1, 90, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

        End If

        ' Wider beams use the same scheme with higher limits: up to 6 bars in one row, 7 as 5 plus
        ' 2, and more than 7 as 6 plus the rest.
        If wb > 230 Then
            If nt1 <= 6 Then
                ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y - 0.02, beamp13.Z)
                ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y - 0.02, beamp14.Z)
                dst1 = Dist2d(ellps1, ellps2)
                dx1 = dst1 / (nt1 - 1)
                For len1 = 1 To nt1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nt1 = 7 Then
                ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y - 0.02, beamp13.Z)
                ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y - 0.02, beamp14.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 5
                ndst2 = 2
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ellps1 = polar3d(ellps1, 270, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nt1 > 7 Then
                ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y - 0.02, beamp13.Z)
                ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y - 0.02, beamp14.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 6
                ndst2 = nt1 - 6
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ellps1 = polar3d(ellps1, 270, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nc1 <= 6 Then
                ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y + 0.02, beamp15.Z)
                ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y + 0.02, beamp16.Z)
                ' dst1 is not recomputed here and relies on the value left by the nt1 branch
                ' above. That value matches this row's length because beamp15 and beamp16 share
                ' their x values with beamp13 and beamp14.
                dx1 = dst1 / (nc1 - 1)
                For len1 = 1 To nc1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nc1 = 7 Then
                ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y + 0.02, beamp15.Z)
                ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y + 0.02, beamp16.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 5
                ndst2 = 2
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ellps1 = polar3d(ellps1, 90, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If

            If nc1 > 7 Then
                ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y + 0.02, beamp15.Z)
                ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y + 0.02, beamp16.Z)
                dst1 = Dist2d(ellps1, ellps2)
                ndst1 = 6
                ndst2 = nc1 - 6
                dx1 = dst1 / (ndst1 - 1)
                For len1 = 1 To ndst1
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
                ellps1 = polar3d(ellps1, 90, 0.04)
                dx1 = dst1 / (ndst2 - 1)
                For len1 = 1 To ndst2
                    psk2 = New Point3d(ellps1.X + (len1 - 1) * dx1, ellps1.Y, ellps1.Z)
                    DrawCircle(psk2, 0.02, 1, acBlkTblRec, acTrans)
                Next
            End If


        End If


        ' The stirrup is four lines on the inner rectangle, each stopping 0.02 short of the
        ' corners. This gap matches the inset and radius of the corner bar circles.
        ellps1 = New Point3d(beamp13.X + 0.02, beamp13.Y, beamp13.Z)
        ellps2 = New Point3d(beamp14.X - 0.02, beamp14.Y, beamp14.Z)
        acline1(ellps1, ellps2, 5, acBlkTblRec, acTrans)
        ellps1 = New Point3d(beamp14.X, beamp14.Y - 0.02, beamp14.Z)
        ellps2 = New Point3d(beamp16.X, beamp16.Y + 0.02, beamp16.Z)
        acline1(ellps1, ellps2, 5, acBlkTblRec, acTrans)
        ellps1 = New Point3d(beamp15.X + 0.02, beamp15.Y, beamp15.Z)
        ellps2 = New Point3d(beamp16.X - 0.02, beamp16.Y, beamp16.Z)
        acline1(ellps1, ellps2, 5, acBlkTblRec, acTrans)
        ellps1 = New Point3d(beamp13.X, beamp13.Y - 0.02, beamp13.Z)
        ellps2 = New Point3d(beamp15.X, beamp15.Y + 0.02, beamp15.Z)
        acline1(ellps1, ellps2, 5, acBlkTblRec, acTrans)
        ' The hook sits at the top-left corner. From the top end of the left line, the point moves
        ' 0.02 right and then 0.02 at 45 degrees, and a 0.05 stroke runs at -45 degrees. Both ends
        ' then shift 0.04 at 225 degrees, perpendicular to the stroke, to draw a second parallel
        ' stroke.
        ellps1 = polar3d(ellps1, 0, 0.02)
        ellps1 = polar3d(ellps1, 45, 0.02)
        ellps2 = polar3d(ellps1, -45, 0.05)
        acline1(ellps1, ellps2, 5, acBlkTblRec, acTrans)
        ellps1 = polar3d(ellps1, 225, 0.04)
        ellps2 = polar3d(ellps2, 225, 0.04)
        acline1(ellps1, ellps2, 5, acBlkTblRec, acTrans)

    End Sub

    'End SECTION OF BEAM VIEW

End Class
