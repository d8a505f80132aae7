' Reads the frame model saved beside the active drawing as a .STD file, plus two element-force CSV
' exports, and writes per-direction text files of column-end and beam-end forces. It then merges
' those files into combined files. The command makes two passes, one for the X file names and one
' for the Y file names. Each pass parses joint coordinates and member incidences from the STD,
' then pairs CSV rows per member to build joint lines for members whose ends share X and Y, and
' member lines for the rest. A second stage reads the X and Y outputs in step and combines each
' matching pair as the larger magnitude plus 0.3 times the smaller. VB file numbers are reused
' across stages, so each stage closes its files before the same numbers are reopened.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices


Partial Public Class FootingCalculator


    ''' <summary>
    ''' Runs against whichever document is active; output files are opened by bare name, so they
    ''' land in the process's current directory rather than beside the drawing.
    ''' </summary>
    <CommandMethod("STAADWLOUTPUT")>
    Public Sub STAADWLOUTPUT()



        ' Joint and member numbers index these arrays directly, so any number above 5000 raises an
        ' out-of-range exception.
        Dim NODEX(0 To 5000) As Single
        Dim NODEY(0 To 5000) As Single
        Dim NODEZ(0 To 5000) As Single
        Dim MemberLength As Single
        Dim NODEstr(0 To 5000) As String
        Dim Memstr(0 To 5000) As String
        Dim MEMSTART(0 To 5000) As Integer
        Dim MEMEND(0 To 5000) As Integer
        Dim i, l, k, n1, n2, n3, Nodemax, MEMBERMAX, j, APOS, ii, DotPos As Integer
        Dim Fname, Gname, L1, L2, L3, L4, CsvName, ST, sm, TFNAME As String
        ' FM1 and FM2 hold the six force components of a member's near and far CSV rows in stage
        ' one, and are reused as scratch for combined values in stage two.
        Dim FM1(0 To 5) As Single
        Dim FM2(0 To 5) As Single


        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Autodesk.AutoCAD.DatabaseServices.Database = doc.Database


        Gname = doc.Name

        ' A start of -1 searches from the end, so only the last extension is replaced; "Frame.dwg"
        ' becomes "Frame.STD". With no dot, DotPos is 0 and the name is just "STD".
        DotPos = InStrRev(Gname, ".", -1, CompareMethod.Text)
        Fname = Left$(Gname, DotPos) & "STD"

        L1 = ""
        L2 = ""
        CsvName = ""


        Try
        ' Both passes re-read the same STD model; only the CSV and output names change.
        For ii = 1 To 2

            If ii = 1 Then
                L1 = "STAADWLX_MEMB.TXT"
                L2 = "STAADWLX_NODE.TXT"
                CsvName = "STAADWLX.CSV"
            Else
                L1 = "STAADWLY_MEMB.TXT"
                L2 = "STAADWLY_NODE.TXT"
                CsvName = "STAADWLY.CSV"
            End If
            FileOpen(2, L1, Microsoft.VisualBasic.OpenMode.Output)
            FileOpen(3, L2, Microsoft.VisualBasic.OpenMode.Output)
            FileOpen(1, Fname, Microsoft.VisualBasic.OpenMode.Input)



            L4 = ""
            ' The first seven lines are skipped, and the seventh is kept so the check below can
            ' step past it if it is already the JOINT COORDINATES header.
            For k = 1 To 7
                L4 = LineInput(1)
            Next


            '*****JOINT COORDINATES LAST BLOCK EXIT@ LAST*****COORDINATE*****


            If L4 = "JOINT COORDINATES" Then L4 = LineInput(1)

            Do Until L4 = "MEMBER INCIDENCES"
                'index itself ia the node number starting from zero for coordinates
                k = Len(L4) : L4 = Mid(L4, 1, k - 1)
                ' The last character has already been cut off, so "1 0 0 0; 2 5 0 0;" becomes "1 0
                ' 0 0; 2 5 0 0", and any ";" left separates joints.
                APOS = InStr(1, L4, ";", 1)
                If APOS = 0 Then
                    ' The second field goes to NODEX, the third to NODEZ and the fourth, negated,
                    ' to NODEY; "5 2 3 4" gives X=2, Z=3, Y=-4.
                    l = NthField(L4, 1, " ")
                    NODEX(l) = NthField(L4, 2, " ")
                    NODEZ(l) = NthField(L4, 3, " ")
                    NODEY(l) = CSng(NthField(L4, 4, " ")) * -1
                Else
                    j = 1
                    L3 = NthField(L4, j, ";")
                    ' Each ";" piece is one joint; a leading space is trimmed so field 1 is the
                    ' number, and the loop stops once NthField gives an empty piece.
                    Do While L3 <> ""
                        If Mid(L3, 1, 1) = " " Then L3 = Mid(L3, 2)
                        l = NthField(L3, 1, " ")
                        NODEX(l) = NthField(L3, 2, " ")
                        NODEZ(l) = NthField(L3, 3, " ")
                        NODEY(l) = CSng(NthField(L3, 4, " ")) * -1
                        j = j + 1
                        L3 = NthField(L4, j, ";")
                    Loop
                End If

                L4 = LineInput(1)
            Loop

            ' Nodemax takes the last joint number read, so a joint listed earlier with a higher
            ' number falls outside the reset below and the joint output loop.
            Nodemax = l


            'find the member number from member incidence which is highest
            '******************************************************
            For i = 1 To Nodemax
                ' The arrays persist across both passes, so clearing keeps X-pass blocks out of
                ' the Y output.
                NODEstr(i) = ""
            Next i

            If L4 = "MEMBER INCIDENCES" Then L4 = LineInput(1)
            MEMBERMAX = 0

            ' Member lines use the same ";" splitting: member number, start joint, end joint.
            ' Parsing ends at the material block.
            Do Until L4 = "DEFINE MATERIAL START"

                'index itself is the member number
                k = Len(L4) : L4 = Mid(L4, 1, k - 1)
                APOS = InStr(1, L4, ";", 1)
                If APOS = 0 Then
                    i = NthField(L4, 1, " ")
                    MEMSTART(i) = NthField(L4, 2, " ")
                    MEMEND(i) = NthField(L4, 3, " ")
                    MEMBERMAX = MEMBERMAX + 1
                Else
                    j = 1
                    L3 = NthField(L4, j, ";")
                    Do While L3 <> ""
                        If Mid(L3, 1, 1) = " " Then L3 = Mid(L3, 2)
                        i = NthField(L3, 1, " ")
                        MEMSTART(i) = NthField(L3, 2, " ")
                        MEMEND(i) = NthField(L3, 3, " ")
                        MEMBERMAX = MEMBERMAX + 1

                        j = j + 1
                        L3 = NthField(L4, j, ";")
                    Loop
                End If
                L4 = LineInput(1)


            Loop

            ' MEMBERMAX counts the members read, so numbers with gaps still set how many CSV
            ' pairs are read.

            For i = 1 To MEMBERMAX
                Memstr(i) = ""
            Next i

            FileClose(1)

            'Open element forces (CSV) file
            FileOpen(1, CsvName, Microsoft.VisualBasic.OpenMode.Input)
            ' The first CSV line is a header and is discarded.
            L4 = LineInput(1)


            For i = 1 To MEMBERMAX

                ' Each member takes two consecutive rows, near end then far end, with the joint
                ' number in field 3 and six components in fields 4 to 9. Rows are only counted,
                ' not matched to member numbers.
                L4 = LineInput(1) : L2 = LineInput(1)
                n1 = NthField(L4, 1, ",") : n2 = NthField(L4, 3, ",")
                n3 = NthField(L2, 3, ",")

                ' Ends sharing X and Y within tolerance mark a member along the stored Z axis; its
                ' end forces are attached to the joints rather than to the member.
                If ApproximatelyEqual(NODEX(n2), NODEX(n3)) And ApproximatelyEqual(NODEY(n2), NODEY(n3)) Then

                    MemberLength = DIST(NODEX(n2), NODEY(n2), NODEZ(n2), NODEX(n3), NODEY(n3), NODEZ(n3))

                    ' The "number,x,y,z" prefix is written only once per joint and later serves as
                    ' the key for matching X and Y lines.
                    If Nodestr(n2) = vbNullString Or Nodestr(n2) = "" Then Nodestr(n2) = n2 & "," & Format(NODEX(n2), "#0.0##") & "," & Format(NODEY(n2), "#0.0##") & "," & Format(NODEZ(n2), "#0.0##")
                    If Nodestr(n3) = vbNullString Or Nodestr(n3) = "" Then Nodestr(n3) = n3 & "," & Format(NODEX(n3), "#0.0##") & "," & Format(NODEY(n3), "#0.0##") & "," & Format(NODEZ(n3), "#0.0##")

                    For j = 0 To 5
                        FM1(j) = NthField(L4, 4 + j, ",")
                        FM2(j) = NthField(L2, 4 + j, ",")
                    Next


                    ' At the near end, a joint with no block gets "/TLD^axial^DMU^0^M^90^M^" from
                    ' CSV fields 4, 9 and 8. If it already has a DMD block, only the DMU part is
                    ' appended, keeping the DMD's axial value.
                    APOS = InStr(1, Nodestr(n2), "TLD^", CompareMethod.Text)
                    If APOS = 0 Then
                        Nodestr(n2) = Nodestr(n2) & ("/") & ("TLD^") & Format(FM1(0), "#0.00") & ("^DMU^0^") & Format(FM1(5), "#0.00") & ("^90^") & Format(FM1(4), "#0.00") & ("^")
                    Else
                        Nodestr(n2) = Nodestr(n2) & ("DMU^0^") & Format(FM1(5), "#0.00") & ("^90^") & Format(FM1(4), "#0.00") & ("^")
                    End If

                    ' The far end opens a new "/TLD" block tagged DMD. If the upper column was read
                    ' first, the joint's block starts with its DMU, which then follows the DMD.
                    APOS = InStr(1, Nodestr(n3), "DMU^", CompareMethod.Text)
                    If APOS = 0 Then
                        Nodestr(n3) = Nodestr(n3) & ("/") & ("TLD^") & Format(FM2(0), "#0.00") & ("^DMD^0^") & Format(FM2(5), "#0.00") & ("^90^") & Format(FM2(4), "#0.00") & ("^")
                    Else
                        ' Left keeps the prefix through "/", TLD and DMD are inserted, and Mid
                        ' resumes at "DMU^", dropping the old TLD value. This leaves DMD at "^"
                        ' field 3 and DMU at field 8, where stage two reads them.
                        Nodestr(n3) = Left(Nodestr(n3), InStr(1, Nodestr(n3), "/")) & ("TLD^") & Format(FM2(0), "#0.00") & ("^DMD^0^") & Format(FM2(5), "#0.00") & ("^90^") & Format(FM2(4), "#0.00") & ("^") & Mid(Nodestr(n3), APOS)
                    End If

                End If

                ' This uses an exact comparison, unlike the tolerance test above; beams get one
                ' line holding the moment (field 9) and shear (field 5) at both ends.
                If NODEX(n2) <> NODEX(n3) Or NODEY(n2) <> NODEY(n3) Then
                    'SFD + FD
                    For j = 0 To 5
                        FM1(j) = NthField(L4, 4 + j, ",")
                        FM2(j) = NthField(L2, 4 + j, ",")
                    Next

                    L3 = "FMD^" & Format(FM1(5), "#0.00") & "^"
                    L4 = "SFD^" & Format(FM1(1), "#0.00") & "^"

                    L3 = L3 & Format(FM2(5), "#0.00") & "^"
                    L4 = L4 & Format(FM2(1), "#0.00") & "^"


                    Memstr(i) = L3 + L4

                    ' The key is the loop counter plus both ends' coordinates, e.g.
                    ' "3,0.0,0.0,0.0,5.0,0.0,0.0/FMD^12.50^-8.10^SFD^4.00^4.00^".
                    Memstr(i) = i & "," & Format(NODEX(n2), "#0.0##") & "," & Format(NODEY(n2), "#0.0##") & "," & Format(NODEZ(n2), "#0.0##") & "," & Format(NODEX(n3), "#0.0##") & "," & Format(NODEY(n3), "#0.0##") & "," & Format(NODEZ(n3), "#0.0##") & "/" & Memstr(i)
                    Print(2, Memstr(i) & vbLf)

                End If

            Next
            For i = 1 To Nodemax
                ' VB string equality treats Nothing and "" alike, so only joints that received a
                ' column-end block are written.
                If Nodestr(i) <> vbNullString Or Nodestr(i) <> "" Then Print(3, Nodestr(i) & vbLf)
            Next


            FileClose(1)
            'FILE CLOSE IS VERY IMPORTANT TO AVOID DOUBLE COPIES



            FileClose(2)
            'FILE CLOSE IS VERY IMPORTANT TO AVOID DOUBLE COPIES
            FileClose(3)

        Next

        '***************   WL.FORCES FILE
        L1 = "STAADWLX_MEMB.TXT"
        ' Stage two pairs the X outputs (L1, L2) with the Y outputs (Gname, TFNAME).
        L2 = "STAADWLX_NODE.TXT"
        Gname = "STAADWLY_MEMB.TXT"
        TFNAME = "STAADWLY_NODE.TXT"
        Dim wl1, wl2, wl3, wl4, wl5 As String


        FileOpen(5, "STAADWL_MEMB.TXT", Microsoft.VisualBasic.OpenMode.Output)

        FileOpen(1, L1, Microsoft.VisualBasic.OpenMode.Input)
        FileOpen(3, Gname, Microsoft.VisualBasic.OpenMode.Input)

        ' Lines are paired by position, and only the X file's end is tested, so both files need
        ' the same line count. That holds when both CSVs list the same members in the same order.
        Do While EOF(1) = False
            ST = LineInput(1)
            sm = LineInput(3)
            ' Lines without "/" are neither combined nor written.
            APOS = InStr(1, ST, "/", 1)
            If APOS <> 0 Then
                L3 = Mid(ST, 1, APOS - 1)
                k = InStr(1, sm, "/", 0)
                L4 = Mid(sm, 1, k - 1)
                ' If the coordinate keys differ, the X line is written unchanged.
                If L3 = L4 Then


                    wl1 = Mid(ST, APOS + 1) : wl2 = Mid(sm, k + 1)

                    ' This takes the larger magnitude plus 0.3 times the smaller: X 10 and Y -4
                    ' give 10 + 1.2 = 11.20. Fields 2 and 3 are the FMD end values, and fields 5
                    ' and 6 are the SFD values.
                    FM1(0) = NthField(wl1, 2, "^") : FM1(1) = NthField(wl2, 2, "^")
                    If Math.Abs(FM1(0)) >= Math.Abs(FM1(1)) Then
                        FM2(0) = Math.Abs(FM1(0)) + 0.3 * Math.Abs(FM1(1))
                    Else
                        FM2(0) = Math.Abs(FM1(1)) + 0.3 * Math.Abs(FM1(0))
                    End If


                    FM1(0) = NthField(wl1, 3, "^") : FM1(1) = NthField(wl2, 3, "^")
                    If Math.Abs(FM1(0)) >= Math.Abs(FM1(1)) Then
                        FM2(1) = Math.Abs(FM1(0)) + 0.3 * Math.Abs(FM1(1))
                    Else
                        FM2(1) = Math.Abs(FM1(1)) + 0.3 * Math.Abs(FM1(0))
                    End If


                    wl3 = "FMW^" & Format(FM2(0), "#0.00") & "^" & Format(FM2(1), "#0.00") & "^"

                    FM1(0) = NthField(wl1, 5, "^") : FM1(1) = NthField(wl2, 5, "^")
                    If Math.Abs(FM1(0)) >= Math.Abs(FM1(1)) Then
                        FM2(0) = Math.Abs(FM1(0)) + 0.3 * Math.Abs(FM1(1))
                    Else
                        FM2(0) = Math.Abs(FM1(1)) + 0.3 * Math.Abs(FM1(0))
                    End If
                    FM1(0) = NthField(wl1, 6, "^") : FM1(1) = NthField(wl2, 6, "^")
                    If Math.Abs(FM1(0)) >= Math.Abs(FM1(1)) Then
                        FM2(1) = Math.Abs(FM1(0)) + 0.3 * Math.Abs(FM1(1))
                    Else
                        FM2(1) = Math.Abs(FM1(1)) + 0.3 * Math.Abs(FM1(0))
                    End If

                    wl4 = "SFW^" & Format(FM2(0), "#0.00") & "^" & Format(FM2(1), "#0.00") & "^"

                    ' The key is kept, and FMD/SFD are replaced by the combined FMW and SFW pairs.
                    ST = L3 & "/" & wl3 & wl4

                End If

                Print(5, ST & vbLf)

            End If

        Loop

        FileClose(3) : FileClose(1) : FileClose(5)


        FileOpen(6, "STAADWL_NODE.TXT", Microsoft.VisualBasic.OpenMode.Output)


        ' Joints use the same pairing, on file numbers 2 and 4, which stage one closed.
        FileOpen(2, L2, Microsoft.VisualBasic.OpenMode.Input)

        FileOpen(4, TFNAME, Microsoft.VisualBasic.OpenMode.Input)

        Do While EOF(2) = False

            ST = LineInput(2)
            sm = LineInput(4)
            APOS = InStr(1, ST, "/", 1)
            If APOS <> 0 Then
                L3 = Mid(ST, 1, APOS - 1)
                k = InStr(1, sm, "/", 0)
                L4 = Mid(sm, 1, k - 1)
                If L3 = L4 Then


                    wl1 = Mid(ST, APOS + 1) : wl2 = Mid(sm, k + 1)

                    ' Axial takes only the larger magnitude, with no 0.3 share; 50 and -70 give
                    ' 70.00.
                    FM1(2) = NthField(wl1, 2, "^") : FM1(3) = NthField(wl2, 2, "^")
                    If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                        FM2(2) = Math.Abs(FM1(2))
                    Else
                        FM2(2) = Math.Abs(FM1(3))
                    End If


                    wl3 = "AXW^" & Format(FM2(2), "#0.00") & "^"

                    wl4 = "" : wl5 = ""

                    'member end forces for moments

                    If NthField(wl1, 3, "^") = "DMD" Then
                        ' A DMD block holds its two moments at fields 5 and 7; they combine by the
                        ' 0.3 rule into FMD, keeping the 0 and 90 markers.
                        FM1(2) = NthField(wl1, 5, "^")
                        FM1(3) = NthField(wl2, 5, "^")
                        If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                            FM2(2) = Math.Abs(FM1(2)) + 0.3 * Math.Abs(FM1(3))
                        Else
                            FM2(2) = Math.Abs(FM1(3)) + 0.3 * Math.Abs(FM1(2))

                        End If
                        FM1(2) = NthField(wl1, 7, "^")
                        FM1(3) = NthField(wl2, 7, "^")

                        If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                            FM2(3) = Math.Abs(FM1(2)) + 0.3 * Math.Abs(FM1(3))
                        Else
                            FM2(3) = Math.Abs(FM1(3)) + 0.3 * Math.Abs(FM1(2))
                        End If

                        wl4 = "FMD^0^" & Format(FM2(2), "#0.00") & "^90^" & Format(FM2(3), "#0.00") & "^"

                    End If

                    ' A DMU at field 3 means the joint has only the near end of a column, so FMU
                    ' comes from fields 5 and 7.
                    If NthField(wl1, 3, "^") = "DMU" Then
                        FM1(2) = NthField(wl1, 5, "^")
                        FM1(3) = NthField(wl2, 5, "^")
                        If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                            FM2(2) = Math.Abs(FM1(2)) + 0.3 * Math.Abs(FM1(3))
                        Else
                            FM2(2) = Math.Abs(FM1(3)) + 0.3 * Math.Abs(FM1(2))

                        End If
                        FM1(2) = NthField(wl1, 7, "^")
                        FM1(3) = NthField(wl2, 7, "^")

                        If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                            FM2(3) = Math.Abs(FM1(2)) + 0.3 * Math.Abs(FM1(3))
                        Else
                            FM2(3) = Math.Abs(FM1(3)) + 0.3 * Math.Abs(FM1(2))
                        End If

                        wl5 = "FMU^0^" & Format(FM2(2), "#0.00") & "^90^" & Format(FM2(3), "#0.00") & "^"
                    End If

                    ' After a DMD block, the DMU sits at field 8, with its moments at fields 10
                    ' and 12.
                    If NthField(wl1, 8, "^") = "DMU" Then
                        FM1(2) = NthField(wl1, 10, "^")
                        FM1(3) = NthField(wl2, 10, "^")
                        If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                            FM2(2) = Math.Abs(FM1(2)) + 0.3 * Math.Abs(FM1(3))
                        Else
                            FM2(2) = Math.Abs(FM1(3)) + 0.3 * Math.Abs(FM1(2))

                        End If
                        FM1(2) = NthField(wl1, 12, "^")
                        FM1(3) = NthField(wl2, 12, "^")

                        If Math.Abs(FM1(2)) >= Math.Abs(FM1(3)) Then
                            FM2(3) = Math.Abs(FM1(2)) + 0.3 * Math.Abs(FM1(3))
                        Else
                            FM2(3) = Math.Abs(FM1(3)) + 0.3 * Math.Abs(FM1(2))
                        End If

                        wl5 = "FMU^0^" & Format(FM2(2), "#0.00") & "^90^" & Format(FM2(3), "#0.00") & "^"
                    End If
                    ' Unset parts stay empty, so a joint with one column end gets AXW plus only
                    ' FMD or FMU.
                    ST = L3 & "/" & wl3 & wl4 & wl5

                End If

                Print(6, ST & vbLf)
            End If


        Loop

        FileClose(2) : FileClose(4) : FileClose(6)

        MsgBox("WL.FORCES Generated", MsgBoxStyle.OkOnly)
        Finally
            ' With no argument, FileClose closes every open file number, so files are released
            ' whatever stage failed; the exception itself is not caught.
            FileClose()
        End Try


    End Sub
End Class
