' Two AutoCAD commands turn selected drawing entities into text files, then hand over to the
' COLUMND and FOOTD methods. The COLUMND command runs only when the shared ColdselDone flag is
' True. It collects column lines and level labels into COLD.TXT, and sorts each column's levels
' into the height ranges listed in COLHTP.TXT to make COLDM.TXT. It reads that back and writes
' COLD1.TXT, where columns with matching data are merged into groups. The FOOTD command finds
' footing outlines and their centres, merges footings of the same kind and size, and writes
' FOOTD.TXT. Entity data comes through GETEXTDATA, and VB file numbers 1 and 2 are each closed
' before they are opened again.
Imports System.Security.Permissions
Imports Microsoft
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Colors
Imports Autodesk
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.CompilerServices
Imports System.Math
Partial Public Class FootingCalculator

    ''' <summary>
    ''' Each file stage is read back by the next one, so the order of the stages below matters.
    ''' COLD.TXT has to be complete before COLDM.TXT is built, and COLDM.TXT before COLD1.TXT.
    ''' </summary>
    <CommandMethod("COLUMND")>
    Public Sub COLDSEL1()
        ' The whole command is skipped with a message unless ColdselDone is True.
        If ColdselDone = True Then
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim selSet As SelectionSet
            Dim selectionRes As PromptSelectionResult = doc.Editor.GetSelection()
            If selectionRes.Status <> PromptStatus.OK Then Exit Sub
            selSet = selectionRes.Value

            Dim v, cnt As Integer
            cnt = selSet.Count

            ' Index 0 is unused, and the selection count bounds the columns and labels.
            Dim selectedObj(cnt) As SelectedObject
            Dim ptcol1(cnt), ptcol2(cnt) As Point3d
            Dim ptlab1(cnt) As Point3d
            Dim collayer(cnt), labellayer(cnt), labelstr(cnt) As String
            ' After each GETEXTDATA call, only element 1 of buffer2 is read, as the entity's data
            ' string.
            Dim buffer1(1), buffer2(1), buffer3(1) As Object
            Dim colnumberr, labelnumber As Integer
            Dim matchlab(cnt) As Integer
            Dim trans As Transaction
            Dim dbobj As DBObject
            trans = db.TransactionManager.StartTransaction()
            colnumberr = 0
            labelnumber = 0
            Dim objName As String
            Dim cnt1 As Integer
            ' Selection indexes start at 0. The column and label counters are raised before each
            ' store, so their entries start at index 1.
            For cnt1 = 0 To cnt - 1
                selectedObj(cnt1) = selSet(cnt1)
                objName = selectedObj(cnt1).ObjectId.ObjectClass.DxfName
                dbobj = trans.GetObject(selectedObj(cnt1).ObjectId, OpenMode.ForRead)
                Select Case objName
                    Case "LINE"
                        Dim colline As Line
                        Dim lp1, lp2 As Point3d
                        colline = dbobj
                        lp1 = colline.StartPoint
                        lp2 = colline.EndPoint
                        ' Format gives text rounded to three decimals, which converts back to
                        ' Double for the point. For example, 1.23456 becomes 1.235.
                        lp1 = New Point3d(Format(lp1.X, "#0.000"), Format(lp1.Y, "#0.000"), Format(lp1.Z, "#0.000"))
                        lp2 = New Point3d(Format(lp2.X, "#0.000"), Format(lp2.Y, "#0.000"), Format(lp2.Z, "#0.000"))
                        GETEXTDATA(dbobj, buffer1, buffer2, "VALLETRO")
                        ' Only lines whose VALLETRO string starts with COLUMN become columns. The
                        ' whole string is kept as the column's layer line.
                        If Left(buffer2(1), 6) = "COLUMN" Then
                            colnumberr = colnumberr + 1
                            ptcol1(colnumberr) = lp1
                            ptcol2(colnumberr) = lp2
                            collayer(colnumberr) = buffer2(1)
                        End If
                    Case "POINT"
                        Dim p As DBPoint
                        Dim pt As Point3d
                        p = dbobj
                        pt = p.Position
                        pt = New Point3d(Format(pt.X, "#0.000"), Format(pt.Y, "#0.000"), Format(pt.Z, "#0.000"))
                        GETEXTDATA(dbobj, buffer1, buffer2, "VALLETRO")

                        'MATCHING TEXT LABELS
                        v = InStr(1, buffer2(1), "TLD", 1)
                        ' Compare mode 1 is a text comparison, so TLD matches in any letter case.
                        ' Any nonzero position counts as True.
                        If v Then
                            labelnumber = labelnumber + 1
                            ptlab1(labelnumber) = pt
                            labellayer(labelnumber) = buffer2(1)
                            ' The label text is read from the separate ELTAVIO data, replacing
                            ' what the VALLETRO read left in buffer2.
                            GETEXTDATA(dbobj, buffer1, buffer2, "ELTAVIO")
                            labelstr(labelnumber) = buffer2(1)
                        End If
                End Select
            Next
            selSet.Dispose()
            ' Nothing is changed here. The commit only ends the transaction, after the points and
            ' strings have been copied out.
            trans.Commit()
            Dim lineno As Integer
            lineno = colnumberr

            Dim lineno1, brk1, i, j, l1, l As Integer
            Dim barlab As String
            lineno1 = labelnumber

            ' The file names have no folder, so each one resolves against the process's current
            ' directory.
            FileOpen(2, "COLD.TXT", Microsoft.VisualBasic.OpenMode.Output)
            ' Each column block holds its X^Y^ line, its layer line, one "Z^" line and one bar
            ' line for each matched label, and then ";".
            For l1 = 1 To lineno
                Print(2, Format(ptcol1(l1).X, "#0.000") & "^" & Format(ptcol1(l1).Y, "#0.000") & "^" & vbLf)
                Print(2, collayer(l1) & vbLf)
                brk1 = 0
                For i = 1 To lineno1
                    ' Only X and Y are matched, within 0.15 of the column start point. Z holds the
                    ' label level. Example: a column at (10.000, 5.000) takes a label at (10.100,
                    ' 4.900) but not one at (10.200, 5.000). A label without a DS3 design is not
                    ' taken.
                    If Abs(ptcol1(l1).X - ptlab1(i).X) <= 0.15 And Abs(ptcol1(l1).Y - ptlab1(i).Y) <= 0.15 And InStr(1, labelstr(i), "DS3", 1) > 0 Then
                        brk1 = brk1 + 1
                        matchlab(brk1) = i
                    End If
                Next i
                ' This is an exchange sort. After the inner loop, slot i holds the lowest Z among
                ' the matches still left, so levels print in rising order. The range walk below
                ' needs that order because it only moves upward. Example: Z values 6.0, 3.0 and
                ' 4.5 come out as 3.0, 4.5 and 6.0.
                For i = 1 To brk1
                    For j = i + 1 To brk1
                        If ptlab1(matchlab(j)).Z < ptlab1(matchlab(i)).Z Then
                            l = matchlab(j)
                            matchlab(j) = matchlab(i)
                            matchlab(i) = l
                        End If
                    Next j

                    'PRINT COLUMN MAIN BARS
                    Print(2, Format(ptlab1(matchlab(i)).Z, "#0.000") & "^" & vbLf)
                    v = InStr(1, labelstr(matchlab(i)), "DS3", 1)
                    ' The bar text is cut from the first DS3 onward. The match test above has
                    ' already made sure DS3 is present.
                    barlab = Mid(labelstr(matchlab(i)), v)
                    Print(2, barlab & vbLf)
                Next i
                Print(2, ";" & vbLf)
            Next l1
            FileClose(2)


            Dim rangelowlvl(5000), rangeupplvl(5000) As Single
            Dim rangetitle(5000) As String

            'READING COLUMNS TOP AND BOTTOM LEVEL
            FileOpen(1, "COLHTP.TXT", Microsoft.VisualBasic.OpenMode.Input)
            ' Each COLHTP.TXT line has the form index^low^upper^title and is stored under the
            ' index it names, so an index above 5000 overflows the arrays.
            Do While EOF(1) <> True
                Dim lab1 As String
                lab1 = LineInput(1)
                l1 = NthField(lab1, 1, "^")
                rangelowlvl(l1) = NthField(lab1, 2, "^")
                rangeupplvl(l1) = NthField(lab1, 3, "^")
                rangetitle(l1) = NthField(lab1, 4, "^")
            Loop

            FileClose(1)
            Dim norange As Integer
            ' norange is the index from the last line read, so the file must end with its highest
            ' range.
            norange = l1

            Dim bar1(100) As Single
            Dim lab2(100) As String
            Dim lab3, lab4 As String
            Dim rcb As String
            Dim rcl As Single
            Dim selbar As Integer
            FileOpen(1, "COLD.TXT", Microsoft.VisualBasic.OpenMode.Input)
            FileOpen(2, "COLDM.TXT", Microsoft.VisualBasic.OpenMode.Output)
            ' COLDM.TXT starts with the range count. Each column then has its two header lines, a
            ' "range^size^" line and the chosen bar line, or ";", for each range, and ";".
            Print(2, Format(norange, "#") & vbLf)
            Do While EOF(1) <> True
                lab3 = LineInput(1)
                Print(2, lab3 & vbLf)
                lab4 = LineInput(1)
                Print(2, lab4 & vbLf)
                l1 = 1
                brk1 = 0
SJ1:
                ' Example with range 1 from 0 to 3, range 2 from 3 to 6, and levels 1.5 then 4.5.
                ' Level 1.5 is collected in range 1. Level 4.5 lies above 3, so range 1 is printed
                ' and 4.5 is tested again and collected in range 2. The ";" then prints range 2
                ' and ends the block.
                rcb = LineInput(1)

                If rcb = ";" Then GoTo SK
                rcl = NthField(rcb, 1, "^")
SJ:
                ' A level sends the column on to the next range only when it lies above
                ' rangeupplvl(l1) and outside the range. The same rcl is then tested again at SJ
                ' without reading a new line.
                If Not ((rcl >= rangelowlvl(l1)) And (rcl <= rangeupplvl(l1))) And (rcl > rangeupplvl(l1)) Then GoTo SK
                ' A level below rangelowlvl also reaches this point, so it is counted in the
                ' current range. Each level line is followed by its bar line, and the fourth ^
                ' field of that bar line is the size compared at SK.
                brk1 = brk1 + 1
                lab2(brk1) = LineInput(1)
                bar1(brk1) = NthField(lab2(brk1), 4, "^")
                GoTo SJ1
SK:
                ' selbar ends at the bar with the largest bar1, the last of equal ones. A range that
                ' collected no bars gets ";", as a range the column does not reach.
                For i = 1 To brk1
                    If i = 1 Then selbar = i
                    If i > 1 Then
                        If bar1(i) >= bar1(selbar) Then
                            selbar = i
                        End If
                    End If
                Next
                Print(2, Format(l1, "##") & "^" & rangetitle(l1) & "^" & vbLf)
                Print(2, If(brk1 = 0, ";", lab2(selbar)) & vbLf)
                ' rcb is ";" only when the column's levels have run out. In that case, ranges
                ' after the current one get no lines, and the column block closes at once.
                If rcb <> ";" Then
                    l1 = l1 + 1
                    brk1 = 0
                    If l1 <= norange Then GoTo SJ
                    ' Levels above the last range are read past, up to the column's ";".
                    Do While LineInput(1) <> ";"
                    Loop
                End If
                Print(2, ";" & vbLf)
            Loop
            FileClose(1)
            FileClose(2)

            Dim flag1(cnt) As Integer
            Dim footlab(cnt), footlab1(cnt) As String
            ' Blocks are held by selection count and up to 100 ranges, so lineno must not exceed
            ' cnt and norange must not exceed 100.
            Dim rangeheader(cnt, 100) As String
            Dim rangebars(cnt, 100) As String
            FileOpen(1, "COLDM.TXT", Microsoft.VisualBasic.OpenMode.Input)
            ' The range count is read again from the first line that was written to COLDM.TXT.
            norange = LineInput(1)
            For l1 = 1 To lineno
                flag1(l1) = 0
            Next
            For l1 = 1 To lineno
                ' Each block starts with the column's X^Y^ line, kept for its grid label, and the
                ' layer line used in grouping.
                footlab(l1) = LineInput(1)
                footlab1(l1) = LineInput(1)
                For i = 1 To norange
                    rangeheader(l1, i) = LineInput(1)
                    If rangeheader(l1, i) = ";" Then rangebars(l1, i) = ";"
                    ' A block ended early by ";" skips the extra read below. A full block of
                    ' norange pairs still has its ";" line read after the loop.
                    If rangeheader(l1, i) = ";" Then GoTo SI

                    'EXCLUDE BOUNDARY LEVEL INFO.
                    rangebars(l1, i) = LineInput(1)
                Next i
                lab3 = LineInput(1)
                'EXCLUDE LOCATION
SI:
            Next l1
            FileClose(1)


            'READ FOOTING IN COLDM.TXT AND CONVERT IT INTO COLD1.TXT
            Dim foot(cnt) As String
            Dim brk3 As Integer
            Dim find1 As Integer
            brk3 = 0


            For l1 = 1 To lineno
                If flag1(l1) <> 0 Then GoTo SK2
                brk3 = brk3 + 1
                ' Each column not yet grouped opens a new group, labelled by GRIDP of its X^Y^
                ' line. Later columns join the group when they have the same layer line and the
                ' same bar text in every range, and their labels are added with commas.
                foot(brk3) = GRIDP(footlab(l1))
                flag1(l1) = 1
                For i = l1 + 1 To lineno
                    If flag1(i) <> 0 Then GoTo SK1

                    'CHECKING SECTIONAL LEVEL INFO.
                    find1 = 0
                    If footlab1(l1) <> footlab1(i) Then find1 = 1
                    If find1 = 0 Then
                        For brk1 = 1 To norange
                            ' Headers are not compared. Within a range they differ only where the
                            ' bar entry is also ";", because both are set together when the file
                            ' is read.
                            If rangebars(l1, brk1) <> rangebars(i, brk1) Then find1 = find1 + 1
                        Next
                    End If
                    If find1 = 0 Then
                        flag1(i) = 1
                        foot(brk3) = foot(brk3) & "," & GRIDP(footlab(i))
                    End If
SK1:
                Next i
                ' Rows are packed downward in place. brk3 never exceeds l1, and every row below l1
                ' is already settled, so overwriting row brk3 loses nothing that still has to be
                ' compared.
                For i = 1 To norange
                    footlab1(brk3) = footlab1(l1)
                    rangeheader(brk3, i) = rangeheader(l1, i)
                    rangebars(brk3, i) = rangebars(l1, i)
                Next i
SK2:
            Next l1
            FileOpen(2, "COLD1.TXT", Microsoft.VisualBasic.OpenMode.Output)
            ' COLD1.TXT holds the group count and the range count, then for each group its joined
            ' grid labels, its layer line and two lines for every range, ";" for a range the column
            ' does not reach.
            Print(2, brk3 & vbLf)
            Print(2, norange & vbLf)
            For l1 = 1 To brk3
                Print(2, foot(l1) & vbLf)
                Print(2, footlab1(l1) & vbLf)
                For i = 1 To norange
                    ' Entries left unfilled after an early ";" are Nothing, which VB compares as
                    ' equal to "", so they print as ";".
                    Print(2, If(rangeheader(l1, i) = "", ";", rangeheader(l1, i)) & vbLf)
                    Print(2, If(rangebars(l1, i) = "", ";", rangebars(l1, i)) & vbLf)
                Next i
            Next l1
            FileClose(2)
            ' The finished COLD1.TXT is handed over to COLUMND.
            Call COLUMND()
        Else
            MsgBox("COLDSEL command before this command")
        End If
    End Sub

    ''' <summary>
    ''' Runs as the FOOTD command. It finds the centre of each footing outline, shifted by any
    ''' eccentricity. Footings with the same six-character prefix and the same plan size are merged,
    ''' each group keeps the data text of its heaviest load, and the groups go to FOOTD.TXT.
    ''' </summary>
    <CommandMethod("FOOTD")>
    Public Sub FOOTDSEL()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim selSet As SelectionSet
        Dim selectionRes As PromptSelectionResult = doc.Editor.GetSelection()
        If selectionRes.Status <> PromptStatus.OK Then Exit Sub
        selSet = selectionRes.Value
        Dim cnt As Integer
        cnt = selSet.Count
        Dim selectedObj(cnt) As SelectedObject

        Dim buffer1(1), buffer2(1), buffer3(1) As Object
        Dim brk, foot As Integer
        ' At most 5000 footings are held. Index 0 stays unused because brk is raised before each
        ' store.
        Dim foot1(5000) As Point2d
        Dim footlayer(5000) As String
        Dim trans As Transaction
        Dim dbobj As DBObject
        Dim objName As String

        brk = 0

        trans = db.TransactionManager.StartTransaction()
        Dim cnt1 As Integer
        For cnt1 = 0 To cnt - 1
            selectedObj(cnt1) = selSet(cnt1)
            objName = selectedObj(cnt1).ObjectId.ObjectClass.DxfName
            dbobj = trans.GetObject(selectedObj(cnt1).ObjectId, OpenMode.ForRead)
            Select Case objName
                Case "LWPOLYLINE"

                    Dim ptline As Polyline
                    Dim newpt(3) As Point2d
                    ptline = dbobj

                    GETEXTDATA(dbobj, buffer1, buffer2, "VALLETRO")
                    ' Only outlines whose VALLETRO data has FOOT at characters 3 to 6 are taken, and
                    ' each must have at least four vertices.
                    If Mid(buffer2(1), 3, 4) = "FOOT" Then
                        newpt(0) = ptline.GetPoint2dAt(0)
                        newpt(1) = ptline.GetPoint2dAt(1)
                        newpt(2) = ptline.GetPoint2dAt(2)
                        newpt(3) = ptline.GetPoint2dAt(3)
                        brk = brk + 1
                        ' The centre is the midpoint of the diagonal from vertex 0 to vertex 2.
                        ' For example, vertices (0,0) and (2,3) give (1.000, 1.500).
                        foot1(brk) = New Point2d((newpt(2).X + newpt(0).X) / 2, (newpt(2).Y + newpt(0).Y) / 2)
                        foot1(brk) = New Point2d(Format(foot1(brk).X, "#0.000"), Format(foot1(brk).Y, "#0.000"))
                        footlayer(brk) = buffer2(1)
                        foot = InStr(1, footlayer(brk), "ECC", 1)
                        Dim ecc1 As Single
                        Dim ecc2 As Single
                        If foot Then
                            ' foot + 4 skips the letters ECC and one separator. Element 1 of the
                            ' NEXTSTR result is used as the value, and element 0 is the start of
                            ' the next read.
                            buffer3 = NEXTSTR(footlayer(brk), foot + 4, "^")
                            ecc1 = buffer3(1)
                            buffer3 = NEXTSTR(footlayer(brk), buffer3(0), "^")
                            ecc2 = buffer3(1)
                            ' The two values are subtracted from the centre. Example: centre
                            ' (10.000, 5.000) with values 0.2 and -0.1 becomes (9.8, 5.1).
                            foot1(brk) = New Point2d(foot1(brk).X - ecc1, foot1(brk).Y - ecc2)
                        End If
                    End If
            End Select
        Next
        selSet.Dispose()
        trans.Commit()

        Dim nofoot, brk1, flag(5000), i, j, brk2 As Integer
        nofoot = brk
        Dim footair(5000), footfloor(5000), house(5000) As String
        Dim footload(5000), footelx(5000), flag1(5000) As Single
        Dim grpload(5000), footfloorl1(5000), footely(5000) As Single
        Dim grplabels(5000), grptext(5000) As String

        For i = 1 To nofoot
            flag(i) = 0
        Next
        For i = 1 To nofoot
            ' The X^Y^ text gives GRIDP the same layout as the column lines written to COLD.TXT.
            footair(i) = Format(foot1(i).X, "#0.000") & "^" & Format(foot1(i).Y, "#0.000") & "^"
            footfloor(i) = footlayer(i)
        Next

        brk1 = 0
        For i = 1 To nofoot
            If flag(i) <> 0 Then GoTo SK2
            brk1 = brk1 + 1
            grplabels(brk1) = GRIDP(footair(i))
            house(i) = Mid(footfloor(i), 1, 6)

            foot = InStr(1, footfloor(i), "LFT", 1)
            buffer3 = NEXTSTR(footfloor(i), foot + 4, "^")
            footload(i) = buffer3(1)
            ' The text is cut down to its first six characters followed by everything from LFT on.
            ' Cutting an already cut string gives the same string, as long as LFT does not fall
            ' within the first six characters. That is why a footing compared several times stays
            ' unchanged.
            footfloor(i) = house(i) & Mid(footfloor(i), foot)
            grpload(brk1) = footload(i)
            grptext(brk1) = footfloor(i)

            ' The ELX and ELY values are read from the cut text. They are compared exactly as
            ' Single values.
            foot = InStr(1, footfloor(i), "ELX", 1)
            buffer3 = NEXTSTR(footfloor(i), foot + 4, "^")
            footelx(i) = buffer3(1)
            foot = InStr(1, footfloor(i), "ELY", 1)
            buffer3 = NEXTSTR(footfloor(i), foot + 4, "^")
            footely(i) = buffer3(1)
            flag(i) = 1
            For j = i + 1 To nofoot
                brk2 = 0
                If flag(j) = 0 Then
                    house(j) = Mid(footfloor(j), 1, 6)
                    ' Footings whose first six characters differ are never merged, whatever their
                    ' sizes.
                    If house(i) <> house(j) Then brk2 = 1
                    If brk2 = 0 Then
                        foot = InStr(1, footfloor(j), "LFT", 1)
                        buffer3 = NEXTSTR(footfloor(j), foot + 4, "^")
                        footload(j) = buffer3(1)
                        footfloor(j) = house(j) & Mid(footfloor(j), foot)
                        foot = InStr(1, footfloor(j), "ELX", 1)
                        buffer3 = NEXTSTR(footfloor(j), foot + 4, "^")
                        footelx(j) = buffer3(1)
                        foot = InStr(1, footfloor(j), "ELY", 1)
                        buffer3 = NEXTSTR(footfloor(j), foot + 4, "^")
                        footely(j) = buffer3(1)

                        ' And binds tighter than Or, so a footing joins when its ELX and ELY
                        ' match, either directly or swapped. Example: 1.5 by 2.0 joins 2.0 by 1.5.
                        If ((footelx(i) = footelx(j)) And (footely(i) = footely(j))) Or (footelx(i) = footely(j)) And (footely(i) = footelx(j)) Then
                            brk2 = 0
                        Else
                            brk2 = 1
                        End If
                    End If
                    If brk2 = 0 Then
                        ' The group keeps the data text with the largest LFT value. The test is
                        ' strict, so on a tie the earlier footing's text stays.
                        If footload(j) > grpload(brk1) Then
                            grpload(brk1) = footload(j)
                            grptext(brk1) = footfloor(j)
                        End If
                        flag(j) = 1
                        grplabels(brk1) = grplabels(brk1) & "," & GRIDP(footair(j))
                    End If
                End If
            Next j
SK2:
        Next i
        ' Each group writes its joined grid labels and then the data text chosen for it.
        FileOpen(2, "FOOTD.TXT", Microsoft.VisualBasic.OpenMode.Output)
        For i = 1 To brk1
            Print(2, grplabels(i) & vbLf)
            Print(2, grptext(i) & vbLf)
        Next i
        FileClose(2)
        Call FOOTD()
    End Sub


End Class
