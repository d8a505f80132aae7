' Reads a column schedule from COLD1.TXT and level titles from COLHTP.TXT, asks the user for a
' start point, and draws a schedule table into model space with one column per schedule column and
' one row per level. Each filled cell gets three lines of text (size, bars, ties) and a
' cross-section sketch drawn at 1/1000 of the file's dimensions. Rectangular sections get an
' outline, a link, corner bars, and extra bars placed by a fixed pattern per extra-bar count.
' Circular sections get concentric circles and evenly spaced bars. Every entity goes through the
' drawing helpers with the same model space record and one transaction, which is committed only
' after file 1 is closed. File number 1 stays open for the whole command and is read strictly in
' sequence, so the drawing loops must consume its lines in the order the file holds them.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Both text files are opened by bare name, so they resolve against the process's current
    ''' directory.
    ''' </summary>
    Public Sub COLUMND()

        'Column schedule drawing
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        SetLayer("DCOL")

        ' File 1 is opened before the point prompt, so the cancel branch below has to close it as
        ' well.
        FileOpen(1, "COLD1.TXT", Microsoft.VisualBasic.OpenMode.Input)

        ' Start a transaction
        Dim acTrans As Transaction

        ' COLD1.TXT starts with the column count, then the level count. Each column then takes
        ' a number line, a type line and two lines per level, so it holds 2 + 2 * nlev lines
        ' per column. The reads below must stay in that order.
        Dim ncol As Integer = CInt(LineInput(1))
        ' CInt throws on a non-numeric line, which ends the command before anything is drawn.
        Dim nlev As Integer = CInt(LineInput(1))

        ' Width is one title column plus ncol columns, each 1.5 units wide. Height is one
        ' header row plus nlev rows of 1 unit. For 4 columns and 3 levels the table is 7.5 by
        ' 4.
        Dim tablewidth As Single = 1.5 * (ncol + 1)
        Dim tableheight As Single = 1.0 * (nlev + 1)

        ' first draw table
        Dim pPtRes As PromptPointResult
        Dim pPtOpts As PromptPointOptions = New PromptPointOptions("")
        pPtOpts.Message = vbLf & "Enter start point of tables:"
        pPtRes = doc.Editor.GetPoint(pPtOpts)
        Dim PP1, L, K1, D1pt, sec1, sec2, sec3, sec4, lnk1, lnk2, lnk3, lnk4 As Point2d
        ' Only PromptStatus.Cancel ends the command; any other status goes on with whatever Value
        ' the prompt returned.
        Dim ppt1 As Point3d = pPtRes.Value
        PP1 = New Point2d(ppt1.X, ppt1.Y)
        If pPtRes.Status = PromptStatus.Cancel Then
            ' No transaction exists yet at this point, so closing the file is the only cleanup
            ' needed.
            FileClose(1)
            Exit Sub
        End If
        ' PP1 is the bottom-left corner, and the corners run counterclockwise from it. With PP1 at
        ' (0,0), 4 columns and 3 levels, L is (7.5,0), K1 is (7.5,4) and D1pt is (0,4).
        L = New Point2d(PP1.X + tablewidth, PP1.Y)
        K1 = New Point2d(L.X, L.Y + tableheight)
        D1pt = New Point2d(PP1.X, PP1.Y + tableheight)

        ' The transaction starts after the prompt. Until it is committed at the end, nothing is
        ' added to the drawing, because disposing an uncommitted AutoCAD transaction discards its
        ' changes.
        acTrans = db.TransactionManager.StartTransaction()
        Using acTrans
        Dim acBlkTbl As BlockTable = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead)

        ' Open the Block table record Model space for write
        Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

        Dim acPoly As Polyline = New Polyline()

        ' d1 and d3 hold the two section dimensions. d2 is the total bar count, and cf is the
        ' count in the optional second bar set. extra is the number of bars beyond the four
        ' corners.
        Dim i, j, d1, d3, d4, d5, cf, df, d6, d7, d2, extra As Integer
        Dim po1, po2, pc, po4, pc2, llt As Point3d
        Dim input1, str1, ee2, strt6, strt2, str3, str4, str7 As String

        ' table outline
        drawpline1(PP1, L, K1, D1pt, 3, True, acBlkTblRec, acTrans)

        ' row lines
        For i = 1 To nlev
            ' Row spacing of 1 must match tableheight, and column spacing of 1.5 must match
            ' tablewidth, or the grid will not meet the outline.
            po1 = New Point3d(PP1.X, PP1.Y + i, 0)
            ' A line at PP1.Y + i for i = 1..nlev leaves level rows 1..nlev between y 0 and nlev,
            ' counted from the bottom. The header row takes the top unit.
            po2 = New Point3d(po1.X + tablewidth, po1.Y, 0)
            acline1(po1, po2, 3, acBlkTblRec, acTrans)
        Next

        ' column lines
        For i = 1 To ncol
            ' Lines at x = 1.5, 3.0, … leave the first 1.5 units as the title column. Column j
            ' then spans 1.5*j to 1.5*(j+1).
            po1 = New Point3d(PP1.X + i * 1.5, PP1.Y, 0)
            po2 = New Point3d(po1.X, po1.Y + tableheight, 0)
            acline1(po1, po2, 3, acBlkTblRec, acTrans)
        Next

        ' The header label sits 0.1 in from the left edge and half a row below the top, which is
        ' the vertical middle of the header row.
        pc = New Point3d(D1pt.X + 0.1, D1pt.Y - 0.5, 0)
        str1 = "COLUMN No"
        actext1(str1, pc, 0.1, 0, 2, 4, acBlkTblRec, acTrans)

        ' row titles
        FileOpen(2, "COLHTP.TXT", Microsoft.VisualBasic.OpenMode.Input)
        ' COLHTP.TXT must hold at least nlev lines. The fourth "^" field of line i titles row
        ' i, counting from the bottom of the table.
        For i = 1 To nlev
            input1 = LineInput(2)
            str1 = NthField(input1, 4, "^")
            ' PP1.Y + i - 0.5 is the middle of row i. The COLD1.TXT levels are drawn into the same
            ' rows, so line i here must name the same level as the i-th level block of each
            ' column.
            pc = New Point3d(PP1.X + 0.1, PP1.Y + i - 0.5, 0)
            actext1(str1, pc, 0.1, 0, 2, 4, acBlkTblRec, acTrans)
        Next
        FileClose(2)

        Dim e3, e4, e5, e6, hk1, hk2 As Point3d
        Dim QQ3, QQ4 As Point2d
        Dim sp1, sp2 As Single
        Dim e8, e9, e10, e11, e12, e13, e14, e15, e16, e17, e18, e19 As Point3d
        Dim q1, q2, q3, q4 As Point2d

        ' Each pass consumes exactly one number line, one type line and two lines per level from
        ' file 1. Reading more or fewer would shift every later column.
        For j = 1 To ncol
            ' column number
            ee2 = LineInput(1)
            ' For j = 1 the number starts at x = D1pt.X + 1.6, which is 0.1 inside the first
            ' schedule column.
            pc2 = New Point3d(D1pt.X + 1.5 * j + 0.1, D1pt.Y - 0.5, 0)
            actext1(ee2, pc2, 0.1, 0, 2, 4, acBlkTblRec, acTrans)

            ' column type
            input1 = LineInput(1)
            ' Only the types "R" and "C" draw a section. Any other value still reads the level
            ' lines, which keeps the file position right, but leaves the cells empty.
            strt6 = NthField(input1, 2, "^")

            For i = 1 To nlev
                ' The first line of each level is read even when it is ";", so that the next read
                ' gets the section line.
                input1 = LineInput(1)
                If input1 <> ";" Then str1 = NthField(input1, 2, "^")
                strt2 = LineInput(1)
                ' A section line of ";" marks an empty cell: nothing is drawn for this level and
                ' column.
                If strt2 <> ";" Then
                    ' po4 is the cell's text anchor: 0.1 in from the cell's left edge, at the
                    ' middle of row i.
                    po4 = New Point3d(PP1.X + j * 1.5 + 0.1, PP1.Y + i - 0.5, 0)

                    ' if type is rectangular
                    If strt6 = "R" Then
                        ' Section fields split on "^": 2 and 3 are the dimensions, 5 and 6 the
                        ' first bar set, 7 and 8 the optional second set, and 9 and 10 the tie.
                        ' For "A^300^450^x^4^16^2^12^8^150" the labels become "300x450",
                        ' "4#16+2#12" and "#8tie@150", d2 is 6, and extra is 2.
                        d1 = CInt(NthField(strt2, 2, "^"))
                        d3 = CInt(NthField(strt2, 3, "^"))
                        ' The labels are built from the raw field text, while d1 and d3 are
                        ' converted with CInt. A non-integer dimension therefore throws even
                        ' though the label could print it.
                        str3 = NthField(strt2, 2, "^") + "x" + NthField(strt2, 3, "^")
                        d4 = CInt(NthField(strt2, 5, "^"))
                        d5 = CInt(NthField(strt2, 6, "^"))
                        d2 = d4
                        str4 = NthField(strt2, 5, "^") + "#" + NthField(strt2, 6, "^")

                        ' second set of bars
                        If NthField(strt2, 7, "^") <> "" Then
                            cf = CInt(NthField(strt2, 7, "^"))
                            df = CInt(NthField(strt2, 8, "^"))
                            str4 = str4 + "+" + NthField(strt2, 7, "^") + "#" + NthField(strt2, 8, "^")
                            d2 = d2 + cf
                        End If

                        d6 = CInt(NthField(strt2, 9, "^"))
                        d7 = CInt(NthField(strt2, 10, "^"))
                        str7 = "#" + NthField(strt2, 9, "^") + "tie@" + NthField(strt2, 10, "^")
                        ' The three text lines sit 0.3 and 0.12 above and 0.12 below the row
                        ' middle, in the left part of the cell. The section is drawn to their
                        ' right.
                        llt = New Point3d(po4.X, po4.Y + 0.3, 0)
                        actext1(str3, llt, 0.08, 0, 7, 4, acBlkTblRec, acTrans)
                        llt = New Point3d(po4.X, po4.Y + 0.12, 0)
                        actext1(str4, llt, 0.08, 0, 7, 4, acBlkTblRec, acTrans)
                        llt = New Point3d(po4.X, po4.Y - 0.12, 0)
                        actext1(str7, llt, 0.08, 0, 7, 4, acBlkTblRec, acTrans)

                        ' section outline
                        po4 = New Point3d(po4.X + 0.75, po4.Y, 0)
                        sec1 = New Point2d(po4.X, po4.Y - d3 / 2000)
                        sec2 = New Point2d(sec1.X + d1 / 1000, sec1.Y)
                        sec3 = New Point2d(sec2.X, sec2.Y + d3 / 1000)
                        sec4 = New Point2d(sec3.X - d1 / 1000, sec3.Y)
                        ' sec1 to sec4 run counterclockwise from the bottom-left corner of the
                        ' outline.
                        drawpline1(sec1, sec2, sec3, sec4, 4, True, acBlkTblRec, acTrans)

                        '******************************************************************
                        ' links
                        lnk1 = New Point2d(sec1.X + 0.03, sec1.Y + 0.03)
                        lnk2 = New Point2d(sec2.X - 0.03, sec2.Y + 0.03)
                        lnk3 = New Point2d(sec3.X - 0.03, sec3.Y - 0.03)
                        lnk4 = New Point2d(sec4.X + 0.03, sec4.Y - 0.03)

                        ' Each link side is shortened by 0.01 at both ends. The corner bar circles
                        ' drawn next (radius 0.01, centred 0.01 inside each link corner) touch the
                        ' sides exactly at those end points.
                        e5 = New Point3d(lnk1.X + 0.01, lnk1.Y, 0)
                        e4 = New Point3d(lnk2.X - 0.01, lnk2.Y, 0)
                        acline1(e5, e4, 5, acBlkTblRec, acTrans)
                        e4 = New Point3d(lnk2.X, lnk2.Y + 0.01, 0)
                        e3 = New Point3d(lnk3.X, lnk3.Y - 0.01, 0)
                        acline1(e4, e3, 5, acBlkTblRec, acTrans)
                        e3 = New Point3d(lnk3.X - 0.01, lnk3.Y, 0)
                        e6 = New Point3d(lnk4.X + 0.01, lnk4.Y, 0)
                        acline1(e3, e6, 5, acBlkTblRec, acTrans)
                        e6 = New Point3d(lnk4.X, lnk4.Y - 0.01, 0)
                        e5 = New Point3d(lnk1.X, lnk1.Y + 0.01, 0)
                        acline1(e6, e5, 5, acBlkTblRec, acTrans)

                        ' From here on, e5, e4, e3 and e6 are the bar centres at the bottom-left,
                        ' bottom-right, top-right and top-left. All extra-bar layouts below
                        ' measure from them.
                        e5 = New Point3d(lnk1.X + 0.01, lnk1.Y + 0.01, 0)
                        DrawCircle(e5, 0.01, 1, acBlkTblRec, acTrans)

                        'tie hook
                        QQ3 = New Point2d(e5.X, e5.Y)
                        ' polar is called with angles in degrees throughout. The two hook lines
                        ' start 0.01 from the bar centre at -45° and 135°, then run 0.025 at 45°.
                        ' This makes them parallel tangents to the bar, pointing into the section.
                        QQ3 = polar(QQ3, -45, 0.01)
                        QQ4 = polar(QQ3, 45, 0.025)
                        hk1 = New Point3d(QQ3.X, QQ3.Y, 0)
                        hk2 = New Point3d(QQ4.X, QQ4.Y, 0)
                        acline1(hk1, hk2, 5, acBlkTblRec, acTrans)
                        QQ3 = polar(QQ3, 135, 0.02)
                        QQ4 = polar(QQ3, 45, 0.025)
                        hk1 = New Point3d(QQ3.X, QQ3.Y, 0)
                        hk2 = New Point3d(QQ4.X, QQ4.Y, 0)
                        acline1(hk1, hk2, 5, acBlkTblRec, acTrans)

                        ' corner bars
                        e4 = New Point3d(lnk2.X - 0.01, lnk2.Y + 0.01, 0)
                        DrawCircle(e4, 0.01, 1, acBlkTblRec, acTrans)

                        e3 = New Point3d(lnk3.X - 0.01, lnk3.Y - 0.01, 0)
                        DrawCircle(e3, 0.01, 1, acBlkTblRec, acTrans)

                        e6 = New Point3d(lnk4.X + 0.01, lnk4.Y - 0.01, 0)
                        DrawCircle(e6, 0.01, 1, acBlkTblRec, acTrans)

                        ' bars beyond the four corners
                        extra = d2 - 4

                        ' 2 more bars
                        If extra = 2 Then
                            ' sp1 spans the bottom pair of corner bars and sp2 the left pair. For
                            ' 300x450, sp1 = 0.3 - 0.06 - 0.02 = 0.22 and sp2 = 0.37.
                            sp1 = Dist2d(e5, e4)
                            sp2 = Dist2d(e5, e6)

                            ' When sp2 is not larger, the two bars go at mid-height of the left
                            ' and right sides. Otherwise they go at mid-width of the bottom and
                            ' top sides. For 300x450, sp2 > sp1, so they go on the bottom and top.
                            If sp2 <= sp1 Then
                                e8 = New Point3d(e5.X, e5.Y + sp2 / 2, 0)
                                e9 = New Point3d(e4.X, e4.Y + sp2 / 2, 0)
                            Else
                                e8 = New Point3d(e5.X + sp1 / 2, e5.Y, 0)
                                e9 = New Point3d(e6.X + sp1 / 2, e6.Y, 0)
                            End If

                            DrawCircle(e8, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e9, 0.01, 1, acBlkTblRec, acTrans)
                        End If

                        ' 4 more bars with diamond link
                        If extra = 4 Then
                            ' e8, e9, e10 and e11 are the middles of the bottom, right, top and
                            ' left sides, in counterclockwise order. The diamond link below
                            ' depends on that order.
                            sp1 = Dist2d(e5, e4)
                            sp2 = Dist2d(e5, e6)
                            e8 = New Point3d(e5.X + sp1 / 2, e5.Y, 0)
                            e9 = New Point3d(e4.X, e4.Y + sp2 / 2, 0)
                            e10 = New Point3d(e6.X + sp1 / 2, e6.Y, 0)
                            e11 = New Point3d(e5.X, e5.Y + sp2 / 2, 0)

                            DrawCircle(e8, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e9, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e10, 0.01, 1, acBlkTblRec, acTrans)

                            'tie hook
                            QQ3 = New Point2d(e10.X, e10.Y)
                            QQ3 = polar(QQ3, 0, 0.01)
                            QQ4 = polar(QQ3, -90, 0.025)
                            hk1 = New Point3d(QQ3.X, QQ3.Y, 0)
                            hk2 = New Point3d(QQ4.X, QQ4.Y, 0)
                            acline1(hk1, hk2, 5, acBlkTblRec, acTrans)
                            QQ3 = polar(QQ3, 180, 0.02)
                            QQ4 = polar(QQ3, -90, 0.025)
                            hk1 = New Point3d(QQ3.X, QQ3.Y, 0)
                            hk2 = New Point3d(QQ4.X, QQ4.Y, 0)
                            acline1(hk1, hk2, 5, acBlkTblRec, acTrans)

                            DrawCircle(e11, 0.01, 1, acBlkTblRec, acTrans)

                            q1 = New Point2d(e8.X, e8.Y)
                            q2 = New Point2d(e9.X, e9.Y)
                            q3 = New Point2d(e10.X, e10.Y)
                            q4 = New Point2d(e11.X, e11.Y)

                            ' Vector2d.Angle is in radians. Subtracting 90° gives the right-hand
                            ' normal of each side, and for this counterclockwise diamond it points
                            ' outward. Each diamond side is shifted 0.01 along that normal, so it
                            ' touches the outer edge of both bars. For a square layout the first
                            ' side is at 45°, so it is offset at -45°.
                            Dim angh As Single = q1.GetVectorTo(q2).Angle - DegreesToRadians(90)
                            Dim s1 As Point2d = polar(q1, RadiansToDegrees(angh), 0.01)
                            Dim s2 As Point2d = polar(q2, RadiansToDegrees(angh), 0.01)
                            Dim s3, s4 As Point2d
                            Dim x1 As New Point3d(s1.X, s1.Y, 0)
                            Dim x2 As New Point3d(s2.X, s2.Y, 0)
                            acline1(x1, x2, 5, acBlkTblRec, acTrans)

                            angh = q2.GetVectorTo(q3).Angle - DegreesToRadians(90)
                            s2 = polar(q2, RadiansToDegrees(angh), 0.01)
                            s3 = polar(q3, RadiansToDegrees(angh), 0.01)
                            x2 = New Point3d(s2.X, s2.Y, 0)
                            Dim x3 As New Point3d(s3.X, s3.Y, 0)
                            acline1(x2, x3, 5, acBlkTblRec, acTrans)

                            angh = q3.GetVectorTo(q4).Angle - DegreesToRadians(90)
                            s3 = polar(q3, RadiansToDegrees(angh), 0.01)
                            s4 = polar(q4, RadiansToDegrees(angh), 0.01)
                            x3 = New Point3d(s3.X, s3.Y, 0)
                            Dim x4 As New Point3d(s4.X, s4.Y, 0)
                            acline1(x3, x4, 5, acBlkTblRec, acTrans)

                            angh = q4.GetVectorTo(q1).Angle - DegreesToRadians(90)
                            s4 = polar(q4, RadiansToDegrees(angh), 0.01)
                            s1 = polar(q1, RadiansToDegrees(angh), 0.01)
                            x4 = New Point3d(s4.X, s4.Y, 0)
                            x1 = New Point3d(s1.X, s1.Y, 0)
                            acline1(x4, x1, 5, acBlkTblRec, acTrans)
                        End If

                        ' 6 more bars
                        If extra = 6 Then
                            ' When the width does not exceed the depth, two bars go at the thirds
                            ' of the bottom and the top, and one goes at mid-height on each side
                            ' with a horizontal cross-tie. Otherwise the same pattern is turned a
                            ' quarter turn.
                            If d1 <= d3 Then
                                sp1 = Dist2d(e5, e4)
                                sp2 = Dist2d(e5, e6)
                                ' stirrup 1
                                e8 = New Point3d(e5.X + sp1 / 3, e5.Y, 0)
                                e9 = New Point3d(e5.X + 2 * sp1 / 3, e5.Y, 0)
                                ' stirrup 2
                                e10 = New Point3d(e8.X, e8.Y + sp2, 0)
                                e11 = New Point3d(e9.X, e9.Y + sp2, 0)
                                ' stirrup 3
                                e12 = New Point3d(e5.X, e5.Y + sp2 / 2, 0)
                                e13 = New Point3d(e4.X, e4.Y + sp2 / 2, 0)

                                DrawCircle(e8, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e9, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e10, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e11, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e12, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e13, 0.01, 1, acBlkTblRec, acTrans)

                                ' The tie is drawn as two lines, 0.01 below and then 0.01 above
                                ' the centres of the mid-height bars (the second line is shifted
                                ' by +0.02 from the first), so it wraps around both bars.
                                e12 = New Point3d(e12.X, e12.Y - 0.01, 0)
                                e13 = New Point3d(e13.X, e13.Y - 0.01, 0)
                                acline1(e12, e13, 5, acBlkTblRec, acTrans)

                                e12 = New Point3d(e12.X, e12.Y + 0.02, 0)
                                e13 = New Point3d(e13.X, e13.Y + 0.02, 0)
                                acline1(e12, e13, 5, acBlkTblRec, acTrans)
                            Else
                                sp1 = Dist2d(e5, e4)
                                sp2 = Dist2d(e5, e6)
                                ' stirrup 1
                                e8 = New Point3d(e5.X, e5.Y + sp2 / 3, 0)
                                e9 = New Point3d(e5.X, e5.Y + 2 * sp2 / 3, 0)
                                ' stirrup 2
                                e10 = New Point3d(e8.X + sp1, e8.Y, 0)
                                e11 = New Point3d(e9.X + sp1, e9.Y, 0)
                                ' stirrup 3
                                e12 = New Point3d(e5.X + sp1 / 2, e5.Y, 0)
                                e13 = New Point3d(e6.X + sp1 / 2, e6.Y, 0)

                                DrawCircle(e8, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e9, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e10, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e11, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e12, 0.01, 1, acBlkTblRec, acTrans)
                                DrawCircle(e13, 0.01, 1, acBlkTblRec, acTrans)

                                ' This is the turned layout: the two tie lines run 0.01 left and
                                ' right of the mid-width bar centres.
                                e12 = New Point3d(e12.X - 0.01, e12.Y, 0)
                                e13 = New Point3d(e13.X - 0.01, e13.Y, 0)
                                acline1(e12, e13, 5, acBlkTblRec, acTrans)

                                e12 = New Point3d(e12.X + 0.02, e12.Y, 0)
                                e13 = New Point3d(e13.X + 0.02, e13.Y, 0)
                                acline1(e12, e13, 5, acBlkTblRec, acTrans)
                            End If
                        End If

                        ' 8 more bars
                        If extra = 8 Then
                            ' Eight extra bars go at the thirds of all four sides. Tie lines are
                            ' added only when the width does not exceed the depth. One line passes
                            ' under the lower side pair and one over the upper pair.
                            sp1 = Dist2d(e5, e4)
                            sp2 = Dist2d(e5, e6)
                            ' stirrup 1
                            e8 = New Point3d(e5.X + sp1 / 3, e5.Y, 0)
                            e9 = New Point3d(e5.X + 2 * sp1 / 3, e5.Y, 0)
                            ' stirrup 2
                            e10 = New Point3d(e8.X, e8.Y + sp2, 0)
                            e11 = New Point3d(e9.X, e9.Y + sp2, 0)
                            ' stirrup 3
                            e12 = New Point3d(e5.X, e5.Y + sp2 / 3, 0)
                            e13 = New Point3d(e5.X, e5.Y + 2 * sp2 / 3, 0)
                            ' stirrup 4
                            e14 = New Point3d(e12.X + sp1, e12.Y, 0)
                            e15 = New Point3d(e13.X + sp1, e13.Y, 0)

                            DrawCircle(e8, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e9, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e10, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e11, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e12, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e13, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e14, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e15, 0.01, 1, acBlkTblRec, acTrans)

                            If d1 <= d3 Then
                                e12 = New Point3d(e12.X, e12.Y - 0.01, 0)
                                e14 = New Point3d(e14.X, e14.Y - 0.01, 0)
                                e13 = New Point3d(e13.X, e13.Y + 0.01, 0)
                                e15 = New Point3d(e15.X, e15.Y + 0.01, 0)
                                acline1(e12, e14, 5, acBlkTblRec, acTrans)
                                acline1(e13, e15, 5, acBlkTblRec, acTrans)
                            End If
                        End If

                        ' 12 more bars
                        If extra = 12 Then
                            ' Twelve extra bars go at the quarters of all four sides, three per
                            ' side.
                            sp1 = Dist2d(e5, e4)
                            sp2 = Dist2d(e5, e6)
                            ' stirrup 1
                            e8 = New Point3d(e5.X + sp1 / 4, e5.Y, 0)
                            e9 = New Point3d(e5.X + 2 * sp1 / 4, e5.Y, 0)
                            e10 = New Point3d(e5.X + 3 * sp1 / 4, e5.Y, 0)
                            ' stirrup 2
                            e11 = New Point3d(e8.X, e8.Y + sp2, 0)
                            e12 = New Point3d(e9.X, e9.Y + sp2, 0)
                            e13 = New Point3d(e10.X, e10.Y + sp2, 0)
                            ' stirrup 3
                            e14 = New Point3d(e5.X, e5.Y + sp2 / 4, 0)
                            e15 = New Point3d(e5.X, e5.Y + 2 * sp2 / 4, 0)
                            e16 = New Point3d(e5.X, e5.Y + 3 * sp2 / 4, 0)
                            ' stirrup 4
                            e17 = New Point3d(e14.X + sp1, e14.Y, 0)
                            e18 = New Point3d(e15.X + sp1, e15.Y, 0)
                            e19 = New Point3d(e16.X + sp1, e16.Y, 0)

                            DrawCircle(e8, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e9, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e10, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e11, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e12, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e13, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e14, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e15, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e16, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e17, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e18, 0.01, 1, acBlkTblRec, acTrans)
                            DrawCircle(e19, 0.01, 1, acBlkTblRec, acTrans)

                            ' With the width not exceeding the depth, four horizontal tie lines
                            ' are drawn: under the lowest side pair, under and over the middle
                            ' pair, and over the top pair.
                            If d1 <= d3 Then
                                e14 = New Point3d(e14.X, e14.Y - 0.01, 0)
                                e17 = New Point3d(e17.X, e17.Y - 0.01, 0)
                                acline1(e14, e17, 5, acBlkTblRec, acTrans)

                                e15 = New Point3d(e15.X, e15.Y - 0.01, 0)
                                e18 = New Point3d(e18.X, e18.Y - 0.01, 0)
                                acline1(e15, e18, 5, acBlkTblRec, acTrans)

                                e15 = New Point3d(e15.X, e15.Y + 0.02, 0)
                                e18 = New Point3d(e18.X, e18.Y + 0.02, 0)
                                acline1(e15, e18, 5, acBlkTblRec, acTrans)

                                e16 = New Point3d(e16.X, e16.Y + 0.01, 0)
                                e19 = New Point3d(e19.X, e19.Y + 0.01, 0)
                                acline1(e16, e19, 5, acBlkTblRec, acTrans)
                            Else
                                ' Otherwise, four vertical tie lines are drawn: left of the left
                                ' column pair, either side of the middle pair, and right of the
                                ' right pair.
                                e8 = New Point3d(e8.X - 0.01, e8.Y, 0)
                                e11 = New Point3d(e11.X - 0.01, e11.Y, 0)
                                acline1(e8, e11, 5, acBlkTblRec, acTrans)

                                e9 = New Point3d(e9.X - 0.01, e9.Y, 0)
                                e12 = New Point3d(e12.X - 0.01, e12.Y, 0)
                                acline1(e9, e12, 5, acBlkTblRec, acTrans)

                                e9 = New Point3d(e9.X + 0.02, e9.Y, 0)
                                e12 = New Point3d(e12.X + 0.02, e12.Y, 0)
                                acline1(e9, e12, 5, acBlkTblRec, acTrans)

                                e10 = New Point3d(e10.X + 0.01, e10.Y, 0)
                                e13 = New Point3d(e13.X + 0.01, e13.Y, 0)
                                acline1(e10, e13, 5, acBlkTblRec, acTrans)
                            End If
                        End If
                    End If

                    ' if type is circular
                    If strt6 = "C" Then
                        ' Going through CSng lets a decimal diameter such as "450.5" parse. CInt
                        ' then rounds it, using banker's rounding at .5, and the label shows the
                        ' rounded value.
                        d1 = CInt(CSng(NthField(strt2, 2, "^")))
                        str3 = d1.ToString + " DIA"
                        d3 = CInt(CSng(NthField(strt2, 3, "^")))

                        d4 = CInt(NthField(strt2, 5, "^"))
                        d5 = CInt(NthField(strt2, 6, "^"))
                        ' Unlike the rectangular labels, these labels are rebuilt from the parsed
                        ' integers, so field text like "016" prints as "16".
                        str4 = CStr(d4) + "#" + CStr(d5)
                        d2 = d4
                        If NthField(strt2, 7, "^") <> "" Then
                            cf = CInt(NthField(strt2, 7, "^"))
                            df = CInt(NthField(strt2, 8, "^"))
                            str4 = str4 + "+" + CStr(cf) + "#" + CStr(df)
                            d2 = d2 + cf
                        End If

                        d6 = CInt(NthField(strt2, 9, "^"))
                        d7 = CInt(NthField(strt2, 10, "^"))
                        str7 = "#" + CStr(d6) + "tie@" + CStr(d7)
                        llt = New Point3d(po4.X, po4.Y + 0.3, 0)
                        actext1(str3, llt, 0.08, 0, 7, 4, acBlkTblRec, acTrans)
                        llt = New Point3d(po4.X, po4.Y + 0.12, 0)
                        actext1(str4, llt, 0.08, 0, 7, 4, acBlkTblRec, acTrans)
                        llt = New Point3d(po4.X, po4.Y - 0.12, 0)
                        actext1(str7, llt, 0.08, 0, 7, 4, acBlkTblRec, acTrans)

                        'draw circle
                        po4 = New Point3d(po4.X + 0.6, po4.Y, 0)
                        Dim cen As New Point3d(po4.X + d1 / 2000, po4.Y, 0)
                        Dim barpt As Point3d
                        Dim rout As Single = d1 / 2000
                        Dim rlink As Single = d1 / 2000 - 0.03
                        Dim rbar As Single = rlink - 0.01
                        DrawCircle(cen, rout, 4, acBlkTblRec, acTrans)

                        DrawCircle(cen, rlink, 5, acBlkTblRec, acTrans)

                        ' Sets barpt to the 0-degree bar position before the loop. With a bar
                        ' count of zero the loop does not run, and the hook below still has
                        ' this point.
                        barpt = New Point3d(cen.X + rlink - 0.01, cen.Y, 0)
                        ' For 6 bars, angc is 60. The bars land at 60°, 120°, … 360°, so the last
                        ' one sits at the 0° point again, and the hook is drawn there.
                        Dim angc As Single = 360 / d2
                        Dim f As Integer
                        Dim QQ5, QQ6 As Point2d
                        Dim hk3, hk4 As Point3d
                        For f = 1 To d2
                            ' rbar is 0.01 inside the link circle, so each bar of radius 0.01
                            ' touches the link from inside.
                            barpt = New Point3d(cen.X + rbar * Math.Cos(DegreesToRadians(f * angc)), cen.Y + rbar * Math.Sin(DegreesToRadians(f * angc)), 0)
                            DrawCircle(barpt, 0.01, 1, acBlkTblRec, acTrans)
                        Next

                        'tie hook
                        QQ5 = New Point2d(barpt.X, barpt.Y)
                        ' The hook lines start 0.01 above and below the final bar's centre and run
                        ' 0.025 to the left. They form two tangents pointing into the section.
                        QQ5 = polar(QQ5, 90, 0.01)
                        QQ6 = polar(QQ5, 180, 0.025)
                        hk3 = New Point3d(QQ5.X, QQ5.Y, 0)
                        hk4 = New Point3d(QQ6.X, QQ6.Y, 0)
                        acline1(hk3, hk4, 5, acBlkTblRec, acTrans)
                        QQ5 = polar(QQ5, 270, 0.02)
                        QQ6 = polar(QQ5, 180, 0.025)
                        hk3 = New Point3d(QQ5.X, QQ5.Y, 0)
                        hk4 = New Point3d(QQ6.X, QQ6.Y, 0)
                        acline1(hk3, hk4, 5, acBlkTblRec, acTrans)
                    End If

                End If
            Next
        Next

        ' File 1 is closed only after every column has been read. The number of lines read depends
        ' on ncol and nlev alone.
        FileClose(1)

        ' Committing here is what keeps every table, text and section entity. Leaving the Using
        ' block without it discards all of them.
        acTrans.Commit()
        End Using

    End Sub
End Class
