' Draws annotation for a detail in an AutoCAD drawing: a row of small circles along a segment, two
' leader labels along a segment, and the crossing point of two lines. distri and PlaceText both
' step along a segment from its first point in units of 0.15. They add every entity through the
' caller's block table record and transaction, so they must run inside an open transaction. INTERS
' works on X and Y only.
Imports Eltavio.ValletroForms
Imports Autodesk.AutoCAD.DatabaseServices.Filters
Imports Autodesk.AutoCAD.Windows
Imports Eltavio.ValletroForms.Form1
Imports Autodesk.AutoCAD.Colors

Imports System.Math

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Internal.Utility
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator


    Public Sub distri(ByRef px1 As Object, ByRef px2 As Object, ByRef n As Object, ByRef acBlkTblRec As Object, ByRef acTrans As Object)
        Dim ang As Single, dist As Single, nbr As Integer
        Dim i As Integer, ptplace As Point3d
        ang = GETANG(px1, px2)
        dist = Dist2d(px1, px2)
        ' Assigning to an Integer rounds. A 1.0 span gives 6.67, which becomes 7, and minus one
        ' leaves 6 circles spaced 0.15 apart.
        nbr = dist / 0.15
        nbr = nbr - 1
        ' n picks the side of the segment, 0.005 at +90 degrees for 1 and −90 for 2. Any other n
        ' leaves ptplace at the default origin.
        If n = 1 Then
            ptplace = polar3d(px1, RadiansToDegrees(ang) + 90, 0.005)
        End If
        If n = 2 Then
            ptplace = polar3d(px1, RadiansToDegrees(ang) - 90, 0.005)
        End If
        ' The first 0.15 step keeps the circles off the start point.
        ptplace = polar3d(ptplace, RadiansToDegrees(ang), 0.15)
        For i = 1 To nbr
            DrawCircle(ptplace, 0.005, 1, acBlkTblRec, acTrans)
            ptplace = polar3d(ptplace, RadiansToDegrees(ang), 0.15)
        Next
    End Sub
    Public Sub PlaceText(ByVal pk1 As Object, ByVal pk2 As Object, ByVal main As Object,
                      ByVal dist As Object, ByVal acBlkTblRec As Object, ByVal acTrans As Object)
        Dim ang As Single, lg As Single, nbr As Integer
        Dim pk3 As Point3d, pk4 As Point3d, ptplace As Point3d
        ang = GETANG(pk1, pk2)
        lg = Dist2d(pk1, pk2)
        nbr = lg / 0.15
        nbr = nbr - 1
        ' Integer rounding again. A 1.0 span gives 7−1=6, then 6/3=2, so the first leader starts
        ' 0.30 from pk1.
        nbr = nbr / 3
        ptplace = polar3d(pk1, RadiansToDegrees(ang), nbr * 0.15)
        pk3 = New Point3d(ptplace.X + 0.05, ptplace.Y - 0.25, 0.0)
        pk4 = New Point3d(pk3.X + 0.05, pk3.Y, 0.0)
        drawldr(ptplace, pk3, pk4, 7, 0.5, acBlkTblRec, acTrans)
        actext1(dist, pk4, 0.09, 0, 7, 4, acBlkTblRec, acTrans)
        ' The second leader starts 0.225 further along and its elbow sits further right, so the
        ' two labels do not overlap.
        ptplace = polar3d(ptplace, RadiansToDegrees(ang), 0.225)
        pk3 = New Point3d(ptplace.X + 0.25, ptplace.Y - 0.05, 0.0)
        pk4 = New Point3d(pk3.X + 0.05, pk3.Y, 0.0)
        drawldr(ptplace, pk3, pk4, 7, 0.5, acBlkTblRec, acTrans)
        actext1(main, pk4, 0.09, 0, 7, 4, acBlkTblRec, acTrans)
    End Sub
   Public Function INTERS(ByRef pt1 As Object, ByRef pt2 As Object, ByRef pt3 As Object, ByRef pt4 As Object) As Object
        Dim xs1 As Single, ordo1 As Single
        Dim xs2 As Single, ordo2 As Single
        Dim x As Single, y As Single, pti As Point3d
        xs1 = 0
        ordo1 = 0
        xs2 = 0
        ordo2 = 0
        x = 0
        y = 0
        ' Slope and intercept are only computed for non-vertical lines. A vertical line keeps both
        ' at zero and is used through its X alone.
        If pt2.X - pt1.X <> 0 Then
            xs1 = (pt2.Y - pt1.Y) / (pt2.X - pt1.X)

            ordo1 = pt1.Y - xs1 * pt1.X
        End If
        If pt4.X - pt3.X <> 0 Then
            xs2 = (pt4.Y - pt3.Y) / (pt4.X - pt3.X)

            ordo2 = pt3.Y - xs2 * pt3.X
        End If


        If pt2.X - pt1.X = 0 And pt4.X - pt3.X <> 0 Then
            x = pt1.X
            y = xs2 * pt1.X + ordo2
        End If
        If pt2.X - pt1.X <> 0 And pt4.X - pt3.X = 0 Then
            x = pt3.X
            y = xs1 * pt3.X + ordo1
        End If
        ' For (0,0)-(1,1) and (0,1)-(1,0), the slopes are 1 and −1 and the intercepts 0 and 1, so
        ' x=0.5 and y=0.5. If both lines are vertical, no branch runs and the origin is returned.
        If pt2.X - pt1.X <> 0 And pt4.X - pt3.X <> 0 Then
            x = -(ordo2 - ordo1) / (xs2 - xs1)
            y = xs1 * x + ordo1
        End If
        ' Coordinates are rounded to three decimals and Z is set to 0.
        pti = New Point3d(Math.Round(x, 3), Math.Round(y, 3), 0)
        Return pti
    End Function
End Class
