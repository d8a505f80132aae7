' Tests of the beam design jobs: DBEAM, BEAMD (drawing through BEAMD1), and the BEAM part of DESPROC and DESPEXEL.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class BeamDesignTests

    ''' <summary>Four columns and four beams round a two-way slab, a wall on the beam 0,0-5,0 and a
    ''' cantilever 5,0-6.5,0, loaded by BEAMLOAD and analysed by ANALYSE.</summary>
    Private Shared Function Frame() As Drawing
        Dim d As New Drawing()
        For Each p In {"0,0", "5,0", "0,4", "5,4"}
            d.Run("COLUMN", p)
        Next
        For Each ends In {({"0,0", "5,0"}), ({"5,0", "5,4"}), ({"5,4", "0,4"}), ({"0,4", "0,0"})}
            d.Run("BEAM", ends)
        Next
        d.Plugin.ActiveBeamForm.EPS = False
        d.Run("BEAM", "5,0", "6.5,0")
        d.Answer("1")
        d.Run("SLAB", "0,0", "5,0", "5,4", "0,4", "1", "T", "Y", "3")
        d.Run("WALL", "0,0", "5,0")
        d.Run("BEAMLOAD", "ALL")
        d.Run("ANALYSE", "ALL")
        Return d
    End Function

    Private Shared Function Beam(d As Drawing, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Entity
        Return d.Entities().OfType(Of Line)().Single(Function(l) l.Layer = "BEAM" AndAlso
            l.StartPoint.X = x1 AndAlso l.StartPoint.Y = y1 AndAlso l.EndPoint.X = x2 AndAlso l.EndPoint.Y = y2)
    End Function

    ''' <summary>The n-th field after a tag in a record, e.g. FMD's first value.</summary>
    Private Shared Function Field(record As String, tag As String, n As Integer) As Single
        Return CSng(record.Substring(record.IndexOf(tag & "^")).Split("^"c)(n))
    End Function

    <Fact>
    Public Sub BeamCommandsEndQuietlyWhenTheSelectionIsCancelled()
        Dim d As New Drawing()
        d.Run("BEAMD", "ESC")
        d.Run("DBEAM", "ESC")
    End Sub

    <Fact>
    Public Sub DbeamDesignsTheBeamsInItsElevationRange()
        Dim d = Frame()
        d.Plugin.BeamDesignForm.elevmax = 2
        d.Run("DBEAM", "ALL")
        Assert.Null(Drawing.Record(Beam(d, 0, 0, 5, 0), "CADMAX3"))
        ' BEAMD passes over the beams that are not designed.
        d.Run("BEAMD", "ALL", "20,0")
        Assert.DoesNotContain(d.Entities(), Function(e) e.Layer = "BEAMD")
        d.Plugin.BeamDesignForm.elevmax = 3
        d.Run("DBEAM", "ALL")
        Dim span = Beam(d, 0, 0, 5, 0)
        Assert.StartsWith("MX^", Drawing.Record(span, "CADMAX2"))
        Assert.Matches("^SIZE\^230\^450\^T1\^.*C1\^.*T2\^.*C2\^.*TM\^.*CM\^.*ST\^8\^2\^\d+\^$", Drawing.Record(span, "CADMAX3"))
        ' The cantilever, free at its end, is designed at its support only.
        Assert.Matches("^SIZE\^230\^450\^T1\^[\d^]+C1\^[\d^]+ST\^[\d^]+$", Drawing.Record(Beam(d, 5, 0, 6.5, 0), "CADMAX3"))
    End Sub

    <Fact>
    Public Sub BeamdListsTheBeamsAndDrawsTheirSectionsUntilEsc()
        Dim d = Frame()
        d.Run("DBEAM", "ALL")
        d.Run("BEAMD", "ALL", "ESC")
        Assert.DoesNotContain(d.Entities(), Function(e) e.Layer = "BEAMD")
        Dim lines = d.ReadFile("BEAMD.TXT").Split({vbLf}, StringSplitOptions.None)
        Assert.Equal("BEAMD", lines(0))
        Assert.Equal({"0^0^3^", "5^0^3^", "1^100^1^1^2^300^2^300^", Drawing.Record(Beam(d, 0, 0, 5, 0), "CADMAX3")}, lines.Skip(3).Take(4))
        Assert.Equal(3 + 5 * 4 + 1, lines.Length)

        ' A second run finds the file closed; the span gets three sections, the cantilever one.
        d.Run("BEAMD", "ALL", "20,0", "20,-5", "20,-10", "20,-15", "20,-20")
        Dim texts = d.Entities().OfType(Of DBText)().Select(Function(t) t.TextString).ToList()
        Assert.Equal({"START T1 2-16 / C1 2-16", "MID TM 4-16 / CM 2-16", "END T2 2-16 / C2 2-16"}, texts.Where(Function(t) t.Contains(" / ")).Take(3))
        Assert.Equal("START T1 2-16 / C1 2-16", texts.Where(Function(t) t.Contains(" / ")).Last())
        Assert.Equal(13, texts.Where(Function(t) t.Contains(" / ")).Count())
        ' The span's section 0,0-5,0 has one slab: its flange underside lies 100 mm (0.2) down, on one side.
        Assert.Contains(d.Entities().OfType(Of Polyline)(), Function(p) p.Layer = "BEAMD" AndAlso Math.Abs(p.GetPoint2dAt(2).X - 20.38) < 0.001 AndAlso Math.Abs(p.GetPoint2dAt(2).Y + 0.2) < 0.001)
        ' At midspan the tension bars (TM, 4) lie at the bottom and the compression bars (CM, 2) at the top.
        Dim mid = d.Entities().OfType(Of Circle)().Where(Function(c) Math.Abs(c.Center.X - 22.46) < 0.3 AndAlso c.Center.Y > -1).ToList()
        Assert.Equal(2, mid.Where(Function(c) c.Center.Y > -0.45).Count())
        Assert.Equal(4, mid.Where(Function(c) c.Center.Y < -0.45).Count())
        ' Over the start support the tension bars T1 lie at the top.
        Assert.Equal(2, d.Entities().OfType(Of Circle)().Count(Function(c) Math.Abs(c.Center.X - 20) < 0.3 AndAlso c.Center.Y > -0.45 AndAlso c.Center.Y < 0))
        ' The beam 5,0-5,4 runs along Y, so it rests on the 450 mm side of the 300 x 450 columns.
        Assert.EndsWith("^2^450^2^450^", lines(9))
        ' Designing again with the drawn sections in the selection passes over their lines.
        d.Run("DBEAM", "ALL")
    End Sub

    <Fact>
    Public Sub DbeamGivesALongSpanTheDeepestSection()
        ' A 40 m span needs more than 2000 mm (span / 18, or span / 10 with a free end), the deepest
        ' of the table, so it takes 2000 mm, and keeps it though its moment needs over 5 % steel.
        Dim d As New Drawing()
        For Each ends In {"^1^1^", "^0^1^", "^1^0^"}
            Dim x2 As String = "", x3 As String = "", x4 As String = ""
            d.Plugin.DBEAM1(40, "BEAM^230^450" & ends & "0^", "KFL^0^0^FMD^4000^4000^SFD^500^500^FML^2000^2000^SFL^200^200^FMM^20^6000^", "", "", x2, x3, x4)
            Assert.Equal("BEAM^230^2000^", x4)
            Assert.StartsWith("SIZE^230^2000^", x3)
        Next
    End Sub

    <Fact>
    Public Sub StirrupsTakeTheConcreteShearOfTheLastRowAndGrowWithAnyBar()
        ' 3.5 % steel is past the table's last row, 3 %, whose 0.82 N/mm2 (fck 20) the concrete takes:
        ' 0.82 x 230 x 407 = 77 kN of 300 kN.
        Dim d As New Drawing()
        Dim ex, ex2 As String
        d.Plugin.STEEL1(300, 0.035 * 230 * 407, 230, 450, ex, ex2)
        Assert.Equal("300^77^223^", ex)
        ' 16 mm stirrups of two legs would be closer than 100 mm, so they get four, at 175 mm.
        d.Plugin.BeamDesignForm.DIASTR = 16
        d.Plugin.STEEL1(700, 1000, 230, 450, ex, ex2)
        Assert.Equal("16^4^175^", ex2)
    End Sub

    <Fact>
    Public Sub AMainBarNotInTheTableTakesTheNextSizeUp()
        ' 14 mm takes 16 mm (three bars for 500 mm2) and 32 mm the largest, 25 mm (two bars).
        Dim d As New Drawing()
        Dim ex As String = ""
        d.Plugin.BeamDesignForm.DIAMAIN = 14
        d.Plugin.STEEL2(1000, 500, ex)
        Assert.Equal("3^16^0^0^", ex)
        d.Plugin.BeamDesignForm.DIAMAIN = 32
        d.Plugin.STEEL2(1000, 500, ex)
        Assert.Equal("2^25^0^0^", ex)
    End Sub

    <Fact>
    Public Sub ReportsWriteEachBeamsAnalysisAndDesign()
        Dim d = Frame()
        d.Run("DBEAM", "ALL")
        d.Answer("1")
        d.Run("GRIDLINE", "ALL", "-1,-1", "11,6")
        d.Plugin.pfdespro.memb = "BEAM"
        d.Run("DESPROC", "ALL")
        d.Run("DESPEXEL", "ALL")
        Dim text = d.ReadFile("TEST.OUT")
        Assert.Equal(5, text.Split({"ANALYSIS AND DESIGN FOR BEAM:"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("REINFORCEMENT AT MIDS:TM=4#16CM=2#16" & vbLf, text)
        Assert.Contains("REINFORCEMENT AT SUP :T1=2#16C1=2#16" & vbLf, text)
        Dim csv = d.ReadFile("TEST.CSV")
        Assert.Equal(5, csv.Split({"""DESIGN FOR BEAM:"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("REINFORCEMENT AT MIDS:TM=4#16CM=2#16,,," & vbLf, csv)
        Assert.DoesNotContain("WIND", text & csv)
    End Sub

    ''' <summary>Wind forces on the beam that carries a wall (;WLD^ in its record) and seismic forces
    ''' on another reach DBEAM and both reports.</summary>
    <Fact>
    Public Sub WindAndSeismicForcesReachBeamDesignAndReports()
        Dim d = Frame()
        File.WriteAllText(Path.Combine(d.Folder, "STAADWL_MEMB.TXT"), "1,0,0,3,5,0,3/FMW^120.50^3.40^SFW^5.00^60.00^" & vbLf)
        File.WriteAllText(Path.Combine(d.Folder, "STAADEQ_MEMB.TXT"), "3,5,4,3,0,4,3/FMQ^60.00^3.40^SFQ^5.00^6.00^" & vbLf)
        File.WriteAllText(Path.Combine(d.Folder, "STAADWL_NODE.TXT"), "")
        File.WriteAllText(Path.Combine(d.Folder, "STAADEQ_NODE.TXT"), "")
        d.Run("STAADWLIMPORT", "ALL")
        d.Run("STAADEQIMPORT", "ALL")
        d.Run("DBEAM", "ALL")
        Dim walled = Beam(d, 0, 0, 5, 0), quaked = Beam(d, 5, 4, 0, 4)
        Assert.EndsWith(";WL^", Drawing.Record(walled, "VALLETRO"))
        Assert.EndsWith(";EL^", Drawing.Record(quaked, "VALLETRO"))
        ' The support moment is 1.5 (dead + wind), or 1.5 (dead + seismic).
        Assert.Equal(Format(1.5 * (Field(Drawing.Record(walled, "ELTAVIO"), "FMD", 1) + 120.5), "0.00"), Field(Drawing.Record(walled, "CADMAX2"), "MX", 1).ToString("0.00"))
        Assert.Equal(Format(1.5 * (Field(Drawing.Record(quaked, "ELTAVIO"), "FMD", 1) + 60), "0.00"), Field(Drawing.Record(quaked, "CADMAX2"), "MX", 1).ToString("0.00"))

        d.Answer("1")
        d.Run("GRIDLINE", "ALL", "-1,-1", "11,6")
        d.Plugin.pfdespro.memb = "BEAM"
        d.Run("DESPROC", "ALL")
        d.Run("DESPEXEL", "ALL")
        Dim text = d.ReadFile("TEST.OUT")
        Assert.Contains("WIND FORCES:FMW^120.50^3.40^SFW^5.00^60.00^" & vbLf, text)
        Assert.Contains("EQ.  FORCES:FMQ^60.00^3.40^SFQ^5.00^6.00^" & vbLf, text)
        Dim csv = d.ReadFile("TEST.CSV")
        Assert.Contains("""WIND LOAD MOMENT AT SUP1="",120.5,KN.M.," & vbLf & """WIND LOAD MOMENT AT SUP 2="",3.4,KN.M.," & vbLf &
                        """WIND LOAD SHEAR AT SUP 1="",5,KN.," & vbLf & """WIND LOAD SHEAR AT SUP 2="",60,KN.,", csv)
        Assert.Contains("""EQ. LOAD  MOMENT AT SUP1="",60,KN.M.,", csv)
    End Sub

End Class
