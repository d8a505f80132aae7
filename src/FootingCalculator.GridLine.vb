' Builds a grid layout in model space from selected LINE objects tagged as beams or columns.
' Distinct X and Y coordinates are collected from those lines and sorted. They pass through the
' text files GRIDX.TXT and GRIDY.TXT, with the chosen label mode written first. A circle and a
' label are then drawn at both ends of every axis, between two picked corners. The first
' transaction only reads the selection; a second one, opened after the files are written, does all
' the drawing.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices

Partial Public Class FootingCalculator
    ''' <summary>
    ''' The command always runs against the active document; the selection must succeed or nothing
    ''' is written or drawn.
    ''' </summary>
    <CommandMethod("GRIDLINE")> Public Sub GRIDLINE()
        Dim PD1 As Point3d
        Dim PD2 As Point3d

        Dim CDM1 As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim DB As Autodesk.AutoCAD.DatabaseServices.Database = CDM1.Database

        Dim PSR As PromptSelectionResult = CDM1.Editor.GetSelection()
        If PSR.Status <> PromptStatus.OK Then Exit Sub
        Dim SS As SelectionSet = PSR.Value

        Dim DBO As DBObject
        Dim TR As Transaction = DB.TransactionManager.StartTransaction()

        Dim J As Integer
        Dim SSlen As Integer = SS.Count
        ' Only indexes 0 to Count-1 of this array are used.
        Dim SSO(SSlen) As SelectedObject

        Dim DXF1 As String
        Dim BLOCKNAME As String

        Dim ValS(1) As Object
        Dim ValN(1) As Object
        Dim ValC(1) As Object

        Dim NB As Integer
        Dim NC As Integer
        Dim NG As Integer
        Dim NA As Integer

        ' The coordinate and name arrays are filled from index 1 upward, leaving slot 0 unused,
        ' and each holds at most 5000 entries.
        Dim JBList(5000) As Integer
        Dim JCList(5000) As Integer

        Dim JB As Integer
        Dim JC As Integer
        Dim JK As Integer
        Dim I As Integer
        Dim MARK As Integer

        Dim PBS(5000) As Point3d
        Dim PBE(5000) As Point3d
        Dim PCS(5000) As Point3d
        Dim PCE(5000) As Point3d

        Dim PGX(5000) As Single
        Dim PGY(5000) As Single

        Dim XY As Single
        Dim XY1 As Single

        Dim STR_1(5000) As String
        Dim STR_2(5000) As String
        Dim STR_3(5000) As String

        Dim LABELMODE As Integer
        Dim N1 As Integer
        Dim N2 As Integer
        Dim N3 As Integer

        Dim JX As Integer
        Dim JY As Integer

        Dim BT As Autodesk.AutoCAD.DatabaseServices.BlockTable
        Dim MS As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord

        Dim PTR As PromptPointResult
        Dim PTO As PromptPointOptions
        Dim PTN1 As Point3d
        Dim PTN2 As Point3d
        Dim PTN3 As Point3d
        Dim PTN4 As Point3d

        Dim COUNTA As Integer
        Dim NUMBER1 As String
        Dim NUMBER As String

        Dim NU1 As Single
        Dim NU2 As Single

        NB = 0
        NC = 0

        ' Non-LINE objects in the selection are skipped. A line whose extended-data text contains
        ' neither word is skipped too.
        For J = 0 To SSlen - 1
            SSO(J) = SS.Item(J)
            DXF1 = SSO(J).ObjectId.ObjectClass.DxfName
            DBO = TR.GetObject(SSO(J).ObjectId, OpenMode.ForRead)
            If DXF1 = "LINE" Then
                Dim SLN As Line = DBO
                PD1 = SLN.StartPoint
                PD2 = SLN.EndPoint
                ' Formatting each coordinate to three decimals and converting it back rounds it,
                ' so 12.34567 becomes 12.346 before any comparison.
                PD1 = New Point3d(Format(PD1.X, "#0.000"), Format(PD1.Y, "#0.000"), Format(PD1.Z, "#0.000"))
                PD2 = New Point3d(Format(PD2.X, "#0.000"), Format(PD2.Y, "#0.000"), Format(PD2.Z, "#0.000"))
                BLOCKNAME = "VALLETRO"
                GETEXTDATA(DBO, ValS, ValN, BLOCKNAME)
                ' The match ignores case and can be anywhere in the text, so a value containing
                ' both words is counted as a column and as a beam.
                If (InStr(1, ValN(1), "COLUMN", vbTextCompare) <> 0) Then
                    NC = NC + 1
                    PCS(NC) = PD1
                    PCE(NC) = PD2
                    STR_2(NC) = ValN(1)

                End If
                If (InStr(1, ValN(1), "BEAM", vbTextCompare) <> 0) Then
                    NB = NB + 1
                    PBS(NB) = PD1
                    PBE(NB) = PD2
                    STR_2(NB) = ValN(1)

                End If
            End If
        Next
        SS.Dispose()
        ' Committing here only ends the read; the second transaction below makes all changes.
        TR.Commit()

        NA = NB
        NG = NC

        JX = 0
        For JB = 1 To NA
            ' The first beam seeds the list with its start X, and with its end X when the two
            ' differ by more than 0.01. A beam from (0,0) to (6,0) gives 0 and 6, while a beam
            ' from (3,0) to (3,8) gives only 3.
            If (JB = 1) Then
                JX = JX + 1
                PGX(JX) = PBS(JB).X

                If (Math.Abs(PBS(JB).X - PBE(JB).X) > 0.01) Then
                    JX = JX + 1
                    PGX(JX) = PBE(JB).X
                End If
            End If

            ' A value is added only when no stored value lies within 0.01 of it. With 6 stored,
            ' 6.005 is dropped and 6.02 is added.
            MARK = 0
            For JK = 1 To JX
                If (Math.Abs(PBS(JB).X - PGX(JK)) <= 0.01) Then
                    MARK = 1
                End If
            Next
            If MARK = 0 Then
                JX = JX + 1
                PGX(JX) = PBS(JB).X
            End If
            MARK = 0
            For JK = 1 To JX
                If (Math.Abs(PBE(JB).X - PGX(JK)) <= 0.01) Then
                    MARK = 1
                End If
            Next
            If MARK = 0 Then
                JX = JX + 1
                PGX(JX) = PBE(JB).X
            End If

        Next

        ' Columns add only their start point's X, after the beams, using the same 0.01 tolerance.
        For JC = 1 To NG
            MARK = 0
            For JK = 1 To JX
                If (Math.Abs(PCS(JC).X - PGX(JK)) <= 0.01) Then
                    MARK = 1
                End If
            Next
            If MARK = 0 Then
                JX = JX + 1
                PGX(JX) = PCS(JC).X
            End If

        Next

        N2 = JX

        ' This exchange sort puts the distinct X values in ascending order, so axis labels run
        ' from left to right.
        For I = 1 To N2 - 1
            For J = I + 1 To N2
                If (PGX(J) < PGX(I)) Then
                    XY = PGX(J)
                    PGX(J) = PGX(I)
                    PGX(I) = XY
                End If
            Next
        Next

        ' The Y pass repeats the X logic on Y coordinates, giving the horizontal axes.
        JY = 0
        For JB = 1 To NA
            If (JB = 1) Then
                JY = JY + 1
                PGY(JY) = PBS(JB).Y
                If (Math.Abs(PBS(JB).Y - PBE(JB).Y) > 0.01) Then
                    JY = JY + 1
                    PGY(JY) = PBE(JB).Y
                End If
            End If
            MARK = 0
            For JK = 1 To JY
                If (Math.Abs(PBS(JB).Y - PGY(JK)) <= 0.01) Then
                    MARK = 1
                End If
            Next
            If MARK = 0 Then
                JY = JY + 1
                PGY(JY) = PBS(JB).Y
            End If
            MARK = 0
            For JK = 1 To JY
                If (Math.Abs(PBE(JB).Y - PGY(JK)) <= 0.01) Then
                    MARK = 1
                End If
            Next
            If MARK = 0 Then
                JY = JY + 1
                PGY(JY) = PBE(JB).Y
            End If
        Next

        For JC = 1 To NG
            MARK = 0
            For JK = 1 To JY
                If (Math.Abs(PCS(JC).Y - PGY(JK)) <= 0.01) Then
                    MARK = 1
                End If
            Next
            If MARK = 0 Then
                JY = JY + 1
                PGY(JY) = PCS(JC).Y
            End If

        Next

        N3 = JY

        For I = 1 To N3 - 1
            For J = I + 1 To N3
                If (PGY(J) < PGY(I)) Then
                    XY1 = PGY(J)
                    PGY(J) = PGY(I)
                    PGY(I) = XY1
                End If
            Next
        Next


        ' An empty reply or Cancel ends the command before any file is written. A non-numeric
        ' reply fails the conversion to Integer on the next line.
        NUMBER = InputBox("Enter-1 for A,B,C along Y direction" & Chr(10) & "Enter-2 for A,B,C along X direction:", "")
        If NUMBER = "" Then Exit Sub
        N1 = NUMBER
        ' The relative file names resolve against the process's current directory. Each file holds
        ' the label mode on its first line, then one sorted coordinate per line.
        FileOpen(1, "GRIDX.TXT", Microsoft.VisualBasic.OpenMode.Output)
        Print(1, N1 & Chr(10))
        For I = 1 To N2
            Print(1, Format((PGX(I)), "#0.000") & Chr(10))
        Next
        FileClose(1)

        FileOpen(2, "GRIDY.TXT", Microsoft.VisualBasic.OpenMode.Output)
        Print(2, N1 & Chr(10))
        For I = 1 To N3
            Print(2, Format((PGY(I)), "#0.000") & Chr(10))
        Next
        FileClose(2)

        Dim txtwrite As String

        txtwrite = ""

        TR = DB.TransactionManager.StartTransaction()
        SetLayer("GRIDLINE")
        BT = TR.GetObject(DB.BlockTableId, OpenMode.ForRead)
        MS = TR.GetObject(BT(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        PTO = New PromptPointOptions("")
        PTO.Message = vbLf & "Specify first corner:"
        PTR = CDM1.Editor.GetPoint(PTO)
        ' Only Cancel is checked; the transaction is disposed without a commit, so nothing is
        ' added.
        If PTR.Status = PromptStatus.Cancel Then TR.Dispose() : Exit Sub
        PTN1 = PTR.Value
        PTO.Message = vbLf & "Specify other corner:"
        PTR = CDM1.Editor.GetCorner("Specify other corner:", PTN1)
        If PTR.Status = PromptStatus.Cancel Then TR.Dispose() : Exit Sub
        PTN2 = PTR.Value

        ' The corners are rounded like the line points. The X axes take their end Y values from
        ' the two corners, and the Y axes take their end X values.
        PTN1 = New Point3d(Format(PTN1.X, "#0.000"), Format(PTN1.Y, "#0.000"), Format(PTN1.Z, "#0.000"))
        PTN2 = New Point3d(Format(PTN2.X, "#0.000"), Format(PTN2.Y, "#0.000"), Format(PTN2.Z, "#0.000"))

        FileOpen(1, "GRIDX.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ' The mode is read back from the file rather than taken from N1, so the drawing follows
        ' whatever the file's first line holds.
        LABELMODE = LineInput(1)
        COUNTA = 0
        Do Until EOF(1)

            NUMBER = LineInput(1)
            NU1 = CType(NUMBER, Single)
            ' Each X axis gets two ends, one at the first corner's Y and one at the other corner's
            ' Y.
            PTN3 = New Point3d(NU1, PTN1.Y, PTN1.Z)
            PTN4 = New Point3d(NU1, PTN2.Y, PTN2.Z)
            DrawCircle(PTN3, 0.3, 7, MS, TR)
            ' Mode 1 labels X axes with letters (Chr(65) is A, then B, C) and Y axes with numbers
            ' from 1. Mode 2 swaps them. Any other mode leaves txtwrite unchanged, so the previous
            ' label repeats.
            If (LABELMODE = 1) Then
                txtwrite = Chr(COUNTA + 65)
            End If

            If (LABELMODE = 2) Then
                txtwrite = COUNTA + 1
            End If

            ' The same label is written at both ends of the axis, each time with a radius-0.3
            ' circle drawn at that point.
            actext1(txtwrite, PTN3, 0.3, 0, 7, 3, MS, TR)

            DrawCircle(PTN4, 0.3, 7, MS, TR)
            actext1(txtwrite, PTN4, 0.3, 0, 7, 3, MS, TR)

            COUNTA = COUNTA + 1

        Loop
        FileClose(1)

        ' The Y file is read the same way; COUNTA restarts at 0, so labels begin again at A or 1.
        FileOpen(1, "GRIDY.TXT", Microsoft.VisualBasic.OpenMode.Input)
        LABELMODE = LineInput(1)
        COUNTA = 0
        Do Until EOF(1)

            NUMBER1 = LineInput(1)
            NU2 = CType(NUMBER1, Single)
            PTN3 = New Point3d(PTN1.X, NU2, PTN1.Z)
            PTN4 = New Point3d(PTN2.X, NU2, PTN2.Z)
            DrawCircle(PTN3, 0.3, 7, MS, TR)
            If (LABELMODE = 1) Then
                txtwrite = COUNTA + 1
            End If

            If (LABELMODE = 2) Then
                txtwrite = Chr(COUNTA + 65)
            End If

            actext1(txtwrite, PTN3, 0.3, 0, 7, 3, MS, TR)
            DrawCircle(PTN4, 0.3, 7, MS, TR)
            actext1(txtwrite, PTN4, 0.3, 0, 7, 3, MS, TR)
            COUNTA = COUNTA + 1
        Loop

        FileClose(1)

        ' A single commit adds every circle and label from both files at once.
        TR.Commit()

    End Sub


End Class
