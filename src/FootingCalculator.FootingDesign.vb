' Finds grid labels for points and, through the DFOOT command, turns tagged column lines and load
' points in the drawing into footing outlines. DFOOT gathers selected lines whose VALLETRO
' extended data contains "COLUMN" and points whose VALLETRO text holds "TLD". It pairs each column
' with the point at its start and passes the pair to the footing routine chosen on
' FootingDesignForm. The text each routine returns is parsed for ELX, ELY and ECC to draw a closed
' rectangle, which keeps that text as its own VALLETRO data. All reads and writes share one
' transaction that is committed at the end.
Imports System.Math
Imports Autodesk.AutoCAD.Runtime 'Кэд функция
Imports Autodesk.AutoCAD.ApplicationServices 'Кэд функция
Imports Autodesk.AutoCAD.DatabaseServices 'Кэд функция
Imports Autodesk.AutoCAD.EditorInput 'Кэд функция
Imports Autodesk.AutoCAD.Geometry 'Кэд функция

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Turns an "x^y" coordinate string into a grid label such as "B1": one axis gives a letter
    ''' (index 1 is "A") and the other gives the index number. Both come from the grid files read
    ''' here.
    ''' </summary>
    Function GRIDP(ByRef PX)
        Dim ix, ipx, nx, ny As Integer
        Dim ptx, pty As Single
        Dim ax(100), by(100) As Single
        Dim sax, sby, bvx(100) As String
        sax = ""
        sby = ""
        ' PX must hold x in field 1 and y in field 2, separated by "^".
        ptx = NthField(PX, 1, "^")
        pty = NthField(PX, 2, "^")
        ' Each grid file starts with a header line, and each following line is one grid
        ' coordinate. The coordinates fill ax from index 1 in file order.
        FileOpen(1, "GRIDX.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ipx = LineInput(1)
        ix = 0
        Do While Not EOF(1)
            ix = ix + 1
            ax(ix) = LineInput(1)
        Loop
        nx = ix
        FileClose(1)
        FileOpen(2, "GRIDY.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ' ipx is read again from GRIDY.TXT, so the first line of that file decides the orientation
        ' and the header of GRIDX.TXT is discarded.
        ipx = LineInput(2)
        ix = 0
        Do While Not EOF(2)
            ix = ix + 1
            by(ix) = LineInput(2)
        Loop
        ny = ix
        FileClose(2)
        ' With orientation 1, the x grid gives letters and the y grid gives numbers. Orientation 2
        ' swaps them, and any other value leaves both parts empty.
        If ipx = 1 Then
            For ix = 1 To nx
                ' A coordinate matches within 0.002. If two grid lines match, the later one wins,
                ' and with no match that part of the label stays "".
                If Abs(ptx - ax(ix)) <= 0.002 Then
                    sax = Chr(64 + ix)
                End If
            Next ix
            For ix = 1 To ny
                If Abs(pty - by(ix)) <= 0.002 Then
                    sby = ix
                End If
            Next ix
        End If
        If ipx = 2 Then
            For ix = 1 To ny
                If Abs(pty - by(ix)) <= 0.002 Then
                    sax = Chr(64 + ix)
                End If
            Next ix
            For ix = 1 To nx
                If Abs(ptx - ax(ix)) <= 0.002 Then
                    sby = ix
                End If
            Next ix
        End If
        ' For example, PX "5.000^0.000" with ax = {0, 5}, by = {0, 4} and orientation 1 matches
        ' ax(2) and by(1), which gives "B1".
        GRIDP = sax & sby
    End Function

    <CommandMethod("DFOOT")>
    Public Sub DFOOT()
        FootingDesignForm.Show()

        'Загружаем документ и базу данных
        Dim adoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = adoc.Database
        Dim blockTbl As BlockTable
        Dim blockTblRecMS As BlockTableRecord

        'Объявляем переменные
        Dim PromptSel As PromptSelectionResult
        Dim CurSelSet As SelectionSet
        Dim lcount As Integer
        ' Arrays hold up to 5000 columns and points, filled from index 1; SelObject1 takes the whole selection.
        Dim SelObject1(5000) As SelectedObject
        Dim result(1), result2(1), result3(1) As Object
        Dim st1, st2, st3, st4, nvs, vsp, vstk, fir As Integer
        Dim itld, ise4 As Integer

        Dim y1(5000), y2(5000), yp(5000), ytdp(5000) As Point3d
        Dim fi(5000), a, x2, y2t, xp, yp1 As Single
        Dim colst(5000), tldst(5000), loadst(5000), footrec(5000) As String
        Dim elst(5000) As String
        Dim wlst(5000), sttxt As String
        Dim du, dfi As String
        Dim iscol As Boolean

        PromptSel = adoc.Editor.GetSelection
        If PromptSel.Status <> PromptStatus.OK Then Exit Sub
        CurSelSet = PromptSel.Value
        lcount = CurSelSet.Count
        ReDim SelObject1(lcount)

        sttxt = ""
        st2 = 0
        st4 = 0
        'Запустить транзакцию
        Dim myT As Transaction = db.TransactionManager.StartTransaction

        For li As Integer = 0 To lcount - 1
            SelObject1(li) = CurSelSet.Item(li)
            Dim SelectedEnt As ObjectId = SelObject1(li).ObjectId

            Dim DxfName As String = SelectedEnt.ObjectClass.DxfName
            Dim obj As DBObject = myT.GetObject(SelObject1(li).ObjectId, OpenMode.ForRead)

            'LINE
            If DxfName = "LINE" Then

                Dim olin As Line = obj
                Dim lstart As Point3d = olin.StartPoint
                Dim lend As Point3d = olin.EndPoint
                ' Coordinates are rounded to three decimals so the exact Point3d comparison when
                ' pairing columns with points still matches. For example, an X of 10.0004 becomes
                ' 10.000.
                lstart = New Point3d(Format(lstart.X, "#0.000"),
                             Format(lstart.Y, "#0.000"), Format(lstart.Z, "#0.000"))
                lend = New Point3d(Format(lend.X, "#0.000"),
                             Format(lend.Y, "#0.000"), Format(lend.Z, "#0.000"))
                GETEXTDATA(obj, result, result2, "VALLETRO")

                ' A line counts as a column only when its VALLETRO text contains "COLUMN", in any
                ' case.
                iscol = InStr(1, result2(1), "COLUMN", CompareMethod.Text) <> 0
                If iscol Then
                    st2 = st2 + 1
                    y1(st2) = lstart
                    y2(st2) = lend
                    colst(st2) = result2(1)
                End If
            End If

            'POINT
            If DxfName = "POINT" Then

                Dim opoint As DBPoint = obj
                Dim colp As Point3d = opoint.Position
                colp = New Point3d(Format(colp.X, "#0.000"),
                             Format(colp.Y, "#0.000"), Format(colp.Z, "#0.000"))
                GETEXTDATA(obj, result, result2, "VALLETRO")

                ' A point is kept only when its VALLETRO text contains "TLD", ignoring case. A
                ' nonzero InStr position counts as true.
                itld = InStr(1, result2(1), "TLD", CompareMethod.Text)
                If itld Then
                    st4 = st4 + 1
                    yp(st4) = colp
                    tldst(st4) = result2(1)

                    ' The ";WL" and ";EL" markers decide whether extra text is fetched from
                    ' CADMAXW or CADMAXQ. Otherwise the slot is set to "", so every stored index
                    ' has a defined value.
                    ise4 = InStr(1, tldst(st4), ";WL", CompareMethod.Text)
                    If Not ise4 = 0 Then
                        GETEXTDATA(obj, result, result2, "CADMAXW")
                        wlst(st4) = result2(1)
                    Else
                        wlst(st4) = ""
                    End If
                    ise4 = InStr(1, tldst(st4), ";EL", CompareMethod.Text)
                    If Not ise4 = 0 Then
                        GETEXTDATA(obj, result, result2, "CADMAXQ")
                        elst(st4) = result2(1)
                    Else
                        elst(st4) = ""
                    End If

                End If
            End If

        Next li

        ' The counts are copied out because st2 is reused below as the point loop counter.
        vsp = st2
        vstk = st4
        st3 = 0
        For st1 = 1 To vsp
            ' Field 2 of the column text picks the shape. "R" takes a, x2 and y2t from fields 3 to
            ' 5, while "C" takes a from field 3, reuses it as x2 and takes y2t from field 4. Any
            ' other code leaves fir, a, x2 and y2t as the previous column set them.
            du = NthField(colst(st1), 2, "^")
            If du = "R" Then
                fir = 1
                a = NthField(colst(st1), 3, "^")
                x2 = NthField(colst(st1), 4, "^")
                y2t = NthField(colst(st1), 5, "^")
            End If
            If du = "C" Then
                fir = 2
                a = NthField(colst(st1), 3, "^")
                x2 = a
                y2t = NthField(colst(st1), 4, "^")
            End If

            For st2 = 1 To vstk
                ' A point pairs with a column only when it sits exactly on the rounded start of
                ' the column line and that start has Z of zero or below. A point can pair with
                ' more than one column.
                If yp(st2) = y1(st1) And y1(st1).Z <= 0 Then 'wall or column

                    ' Field 1 of the form's foottype chooses the routine. If none of the four
                    ' names match, no routine runs, and sttxt still holds the text of the last
                    ' footing, which is recorded again.
                    dfi = NthField(FootingDesignForm.foottype, 1, "^")
                    If dfi = "ISFOOT" Then
                        Call IFOOT(tldst(st2), wlst(st2), elst(st2), a, x2, y2t, fir, sttxt)
                    End If
                    If dfi = "IRFOOT" Then
                        Call RFOOT(tldst(st2), wlst(st2), elst(st2), a, x2, y2t, fir, sttxt)
                    End If
                    If dfi = "IEFOOT" Then
                        Call EFOOT(tldst(st2), wlst(st2), elst(st2), a, x2, y2t, fir, sttxt)
                    End If
                    If dfi = "ICFOOT" Then
                        Call CFOOT(tldst(st2), wlst(st2), elst(st2), a, x2, y2t, fir, sttxt)
                    End If

                    ' Each pairing adds one footing record: the point position, the design text
                    ' and y2t converted to radians.
                    st3 = st3 + 1
                    ytdp(st3) = yp(st2)
                    footrec(st3) = sttxt
                    fi(st3) = DegreesToRadians(y2t)
                End If

            Next st2

        Next st1

        vsp = st3
        For st1 = 1 To vsp
            Call SetLayer("FOOT")
            Dim rdt As String
            rdt = footrec(st1)

            ' Each tag value is read by NEXTSTR, starting 4 characters after the tag found by
            ' InStr, up to "^". result3(1) is the value read.
            nvs = InStr(1, rdt, "ELX", CompareMethod.Text)
            result3 = NEXTSTR(rdt, nvs + 4, "^")
            x2 = result3(1)
            nvs = InStr(1, rdt, "ELY", CompareMethod.Text)
            result3 = NEXTSTR(rdt, nvs + 4, "^")
            y2t = result3(1)
            nvs = InStr(1, rdt, "ECC", CompareMethod.Text)
            ' ECC holds two values, x then y. Without ECC, xp and yp1 are zero.
            xp = 0 : yp1 = 0
            If nvs Then
                result3 = NEXTSTR(rdt, nvs + 4, "^")
                xp = result3(1)
                ' result3(0) gives the position where NEXTSTR continues, so the second ECC value
                ' is read right after the first.
                result3 = NEXTSTR(rdt, result3(0), "^")
                yp1 = result3(1)
            End If

            Dim fx(3) As Point2d
            ' The corners go counter-clockwise around the point shifted by the ECC offset. For
            ' example, a point at (10,20) with ELX 2, ELY 3 and no ECC gives (9,18.5), (11,18.5),
            ' (11,21.5) and (9,21.5).
            fx(0) = New Point2d((ytdp(st1).X + xp - x2 / 2), (ytdp(st1).Y + yp1 - y2t / 2))
            fx(1) = New Point2d((ytdp(st1).X + xp + x2 / 2), (ytdp(st1).Y + yp1 - y2t / 2))
            fx(2) = New Point2d((ytdp(st1).X + xp + x2 / 2), (ytdp(st1).Y + yp1 + y2t / 2))
            fx(3) = New Point2d((ytdp(st1).X + xp - x2 / 2), (ytdp(st1).Y + yp1 + y2t / 2))

            'Откроем таблицу блоков
            blockTbl = myT.GetObject(db.BlockTableId, OpenMode.ForRead)
            blockTblRecMS = myT.GetObject(blockTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            'Создадим ПОЛИЛИНИИ
            Dim PolLine As New Polyline()
            PolLine.AddVertexAt(0, fx(0), 0, 0, 0)
            PolLine.AddVertexAt(1, fx(1), 0, 0, 0)
            PolLine.AddVertexAt(2, fx(2), 0, 0, 0)
            PolLine.AddVertexAt(3, fx(3), 0, 0, 0)

            PolLine.ColorIndex = 2
            ' AddNewlyCreatedDBObject must follow AppendEntity so the transaction takes charge of
            ' the new polyline before its XData is written.
            PolLine.Closed = True 'сделаем замкнутой последнюю пол-линию
            blockTblRecMS.AppendEntity(PolLine)
            myT.AddNewlyCreatedDBObject(PolLine, True)

            Dim rbfoot As New ResultBuffer
            Dim xobj As DBObject = myT.GetObject(PolLine.ObjectId, OpenMode.ForWrite)
            ' The full footing text is stored under VALLETRO, so it can be read back like the
            ' column and point tags.
            rbfoot.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
            rbfoot.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, rdt))
            xobj.XData = rbfoot

        Next st1

        CurSelSet.Dispose()
        ' Committing saves every new polyline and its XData together. If the sub leaves before
        ' this point, none of them are committed.
        myT.Commit()
    End Sub

End Class
