' Implements the BEAMLOAD command. It turns a selection of LINE and 3DFACE entities that carry
' VALLETRO extended data into a STAAD input file beside the drawing, then writes the computed beam
' loads back onto the beam lines. A single pass over the selection fills parallel fixed-size
' arrays, numbered from 1, with points and records for each column, beam, slab, wall and facia.
' From these the code builds deduplicated joints, column segments and beams as members, per-beam
' load strings, floor weights per level, and floor and one-way slab ranges, printing each section
' to channel 2 in the order the input file expects. After the file is closed, each matched beam
' line gets its grown record as XData and colour 2, and the one transaction opened before the
' first read is committed only at the end. Option Strict Off lets DBObject and Object values be
' assigned to Line, Face and String without casts.
Option Strict Off
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Beam index i is shared by ptbmx, ptbpx, MERec, MECin, DataStringSlab, DataStr4, TF and TFEx,
    ''' so all of them describe the same beam. Member numbers differ from beam indexes because
    ''' column segments are numbered first, and MECin converts a beam index into its member number.
    ''' </summary>
    <CommandMethod("BEAMLOAD")>
    Public Sub BEAMLOAD()
        ' c receives from GROUPALL the number of lines left in SlbSE. NodeCount starts at zero and
        ' counts joints as they are added.
        Dim c, NodeCount, SR6 As Integer
        Dim Fc1 As String
        Dim LiveLoad, DeadLoad As Single
        Dim fd As String
        ' Works on the active drawing only. Its database supplies the transaction used for every
        ' read and for the final XData writes.
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = acDoc.Database
        fd = acDoc.Name
        ' c1 is the position of the last dot in the full path, and Left keeps that dot.
        ' Example: "D:\jobs\frame.dwg" gives "D:\jobs\frame.STD".
        Dim c1 As Integer = InStrRev(fd, ".", -1, CompareMethod.Text)
        ' If the name has no dot, c1 is 0, Left returns an empty string, and the output goes to a
        ' file named just STD with no folder.
        Dim fname As String = Left(fd, c1) & "STD"
        Dim s As SelectionSet
        Dim r1 As PromptSelectionResult = acDoc.Editor.GetSelection()
        ' A cancelled or empty selection ends the command before the output file is opened or any
        ' transaction is started.
        If r1.Status <> PromptStatus.OK Then Exit Sub
        s = r1.Value
        Dim pt1, pt2 As Point3d
        Dim AcSsObj As DBObject
        Dim limit As Integer = s.Count
        ' VB array bounds are upper bounds, so selObj has limit + 1 slots and only 0 to limit − 1
        ' are filled. The array is kept so that the second pass can revisit the same objects after
        ' the file is written.
        Dim selObj(limit) As SelectedObject
        ' GETEXTDATA fills these for the VALLETRO application. Only data2(1), the caret-separated
        ' record string, is read afterwards.
        Dim data(1), data2(1) As Object
        Dim j, NoOfBeams, NoOfColumns, NoOfSlabs, NoOfWalls, NoOfFacias, m1, m2, m3, m4, m5, NoOfNodes As Integer

        'Arrays
        Dim ptNode(5000), ptbmx(5000), ptbpx(5000), ptcmx(5000), ptcpx(5000) As Point3d
        ' Each slab, wall and facia keeps its four 3DFACE vertices in four arrays that share one
        ' index, in the face's own vertex order.
        Dim SlabX1(5000), SlabX2(5000), SlabX3(5000), SlabX4(5000) As Point3d
        Dim WallX1(5000), WallX2(5000), WallX3(5000), WallX4(5000) As Point3d
        Dim FaciaX1(5000), FaciaX2(5000), FaciaX3(5000), FaciaX4(5000) As Point3d
        ' Records are kept per kind and index: Tmrec for columns, MERec for beams, DataStringSr1
        ' for slabs, DataStringEx for walls and DataStringFc for facias. Strn and SlbSE are the
        ' input and output buffers of every GROUPALL call.
        Dim Tmrec(5000), MERec(5000), DataStringSr1(5000), DataStringEx(5000), DataStringFc(5000), Strn(5000), SlbSE(5000) As String

        NoOfBeams = 0
        NoOfColumns = 0
        NoOfSlabs = 0
        NoOfWalls = 0
        NoOfFacias = 0
        ' One transaction spans the whole command. Objects are opened for read here, and only the
        ' matching beam lines are upgraded to write near the end, so nothing reaches the drawing
        ' until the commit.
        Dim acTrans As Transaction = db.TransactionManager.StartTransaction()
        Dim i As Integer = 0
        Dim k, b11, lvl As Integer
        Dim DataStringSr As String
        Dim b1 As Integer
        Dim NoOfLevels As Integer
        Dim height1() As Single
        Dim SwapHt As Single
        Dim LineStr, PrevLineStr As String
        Dim MEC(), MER(), Tmcol() As Integer
        Dim SR1, NoOfMembers, SR5, SR2, SR7 As Integer
        Dim Tmstring() As String
        Dim ColumnYD, ColumnZD As Single
        Dim LLFactor, BeamWidth, BeamDepth As Single
        Dim MECin() As Integer
        Dim HalveFlag As Integer
        Dim MemLineStr, PrevMemLineStr As String
        Dim FL, F2 As Integer
        Dim DataStringSlab() As String
        Dim Dist1, Dist2, Dist3, Dist4, Dist5, FaciaWidth, FaciaLen1, FaciaLen2, FaciaLoad1, FaciaLoad2 As Single
        Dim DataStr4() As String
        Dim DatastringE, DataStringEx2 As String
        Dim WallLength, WallHt1, WallHt2, WallThk, Wt, LoadStartDist, LoadEndDist, WallLoadStart, WallLoadEnd As Single
        Dim LCF, HCF, WCF, LF, FloorFinish, PartitionLoad, SlabThick, BC, CD, DC As Single
        Dim Load1, Load2, Load3, Load4, WL3, WL4 As Single
        Dim SlabArea() As Single
        Dim LLIncr As Single
        Dim Edge12, Edge23, Edge34, Edge41, SlabType, SlabSec, LoadInfo As String
        Dim TF(), TFEx(), KeptTF, KeptTFEx As String
        Dim EdgeLoad, TrapLoad As String
        Dim BoundaryCode As Integer
        Dim TotArea(), DeadWt(), LiveWt(), FloorWt() As Single
        Dim LevelZ, MemLen, TrapLen, W1, W2 As Single
        Dim TrapStr As String
        Dim FieldNo As Integer
        Dim DLS(), DLSEx() As String
        Dim FloorLoadDL, FloorLoadLL, OneWayLoadDL, OneWayLoadLL As String
        Dim DirSlab, DirBeam As String
        Dim Matched As Boolean
        Dim TowardsMember As String

        ' Only LINE and 3DFACE entities are read. The first ^ field of the VALLETRO record decides
        ' the kind, and anything else is skipped. Counters are incremented before storing, so
        ' arrays are used from index 1 and hold at most 5000 entries.
        For j = 0 To limit - 1
            selObj(j) = s.Item(j)
            Dim objId As ObjectId = selObj(j).ObjectId
            ' DxfName comes from the ObjectId, so the kind is known before opening, and entities
            ' of other types are never opened.
            Select Case objId.ObjectClass.DxfName
                Case "LINE"
                    AcSsObj = acTrans.GetObject(selObj(j).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim Ln As Line = AcSsObj
                    pt1 = Ln.StartPoint
                    pt2 = Ln.EndPoint
                    ' The same record is tested against COLUMN and BEAM. Since only one first
                    ' field can match, each line lands in at most one list.
                    GETEXTDATA(AcSsObj, data, data2, "VALLETRO")
                    If NthField(data2(1), 1, "^") = "COLUMN" Then
                        NoOfColumns = NoOfColumns + 1
                        ' Coordinates pass through Format with three decimals and back through
                        ' CDbl. Ends that differ only beyond the third decimal therefore become
                        ' equal Point3d values before the joint search compares them. Example:
                        ' 3.0004 becomes 3.
                        ptcmx(NoOfColumns) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        ptcpx(NoOfColumns) = New Point3d(CDbl(Format(pt2.X, "#.000")), CDbl(Format(pt2.Y, "#.000")), CDbl(Format(pt2.Z, "#.000")))
                        ' The column's start point is treated as its base and its end point as its
                        ' top. The joint numbering and the support line depend on that drawing
                        ' direction.
                        Tmrec(NoOfColumns) = data2(1)
                    End If
                    If NthField(data2(1), 1, "^") = "BEAM" Then
                        NoOfBeams = NoOfBeams + 1
                        ptbmx(NoOfBeams) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        ptbpx(NoOfBeams) = New Point3d(CDbl(Format(pt2.X, "#.000")), CDbl(Format(pt2.Y, "#.000")), CDbl(Format(pt2.Z, "#.000")))
                        MERec(NoOfBeams) = data2(1)
                    End If
                Case "3DFACE"
                    AcSsObj = acTrans.GetObject(selObj(j).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim Fc As Face = AcSsObj
                    GETEXTDATA(AcSsObj, data, data2, "VALLETRO")
                    If NthField(data2(1), 1, "^") = "SLAB" Then
                        NoOfSlabs = NoOfSlabs + 1
                        ' Vertex order matters. Later code names the edges 1-2, 2-3, 3-4 and 4-1
                        ' and measures the spans LCF, HCF, WCF and LF along them in that order.
                        pt1 = Fc.GetVertexAt(0)
                        SlabX1(NoOfSlabs) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(1)
                        SlabX2(NoOfSlabs) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(2)
                        SlabX3(NoOfSlabs) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(3)
                        SlabX4(NoOfSlabs) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        DataStringSr1(NoOfSlabs) = data2(1)
                    End If
                    If NthField(data2(1), 1, "^") = "WALL" Then
                        NoOfWalls = NoOfWalls + 1
                        pt1 = Fc.GetVertexAt(0)
                        WallX1(NoOfWalls) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(1)
                        WallX2(NoOfWalls) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(2)
                        WallX3(NoOfWalls) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(3)
                        WallX4(NoOfWalls) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        DataStringEx(NoOfWalls) = data2(1)
                    End If
                    If NthField(data2(1), 1, "^") = "FACIA" Then
                        NoOfFacias = NoOfFacias + 1
                        pt1 = Fc.GetVertexAt(0)
                        FaciaX1(NoOfFacias) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(1)
                        FaciaX2(NoOfFacias) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(2)
                        FaciaX3(NoOfFacias) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        pt1 = Fc.GetVertexAt(3)
                        FaciaX4(NoOfFacias) = New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        DataStringFc(NoOfFacias) = data2(1)
                    End If
            End Select
        Next
        m1 = NoOfBeams
        m2 = NoOfColumns
        m3 = NoOfSlabs
        m4 = NoOfWalls
        m5 = NoOfFacias
        For i = 1 To m1
            ' Each beam record is replaced by what NthFieldPrefix returns for field 6, closed with
            ' ';'. Fields 2, 3 and 6 are still read from it later. The facia, wall and slab load
            ' strings are appended after the ';' before the record is written back as XData.
            MERec(i) = NthFieldPrefix(MERec(i), 6, "^") & ";"
        Next

        'Column bases are the supports
        For i = 1 To m2
            ' Column bases are added with no duplicate check, so they take joint numbers 1 to m2
            ' in selection order. That is what lets the support line be a single range.
            NodeCount = NodeCount + 1
            ptNode(NodeCount) = ptcmx(i)
        Next
        DataStringSr = "1 TO " & NodeCount & " PINNED"

        ' Each beam end is added only if no existing joint, including a column base, has the same
        ' point. NodeCount is raised first and lowered again on a match, so a shared end reuses
        ' the old number. Example: with 2 columns, beam A-B then beam B-C gives joints 3, 4 and 5,
        ' with B found as joint 4 the second time.
        For i = 1 To m1
            NodeCount = NodeCount + 1
            ' This branch is reached only when there are no columns and this is the first beam,
            ' since there is nothing yet to compare against.
            If NodeCount = 1 Then
                ptNode(NodeCount) = ptbmx(i)
            Else
                b1 = 0
                For b11 = 1 To (NodeCount - 1)
                    If ptNode(b11) = ptbmx(i) Then
                        b1 = 1
                    End If
                Next
                If b1 = 0 Then
                    ptNode(NodeCount) = ptbmx(i)
                Else
                    NodeCount = NodeCount - 1
                End If
            End If
            NodeCount = NodeCount + 1
            If NodeCount = 1 Then
                ptNode(NodeCount) = ptbpx(i)
            Else
                b1 = 0
                For b11 = 1 To (NodeCount - 1)
                    If ptNode(b11) = ptbpx(i) Then
                        b1 = 1
                    End If
                Next
                If b1 = 0 Then
                    ptNode(NodeCount) = ptbpx(i)
                Else
                    NodeCount = NodeCount - 1
                End If
            End If
        Next
        ' Column tops come last. A top that meets a beam end reuses that beam's joint, and only
        ' tops with no beam at that point get fresh numbers.
        For i = 1 To m2
            NodeCount = NodeCount + 1
            If NodeCount = 1 Then
                ptNode(NodeCount) = ptcpx(i)
            Else
                b1 = 0
                For b11 = 1 To (NodeCount - 1)
                    If ptNode(b11) = ptcpx(i) Then
                        b1 = 1
                    End If
                Next
                If b1 = 0 Then
                    ptNode(NodeCount) = ptcpx(i)
                Else
                    NodeCount = NodeCount - 1
                End If
            End If
        Next
        ' ptNode allows 5000 joints. NoOfNodes is the count used from here on.
        NoOfNodes = NodeCount

        'Floor levels
        height1 = New Single(20) {}
        ' height1 is filled from index 1 and allows 20 levels. Level 1 is always 0, whether or not
        ' any joint lies at Z 0.
        lvl = 1
        height1(lvl) = 0
        For i = 1 To NoOfNodes
            Dim Found As Boolean = False
            For k = 1 To lvl
                ' A Z within ApproximatelyEqual of any stored level counts as that level.
                ' Otherwise it is appended, whether above or below the last one, and sorted
                ' afterwards. Example: joint Z values 0, 6, 3, 6 store 0, 6, 3 and give NoOfLevels
                ' 3.
                If ApproximatelyEqual(ptNode(i).Z, height1(k)) Then
                    Found = True
                    Exit For
                End If
            Next
            If Not Found Then
                If ptNode(i).Z > height1(lvl) Then
                    lvl = lvl + 1
                    height1(lvl) = CSng(ptNode(i).Z)
                ElseIf ptNode(i).Z < height1(lvl) Then
                    lvl = lvl + 1
                    height1(lvl) = CSng(ptNode(i).Z)
                End If
            End If
        Next
        ' NoOfLevels keeps the level count because lvl is reused as a loop counter further on.
        NoOfLevels = lvl
        ' This ascending exchange sort leaves the top level in height1(NoOfLevels), which the floor
        ' weights and the wind height rely on.
        For i = 1 To lvl
            For k = i + 1 To lvl
                If height1(i) > height1(k) Then
                    SwapHt = height1(i)
                    height1(i) = height1(k)
                    height1(k) = SwapHt
                End If
            Next
        Next

        'To Generate Staad Input File
        FileOpen(2, fname, Microsoft.VisualBasic.OpenMode.Output)

        ' Output mode overwrites any existing file of that name. Print adds no line ending, so
        ' every string written carries its own vbLf. The header's date uses the d-MMM-yy pattern.
        Print(2, "STAAD SPACE" & vbLf + "START JOB INFORMATION" + vbLf + "ENGINEER DATE " & Date.Now.ToString("d-MMM-yy") & vbLf + "END JOB INFORMATION" & vbLf)
        Print(2, "INPUT WIDTH 79" & vbLf & "UNIT METER KN" & vbLf + "JOINT COORDINATES" + vbLf)

        ' Joints are written as 'n x z -y;', which turns AutoCAD Z into the STAAD vertical and
        ' AutoCAD Y into negative Z. Example: joint 1 at (2, 5, 3) writes '1 2 3 -5;'. Entries
        ' accumulate until the next one would make the line longer than 79 characters, the
        ' declared INPUT WIDTH. Then the line built so far is printed and the entry starts a new
        ' one.
        LineStr = ""
        For i = 1 To NoOfNodes
            PrevLineStr = LineStr
            If LineStr = "" Then
                LineStr = LineStr & i & " " & ptNode(i).X & " " & ptNode(i).Z & " " & -ptNode(i).Y & ";"
            Else
                LineStr = LineStr & " " & i & " " & ptNode(i).X & " " & ptNode(i).Z & " " & -ptNode(i).Y & ";"
            End If

            If Len(LineStr) > 79 Then
                Print(2, PrevLineStr & vbLf)
                LineStr = i & " " & ptNode(i).X & " " & ptNode(i).Z & " " & -ptNode(i).Y & ";"
            End If

            ' The last joint flushes whatever remains. With no joints at all, nothing is written
            ' under JOINT COORDINATES.
            If i = NoOfNodes And LineStr <> "" Then
                Print(2, LineStr & vbLf)
            End If
        Next

        'To Generate Input Data for Members
        MEC = New Integer(5000) {}
        ' MEC and MER hold the start and end joints of each member, and Tmstring holds its
        ' property text. Tmcol holds the joints of one column stack and allows 100.
        MER = New Integer(5000) {}
        Tmcol = New Integer(100) {}
        Tmstring = New String(5000) {}
        SR1 = 0
        ' Every joint with the same X and Y as a column base is gathered, whatever its Z, so a
        ' column crossing several floors is cut at each beam joint on its line. Each new joint is
        ' sorted into place by swapping it with every earlier entry that is higher, which keeps
        ' Tmcol ascending by Z. Example: stored 3, 6 and new 0 become 0, 6, 3 and then 0, 3, 6.
        For i = 1 To m2
            SR2 = 0
            For k = 1 To NoOfNodes
                If ApproximatelyEqual(ptcmx(i).X, ptNode(k).X) And ApproximatelyEqual(ptcmx(i).Y, ptNode(k).Y) Then
                    SR2 = SR2 + 1
                    Tmcol(SR2) = k
                End If
                If SR2 > 1 Then
                    For SR6 = 1 To (SR2 - 1)
                        If ptNode(Tmcol(SR2)).Z < ptNode(Tmcol(SR6)).Z Then
                            SR7 = Tmcol(SR6)
                            Tmcol(SR6) = Tmcol(SR2)
                            Tmcol(SR2) = SR7
                        End If
                    Next
                End If
            Next
            ' After the sorting loop, SR6 is one past its last bound. That equals SR2 once two or
            ' more joints were found, so SR5 is the number of joints in the stack and SR5 − 1
            ' segments are made. Example: joints at Z 0, 3 and 6 give members 0-3 and 3-6.
            SR5 = SR6
            For SR6 = 1 To SR5 - 1
                SR1 = SR1 + 1
                MEC(SR1) = Tmcol(SR6)
                MER(SR1) = Tmcol(SR6 + 1)
                ' Sizes are in millimetres and divided by 1000. Type R uses fields 3 and 4 for YD
                ' and ZD, and type C uses field 3 for YD only. Every segment of one column gets
                ' the same text. Example: R with 300 and 450 gives ' PRIS YD 0.3 ZD 0.45;'.
                If NthField(Tmrec(i), 2, "^") = "R" Then
                    ColumnYD = CSng(NthField(Tmrec(i), 3, "^")) / 1000
                    ColumnZD = CSng(NthField(Tmrec(i), 4, "^")) / 1000
                    Tmstring(SR1) = " PRIS YD " & ColumnYD & " ZD " & ColumnZD & ";"
                End If
                If NthField(Tmrec(i), 2, "^") = "C" Then
                    ColumnYD = CSng(NthField(Tmrec(i), 3, "^")) / 1000
                    Tmstring(SR1) = " PRIS YD " & ColumnYD & ";"
                End If
            Next
        Next

        ' Beams are numbered after all column segments, and MECin(i) records beam i's member
        ' number for the member-load and TOWARDS output. Example: with 4 column segments, beam 1
        ' becomes member 5.
        MECin = New Integer(5000) {}
        For i = 1 To m1
            SR1 = SR1 + 1
            MECin(i) = SR1
            For k = 1 To NoOfNodes
                ' Both ends were added to ptNode with the same rounding, so the point comparison
                ' finds them. Every joint is checked, and the last match is kept.
                If ptbmx(i) = ptNode(k) Then
                    MEC(SR1) = k
                End If
                If ptbpx(i) = ptNode(k) Then
                    MER(SR1) = k
                End If
            Next
            ' Width is field 2 and depth is field 3, both in millimetres. Depth goes to YD and
            ' width to ZD. Example: 230 by 450 gives ' PRIS YD 0.45 ZD 0.23;'. CInt on field 6
            ' needs a number there, or the conversion throws and the command stops.
            BeamWidth = CSng(NthField(MERec(i), 2, "^")) / 1000
            BeamDepth = CSng(NthField(MERec(i), 3, "^")) / 1000
            HalveFlag = CInt(NthField(MERec(i), 6, "^"))
            If HalveFlag = 1 Then
                LLFactor = 0.5
            End If
            If HalveFlag = 0 Then
                LLFactor = 1
            End If
            Tmstring(SR1) = " PRIS YD " & BeamDepth & " ZD " & BeamWidth & ";"
        Next
        NoOfMembers = SR1

        ' Incidences are wrapped to 79 characters exactly like the joint lines, each entry being
        ' 'member start end;'.
        Print(2, "MEMBER INCIDENCES" & vbLf)
        MemLineStr = ""
        For i = 1 To NoOfMembers
            PrevMemLineStr = MemLineStr
            If MemLineStr = "" Then
                MemLineStr = MemLineStr & i & " " & MEC(i) & " " & MER(i) & ";"
            Else
                MemLineStr = MemLineStr & " " & i & " " & MEC(i) & " " & MER(i) & ";"
            End If

            If Len(MemLineStr) > 79 Then
                Print(2, PrevMemLineStr & vbLf)
                MemLineStr = i & " " & MEC(i) & " " & MER(i) & ";"
            End If

            If i = NoOfMembers And MemLineStr <> "" Then
                Print(2, MemLineStr & vbLf)
            End If
        Next

        ' The material block is fixed text, written unchanged on every run.
        Print(2, "DEFINE MATERIAL START" & vbLf &
        "ISOTROPIC CONCRETE" & vbLf &
        "E 2.17185e+007" & vbLf &
        "POISSON 0.17" & vbLf &
        "DENSITY 23.5616" & vbLf &
        "ALPHA 1e-005" & vbLf &
        "DAMP 0.05" & vbLf &
        "TYPE CONCRETE" & vbLf &
        "STRENGTH FCU 27579" & vbLf &
        "END DEFINE MATERIAL" & vbLf)

        Print(2, "MEMBER PROPERTY" & vbLf)

        ' GROUPALL works on Strn, a copy of the property strings, and leaves c lines in SlbSE. A
        ' line longer than 79 is split at the first space at or after position 70. The part
        ' through that space is printed with '-' as a continuation mark, and the rest is tested
        ' again. Example: 95 characters with a space at 74 print 74 characters plus '-', then 21
        ' characters.
        For i = 1 To NoOfMembers
            Strn(i) = Tmstring(i)
        Next
        GROUPALL(Strn, NoOfMembers, c, SlbSE)
        For i = 1 To c
            Do While Len(SlbSE(i)) > 79
                FL = 70
                F2 = InStr(FL, SlbSE(i), " ", CompareMethod.Text)
                Print(2, Mid(SlbSE(i), 1, F2) & "-" & vbLf)
                SlbSE(i) = Mid(SlbSE(i), F2 + 1)
            Loop
            Print(2, SlbSE(i) & vbLf)
        Next

        ' The supports are the column-base range built earlier, all pinned.
        Print(2, "CONSTANTS" & vbLf & "MATERIAL CONCRETE ALL" & vbLf & "SUPPORTS" & vbLf & DataStringSr & vbLf)

        'Facia loads on beams
        DataStringSlab = New String(1000) {}
        ' A facia belongs to a beam when both its first and second vertices lie on the beam
        ' segment. That is tested by the two distances to the beam ends adding up to the beam
        ' length within 0.001. The lengths of edges 1-4 and 2-3 give the value at each end, and
        ' each end load is width × that length × 25. Example: width 0.1 with lengths 1 and 1.5
        ' gives 2.5 and 3.75.
        For i = 1 To m1
            For k = 1 To m5
                Dist1 = Dist3d(ptbmx(i), ptbpx(i))
                Dist2 = Dist3d(ptbmx(i), FaciaX1(k))
                Dist3 = Dist3d(ptbpx(i), FaciaX1(k))
                Dist4 = Dist3d(ptbmx(i), FaciaX2(k))
                Dist5 = Dist3d(ptbpx(i), FaciaX2(k))

                If Math.Abs(Dist1 - (Dist2 + Dist3)) <= 0.001 And Math.Abs(Dist1 - (Dist4 + Dist5)) <= 0.001 Then
                    FaciaWidth = CSng(NthField(DataStringFc(k), 2, "^"))
                    FaciaLen1 = Dist3d(FaciaX1(k), FaciaX4(k))
                    FaciaLen2 = Dist3d(FaciaX2(k), FaciaX3(k))

                    FaciaLoad1 = FaciaWidth * FaciaLen1 * 25
                    FaciaLoad2 = FaciaWidth * FaciaLen2 * 25
                    ' Each end's load goes with its distance, so when the second vertex is the
                    ' nearer one it starts the TRAP with its own load.
                    If Dist2 >= Dist4 Then FaciaLoad1 = FaciaWidth * FaciaLen2 * 25 : FaciaLoad2 = FaciaWidth * FaciaLen1 * 25

                    ' Loads are written negative, along −GY, and a zero load is written without
                    ' the minus. Positions are written nearer first. Example: with the two
                    ' vertices 1 m and 4 m from the beam start, this writes 'TRAP GY -2.5 -3.75 1
                    ' 4'.
                    If FaciaLoad1 > 0 Then DataStringSlab(i) = "TRAP GY " & "-" & FaciaLoad1
                    If FaciaLoad1 = 0 Then DataStringSlab(i) = "TRAP GY " & FaciaLoad1
                    If FaciaLoad2 = 0 Then DataStringSlab(i) = DataStringSlab(i) & " " & FaciaLoad2
                    If FaciaLoad2 > 0 Then DataStringSlab(i) = DataStringSlab(i) & " " & "-" & FaciaLoad2
                    If Dist2 < Dist4 Then DataStringSlab(i) = DataStringSlab(i) & " " & Dist2 & " " & Dist4
                    If Dist2 >= Dist4 Then DataStringSlab(i) = DataStringSlab(i) & " " & Dist4 & " " & Dist2
                    ' The FLD record keeps the width, then the position and length of the nearer
                    ' vertex, then those of the farther one, each to two decimals. When several
                    ' facias match one beam, DataStringSlab keeps only the last, while MERec
                    ' collects every FLD record.
                    If Dist2 < Dist4 Then
                        Fc1 = "FLD^" & FaciaWidth & "^" & Format(Dist2, "#.00") & "^" & Format(FaciaLen1, "#.00") & "^" & Format(Dist4, "#.00") & "^" & Format(FaciaLen2, "#.00") & "^"
                    End If
                    If Dist2 >= Dist4 Then
                        Fc1 = "FLD^" & FaciaWidth & "^" & Format(Dist4, "#.00") & "^" & Format(FaciaLen2, "#.00") & "^" & Format(Dist2, "#.00") & "^" & Format(FaciaLen1, "#.00") & "^"
                    End If
                    MERec(i) = MERec(i) & Fc1
                End If
            Next
        Next

        'Wall Loads
        DataStr4 = New String(1000) {}
        ' Each wall's base is edge 1-2, and the lengths of edges 1-4 and 2-3 are the values at
        ' either end. DatastringE packs the thickness, 0, the first end value, the base length and
        ' the second end value with carets for WALLOAD to match against each beam.
        For i = 1 To m4
            WallLength = Dist3d(WallX1(i), WallX2(i))
            WallHt1 = Dist3d(WallX1(i), WallX4(i))
            WallHt2 = Dist3d(WallX2(i), WallX3(i))
            WallThk = CSng(NthField(DataStringEx(i), 2, "^"))

            DatastringE = WallThk & "^0^" & Format(WallHt1, "#.00") & "^" & Format(WallLength, "#.00") & "^" & Format(WallHt2, "#.00") & "^"
            For k = 1 To m1
                ' WALLOAD is tried with the wall base in both directions so the beam's drawing
                ' direction does not matter, the second time with the two heights in that order too;
                ' "0" means no match. DataStr4(k) keeps only the last matched wall.
                DataStringEx2 = WALLOAD(ptbmx(k), ptbpx(k), WallX1(i), WallX2(i), DatastringE)
                If DataStringEx2 <> "0" Then
                    ' From WALLOAD's reply, field 2 is multiplied by the values in fields 4 and 6
                    ' and by 20 to give the end loads. Fields 3 and 5 give their positions.
                    ' Example: 0.23 and 3 give 13.8, written as '-13.8' through the #0.0# format.
                    Wt = CSng(NthField(DataStringEx2, 2, "^"))
                    LoadStartDist = CSng(NthField(DataStringEx2, 3, "^"))
                    WallLoadStart = Wt * CSng(NthField(DataStringEx2, 4, "^")) * 20
                    LoadEndDist = CSng(NthField(DataStringEx2, 5, "^"))
                    WallLoadEnd = Wt * CSng(NthField(DataStringEx2, 6, "^")) * 20

                    If WallLoadStart > 0 Then DataStr4(k) = "TRAP GY " & "-" & Format(WallLoadStart, "#0.0#")
                    If WallLoadStart = 0 Then DataStr4(k) = "TRAP GY " & Format(WallLoadStart, "#0.0#")
                    If WallLoadEnd = 0 Then DataStr4(k) = DataStr4(k) & " " & Format(WallLoadEnd, "#0.0#")
                    If WallLoadEnd > 0 Then DataStr4(k) = DataStr4(k) & " " & "-" & Format(WallLoadEnd, "#0.0#")
                    DataStr4(k) = DataStr4(k) & " " & LoadStartDist & " " & LoadEndDist
                    ' The whole WALLOAD reply is appended to the beam's record, so the XData keeps
                    ' every wall that matched.
                    MERec(k) = MERec(k) & DataStringEx2
                End If
                DataStringEx2 = WALLOAD(ptbmx(k), ptbpx(k), WallX2(i), WallX1(i), WallThk & "^0^" & Format(WallHt2, "#.00") & "^" & Format(WallLength, "#.00") & "^" & Format(WallHt1, "#.00") & "^")
                If DataStringEx2 <> "0" Then
                    Wt = CSng(NthField(DataStringEx2, 2, "^"))
                    LoadStartDist = CSng(NthField(DataStringEx2, 3, "^"))
                    WallLoadStart = Wt * CSng(NthField(DataStringEx2, 4, "^")) * 20
                    LoadEndDist = CSng(NthField(DataStringEx2, 5, "^"))
                    WallLoadEnd = Wt * CSng(NthField(DataStringEx2, 6, "^")) * 20

                    If WallLoadStart > 0 Then DataStr4(k) = "TRAP GY " & "-" & Format(WallLoadStart, "#0.0#")
                    If WallLoadStart = 0 Then DataStr4(k) = "TRAP GY " & Format(WallLoadStart, "#0.0#")
                    If WallLoadEnd = 0 Then DataStr4(k) = DataStr4(k) & " " & Format(WallLoadEnd, "#0.0#")
                    If WallLoadEnd > 0 Then DataStr4(k) = DataStr4(k) & " " & "-" & Format(WallLoadEnd, "#0.0#")
                    DataStr4(k) = DataStr4(k) & " " & LoadStartDist & " " & LoadEndDist
                    MERec(k) = MERec(k) & DataStringEx2
                End If
            Next
        Next

        'Slab loads on beams
        SlabArea = New Single(1000) {}
        ' TF and TFEx hold, per beam, the dead and live load strings gathered from all slabs, and
        ' they are read only by the floor-weight step. LLIncr starts at 0.25 and becomes 0.5 once
        ' any T or O slab has a live load above 3. It is never lowered again, so the result
        ' depends on every slab processed.
        TF = New String(1000) {}
        TFEx = New String(1000) {}
        SlabType = ""
        LoadInfo = ""
        LLIncr = 0.25
        For i = 1 To m3
            LCF = Dist3d(SlabX1(i), SlabX2(i))
            HCF = Dist3d(SlabX2(i), SlabX3(i))
            WCF = Dist3d(SlabX3(i), SlabX4(i))
            LF = Dist3d(SlabX4(i), SlabX1(i))
            ' The area is edge 1-2 times edge 2-3, rounded to two decimals, so it treats the face
            ' as a rectangle.
            SlabArea(i) = LCF * HCF
            SlabArea(i) = CSng(Format(SlabArea(i), "#0.00"))
            ' Edges default to "0", meaning no load. A slab whose type is not T, O or C, or a C
            ' slab with BoundaryCode outside 1 to 4, loads no beam.
            Edge12 = "0"
            Edge23 = "0"
            Edge34 = "0"
            Edge41 = "0"

            ' A slab record holds the type in field 3, the live load in 4, the floor finish in 5,
            ' the partition load in 6 and the boundary code in 7. The thickness in millimetres is
            ' field 1 of the record's second ';' part. Example: 150 mm, finish 1, partition 1 and
            ' live 3 give a dead load of 150/1000 × 25 + 2 = 5.75 and LoadInfo '5.75^3.00^150^'.
            If NthField(DataStringSr1(i), 3, "^") = "T" Then
                SlabType = "T"
                LiveLoad = CSng(NthField(DataStringSr1(i), 4, "^"))
                FloorFinish = CSng(NthField(DataStringSr1(i), 5, "^"))
                PartitionLoad = CSng(NthField(DataStringSr1(i), 6, "^"))
                BoundaryCode = CInt(NthField(DataStringSr1(i), 7, "^"))
                SlabSec = NthField(DataStringSr1(i), 2, ";")
                SlabThick = CSng(NthField(SlabSec, 1, "^"))
                DeadLoad = SlabThick / 1000 * 25 + FloorFinish + PartitionLoad
                If LiveLoad > 3 Then
                    LLIncr = 0.5
                End If
                LoadInfo = Format(DeadLoad, "#0.00") & "^" & Format(LiveLoad, "#0.00") & "^" & Format(SlabThick, "####") & "^"

                ' For a T slab, the two edges along the shorter span get code 3 and the other two
                ' get code 4, all built from half the shorter span. Example: LCF 4 and HCF 6 give
                ' Edge12 '3^0^0^2.00^2.00^4.00^0^' and Edge23 '4^0^0^2.00^2.00^4.00^2.00^6.00^0^',
                ' where 4.00 is HCF − LCF/2.
                If LCF <= HCF Then
                    Edge12 = "3^0^0^" & Format((LCF / 2), "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^" & Format(LCF, "#0.00") & "^0^"
                    Edge23 = "4^0^0^" & Format((LCF / 2), "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^" & Format((HCF - LCF / 2), "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^" & Format(HCF, "#0.00") & "^0^"
                    Edge34 = "3^0^0^" & Format((WCF / 2), "#0.00") & "^" & Format((WCF / 2), "#0.00") & "^" & Format(WCF, "#.00") & "^0^"
                    Edge41 = "4^0^0^" & Format((WCF / 2), "#0.00") & "^" & Format((WCF / 2), "#0.00") & "^" & Format((LF - LCF / 2), "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^" & Format(LF, "#0.00") & "^0^"
                Else
                    ' When edge 1-2 is the longer one, the roles swap. Edges 1-2 and 3-4 get code
                    ' 4 and edges 2-3 and 4-1 get code 3, with HCF/2 as the half span.
                    Edge12 = "4^0^0^" & Format((HCF / 2), "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^" & Format((LCF - HCF / 2), "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^" & Format(LCF, "#0.00") & "^0^"
                    Edge23 = "3^0^0^" & Format((HCF / 2), "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^" & Format(HCF, "#0.00") & "^0^"
                    Edge34 = "4^0^0^" & Format((HCF / 2), "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^" & Format((WCF - LF / 2), "#0.00") & "^" & Format((LF / 2), "#0.00") & "^" & Format(WCF, "#0.00") & "^0^"
                    Edge41 = "3^0^0^" & Format((LF / 2), "#0.00") & "^" & Format((LF / 2), "#0.00") & "^" & Format(LF, "#0.00") & "^0^"
                End If
            End If
            If NthField(DataStringSr1(i), 3, "^") = "O" Then
                SlabType = "O"
                LiveLoad = CSng(NthField(DataStringSr1(i), 4, "^"))
                FloorFinish = CSng(NthField(DataStringSr1(i), 5, "^"))
                PartitionLoad = CSng(NthField(DataStringSr1(i), 6, "^"))
                BoundaryCode = CInt(NthField(DataStringSr1(i), 7, "^"))
                SlabSec = NthField(DataStringSr1(i), 2, ";")
                SlabThick = CSng(NthField(SlabSec, 1, "^"))
                DeadLoad = SlabThick / 1000 * 25 + FloorFinish + PartitionLoad
                If LiveLoad > 3 Then
                    LLIncr = 0.5
                End If
                LoadInfo = Format(DeadLoad, "#0.00") & "^" & Format(LiveLoad, "#0.00") & "^" & Format(SlabThick, "####") & "^"

                ' One-way slabs load only one pair of opposite edges, each with half the span
                ' between them. With BoundaryCode up to 2 the longer pair is loaded; above 2 the shorter
                ' pair is. Example: LCF 3, HCF 7 and BoundaryCode 1 give Edge23 "2^0^1.50^7.00^1.50^".
                If LCF <= HCF And BoundaryCode <= 2 Then
                    Edge12 = "0"
                    Edge23 = "2^0^" & Format((LCF / 2), "#0.00") & "^" & Format(HCF, "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^"
                    Edge34 = "0"
                    Edge41 = "2^0^" & Format((LCF / 2), "#0.00") & "^" & Format(LF, "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^"
                End If
                If LCF > HCF And BoundaryCode <= 2 Then
                    Edge12 = "2^0^" & Format((HCF / 2), "#0.00") & "^" & Format(LCF, "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^"
                    Edge23 = "0"
                    Edge34 = "2^0^" & Format((HCF / 2), "#0.00") & "^" & Format(WCF, "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^"
                    Edge41 = "0"
                End If
                If LCF <= HCF And BoundaryCode > 2 Then
                    Edge12 = "2^0^" & Format((HCF / 2), "#0.00") & "^" & Format(LCF, "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^"
                    Edge23 = "0"
                    Edge34 = "2^0^" & Format((HCF / 2), "#0.00") & "^" & Format(WCF, "#0.00") & "^" & Format((HCF / 2), "#0.00") & "^"
                    Edge41 = "0"
                End If
                If LCF > HCF And BoundaryCode > 2 Then
                    Edge12 = "0"
                    Edge23 = "2^0^" & Format((LCF / 2), "#0.00") & "^" & Format(HCF, "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^"
                    Edge34 = "0"
                    Edge41 = "2^0^" & Format((LCF / 2), "#0.00") & "^" & Format(LF, "#0.00") & "^" & Format((LCF / 2), "#0.00") & "^"
                End If
            End If
            If NthField(DataStringSr1(i), 3, "^") = "C" Then
                SlabType = "C"
                LiveLoad = CSng(NthField(DataStringSr1(i), 4, "^"))
                FloorFinish = CSng(NthField(DataStringSr1(i), 5, "^"))
                PartitionLoad = CSng(NthField(DataStringSr1(i), 6, "^"))
                BoundaryCode = CInt(NthField(DataStringSr1(i), 7, "^"))
                BC = CSng(NthField(DataStringSr1(i), 8, "^"))
                CD = CSng(NthField(DataStringSr1(i), 9, "^"))
                DC = CSng(NthField(DataStringSr1(i), 10, "^"))
                SlabSec = NthField(DataStringSr1(i), 2, ";")
                SlabThick = CSng(NthField(SlabSec, 1, "^"))
                DeadLoad = SlabThick / 1000 * 25 + FloorFinish + PartitionLoad
                ' BoundaryCode 1 to 4 picks the single loaded edge: 1-2, 2-3, 3-4 or 4-1. BC × CD × DC
                ' divided by the span named in each branch is added to the line load. Example: 1 ×
                ' 0.9 × 20 over a 3 m span adds 6.
                If BoundaryCode = 1 Then
                    DeadLoad = DeadLoad + BC * CD * DC / HCF
                    LoadInfo = Format(DeadLoad, "#0.00") & "^" & Format(LiveLoad, "#0.00") & "^" & Format(SlabThick, "####") & "^"
                    ' A C slab loads one edge with a code 2 string whose outer values are the full
                    ' span, not half. Example: LCF 4, HCF 1.5 and BoundaryCode 1 give Edge12
                    ' '2^0^1.50^4.00^1.50^'.
                    Edge12 = "2^0^" & Format(HCF, "#0.00") & "^" & Format(LCF, "#0.00") & "^" & Format(HCF, "#0.00") & "^"
                    Edge23 = "0"
                    Edge34 = "0"
                    Edge41 = "0"
                End If
                If BoundaryCode = 2 Then
                    DeadLoad = DeadLoad + BC * CD * DC / LCF
                    LoadInfo = Format(DeadLoad, "#0.00") & "^" & Format(LiveLoad, "#0.00") & "^" & Format(SlabThick, "####") & "^"
                    Edge12 = "0"
                    Edge23 = "2^0^" & Format(LCF, "#0.00") & "^" & Format(HCF, "#0.00") & "^" & Format(LCF, "#0.00") & "^"
                    Edge34 = "0"
                    Edge41 = "0"
                End If
                If BoundaryCode = 3 Then
                    DeadLoad = DeadLoad + BC * CD * DC / HCF
                    LoadInfo = Format(DeadLoad, "#0.00") & "^" & Format(LiveLoad, "#0.00") & "^" & Format(SlabThick, "#0.00") & "^"
                    Edge12 = "0"
                    Edge23 = "0"
                    Edge34 = "2^0^" & Format(HCF, "#0.00") & "^" & Format(WCF, "#0.00") & "^" & Format(HCF, "#.00") & "^"
                    Edge41 = "0"
                End If
                If BoundaryCode = 4 Then
                    DeadLoad = DeadLoad + BC * CD * DC / LCF
                    LoadInfo = Format(DeadLoad, "#0.00") & "^" & Format(LiveLoad, "#0.00") & "^" & Format(SlabThick, "####") & "^"
                    Edge12 = "0"
                    Edge23 = "0"
                    Edge34 = "0"
                    Edge41 = "2^0^" & Format(LCF, "#0.00") & "^" & Format(LF, "#0.00") & "^" & Format(LCF, "#0.00") & "^"
                End If
            End If

            ' Each edge is tried in both vertex orders, so the match does not depend on the beam's
            ' drawing direction. A match sets TF(k) and TFEx(k) to this slab's loads, which are then
            ' added to those of the slabs before it, while MERec(k) collects every matched edge with
            ' the slab's LoadInfo.
            For k = 1 To m1
                KeptTF = TF(k) : KeptTFEx = TFEx(k) : TF(k) = "" : TFEx(k) = ""
                '-- Slab edge 1-2
                If Edge12 <> "0" Then
                    ' SLBLOAD returns '0' when this slab edge does not lie along the beam.
                    ' Otherwise field 2 of its reply selects the branch: 2, 3 or 4. SLABLOAD turns
                    ' the reply into the dead and live strings, which are fields 1 and 2 of its
                    ' own reply.
                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX1(i), SlabX2(i), Edge12)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            ' For a C slab, the dead and live strings are merged into one member
                            ' load. '/' is turned into spaces, fields 3 and 4 of each are added,
                            ' and the positions come from fields 5 and 6 of the dead string.
                            ' Example: dead ends −6 and −6 with live ends −3 and −3 give 'TRAP GY
                            ' -9.0 -9.0' plus the dead positions. Clearing TF and TFEx means the
                            ' slab counts once, through DataStringSlab, which also replaces any
                            ' facia load held there for that beam.
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            ' Every matched edge, whatever its code, appends its SLBLOAD reply and
                            ' the slab's LoadInfo to the beam's record.
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        ' Codes 3 and 4 keep the dead and live strings in TF and TFEx for the
                        ' floor weights only. They never reach the MEMBER LOAD output.
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If

                    ' A match in reversed order overwrites TF(k) and TFEx(k) from the first order,
                    ' although both replies are appended to MERec(k).
                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX2(i), SlabX1(i), Edge12)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If
                End If

                '-- Slab edge 2-3
                If Edge23 <> "0" Then
                    ' Edge 2-3 follows the same handling, with only the vertices and Edge23
                    ' changed.
                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX2(i), SlabX3(i), Edge23)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If

                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX3(i), SlabX2(i), Edge23)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If
                End If

                '-- Slab edge 3-4
                If Edge34 <> "0" Then
                    ' Edge 3-4 follows the same handling, with only the vertices and Edge34
                    ' changed.
                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX3(i), SlabX4(i), Edge34)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If

                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX4(i), SlabX3(i), Edge34)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If
                End If

                '-- Slab edge 4-1
                If Edge41 <> "0" Then
                    ' Edge 4-1 is tried from vertex 4 to vertex 1 first, then the other way.
                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX4(i), SlabX1(i), Edge41)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If

                    EdgeLoad = SLBLOAD(ptbmx(k), ptbpx(k), SlabX1(i), SlabX4(i), Edge41)
                    If EdgeLoad <> "0" Then
                        If CInt(NthField(EdgeLoad, 2, "^")) = 2 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            If SlabType = "C" Then
                                TF(k) = Replace(TF(k), "/", " ")
                                TFEx(k) = Replace(TFEx(k), "/", " ")
                                Load1 = CSng(NthField(TF(k), 3, " "))
                                Load2 = CSng(NthField(TFEx(k), 3, " "))
                                Load3 = CSng(NthField(TF(k), 4, " "))
                                Load4 = CSng(NthField(TFEx(k), 4, " "))
                                WL3 = CSng(NthField(TF(k), 5, " "))
                                WL4 = CSng(NthField(TF(k), 6, " "))
                                DataStringSlab(k) = "TRAP GY " & Format((Load1 + Load2), "#0.0#") & " " & Format((Load3 + Load4), "#0.0#") & " " & WL3 & " " & WL4
                                TF(k) = ""
                                TFEx(k) = ""
                            End If
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 3 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                        If CInt(NthField(EdgeLoad, 2, "^")) = 4 Then
                            TrapLoad = SLABLOAD(EdgeLoad, DeadLoad, LiveLoad)
                            TF(k) = NthField(TrapLoad, 1, "^")
                            TFEx(k) = NthField(TrapLoad, 2, "^")
                            MERec(k) = MERec(k) & EdgeLoad & LoadInfo
                        End If
                    End If
                End If
                TF(k) = KeptTF & TF(k) : TFEx(k) = KeptTFEx & TFEx(k)
            Next
        Next

        'Floor weights for the seismic load
        TotArea = New Single(20) {}
        ' Floor weights are built per level from the top down. Only slabs of a type other than C
        ' whose four vertices all lie at the level add to TotArea. A level with no such area keeps
        ' FloorWt at 0 and is left out of the output.
        DeadWt = New Single(20) {}
        LiveWt = New Single(20) {}
        FloorWt = New Single(20) {}
        For lvl = NoOfLevels To 1 Step -1
            LevelZ = height1(lvl)
            TotArea(lvl) = 0
            DeadWt(lvl) = 0
            LiveWt(lvl) = 0
            For i = 1 To m3
                If ApproximatelyEqual(SlabX1(i).Z, LevelZ) And ApproximatelyEqual(SlabX2(i).Z, LevelZ) And ApproximatelyEqual(SlabX3(i).Z, LevelZ) And ApproximatelyEqual(SlabX4(i).Z, LevelZ) Then
                    If NthField(DataStringSr1(i), 3, "^") <> "C" Then
                        TotArea(lvl) = TotArea(lvl) + SlabArea(i)
                    End If
                End If
            Next
            If TotArea(lvl) > 0 Then
                ' Only beams with both ends at the level count. Each adds its self weight, length
                ' × width × depth × 25, and then, for each load string, the average of the two end
                ' loads times the loaded length. Example: a 5 m beam 0.23 by 0.45 adds about
                ' 12.94, and 'TRAP GY -10 -10 0 5' adds 50.
                For i = 1 To m1
                    If ApproximatelyEqual(ptbmx(i).Z, LevelZ) And ApproximatelyEqual(ptbpx(i).Z, LevelZ) Then
                        BeamWidth = CSng(NthField(MERec(i), 2, "^")) / 1000
                        BeamDepth = CSng(NthField(MERec(i), 3, "^")) / 1000
                        MemLen = Dist3d(ptbmx(i), ptbpx(i))
                        MemLen = CSng(Format(MemLen, "#.000"))
                        DeadWt(lvl) = DeadWt(lvl) + MemLen * BeamWidth * BeamDepth * 25
                        ' In VB, Nothing compares equal to an empty string, so this test is true
                        ' exactly when the string has text.
                        If DataStringSlab(i) <> Nothing Or DataStringSlab(i) <> "" Then
                            W1 = CSng(NthField(DataStringSlab(i), 3, " "))
                            W2 = CSng(NthField(DataStringSlab(i), 4, " "))
                            TrapLen = CSng(NthField(DataStringSlab(i), 6, " ")) - CSng(NthField(DataStringSlab(i), 5, " "))
                            DeadWt(lvl) = DeadWt(lvl) + (Math.Abs(W1) + Math.Abs(W2)) / 2 * TrapLen
                        End If
                        If DataStr4(i) <> Nothing Or DataStr4(i) <> "" Then
                            W1 = CSng(NthField(DataStr4(i), 3, " "))
                            W2 = CSng(NthField(DataStr4(i), 4, " "))
                            TrapLen = CSng(NthField(DataStr4(i), 6, " ")) - CSng(NthField(DataStr4(i), 5, " "))
                            DeadWt(lvl) = DeadWt(lvl) + (Math.Abs(W1) + Math.Abs(W2)) / 2 * TrapLen
                        End If
                        If TF(i) <> Nothing Or TF(i) <> "" Then
                            FieldNo = 1
                            ' TF may hold several load strings separated by '/', and the loop
                            ' stops at the first empty field. Fields 3 and 4 are the end loads,
                            ' and 5 and 6 are the start and end positions.
                            Do While NthField(TF(i), FieldNo, "/") <> ""
                                TrapStr = NthField(TF(i), FieldNo, "/")
                                W1 = CSng(NthField(TrapStr, 3, " "))
                                W2 = CSng(NthField(TrapStr, 4, " "))
                                TrapLen = CSng(NthField(TrapStr, 6, " ")) - CSng(NthField(TrapStr, 5, " "))
                                DeadWt(lvl) = DeadWt(lvl) + (Math.Abs(W1) + Math.Abs(W2)) / 2 * TrapLen
                                FieldNo = FieldNo + 1
                            Loop
                        End If
                        If TFEx(i) <> Nothing Or TFEx(i) <> "" Then
                            FieldNo = 1
                            Do While NthField(TFEx(i), FieldNo, "/") <> ""
                                TrapStr = NthField(TFEx(i), FieldNo, "/")
                                W1 = CSng(NthField(TrapStr, 3, " "))
                                W2 = CSng(NthField(TrapStr, 4, " "))
                                TrapLen = CSng(NthField(TrapStr, 6, " ")) - CSng(NthField(TrapStr, 5, " "))
                                ' Live strings go to LiveWt, which only the lower levels use.
                                LiveWt(lvl) = LiveWt(lvl) + (Math.Abs(W1) + Math.Abs(W2)) / 2 * TrapLen
                                FieldNo = FieldNo + 1
                            Loop
                        End If
                    End If
                Next
                ' The top level takes dead weight only, and lower levels add LiveWt × LLIncr.
                ' Example: DeadWt 800, LiveWt 200 and LLIncr 0.25 give 850.
                If lvl = NoOfLevels Then FloorWt(lvl) = DeadWt(lvl)
                If lvl < NoOfLevels Then FloorWt(lvl) = DeadWt(lvl) + LiveWt(lvl) * LLIncr
            End If
        Next

        'Floor load
        Print(2, "DEFINE 1893 LOAD" & vbLf)
        ' The seismic definition writes one FLOAD per level that has weight, spread over that
        ' level's slab area, top level first. Example: 850 over 100 m² writes FLOAD 8.50, with the
        ' level's height as both ends of YRANGE.
        Print(2, "ZONE 0.10 RF 5 I 1 SS 1 ST 1 DT 1.5 DF 0.05" & vbLf)
        Print(2, "FLOOR WEIGHT" & vbLf)
        For lvl = NoOfLevels To 1 Step -1
            If FloorWt(lvl) > 0 Then
                Print(2, "YRANGE " & height1(lvl) & " " & height1(lvl) & " FLOAD " & Format(FloorWt(lvl) / TotArea(lvl), "#0.00") & vbLf)
            End If
        Next
        Print(2, "DEFINE WIND LOAD" & vbLf)
        Print(2, "TYPE 1 WIND 1" & vbLf)
        Print(2, "INT 0.63 0.63 0.72 HEIG 1.5 10 15" & vbLf)
        ' Cases 3 and 4 apply the seismic definition along X and Z. Case 1 follows with self
        ' weight and the member loads, and cases 2, 5 and 6 come after it.
        Print(2, "LOAD 3 LOADTYPE Seismic" & " " & " TITLE EQX" & vbLf & "1893 LOAD X 1" & vbLf & "LOAD 4 LOADTYPE Seismic" & " " & " TITLE EQY" & vbLf & "1893 LOAD Z 1" & vbLf)
        Print(2, "LOAD 1 LOADTYPE Dead" & " " & " TITLE DL" & vbLf)
        Print(2, "SELFWEIGHT Y -1 LIST ALL" & vbLf)
        Print(2, "MEMBER LOAD" & vbLf)

        ' Member loads are moved from beam index to member number through MECin before grouping,
        ' so column members keep empty entries. Example: with 4 column segments, DataStringSlab(1)
        ' becomes DLS(5). Only facia loads and merged C slab loads are held in DataStringSlab.
        DLS = New String(1000) {}
        For i = 1 To m1
            DLS(MECin(i)) = DataStringSlab(i)
        Next
        For i = 1 To NoOfMembers
            Strn(i) = DLS(i)
        Next
        GROUPALL(Strn, NoOfMembers, c, SlbSE)
        For i = 1 To c
            ' This uses the same 79-character wrapping as the property block.
            Do While Len(SlbSE(i)) > 79
                FL = 70
                F2 = InStr(FL, SlbSE(i), " ", CompareMethod.Text)
                Print(2, Mid(SlbSE(i), 1, F2) & "-" & vbLf)
                SlbSE(i) = Mid(SlbSE(i), F2 + 1)
            Loop
            Print(2, SlbSE(i) & vbLf)
        Next

        ' Wall loads go through the same mapping and grouping and form a second block under MEMBER
        ' LOAD, still in case 1.
        DLSEx = New String(1000) {}
        For i = 1 To m1
            DLSEx(MECin(i)) = DataStr4(i)
        Next
        For i = 1 To NoOfMembers
            Strn(i) = DLSEx(i)
        Next
        c = 0
        GROUPALL(Strn, NoOfMembers, c, SlbSE)
        For i = 1 To c
            Do While Len(SlbSE(i)) > 79
                FL = 70
                F2 = InStr(FL, SlbSE(i), " ", CompareMethod.Text)
                Print(2, Mid(SlbSE(i), 1, F2) & "-" & vbLf)
                SlbSE(i) = Mid(SlbSE(i), F2 + 1)
            Loop
            Print(2, SlbSE(i) & vbLf)
        Next

        FloorLoadDL = ""
        FloorLoadLL = ""
        ' FLOOR LOAD lines are gathered for T slabs only, in slab order, with the header added
        ' once before the first line.
        For i = 1 To m3
            LCF = Dist3d(SlabX1(i), SlabX2(i))
            HCF = Dist3d(SlabX2(i), SlabX3(i))
            WCF = Dist3d(SlabX3(i), SlabX4(i))
            LF = Dist3d(SlabX4(i), SlabX1(i))
            If NthField(DataStringSr1(i), 3, "^") = "T" Then
                SlabType = "T"
                LiveLoad = CSng(NthField(DataStringSr1(i), 4, "^"))
                FloorFinish = CSng(NthField(DataStringSr1(i), 5, "^"))
                PartitionLoad = CSng(NthField(DataStringSr1(i), 6, "^"))
                BoundaryCode = CInt(NthField(DataStringSr1(i), 7, "^"))
                SlabSec = NthField(DataStringSr1(i), 2, ";")
                SlabThick = CSng(NthField(SlabSec, 1, "^"))
                DeadLoad = SlabThick / 1000 * 25 + FloorFinish + PartitionLoad
                If FloorLoadDL = "" Then
                    ' FLOOR LOAD ranges use the same axis mapping as the joints. The Y range comes
                    ' from the Z of vertices 1 and 2, the X range from their X, and the Z range
                    ' from −Y of vertices 3 and 1. That Z range runs low to high only when vertex
                    ' 3 has the greater AutoCAD Y. Dead uses DeadLoad, and live uses field 4.
                    FloorLoadDL = "FLOOR LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " FLOAD -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                    FloorLoadLL = "FLOOR LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " FLOAD -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                Else
                    FloorLoadDL = FloorLoadDL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " FLOAD -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                    FloorLoadLL = FloorLoadLL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " FLOAD -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                End If
            End If
        Next

        OneWayLoadDL = ""
        OneWayLoadLL = ""
        For i = 1 To m3
            LCF = Dist3d(SlabX1(i), SlabX2(i))
            HCF = Dist3d(SlabX2(i), SlabX3(i))
            WCF = Dist3d(SlabX3(i), SlabX4(i))
            LF = Dist3d(SlabX4(i), SlabX1(i))
            If NthField(DataStringSr1(i), 3, "^") = "O" Then
                SlabType = "O"
                LiveLoad = CSng(NthField(DataStringSr1(i), 4, "^"))
                FloorFinish = CSng(NthField(DataStringSr1(i), 5, "^"))
                PartitionLoad = CSng(NthField(DataStringSr1(i), 6, "^"))
                BoundaryCode = CInt(NthField(DataStringSr1(i), 7, "^"))
                SlabSec = NthField(DataStringSr1(i), 2, ";")
                SlabThick = CSng(NthField(SlabSec, 1, "^"))
                DeadLoad = SlabThick / 1000 * 25 + FloorFinish + PartitionLoad

                ' A BoundaryCode of 2 or less writes a plain ONEWAY range, built by the same range
                ' rule as FLOOR LOAD.
                If BoundaryCode <= 2 Then
                    If OneWayLoadDL = "" Then
                        OneWayLoadDL = "ONEWAY LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                        OneWayLoadLL = "ONEWAY LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                    Else
                        OneWayLoadDL = OneWayLoadDL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                        OneWayLoadLL = OneWayLoadLL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY"
                    End If
                End If
                ' With BoundaryCode above 2, the load is directed TOWARDS the member number of the first
                ' beam that lies along the slab's shorter edge, drawn either way, within the edge or
                ' over it, as PMATCH tells. The shorter edge is 1-2 when LCF < HCF, otherwise 2-3.
                ' A slab with no such beam is written without TOWARDS, as with fewer points.
                If BoundaryCode > 2 Then
                    If LCF < HCF Then
                        DirSlab = DCOSINE(SlabX1(i), SlabX2(i))
                        For k = 1 To m1
                            DirBeam = DCOSINE(ptbmx(k), ptbpx(k))
                            ' Directions are compared as the text DCOSINE returns, so the slab
                            ' edge and the beam must give identical strings in one of the two
                            ' orders.
                            If DirSlab = DirBeam Or DirSlab = DCOSINE(ptbpx(k), ptbmx(k)) Then
                                Matched = PMATCH(ptbmx(k), ptbpx(k), SlabX1(i), SlabX2(i)) Or PMATCH(SlabX1(i), SlabX2(i), ptbmx(k), ptbpx(k))
                                If Matched Then Exit For
                            End If
                        Next
                        ' A loop left by Exit For keeps k at the matched beam. A loop that runs
                        ' out leaves k at m1 + 1, which gives no TOWARDS. Example: a match on beam
                        ' 2 with 4 column segments writes ' TOWARDS 6'.
                        TowardsMember = If(k <= m1, " TOWARDS " & MECin(k), "")

                        If OneWayLoadDL = "" Then
                            OneWayLoadDL = "ONEWAY LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                            OneWayLoadLL = "ONEWAY LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                        Else
                            OneWayLoadDL = OneWayLoadDL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                            OneWayLoadLL = OneWayLoadLL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                        End If
                    Else
                        DirSlab = DCOSINE(SlabX2(i), SlabX3(i))
                        For k = 1 To m1
                            DirBeam = DCOSINE(ptbmx(k), ptbpx(k))
                            If DirSlab = DirBeam Or DirSlab = DCOSINE(ptbpx(k), ptbmx(k)) Then
                                Matched = PMATCH(ptbmx(k), ptbpx(k), SlabX2(i), SlabX3(i)) Or PMATCH(SlabX2(i), SlabX3(i), ptbmx(k), ptbpx(k))
                                If Matched Then Exit For
                            End If
                        Next
                        TowardsMember = If(k <= m1, " TOWARDS " & MECin(k), "")
                        If OneWayLoadDL = "" Then
                            OneWayLoadDL = "ONEWAY LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                            OneWayLoadLL = "ONEWAY LOAD" & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                        Else
                            OneWayLoadDL = OneWayLoadDL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & DeadLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                            OneWayLoadLL = OneWayLoadLL & vbLf & "YRANGE " & SlabX1(i).Z & " " & SlabX2(i).Z & " ONE -" & LiveLoad & " XRA " & SlabX1(i).X & " " & SlabX2(i).X & " ZRA " & -SlabX3(i).Y & " " & -SlabX1(i).Y & " GY" & TowardsMember
                        End If
                    End If
                End If
            End If
        Next

        ' Case 1 ends with the FLOOR LOAD and ONEWAY LOAD blocks, each written only if some slab
        ' produced it.
        If FloorLoadDL <> "" Then Print(2, FloorLoadDL & vbLf)
        If OneWayLoadDL <> "" Then Print(2, OneWayLoadDL & vbLf)

        ' Case 2 holds only the FLOOR and ONEWAY blocks built with live loads. The live part of C
        ' slabs is already inside the case 1 member loads.
        Print(2, "LOAD 2 LOADTYPE Live" & " " & "REDUCIBLE" & " " & "TITLE LL" & vbLf)
        If FloorLoadLL <> "" Then Print(2, FloorLoadLL & vbLf)
        If OneWayLoadLL <> "" Then Print(2, OneWayLoadLL & vbLf)
        ' Wind acts from 1.5 up to the top level, height1(NoOfLevels).
        Print(2, "LOAD 5 LOADTYPE Wind" & " " & " " & "TITLE WINDX" & vbLf & "WIND LOAD X 1 TYPE 1 YR 1.5" & " " & height1(NoOfLevels) & vbLf)
        Print(2, "LOAD 6 LOADTYPE Wind" & " " & " " & "TITLE WINDY" & vbLf & "WIND LOAD Z 1 TYPE 1 YR 1.5" & " " & height1(NoOfLevels) & vbLf)
        ' Case 7 adds cases 1 and 2 at factor 1.0 each, and the analysis and finish commands end
        ' the file.
        Print(2, "LOAD COMB 7 DL+LL" & vbLf & "1 1.0 2 1.0" & vbLf & "PERFORM ANALYSIS" & vbLf & "FINISH" & vbLf)
        ' The file is closed before the XData pass, so it is complete even while the transaction
        ' is still open.
        FileClose(2)

        'Store the loads on the beams
        For j = 0 To limit - 1
            Dim objId As ObjectId = selObj(j).ObjectId
            Select Case objId.ObjectClass.DxfName
                Case "LINE"
                    AcSsObj = acTrans.GetObject(selObj(j).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim Ln As Line = AcSsObj
                    pt1 = Ln.StartPoint
                    pt2 = Ln.EndPoint
                    ' Beam lines are read again from the saved selection. Their points go through
                    ' the same three-decimal rounding so that they equal the stored ends.
                    GETEXTDATA(AcSsObj, data, data2, "VALLETRO")

                    If NthField(data2(1), 1, "^") = "BEAM" Then
                        Dim pt12 As New Point3d(CDbl(Format(pt1.X, "#.000")), CDbl(Format(pt1.Y, "#.000")), CDbl(Format(pt1.Z, "#.000")))
                        Dim pt22 As New Point3d(CDbl(Format(pt2.X, "#.000")), CDbl(Format(pt2.Y, "#.000")), CDbl(Format(pt2.Z, "#.000")))

                        ' A match needs both ends in the same order as stored in the first pass.
                        ' Every stored beam is checked, without stopping at the first match.
                        For i = 1 To m1
                            If ptbmx(i) = pt12 And ptbpx(i) = pt22 Then
                                ' The line was opened for read and is upgraded for write only when
                                ' a matching beam is found. Assigning XData replaces the VALLETRO
                                ' record with the full beam record plus loads, and colour index 2
                                ' (yellow) shows which beams were updated.
                                AcSsObj.UpgradeOpen()
                                Dim recb As New ResultBuffer()
                                recb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                recb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, MERec(i)))
                                AcSsObj.XData = recb
                                Ln.ColorIndex = 2
                            End If
                        Next
                    End If
            End Select
        Next

        ' Until this commit, none of the new XData or colours are saved to the drawing.
        acTrans.Commit()
        s.Dispose()
    End Sub

End Class
