' Builds combined earthquake force files from a STAAD model and two seismic force tables. It reads
' joint coordinates and member incidences from the STD file named after the drawing. Then, in an X
' pass and a Y pass, it reads the matching CSV of member end forces and sorts each member by its
' end coordinates into vertical and other members. Vertical members feed per-node records and the
' rest feed per-member lines. A final stage reads the X and Y files line by line in step and
' writes STAADEQ files, combining each value pair as the larger magnitude plus 30 percent of the
' smaller.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Registers the AutoCAD command STAADEQOUTPUT. Every file uses a fixed VB file number from 1
    ''' to 6. The Finally block closes them all, so an exception mid-way leaves no file open but
    ''' still propagates out of the command.
    ''' </summary>
    <CommandMethod("STAADEQOUTPUT")> _
    Public Sub STAADEQOUTPUT()
        ' Coordinate, record and incidence arrays are indexed directly by node or member number,
        ' so those numbers must lie in 0 to 5000. MyNodeZ holds the second STAAD coordinate and
        ' MyNodeY the negated third, so Z is the vertical axis here.
        Dim MyNodeX(5000) As Single
        Dim MyNodeY(5000) As Single
        Dim MyNodeZ(5000) As Single
        Dim MyDist As Single
        Dim MyNodeRec(5000) As String
        Dim MyEqCol(5000) As String
        Dim MyNodI(5000) As Integer
        Dim MyNodJ(5000) As Integer
        ' Six force values are taken from CSV fields 4 to 9 for the start (I) row and the end (J)
        ' row of one member. Index 0 is field 4, index 1 is field 5, and so on.
        Dim MyDatI(5) As Single
        Dim MyDatJ(5) As Single
        Dim ctr, MaxNm, MaxMem, nodctr, nodi, nodj, slen, equpos, commpos, myeqnm As Integer
        Dim aMfi, amfj, amvi, Vfi, Vfj As String
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim flname, stdfname, mestdfname, nodestdfname, eqcsv As String
        Dim comp_pos, p2 As Integer
        flname = doc.Name
        comp_pos = InStrRev(flname, ".", -1, CompareMethod.Text)
        ' Left keeps the last dot, so "model.dwg" becomes "model.STD". Anything after the last
        ' dot is dropped.
        stdfname = Left(flname, comp_pos) & "STD"
        mestdfname = ""
        nodestdfname = ""
        eqcsv = ""
        ' p2 selects the pass. Pass 1 reads the X CSV and writes the X files, and pass 2 does the
        ' same for Y. Each pass rereads the STD file from its start.
        p2 = 1
        Dim tempag, tempag1 As String
        Try
        Do While p2 <= 2
            If p2 = 1 Then
                mestdfname = "STAADEQX_MEMB.TXT"
                nodestdfname = "STAADEQX_NODE.TXT"
                eqcsv = "STAADEQX.CSV"
            End If
            If p2 = 2 Then
                mestdfname = "STAADEQY_MEMB.TXT"
                nodestdfname = "STAADEQY_NODE.TXT"
                eqcsv = "STAADEQY.CSV"
            End If
            ' Output mode replaces any file left by an earlier run. These names carry no folder,
            ' unlike the STD path taken from the document name, so they resolve against the
            ' current directory.
            FileOpen(2, mestdfname, Microsoft.VisualBasic.OpenMode.Output)
            FileOpen(3, nodestdfname, Microsoft.VisualBasic.OpenMode.Output)
            FileOpen(1, stdfname, Microsoft.VisualBasic.OpenMode.Input)
            tempag = ""
            ' The first seven lines are skipped, but the seventh is kept. If it is the JOINT
            ' COORDINATES keyword, it is replaced by the next line; otherwise it is parsed as
            ' joint data.
            For ctr = 1 To 7
                tempag = LineInput(1)
            Next ctr
            If tempag = "JOINT COORDINATES" Then tempag = LineInput(1)
            Do Until tempag = "MEMBER INCIDENCES"
                slen = Len(tempag)
                ' Each data line is expected to end in one terminating character, which is dropped
                ' before parsing. An empty line would give Mid a negative length and raise an
                ' error.
                tempag = Mid(tempag, 1, slen - 1)
                ' A line without semicolons holds one joint as space-separated number and three
                ' coordinates. A line with semicolons holds several joints, each possibly led by
                ' one space.
                commpos = InStr(1, tempag, ";", CompareMethod.Text)
                If commpos = 0 Then
                    nodctr = NthField(tempag, 1, " ")
                    MyNodeX(nodctr) = NthField(tempag, 2, " ")
                    MyNodeZ(nodctr) = NthField(tempag, 3, " ")
                    ' For example, "5 2.0 3.5 1.0" stores node 5 at X 2.0, Z 3.5, Y -1.0.
                    MyNodeY(nodctr) = CSng(NthField(tempag, 4, " ")) * (-1)
                Else
                    equpos = 1
                    tempag1 = NthField(tempag, equpos, ";")
                    ' Fields are read by position until one comes back empty.
                    Do Until tempag1 = ""
                        If Mid(tempag1, 1, 1) = Chr(32) Then tempag1 = Mid(tempag1, 2)
                        nodctr = NthField(tempag1, 1, " ")
                        MyNodeX(nodctr) = NthField(tempag1, 2, " ")
                        MyNodeZ(nodctr) = NthField(tempag1, 3, " ")
                        MyNodeY(nodctr) = CSng(NthField(tempag1, 4, " ")) * (-1)
                        equpos = equpos + 1
                        tempag1 = NthField(tempag, equpos, ";")
                    Loop
                End If
                tempag = LineInput(1)
            Loop
            ' MaxNm is the number of the last joint read, not a count. It bounds the record
            ' clearing and node output loops, so joints numbered above the last listed one are
            ' never written.
            MaxNm = nodctr
            ' MyNodeRec survives from the X pass into the Y pass, and node records are built by
            ' appending. Clearing here keeps X forces out of the Y node file. Only entries 1 to
            ' MaxNm are cleared.
            For ctr = 1 To MaxNm
                MyNodeRec(ctr) = ""
            Next ctr
            If tempag = "MEMBER INCIDENCES" Then tempag = LineInput(1)
            MaxMem = 0
            ' Incidence lines use the same one-or-many layout as joints: member number, start
            ' node, end node.
            Do Until tempag = "DEFINE MATERIAL START"
                slen = Len(tempag)
                tempag = Mid(tempag, 1, slen - 1)
                commpos = InStr(1, tempag, ";", CompareMethod.Text)
                If commpos = 0 Then
                    ctr = NthField(tempag, 1, " ")
                    MyNodI(ctr) = NthField(tempag, 2, " ")
                    MyNodJ(ctr) = NthField(tempag, 3, " ")
                    MaxMem = MaxMem + 1
                Else
                    equpos = 1
                    tempag1 = NthField(tempag, equpos, ";")
                    Do Until tempag1 = ""
                        If Mid(tempag1, 1, 1) = Chr(32) Then tempag1 = Mid(tempag1, 2)
                        ctr = NthField(tempag1, 1, " ")
                        MyNodI(ctr) = NthField(tempag1, 2, " ")
                        MyNodJ(ctr) = NthField(tempag1, 3, " ")
                        MaxMem = MaxMem + 1
                        equpos = equpos + 1
                        tempag1 = NthField(tempag, equpos, ";")
                    Loop
                End If
                tempag = LineInput(1)
            Loop

            ' MaxMem counts the incidence entries read, so member numbers with gaps still set
            ' how many CSV pairs are read.
            For ctr = 1 To MaxMem
                MyEqCol(ctr) = ""
            Next ctr
            FileClose(1)
            ' After one header line, each member takes exactly two consecutive CSV rows, start row
            ' first. Each row has its node number in field 3 and six forces in fields 4 to 9. If
            ' there are fewer than 2 × MaxMem data rows, LineInput raises an end-of-file error.
            FileOpen(1, eqcsv, Microsoft.VisualBasic.OpenMode.Input)
            tempag = LineInput(1)
            For ctr = 1 To MaxMem
                tempag = LineInput(1)
                tempag1 = LineInput(1)
                myeqnm = NthField(tempag, 1, ",")
                nodi = NthField(tempag, 3, ",")
                nodj = NthField(tempag1, 3, ",")
                ' A member whose two end nodes match in X and Y, as judged by ApproximatelyEqual,
                ' is vertical. Its forces go into the node records, keeping field 4 (TLD) and
                ' fields 8 and 9 between fixed "0" and "90" tags.
                If ApproximatelyEqual(MyNodeX(nodi), MyNodeX(nodj)) = True And ApproximatelyEqual(MyNodeY(nodi), MyNodeY(nodj)) = True Then
                    MyDist = DIST(MyNodeX(nodi), MyNodeY(nodi), MyNodeZ(nodi), MyNodeX(nodj), MyNodeY(nodj), MyNodeZ(nodj))
                    ' A node's record starts as "number,x,y,z" when the node first appears on a
                    ' vertical member, with up to three decimals. For example, node 12 at 3.5, -2,
                    ' 0 gives "12,3.5,-2.0,0.0".
                    If MyNodeRec(nodi) Is Nothing Or MyNodeRec(nodi) = "" Then MyNodeRec(nodi) = nodi.ToString & "," & Format(MyNodeX(nodi), "#0.0##") & "," & Format(MyNodeY(nodi), "#0.0##") & "," & Format(MyNodeZ(nodi), "#0.0##")
                    If MyNodeRec(nodj) Is Nothing Or MyNodeRec(nodj) = "" Then MyNodeRec(nodj) = nodj.ToString & "," & Format(MyNodeX(nodj), "#0.0##") & "," & Format(MyNodeY(nodj), "#0.0##") & "," & Format(MyNodeZ(nodj), "#0.0##")
                    MyDatI(0) = NthField(tempag, 4, ",")
                    MyDatI(1) = NthField(tempag, 5, ",")
                    MyDatI(2) = NthField(tempag, 6, ",")
                    MyDatI(3) = NthField(tempag, 7, ",")
                    MyDatI(4) = NthField(tempag, 8, ",")
                    MyDatI(5) = NthField(tempag, 9, ",")
                    MyDatJ(0) = NthField(tempag1, 4, ",")
                    MyDatJ(1) = NthField(tempag1, 5, ",")
                    MyDatJ(2) = NthField(tempag1, 6, ",")
                    MyDatJ(3) = NthField(tempag1, 7, ",")
                    MyDatJ(4) = NthField(tempag1, 8, ",")
                    MyDatJ(5) = NthField(tempag1, 9, ",")
                    ' At the start node the member counts as the column above, tagged DMU. A
                    ' record without TLD gets a new "/TLD^axial^" segment. A record that already
                    ' has one from a column below gets only the DMU block appended, so the node
                    ' keeps the lower column's axial value. A full record looks like
                    ' "12,3.5,-2.0,0.0/TLD^450.00^DMD^0^12.00^90^8.00^DMU^0^10.00^90^6.00^".
                    commpos = InStr(1, MyNodeRec(nodi), "TLD^", CompareMethod.Text)
                    If commpos = 0 Then
                        MyNodeRec(nodi) = MyNodeRec(nodi) & "/" & "TLD^" & Format(MyDatI(0), "#0.00") & "^" & "DMU" & "^0^" & Format(MyDatI(5), "#0.00") & "^" & "90" & "^" & Format(MyDatI(4), "#0.00") & "^"
                    Else
                        MyNodeRec(nodi) = MyNodeRec(nodi) & "DMU^0^" & Format(MyDatI(5), "#0.00") & "^" & "90" & "^" & Format(MyDatI(4), "#0.00") & "^"
                    End If
                    ' The far end opens a new "/TLD" segment marked DMD. If the upper column was
                    ' read first, the node's segment starts with its DMU block, which then follows
                    ' the DMD block as in the layout above.
                    commpos = InStr(1, MyNodeRec(nodj), "DMU^", CompareMethod.Text)
                    If commpos = 0 Then
                        MyNodeRec(nodj) = MyNodeRec(nodj) & "/" & "TLD^" & Format(MyDatJ(0), "#0.00") & "^" & "DMD" & "^0^" & Format(MyDatJ(5), "#0.00") & "^" & "90" & "^" & Format(MyDatJ(4), "#0.00") & "^"
                    Else
                        ' The text up to and including the first "/" is kept. The old TLD value
                        ' before DMU is replaced by this column's value, and the existing DMU
                        ' block is reattached from its start.
                        MyNodeRec(nodj) = Left(MyNodeRec(nodj), InStr(1, MyNodeRec(nodj), "/")) & "TLD^" & Format(MyDatJ(0), "#0.00") & "^" & "DMD" & "^0^" & Format(MyDatJ(5), "#0.00") & "^" & "90" & "^" & Format(MyDatJ(4), "#0.00") & "^" & Mid(MyNodeRec(nodj), commpos)
                    End If
                End If
                ' A member whose end nodes differ in X or Y goes to the member file, keyed by its
                ' end coordinates.
                If MyNodeX(nodi) <> MyNodeX(nodj) Or MyNodeY(nodi) <> MyNodeY(nodj) Then
                    MyDatI(0) = NthField(tempag, 4, ",")
                    MyDatI(1) = NthField(tempag, 5, ",")
                    MyDatI(2) = NthField(tempag, 6, ",")
                    MyDatI(3) = NthField(tempag, 7, ",")
                    MyDatI(4) = NthField(tempag, 8, ",")
                    MyDatI(5) = NthField(tempag, 9, ",")
                    MyDatJ(0) = NthField(tempag1, 4, ",")
                    MyDatJ(1) = NthField(tempag1, 5, ",")
                    MyDatJ(2) = NthField(tempag1, 6, ",")
                    MyDatJ(3) = NthField(tempag1, 7, ",")
                    MyDatJ(4) = NthField(tempag1, 8, ",")
                    MyDatJ(5) = NthField(tempag1, 9, ",")
                    ' FMD takes field 9 at start then at end, and SFD takes field 5 at start then
                    ' at end. This gives, for example, "FMD^12.50^-3.00^SFD^4.00^4.00^".
                    amvi = "FMD" & "^" & Format(MyDatI(5), "#0.00") & "^"
                    aMfi = "SFD" & "^" & Format(MyDatI(1), "#0.00") & "^"
                    amvi = amvi & Format(MyDatJ(5), "#0.00") & "^"
                    aMfi = aMfi & Format(MyDatJ(1), "#0.00") & "^"
                    MyEqCol(ctr) = amvi & aMfi
                    ' The prefix is the loop counter, not the CSV member number, followed by the
                    ' six end coordinates, as in "7,0.0,0.0,3.0,5.0,0.0,3.0/FMD^...". Everything
                    ' before the "/" is what the combining stage compares between the X and Y
                    ' files.
                    MyEqCol(ctr) = ctr.ToString & "," & Format(MyNodeX(nodi), "#0.0##") & "," & Format(MyNodeY(nodi), "#0.0##") & "," & Format(MyNodeZ(nodi), "#0.0##") & "," & Format(MyNodeX(nodj), "#0.0##") & "," & Format(MyNodeY(nodj), "#0.0##") & "," & Format(MyNodeZ(nodj), "#0.0##") & "/" & MyEqCol(ctr)
                    Print(2, MyEqCol(ctr) & vbLf)
                End If

            Next ctr
            For ctr = 1 To MaxNm
                ' Only nodes that some vertical member gave a record are written, in ascending
                ' node order up to MaxNm.
                If MyNodeRec(ctr) <> Nothing Or MyNodeRec(ctr) <> "" Then
                    Print(3, MyNodeRec(ctr) & vbLf)
                End If
            Next ctr
            FileClose(1)
            FileClose(2)
            FileClose(3)
            p2 = p2 + 1
        Loop


        ' The combining stage runs once, after both passes. It pairs line N of the X member file
        ' with line N of the Y file and stops at the end of the X file, so the Y file must be at
        ' least as long.
        Dim mestdfnameX, nodestdfnameX, mestdfnameY, nodestdfnameY, mestdfname1, nodestdfname1 As String
        mestdfnameX = "STAADEQX_MEMB.TXT"
        nodestdfnameX = "STAADEQX_NODE.TXT"
        mestdfnameY = "STAADEQY_MEMB.TXT"
        nodestdfnameY = "STAADEQY_NODE.TXT"
        mestdfname1 = "STAADEQ_MEMB.TXT"
        nodestdfname1 = "STAADEQ_NODE.TXT"
        Dim xval, yval, combstart, combend As Single
        Dim xflex, yflex, myflex, xat As String
        FileOpen(5, mestdfname1, Microsoft.VisualBasic.OpenMode.Output)
        FileOpen(1, mestdfnameX, Microsoft.VisualBasic.OpenMode.Input)
        FileOpen(3, mestdfnameY, Microsoft.VisualBasic.OpenMode.Input)
        Do Until EOF(1) = True

            tempag = LineInput(1)
            tempag1 = LineInput(3)

            commpos = InStr(1, tempag, "/", CompareMethod.Text)

            ' Lines without "/" are not copied. When the prefixes before "/" differ, the X line is
            ' written unchanged.
            If Not commpos = 0 Then

                xflex = Mid(tempag, 1, commpos - 1)
                equpos = InStr(1, tempag1, "/")
                yflex = Mid(tempag1, 1, equpos - 1)
                If xflex = yflex Then
                    myflex = Mid(tempag, commpos + 1)
                    xat = Mid(tempag1, equpos + 1)
                    xval = NthField(myflex, 2, "^")
                    yval = NthField(xat, 2, "^")
                    ' Each pair is combined as the larger magnitude plus 30 percent of the
                    ' smaller, and signs are dropped. X 10 with Y -4 gives 10 + 1.2 = 11.20, and X
                    ' 2 with Y 8 gives 8 + 0.6 = 8.60.
                    If Math.Abs(xval) >= Math.Abs(yval) Then
                        combstart = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                    Else
                        combstart = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                    End If
                    ' combstart holds the start-end value and combend the far-end value. Fields 2 and
                    ' 3 are FMD values, and fields 5 and 6 below are SFD values.
                    xval = NthField(myflex, 3, "^")
                    yval = NthField(xat, 3, "^")
                    If Math.Abs(xval) >= Math.Abs(yval) Then
                        combend = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                    Else
                        combend = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                    End If
                    ' The combined line becomes "prefix/FMQ^start^end^SFQ^start^end^".
                    amvi = "FMQ^" & Format(combstart, "#0.00") & "^" & Format(combend, "#0.00") & "^"
                    xval = NthField(myflex, 5, "^")
                    yval = NthField(xat, 5, "^")
                    If Math.Abs(xval) >= Math.Abs(yval) Then
                        combstart = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                    Else
                        combstart = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                    End If
                    xval = NthField(myflex, 6, "^")
                    yval = NthField(xat, 6, "^")
                    If Math.Abs(xval) >= Math.Abs(yval) Then
                        combend = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                    Else
                        combend = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                    End If
                    amfj = "SFQ^" & Format(combstart, "#0.00") & "^" & Format(combend, "#0.00") & "^"
                    tempag = xflex & "/" & amvi & amfj
                End If
                Print(5, tempag & vbLf)

            End If
        Loop
        FileClose(3)
        FileClose(1)
        FileClose(5)

        ' Node files are paired the same way and stop at the end of the X node file. After the
        ' "/", field 1 is TLD, field 2 the axial value, field 3 the first tag, and fields 5 and 7
        ' its values. When a DMD block is followed by a DMU block, field 8 is DMU with values in
        ' fields 10 and 12.
        FileOpen(6, nodestdfname1, Microsoft.VisualBasic.OpenMode.Output)
        FileOpen(2, nodestdfnameX, Microsoft.VisualBasic.OpenMode.Input)
        FileOpen(4, nodestdfnameY, Microsoft.VisualBasic.OpenMode.Input)
        Do Until EOF(2) = True

            tempag = LineInput(2)
            tempag1 = LineInput(4)

            commpos = InStr(1, tempag, "/", CompareMethod.Text)

            If Not commpos = 0 Then

                xflex = Mid(tempag, 1, commpos - 1)
                equpos = InStr(1, tempag1, "/")
                yflex = Mid(tempag1, 1, equpos - 1)
                If xflex = yflex Then
                    myflex = Mid(tempag, commpos + 1)
                    xat = Mid(tempag1, equpos + 1)
                    xval = NthField(myflex, 2, "^")
                    yval = NthField(xat, 2, "^")
                    ' The axial value takes only the larger magnitude, with no 30 percent share. X
                    ' -50 with Y 30 gives "AXQ^50.00^".
                    If Math.Abs(xval) >= Math.Abs(yval) Then
                        combend = Math.Abs(xval)
                    Else
                        combend = Math.Abs(yval)
                    End If
                    amvi = "AXQ" & "^" & Format(combend, "#0.00") & "^"
                    Vfi = ""
                    Vfj = ""
                    ' A DMD block in field 3 becomes FMD, and a DMU block in field 3 becomes FMU.
                    ' A DMU block in field 8 always follows a DMD block and also becomes FMU. So a
                    ' node line carries at most one FMD and one FMU.
                    If NthField(myflex, 3, "^") = "DMD" Then
                        xval = NthField(myflex, 5, "^")
                        yval = NthField(xat, 5, "^")
                        If Math.Abs(xval) >= Math.Abs(yval) Then
                            combstart = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                        Else
                            combstart = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                        End If
                        xval = NthField(myflex, 7, "^")
                        yval = NthField(xat, 7, "^")
                        If Math.Abs(xval) >= Math.Abs(yval) Then
                            combend = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                        Else
                            combend = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                        End If
                        Vfi = "FMD" & "^" & "0" & "^" & Format(combstart, "#0.00") & "^" & "90" & "^" & Format(combend, "#0.00") & "^"
                    End If
                    If NthField(myflex, 3, "^") = "DMU" Then
                        xval = NthField(myflex, 5, "^")
                        yval = NthField(xat, 5, "^")
                        If Math.Abs(xval) >= Math.Abs(yval) Then
                            combstart = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                        Else
                            combstart = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                        End If
                        xval = NthField(myflex, 7, "^")
                        yval = NthField(xat, 7, "^")
                        If Math.Abs(xval) >= Math.Abs(yval) Then
                            combend = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                        Else
                            combend = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                        End If
                        Vfj = "FMU" & "^" & "0" & "^" & Format(combstart, "#0.00") & "^" & "90" & "^" & Format(combend, "#0.00") & "^"
                    End If
                    If NthField(myflex, 8, "^") = "DMU" Then
                        xval = NthField(myflex, 10, "^")
                        yval = NthField(xat, 10, "^")
                        If Math.Abs(xval) >= Math.Abs(yval) Then
                            combstart = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                        Else
                            combstart = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                        End If
                        xval = NthField(myflex, 12, "^")
                        yval = NthField(xat, 12, "^")
                        If Math.Abs(xval) >= Math.Abs(yval) Then
                            combend = Math.Abs(xval) + (0.3 * Math.Abs(yval))
                        Else
                            combend = Math.Abs(yval) + (0.3 * Math.Abs(xval))
                        End If
                        Vfj = "FMU" & "^" & "0" & "^" & Format(combstart, "#0.00") & "^" & "90" & "^" & Format(combend, "#0.00") & "^"
                    End If
                    ' The result looks like
                    ' "12,3.5,-2.0,0.0/AXQ^50.00^FMD^0^...^90^...^FMU^0^...^90^...^". FMD or FMU
                    ' is left out when the record lacked the matching block.
                    tempag = xflex & "/" & amvi & Vfi & Vfj
                End If
                Print(6, tempag & vbLf)

            End If
        Loop
        FileClose(2)
        FileClose(4)
        FileClose(6)

        ' This message appears only when every stage finishes; an exception skips it.
        MsgBox("EQ.FORCES Generated")
        Finally
            ' FileClose with no arguments closes every file opened with FileOpen, whichever
            ' handles were open when an error occurred.
            FileClose()
        End Try

    End Sub


End Class
