' Defines three drawing commands on the FootingCalculator class. JERASE erases every selected
' object on the JOINT layer. PTLOAD reads point joints and their VALLETRO extended data, then
' erases them. It finds which selected beam lines each joint lies on and appends a point-load
' entry to that beam's VALLETRO string, with all edits committed together at the end. GRIDDRAW
' reads axis positions from GRIDX.TXT and GRIDY.TXT and places labelled bubbles at both edges of a
' picked rectangle.
Imports System.Math
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports System.Runtime.InteropServices


Partial Public Class FootingCalculator
    <CommandMethod("JERASE")> _
           Public Sub JERASE()
        'Mass joint erase program

        Dim adoc As Document = Application.DocumentManager.MdiActiveDocument 'Get the current document
        Dim db As Database = adoc.Database                                   'Get the current database

        Dim objMS As DBObject
        Dim n As Integer
        Dim selSet As SelectionSet = Nothing
        Dim selObjArr(0 To 5000) As SelectedObject
        Const str As String = "JOINT"
        Dim typeArr(0 To 0) As TypedValue
        ' The layer-name filter lets the user window anything, but only objects on the JOINT layer
        ' come back in the selection set.
        typeArr.SetValue(New TypedValue(CInt(DxfCode.LayerName), str), 0)
        Dim filter As New SelectionFilter(typeArr)
        Dim objId As ObjectId
        Dim pselectionRes As PromptSelectionResult = adoc.Editor.GetSelection(filter)
        If pselectionRes.Status <> PromptStatus.OK Then Exit Sub
        selSet = pselectionRes.Value
        n = selSet.Count
        ' ReDim replaces the 5001-slot array with n+1 slots, which covers indexes 0 to n-1.
        ReDim selObjArr(n)
        'loop thru selection set

        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        For i As Integer = 0 To n - 1 Step 1
            selObjArr(i) = selSet(i)
            objId = selObjArr(i).ObjectId
            ' Every object is opened for write and erased inside one transaction, so the erasures
            ' only take effect together at Commit.
            objMS = tr.GetObject(objId, OpenMode.ForWrite)
            objMS.Erase(True)
        Next i
        selSet.Dispose()
        tr.Commit()

    End Sub
    <CommandMethod("PTLOAD")> _
    Public Sub PTLOAD()
        Dim adoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = adoc.Database
        Dim objMS As DBObject
        Dim line As Line
        Dim dbpt As DBPoint
        Dim selOpts As New PromptSelectionOptions
        selOpts.MessageForAdding = vbLf & "Select the joints to transmit point loads:"
        Dim selSet As SelectionSet
        Dim pselectionRes As PromptSelectionResult = adoc.Editor.GetSelection(selOpts)
        If pselectionRes.Status <> PromptStatus.OK Then Exit Sub
        selSet = pselectionRes.Value
        Dim length As Integer = selSet.Count
        ' These arrays hold length+1 slots because joints are stored from index 1 (k is
        ' incremented before use), which leaves index 0 unused.
        Dim selObjArr(0 To length) As SelectedObject
        Dim objId As ObjectId
        Dim dataType(1) As Object
        Dim dataVal(1) As Object
        Dim name(1) As Object
        Dim ptx(length) As Single
        Dim pty(length) As Single
        Dim ptz(length) As Single
        Dim pt As Point3d
        Dim beampt(1000) As Point3d
        Dim beampt2(1000) As Point3d
        Dim beamstart As Point3d
        Dim beamend As Point3d
        Dim beam(1000) As String
        Dim pt3s(length) As String
        Dim i As Integer
        Dim ii As Integer
        Dim k As Integer
        Dim kk As Integer
        Dim pas As Integer
        Dim n As Integer
        Dim mm As Integer
        Dim ct As Integer
        Dim objtype As String
        Dim pl1 As Single
        Dim pl2 As Single
        Dim dst As Single
        Dim pst As Point3d

        ii = 0
        k = 0

        ' One transaction spans both prompts. If the beam prompt fails, tr.Dispose aborts it, and
        ' the joint points erased below are kept.
        Dim tr As Transaction = db.TransactionManager.StartTransaction()

        pas = length - 1
        For i = 0 To pas
            selObjArr(i) = selSet(i)
            objtype = selObjArr(i).ObjectId.ObjectClass.DxfName

            ' Only POINT entities count as joints. Every other selected object is ignored.
            If objtype = "POINT" Then 'process frame joints
                objId = selObjArr(i).ObjectId
                objMS = tr.GetObject(objId, OpenMode.ForWrite)
                dbpt = objMS
                pst = dbpt.Position
                k = k + 1
                ' Format rounds to three decimals and the string converts back to Single, so
                ' 2.00049 becomes 2. This is the rounding applied to beam ends below.
                ptx(k) = Format(pst.X, "#0.000")
                pty(k) = Format(pst.Y, "#0.000")
                ptz(k) = Format(pst.Z, "#0.000")
                GETEXTDATA(objMS, dataType, dataVal, "VALLETRO")
                pt3s(k) = dataVal(1)
                ' The point is erased once its position and VALLETRO string are copied, because
                ' the load will now live on the beam's string.
                dbpt.Erase(True)
            End If

        Next i
        selSet.Dispose()
        kk = k 'kk = number of joints

        selOpts.MessageForAdding = vbLf & "Select the beams support point loads:"
        pselectionRes = adoc.Editor.GetSelection(selOpts)
        If pselectionRes.Status <> PromptStatus.OK Then tr.Dispose() : Exit Sub
        selSet = pselectionRes.Value
        length = selSet.Count
        ' The beam arrays are resized to the new selection count, and beams are stored from index
        ' 1 like the joints.
        ReDim selObjArr(length), beampt(length), beampt2(length), beam(length)
        pas = length - 1

        For i = 0 To pas
            selObjArr(i) = selSet(i)
            objtype = selObjArr(i).ObjectId.ObjectClass.DxfName
            If objtype = "LINE" Then
                objId = selObjArr(i).ObjectId
                objMS = tr.GetObject(objId, OpenMode.ForRead)
                line = objMS
                beamstart = line.StartPoint
                beamend = line.EndPoint
                beamstart = New Point3d(Format(beamstart.X, "#0.000"), Format(beamstart.Y, "#0.000"), Format(beamstart.Z, "#0.000"))
                beamend = New Point3d(Format(beamend.X, "#0.000"), Format(beamend.Y, "#0.000"), Format(beamend.Z, "#0.000"))
                GETEXTDATA(objMS, dataType, dataVal, "VALLETRO")
                ' The match is case-insensitive, so any VALLETRO string containing "beam" in any
                ' case marks a beam.
                If InStr(1, dataVal(1), "BEAM", vbTextCompare) Then
                    ii = ii + 1
                    beam(ii) = dataVal(1)
                    beampt(ii) = beamstart
                    beampt2(ii) = beamend
                End If
            End If

        Next i
        n = ii 'n = number of beams
        ' Each joint is tested against each beam segment. A joint lies on the segment when its
        ' distances to both ends add up to the beam length within 0.001. Beam (0,0,0)-(6,0,0) with
        ' joint (2,0,0) gives 2+4=6 and passes. Joint (2,1,0) gives 2.236+4.123=6.359 and fails.
        For mm = 1 To n
            For ct = 1 To kk
                pt = New Point3d(ptx(ct), pty(ct), ptz(ct))
                pl1 = Dist3d(beampt(mm), pt)
                pl2 = Dist3d(pt, beampt2(mm))
                dst = Dist3d(beampt(mm), beampt2(mm))
                ' The entry records the distance from the beam start to two decimals, followed by
                ' the joint string from its fifth character on. A beam carrying several joints
                ' gets one entry per joint, in joint order.
                If Abs(dst - (pl1 + pl2)) <= 0.001 Then beam(mm) = beam(mm) & "PPL^" & Format(pl1, "#0.00") & "^" & Mid(pt3s(ct), 5)
            Next ct
        Next mm

        ' The second pass walks the same selection again and re-rounds the line ends the same way.
        ' Exact Point3d equality can then find the stored beam for each line.
        pas = length - 1

        For i = 0 To pas
            selObjArr(i) = selSet(i)
            objtype = selObjArr(i).ObjectId.ObjectClass.DxfName
            If objtype = "LINE" Then
                objId = selObjArr(i).ObjectId
                objMS = tr.GetObject(objId, OpenMode.ForRead)
                line = objMS
                beamstart = line.StartPoint
                beamend = line.EndPoint
                beamstart = New Point3d(Format(beamstart.X, "#0.000"), Format(beamstart.Y, "#0.000"), Format(beamstart.Z, "#0.000"))
                beamend = New Point3d(Format(beamend.X, "#0.000"), Format(beamend.Y, "#0.000"), Format(beamend.Z, "#0.000"))
                GETEXTDATA(objMS, dataType, dataVal, "VALLETRO")
                If InStr(1, dataVal(1), "BEAM", vbTextCompare) Then
                    For mm = 1 To n
                        If beampt(mm) = beamstart And beampt2(mm) = beamend Then
                            ' The line was opened for read, so it is upgraded before its XData is
                            ' replaced.
                            objMS.UpgradeOpen()
                            Dim BEAMET As ResultBuffer = New ResultBuffer()
                            BEAMET.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                            BEAMET.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, beam(mm)))
                            ' The whole XData buffer is set to this one VALLETRO string. The app
                            ' name must be registered in the drawing for the assignment to
                            ' succeed.
                            objMS.XData = BEAMET
                            ' Only the first stored beam with identical ends is used. Two lines
                            ' with the same ends both receive that first beam's string.
                            Exit For
                        End If
                    Next mm
                End If
            End If
        Next i

        selSet.Dispose()
        ' Commit applies the joint erasures and the new beam strings together.
        tr.Commit()

    End Sub
    <CommandMethod("GRIDDRAW")> _
        Public Sub GRIDDRAW()

        Dim a, b, p1, p2 As Point3d

        Dim ch, i As Integer
        Dim s, s1 As String
        Dim ss As String = ""
        Dim gridxpos, gridypos As Single

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Call SetLayer("GRIDLINE")

        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        ' Model space is opened for write because DrawCircle and actext1 receive it with the
        ' transaction.
        Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        'Get first point with typeover
        Dim ptres As PromptPointResult
        Dim ptOpts As New PromptPointOptions("")

        ptOpts.Message = vbLf & "Specify first corner:"
        ptres = doc.Editor.GetPoint(ptOpts)
        ' Only an explicit Cancel ends the command here. Any other non-OK status goes on with
        ' ptres.Value.
        If ptres.Status = PromptStatus.Cancel Then tr.Dispose() : Exit Sub
        a = ptres.Value()
        ptOpts.Message = vbLf & "Specify other corner:"
        ptres = doc.Editor.GetCorner("Specify other corner:", a)
        If ptres.Status = PromptStatus.Cancel Then tr.Dispose() : Exit Sub

        b = ptres.Value

        ' Corners are rounded to three decimals like the joint coordinates in PTLOAD.
        a = New Point3d(Format(a.X, "#0.000"), Format(a.Y, "#0.000"), Format(a.Z, "#0.000"))
        b = New Point3d(Format(b.X, "#0.000"), Format(b.Y, "#0.000"), Format(b.Z, "#0.000"))
        ' The first line of GRIDX.TXT is a label mode, and each following line is one x position.
        ' The relative name resolves against the process's current directory.
        FileOpen(1, "GRIDX.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ch = LineInput(1)
        i = 0
        Do Until EOF(1)
            s = LineInput(1)
            gridxpos = s
            ' Each x position gives two ends, one at the first corner's Y and one at the other
            ' corner's Y. A bubble and label go at each end.
            p1 = New Point3d(gridxpos, a.Y, a.Z)
            p2 = New Point3d(gridxpos, b.Y, b.Z)
            DrawCircle(p1, 0.3, 7, btr, tr)
            ' Mode 1 labels x axes A, B, C and mode 2 labels them 1, 2, 3. With any other mode, ss
            ' keeps its previous value, starting from the empty string. Past 26 lines, Chr(i + 65)
            ' runs beyond Z.
            If ch = 1 Then ss = Chr(i + 65)
            If ch = 2 Then ss = CStr(i + 1)
            actext1(ss, p1, 0.3, 0, 7, 3, btr, tr)
            DrawCircle(p2, 0.3, 7, btr, tr)
            actext1(ss, p2, 0.3, 0, 7, 3, btr, tr)
            i = i + 1
        Loop
        FileClose(1)
        'now draw the y lines
        FileOpen(1, "GRIDY.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ch = LineInput(1)
        i = 0
        Do Until EOF(1)
            s1 = LineInput(1)
            gridypos = s1
            p1 = New Point3d(a.X, gridypos, a.Z)
            p2 = New Point3d(b.X, gridypos, b.Z)
            DrawCircle(p1, 0.3, 7, btr, tr)
            ' The mode is reversed for y axes: mode 1 gives numbers and mode 2 gives letters, so
            ' the two directions never share a label style.
            If ch = 1 Then ss = CStr(i + 1)
            If ch = 2 Then ss = Chr(i + 65)
            actext1(ss, p1, 0.3, 0, 7, 3, btr, tr)
            DrawCircle(p2, 0.3, 7, btr, tr)
            actext1(ss, p2, 0.3, 0, 7, 3, btr, tr)
            i = i + 1
        Loop
        FileClose(1)
        ' All bubbles and labels appear together only when this commit runs.
        tr.Commit()
    End Sub


End Class
