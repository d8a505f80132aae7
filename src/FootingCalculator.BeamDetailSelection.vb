' Collects beam lines from the user's selection, plus column lines, and writes a beam description
' file, then hands off to BEAMD1. A single read-only transaction pass keeps beams whose VALLETRO
' XData begins with BEAM and whose ends lie inside the form's Z range, along with lines whose
' XData begins with COLUMN. After commit, each beam's string is extended in memory with its slab
' data, its end-to-end connectivity and the column sizes at each end. The bounding box and
' per-beam records are then written to BEAMD.TXT. drawpline2 separately adds a flat three-vertex
' polyline.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports CadmaxForms

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Drops Z and builds an open polyline with zero widths and bulges; the caller must pass a
    ''' block table record open for write and its transaction, since the entity is appended first
    ''' and then registered so the transaction's commit owns it.
    ''' </summary>
    Public Sub drawpline2(ByRef pt1 As Object, ByRef pt2 As Object, ByRef pt3 As Object, ByRef colorno As Object, ByRef acBlkTblRec As Object, ByRef acTrans As Object)
        Dim acPoly As Polyline

        Dim pl1    As New Point2d(pt1.X, pt1.Y)
        Dim pl2    As New Point2d(pt2.X, pt2.Y)
        Dim pl3    As New Point2d(pt3.X, pt3.Y)
        '  Pline

        acPoly = New Polyline()

        acPoly.AddVertexAt(0, pl1, 0, 0, 0)
        acPoly.AddVertexAt(1, pl2, 0, 0, 0)
        acPoly.AddVertexAt(2, pl3, 0, 0, 0)
        acPoly.ColorIndex = colorno
        acBlkTblRec.AppendEntity(acPoly)
        acTrans.AddNewlyCreatedDBObject(acPoly, True)

    End Sub

    <CommandMethod("BEAMD")>
    Public Sub BEAMDSEL()

        ' lzv and uzv are read from this form further down, after the selection prompt returns.
        BeamDetailForm.Show()

        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim prSelSet As PromptSelectionResult = doc.Editor.GetSelection
        ' A cancelled or empty selection exits before any transaction is started.
        If prSelSet.Status <> PromptStatus.OK Then Exit Sub

        Dim ss As SelectionSet = prSelSet.Value
        Dim iEnts As Integer = ss.Count, Inc As Integer
        ' Only Enty(1) is read after each GETEXTDATA call; it holds the XData string for the app
        ' name requested.
        Dim Ent(iEnts) As SelectedObject, Entx(1) As Object, Enty(1) As Object, Entz(1) As Object, EntStr As String

        ' Beams and columns are stored from index 1, with index 0 unused, so more than 5000 of
        ' either raises an index-out-of-range error.
        Dim pt1(5000) As Point3d, pt2(5000) As Point3d
        Dim pt3(5000) As Point3d, pt4(5000) As Point3d
        Dim lzv As Single, uzv As Single
        Dim jstx As Single, jsty As Single, jz As Single, cpt As Single, jrad As Single, jang As Single, oldang As Single
        Dim GRPSAVE(5000) As String, GRPSHAPE(5000) As String, GRPDISTB(5000) As String, GRPNOJT(5000) As String, GRPJOINTD(5000) As String, GRPCOLDATA(5000) As String

        Dim x, y As Integer, Obj As DBObject, j, l As Integer, xx As Single, copt As Single
        Dim xg As Integer, yg As Single, T1x As Integer, T2x As Integer, jno As Object
        Dim xmin As Single, eng As String, zpt1, zpt2 As Single, h As Integer = 0

        Dim tr As Transaction

        tr = db.TransactionManager.StartTransaction
        x = 0

        lzv = BeamDetailForm.lzv
        uzv = BeamDetailForm.uzv

        For y = 0 To iEnts - 1

            Ent(y) = ss(y)
            ' The DXF name filters by type before the object is cast to Line.
            EntStr = Ent(y).ObjectId.ObjectClass.DxfName
            Obj = tr.GetObject(Ent(y).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

            'Query Only Lines

            If EntStr = "LINE" Then

                Dim acLine As Line = Obj
                Dim z1 As Point3d = acLine.StartPoint
                Dim z2 As Point3d = acLine.EndPoint

                ' Format rounds each coordinate to three decimals and converts back, for example
                ' 1.23456 becomes 1.235, which matches the 0.001 tolerance used in the matching
                ' below.
                Dim zz1 As New Point3d(Format(z1.X, "#0.000"), Format(z1.Y, "#0.000"), Format(z1.Z, "#0.000"))
                Dim zz2 As New Point3d(Format(z2.X, "#0.000"), Format(z2.Y, "#0.000"), Format(z2.Z, "#0.000"))

                GETEXTDATA(Obj, Entx, Enty, "VALLETRO")
                If NthField(Enty(1), 1, "^") = "BEAM" Then
                    ' Both ends must lie in the inclusive range; with lzv 0 and uzv 3000, a beam
                    ' at Z 3000 is kept and one at 3000.001 is not.
                    If zz1.Z >= lzv And zz2.Z >= lzv And zz1.Z <= uzv And zz2.Z <= uzv Then
                        x = x + 1
                        pt1(x) = zz1
                        pt2(x) = zz2
                        GRPSAVE(x) = Enty(1)
                        'Check for Slabs
                        T2x = 0
                        jz = 0
                        j = 1
                        ' Counts case-insensitive SLD tags; for each one, NEXTSTR from just past
                        ' the tag gives a count xg in jno(1), skips xg+1 field pairs using jno(0)
                        ' as the next start, and reads the following field into jz, so only the
                        ' last slab's value survives.
                        Do While InStr(j, GRPSAVE(x), "SLD", vbTextCompare) <> 0
                            T2x = T2x + 1
                            j = InStr(j, GRPSAVE(x), "SLD", vbTextCompare)
                            jno = NEXTSTR(GRPSAVE(x), j + 4, "^")
                            xg = jno(1)
                            For Inc = 1 To xg + 1
                                jno = NEXTSTR(GRPSAVE(x), jno(0), "^")
                                jno = NEXTSTR(GRPSAVE(x), jno(0), "^")
                            Next Inc
                            jno = NEXTSTR(GRPSAVE(x), jno(0), "^")
                            jz = CInt(jno(1))
                            ' Moving past the match lets InStr find the next SLD tag; with no tags
                            ' GRPDISTB becomes 0^0^.
                            j = j + 6
                        Loop
                        GRPDISTB(x) = T2x & "^" & jz & "^"

                        'Check Connectivity
                        ' This read replaces Enty, so for a beam inside the height range the
                        ' COLUMN test below sees the CADMAX3 string, not the CADMAX one.
                        GETEXTDATA(Obj, Entx, Enty, "CADMAX3")
                        GRPNOJT(x) = Enty(1)
                    End If
                End If

                'Query Only Columns
                If Left(Enty(1), 6) = "COLUMN" Then
                    ' Columns are not filtered by the Z range and are counted separately in h.
                    h = h + 1
                    pt3(h) = zz1
                    pt4(h) = zz2
                    GRPJOINTD(h) = Enty(1)
                End If
            End If

        Next y
        ss.Dispose()
        ' After commit only the copied points and strings are used.
        tr.Commit()

        Dim pc, vc As Integer

        pc = x
        vc = h

        For j = 1 To pc

            T1x = 0
            T2x = 0

            ' A start or end flag becomes 1 when that point coincides in X, Y and Z within 0.001
            ' with either end of any other beam; an exact duplicate beam counts as connected.
            For l = 1 To pc
                If j <> l Then
                    If Math.Abs(pt1(j).X - pt1(l).X) <= 0.001 And Math.Abs(pt1(j).Y - pt1(l).Y) <= 0.001 And Math.Abs(pt1(j).Z - pt1(l).Z) <= 0.001 Then
                        T1x = 1
                    End If
                    If Math.Abs(pt2(j).X - pt2(l).X) <= 0.001 And Math.Abs(pt2(j).Y - pt2(l).Y) <= 0.001 And Math.Abs(pt2(j).Z - pt2(l).Z) <= 0.001 Then
                        T2x = 1
                    End If
                    If Math.Abs(pt1(j).X - pt2(l).X) <= 0.001 And Math.Abs(pt1(j).Y - pt2(l).Y) <= 0.001 And Math.Abs(pt1(j).Z - pt2(l).Z) <= 0.001 Then
                        T1x = 1
                    End If
                    If Math.Abs(pt2(j).X - pt1(l).X) <= 0.001 And Math.Abs(pt2(j).Y - pt1(l).Y) <= 0.001 And Math.Abs(pt2(j).Z - pt1(l).Z) <= 0.001 Then
                        T2x = 1
                    End If
                End If
            Next l

            GRPDISTB(j) = GRPDISTB(j) & T1x & "^" & T2x & "^"

            ' Atan2 of dy over dx gives the plan angle in degrees from -180 to 180; dx 0 with dy 5
            ' gives 90.
            jrad = pt2(j).Y - pt1(j).Y
            jstx = pt2(j).X - pt1(j).X
            ' A beam along Y gets 90 or -90. Only a beam of no length in plan keeps the value
            ' from the previous beam, or 0 for the first beam.
            If jstx <> 0 Or jrad <> 0 Then
                jang = RadiansToDegrees(Math.Atan2(jrad, jstx))
            End If
            jang = Format(jang, "#0.000")

            T1x = 0
            T2x = 0

            If vc <> 0 Then

                For l = 1 To vc

                    ' Column matching at the beam start is in plan only, against the column's
                    ' start point; the flag is 1 when the column's end is higher, 2 when level,
                    ' and otherwise keeps its earlier value.
                    If Math.Abs(pt1(j).X - pt3(l).X) <= 0.001 And Math.Abs(pt1(j).Y - pt3(l).Y) <= 0.001 Then

                        If pt4(l).Z > pt1(j).Z Then T1x = 1
                        If pt4(l).Z = pt1(j).Z Then T1x = 2

                        ' Field 2 is the column shape; for R, fields 3 and 4 are the two sizes and
                        ' field 5 the column angle.
                        eng = NthField(GRPJOINTD(l), 2, "^")
                        If eng = "R" Then

                            jsty = NthField(GRPJOINTD(l), 3, "^")
                            jstx = NthField(GRPJOINTD(l), 4, "^")
                            oldang = NthField(GRPJOINTD(l), 5, "^")

                            ' The rounded angle difference picks the size; jang 90 with oldang 0
                            ' differs by 90 and appends field 4, while jang -90 with oldang 90
                            ' differs by 180 and appends field 3, as does a difference of 0.4,
                            ' which CInt rounds to 0.
                            If CInt(Math.Abs(jang - oldang)) = 0 Or CInt(Math.Abs(jang - oldang)) = 180 Then
                                GRPDISTB(j) = GRPDISTB(j) & T1x & "^" & jsty & "^"
                            Else
                                GRPDISTB(j) = GRPDISTB(j) & T1x & "^" & jstx & "^"
                            End If


                        End If


                        'Circles ---------------------------------
                        '=========================================
                        If eng = "C" Then

                            ' For a circular column jsty equals cpt, so both branches append field
                            ' 3 and field 4 has no effect on the result.
                            cpt = NthField(GRPJOINTD(l), 3, "^")
                            jsty = cpt
                            oldang = NthField(GRPJOINTD(l), 4, "^")

                            If CInt(Math.Abs(jang - oldang)) = 0 Or CInt(Math.Abs(jang - oldang)) = 180 Then
                                GRPDISTB(j) = GRPDISTB(j) & T1x & "^" & cpt & "^"
                            Else
                                GRPDISTB(j) = GRPDISTB(j) & T1x & "^" & jsty & "^"

                            End If

                        End If

                    End If

                Next l

            End If
            ' A start with no column at or above it gets the pair 0^0^, and each matching R or C
            ' column adds its own pair, so a record can hold several start pairs.
            If T1x = 0 Then
                GRPDISTB(j) = GRPDISTB(j) & T1x & "^" & "0" & "^"
            End If

            ' The same column test is run for the beam's end point, using T2x.
            If vc <> 0 Then
                For l = 1 To vc

                    If Math.Abs(pt2(j).X - pt3(l).X) <= 0.001 And Math.Abs(pt2(j).Y - pt3(l).Y) <= 0.001 Then

                        If pt4(l).Z > pt2(j).Z Then T2x = 1
                        If pt4(l).Z = pt2(j).Z Then T2x = 2

                        eng = NthField(GRPJOINTD(l), 2, "^")
                        If eng = "R" Then

                            jsty = NthField(GRPJOINTD(l), 3, "^")
                            jstx = NthField(GRPJOINTD(l), 4, "^")
                            oldang = NthField(GRPJOINTD(l), 5, "^")

                            If CInt(Math.Abs(jang - oldang)) = 0 Or CInt(Math.Abs(jang - oldang)) = 180 Then
                                GRPDISTB(j) = GRPDISTB(j) & T2x & "^" & jsty & "^"
                            Else
                                GRPDISTB(j) = GRPDISTB(j) & T2x & "^" & jstx & "^"


                            End If

                        End If

                        'Circles ---------------------------------
                        '=========================================
                        If eng = "C" Then

                            cpt = NthField(GRPJOINTD(l), 3, "^")
                            jsty = cpt
                            oldang = NthField(GRPJOINTD(l), 4, "^")

                            If CInt(Math.Abs(jang - oldang)) = 0 Or CInt(Math.Abs(jang - oldang)) = 180 Then
                                GRPDISTB(j) = GRPDISTB(j) & T2x & "^" & cpt & "^"
                            Else
                                GRPDISTB(j) = GRPDISTB(j) & T2x & "^" & jsty & "^"

                            End If

                        End If

                    End If

                Next l

            End If

            If T2x = 0 Then
                GRPDISTB(j) = GRPDISTB(j) & T2x & "^" & "0" & "^"
            End If

        Next j

        '' Get Boundary Points ''

        For l = 1 To pc

            ' The first beam seeds the box; with no beams the loop is skipped and all six values
            ' stay 0.
            If l = 1 Then
                xmin = Math.Min(pt1(l).X, pt2(l).X)
                yg = Math.Min(pt1(l).Y, pt2(l).Y)
                zpt1 = Math.Min(pt1(l).Z, pt2(l).Z)

                xx = Math.Max(pt1(l).X, pt2(l).X)
                copt = Math.Max(pt1(l).Y, pt2(l).Y)
                zpt2 = Math.Max(pt1(l).Z, pt2(l).Z)
            End If

            xmin = Math.Min(xmin, pt1(l).X)
            xmin = Math.Min(xmin, pt2(l).X)

            yg = Math.Min(yg, pt1(l).Y)
            yg = Math.Min(yg, pt2(l).Y)

            xx = Math.Max(xx, pt1(l).X)
            xx = Math.Max(xx, pt2(l).X)

            copt = Math.Max(copt, pt1(l).Y)
            copt = Math.Max(copt, pt2(l).Y)

            zpt1 = Math.Min(zpt1, pt1(l).Z)
            zpt1 = Math.Min(zpt1, pt2(l).Z)

            zpt2 = Math.Max(zpt2, pt1(l).Z)
            zpt2 = Math.Max(zpt2, pt2(l).Z)

        Next l

        ' The relative name is resolved against the process's current directory, and Output mode
        ' overwrites any existing file.
        FileOpen(3, "BEAMD.TXT", Microsoft.VisualBasic.OpenMode.Output)

        Print(3, "BEAMD" & vbLf)

        ' After the header come the minimum corner and the maximum corner, then four lines per
        ' beam: start point, end point, GRPDISTB, and the CADMAX3 string.
        Print(3, xmin & "^" & yg & "^" & zpt1 & "^" & vbLf)
        Print(3, xx & "^" & copt & "^" & zpt2 & "^" & vbLf)

        'Print Each Group

        For l = 1 To pc
            Print(3, pt1(l).X & "^" & pt1(l).Y & "^" & pt1(l).Z & "^" & vbLf)
            Print(3, pt2(l).X & "^" & pt2(l).Y & "^" & pt2(l).Z & "^" & vbLf)
            Print(3, GRPDISTB(l) & vbLf)
            Print(3, GRPNOJT(l) & vbLf)
        Next l

        FileClose(3)

        ' BEAMD1 runs only after FileClose has flushed and released the file.
        BEAMD1()

    End Sub

End Class
