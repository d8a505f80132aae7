' Tags selected drawing lines and points with wind-load records read from two text files. Member
' records from STAADWL_MEMB.TXT and node records from STAADWL_NODE.TXT are each split at the first
' slash: comma fields before it give coordinates, and the text after it is kept as the payload.
' Inside one transaction, selected LINE entities are matched on start and end coordinates and
' POINT entities on position, after rounding drawing values to three decimals. A match appends a
' ";WL^" marker to the entity's VALLETRO data when absent and stores the record's payload as
' CADMAXW XData.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator

    <CommandMethod("STAADWLIMPORT")>
    Public Sub STAADWLIMPORT()
        Dim Pt1, Pt2 As Point3d
        Dim d As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Autodesk.AutoCAD.DatabaseServices.Database = d.Database
        db.Pdmode = 34
        db.Pdsize = 0.05
        Dim acSSet As SelectionSet
        ' Request for objects to be selected in the drawing area
        Dim acSSPrompt As PromptSelectionResult = d.Editor.GetSelection
        ' Continue only if the prompt status is OK, so objects were selected
        If acSSPrompt.Status <> PromptStatus.OK Then Exit Sub
        acSSet = acSSPrompt.Value
        Dim selCount As Integer = acSSet.Count

        Dim i, j, j1, k, k1 As Integer
        Dim acEnt As DBObject
        ' File records are stored from index 1, and the arrays grow to each file's length.
        Dim SelObject(selCount) As SelectedObject
        Dim Buffer(1) As Object
        Dim Buffer1(1) As Object
        Dim TempString As String
        Dim MStr(5000) As String
        Dim NStr(5000) As String
        Dim GrpX1(5000) As Single, GrpY1(5000) As Single, GrpZ1(5000) As Single
        Dim GrpX2(5000) As Single, GrpY2(5000) As Single, GrpZ2(5000) As Single
        Dim Grp_X(5000) As Single, Grp_Y(5000) As Single, Grp_Z(5000) As Single
        j = 0
        ' The file name has no folder, so it is resolved against the process's current directory,
        ' not the drawing's folder.
        FileOpen(1, "STAADWL_MEMB.TXT", Microsoft.VisualBasic.OpenMode.Input)
        Do While Not EOF(1)
            j = j + 1
            ' Growing the array one slot per line leaves its upper bound equal to the record count
            ' once the loop ends.
            ReDim Preserve MStr(j)
            MStr(j) = LineInput(1)
        Loop
        FileClose(1)
        j1 = j
        ' ReDim without Preserve clears and resizes the coordinate arrays to the member count;
        ' index 0 stays unused.
        ReDim GrpX1(j1), GrpY1(j1), GrpZ1(j1), GrpX2(j1), GrpY2(j1), GrpZ2(j1)
        Dim TokensM(5) As Single
        For i = 1 To j1
            ' For a record such as "7,0,0,0,5,0,0/payload", everything before the first slash
            ' holds the coordinates and MStr(i) keeps "payload" for later use as CADMAXW data.
            k1 = InStr(1, MStr(i), "/", vbTextCompare)
            TempString = Mid(MStr(i), 1, k1 - 1)
            MStr(i) = Mid(MStr(i), k1 + 1)
            ' Field 1 of the coordinate part is not read; fields 2 to 7 are the start X, Y, Z and
            ' end X, Y, Z.
            GrpX1(i) = NthField(TempString, 2, ",")
            GrpY1(i) = NthField(TempString, 3, ",")
            GrpZ1(i) = NthField(TempString, 4, ",")
            GrpX2(i) = NthField(TempString, 5, ",")
            GrpY2(i) = NthField(TempString, 6, ",")
            GrpZ2(i) = NthField(TempString, 7, ",")
        Next

        FileOpen(1, "STAADWL_NODE.TXT", Microsoft.VisualBasic.OpenMode.Input)
        j = 0
        Do While Not EOF(1)
            j = j + 1
            ReDim Preserve NStr(j)
            NStr(j) = LineInput(1)
        Loop
        FileClose(1)
        k = j : k1 = j
        ReDim Grp_X(k1), Grp_Y(k1), Grp_Z(k1)
        For i = 1 To k1
            j = InStr(1, NStr(i), "/", vbTextCompare)
            ' Node records without a slash are not parsed, so their coordinates stay at the zero
            ' left by the ReDim.
            If j <> 0 Then
                TempString = Mid(NStr(i), 1, j - 1)
                NStr(i) = Mid(NStr(i), j + 1)
                Grp_X(i) = NthField(TempString, 2, ",")
                Grp_Y(i) = NthField(TempString, 3, ",")
                Grp_Z(i) = NthField(TempString, 4, ",")
            End If
        Next

        ' All XData changes happen in this one transaction and persist only through the Commit at
        ' the end.
        Using trans As Transaction = db.TransactionManager.StartTransaction()
        For i = 0 To selCount - 1
            SelObject(i) = acSSet(i)
            ' Switching on the DXF class name lets other entity types pass without ever being
            ' opened.
            Select Case SelObject(i).ObjectId.ObjectClass.DxfName
                Case "LINE"
                    acEnt = trans.GetObject(SelObject(i).ObjectId, OpenMode.ForRead)
                    Dim Line As Line = CType(acEnt, Line)
                    Pt1 = Line.StartPoint
                    Pt2 = Line.EndPoint
                    Dim X11, Y11, Z11 As Single
                    Dim X21, Y21, Z21 As Single
                    ' Format returns a string that is converted back to Single, so a coordinate of
                    ' 12.34567 becomes 12.346 before it is compared with the file values.
                    X11 = Format(Pt1.X, "#0.000")
                    Y11 = Format(Pt1.Y, "#0.000")
                    Z11 = Format(Pt1.Z, "#0.000")
                    X21 = Format(Pt2.X, "#0.000")
                    Y21 = Format(Pt2.Y, "#0.000")
                    Z21 = Format(Pt2.Z, "#0.000")
                    GETEXTDATA(acEnt, Buffer, Buffer1, "VALLETRO")
                    ' Only lines whose VALLETRO data starts with BEAM are matched; points have no
                    ' such filter.
                    If (NthField(CType(Buffer1(1), String), 1, "^") = "BEAM") Then
                        For j = 1 To j1
                            ' Start must match start and end must match end, so a line drawn in
                            ' the reverse direction of its member record finds no match.
                            If ApproximatelyEqual(GrpX1(j), X11) And ApproximatelyEqual(GrpY1(j), Y11) And ApproximatelyEqual(GrpZ1(j), Z11) And ApproximatelyEqual(GrpX2(j), X21) And ApproximatelyEqual(GrpY2(j), Y21) And ApproximatelyEqual(GrpZ2(j), Z21) Then
                                acEnt.UpgradeOpen()
                                Dim STR1 As String
                                STR1 = CType(Buffer1(1), String)
                                ' Checking for the marker keeps repeated imports from appending
                                ' ";WL^" more than once.
                                k = InStr(1, STR1, ";WL^", vbTextCompare)
                                If k = 0 Then
                                    Dim XdataBuf = New ResultBuffer
                                    XdataBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                    XdataBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Buffer1(1) & ";WL^"))
                                    ' Assigning XData replaces only the data of the app named in
                                    ' the buffer, so the VALLETRO and CADMAXW data are kept side
                                    ' by side.
                                    acEnt.XData = XdataBuf
                                End If

                                Dim XdataBuf1 = New ResultBuffer
                                ' The application name must be registered in the drawing's table
                                ' before XData naming it can be assigned.
                                RegApp("CADMAXW")
                                XdataBuf1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAXW"))
                                XdataBuf1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, MStr(j)))
                                acEnt.XData = XdataBuf1
                                ' The first matching record wins; later records with the same
                                ' coordinates are ignored.
                                Exit For
                            End If
                        Next
                    End If
                Case "POINT"
                    acEnt = trans.GetObject(SelObject(i).ObjectId, OpenMode.ForRead)
                    Dim DBPt As DBPoint = CType(acEnt, DBPoint)
                    Dim Pos As Point3d = DBPt.Position
                    Dim X1, Y1, Z1 As Single
                    ' Points are rounded with "#.000", so a coordinate of 0.4 gives ".400", which
                    ' converts to 0.4 as well.
                    X1 = Format(Pos.X, "#.000")
                    Y1 = Format(Pos.Y, "#.000")
                    Z1 = Format(Pos.Z, "#.000")
                    GETEXTDATA(acEnt, Buffer, Buffer1, "VALLETRO")
                    For j = 1 To k1
                        If ApproximatelyEqual(Grp_X(j), X1) And ApproximatelyEqual(Grp_Y(j), Y1) And ApproximatelyEqual(Grp_Z(j), Z1) Then
                            acEnt.UpgradeOpen()
                            Dim STR1 As String
                            STR1 = CType(Buffer1(1), String)
                            ' For points the test looks only for ";WL", without the trailing caret
                            ' used for lines.
                            k = InStr(1, STR1, ";WL", vbTextCompare)
                            If k = 0 Then
                                Dim XdataBuf = New ResultBuffer
                                XdataBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                XdataBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Buffer1(1) & ";WL^"))
                                acEnt.XData = XdataBuf
                            End If

                            Dim XdataBuf1 = New ResultBuffer
                            RegApp("CADMAXW")
                            XdataBuf1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAXW"))
                            XdataBuf1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, NStr(j)))
                            acEnt.XData = XdataBuf1
                            Exit For
                        End If
                    Next
            End Select
        Next i
        acSSet.Dispose()
        ' Committing keeps the XData written above; leaving the Using block without this call
        ' would discard it.
        trans.Commit()
        End Using
    End Sub

End Class
