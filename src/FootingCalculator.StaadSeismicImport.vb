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
        db.Pdmode = 34
        db.Pdsize = 0.05
        Dim sSet As SelectionSet
        Dim psr As PromptSelectionResult = doc.Editor.GetSelection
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
        Dim el(5000) As Single, csec(5000) As Single, Asec(5000) As Single, moi(5000) As Single, x(5000) As Single, midpt(5000) As Single
        Dim el1(5000) As Single, x1(5000) As Single, y1(5000) As Single
        n = 0
        FileOpen(1, "STAADEQ_MEMB.TXT", Microsoft.VisualBasic.OpenMode.Input)
        While Not EOF(1)
            n = n + 1
            ReDim Preserve rec(n)
            rec(n) = LineInput(1)
        End While
        Dim splitArr() As Single
        Dim aaa As String, dxfName As String
        Dim dd As Single, df As Single, s1 As Single, s2 As Single, s3 As Single, s4 As Single
        Dim dd1 As Single, df1 As Single, s5 As Single
        Dim acTrans As Transaction
        FileClose(1)
        nn = n
        ReDim el(nn), csec(nn), Asec(nn), moi(nn), x(nn), midpt(nn)
        ReDim splitArr(5)
        For n = 1 To nn
            ' Each member line must contain "/". The text before it holds comma-separated fields,
            ' and the text after it becomes the record stored on the drawing object.
            k = InStr(1, rec(n), "/", CompareMethod.Text)
            s = Mid(rec(n), 1, k - 1)
            rec(n) = Mid(rec(n), k + 1)
            ' Fields 2 to 7 are compared later with the line's start X, Y, Z and end X, Y, Z, in
            ' that order.
            el(n) = NthField(s, 2, ",")
            csec(n) = NthField(s, 3, ",")
            Asec(n) = NthField(s, 4, ",")
            moi(n) = NthField(s, 5, ",")
            x(n) = NthField(s, 6, ",")
            midpt(n) = NthField(s, 7, ",")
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
        ReDim el1(j), x1(j), y1(j)
        For n = 1 To j
            k = InStr(1, recn(n), "/", CompareMethod.Text)
            ' Node lines without "/" are skipped, and their slots keep coordinates of 0.
            If k Then
                aaa = Mid(recn(n), 1, k - 1)
                recn(n) = Mid(recn(n), k + 1)
                el1(n) = NthField(aaa, 2, ",")
                x1(n) = NthField(aaa, 3, ",")
                y1(n) = NthField(aaa, 4, ",")
            End If
        Next n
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
                    ' Rounds to three decimals through a string, e.g. 12.34567 becomes "12.346",
                    ' which converts back to 12.346.
                    dd = Format(pnt1.X, "#0.000")
                    df = Format(pnt1.Y, "#0.000")
                    s1 = Format(pnt1.Z, "#0.000")
                    s2 = Format(pnt2.X, "#0.000")
                    s3 = Format(pnt2.Y, "#0.000")
                    s4 = Format(pnt2.Z, "#0.000")
                    GETEXTDATA(o, vvv, va, "VALLETRO")
                    ' Only lines whose VALLETRO data starts with the field BEAM are matched.
                    If NthField(va(1), 1, "^") = "BEAM" Then
                        ' The start point is matched against fields 2 to 4 and the end point
                        ' against 5 to 7, so a line drawn in the reverse direction finds no
                        ' record. The first matching record in file order wins.
                        For n = 1 To nn
                            Dim b1, b2, b3, b4, b5, b6 As Boolean
                            b1 = ApproximatelyEqual(el(n), dd)
                            b2 = ApproximatelyEqual(csec(n), df)
                            b3 = ApproximatelyEqual(Asec(n), s1)
                            b4 = ApproximatelyEqual(moi(n), s2)
                            b5 = ApproximatelyEqual(x(n), s3)
                            b6 = ApproximatelyEqual(midpt(n), s4)

                            If b1 And b2 And b3 And b4 And b5 And b6 Then
                                ' The object was opened for read and must be upgraded before its
                                ' XData is written.
                                o.UpgradeOpen()
                                Dim S9A As String = va(1)
                                ' The ";EL" tag is appended only once, so running the import again
                                ' does not repeat it.
                                k = InStr(1, S9A, ";EL", CompareMethod.Text)
                                If k = 0 Then
                                    Dim reb As New ResultBuffer()
                                    reb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                    reb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, va(1) & ";EL^"))
                                    o.XData = reb
                                End If
                                ' Assigning XData with the CADMAXQ name replaces only that
                                ' application's group, so the VALLETRO group written above stays.
                                Dim rbAreaName2 As New ResultBuffer
                                ' The application name must be registered before XData carrying it
                                ' is assigned.
                                RegApp("CADMAXQ")
                                rbAreaName2.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAXQ"))
                                rbAreaName2.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, rec(n)))
                                o.XData = rbAreaName2
                                Exit For
                            End If
                        Next n
                    End If
                Case "POINT"
                    o = acTrans.GetObject(SS(i).ObjectId, DatabaseServices.OpenMode.ForRead)
                    Dim pt As DBPoint = CType(o, DBPoint)
                    Dim pnt As Point3d = pt.Position
                    ' With this format 0.5 becomes ".500", which still converts back to 0.5.
                    dd1 = Format(pnt.X, "#.000")
                    df1 = Format(pnt.Y, "#.000")
                    s5 = Format(pnt.Z, "#.000")
                    GETEXTDATA(o, vvv, va, "VALLETRO")
                    ' Every selected point is checked, with no BEAM filter, against fields 2 to 4
                    ' of each node record.
                    For nd As Integer = 1 To j
                        Dim c1, c2, c3 As Boolean
                        c1 = ApproximatelyEqual(el1(nd), dd1)
                        c2 = ApproximatelyEqual(x1(nd), df1)
                        c3 = ApproximatelyEqual(y1(nd), s5)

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
                            Dim rbAreaName2 As New ResultBuffer
                            RegApp("CADMAXQ")
                            rbAreaName2.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAXQ"))
                            rbAreaName2.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, recn(nd)))
                            o.XData = rbAreaName2
                            Exit For
                        End If
                    Next nd
            End Select
        Next i

        sSet.Dispose()
        acTrans.Commit()
    End Sub

End Class
