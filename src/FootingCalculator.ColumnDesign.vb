' Sizes each selected column storey by storey from load data stored on drawing entities, and
' writes the results back as extended data. The DCOLUMN command collects tagged LINE entities as
' column axes and tagged POINT entities as level points. It groups the points under each column by
' plan position and sorts them by height. For every storey it builds ten factored load cases and
' passes each to DCOL, restarting whenever the section leaves DCOL larger than the stored one. A
' second stage keeps sizes from shrinking downward and gives one section to all levels of the
' column. A final scan, in the same transaction, writes result strings to the level points under
' ELTAVIO and changed sizes to the column lines under VALLETRO.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Math
Partial Public Class FootingCalculator
    ''' <summary>
    ''' Exposes the routine as the DCOLUMN command at the AutoCAD prompt.
    ''' </summary>
    <CommandMethod("DCOLUMN")>
    Public Sub DCOLUMN()
        '*****************************************************************************************
        'ELTAVIO.DCOLUMN
        '*****************************************************************************************
        Dim pr As PromptSelectionResult
        Dim ss As SelectionSet
        Dim ss0(5000) As SelectedObject
        Dim ent As DBObject
        Dim tr As Transaction
        ' The form is shown before the user is prompted, and nothing in this routine reads values
        ' back from it.
        ColumnDesignForm.Show()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        pr = ed.GetSelection()
        ' Any status other than OK, such as a cancelled prompt, leaves the command before a
        ' transaction starts, so the drawing is not touched.
        If pr.Status <> PromptStatus.OK Then Exit Sub
        ss = pr.Value()
        Dim ss_count As Integer = ss.Count()
        ' ss0 is resized to the actual selection count, and ReDim without Preserve discards the
        ' earlier 5001-element array.
        ReDim ss0(ss_count)
        Dim rbpline(1) As Object
        Dim rbpoint(1) As Object
        Dim rbpline1 As ResultBuffer
        Dim rbpoint1 As ResultBuffer
        Dim uboucle As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim nlev As Integer
        Dim ptstart(ss_count) As Point3d
        Dim ptend(ss_count) As Point3d
        Dim pt0(ss_count) As Point3d
        Dim strcol(ss_count) As String
        Dim strw(ss_count) As String
        Dim strq(ss_count) As String
        Dim strtot(ss_count) As String
        Dim typtd(ss_count) As String
        j = 0
        l = 0
        'SELECT BLOCKS
        tr = db.TransactionManager.StartTransaction
        Using tr
        ' The first pass only reads. It sorts the selection into column lines and level points,
        ' and entities of other classes are skipped.
        For i = 0 To ss_count - 1
            ss0(i) = ss(i)
            ' The DXF class name is read from the ObjectId, so entities of other kinds are never
            ' opened.
            Select Case ss0(i).ObjectId.ObjectClass.DxfName
                Case "LINE"
                    ent = tr.GetObject(ss0(i).ObjectId, OpenMode.ForRead)
                    Dim lineEnt As Line = CType(ent, Line)
                    Dim ptstart00 As Point3d = lineEnt.StartPoint
                    Dim ptend00 As Point3d = lineEnt.EndPoint
                    ' Coordinates are rounded to three decimals through Format, so later exact
                    ' comparisons between line start points and point positions are made on
                    ' equally rounded values. For example, 12.3456 becomes 12.346 on both
                    ' entities.
                    ptstart00 = New Point3d(Format(ptstart00.X, "#0.000"), Format(ptstart00.Y, "#0.000"), Format(ptstart00.Z, "#0.000"))
                    ptend00 = New Point3d(Format(ptend00.X, "#0.000"), Format(ptend00.Y, "#0.000"), Format(ptend00.Z, "#0.000"))
                    GETEXTDATA(ent, rbpline, rbpoint, "VALLETRO")
                    ' The tag test ignores case and accepts COLUMN anywhere in the text that
                    ' GETEXTDATA placed in rbpoint(1) for the VALLETRO application.
                    If InStr(1, rbpoint(1), "COLUMN", CompareMethod.Text) Then
                        ' Arrays are filled from index 1, and index 0 stays unused. ss0 and the
                        ' per-item arrays are sized by the selection, which bounds the columns and
                        ' level points.
                        j = j + 1
                        ptstart(j) = ptstart00
                        ptend(j) = ptend00
                        strcol(j) = rbpoint(1)
                    End If
                Case "POINT"
                    ent = tr.GetObject(ss0(i).ObjectId, OpenMode.ForRead)
                    Dim point As DBPoint = CType(ent, DBPoint)
                    Dim position As Point3d = point.Position
                    position = New Point3d(Format(position.X, "#0.000"), Format(position.Y, "#0.000"), Format(position.Z, "#0.000"))
                    GETEXTDATA(ent, rbpline, rbpoint, "VALLETRO")
                    ' InStr returns 0 when TLD is absent, which If treats as False. Any positive
                    ' position counts as found, and m keeps that position for the Mid call.
                    m = InStr(1, rbpoint(1), "TLD", CompareMethod.Text)
                    If m Then
                        l = l + 1
                        pt0(l) = position
                        ' strq holds the text from the TLD tag onward, so the dlp and llp
                        ' fields are counted from the tag.
                        strq(l) = Mid(rbpoint(1), m)
                        ' A ;WL marker after the tag brings in the WL text from the CADMAXW
                        ' application. Without it, strw is an empty string, and every WL load and
                        ' moment for that point later becomes zero.
                        m = InStr(1, strq(l), ";WL", CompareMethod.Text)
                        If m Then
                            GETEXTDATA(ent, rbpline, rbpoint, "CADMAXW")
                            strw(l) = rbpoint(1)
                        Else
                            strw(l) = ""
                        End If
                        ' A ;EL marker works the same way, reading the EL text from the CADMAXQ
                        ' application into typtd. Otherwise typtd is an empty string, which later
                        ' gives zero EL values.
                        m = InStr(1, strq(l), ";EL", CompareMethod.Text)
                        If m Then
                            GETEXTDATA(ent, rbpline, rbpoint, "CADMAXQ")
                            typtd(l) = rbpoint(1)
                        Else
                            typtd(l) = ""
                        End If
                    End If
            End Select
        Next
        ' k is the number of column lines and m the number of level points found. From here on, j
        ' and l are reused as plain loop counters.
        k = j
        m = l
        ' strtot starts empty for every level point, so a point that belongs to no column still
        ' receives an empty ELTAVIO string in the write-back pass.
        For i = 1 To m
            strtot(i) = ""
        Next
        ' These arrays are indexed by level point through pointer, not by column. If two columns
        ' share start X and Y, the later column overwrites the results on the shared points.
        Dim strtyp(ss_count) As String
        Dim pointer(ss_count) As Integer
        Dim line_type_id(ss_count) As Integer
        Dim mxfemd(ss_count) As Single
        Dim mxfwmd(ss_count) As Single
        Dim mxfwmu(ss_count) As Single
        Dim mxq(ss_count) As Single
        Dim myq(ss_count) As Single
        Dim mzq(ss_count) As Single
        Dim mxw(ss_count) As Single
        Dim myw(ss_count) As Single
        Dim mzw(ss_count) As Single
        Dim mxb(ss_count) As Single
        Dim myb(ss_count) As Single
        Dim mzb(ss_count) As Single
        Dim datall As String
        Dim dataalpha As String
        Dim datanum As String
        Dim data11(ss_count) As String
        Dim ddd(1) As Object
        Dim xlcol As Single
        Dim ylcol As Single
        Dim zlcol As Single
        Dim zlcol2 As Single
        Dim qcol As Single
        Dim delz As Single
        Dim s1 As String
        Dim dlp, llp, wlp, elp As Single
        Dim qz, qz2, qz3, qz4, qz5 As Single
        Dim qw, qw2, qw3, qw4, qw5 As Single
        Dim qmax As Single
        Dim dlmx, dlmy, llmx, llmy As Single
        Dim dlmxu, dlmyu, llmxu, llmyu As Single
        Dim wlmx, wlmy, wlmxu, wlmyu As Single
        Dim elmx, elmy, elmxu, elmyu As Single
        Dim qmx1, qmy1, qmx2, qmy2, qmx3, qmy3, qmx4, qmy4, qmx5, qmy5, qmx6, qmy6 As Single
        Dim xtot, ytot As Single
        Dim xtot0, xtot1, xtot2, xtot3, xtot4, xtot5, xtot6, xtot7, xtot8, xtot9 As Single
        Dim xmin, ymin, qmin As Single
        Dim xmx, ymx As Single
        Dim ichg As Integer
        ' Each column is designed on its own, from its line tag and the level points found for it.
        For i = 1 To k
            ' Field 2 of the ^-separated tag picks the shape. R reads x, y and the angle from
            ' fields 3 to 5. C reads one dimension from field 3, used for both axes, and the angle
            ' from field 4.
            strtyp(i) = NthField(strcol(i), 2, "^")
            If strtyp(i) = "R" Then
                xlcol = NthField(strcol(i), 3, "^")
                ylcol = NthField(strcol(i), 4, "^")
                zlcol = NthField(strcol(i), 5, "^")
                ' The second angle is the first plus 90, and each is folded once into the range
                ' below 180. For an angle of 170, zlcol stays 170 and zlcol2 becomes 260 - 180 =
                ' 80.
                zlcol2 = zlcol + 90
                If zlcol >= 180 Then zlcol = zlcol - 180
                If zlcol2 >= 180 Then zlcol2 = zlcol2 - 180
            End If
            If strtyp(i) = "C" Then
                xlcol = NthField(strcol(i), 3, "^")
                ylcol = xlcol
                zlcol = NthField(strcol(i), 4, "^")
                zlcol2 = zlcol + 90
                If zlcol >= 180 Then zlcol = zlcol - 180
                If zlcol2 >= 180 Then zlcol2 = zlcol2 - 180
            End If
            'TRIER TROUVER NIVEAUX
            nlev = 0
            ' A level point belongs to the column when its rounded X and Y equal the line's start
            ' point. Z is ignored, so every point on that vertical joins, and pointer(1..nlev)
            ' holds their indexes into pt0.
            For j = 1 To m
                If ptstart(i).X = pt0(j).X And ptstart(i).Y = pt0(j).Y Then
                    nlev = nlev + 1
                    pointer(nlev) = j
                End If
            Next
            ' Exchange sort into ascending Z, so pointer(1) is the lowest point and pointer(nlev)
            ' the highest. Storey j then spans pointer(j - 1) up to pointer(j).
            For j = 1 To nlev
                For l = j + 1 To nlev
                    If pt0(pointer(l)).Z < pt0(pointer(j)).Z Then
                        uboucle = pointer(l)
                        pointer(l) = pointer(j)
                        pointer(j) = uboucle
                    End If
                Next
            Next
            ' Every level starts from the section drawn on the column line. The design loop below
            ' treats these values as the current section.
            For j = 1 To nlev
                mxq(pointer(j)) = xlcol
                myq(pointer(j)) = ylcol
            Next
            ' Storeys are handled from the top down. Storey j takes its loads and downward moment
            ' tags from its upper point, pointer(j), and its upward tags from its lower point,
            ' pointer(j - 1). Its results are stored on the upper point. A column with fewer than
            ' two levels skips this loop.
            For j = nlev To 2 Step -1
                ' Fields 2 and 3 of the TLD text give dlp and llp, and wlp and elp come from field
                ' 2 of the WL and EL texts. Abs drops any sign, so a negative entry counts at full
                ' size.
                dlp = Abs(CSng(NthField(strq(pointer(j)), 2, "^")))
                llp = Abs(CSng(NthField(strq(pointer(j)), 3, "^")))
                If strw(pointer(j)) <> "" Then
                    wlp = Abs(CSng(NthField(strw(pointer(j)), 2, "^")))
                Else
                    wlp = 0.0
                End If
                If typtd(pointer(j)) <> "" Then
                    elp = Abs(CSng(NthField(typtd(pointer(j)), 2, "^")))
                Else
                    elp = 0.0
                End If
                ' These are the ten combinations of the level loads. Example with dlp = 100,
                ' llp = 40, wlp = 20 and elp = 10: qz = 210, qz2 = 180, qz3 = 120,
                ' qw = 192, qw2 = 144, and qw5 = 90 + 15 = 105.
                qz = 1.5 * (dlp + llp)
                qz2 = 1.5 * (dlp + wlp)
                qz3 = 1.5 * (dlp - wlp)
                qz4 = 1.5 * (dlp + elp)
                qz5 = 1.5 * (dlp - elp)
                qw = 1.2 * (dlp + llp + wlp)
                qw2 = 1.2 * (dlp + llp - wlp)
                qw3 = 1.2 * (dlp + llp + elp)
                qw4 = 1.2 * (dlp + llp - elp)
                qw5 = 0.9 * dlp + 1.5 * elp
                qmax = VMAX(qz, qz2, qz4, qw, qw3, qw5)
                ' Moment tags are parsed with NEXTSTR. The code feeds ddd(0) back as the position
                ' to continue from and reads ddd(1) as the field text. Starting four characters
                ' after the tag, the second call's value is taken as the x moment and the fourth
                ' call's as the y moment. A missing tag gives zero for both.
                n = InStr(1, strq(pointer(j)), "DMD", CompareMethod.Text)
                If n Then
                    ddd = NEXTSTR(strq(pointer(j)), n + 4, "^")
                    ddd = NEXTSTR(strq(pointer(j)), ddd(0), "^")
                    dlmx = Abs(CSng(ddd(1)))
                    ddd = NEXTSTR(strq(pointer(j)), ddd(0), "^")
                    ddd = NEXTSTR(strq(pointer(j)), ddd(0), "^")
                    dlmy = Abs(CSng(ddd(1)))
                Else
                    dlmx = 0.0
                    dlmy = 0.0
                End If
                n = InStr(1, strq(pointer(j)), "LMD", CompareMethod.Text)
                If n Then
                    ddd = NEXTSTR(strq(pointer(j)), n + 4, "^")
                    ddd = NEXTSTR(strq(pointer(j)), ddd(0), "^")
                    llmx = Abs(CSng(ddd(1)))
                    ddd = NEXTSTR(strq(pointer(j)), ddd(0), "^")
                    ddd = NEXTSTR(strq(pointer(j)), ddd(0), "^")
                    llmy = Abs(CSng(ddd(1)))
                Else
                    llmx = 0.0
                    llmy = 0.0
                End If
                ' The upward moments, DMU and LMU, come from the storey's lower level point. DMD
                ' and LMD came from the upper one.
                n = InStr(1, strq(pointer(j - 1)), "DMU", CompareMethod.Text)
                If n Then
                    ddd = NEXTSTR(strq(pointer(j - 1)), n + 4, "^")
                    ddd = NEXTSTR(strq(pointer(j - 1)), ddd(0), "^")
                    dlmxu = Abs(CSng(ddd(1)))
                    ddd = NEXTSTR(strq(pointer(j - 1)), ddd(0), "^")
                    ddd = NEXTSTR(strq(pointer(j - 1)), ddd(0), "^")
                    dlmyu = Abs(CSng(ddd(1)))
                Else
                    dlmxu = 0.0
                    dlmyu = 0.0
                End If
                n = InStr(1, strq(pointer(j - 1)), "LMU", CompareMethod.Text)
                If n Then
                    ddd = NEXTSTR(strq(pointer(j - 1)), n + 4, "^")
                    ddd = NEXTSTR(strq(pointer(j - 1)), ddd(0), "^")
                    llmxu = Abs(CSng(ddd(1)))
                    ddd = NEXTSTR(strq(pointer(j - 1)), ddd(0), "^")
                    ddd = NEXTSTR(strq(pointer(j - 1)), ddd(0), "^")
                    llmyu = Abs(CSng(ddd(1)))
                Else
                    llmxu = 0.0
                    llmyu = 0.0
                End If
                ' WL moments use the FMD tag on the upper point's WL text and FMU on the lower
                ' point's. An empty text or a missing tag gives zero.
                If strw(pointer(j)) <> "" Then
                    n = InStr(1, strw(pointer(j)), "FMD", CompareMethod.Text)
                    If n Then
                        ddd = NEXTSTR(strw(pointer(j)), n + 4, "^")
                        ddd = NEXTSTR(strw(pointer(j)), ddd(0), "^")
                        wlmx = Abs(CSng(ddd(1)))
                        ddd = NEXTSTR(strw(pointer(j)), ddd(0), "^")
                        ddd = NEXTSTR(strw(pointer(j)), ddd(0), "^")
                        wlmy = Abs(CSng(ddd(1)))
                    Else
                        wlmx = 0.0
                        wlmy = 0.0
                    End If
                Else
                    wlmx = 0.0
                    wlmy = 0.0
                End If
                If strw(pointer(j - 1)) <> "" Then
                    n = InStr(1, strw(pointer(j - 1)), "FMU", CompareMethod.Text)
                    If n Then
                        ddd = NEXTSTR(strw(pointer(j - 1)), n + 4, "^")
                        ddd = NEXTSTR(strw(pointer(j - 1)), ddd(0), "^")
                        wlmxu = Abs(CSng(ddd(1)))
                        ddd = NEXTSTR(strw(pointer(j - 1)), ddd(0), "^")
                        ddd = NEXTSTR(strw(pointer(j - 1)), ddd(0), "^")
                        wlmyu = Abs(CSng(ddd(1)))
                    Else
                        wlmxu = 0.0
                        wlmyu = 0.0
                    End If
                Else
                    wlmxu = 0.0
                    wlmyu = 0.0
                End If
                ' EL moments are parsed with the same FMD and FMU tags, but from the CADMAXQ text
                ' held in typtd.
                If typtd(pointer(j)) <> "" Then
                    n = InStr(1, typtd(pointer(j)), "FMD", CompareMethod.Text)
                    If n Then
                        ddd = NEXTSTR(typtd(pointer(j)), n + 4, "^")
                        ddd = NEXTSTR(typtd(pointer(j)), ddd(0), "^")
                        elmx = Abs(CSng(ddd(1)))
                        ddd = NEXTSTR(typtd(pointer(j)), ddd(0), "^")
                        ddd = NEXTSTR(typtd(pointer(j)), ddd(0), "^")
                        elmy = Abs(CSng(ddd(1)))
                    Else
                        elmx = 0.0
                        elmy = 0.0
                    End If
                Else
                    elmx = 0.0
                    elmy = 0.0
                End If
                If typtd(pointer(j - 1)) <> "" Then
                    n = InStr(1, typtd(pointer(j - 1)), "FMU", CompareMethod.Text)
                    If n Then
                        ddd = NEXTSTR(typtd(pointer(j - 1)), n + 4, "^")
                        ddd = NEXTSTR(typtd(pointer(j - 1)), ddd(0), "^")
                        elmxu = Abs(CSng(ddd(1)))
                        ddd = NEXTSTR(typtd(pointer(j - 1)), ddd(0), "^")
                        ddd = NEXTSTR(typtd(pointer(j - 1)), ddd(0), "^")
                        elmyu = Abs(CSng(ddd(1)))
                    Else
                        elmxu = 0.0
                        elmyu = 0.0
                    End If
                Else
                    elmxu = 0.0
                    elmyu = 0.0
                End If
                ' Each moment takes the larger of its top and bottom values, leaving one value per
                ' axis and load type for the combinations. Example: dlmx = 12 at the top and dlmxu
                ' = 18 at the bottom gives 18.
                dlmy = Math.Max(dlmy, dlmyu)
                llmy = Math.Max(llmy, llmyu)
                wlmx = Math.Max(wlmx, wlmxu)
                elmx = Math.Max(elmx, elmxu)
                dlmx = Math.Max(dlmx, dlmxu)
                llmx = Math.Max(llmx, llmxu)
                wlmy = Math.Max(wlmy, wlmyu)
                elmy = Math.Max(elmy, elmyu)
                ' The moment cases pair with the axial cases as the DCOL calls below use them.
                ' qmx1 goes with qz, qmx2 with qz2 and qz3, qmx3 with qz4 and qz5, qmx4 with qw
                ' and qw2, qmx5 with qw3 and qw4, and qmx6 with qw5.
                qmx1 = 1.5 * (dlmx + llmx)
                qmy1 = 1.5 * (dlmy + llmy)
                ' A case whose WL moment is zero gets zero moments, while its axial value still
                ' comes from the formulas above. Example: dlmx = 10, llmx = 4 and wlmx = 0 give
                ' qmx1 = 21 and qmx2 = qmx4 = 0.
                If wlmx <> 0.0 Then
                    qmx2 = 1.5 * (dlmx + wlmx)
                    qmx4 = 1.2 * (dlmx + llmx + wlmx)
                Else
                    qmx2 = 0.0
                    qmx4 = 0.0
                End If
                If wlmy <> 0.0 Then
                    qmy2 = 1.5 * (dlmy + wlmy)
                    qmy4 = 1.2 * (dlmy + llmy + wlmy)
                Else
                    qmy2 = 0.0
                    qmy4 = 0.0
                End If
                ' EL moments are zeroed in the same way. With dlmx = 10, llmx = 4 and elmx = 2,
                ' qmx3 = 18, qmx5 = 19.2 and qmx6 = 9 + 3 = 12.
                If elmx <> 0 Then
                    qmx3 = 1.5 * (dlmx + elmx)
                    qmx5 = 1.2 * (dlmx + llmx + elmx)
                    qmx6 = 0.9 * dlmx + 1.5 * elmx
                Else
                    qmx3 = 0.0
                    qmx5 = 0.0
                    qmx6 = 0.0
                End If
                If elmy <> 0 Then
                    qmy3 = 1.5 * (dlmy + elmy)
                    qmy5 = 1.2 * (dlmy + llmy + elmy)
                    qmy6 = 0.9 * dlmy + 1.5 * elmy
                Else
                    qmy3 = 0.0
                    qmy5 = 0.0
                    qmy6 = 0.0
                End If
                ' xtot and ytot carry the trial section through the DCOL calls. After each call
                ' they are compared with the stored section to see whether it grew.
                xtot = mxq(pointer(j))
                ytot = myq(pointer(j))
                ' delz is the storey height, positive because the levels are sorted by ascending
                ' Z.
                delz = pt0(pointer(j)).Z - pt0(pointer(j - 1)).Z
                ' Each pass tries the ten cases in order. If the trial section is larger on either
                ' axis after any call, the stored section takes the new pair and the pass restarts
                ' from the first case. The loop ends only after a pass in which all ten calls keep
                ' the section.
                Do 'REPEAT
                    ' The governing case is reset to 1 at the start of each pass, so only qcol
                    ' values from the final pass decide it.
                    line_type_id(pointer(j)) = 1
                    DCOL(strtyp(i), xtot, ytot, qz, qmx1, qmy1, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                    If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                        mxq(pointer(j)) = xtot
                        myq(pointer(j)) = ytot
                    Else
                        ' xtot0 to xtot9 record qcol for the ten cases. They are written in order
                        ' within a pass, so each comparison below reads only values from the same
                        ' pass.
                        xtot0 = qcol
                        'ESSAI TYPE1
                        DCOL(strtyp(i), xtot, ytot, qz2, qmx2, qmy2, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                        If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                            'REPARER
                            mxq(pointer(j)) = xtot
                            myq(pointer(j)) = ytot
                        Else
                            xtot1 = qcol
                            ' A case becomes governing only when its qcol is strictly greater than
                            ' every earlier one, so the final choice is the first case that
                            ' reaches the highest qcol. Example: qcol values 5, 7, 7 and 9 give
                            ' ids 1, 2, 2 and 4.
                            If xtot1 > xtot0 Then
                                line_type_id(pointer(j)) = 2
                            End If
                            'ESSAI TYPE2
                            DCOL(strtyp(i), xtot, ytot, qz3, qmx2, qmy2, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                            If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                'REPARER
                                mxq(pointer(j)) = xtot
                                myq(pointer(j)) = ytot
                            Else
                                xtot2 = qcol
                                If xtot2 > xtot0 And xtot2 > xtot1 Then
                                    line_type_id(pointer(j)) = 3
                                End If
                                'ESSAI TYPE3
                                DCOL(strtyp(i), xtot, ytot, qz4, qmx3, qmy3, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                    'REPARER
                                    mxq(pointer(j)) = xtot
                                    myq(pointer(j)) = ytot
                                Else
                                    xtot3 = qcol
                                    If xtot3 > xtot0 And xtot3 > xtot1 And xtot3 > xtot2 Then
                                        line_type_id(pointer(j)) = 4
                                    End If
                                    'ESSAI TYPE4
                                    DCOL(strtyp(i), xtot, ytot, qz5, qmx3, qmy3, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                    If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                        'REPARER
                                        mxq(pointer(j)) = xtot
                                        myq(pointer(j)) = ytot
                                    Else
                                        xtot4 = qcol
                                        If xtot4 > xtot0 And xtot4 > xtot1 And xtot4 > xtot2 And xtot4 > xtot3 Then
                                            line_type_id(pointer(j)) = 5
                                        End If
                                        'ESSAI TYPE5
                                        DCOL(strtyp(i), xtot, ytot, qw, qmx4, qmy4, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                        If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                            'REPARER
                                            mxq(pointer(j)) = xtot
                                            myq(pointer(j)) = ytot
                                        Else
                                            xtot5 = qcol
                                            If xtot5 > xtot0 And xtot5 > xtot1 And xtot5 > xtot2 And xtot5 > xtot3 And xtot5 > xtot4 Then
                                                line_type_id(pointer(j)) = 6
                                            End If
                                            'ESSAI TYPE6
                                            DCOL(strtyp(i), xtot, ytot, qw2, qmx4, qmy4, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                            If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                                'REPARER
                                                mxq(pointer(j)) = xtot
                                                myq(pointer(j)) = ytot
                                            Else
                                                xtot6 = qcol
                                                If xtot6 > xtot0 And xtot6 > xtot1 And xtot6 > xtot2 And xtot6 > xtot3 And xtot6 > xtot4 And xtot6 > xtot5 Then
                                                    line_type_id(pointer(j)) = 7
                                                End If
                                                'ESSAI TYPE7
                                                DCOL(strtyp(i), xtot, ytot, qw3, qmx5, qmy5, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                                If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                                    'REPARER
                                                    mxq(pointer(j)) = xtot
                                                    myq(pointer(j)) = ytot
                                                Else
                                                    xtot7 = qcol
                                                    If xtot7 > xtot0 And xtot7 > xtot1 And xtot7 > xtot2 And xtot7 > xtot3 And xtot7 > xtot4 And xtot7 > xtot5 And xtot7 > xtot6 Then
                                                        line_type_id(pointer(j)) = 8
                                                    End If
                                                    'ESSAI TYPE8
                                                    DCOL(strtyp(i), xtot, ytot, qw4, qmx5, qmy5, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                                    If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                                        'REPARER
                                                        mxq(pointer(j)) = xtot
                                                        myq(pointer(j)) = ytot
                                                    Else
                                                        xtot8 = qcol
                                                        If xtot8 > xtot0 And xtot8 > xtot1 And xtot8 > xtot2 And xtot8 > xtot3 And xtot8 > xtot4 And xtot8 > xtot5 And xtot8 > xtot6 And xtot8 > xtot7 Then
                                                            line_type_id(pointer(j)) = 9
                                                        End If
                                                        'ESSAI TYPE9
                                                        DCOL(strtyp(i), xtot, ytot, qw5, qmx6, qmy6, qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                                                        If xtot > mxq(pointer(j)) Or ytot > myq(pointer(j)) Then
                                                            'REPARER
                                                            mxq(pointer(j)) = xtot
                                                            myq(pointer(j)) = ytot
                                                        Else
                                                            ' Reached only when the tenth case also leaves the
                                                            ' section unchanged. qcol still holds that case's
                                                            ' result for the check below.
                                                            Exit Do
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop
                xtot9 = qcol
                If xtot9 > xtot0 And xtot9 > xtot1 And xtot9 > xtot2 And xtot9 > xtot3 And xtot9 > xtot4 And xtot9 > xtot5 And xtot9 > xtot6 And xtot9 > xtot7 And xtot9 > xtot8 Then
                    line_type_id(pointer(j)) = 10
                End If
                ' The chosen id copies that case's axial value into mxfemd and its x and y moments
                ' into mxfwmd and mxfwmu. The second stage and the saved string use these.
                If line_type_id(pointer(j)) = 1 Then
                    mxfemd(pointer(j)) = qz
                    mxfwmd(pointer(j)) = qmx1
                    mxfwmu(pointer(j)) = qmy1
                End If
                If line_type_id(pointer(j)) = 2 Then
                    mxfemd(pointer(j)) = qz2
                    mxfwmd(pointer(j)) = qmx2
                    mxfwmu(pointer(j)) = qmy2
                End If
                If line_type_id(pointer(j)) = 3 Then
                    mxfemd(pointer(j)) = qz3
                    mxfwmd(pointer(j)) = qmx2
                    mxfwmu(pointer(j)) = qmy2
                End If
                If line_type_id(pointer(j)) = 4 Then
                    mxfemd(pointer(j)) = qz4
                    mxfwmd(pointer(j)) = qmx3
                    mxfwmu(pointer(j)) = qmy3
                End If
                If line_type_id(pointer(j)) = 5 Then
                    mxfemd(pointer(j)) = qz5
                    mxfwmd(pointer(j)) = qmx3
                    mxfwmu(pointer(j)) = qmy3
                End If
                If line_type_id(pointer(j)) = 6 Then
                    mxfemd(pointer(j)) = qw
                    mxfwmd(pointer(j)) = qmx4
                    mxfwmu(pointer(j)) = qmy4
                End If
                If line_type_id(pointer(j)) = 7 Then
                    mxfemd(pointer(j)) = qw2
                    mxfwmd(pointer(j)) = qmx4
                    mxfwmu(pointer(j)) = qmy4
                End If
                If line_type_id(pointer(j)) = 8 Then
                    mxfemd(pointer(j)) = qw3
                    mxfwmd(pointer(j)) = qmx5
                    mxfwmu(pointer(j)) = qmy5
                End If
                If line_type_id(pointer(j)) = 9 Then
                    mxfemd(pointer(j)) = qw4
                    mxfwmd(pointer(j)) = qmx5
                    mxfwmu(pointer(j)) = qmy5
                End If
                If line_type_id(pointer(j)) = 10 Then
                    mxfemd(pointer(j)) = qw5
                    mxfwmd(pointer(j)) = qmx6
                    mxfwmu(pointer(j)) = qmy6
                End If
            Next
            ' Second stage, repeated until every level of the column has one section. Each storey
            ' is run again through DCOL with its governing case, from the top down.
            Do
                ' xmin and ymin carry the section of the storey just above, so a lower storey is
                ' never set smaller than the one over it. qmin carries the largest qcol so far,
                ' and all three start at zero for the top storey.
                xmin = 0.0
                ymin = 0.0
                qmin = 0.0
                ' delz is recomputed because the first stage left it at the value for its last
                ' storey.
                For j = nlev To 2 Step -1
                    delz = pt0(pointer(j)).Z - pt0(pointer(j - 1)).Z
                    If mxq(pointer(j)) < xmin Then
                        mxq(pointer(j)) = xmin
                    End If
                    If myq(pointer(j)) < ymin Then
                        myq(pointer(j)) = ymin
                    End If
                    ' The stored section is passed directly rather than through xtot and ytot.
                    ' Whatever mxq and myq hold after the call becomes the minimum for the next
                    ' storey down.
                    DCOL(strtyp(i), mxq(pointer(j)), myq(pointer(j)), mxfemd(pointer(j)), mxfwmd(pointer(j)), mxfwmu(pointer(j)), qcol, mxw(pointer(j)), myw(pointer(j)), mzw(pointer(j)), mxb(pointer(j)), myb(pointer(j)), mzb(pointer(j)), delz, data11(pointer(j)))
                    xmin = mxq(pointer(j))
                    ymin = myq(pointer(j))
                    ' mzq never decreases going down the column. When a storey's qcol is lower, it
                    ' takes the largest qcol so far and copies the six mxw to mzb results from the
                    ' storey above, pointer(j + 1). Example: 300 at the top and 250 below stores
                    ' 300 for both.
                    If qcol >= qmin Then
                        mzq(pointer(j)) = qcol
                        qmin = qcol
                    Else
                        qcol = qmin
                        mzq(pointer(j)) = qcol
                        mxw(pointer(j)) = mxw(pointer(j + 1))
                        myw(pointer(j)) = myw(pointer(j + 1))
                        mzw(pointer(j)) = mzw(pointer(j + 1))
                        mxb(pointer(j)) = mxb(pointer(j + 1))
                        myb(pointer(j)) = myb(pointer(j + 1))
                        mzb(pointer(j)) = mzb(pointer(j + 1))
                    End If
                Next
                ' With two or more levels, any size difference between neighbouring levels sets
                ' every level, the bottom one included, to xmx and ymx, and then the pass repeats.
                ' xmx and ymx hold the last differing pair found, which is the lowest such pair
                ' because the scan goes downward.
                ichg = 0
                ' With one level or none, ichg stays zero, and the loop ends after one pass.
                If nlev >= 2 Then
                    For j = nlev To 2 Step -1
                        If mxq(pointer(j)) <> mxq(pointer(j - 1)) Or myq(pointer(j)) <> myq(pointer(j - 1)) Then
                            ichg = 1
                            xmx = Math.Max(mxq(pointer(j)), mxq(pointer(j - 1)))
                            ymx = Math.Max(myq(pointer(j)), myq(pointer(j - 1)))
                        End If
                    Next
                End If
                If ichg <> 1 Then Exit Do
                For j = nlev To 1 Step -1
                    mxq(pointer(j)) = xmx
                    myq(pointer(j)) = ymx
                Next
            Loop
            For j = nlev To 2 Step -1
                'SET Z HTS TYP MIN MXW MYW
                datall = CStr(line_type_id(pointer(j))) + "^DS1^" + Format(mxfemd(pointer(j)), "#0.00") + "^" + Format(mxfwmd(pointer(j)), "#0.00") + "^" + Format(mxfwmu(pointer(j)), "#0.00") + "^"
                dataalpha = "DS2^" + data11(pointer(j))
                ' With only # placeholders, values are rounded to whole numbers, and a zero value
                ' leaves an empty field between the ^ separators.
                datanum = "DS3^" + Format(mxq(pointer(j)), "####") + "^" + Format(myq(pointer(j)), "####") + "^" + Format(mzq(pointer(j)), "#####") + "^" + Format(mxw(pointer(j)), "##") + "^" + Format(myw(pointer(j)), "##") + "^" + Format(mzw(pointer(j)), "##") + "^" + Format(mxb(pointer(j)), "##") + "^" + Format(myb(pointer(j)), "##") + "^" + Format(mzb(pointer(j)), "##") + "^"
                strtot(pointer(j)) = datall + dataalpha + datanum
            Next
            ' The bottom level gets the same saved data as the storey above it, since no storey
            ' ends there. A column with a single level has no storey, and its point keeps empty data.
            If nlev >= 2 Then strtot(pointer(1)) = strtot(pointer(2))
        Next
        'REREAD BLOCK D DEFINITION
        For i = 0 To ss_count - 1
            ' A second scan of the same selection writes the results. Positions are rounded
            ' exactly as in the first pass, so the equality tests below compare like with like.
            ss0(i) = ss(i)
            Select Case ss0(i).ObjectId.ObjectClass.DxfName
                Case "POINT"
                    ent = tr.GetObject(ss0(i).ObjectId, OpenMode.ForRead)
                    Dim point As DBPoint = CType(ent, DBPoint)
                    Dim position As Point3d = point.Position
                    position = New Point3d(Format(position.X, "#0.000"), Format(position.Y, "#0.000"), Format(position.Z, "#0.000"))
                    GETEXTDATA(ent, rbpline, rbpoint, "VALLETRO")
                    ' Only points tagged TLD are written. n is reused as the loop counter, and if
                    ' two level points share a rounded position, the last matching index's string
                    ' is the one left.
                    n = InStr(1, rbpoint(1), "TLD", CompareMethod.Text)
                    If n Then
                        For n = 1 To m
                            If pt0(n) = position Then
                                ' UpgradeOpen switches the entity, opened for read, to write, so
                                ' its XData can be replaced.
                                ent.UpgradeOpen()
                                rbpoint1 = New ResultBuffer
                                RegApp("ELTAVIO")
                                rbpoint1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "ELTAVIO"))
                                rbpoint1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, strtot(n)))
                                ' Assigning XData with a buffer led by one 1001 name replaces only
                                ' that application's data on the entity. Data under VALLETRO and
                                ' the other names stays.
                                ent.XData = rbpoint1
                            End If
                        Next
                    End If
                Case "LINE"
                    ent = tr.GetObject(ss0(i).ObjectId, OpenMode.ForRead)
                    Dim lineEnt As Line = CType(ent, Line)
                    Dim ptstart00 As Point3d = lineEnt.StartPoint
                    Dim ptend00 As Point3d = lineEnt.EndPoint
                    ptstart00 = New Point3d(Format(ptstart00.X, "#0.000"), Format(ptstart00.Y, "#0.000"), Format(ptstart00.Z, "#0.000"))
                    ptend00 = New Point3d(Format(ptend00.X, "#0.000"), Format(ptend00.Y, "#0.000"), Format(ptend00.Z, "#0.000"))
                    GETEXTDATA(ent, rbpline, rbpoint, "VALLETRO")
                    ' This pass accepts only tags that begin with COLUMN, unlike the first pass,
                    ' which accepted the word anywhere in the text.
                    If Left(rbpoint(1), 6) = "COLUMN" Then
                        For j = 1 To m
                            ' Here the full rounded 3D position must equal the line's start point,
                            ' so only the level at the column's start supplies mxq and myq. After
                            ' the second stage, all levels of a column with two or more levels
                            ' hold the same pair.
                            If pt0(j) = ptstart00 Then
                                s1 = NthField(rbpoint(1), 2, "^")
                                If s1 = "R" Then
                                    xlcol = NthField(rbpoint(1), 3, "^")
                                    ylcol = NthField(rbpoint(1), 4, "^")
                                    zlcol = NthField(rbpoint(1), 5, "^")
                                    ' The line is rewritten only when the designed section differs
                                    ' from the drawn one. The new VALLETRO text keeps the shape
                                    ' and angle but holds only these fields, so any further fields
                                    ' of the old tag are dropped.
                                    If xlcol <> mxq(j) Or ylcol <> myq(j) Then
                                        rbpoint(1) = "COLUMN^R^" + CStr(mxq(j)) + "^" + CStr(myq(j)) + "^" + CStr(zlcol) + "^"
                                        ent.UpgradeOpen()
                                        rbpline1 = New ResultBuffer
                                        RegApp("VALLETRO")
                                        rbpline1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                        rbpline1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, rbpoint(1)))
                                        ent.XData = rbpline1
                                    End If
                                End If
                                ' Circular sections compare and rewrite only the single dimension,
                                ' taken from mxq.
                                If s1 = "C" Then
                                    xlcol = NthField(rbpoint(1), 3, "^")
                                    zlcol = NthField(rbpoint(1), 4, "^")
                                    If xlcol <> mxq(j) Then
                                        rbpoint(1) = "COLUMN^C^" + CStr(mxq(j)) + "^" + CStr(zlcol) + "^"
                                        ent.UpgradeOpen()
                                        rbpline1 = New ResultBuffer
                                        RegApp("VALLETRO")
                                        rbpline1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                        rbpline1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, rbpoint(1)))
                                        ent.XData = rbpline1
                                    End If
                                End If
                            End If
                        Next
                    End If
            End Select
        Next
        ' The commit keeps the XData changes. Leaving the Using block without it would undo every
        ' change made in both scans.
        ss.Dispose()
        tr.Commit()
        End Using
    End Sub
End Class
