' Tests of the load and analysis jobs: BEAMLOAD, ANALYSE, PTLOAD, JERASE.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class LoadAnalysisTests

    ''' <summary>Four columns 0 to 6 m high at the corners of a 5 by 4 bay, four beams at 3 m,
    ''' a two-way slab on them, a wall on the first beam and a facia on the third.</summary>
    Private Shared Function Frame() As Drawing
        Dim d As New Drawing()
        d.Plugin.ActiveColumnForm.Elev2 = 6
        For Each p In {"0,0", "5,0", "5,4", "0,4"}
            d.Run("COLUMN", p)
        Next
        d.Run("BEAM", "0,0", "5,0")
        d.Run("BEAM", "5,0", "5,4")
        d.Run("BEAM", "5,4", "0,4")
        d.Run("BEAM", "0,4", "0,0")
        d.Answer("1")
        d.Run("SLAB", "0,0", "5,0", "5,4", "0,4", "1", "T", "Y", "3")
        d.Run("WALL", "0,0", "5,0")
        d.Run("FACIA", "5,4", "0,4")
        Return d
    End Function

    Private Shared Function Beams(d As Drawing) As List(Of Line)
        Return d.Entities().OfType(Of Line)().Where(Function(l) l.Layer = "BEAM").ToList()
    End Function

    <Fact>
    Public Sub BeamloadWritesTheStaadInputAndTheLoadsOnEachBeam()
        Dim d = Frame()
        d.Run("BEAMLOAD", "ALL")
        Dim std = d.ReadFile("TEST.STD")
        ' Each column is split at the beam level, so the frame has 12 joints and 12 members.
        Assert.Contains("9 0 6 0; 10 5 6 0; 11 5 6 -4; 12 0 6 -4;", std)
        Assert.Contains("1 1 5; 2 5 9;", std)
        Assert.Contains("11 7 8; 12 8 5;", std)
        Assert.Contains("1 TO 4 PINNED", std)
        Assert.Contains(" 9 TRAP GY -13.8 -13.8 0 5", std)
        Assert.Contains(" 11 TRAP GY -1.5 -1.5 0 5", std)
        Assert.Contains("YRANGE 3 3 FLOAD -4.5 XRA 0 5 ZRA -4 0 GY", std)
        Assert.EndsWith("PERFORM ANALYSIS" & vbLf & "FINISH" & vbLf, std)
        Dim recs = Beams(d).Select(Function(b) Drawing.Record(b, "VALLETRO")).ToList()
        Assert.StartsWith("BEAM^230^450^1^1^0^;WLD^0.23^0.00^3.00^5.00^3.00^SLD^4^", recs(0))
        Assert.StartsWith("BEAM^230^450^1^1^0^;SLD^3^", recs(1))
        Assert.StartsWith("BEAM^230^450^1^1^0^;FLD^0.1^.00^.60^5.00^.60^SLD^4^", recs(2))
    End Sub

    <Fact>
    Public Sub BeamloadPutsEachFaciaEndsLoadAtItsOwnDistance()
        Dim d As New Drawing()
        d.Run("BEAM", "0,0", "5,0")
        d.Plugin.pffacia.hw2 = 0.2
        d.Run("FACIA", "5,0", "0,0")
        d.Run("BEAMLOAD", "ALL")
        ' The facia is 0.6 high at x = 5 and 0.2 high at x = 0.
        Assert.Matches("1 TRAP GY -0\.5\d* -1\.5 0 5", d.ReadFile("TEST.STD"))
        Assert.EndsWith(";FLD^0.1^.00^.20^5.00^.60^", Drawing.Record(Beams(d).Single(), "VALLETRO"))
    End Sub

    <Fact>
    Public Sub BeamloadPutsEachWallEndsHeightAtItsOwnDistance()
        Dim d As New Drawing()
        d.Run("BEAM", "0,0", "5,0")
        d.Plugin.pfwall.hw2 = 1
        d.Run("WALL", "5,0", "0,0")
        d.Run("BEAMLOAD", "ALL")
        ' The wall is 3 high at x = 5 and 1 high at x = 0.
        Assert.Contains(vbLf & "1 TRAP GY -4.6 -13.8 0 5" & vbLf, d.ReadFile("TEST.STD"))
        Assert.EndsWith(";WLD^0.23^0.00^1.00^5.00^3.00^", Drawing.Record(Beams(d).Single(), "VALLETRO"))
    End Sub

    ''' <summary>Two 4 by 6 two-way slabs on either side of a line of two beams split at 2 m.</summary>
    <Fact>
    Public Sub BeamloadCountsBothSlabsOfAnInteriorBeamAndEachLoadPointOnce()
        Dim d As New Drawing()
        For Each b In {"0,0 4,0", "4,0 8,0", "8,0 8,6", "8,6 4,6", "4,6 0,6", "0,6 0,0", "4,0 4,2", "4,2 4,6"}
            d.Run("BEAM", b.Split(" "c))
        Next
        d.Answer("1")
        d.Run("SLAB", "0,0", "4,0", "4,6", "0,6", "1", "T", "Y", "3")
        d.Answer("1")
        d.Run("SLAB", "4,0", "8,0", "8,6", "4,6", "2", "T", "Y", "3")
        d.Run("BEAMLOAD", "ALL")
        ' 34 m of beams at 2.5875 kN/m and 48 m2 of slab at 4.5 kN/m2, over 48 m2.
        Assert.Contains("YRANGE 3 3 FLOAD 6.33" & vbLf, d.ReadFile("TEST.STD"))
        Assert.Contains(";SLD^2^0^0.00^2.00^2.00^4.50^", Drawing.Record(Beams(d)(6), "VALLETRO"))
        Assert.Contains(";SLD^3^0^2.00^2.00^2.00^4.00^0.00^4.50^", Drawing.Record(Beams(d)(7), "VALLETRO"))
    End Sub

    ''' <summary>A one-way slab spanning its long way (code 3) on beams drawn against its corners,
    ''' one without beams on its short edges, and a row of beams with facias on two of every
    ''' three.</summary>
    <Fact>
    Public Sub BeamloadNamesTheOneWayMemberAndWrapsLongMemberLoadLines()
        Dim d As New Drawing()
        For Each b In {"3,0 0,0", "3,0 3,7", "3,7 0,7", "0,7 0,0"}
            d.Run("BEAM", b.Split(" "c))
        Next
        d.Answer("3")
        d.Run("SLAB", "0,0", "3,0", "3,7", "0,7", "1", "O", "Y", "3")
        For i = 0 To 23
            d.Run("BEAM", 5 * i & ",-5", 5 * i + 5 & ",-5")
            If i Mod 3 < 2 Then d.Run("FACIA", 5 * i & ",-5", 5 * i + 5 & ",-5")
        Next
        ' A second such slab has beams on its long edges only, so no member is named.
        d.Run("BEAM", "13,10", "13,17")
        d.Run("BEAM", "10,17", "10,10")
        d.Answer("3")
        d.Run("SLAB", "10,10", "13,10", "13,17", "10,17", "2", "O", "Y", "3")
        d.Run("BEAMLOAD", "ALL")
        Dim std = d.ReadFile("TEST.STD")
        Assert.Contains(" GY TOWARDS 1" & vbLf, std)
        Assert.Contains(" ZRA -17 -10 GY" & vbLf, std)
        Assert.Contains("5 TO 6 8 TO 9 11 TO 12 14 TO 15 17 TO 18 20 TO 21 23 TO 24 26 TO 27 TRAP -" & vbLf & "GY -1.5 -1.5 0 5" & vbLf, std)
        Assert.All(std.Split({vbLf}, StringSplitOptions.None), Sub(l) Assert.InRange(l.Length, 0, 80))
    End Sub

    <Fact>
    Public Sub AnalyseWritesBeamResultsAndJointLoads()
        Dim d = Frame()
        d.Run("BEAMLOAD", "ALL")
        d.Run("ANALYSE", "ALL")
        Assert.All(Beams(d), Sub(b) Assert.Matches("^KFL\^.*\^FEM\^.*\^SFS\^.*\^FMD\^.*\^SFD\^.*\^FMM\^", Drawing.Record(b, "ELTAVIO")))
        Dim joints = d.Entities().OfType(Of DBPoint)().ToList()
        Assert.Equal(12, joints.Count)
        Assert.All(joints, Sub(j) Assert.Equal("JOINT", j.Layer))
        Assert.All(joints, Sub(j) Assert.StartsWith("TLD^", Drawing.Record(j, "VALLETRO")))
        ' A joint at the beam level carries the moments of the storeys below and above it.
        Dim mid = joints.Single(Function(j) j.Position.ToString() = "(0,0,3)")
        Assert.Matches("^TLD\^[0-9.]+\^[0-9.]+\^DMD\^.*DMU\^.*LMD\^.*LMU\^", Drawing.Record(mid, "VALLETRO"))
    End Sub

    ''' <summary>A column stands on the middle of a beam rising 3 m over 4 m; a beam whose loads are
    ''' halved (SSC) starts at its top. PTLOAD puts each joint's load on its beam.</summary>
    <Fact>
    Public Sub AnalysePutsAPointLoadAtItsPlanPlaceAndHalvesItOnAHalvedBeam()
        Dim d As New Drawing()
        d.Plugin.ActiveColumnForm.Elev2 = 6
        d.Run("COLUMN", "0,0")
        d.Run("COLUMN", "4,0")
        d.Plugin.ActiveColumnForm.Elev1 = 4.5
        d.Plugin.ActiveColumnForm.Elev2 = 7.5
        d.Run("COLUMN", "2,0")
        d.Plugin.ActiveBeamForm.Elev2 = 6
        d.Run("BEAM", "0,0", "4,0")
        d.Plugin.ActiveBeamForm.Elev1 = 7.5
        d.Plugin.ActiveBeamForm.Elev2 = 7.5
        d.Plugin.ActiveBeamForm.SSC = True
        d.Run("BEAM", "2,0", "2,4")
        d.Run("BEAMLOAD", "ALL")
        d.Run("ANALYSE", "ALL")
        Dim joints = d.Entities().OfType(Of DBPoint)().Where(Function(j) j.Position.X = 2 AndAlso j.Position.Y = 0).ToList()
        Dim halved = Function() Drawing.Record(Beams(d)(1), "ELTAVIO").Split("^"c)
        Dim expected = CDbl(halved()(11)) + CDbl(Drawing.Record(joints(1), "VALLETRO").Split("^"c)(1)) / 2
        d.Run("PTLOAD", Hex(joints(0).Handle) & " " & Hex(joints(1).Handle), "ALL")
        d.Run("ANALYSE", "ALL")
        ' At the plan middle the load gives equal end moments, and the largest moment is under it.
        Dim sloped = Drawing.Record(Beams(d)(0), "ELTAVIO").Split("^"c)
        Assert.Equal(sloped(6), sloped(7))
        Assert.Equal("2.50", sloped(Array.IndexOf(sloped, "FMM") + 1))
        ' At the halved beam's start the load adds half of itself to the start shear.
        Assert.Equal(expected, CDbl(halved()(11)), 1)
    End Sub

    <Fact>
    Public Sub PtloadMovesJointLoadsOntoTheBeamsUnderThemAndJeraseErasesJoints()
        Dim d = Frame()
        d.Run("BEAMLOAD", "ALL")
        d.Run("ANALYSE", "ALL")
        Dim corner = d.Entities().OfType(Of DBPoint)().Single(Function(j) j.Position.ToString() = "(0,0,3)")
        Dim loads = Drawing.Record(corner, "VALLETRO").Substring(4)
        d.Run("PTLOAD", Hex(corner.Handle), "ALL")
        Assert.DoesNotContain(corner, d.Entities())
        Assert.EndsWith("^PPL^0.00^" & loads, Drawing.Record(Beams(d)(0), "VALLETRO"))
        Assert.EndsWith("^PPL^4.00^" & loads, Drawing.Record(Beams(d)(3), "VALLETRO"))
        Assert.DoesNotContain("PPL", Drawing.Record(Beams(d)(1), "VALLETRO"))
        d.Run("JERASE", "ALL")
        Assert.Empty(d.Entities().OfType(Of DBPoint)())
        Assert.Equal(11, d.Entities().Count)
    End Sub

    <Fact>
    Public Sub LoadCommandsEndQuietlyWhenASelectionIsCancelled()
        Dim d As New Drawing()
        d.Run("COLUMN", "0,0")
        For Each name In {"BEAMLOAD", "ANALYSE", "JERASE", "PTLOAD"}
            d.Run(name, "ESC")
        Next
        ' PTLOAD's second selection, of the beams.
        d.Run("PTLOAD", "ALL", "ESC")
    End Sub

    ''' <summary>Selections and files longer than the 1001 or 5001 entries that the commands once
    ''' held: 5002 lines with a record of no kind, a STAAD member file of 5002 lines, and 5003
    ''' level points.</summary>
    <Fact>
    Public Sub CommandsTakeALargeSelection()
        Dim d As New Drawing()
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        d.Plugin.RegApp("VALLETRO")
        Using tr = db.TransactionManager.StartTransaction()
            For i = 0 To 5001
                Dim l As New Line(New Point3d(i, 0, 0), New Point3d(i, 1, 0))
                db.ModelSpace.AppendEntity(l)
                l.XData = New ResultBuffer(New TypedValue(1001, "VALLETRO"), New TypedValue(1000, "NONE^"))
            Next
            tr.Commit()
        End Using
        File.WriteAllLines(Path.Combine(d.Folder, "STAADOUT_MEMB.TXT"), Enumerable.Repeat("1,0,0,9,1,0,9/MNO:^1^", 5002))
        For Each name In {"STAADOUT_NODE.TXT", "STAADWL_MEMB.TXT", "STAADWL_NODE.TXT"}
            File.WriteAllText(Path.Combine(d.Folder, name), "")
        Next
        d.Run("PTLOAD", "ALL", "ESC")
        d.Answer("0,1", "300,600")
        d.Run("BMCH", "ALL")
        d.Plugin.pfdespro.memb = "FOOT"
        For Each name In {"DFOOT", "DESPROC", "STAADWLIMPORT"}
            d.Run(name, "ALL")
        Next
        d.Run("STAADIMPORT", Hex(d.Entities()(0).Handle))
        Assert.Equal(5002, d.Entities().Count)
        ' 5001 level points off any column, then a column whose two levels come after them.
        d.Run("COLUMN", "-5,-5")
        Using tr = db.TransactionManager.StartTransaction()
            For i = 0 To 5002
                Dim p As New DBPoint(If(i < 5001, New Point3d(i, 10, 0), New Point3d(-5, -5, 3 * (i - 5001))))
                db.ModelSpace.AppendEntity(p)
                p.XData = New ResultBuffer(New TypedValue(1001, "VALLETRO"), New TypedValue(1000, "TLD^100^10^"))
            Next
            tr.Commit()
        End Using
        d.Run("DCOLUMN", "ALL")
        Assert.Contains("^DS3^", Drawing.Record(d.Entities().Last(), "ELTAVIO"))
        For Each name In {"GRIDX.TXT", "GRIDY.TXT"}
            File.WriteAllText(Path.Combine(d.Folder, name), "1" & vbLf & "-5.000" & vbLf)
        Next
        d.Run("COLDSEL")
        d.Run("COLUMND", "ALL", "20,0")
        Assert.Contains("DS3^", d.ReadFile("COLD1.TXT"))
    End Sub

End Class
