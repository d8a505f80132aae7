' Helpers that build AutoCAD entities (plain and centre lines, leaders, aligned dimensions,
' single-line text, circles and four-point polylines) and add them to a block table record within
' a transaction the caller supplies. Each drawing routine follows the same order: create the
' entity, set its properties, append it to the record, then register it with the transaction. The
' caller opens and commits that transaction, so nothing persists until it does. The polar helpers
' compute points from an angle in degrees and a distance, for use as drawing input.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Partial Public Class FootingCalculator

    ''' <summary>
    ''' Offsets pt by dist along angd degrees and keeps Z. For example, pt (0,0,5), angd 0, dist 10
    ''' gives (10,0,5). The declared return type is Object, but the value is a Point3d.
    ''' </summary>
    Public Function polar3d(ByRef pt, ByRef angd, ByRef dist) As Object
        Return New Point3d(pt.X + (dist * Math.Cos(DegreesToRadians(angd))), pt.Y + (dist * Math.Sin(DegreesToRadians(angd))), pt.Z)
    End Function
    ''' <summary>
    ''' Same offset in 2D, dropping Z. For example, pt (2,3), angd 180, dist 4 gives about (-2,3).
    ''' </summary>
    Public Function polar(ByRef pt, ByRef angd, ByRef dist) As Point2d
        Return New Point2d(pt.X + (dist * Math.Cos(DegreesToRadians(angd))), pt.Y + (dist * Math.Sin(DegreesToRadians(angd))))
    End Function

    Public Sub accenline1(ByRef p5, ByRef p6, ByRef colorno, ByRef acBlkTblRec, ByRef acTrans, ByRef acCurDb)
        Dim acLineTypeTbl As LinetypeTable
        acLineTypeTbl = acTrans.GetObject(acCurDb.LinetypeTableId, OpenMode.ForRead)

        Dim sLtypeName As String
        sLtypeName = "Center"
        ' Loads the Center linetype from acad.lin only when the table lacks it, so the name
        ' assigned below resolves.
        If acLineTypeTbl.Has(sLtypeName) = False Then
            acCurDb.LoadLineTypeFile(sLtypeName, "acad.lin")
        End If

        Dim acLine As Line
        acLine = New Line(p5, p6)
        acLine.SetDatabaseDefaults()
        acLine.ColorIndex = colorno

        acLine.Linetype = "Center"

        ' The entity must be appended to the record before AddNewlyCreatedDBObject, so the
        ' transaction tracks it: committing keeps it and aborting discards it.
        acBlkTblRec.AppendEntity(acLine)

        acTrans.AddNewlyCreatedDBObject(acLine, True)

    End Sub
    Public Sub acline1(ByRef p5, ByRef p6, ByRef colorno, ByRef acBlkTblRec, ByRef acTrans)
        Dim acLine As Line
        acLine = New Line(p5, p6)
        acLine.SetDatabaseDefaults()
        acLine.ColorIndex = colorno

        acBlkTblRec.AppendEntity(acLine)

        acTrans.AddNewlyCreatedDBObject(acLine, True)

    End Sub
    Public Sub drawldr(ByRef pt1, ByRef pt2, ByRef pt3, ByRef colorno, ByRef dscale, ByRef acBlkTblRec, ByRef acTrans)
        Dim acLdr As Leader
        acLdr = New Leader()

        acLdr.SetDatabaseDefaults()

        ' The leader starts at pt1, where the arrowhead goes, bends at pt2 and ends at pt3.
        acLdr.AppendVertex(pt1)
        acLdr.AppendVertex(pt2)
        acLdr.AppendVertex(pt3)
        acLdr.HasArrowHead = True
        acLdr.Dimscale = dscale
        acLdr.ColorIndex = colorno

        acBlkTblRec.AppendEntity(acLdr)

        acTrans.AddNewlyCreatedDBObject(acLdr, True)


    End Sub
    Public Sub drawdim(ByRef pt1, ByRef pt2, ByRef pt3, ByRef colorno, ByRef dscale, ByRef str1, ByRef acBlkTblRec, ByRef acTrans, ByRef acCurDb)


        Dim acDim As AlignedDimension
        acDim = New AlignedDimension()

        acDim.SetDatabaseDefaults()

        acDim.XLine1Point = pt1
        acDim.XLine2Point = pt2
        acDim.DimLinePoint = pt3

        acDim.Dimscale = dscale
        acDim.ColorIndex = colorno

        ' Takes the database's current dimension style, and str1 then replaces the measured text.
        acDim.DimensionStyle = acCurDb.Dimstyle

        acDim.DimensionText = str1

        acBlkTblRec.AppendEntity(acDim)

        acTrans.AddNewlyCreatedDBObject(acDim, True)

    End Sub
    Public Sub actext1(ByRef tstr, ByRef pst, ByRef ht, ByRef rot, ByRef colorno, ByRef mode, ByRef acBlkTblRec, ByRef acTrans)
        Dim acText As DBText
        acText = New DBText()

        acText.SetDatabaseDefaults()

        acText.TextString = tstr
        acText.Position = pst
        acText.Height = ht
        ' rot is given in degrees.
        acText.Rotation = DegreesToRadians(rot)
        acText.ColorIndex = colorno
        ' mode 4 is left, 3 is middle and 2 is right. Any other value keeps the default left
        ' alignment with Position only.
        If mode = 4 Then 'left abuts
            acText.HorizontalMode = TextHorizontalMode.TextLeft
        End If
        If mode = 3 Then 'middle
            acText.HorizontalMode = TextHorizontalMode.TextMid
            If acText.HorizontalMode <> TextHorizontalMode.TextLeft Then
                ' Non-left text is placed by AlignmentPoint, so the insertion point is copied
                ' there.
                acText.AlignmentPoint = pst

            End If
        End If
        If mode = 2 Then 'right
            acText.HorizontalMode = TextHorizontalMode.TextRight
            If acText.HorizontalMode <> TextHorizontalMode.TextLeft Then
                acText.AlignmentPoint = pst

            End If
        End If
        acBlkTblRec.AppendEntity(acText)

        acTrans.AddNewlyCreatedDBObject(acText, True)

    End Sub

    Public Sub DrawCircle(ByRef cp, ByRef rad, ByRef colorno, ByRef acBlkTblRec, ByRef acTrans)
        Dim acCirc As Circle
        acCirc = New Circle()

        acCirc.Radius = rad
        ' cp must be a Point3d, since Center is three-dimensional.
        acCirc.Center = cp
        acCirc.ColorIndex = colorno

        acBlkTblRec.AppendEntity(acCirc)

        acTrans.AddNewlyCreatedDBObject(acCirc, True)

    End Sub
    Public Sub drawpline1(ByRef pt1, ByRef pt2, ByRef pt3, ByRef pt4, ByRef colorno, ByRef clos, ByRef acBlkTblRec, ByRef acTrans)
        ' Lightweight polyline vertices are 2D, so the Z of each input point is ignored.
        Dim pt1a As New Point2d(pt1.X, pt1.Y)
        Dim pt2a As New Point2d(pt2.X, pt2.Y)
        Dim pt3a As New Point2d(pt3.X, pt3.Y)
        Dim pt4a As New Point2d(pt4.X, pt4.Y)


        Dim acPline As Polyline
        acPline = New Polyline()
        ' Zero bulge and widths give straight segments of no width.
        acPline.AddVertexAt(0, pt1a, 0, 0, 0)
        acPline.AddVertexAt(1, pt2a, 0, 0, 0)
        acPline.AddVertexAt(2, pt3a, 0, 0, 0)
        acPline.AddVertexAt(3, pt4a, 0, 0, 0)

        ' Closing adds a fourth segment from pt4 back to pt1. Left open, there are three segments.
        If clos = True Then
            acPline.Closed = True
        End If

        acPline.ColorIndex = colorno

        acBlkTblRec.AppendEntity(acPline)

        acTrans.AddNewlyCreatedDBObject(acPline, True)


    End Sub

End Class
