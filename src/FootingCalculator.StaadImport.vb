' Imports structural analysis text output into the active drawing, tagging selected lines with
' member records and handing node records to JOINTX. Each record in STAADOUT_MEMB.TXT and
' STAADOUT_NODE.TXT is split at its first "/": the head is read as comma-separated coordinate
' fields, and the tail is kept as the payload. A selected LINE gets the payload of the first
' member record whose start and end coordinates match its own, stored as ELTAVIO XData. Both
' passes share one transaction, so nothing is saved until the final commit.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry


Partial Public Class FootingCalculator
    <CommandMethod("STAADIMPORT")>
    Public Sub STAADIMPORT() ' This method can have any name

        Dim startPt, endPt As Point3d
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

        Dim db As Database = doc.Database
        ' These display settings are applied before the selection prompt, so they stay changed
        ' even when the user cancels.
        db.Pdmode = 34
        db.Pdsize = 0.05
        Dim ss As SelectionSet
        Dim rts As PromptSelectionResult = doc.Editor.GetSelection()
        If rts.Status <> PromptStatus.OK Then
            Exit Sub
        End If
        ss = rts.Value
        Dim howMany As Integer = ss.Count
        Dim Lines_No, NTH_NO, MidVal As Integer
        Dim interation, NTH_i, i As Integer
        Dim entity As DBObject
        ' The array has howMany+1 slots, and only indices 0 to howMany-1 are filled.
        Dim SelObj(howMany) As SelectedObject
        Dim p1(0 To 1), p2(0 To 1) As Object
        Dim SubCommand(5000) As String
        Dim line1 As String
        Dim SubCommand1(5000) As String
        Dim xx1(5000), yy1(5000), zz1(5000) As Single
        Dim xx2(5000), yy2(5000), zz2(5000) As Single
        Dim gx(5000), gy(5000), gz(5000) As Single
        interation = 0
        FileOpen(1, "STAADOUT_MEMB.TXT", Microsoft.VisualBasic.OpenMode.Input)
        While Not EOF(1)
            ' Entries start at index 1, and the arrays grow to the file's length.
            interation = interation + 1
            ReDim Preserve SubCommand(interation)
            SubCommand(interation) = LineInput(1)
        End While
        FileClose(1)
        Lines_No = interation
        ' Without Preserve, every coordinate resets to zero, so records lacking "/" keep all-zero
        ' coordinates and are skipped by the same-plan test below.
        ReDim xx1(Lines_No), yy1(Lines_No), zz1(Lines_No), xx2(Lines_No), yy2(Lines_No), zz2(Lines_No)
        For NTH_i = 1 To Lines_No
            ' For "A,1,2,3/XYZ", MidVal is 8, so the head is "A,1,2,3" and the tail "XYZ" replaces
            ' the record as its payload.
            MidVal = InStr(1, SubCommand(NTH_i), "/", CompareMethod.Text)
            If MidVal <> 0 Then
                line1 = Mid(SubCommand(NTH_i), 1, MidVal - 1)
                SubCommand(NTH_i) = Mid(SubCommand(NTH_i), MidVal + 1)
                ' NthField is asked for fields 2 to 7: start X, Y, Z, then end X, Y, Z.
                xx1(NTH_i) = NthField(line1, 2, ",")
                yy1(NTH_i) = NthField(line1, 3, ",")
                zz1(NTH_i) = NthField(line1, 4, ",")
                xx2(NTH_i) = NthField(line1, 5, ",")
                yy2(NTH_i) = NthField(line1, 6, ",")
                zz2(NTH_i) = NthField(line1, 7, ",")
            End If
        Next
        Using Trx As Transaction = db.TransactionManager.StartTransaction()

        Dim entityname As String
        For i = 0 To howMany - 1
            SelObj(i) = ss.Item(i)
            entityname = SelObj(i).ObjectId.ObjectClass.DxfName
            If entityname = "LINE" Then
                entity = Trx.GetObject(SelObj(i).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                Dim lineEnt As Line = entity
                startPt = lineEnt.StartPoint
                endPt = lineEnt.EndPoint
                GETEXTDATA(entity, p1, p2, "VALLETRO")
                ' Lines whose ends share X and Y (vertical or zero-length) are never tagged.
                If ApproximatelyEqual(startPt.X, endPt.X) And ApproximatelyEqual(startPt.Y, endPt.Y) Then
                    Continue For
                End If

                For NTH_NO = 1 To Lines_No
                    If SubCommand(NTH_NO) = Nothing Or SubCommand(NTH_NO) = "" Then
                        Continue For
                    End If
                    If ApproximatelyEqual(xx1(NTH_NO), xx2(NTH_NO)) And ApproximatelyEqual(yy1(NTH_NO), yy2(NTH_NO)) Then
                        Continue For
                    End If
                    ' Matching is direction-sensitive, so a line drawn from the record's end to
                    ' its start does not match.
                    If ApproximatelyEqual(xx1(NTH_NO), startPt.X) And ApproximatelyEqual(yy1(NTH_NO), startPt.Y) And ApproximatelyEqual(zz1(NTH_NO), startPt.Z) And ApproximatelyEqual(xx2(NTH_NO), endPt.X) And ApproximatelyEqual(yy2(NTH_NO), endPt.Y) And ApproximatelyEqual(zz2(NTH_NO), endPt.Z) Then
                        ' The entity was opened for read, and it must be upgraded before its XData
                        ' can be set.
                        entity.UpgradeOpen()
                        Dim xdata As New ResultBuffer
                        RegApp("ELTAVIO")
                        xdata.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "ELTAVIO")) ' Registered application name
                        xdata.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, SubCommand(NTH_NO)))
                        ' Assigning XData overwrites any earlier ELTAVIO data on this line, so
                        ' rerunning the import replaces the tag.
                        entity.XData = xdata
                        ' Only the first matching record tags a line, and any later duplicates are
                        ' ignored.
                        Exit For
                    End If
                Next
            End If
        Next
        ss.Dispose()
        Dim NTH_LINE As Integer
        Dim strlinen As String

        ' File number 1 can be reused because the member file was closed above.
        FileOpen(1, "STAADOUT_NODE.TXT", Microsoft.VisualBasic.OpenMode.Input)
        interation = 0

        While Not EOF(1)
            interation = interation + 1
            ReDim Preserve SubCommand1(interation)
            SubCommand1(interation) = LineInput(1)
        End While
        FileClose(1)
        Lines_No = interation
        ReDim gx(Lines_No), gy(Lines_No), gz(Lines_No)

        Dim BlockTable1 As Autodesk.AutoCAD.DatabaseServices.BlockTable
        Dim ModelSpaceRecord As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
        Dim floatArray(2) As Single
        BlockTable1 = Trx.GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        ' Model space is opened for write once, before the loop, and passed with Trx to every
        ' JOINTX call.
        ModelSpaceRecord = Trx.GetObject(BlockTable1(BlockTableRecord.ModelSpace), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
        For NTH_LINE = 1 To Lines_No
            MidVal = InStr(1, SubCommand1(NTH_LINE), "/", CompareMethod.Text)
            If MidVal <> 0 Then
                strlinen = Mid(SubCommand1(NTH_LINE), 1, MidVal - 1)
                SubCommand1(NTH_LINE) = Mid(SubCommand1(NTH_LINE), MidVal + 1)

                gx(NTH_LINE) = NthField(strlinen, 2, ",")
                gy(NTH_LINE) = NthField(strlinen, 3, ",")
                gz(NTH_LINE) = NthField(strlinen, 4, ",")

                ' Rounds to three decimals through text, e.g. 1.23456 becomes "1.235" and converts
                ' back to 1.235.
                gx(NTH_LINE) = Format(gx(NTH_LINE), "#.000")
                gy(NTH_LINE) = Format(gy(NTH_LINE), "#.000")
                gz(NTH_LINE) = Format(gz(NTH_LINE), "#.000")
                JOINTX(gx(NTH_LINE), gy(NTH_LINE), gz(NTH_LINE), SubCommand1(NTH_LINE), ModelSpaceRecord, Trx)
            End If
        Next
        ' XData and JOINTX work become permanent together, and an exception before this point
        ' leaves the Using block without a commit, so it is all discarded.
        Trx.Commit()
        End Using
    End Sub
End Class
