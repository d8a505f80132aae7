' Reads STAAD seismic member and node records from two text files, then walks the user's selection
' inside one transaction and tags matching drawing entities. A selected line counts only if its
' VALLETRO data is a BEAM, and it is matched against member records by both endpoints. Any
' selected point is matched against node records by its position. On the first match the entity's
' VALLETRO string gets ";EL^" if it lacks ";EL", and the record text after the first slash is
' stored under CADMAXQ. Both files must be fully read before the selection loop, because the
' coordinate arrays are filled from them.
Imports System.Math
Imports ValletroForms.AllForms
Imports System.Data.SqlClient
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry


Partial Public Class FootingCalculator
    <CommandMethod("STAADEQIMPORT")>
    Sub STAADEQIMPORT()
        Dim pnt1 As Point3d, pnt2 As Point3d
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        ' These set the drawing's point display mode and size, so they persist in the database
        ' after the command ends.
        db.Pdmode = 34
        db.Pdsize = 0.05
        Dim sSet As SelectionSet
        Dim psr As PromptSelectionResult = doc.Editor.GetSelection
        ' A cancelled selection stops the command before either file is opened.
        If psr.Status <> PromptStatus.OK Then Exit Sub
        sSet = psr.Value
        Dim g As Integer = sSet.Count
        Dim n As Integer, i As Integer, nn As Integer, j As Integer, k As Integer
        Dim o As DBObject
        ' Records are stored from index 1, and the arrays grow to the files' lengths.
        Dim SS(g) As SelectedObject
        Dim vvv(1), va(1) As Object
        Dim s As String
        Dim rec(5000) As String, recn(5000) As String
        Dim xx1(5000) As Single, yy1(5000) As Single, zz1(5000) As Single, xx2(5000) As Single, yy2(5000) As Single, zz2(5000) As Single
        Dim gx(5000) As Single, gy(5000) As Single, gz(5000) As Single
        n = 0
        ' The file name is relative, so it resolves against the process's current directory.
        FileOpen(1, "STAADEQ_MEMB.TXT", Microsoft.VisualBasic.OpenMode.Input)
        While Not EOF(1)
            n = n + 1
            ' Each line grows the array by one slot, so records run from 1 to n and slot 0 stays
            ' empty.
            ReDim Preserve rec(n)
            rec(n) = LineInput(1)
        End While
        Dim splitArr() As Single
        Dim nodekey As String, dxfName As String
        Dim lnx1 As Single, lny1 As Single, lnz1 As Single, lnx2 As Single, lny2 As Single, lnz2 As Single
        Dim ptx As Single, pty As Single, ptz As Single
        Dim acTrans As Transaction
        FileClose(1)
        nn = n
        ' ReDim without Preserve clears these arrays to zero and sizes them to the member record
        ' count.
        ReDim xx1(nn), yy1(nn), zz1(nn), xx2(nn), yy2(nn), zz2(nn)
        ReDim splitArr(5)
        For n = 1 To nn
            ' The text before the first slash is the coordinate key, and the text after it is kept
            ' in rec(n) as the payload. For example, a line "key/data" leaves rec(n) as "data".
            k = InStr(1, rec(n), "/", CompareMethod.Text)
            s = Mid(rec(n), 1, k - 1)
            rec(n) = Mid(rec(n), k + 1)
            ' Fields 2 to 7 of the comma-separated key give the start X, Y, Z and the end X, Y, Z,
            ' and each is converted to Single.
            xx1(n) = NthField(s, 2, ",")
            yy1(n) = NthField(s, 3, ",")
            zz1(n) = NthField(s, 4, ",")
            xx2(n) = NthField(s, 5, ",")
            yy2(n) = NthField(s, 6, ",")
            zz2(n) = NthField(s, 7, ",")
        Next n
        FileOpen(1, "STAADEQ_NODE.TXT", Microsoft.VisualBasic.OpenMode.Input)
        n = 0
        While Not EOF(1)
            n = n + 1
            ReDim Preserve recn(n)
            recn(n) = LineInput(1)
        End While
        FileClose(1)
        j = n
        ReDim gx(j), gy(j), gz(j)
        For n = 1 To j
            k = InStr(1, recn(n), "/", CompareMethod.Text)
            ' A node line with no slash keeps zero coordinates and its whole text as the payload.
            If k Then
                nodekey = Mid(recn(n), 1, k - 1)
                recn(n) = Mid(recn(n), k + 1)
                gx(n) = NthField(nodekey, 2, ",")
                gy(n) = NthField(nodekey, 3, ",")
                gz(n) = NthField(nodekey, 4, ",")
            End If
        Next n
        ' All edits happen in this one transaction and are kept only by the Commit at the end.
        acTrans = db.TransactionManager.StartTransaction()
        For i = 0 To g - 1
            SS(i) = sSet(i)
            dxfName = SS(i).ObjectId.ObjectClass.DxfName
            Select Case dxfName
                Case "LINE"
                    o = acTrans.GetObject(SS(i).ObjectId, DatabaseServices.OpenMode.ForRead)
                    Dim ln As Line = CType(o, Line)
                    pnt1 = ln.StartPoint
                    pnt2 = ln.EndPoint
                    ' Rounding to three decimals goes through a string and back to Single. For
                    ' example, 1.23456 becomes "1.235" and then 1.235.
                    lnx1 = Format(pnt1.X, "#0.000")
                    lny1 = Format(pnt1.Y, "#0.000")
                    lnz1 = Format(pnt1.Z, "#0.000")
                    lnx2 = Format(pnt2.X, "#0.000")
                    lny2 = Format(pnt2.Y, "#0.000")
                    lnz2 = Format(pnt2.Z, "#0.000")
                    ' va(1) is read afterwards as this entity's VALLETRO string.
                    GETEXTDATA(o, vvv, va, "VALLETRO")
                    ' Only lines whose VALLETRO data starts with the field BEAM are matched.
                    If NthField(va(1), 1, "^") = "BEAM" Then
                        ' Start is compared only to start and end only to end, so a line drawn in
                        ' the reverse direction does not match its record. The first matching
                        ' record wins.
                        For n = 1 To nn
                            Dim b1, b2, b3, b4, b5, b6 As Boolean
                            b1 = ApproximatelyEqual(xx1(n), lnx1)
                            b2 = ApproximatelyEqual(yy1(n), lny1)
                            b3 = ApproximatelyEqual(zz1(n), lnz1)
                            b4 = ApproximatelyEqual(xx2(n), lnx2)
                            b5 = ApproximatelyEqual(yy2(n), lny2)
                            b6 = ApproximatelyEqual(zz2(n), lnz2)

                            If b1 And b2 And b3 And b4 And b5 And b6 Then
                                ' The object was opened for read, so it must be upgraded before
                                ' its XData can be assigned.
                                o.UpgradeOpen()
                                Dim S9A As String = va(1)
                                ' The case-insensitive search for ";EL" stops a rerun from
                                ' appending the marker twice.
                                k = InStr(1, S9A, ";EL", CompareMethod.Text)
                                If k = 0 Then
                                    Dim reb As New ResultBuffer()
                                    reb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                    reb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, va(1) & ";EL^"))
                                    o.XData = reb
                                End If
                                ' Assigning XData with the CADMAXQ name replaces only that
                                ' application's group, so the VALLETRO group written above stays.
                                Dim rbCadmaxq As New ResultBuffer
                                RegApp("CADMAXQ")
                                rbCadmaxq.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAXQ"))
                                rbCadmaxq.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, rec(n)))
                                ' On a rerun this replaces any earlier CADMAXQ payload with the
                                ' matched record's text.
                                o.XData = rbCadmaxq
                                Exit For
                            End If
                        Next n
                    End If
                ' Points need no BEAM check, so every selected point is compared with the node
                ' records.
                Case "POINT"
                    o = acTrans.GetObject(SS(i).ObjectId, DatabaseServices.OpenMode.ForRead)
                    Dim pt As DBPoint = CType(o, DBPoint)
                    Dim pnt As Point3d = pt.Position
                    ' The "#.000" format drops a leading zero, for example ".500", which still
                    ' converts back to 0.5.
                    ptx = Format(pnt.X, "#.000")
                    pty = Format(pnt.Y, "#.000")
                    ptz = Format(pnt.Z, "#.000")
                    GETEXTDATA(o, vvv, va, "VALLETRO")
                    ' Only the first node whose three rounded coordinates agree is used.
                    For nd As Integer = 1 To j
                        Dim c1, c2, c3 As Boolean
                        c1 = ApproximatelyEqual(gx(nd), ptx)
                        c2 = ApproximatelyEqual(gy(nd), pty)
                        c3 = ApproximatelyEqual(gz(nd), ptz)

                        If c1 And c2 And c3 Then
                            o.UpgradeOpen()
                            Dim S9A As String = va(1)
                            k = InStr(1, S9A, ";EL", CompareMethod.Text)
                            If k = 0 Then
                                Dim reb As New ResultBuffer()
                                reb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                reb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, va(1) & ";EL^"))
                                o.XData = reb
                            End If
                            Dim rbCadmaxq As New ResultBuffer
                            RegApp("CADMAXQ")
                            rbCadmaxq.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAXQ"))
                            rbCadmaxq.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, recn(nd)))
                            o.XData = rbCadmaxq
                            Exit For
                        End If
                    Next nd
            End Select
        Next i

        sSet.Dispose()
        ' Commit keeps every XData change made in the loop; if the command never reaches this
        ' line, nothing is saved.
        acTrans.Commit()
    End Sub

End Class
