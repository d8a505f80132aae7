Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Gs
Imports Autodesk.AutoCAD.Windows.Data
Imports Microsoft.Win32
Imports ValletroForms.CommonFunctions



Partial Public Class FootingCalculator

    ''' <summary>
    ''' Draws a slab mark at pm4: a circle holding "S" and slno, set 0.6 along an2 and 0.4 along
    ''' an1, and a 0.8 by 0.4 box holding st1. Both angles are in radians and are turned into
    ''' degrees for polar3d.
    ''' </summary>
    Sub slbtx(ByRef pm4, ByRef an1, ByRef an2, ByRef slno, ByRef st1, ByRef acBlkTblRec, ByRef acTrans)
        Dim p1, p2, p3, p4 As Point3d
        Dim t1 As String
        p1 = polar3d(pm4, RadiansToDegrees(an2), 0.6)
        p1 = polar3d(p1, RadiansToDegrees(an1), 0.4)
        t1 = "S" & slno
        DrawCircle(p1, 0.3, 2, acBlkTblRec, acTrans)
        actext1(t1, p1, 0.3, RadiansToDegrees(an1), 2, 3, acBlkTblRec, acTrans)
        ' The box sits 0.6 from pm4 on the side opposite the circle.
        p1 = polar3d(pm4, RadiansToDegrees(an2) + 180, 0.6)
        p1 = polar3d(p1, RadiansToDegrees(an1), 0.2)
        ' p2 lies 0.8 along an1, p3 turns 90 degrees back from an1 for 0.4, and p4 returns 0.8, so
        ' the four lines below close the rectangle.
        p2 = polar3d(p1, RadiansToDegrees(an1), 0.8)
        p3 = polar3d(p2, RadiansToDegrees(an1) - 90, 0.4)
        p4 = polar3d(p3, RadiansToDegrees(an1) + 180, 0.8)
        acline1(p1, p2, 2, acBlkTblRec, acTrans)
        acline1(p2, p3, 2, acBlkTblRec, acTrans)
        acline1(p3, p4, 2, acBlkTblRec, acTrans)
        acline1(p4, p1, 2, acBlkTblRec, acTrans)
        ' Moving 0.4 along an1 and 0.2 across from the corner lands on the centre of the 0.8 by
        ' 0.4 box, so the label sits centred in it.
        p1 = polar3d(p1, RadiansToDegrees(an1), 0.4)
        p1 = polar3d(p1, RadiansToDegrees(an1) - 90, 0.2)
        actext1(CStr(st1), p1, 0.3, RadiansToDegrees(an1), 2, 3, acBlkTblRec, acTrans)
    End Sub

    Sub strgt(ByRef pk1, ByRef pk2, ByRef bartext, ByRef acBlkTblRec, ByRef acTrans)
        Dim sngAng, sngDis As Single
        Dim p1, p2, p3, p4 As Point3d

        sngAng = GETANG(pk1, pk2)
        sngDis = Dist3d(pk1, pk2)

        p1 = polar3d(pk1, RadiansToDegrees(sngAng) + 90, 0.1)
        p2 = polar3d(pk2, RadiansToDegrees(sngAng) + 90, 0.1)

        acline1(p1, p2, 5, acBlkTblRec, acTrans)


        p1 = polar3d(pk1, RadiansToDegrees(sngAng) - 90, 0.1)
        p2 = polar3d(pk2, RadiansToDegrees(sngAng) - 90, 0.1)

        acline1(p1, p2, 5, acBlkTblRec, acTrans)


        ' p1 is still the pk1 end of the -90 side line, so this puts the leader start 0.2 past
        ' that line's midpoint. For pk1 (0,0) and pk2 (4,0), p1 becomes (2.2,-0.1), p2 becomes
        ' (2.5,-0.3), and the Else branch puts p4 at (2.7,-0.3).
        p1 = polar3d(p1, RadiansToDegrees(sngAng), sngDis / 2 + 0.2)

        p2 = polar3d(p1, RadiansToDegrees(sngAng) - 90, 0.2)

        p2 = polar3d(p2, RadiansToDegrees(sngAng), 0.3)


        ' If the leader bend falls left of its start, the text goes 0.2 further left, otherwise
        ' 0.2 to the right.
        If (p2.X < p1.X) Then
            p4 = polar3d(p2, 180, 0.2)

            drawldr(p1, p2, p4, 7, 1, acBlkTblRec, acTrans)
            ' The text angle is fixed at 0 whatever the bar direction, unlike slbtx, whose text
            ' follows an1.
            actext1(bartext, p4, 0.18, 0, 7, 2, acBlkTblRec, acTrans)
        Else

            p4 = polar3d(p2, 0, 0.2)

            drawldr(p1, p2, p4, 7, 1, acBlkTblRec, acTrans)
            actext1(bartext, p4, 0.18, 0, 7, 4, acBlkTblRec, acTrans)

        End If


    End Sub


End Class
