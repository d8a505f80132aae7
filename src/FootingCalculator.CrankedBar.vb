' Draws a cranked bar detail in 3D between pk1 and pk2. It builds each path from chained polar3d
' offsets and raises every vertex by its plan distance times the pk1-to-pk2 slope. It then draws
' two cranked paths and two straight paths, one of each from each end, followed by a leader and
' the main label near mid-span. All entities go through the block table record and transaction the
' caller passes in.
Option Strict Off
Option Explicit On
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator

    Public Sub crank(ByRef pk1 As Object, ByRef pk2 As Object, ByRef main As Object, ByRef lx As Object, ByRef acBlkTblRec As Object, ByRef acTrans As Object)
        Dim ang As Single, length As Single, planlen As Single
        Dim hpp As Single
        Dim p1, p2, p3, p4 As Point3d
        ang = GETANG(pk1, pk2)
        length = Dist3d(pk1, pk2)
        p1 = New Point3d(pk1.X, pk1.Y, pk1.Z)
        p2 = New Point3d(pk2.X, pk2.Y, pk2.Z)

        planlen = Dist2d(p1, p2)

        hpp = pk2.Z - pk1.Z

        If hpp <> 0 Then
            ' lx is ByRef, so the caller's value is replaced by its plan projection; pk1 (0,0,0)
            ' and pk2 (3,0,4) give planlen 3, length 5 and hpp 4, so lx 1.5 becomes 0.9.
            lx = lx * (planlen / length)
        End If

        p1 = polar3d(pk1, RadiansToDegrees(ang) + 90, 0.2)
        p2 = polar3d(p1, RadiansToDegrees(ang), lx - 0.2)
        ' Lifts Z by the plan run times the slope hpp/planlen so the point sits on the sloped
        ' face. pk1 and pk2 must differ in plan.
        p2 = New Point3d(p2.X, p2.Y, p2.Z + ((lx - 0.2) * (hpp / planlen)))
        ' p3 steps back 0.2 onto the pk1-pk2 line, which forms the crank; in the example it rises
        ' 0.9*4/3 = 1.2.
        p3 = polar3d(p1, RadiansToDegrees(ang), lx)
        p3 = polar3d(p3, RadiansToDegrees(ang) - 90, 0.2)
        p3 = New Point3d(p3.X, p3.Y, p3.Z + (lx * (hpp / planlen)))

        p4 = polar3d(p1, RadiansToDegrees(ang), planlen)
        p4 = polar3d(p4, RadiansToDegrees(ang) - 90, 0.2)
        ' planlen*(hpp/planlen) equals hpp, so the bar end reaches pk2's rise.
        p4 = New Point3d(p4.X, p4.Y, p4.Z + (planlen * (hpp / planlen)))

        acline1(p1, p2, 5, acBlkTblRec, acTrans)
        acline1(p2, p3, 5, acBlkTblRec, acTrans)
        acline1(p3, p4, 5, acBlkTblRec, acTrans)

        p1 = polar3d(pk2, RadiansToDegrees(ang) + 90, 0.1)
        ' Runs from pk2 travel downhill, so the slope sign is flipped here and toggled before each
        ' later run so that it matches the direction of travel.
        hpp = -hpp
        p2 = polar3d(p1, RadiansToDegrees(ang) + 180, lx - 0.2)
        p2 = New Point3d(p2.X, p2.Y, p2.Z + ((lx - 0.2) * (hpp / planlen)))
        p3 = polar3d(p1, RadiansToDegrees(ang) + 180, lx)
        ' ang+270 is the same side as ang-90, so this crank goes from +0.1 to -0.1 about the line.
        p3 = polar3d(p3, RadiansToDegrees(ang) + 270, 0.2)
        p3 = New Point3d(p3.X, p3.Y, p3.Z + (lx * (hpp / planlen)))

        p4 = polar3d(p1, RadiansToDegrees(ang) + 180, planlen)
        p4 = polar3d(p4, RadiansToDegrees(ang) + 270, 0.2)
        p4 = New Point3d(p4.X, p4.Y, p4.Z + (planlen * (hpp / planlen)))

        acline1(p1, p2, 5, acBlkTblRec, acTrans)
        acline1(p2, p3, 5, acBlkTblRec, acTrans)
        acline1(p3, p4, 5, acBlkTblRec, acTrans)

        hpp = -hpp
        p1 = polar3d(pk1, RadiansToDegrees(ang) + 90, 0.1)
        p2 = polar3d(p1, RadiansToDegrees(ang), lx)
        p2 = New Point3d(p2.X, p2.Y, p2.Z + (lx * (hpp / planlen)))
        acline1(p1, p2, 5, acBlkTblRec, acTrans)

        hpp = -hpp
        p1 = polar3d(pk2, RadiansToDegrees(ang) + 90, 0.2)
        p2 = polar3d(p1, RadiansToDegrees(ang) + 180, lx)
        p2 = New Point3d(p2.X, p2.Y, p2.Z + (lx * (hpp / planlen)))
        acline1(p1, p2, 5, acBlkTblRec, acTrans)

        hpp = -hpp
        p1 = polar3d(pk1, RadiansToDegrees(ang), (planlen / 2) + 0.2)
        p1 = polar3d(p1, RadiansToDegrees(ang) - 90, 0.1)
        p1 = New Point3d(p1.X, p1.Y, p1.Z + (((planlen / 2) + 0.2) * (hpp / planlen)))

        p2 = polar3d(p1, RadiansToDegrees(ang) - 90, 0.4)
        p2 = polar3d(p2, RadiansToDegrees(ang), 0.2)
        ' Keeping p1's Z makes the leader elbow level, and p3 then runs along world X whatever ang
        ' is.
        p2 = New Point3d(p2.X, p2.Y, p1.Z)
        p3 = polar3d(p2, 0, 0.2)

        drawldr(p1, p2, p3, 7, 1, acBlkTblRec, acTrans)

        actext1(main, p3, 0.18, 0, 7, 4, acBlkTblRec, acTrans)
    End Sub

End Class
