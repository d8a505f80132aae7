' Adds an AutoCAD command that turns a STAAD model and two force tables into text files for
' footing work. It reads joint coordinates and member incidences from the .STD file next to the
' active drawing. It then walks the members in step with STAAD_DL_LL.CSV, four rows per member,
' and STAADDLLLMM.CSV, two rows per member. Members whose two end nodes share X and Y become
' caret-delimited load blocks on their nodes, printed at the end to STAADOUT_NODE.TXT; every other
' member is written as one line to STAADOUT_MEMB.TXT as it is read. The steps must run in this
' order, because the member count taken from the STD file sets how many CSV groups are read.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application


Partial Public Class FootingCalculator
    ''' <summary>
    ''' Joint and member numbers index these arrays directly, so any number above 5000 raises an
    ''' index error.
    ''' </summary>
    <CommandMethod("STAADOUTPUT")> _
    Public Sub STAADOUTPUT()

        Dim Nox(5000), Noy(5000), Noz(5000) As Single
        Dim Dis, kfd, kfl, ufl, lkfl As Single
        Dim Node(5000), Memb(5000), Mno(5000) As String
        Dim Mno1(5000), Mno2(5000) As Integer
        Dim DMU(5), DML(5), SFU(5), SFL(5) As Single
        Dim j, n, m, nn, mm, sfs, ss, S2, a As Integer
        Dim Sfx, linxt, linprev, linln, lind, kfilx1, Ll1, line2 As String
        Dim fmm, fmd, sll, fll, slr As String

        Dim doc As Document = AcadApp.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Dim Filnamstd As String '----=name of input file for STD
        ' The drawing name is cut after its last dot, e.g. "Frame.dwg" becomes "Frame.STD". A
        ' name with no dot gives just "STD".
        Filnamstd = Left(doc.Name, InStrRev(doc.Name, ".", -1, CompareMethod.Text)) + "STD"
        Dim Filnamsave As String
        Filnamsave = "STAADOUT_MEMB.TXT"
        Dim Filnamsave_FXX As String
        Filnamsave_FXX = "STAADOUT_NODE.TXT"
        Dim Filnamsave_FFL As String
        Filnamsave_FFL = "STAAD_DL_LL.CSV"
        Dim Filnamsave_LMM As String
        Filnamsave_LMM = "STAADDLLLMM.CSV"

        Try
        ' FileOpen resolves these bare names against the current working directory, not the
        ' drawing folder.
        FileOpen(2, Filnamsave, Microsoft.VisualBasic.OpenMode.Output)
        FileOpen(3, Filnamsave_FXX, Microsoft.VisualBasic.OpenMode.Output)

        FileOpen(1, Filnamstd, Microsoft.VisualBasic.OpenMode.Input)   '----for STD file
        line2 = ""
        ' Only the seventh line is kept; it is expected to be the JOINT COORDINATES heading.
        For ss = 1 To 7
            line2 = LineInput(1)
        Next

        If line2 = ("JOINT COORDINATES") Then
            line2 = LineInput(1)
        End If

        Do Until line2 = ("MEMBER INCIDENCES")
            n = Len(line2)
            ' Drops the line's last character, the trailing ";", so "1 0 0 0;" becomes "1 0 0 0".
            ' An empty line gives a length of -1 here and Mid raises an error.
            line2 = Mid(line2, 1, n - 1)  '-----
            m = InStr(1, line2, ";", CompareMethod.Text)

            ' With no ";" left, the line holds one joint; otherwise it holds several joints
            ' separated by ";".
            If m = 0 Then
                j = NthField(line2, 1, " ")
                Nox(j) = NthField(line2, 2, " ")
                Noz(j) = NthField(line2, 3, " ")
                ' Fields are number, X, then two more coordinates that are swapped, the last one
                ' negated: "5 2 3 4" stores Nox(5)=2, Noz(5)=3, Noy(5)=-4.
                Noy(j) = CSng(NthField(line2, 4, " ")) * -1

            Else

                mm = 1
                Sfx = NthField(line2, mm, ";")
                ' The loop ends when NthField returns an empty field, that is, after the last
                ' joint on the line.
                Do Until Sfx = ""
                    If Mid(Sfx, 1, 1) = " " Then
                        Sfx = Mid(Sfx, 2)
                    End If

                    j = NthField(Sfx, 1, " ")
                    Nox(j) = NthField(Sfx, 2, " ")
                    Noz(j) = NthField(Sfx, 3, " ")
                    Noy(j) = CSng(NthField(Sfx, 4, " ")) * -1

                    mm = mm + 1
                    Sfx = NthField(line2, mm, ";")
                Loop
            End If

            '---------------------------------------------Sfs denotes end of all joint co ordinates
            line2 = LineInput(1)
        Loop

        ' The last joint number read becomes the upper bound of the node output loop at the end.
        sfs = j
        If line2 = ("MEMBER INCIDENCES") Then

            line2 = LineInput(1)
        End If

        Do Until line2 = ("DEFINE MATERIAL START")
            n = Len(line2)
            line2 = Mid(line2, 1, n - 1) ' removed " ;"
            m = InStr(1, line2, ";", CompareMethod.Text)

            If m = 0 Then

                '-----------------read each line in std file with 3 member numbers-----------
                ss = NthField(line2, 1, " ")
                Mno1(ss) = NthField(line2, 2, " ")
                Mno2(ss) = NthField(line2, 3, " ")
                ' S2 counts incidences, not the highest member number.
                S2 = S2 + 1

            Else

                mm = 1
                Sfx = NthField(line2, mm, ";")
                Do Until Sfx = ""
                    If Mid(Sfx, 1, 1) = " " Then
                        Sfx = Mid(Sfx, 2)
                    End If

                    ss = NthField(Sfx, 1, " ") '----
                    Mno1(ss) = NthField(Sfx, 2, " ") '----
                    Mno2(ss) = NthField(Sfx, 3, " ")
                    S2 = S2 + 1
                    mm = mm + 1
                    Sfx = NthField(line2, mm, ";")
                Loop

            End If
            '---------------------------------------------ss denotes end of all member incidences
            line2 = LineInput(1)
        Loop
        ' S2 counts the members read, so numbers with gaps still set how many four-row groups are
        ' read from the CSV files.

        FileClose(1)
        FileOpen(4, Filnamsave_LMM, Microsoft.VisualBasic.OpenMode.Input)
        FileOpen(1, Filnamsave_FFL, Microsoft.VisualBasic.OpenMode.Input)


        ' The first line of each CSV is skipped as a header.
        line2 = LineInput(1)
        line2 = LineInput(4)
        For ss = 1 To S2
            line2 = LineInput(1)
            linprev = LineInput(1)
            linxt = LineInput(1)
            lind = LineInput(1)
            ' Ll1 is read only to keep file 4 in step; the second LMM row, linln, is the one used.
            Ll1 = LineInput(4)
            linln = LineInput(4)

            ' Field 1 of the first row gives the member number. Field 3 of the first and second
            ' rows gives the two end nodes.
            m = NthField(line2, 1, ",")
            n = NthField(line2, 3, ",")
            nn = NthField(linprev, 3, ",")

            ' Equal X and Y means the ends differ only in Noz, so the member is treated as
            ' vertical and its results are attached to both end nodes.
            If Nox(n) = Nox(nn) And Noy(n) = Noy(nn) Then
                Dis = DIST(Nox(n), Noy(n), Noz(n), Nox(nn), Noy(nn), Noz(nn))

                ' A node's string starts once as "number,x,y,z"; later members only append to it.
                If Node(n) = Nothing Or Node(n) = "" Then
                    Node(n) = n & "," & Format(Nox(n), "#0.0##") & "," & Format(Noy(n), "#0.0##") & "," & Format(Noz(n), "#0.0##")
                End If
                If Node(nn) = Nothing Or Node(nn) = "" Then
                    Node(nn) = nn & "," & Format(Nox(nn), "#0.0##") & "," & Format(Noy(nn), "#0.0##") & "," & Format(Noz(nn), "#0.0##")
                End If

                ' Field 4 is stored as an absolute value for the TLD entries. The beam branch
                ' below keeps it signed.
                DMU(0) = Math.Abs(CSng(NthField(line2, 4, ",")))
                DMU(1) = NthField(line2, 5, ",")
                DMU(2) = NthField(line2, 6, ",")
                DMU(3) = NthField(line2, 7, ",")
                DMU(4) = NthField(line2, 8, ",")
                DMU(5) = NthField(line2, 9, ",")

                DML(0) = Math.Abs(CSng(NthField(linprev, 4, ",")))
                DML(1) = NthField(linprev, 5, ",")
                DML(2) = NthField(linprev, 6, ",")
                DML(3) = NthField(linprev, 7, ",")
                DML(4) = NthField(linprev, 8, ",")
                DML(5) = NthField(linprev, 9, ",")

                SFU(0) = Math.Abs(CSng(NthField(linxt, 4, ",")))
                SFU(1) = NthField(linxt, 5, ",")
                SFU(2) = NthField(linxt, 6, ",")
                SFU(3) = NthField(linxt, 7, ",")
                SFU(4) = NthField(linxt, 8, ",")
                SFU(5) = NthField(linxt, 9, ",")

                SFL(0) = Math.Abs(CSng(NthField(lind, 4, ",")))
                SFL(1) = NthField(lind, 5, ",")
                SFL(2) = NthField(lind, 6, ",")
                SFL(3) = NthField(lind, 7, ",")
                SFL(4) = NthField(lind, 8, ",")
                SFL(5) = NthField(lind, 9, ",")

                ' A node that already holds a TLD block gets only the DMU/LMU part appended, so
                ' each node carries at most one MNO/TLD header for its upper-end role.
                a = InStr(1, Node(n), "TLD^", CompareMethod.Text)
                If a = 0 Then
                    Node(n) = Node(n) & "/MNO:^" & m & "^" & "TLD^" & Format(DMU(0), "#0.00") & _
                        "^" & Format(SFU(0), "#0.00") & "^DMU^0^" & _
                            Format(DMU(5), "#0.00") & "^90^" & Format(DMU(4), "#0.00") & _
                            "^LMU^0^" & Format(SFU(5), "#0.00") & "^90^" & Format(SFU(4), "#0.00") & "^"
                Else
                    Node(n) = Node(n) & "DMU^0^" & Format(DMU(5), "#0.00") & "^90^" & Format(DMU(4), "#0.00") & _
                        "^LMU^0^" & Format(SFU(5), "#0.00") & "^90^" & Format(SFU(4), "#0.00") & "^"
                End If
                ' The other end always gets a full MNO/TLD block with its DMD/LMD values.
                Node(nn) = Node(nn) & "/MNO:^" & m & "^" & "TLD^" & Format(DML(0), "#0.00") & _
                    "^" & Format(SFL(0), "#0.00") & "^DMD^0^" & _
                        Format(DML(5), "#0.00") & "^90^" & Format(DML(4), "#0.00") & _
                        "^LMD^0^" & Format(SFL(5), "#0.00") & "^90^" & Format(SFL(4), "#0.00") & "^"

            End If
            '---combine shear force and moments

            If Not (Nox(n) = Nox(nn)) Or Not (Noy(n) = Noy(nn)) Then
                kfd = 0 : lkfl = 0 : kfl = 0 : ufl = 0
                ' The text is built from the zeros set on the line above.
                kfilx1 = "MNO:^" & m & "^KFL^" & Format(kfd, "#0.00") & "^" & Format(lkfl, "#0") _
                       & "^" & Format(kfl, "#0.00") & "^" & Format(ufl, "#0") & "^"

                DMU(0) = NthField(line2, 4, ",")
                DMU(1) = NthField(line2, 5, ",")
                DMU(2) = NthField(line2, 6, ",")
                DMU(3) = NthField(line2, 7, ",")
                DMU(4) = NthField(line2, 8, ",")
                DMU(5) = NthField(line2, 9, ",")

                DML(0) = NthField(linprev, 4, ",")
                DML(1) = NthField(linprev, 5, ",")
                DML(2) = NthField(linprev, 6, ",")
                DML(3) = NthField(linprev, 7, ",")
                DML(4) = NthField(linprev, 8, ",")
                DML(5) = NthField(linprev, 9, ",")

                SFU(0) = NthField(linxt, 4, ",")
                SFU(1) = NthField(linxt, 5, ",")
                SFU(2) = NthField(linxt, 6, ",")
                SFU(3) = NthField(linxt, 7, ",")
                SFU(4) = NthField(linxt, 8, ",")
                SFU(5) = NthField(linxt, 9, ",")

                SFL(0) = NthField(lind, 4, ",")
                SFL(1) = NthField(lind, 5, ",")
                SFL(2) = NthField(lind, 6, ",")
                SFL(3) = NthField(lind, 7, ",")
                SFL(4) = NthField(lind, 8, ",")
                SFL(5) = NthField(lind, 9, ",")

                ' An "N/A" in the LMM row gives zero FMM values instead of a conversion error.
                If NthField(linln, 4, ",") = "N/A" Then
                    kfd = 0 : lkfl = 0
                Else
                    kfd = NthField(linln, 4, ",") : lkfl = NthField(linln, 5, ",")
                End If
                fmm = "FMM^" & Format(kfd, "#0.00") & "^" & Format(lkfl, "#0.00") & "^"
                fmd = "FMD^" & Format(DMU(5), "#0.00") & "^" & Format(DML(5), "#0.00") & "^"
                sll = "SFD^" & Format(DMU(1), "#0.00") & "^" & Format(DML(1), "#0.00") & "^"
                fll = "FML^" & Format(SFU(5), "#0.00") & "^" & Format(SFL(5), "#0.00") & "^"
                slr = "SFL^" & Format(SFU(1), "#0.00") & "^" & Format(SFL(1), "#0.00") & "^"

                ' The token order is KFL, FMD, SFD, FML, SFL, then FMM.
                Memb(ss) = kfilx1 & fmd & sll & fll & slr & fmm

                ' The line is prefixed with the loop counter and both end coordinates. Loop
                ' counter 3 with ends (0,0,0) and (5,0,0) gives
                ' "3,0.0,0.0,0.0,5.0,0.0,0.0/MNO:^...".
                Memb(ss) = ss & "," & Format(Nox(n), "#0.0##") & "," & Format(Noy(n), "#0.0##") & "," _
                & Format(Noz(n), "#0.0##") & "," & Format(Nox(nn), "#0.0##") & "," & Format(Noy(nn), "#0.0##") & "," _
                  & Format(Noz(nn), "#0.0##") & "/" & Memb(ss)
                ' Print adds no line ending of its own, so each record ends with a bare line feed.
                Print(2, Memb(ss) & vbLf)

            End If
        Next

        For ss = 1 To sfs
            ' Nodes that no vertical member touched stay empty and are skipped.
            If Node(ss) <> Nothing Or Node(ss) <> "" Then Print(3, Node(ss) & vbLf)
        Next
        FileClose(1)
        FileClose(2)
        FileClose(3)
        FileClose(4)
        MsgBox("STAAD OUTPUT CREATED")
        Finally
            ' FileClose with no arguments closes every file still open, including when an error
            ' stops the command part-way.
            FileClose()
        End Try
    End Sub

End Class
