Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Draws the cross-sections of each beam that BEAMDSEL wrote to BEAMD.TXT, at a point picked for
    ''' that beam: start support (T1, C1), midspan (TM, CM) and end support (T2, C2), each only when
    ''' its CADMAX3 record holds it. Cancel at a point ends the run, as in FOOTD.
    ''' </summary>
    Public Sub BEAMD1()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim tags() As String = {"T1", "C1", "TM", "CM", "T2", "C2"}
        Dim titles() As String = {"START", "MID", "END"}
        FileOpen(3, "BEAMD.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ' The title line and the two corners of the box come first.
        LineInput(3) : LineInput(3) : LineInput(3)
        While EOF(3) = False
            Dim SP As String = LineInput(3)
            Dim EP As String = LineInput(3)
            Dim DISTB As String = LineInput(3)
            Dim REC As String = LineInput(3)
            ' A beam that DBEAM has not designed has no record and is passed over.
            If REC = "" Then Continue While
            Dim pp As New PromptPointOptions("")
            pp.Message = ControlChars.Lf & "Pick point for beam " & NthField(SP, 1, "^") & "," & NthField(SP, 2, "^") & " - " & NthField(EP, 1, "^") & "," & NthField(EP, 2, "^") & ": "
            Dim PP2 As PromptPointResult = doc.Editor.GetPoint(pp)
            If PP2.Status = PromptStatus.Cancel Then FileClose(3) : Exit Sub
            ' Record: SIZE^width^depth^ then per section tag^bars^dia^bars^dia^, and ST^dia^legs^spacing^.
            Dim wb As Single = NthField(REC, 2, "^"), dpth As Single = NthField(REC, 3, "^")
            Dim nf As Integer = NthField(DISTB, 1, "^"), df As Single = NthField(DISTB, 2, "^")
            Dim txst As String = ""
            Dim P As Integer = InStr(1, REC, "^ST^")
            If P Then txst = NthField(Mid(REC, P + 4), 1, "^") & " DIA " & NthField(Mid(REC, P + 4), 2, "^") & " LEGS @ " & NthField(Mid(REC, P + 4), 3, "^")
            Dim Tr As Transaction = db.TransactionManager.StartTransaction()
            SetLayer("BEAMD")
            Dim BT As BlockTable = Tr.GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            Dim Btr As BlockTableRecord = Tr.GetObject(BT(BlockTableRecord.ModelSpace), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            Dim psk1 As Point3d = PP2.Value
            For i As Integer = 0 To 4 Step 2
                Dim PT As Integer = InStr(1, REC, "^" & tags(i) & "^")
                Dim PC As Integer = InStr(1, REC, "^" & tags(i + 1) & "^")
                If PT = 0 Or PC = 0 Then Continue For
                Dim TS As String = Mid(REC, PT + 4), CS As String = Mid(REC, PC + 4)
                Dim nt1 As Integer = CInt(NthField(TS, 1, "^")) + CInt(NthField(TS, 3, "^"))
                Dim nc1 As Integer = CInt(NthField(CS, 1, "^")) + CInt(NthField(CS, 3, "^"))
                Dim txt1 As String = NthField(TS, 1, "^") & "-" & NthField(TS, 2, "^") & IIf(NthField(TS, 3, "^") = "0", "", " + " & NthField(TS, 3, "^") & "-" & NthField(TS, 4, "^"))
                Dim txc1 As String = NthField(CS, 1, "^") & "-" & NthField(CS, 2, "^") & IIf(NthField(CS, 3, "^") = "0", "", " + " & NthField(CS, 3, "^") & "-" & NthField(CS, 4, "^"))
                ' secbeam puts its first count at the top: tension is at the top over a support
                ' and at the bottom at midspan.
                secbeam(psk1, nf, df, wb, dpth, IIf(i = 2, nc1, nt1), IIf(i = 2, nt1, nc1), txt1, txc1, txst, Btr, Tr, db)
                Dim below As Point3d = polar3d(psk1, 270, dpth / 500 + 0.4)
                actext1(titles(i \ 2) & " " & tags(i) & " " & txt1 & " / " & tags(i + 1) & " " & txc1, below, 0.08, 0, 2, 3, Btr, Tr)
                actext1(txst, polar3d(below, 270, 0.15), 0.08, 0, 2, 3, Btr, Tr)
                psk1 = polar3d(psk1, 0, wb / 500 + 2)
            Next
            Tr.Commit()
        End While
        FileClose(3)
    End Sub

End Class
