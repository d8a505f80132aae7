' Tests of the column and footing jobs: DCOLUMN, COLDSEL + COLUMND, DFOOT, FOOTD and the COLUMN and FOOT reports.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class ColumnFootingTests

    ''' <summary>Adds a joint POINT carrying the given records, as application, text pairs.</summary>
    Private Shared Sub Joint(d As Drawing, x As Double, y As Double, z As Double, ParamArray records As String())
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim p As New DBPoint(New Point3d(x, y, z))
            db.ModelSpace.AppendEntity(p)
            tr.AddNewlyCreatedDBObject(p, True)
            For i = 0 To records.Length - 1 Step 2
                d.Plugin.RegApp(records(i))
                p.XData = New ResultBuffer(New TypedValue(1001, records(i)), New TypedValue(1000, records(i + 1)))
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Grid lines A, B at x 0 and 5 and 1, 2 at y 0 and 4, as GRIDLINE writes them.</summary>
    Private Shared Sub Grid(d As Drawing)
        File.WriteAllText(Path.Combine(d.Folder, "GRIDX.TXT"), "1" & vbLf & "0.000" & vbLf & "5.000" & vbLf)
        File.WriteAllText(Path.Combine(d.Folder, "GRIDY.TXT"), "1" & vbLf & "0.000" & vbLf & "4.000" & vbLf)
    End Sub

    Private Shared Function Lines(d As Drawing, name As String) As String()
        Return d.ReadFile(name).Split({vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(vbCr(0))).ToArray()
    End Function

    Private Shared Function Texts(d As Drawing) As List(Of String)
        Return d.Entities().OfType(Of DBText)().Select(Function(t) t.TextString).ToList()
    End Function

    <Fact>
    Public Sub DcolumnRecordsTheDesignOnTheJointsAndResizesTheLine()
        ' A 230 x 230 column 3 m high is slender about both axes, so its extra moments are reduced
        ' by the balanced loads that FINDPBREC hands back.
        Dim d As New Drawing()
        d.Plugin.ActiveColumnForm.DCX = 230
        d.Plugin.ActiveColumnForm.DCY = 230
        d.Run("COLUMN", "0,0")
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^34.15^10.00^DMU^0^0.00^90^0.00^LMU^0^0.00^90^0.00^")
        Joint(d, 0, 0, 3, "VALLETRO", "TLD^34.15^10.00^DMD^0^3.22^90^1.53^LMD^0^1.02^90^0.47^")
        ' A 300 x 450 column of two storeys under 4000 kN is too small, and its line grows.
        d.Plugin.ActiveColumnForm.DCX = 300
        d.Plugin.ActiveColumnForm.DCY = 450
        d.Plugin.ActiveColumnForm.Elev2 = 6
        d.Run("COLUMN", "5,0")
        For Each z In {0, 3, 6}
            Joint(d, 5, 0, z, "VALLETRO", "TLD^3000^1000^DMU^0^0^90^0^LMU^0^0^90^0^")
        Next
        d.Run("DCOLUMN", "ALL")
        Dim designs = d.Entities().OfType(Of DBPoint)().Select(Function(p) Drawing.Record(p, "ELTAVIO")).ToList()
        Assert.Equal("1^DS1^66.23^6.36^3.00^DS2^1^1^0.050^0.025^0.014^0.500^0.044^0.044^674^0.098^1.000^0.885^DS3^230^230^452^4^12^^^8^175^", designs(1))
        Assert.Equal(designs(1), designs(0))
        Assert.All(designs.Skip(2), Sub(r) Assert.EndsWith("^DS3^380^600^14719^30^25^^^8^200^", r))
        Assert.Equal({"COLUMN^R^230^230^0^", "COLUMN^R^380^600^0^"}, d.Entities().OfType(Of Line)().Select(Function(l) Drawing.Record(l, "VALLETRO")))
    End Sub

    <Fact>
    Public Sub BalancedLoadsAreHandedBack()
        Dim d As New Drawing()
        Dim rect, circ As Single
        d.Plugin.FINDPBREC(25, 415, 230, 50, 0.1, rect)
        d.Plugin.FINDPBCIR(25, 415, 230, 50, 0.1, circ)
        Assert.NotEqual(0F, rect)
        Assert.NotEqual(0F, circ)
    End Sub

    <Fact>
    Public Sub CircularBalancedLoadTakesTheDesignParabola()
        ' Without steel it is the design stress block (0.446 fck, a parabola up to a strain of 0.002,
        ' then flat) over the compressed part of the circle: 0.159 fck D2 by integration.
        Dim d As New Drawing()
        Dim circ As Single
        d.Plugin.FINDPBCIR(25, 415, 230, 23, 0, circ)
        Assert.Equal(0.159, circ, 3)
    End Sub

    <Fact>
    Public Sub DcolumnResizesAOneStoreyLineAndGivesALoneJointNoDesign()
        ' The one-storey column at 0,0 under 4000 kN grows, line and all. The column at 5,0 reaches
        ' one joint only, so it has no storey to design.
        Dim d As New Drawing()
        d.Run("COLUMN", "0,0")
        d.Run("COLUMN", "5,0")
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^3000^1000^")
        Joint(d, 0, 0, 3, "VALLETRO", "TLD^3000^1000^")
        Joint(d, 5, 0, 0, "VALLETRO", "TLD^300^100^")
        d.Run("DCOLUMN", "ALL")
        Assert.Equal({"COLUMN^R^380^600^0^", "COLUMN^R^300^450^0^"}, d.Entities().OfType(Of Line)().Select(Function(l) Drawing.Record(l, "VALLETRO")))
        Assert.Equal("", Drawing.Record(d.Entities().OfType(Of DBPoint)().Last(), "ELTAVIO"))
    End Sub

    <Fact>
    Public Sub DcolumnAddsTheSlendernessMomentsOnce()
        ' 3.5 m high and 230 wide both ways is slender; under 300 kN and 40 kNm it grows to 300 x 230,
        ' slender about Y only, and gets the design of the column drawn so, with the combination's own
        ' moments in DS1.
        Dim d As New Drawing()
        d.Plugin.ActiveColumnForm.DCY = 230
        d.Plugin.ActiveColumnForm.Elev2 = 3.5
        d.Plugin.ActiveColumnForm.DCX = 230
        d.Run("COLUMN", "0,0")
        d.Plugin.ActiveColumnForm.DCX = 300
        d.Run("COLUMN", "5,0")
        For Each x In {0, 5}
            Joint(d, x, 0, 0, "VALLETRO", "TLD^200^0^DMU^0^26.67^90^26.67^")
            Joint(d, x, 0, 3.5, "VALLETRO", "TLD^200^0^DMD^0^26.67^90^26.67^")
        Next
        d.Run("DCOLUMN", "ALL")
        Dim design = d.Entities().OfType(Of DBPoint)().Select(Function(p) Drawing.Record(p, "ELTAVIO")).Distinct().Single()
        Assert.StartsWith("1^DS1^300.00^40.01^40.01^DS2^0^1^", design)
        Assert.All(d.Entities().OfType(Of Line)(), Sub(l) Assert.Equal("COLUMN^R^300^230^0^", Drawing.Record(l, "VALLETRO")))
    End Sub

    <Fact>
    Public Sub DcolumnGrowsTheOtherSideWhenTheSideToGrowIsTheLargestAndRoundsTheBarsUp()
        ' 230 x 2000 under 21000 kN fails even with 6.5 % steel (0.26 fck). Its larger moment, from the
        ' minimum eccentricity, is about the long side, already the largest of the table, so the
        ' short side grows instead, to 450.
        Dim d As New Drawing()
        d.Plugin.ActiveColumnForm.DCX = 230
        d.Plugin.ActiveColumnForm.DCY = 2000
        d.Run("COLUMN", "0,0")
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^14000^0^")
        Joint(d, 0, 0, 3, "VALLETRO", "TLD^14000^0^")
        d.Run("DCOLUMN", "ALL")
        Assert.EndsWith("^DS3^450^2000^45138^92^25^^^8^200^", Drawing.Record(d.Entities().OfType(Of DBPoint)().First(), "ELTAVIO"))
        ' 29900 mm2 is 60.9 bars of 25, rounded up to 61 and then to a pair more, 62.
        Dim ast As Object = 29900, n1, d1, n2, d2, tie, spacing As Object
        d.Plugin.STEEL2COL(230, 2000, ast, d1, n1, d2, n2, tie, spacing, 12, 8)
        Assert.Equal(62, CInt(n1))
    End Sub

    <Fact>
    Public Sub ColumndNeedsColdselThenDrawsTheScheduleOfItsRanges()
        Dim d As New Drawing()
        Grid(d)
        d.Answer("OK")
        d.Run("COLUMND")
        Assert.False(File.Exists(Path.Combine(d.Folder, "COLD1.TXT")))
        ' Two columns of different design end at level 3, below the last two of three ranges.
        d.Run("COLUMN", "0,0")
        d.Run("COLUMN", "5,0")
        For Each z In {0, 3}
            Joint(d, 0, 0, z, "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^450^1080^6^12^2^16^8^175^")
            Joint(d, 5, 0, z, "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^300^904^8^12^^^8^175^")
        Next
        d.Plugin.pfcoldsel.ranges = "0,3,GROUND" & vbCrLf & "3, 6, FIRST" & vbCrLf & vbCrLf & "6,9,SECOND"
        d.Run("COLDSEL")
        Assert.Equal({"1^0^3^GROUND^", "2^3^6^FIRST^", "3^6^9^SECOND^"}, Lines(d, "COLHTP.TXT"))
        d.Run("COLUMND", "ALL", "20,0")
        ' Two groups of a label line, a type line and two lines for each of the three ranges.
        Assert.Equal(2 + 2 * (2 + 2 * 3), Lines(d, "COLD1.TXT").Length)
        Dim drawn = Texts(d)
        Assert.Equal({"COLUMN No", "GROUND", "FIRST", "SECOND", "A1", "300x450", "6#12+2#16", "#8tie@175", "B1", "300x300", "8#12", "#8tie@175"}, drawn)
    End Sub

    <Fact>
    Public Sub DesignCommandsEndQuietlyWhenTheSelectionIsCancelled()
        Dim d As New Drawing()
        d.Run("COLDSEL")
        For Each name In {"COLUMND", "FOOTD", "DESPROC", "DESPEXEL"}
            d.Run(name, "ESC")
        Next
    End Sub

    <Fact>
    Public Sub FootingReportsRunAgainAfterStoppingForWantOfTheGridFiles()
        Dim d As New Drawing()
        d.Run("COLUMN", "0,0")
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^400^100^")
        d.Run("DFOOT", "ALL")
        d.Plugin.pfdespro.memb = "FOOT"
        d.RunFailing("DESPROC", "ALL")
        d.RunFailing("DESPEXEL", "ALL")
        Grid(d)
        d.Run("DESPROC", "ALL")
        d.Run("DESPEXEL", "ALL")
        Assert.Contains("DESIGN OF FOOTING:A1", Lines(d, "TEST.OUT"))
    End Sub

    <Fact>
    Public Sub DfootDrawsFootingsAndFootdDetailsTheirGroup()
        Dim d As New Drawing()
        Grid(d)
        d.Run("COLUMN", "0,0")
        d.Run("COLUMN", "5,0")
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^400^100^")
        Joint(d, 5, 0, 0, "VALLETRO", "TLD^400^100^")
        d.Run("DFOOT", "ALL")
        Dim foots = d.Entities().OfType(Of Polyline)().ToList()
        Assert.Equal(2, foots.Count)
        Assert.All(foots, Sub(f) Assert.Equal("FOOT", f.Layer))
        Dim rec = Drawing.Record(foots(0), "VALLETRO")
        Assert.StartsWith("ISFOOT^^LFT^500^SBC^200.00^ELX^1.70^ELY^1.70^", rec)
        Assert.Equal(-0.85, foots(0).GetPoint2dAt(0).X, 3)
        Assert.Equal(-0.85, foots(0).GetPoint2dAt(0).Y, 3)
        ' FOOTD passes over a polyline of two vertices that is not a footing.
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Dim other As New Polyline()
        other.AddVertexAt(0, New Point2d(10, 10), 0, 0, 0)
        other.AddVertexAt(1, New Point2d(12, 10), 0, 0, 0)
        db.ModelSpace.AppendEntity(other)
        Dim before = d.Entities().Count
        d.Run("FOOTD", "ALL", "30,0")
        Assert.Equal({"A1,B1", "ISFOOTLFT" & rec.Substring(rec.IndexOf("^LFT^") + 4)}, Lines(d, "FOOTD.TXT"))
        Assert.True(d.Entities().Skip(before).Count() > 10)
        Assert.All(d.Entities().Skip(before), Sub(e) Assert.Equal("FOOTD", e.Layer))
        Assert.Contains("A1,B1", Texts(d))
    End Sub

    <Fact>
    Public Sub DeepCornerFootingGetsHalfItsDepthAtTheEdge()
        Dim d As New Drawing()
        d.Plugin.FootingDesignForm.foottype = "ICFOOT^LL^0^"
        d.Run("COLUMN", "0,0")
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^600^0^")
        d.Run("DFOOT", "ALL")
        Dim rec = Drawing.Record(d.Entities().OfType(Of Polyline)().Single(), "VALLETRO")
        Dim depth = CInt(d.Plugin.SUBSTR(rec, "DFF", "^"))
        Assert.Equal(700, depth)
        Assert.Equal(depth \ 2, CInt(d.Plugin.SUBSTR(rec, "DF1", "^")))
    End Sub

    <Fact>
    Public Sub ColumnReportsGiveWindOfBothEndsAndTheSignOfEachCombination()
        Dim d As New Drawing()
        Grid(d)
        d.Plugin.ActiveColumnForm.Elev2 = 12
        d.Run("COLUMN", "0,0")
        Const design = "^DS1^66.23^23.10^15.68^DS2^0^0^0.020^0.023^0.010^0.500^0.036^0.038^1721^0.038^1.000^0.897^DS3^300^450^1080^6^12^2^16^8^175^"
        Const tld = "TLD^34.15^10.00^DMD^0^11.66^90^8.01^LMD^0^3.74^90^2.44^"
        ' Wind moments 2, 3 after FMU at the foot and 7, 8 after FMD at the head of the lowest storey.
        Joint(d, 0, 0, 0, "VALLETRO", tld & ";WL^", "CADMAXW", "WL^5^FMU^0^2^90^3^", "ELTAVIO", "1" & design)
        Joint(d, 0, 0, 3, "VALLETRO", tld & ";WL^", "CADMAXW", "WL^6^FMD^0^7^90^8^", "ELTAVIO", "3" & design)
        Joint(d, 0, 0, 6, "VALLETRO", tld, "ELTAVIO", "5" & design)
        Joint(d, 0, 0, 9, "VALLETRO", tld, "ELTAVIO", "7" & design)
        Joint(d, 0, 0, 12, "VALLETRO", tld, "ELTAVIO", "9" & design)
        d.Plugin.pfdespro.memb = "COLUMN"
        d.Run("DESPROC", "ALL")
        d.Run("DESPEXEL", "ALL")
        Dim out = Lines(d, "TEST.OUT")
        Dim csv = Lines(d, "TEST.CSV")
        Assert.Equal(4, out.Count(Function(l) l.StartsWith("DESIGN DETAILS OF COLUMN:A1-")))
        Assert.Equal({"1.5DL-1.5WL", "1.5DL-1.5EQ", "1.2DL+1.2LL-1.2WL", "1.2DL+1.2LL-1.2EQ"},
                     out.Where(Function(l) l.StartsWith("LOAD COMBINATION:")).Select(Function(l) l.Substring(17)))
        Assert.Equal({"1.5DL-1.5WL", "1.5DL-1.5EQ", "1.2DL+1.2LL-1.2WL", "1.2DL+1.2LL-1.2EQ"},
                     csv.Where(Function(l) l.StartsWith("""LOAD COMBINATION:")).Select(Function(l) l.Substring(18).Split(""""c)(0)))
        Assert.Equal({"""AXIAL FORCE DUE TO WIND="",6,KN.,", """Mwx="",7,KN.M.,", """Mwy="",8,KN.M.,"},
                     csv.SkipWhile(Function(l) l <> """WIND FORCES:"",,,").Skip(1).Take(3))
    End Sub

    <Fact>
    Public Sub CircularColumnReportsGiveTheSameSteelArea()
        Dim d As New Drawing()
        Grid(d)
        d.Plugin.ActiveColumnForm.Panel1 = False
        d.Plugin.ActiveColumnForm.DCD = 400
        d.Run("COLUMN", "0,0")
        ' pc = 0.3 % of a 400 mm circle: 0.003 * 0.785 * 400^2 = 377 mm2
        Const design = "^DS1^66.23^23.10^15.68^DS2^0^0^0.020^0.023^0.010^0.3^0.036^0.038^1721^0.038^1.000^0.897^DS3^400^400^377^6^12^^^8^175^"
        Joint(d, 0, 0, 0, "VALLETRO", "TLD^34.15^10.00^DMU^0^11.66^90^8.01^LMU^0^3.74^90^2.44^", "ELTAVIO", "1" & design)
        Joint(d, 0, 0, 3, "VALLETRO", "TLD^34.15^10.00^DMD^0^11.66^90^8.01^LMD^0^3.74^90^2.44^", "ELTAVIO", "1" & design)
        d.Plugin.pfdespro.memb = "COLUMN"
        d.Run("DESPROC", "ALL")
        d.Run("DESPEXEL", "ALL")
        Assert.Contains("pc=0.3%Areq=377mm2", Lines(d, "TEST.OUT").Select(Function(l) l.Replace(" ", "")))
        Assert.Contains("""Areq="",377,mm2,", Lines(d, "TEST.CSV").Select(Function(l) l.Replace(" ", "")))
    End Sub

    <Fact>
    Public Sub FootingReportsTakeTheMomentOfAnEdgeFootingWithNegativeEccentricity()
        ' A column at the right edge (RX) gets a negative X eccentricity and cantilevers the whole
        ' footing length less half the column.
        Dim d As New Drawing()
        Grid(d)
        d.Plugin.FootingDesignForm.foottype = "IEFOOT^RX^0^"
        d.Run("COLUMN", "5,4")
        Joint(d, 5, 4, 0, "VALLETRO", "TLD^400^100^")
        d.Run("DFOOT", "ALL")
        Dim rec = Drawing.Record(d.Entities().OfType(Of Polyline)().Single(), "VALLETRO")
        Assert.Contains("^ECC^-", rec)
        Dim sp = CSng(d.Plugin.SUBSTR(rec, "SP", "^")), lx = CSng(d.Plugin.SUBSTR(rec, "ELX", "^"))
        Dim ly = CSng(d.Plugin.SUBSTR(rec, "ELY", "^")), dx = CSng(d.Plugin.SUBSTR(rec, "DX", "^"))
        Dim moment = sp * ly * (lx - dx / 2000) ^ 2 / 2
        d.Plugin.pfdespro.memb = "FOOT"
        d.Run("DESPROC", "ALL")
        d.Run("DESPEXEL", "ALL")
        Dim out = Lines(d, "TEST.OUT")
        Assert.Contains("DESIGN OF FOOTING:B2", out)
        Dim reported = out.Single(Function(l) l.StartsWith("MOMENT ALONG X-DIRN.="))
        Assert.Equal(moment, CSng(reported.Substring(21).Replace("KN.M.", "")), 1)
        reported = Lines(d, "TEST.CSV").Single(Function(l) l.StartsWith("""MOMENT ALONG X-DIRN.="""))
        Assert.Equal(moment, CSng(reported.Split(","c)(1)), 1)
    End Sub

    <Fact>
    Public Sub ColumndTakesTheLargestBarsOfEachRangeAndKeepsEveryColumnInStep()
        Dim d As New Drawing()
        Grid(d)
        ' A1 runs above the last range; its lower range holds four designs, the largest first.
        d.Plugin.ActiveColumnForm.Elev2 = 15
        d.Run("COLUMN", "0,0")
        For Each j In {"0,1500,8,16", "3,1500,8,16", "6,1080,6,12", "9,904,8,12", "12,452,4,12", "15,452,4,12"}
            Dim f = j.Split(","c)
            Joint(d, 0, 0, CDbl(f(0)), "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^450^" & f(1) & "^" & f(2) & "^" & f(3) & "^^^8^175^")
        Next
        ' B1 starts above the lower range; A2's joints were left undesigned by DCOLUMN.
        d.Plugin.ActiveColumnForm.Elev1 = 12
        d.Run("COLUMN", "5,0")
        Joint(d, 5, 0, 12, "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^300^904^8^12^^^8^175^")
        Joint(d, 5, 0, 15, "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^300^904^8^12^^^8^175^")
        d.Plugin.ActiveColumnForm.Elev1 = 0
        d.Plugin.ActiveColumnForm.Elev2 = 3
        d.Run("COLUMN", "0,4")
        Joint(d, 0, 4, 0, "VALLETRO", "TLD^1^1^", "ELTAVIO", "")
        Joint(d, 0, 4, 3, "VALLETRO", "TLD^1^1^", "ELTAVIO", "")
        ' B2 has no level in the upper range, but one above it.
        d.Plugin.ActiveColumnForm.Elev2 = 15
        d.Run("COLUMN", "5,4")
        Joint(d, 5, 4, 0, "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^450^1500^8^16^^^8^175^")
        Joint(d, 5, 4, 15, "VALLETRO", "TLD^1^1^", "ELTAVIO", "1^DS3^300^450^1500^8^16^^^8^175^")
        d.Plugin.pfcoldsel.ranges = "0,9,LOWER" & vbCrLf & "9,12,UPPER"
        d.Run("COLDSEL")
        d.Run("COLUMND", "ALL", "20,0")
        Assert.Equal({"4", "2", "A1", "COLUMN^R^300^450^0^", "1^LOWER^", "DS3^300^450^1500^8^16^^^8^175^", "2^UPPER^", "DS3^300^450^452^4^12^^^8^175^",
                      "B1", "COLUMN^R^300^450^0^", "1^LOWER^", ";", "2^UPPER^", "DS3^300^300^904^8^12^^^8^175^",
                      "A2", "COLUMN^R^300^450^0^", "1^LOWER^", ";", ";", ";",
                      "B2", "COLUMN^R^300^450^0^", "1^LOWER^", "DS3^300^450^1500^8^16^^^8^175^", "2^UPPER^", ";"}, Lines(d, "COLD1.TXT"))
    End Sub

    <Fact>
    Public Sub HeavyFootingsEndAtTheDeepestTableDepthAndTheirSidesCoverTheLoad()
        Dim d As New Drawing()
        ' Edge footings of 3000 kN still need bars over 16 mm at 2000 mm; a square one of 8000 kN
        ' is too shallow at 2000 mm. A 14 mm bar, not in the table, gives 16. 489 kN needs a side of 1.64 m, and 596 kN
        ' on a side of 2 m the other of 1.64 m.
        For Each c In {"IEFOOT^LX^0^,3000,12,0", "IEFOOT^BY^0^,3000,12,10", "ISFOOT^^0^,8000,12,20", "ISFOOT^^0^,400,14,30", "IEFOOT^LX^0^,489,12,40", "ISFOOT^^0^,489,12,50", "ICFOOT^LL^0^,489,12,60", "IRFOOT^LX^2^,596,12,70"}
            Dim f = c.Split(","c)
            d.Plugin.FootingDesignForm.foottype = f(0)
            d.Plugin.FootingDesignForm.diamain = CSng(f(2))
            d.Run("COLUMN", f(3) & ",0")
            Joint(d, CDbl(f(3)), 0, 0, "VALLETRO", "TLD^" & f(1) & "^0^")
            d.Run("DFOOT", "W " & f(3) - 1 & ",-1 " & f(3) + 1 & ",1")
        Next
        Dim recs = d.Entities().OfType(Of Polyline)().Select(Function(p) Drawing.Record(p, "VALLETRO")).ToList()
        Dim field = Function(r As String, tag As String) CSng(d.Plugin.SUBSTR(r, tag, "^"))
        Assert.All(recs.Take(3), Sub(r) Assert.Equal(2000.0F, field(r, "DFF")))
        Assert.Equal({20, 20, 16, 16}, recs.Take(4).Select(Function(r) CInt(Math.Max(field(r, "DRX"), field(r, "DRY")))))
        Assert.All(recs.Skip(4), Sub(r) Assert.Equal(1.7F, Math.Min(field(r, "ELX"), field(r, "ELY"))))
    End Sub

End Class
