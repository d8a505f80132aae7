' Appends a reinforced-concrete beam design report to the file named by FLNAME, as plain text when
' xl is 1 or as four-column comma-separated rows when xl is 2. Every input is a caret-separated
' string. The code finds a tag with a case-insensitive InStr, then walks the fields after it with
' NEXTSTR, which returns the next cursor in ARRY(0) and the field value in ARRY(1). The report
' follows a fixed order: header, beam size and type, the loads, the analysis moments and shears,
' wind and earthquake forces, then the design section. The support flags in EXDB choose between
' the two-support design section and the cantilever design section.
Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports CadmaxForms

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Parameters are untyped and late bound. PB1 and PB2 must expose X, Y and Z. EXDB holds the
    ''' beam type and loads, EXDB1 the analysis results, EXDBW and EXDBQ the wind and earthquake
    ''' forces, EXDB2 the design values and EXDB3 the size and bar data.
    ''' </summary>
    Sub PROBEAM(ByRef FLNAME, ByRef PB1, ByRef PB2, ByRef EXDB, ByRef EXDB1, ByRef EXDBW, ByRef EXDBQ, ByRef EXDB2, ByRef EXDB3, ByRef xl)
        ' File number 12 is fixed. It must not already be open when this is called, and it is
        ' closed only at the end of this method. Append mode adds to an existing report or creates
        ' the file.
        FileOpen(12, FLNAME, Microsoft.VisualBasic.OpenMode.Append)
        ' ARRY is reassigned from each NEXTSTR call. Passing ARRY(0) back in keeps reading the
        ' same string field after field.
        Dim ARRY(1)
        Dim BMLB As String = ""
        Dim SPLB As String = ""
        Dim T1LB As String = ""
        Dim C1LB As String = ""
        Dim T2LB As String = ""
        Dim C2LB As String = ""
        Dim TMLB As String = ""
        Dim CMLB As String = ""
        ' Each end is keyed as "X^Y^" for GRIDP. The Z values are printed separately beside the
        ' grid labels.
        BMLB = PB1.X & "^" & PB1.Y & "^"
        SPLB = PB2.X & "^" & PB2.Y & "^"
        Dim t1, t2, c1, c2, tm, cm As Single
        Dim Z1 As Single = PB1.Z
        Dim Z2 As Single = PB2.Z
        Dim FMD1, FMD2, FML1, FML2, SFD1, SFD2, SFL1, SFL2 As Single
        Dim X1, PT1, PC1, DM1, X2, PT2, PC2, XM, PTM, PCM, VUX1, VUXS, VU, VC, VUS As Single
        Dim m1, m2, m3, m4, m5, m6 As Integer
        ' Output uses Print with an explicit Chr(10), so lines end in a bare line feed. If xl is
        ' neither 1 nor 2, the file is opened and closed with nothing written.
        If xl = 1 Then
            Print(12, "ANALYSIS AND DESIGN FOR BEAM:" & GRIDP(BMLB) & "-" & CONVAL(Z1, 7, 3) & "-" & GRIDP(SPLB) & "-" & CONVAL(Z2, 7, 3) & Chr(10))
        End If
        If xl = 2 Then
            Print(12, Chr(34) & "DESIGN FOR BEAM:" & GRIDP(BMLB) & "-" & CONVAL(PB1.Z, 7, 3) & "-" & GRIDP(SPLB) & "-" & CONVAL(PB2.Z, 7, 3) & Chr(34) & ",,," & Chr(10))
        End If
        m1 = InStr(1, EXDB1, "MNO:", CompareMethod.Text)
        ' This parses as (m1 = 0) = False, meaning the line runs only when "MNO:" was found. The
        ' member number is then field 2 of EXDB1.
        If m1 = 0 = False Then
            m3 = NthField(EXDB1, 2, "^")
            If xl = 1 Then Print(12, "STAAD ANALYSIS MEMBER NO:" & m3 & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "STAAD ANALYSIS MEMBER NO:" & Chr(34) & "," & m3 & ",," & Chr(10))
        End If
        Dim DT As String
        Dim SUP As String
        Dim LB1 As String
        m6 = 1
        ' The last matching assignment wins. For fields 4 and 5 = 1,0 the type is "CANTILEVER WITH
        ' SUP1". For 0,0 it is also SUP1, because that line runs last.
        If CInt(NthField(EXDB, 4, "^")) = 1 And CInt(NthField(EXDB, 5, "^")) = 1 Then DT = "TYPE:BOTH ENDS SUPPORTED "
        If CInt(NthField(EXDB, 4, "^")) = 0 Then DT = "TYPE:CANTILEVER WITH SUP2"
        If CInt(NthField(EXDB, 5, "^")) = 0 Then DT = "TYPE:CANTILEVER WITH SUP1"
        ' m6 = 2 (cantilever) if either support flag is 0. Otherwise m6 stays 1 and the
        ' two-support design section runs.
        If CInt(NthField(EXDB, 4, "^")) = 0 Then m6 = 2
        If CInt(NthField(EXDB, 5, "^")) = 0 Then m6 = 2
        'SOIL SUPPORTED OPTION
        If CInt(NthField(EXDB, 6, "^")) = 1 Then
            SUP = "-SOIL SUPPORTED"
        Else
            SUP = ""
        End If
        ' Fields 2 and 3 of EXDB3 are the width and depth. The text path prints them as stored,
        ' while the CSV path converts them with CInt.
        If xl = 1 Then Print(12, "SIZE OF BEAM=" & NthField(EXDB3, 2, "^") & "x" & NthField(EXDB3, 3, "^") & "mm." & DT & SUP & Chr(10))

        If xl = 1 Then Print(12, "LOADS ON BEAM:" & Chr(10))
        ' In CSV rows the quoted label is column one, the value column two and the unit column
        ' three. A trailing comma or ",,," pads each row to four columns.
        If xl = 2 Then Print(12, Chr(34) & "WIDTH OF BEAM=" & Chr(34) & "," & CInt(NthField(EXDB3, 2, "^")) _
         & ",mm.," & Chr(10) & Chr(34) & "DEPTH OF BEAM=" & Chr(34) & "," & CInt(NthField(EXDB3, 3, "^")) _
        & ",mm.," & Chr(10) & Chr(34) & DT & SUP & Chr(34) & ",,," & Chr(10))
        If xl = 2 Then Print(12, Chr(34) & "LOADS ON BEAM:" & Chr(34) & ",,," & Chr(10))

        ' Load records are echoed as raw tokens. m2 + 4 skips the three-letter tag and its caret.
        ' A WLD record has five fields.
        m2 = InStr(1, EXDB, "WLD", CompareMethod.Text)
        Do While m2 = 0 = False
            ARRY = NEXTSTR(EXDB, m2 + 4, "^")
            LB1 = "WLD " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            If xl = 1 Then Print(12, LB1 & Chr(10))
            If xl = 2 Then Print(12, LB1 & ",,," & Chr(10))
            ' The search resumes from the cursor after the record just read. Without this, InStr
            ' would find the same tag again and loop forever.
            m2 = ARRY(0)
            m2 = InStr(m2, EXDB, "WLD", CompareMethod.Text)
        Loop
        ' FLD records use the same five-field layout and resume rule as WLD.
        m2 = InStr(1, EXDB, "FLD", CompareMethod.Text)
        Do While m2 = 0 = False
            ARRY = NEXTSTR(EXDB, m2 + 4, "^")
            LB1 = "FLD " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            If xl = 1 Then Print(12, LB1 & Chr(10))
            If xl = 2 Then Print(12, LB1 & ",,," & Chr(10))
            m2 = ARRY(0)
            m2 = InStr(m2, EXDB, "FLD", CompareMethod.Text)
        Loop
        m2 = InStr(1, EXDB, "SLD", CompareMethod.Text)
        Do While m2 = 0 = False
            ARRY = NEXTSTR(EXDB, m2 + 4, "^")
            LB1 = "SLD " & ARRY(1)
            ' The first SLD field is a count of value pairs, followed by three more fields. For
            ' example, a count of 2 reads 2 + 4 + 3 = 9 fields.
            m3 = ARRY(1)
            For m1 = 1 To m3
                ARRY = NEXTSTR(EXDB, ARRY(0), "^")
                LB1 = LB1 & " " & ARRY(1)

                ARRY = NEXTSTR(EXDB, ARRY(0), "^")
                LB1 = LB1 & " " & ARRY(1)
            Next
            For m1 = 1 To 3
                ARRY = NEXTSTR(EXDB, ARRY(0), "^")
                LB1 = LB1 & " " & ARRY(1)
            Next
            If xl = 1 Then Print(12, LB1 & Chr(10))
            If xl = 2 Then Print(12, LB1 & ",,," & Chr(10))
            m2 = ARRY(0)
            m2 = InStr(m2, EXDB, "SLD", CompareMethod.Text)
        Loop

        ' PPL records hold three fields.
        m2 = InStr(1, EXDB, "PPL", CompareMethod.Text)
        Do While m2 = 0 = False
            ARRY = NEXTSTR(EXDB, m2 + 4, "^")
            LB1 = "PPL " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            ARRY = NEXTSTR(EXDB, ARRY(0), "^")
            LB1 = LB1 & " " & ARRY(1)
            If xl = 1 Then Print(12, LB1 & Chr(10))
            If xl = 2 Then Print(12, LB1 & ",,," & Chr(10))
            m2 = ARRY(0)
            m2 = InStr(m2, EXDB, "PPL", CompareMethod.Text)
        Loop
        'FM1, FM2, FL1, FL2 
        m2 = InStr(1, EXDB1, "FMD", CompareMethod.Text)
        ' The two fields after FMD are the dead-load moments at supports 1 and 2. Only the
        ' support-1 value has its sign reversed. FML is read the same way for live load.
        ARRY = NEXTSTR(EXDB1, m2 + 4, "^")
        FMD1 = CSng(ARRY(1)) * -1
        ARRY = NEXTSTR(EXDB1, ARRY(0), "^")
        FMD2 = ARRY(1)
        m2 = InStr(1, EXDB1, "FML", CompareMethod.Text)
        ARRY = NEXTSTR(EXDB1, m2 + 4, "^")
        FML1 = CSng(ARRY(1)) * -1
        ARRY = NEXTSTR(EXDB1, ARRY(0), "^")
        FML2 = ARRY(1)
        If xl = 1 Then Print(12, "FMD1 =" & CONVAL(FMD1, 10, 2) & "FMD2 =" & CONVAL(FMD2, 10, 2) & "FML1 =" & CONVAL(FML1, 10, 2) _
        & "FML2 =" & CONVAL(FML2, 10, 2) & "KN.M." & Chr(10))
        If xl = 2 Then Print(12, Chr(34) & "FMD1-DEAD LOAD MOMENT AT SUP 1=" & Chr(34) & "," & CONVAL(FMD1, 10, 2) & ",KN.M.," & Chr(10) _
        & Chr(34) & "FMD2-DEAD LOAD MOMENT AT SUP 2=" & Chr(34) & "," & CONVAL(FMD2, 10, 2) & ",KN.M.," & Chr(10) _
        & Chr(34) & "FML1-LIVE LOAD MOMENT AT SUP 1=" & Chr(34) & "," & CONVAL(FML1, 10, 2) & ",KN.M.," & Chr(10) _
        & Chr(34) & "FML2-LIVE LOAD MOMENT AT SUP 2=" & Chr(34) & "," & CONVAL(FML2, 10, 2) & ",KN.M.," & Chr(10))
        ' Shears are read without any sign change.
        m2 = InStr(1, EXDB1, "SFD", CompareMethod.Text)
        ARRY = NEXTSTR(EXDB1, m2 + 4, "^")
        SFD1 = ARRY(1)
        ARRY = NEXTSTR(EXDB1, ARRY(0), "^")
        SFD2 = ARRY(1)
        m2 = InStr(1, EXDB1, "SFL", CompareMethod.Text)
        ARRY = NEXTSTR(EXDB1, m2 + 4, "^")
        SFL1 = ARRY(1)
        ARRY = NEXTSTR(EXDB1, ARRY(0), "^")
        SFL2 = ARRY(1)
        If xl = 1 Then Print(12, "SFD1 =" & CONVAL(SFD1, 10, 2) & "SFD2 =" & CONVAL(SFD2, 10, 2) & "SFL1 =" & CONVAL(SFL1, 10, 2) _
        & "SFL2 =" & CONVAL(SFL2, 10, 2) & "KN." & Chr(10))
        If xl = 2 Then Print(12, Chr(34) & "SFD1-DEAD LOAD SHEAR AT SUP 1=" & Chr(34) & "," & CONVAL(SFD1, 10, 2) & ",KN.," & Chr(10) _
        & Chr(34) & "SFD2-DEAD LOAD SHEAR AT SUP 2=" & Chr(34) & "," & CONVAL(SFD2, 10, 2) & ",KN.," & Chr(10) _
        & Chr(34) & "SFL1-LIVE LOAD SHEAR AT SUP 1=" & Chr(34) & "," & CONVAL(SFL1, 10, 2) & ",KN.," & Chr(10) _
        & Chr(34) & "SFL2-LIVE LOAD SHEAR AT SUP 2=" & Chr(34) & "," & CONVAL(SFL2, 10, 2) & ",KN.," & Chr(10))

        ' After FMM come the distance from support 1 and the combined midspan moment.
        m2 = InStr(1, EXDB1, "FMM", CompareMethod.Text)
        ARRY = NEXTSTR(EXDB1, m2 + 4, "^")
        X1 = ARRY(1)
        ARRY = NEXTSTR(EXDB1, ARRY(0), "^")
        DM1 = ARRY(1)
        If xl = 1 Then
            Print(12, "CRITICAL MIDSPAN MOMENT(DL+LL)=" & CONVAL(DM1, 10, 2) & "KN.M.@" & CONVAL(X1, 5, 2) & "M. FROM SUP.1" & Chr(10))
            If EXDBW <> "" Then Print(12, "WIND FORCES:" & EXDBW & Chr(10))
            If EXDBQ <> "" Then Print(12, "EQ.  FORCES:" & EXDBQ & Chr(10))
            'print extra information
            Print(12, "DESIGN PROCEDURE:" & Chr(10))
        End If
        If xl = 2 Then
            Print(12, Chr(34) & "CRITICAL MIDSPAN MOMENT(DL+LL)=" & Chr(34) & "," & CONVAL(DM1, 10, 2) & ",KN.M.," & Chr(10) _
            & Chr(34) & "DISTANCE FROM SUP 1=" & Chr(34) & "," & CONVAL(X1, 5, 2) & ",M.," & Chr(10))
            ' The CSV path reads fields 2, 3, 5 and 6 of these "^"-separated strings.
            If EXDBW <> "" Then Print(12, Chr(34) & "WIND FORCES:" & Chr(34) & ",,," & Chr(10) _
            & Chr(34) & "WIND LOAD MOMENT AT SUP1=" & Chr(34) & "," & CSng(NthField(EXDBW, 2, "^")) & ",KN.M.," & Chr(10) _
            & Chr(34) & "WIND LOAD MOMENT AT SUP 2=" & Chr(34) & "," & CSng(NthField(EXDBW, 3, "^")) & ",KN.M.," & Chr(10) _
            & Chr(34) & "WIND LOAD SHEAR AT SUP 1=" & Chr(34) & "," & CSng(NthField(EXDBW, 5, "^")) & ",KN.," & Chr(10) _
            & Chr(34) & "WIND LOAD SHEAR AT SUP 2=" & Chr(34) & "," & CSng(NthField(EXDBW, 6, "^")) & ",KN.," & Chr(10))
            If EXDBQ <> "" Then Print(12, Chr(34) & "EQ.  FORCES:" & Chr(34) & ",,," & Chr(10) _
            & Chr(34) & "EQ. LOAD  MOMENT AT SUP1=" & Chr(34) & "," & CSng(NthField(EXDBQ, 2, "^")) & ",KN.M.," & Chr(10) _
            & Chr(34) & "EQ. LOAD  MOMENT AT SUP 2=" & Chr(34) & "," & CSng(NthField(EXDBQ, 3, "^")) & ",KN.M.," & Chr(10) _
            & Chr(34) & "EQ. LOAD  SHEAR AT SUP 1=" & Chr(34) & "," & CSng(NthField(EXDBQ, 5, "^")) & ",KN.," & Chr(10) _
            & Chr(34) & "EQ. LOAD  SHEAR AT SUP 2=" & Chr(34) & "," & CSng(NthField(EXDBQ, 6, "^")) & ",KN.," & Chr(10))
            'print extra information
            Print(12, Chr(34) & "DESIGN PROCEDURE:" & Chr(34) & ",,," & Chr(10))
        End If

        ' Two-support design. The EXDB2 tags are two letters, so the fields start at m2 + 3. DM1,
        ' FMD1, FML1 and X1 are reused here, overwriting the analysis values already printed.
        If m6 = 1 Then
            'DESIGN FACTORED MOMENTS
            m2 = InStr(1, EXDB2, "MX", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            DM1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            FMD1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            FML1 = ARRY(1)
            If xl = 1 Then Print(12, "DESIGN FACTORED MOMENTS: DM1=" & CONVAL(DM1, 8, 1) & "DM2=" & CONVAL(FMD1, 8, 1) & "DMM=" & CONVAL(FML1, 8, 1) & "KN.M." & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "DESIGN FACTORED MOMENTS:" & Chr(34) & ",,," & Chr(10) _
            & Chr(34) & "DM1-Mu1 AT SUP 1=" & Chr(34) & "," & CONVAL(DM1, 8, 1) & ",KN.M.," & Chr(10) _
            & Chr(34) & "DM2-Mu2 AT SUP 2=" & Chr(34) & "," & CONVAL(FMD1, 8, 1) & ",KN.M.," & Chr(10) _
            & Chr(34) & "DMM-Mum AT MID SPAN=" & Chr(34) & "," & CONVAL(FML1, 8, 1) & ",KN.M.," & Chr(10))
            'AT SUP1 X1, PT1, PC1
            m2 = InStr(1, EXDB2, "X1", CompareMethod.Text)
            ' Each support or midspan record holds five fields in order: Mu/bd², pt, pc, tension
            ' steel area and compression steel area.
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            X1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PT1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PC1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            t1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            c1 = ARRY(1)


            If xl = 1 Then Print(12, "AT SUP1:Mu1/bd2=" & CONVAL(X1, 5, 3) & "N/mm2pt1=" & CONVAL(PT1, 5, 3) & "pc1=" & CONVAL(PC1, 5, 3) _
            & "AST1=" & t1 & "mm2ASC1=" & c1 & "mm2" & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "AT SUP1:Mu1/bd2=" & Chr(34) & "," & CONVAL(X1, 5, 3) & ",N/mm2," & Chr(10) _
            & Chr(34) & "pt1=" & Chr(34) & "," & CONVAL(PT1, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "pc1=" & Chr(34) & "," & CONVAL(PC1, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "AST1=" & Chr(34) & "," & t1 & ",mm2," & Chr(10) _
            & Chr(34) & "ASC1=" & Chr(34) & "," & c1 & ",mm2," & Chr(10))
            'AT SUP2 X2, PT2, PC2
            m2 = InStr(1, EXDB2, "X2", CompareMethod.Text)
            ' Support 2 uses the same five-field layout under the X2 tag.
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            X2 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PT2 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PC2 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            t2 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            c2 = ARRY(1)
            If xl = 1 Then Print(12, "AT SUP2:Mu2/bd2=" & CONVAL(X2, 5, 3) & "N/mm2pt2=" & CONVAL(PT2, 5, 3) & "pc2=" & CONVAL(PC2, 5, 3) _
            & "AST2=" & t2 & "mm2ASC2=" & c2 & "mm2" & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "AT SUP2:Mu2/bd2=" & Chr(34) & "," & CONVAL(X2, 5, 3) & ",N/mm2," & Chr(10) _
            & Chr(34) & "pt2=" & Chr(34) & "," & CONVAL(PT2, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "pc2=" & Chr(34) & "," & CONVAL(PC2, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "AST2=" & Chr(34) & "," & t2 & ",mm2," & Chr(10) _
            & Chr(34) & "ASC2=" & Chr(34) & "," & c2 & ",mm2," & Chr(10))
            'AT MID XM, PTM, PCM, ASTM , ASCM
            m2 = InStr(1, EXDB2, "XM", CompareMethod.Text)
            ' The midspan record uses the same layout under the XM tag.
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            XM = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PTM = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PCM = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            tm = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            cm = ARRY(1)
            If xl = 1 Then Print(12, "AT MIDS:Mum/bd2=" & CONVAL(XM, 5, 3) & "N/mm2ptm=" & CONVAL(PTM, 5, 3) & "pcm=" & CONVAL(PCM, 5, 3) _
            & "ASTM=" & tm & "mm2ASCM=" & cm & "mm2" & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "AT MIDS:Mum/bd2=" & Chr(34) & "," & CONVAL(XM, 5, 3) & ",N/mm2," & Chr(10) _
            & Chr(34) & "ptm=" & Chr(34) & "," & CONVAL(PTM, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "pcm=" & Chr(34) & "," & CONVAL(PCM, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "ASTM=" & Chr(34) & "," & tm & ",mm2," & Chr(10) _
            & Chr(34) & "ASCM=" & Chr(34) & "," & cm & ",mm2," & Chr(10))
            'VUX1, VUXS
            m2 = InStr(1, EXDB2, "VX", CompareMethod.Text)
            ' Each tag is matched at its first case-insensitive occurrence anywhere in the string.
            ' The tag text must not appear earlier inside another field.
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            VUX1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            VUXS = ARRY(1)
            If VUX1 >= VUXS Then
                VU = VUX1
            Else
                VU = VUXS
            End If
            ' The Vu, Vc and Vus printed below are the three fields after the XS tag.
            m2 = InStr(1, EXDB2, "XS", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            VU = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            VC = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            VUS = ARRY(1)
            If xl = 1 Then Print(12, "SHEAR DESIGN: Vu=" & CONVAL(VU, 5, 0) & "KN. Vc=" & CONVAL(VC, 5, 0) & "KN. Vus=" & CONVAL(VUS, 5, 0) & "KN." & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "SHEAR DESIGN: Vu=" & Chr(34) & "," & CONVAL(VU, 5, 0) & ",KN.," & Chr(10) _
            & Chr(34) & "Vc=" & Chr(34) & "," & CONVAL(VC, 5, 0) & ",KN.," & Chr(10) _
            & Chr(34) & "Vus=" & Chr(34) & "," & CONVAL(VUS, 5, 0) & ",KN.," & Chr(10))

            ' Each bar record holds four integers. With fields 3,16,2,12 the label is
            ' "T1=3#16+2#12". With fields 3,16,0,12 it is "T1=3#16".
            m2 = InStr(1, EXDB3, "T1", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            ' If the third field is negative, neither line assigns, and the label keeps its
            ' earlier value ("" on first use).
            If m3 = 0 Then T1LB = "T1=" & m1 & "#" & m2
            If m3 > 0 Then T1LB = "T1=" & m1 & "#" & m2 & "+" & m3 & "#" & m4

            m2 = InStr(1, EXDB3, "C1", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then C1LB = "C1=" & m1 & "#" & m2
            If m3 > 0 Then C1LB = "C1=" & m1 & "#" & m2 & "+" & m3 & "#" & m4

            m2 = InStr(1, EXDB3, "T2", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then T2LB = "T2=" & m1 & "#" & m2
            If m3 > 0 Then T2LB = "T2=" & m1 & "#" & m2 & "+" & m3 & "#" & m4

            m2 = InStr(1, EXDB3, "C2", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then C2LB = "C2=" & m1 & "#" & m2
            If m3 > 0 Then C2LB = "C2=" & m1 & "#" & m2 & "+" & m3 & "#" & m4

            m2 = InStr(1, EXDB3, "TM", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then TMLB = "TM=" & m1 & "#" & m2
            If m3 > 0 Then TMLB = "TM=" & m1 & "#" & m2 & "+" & m3 & "#" & m4

            m2 = InStr(1, EXDB3, "CM", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then CMLB = "CM=" & m1 & "#" & m2
            If m3 > 0 Then CMLB = "CM=" & m1 & "#" & m2 & "+" & m3 & "#" & m4

            ' The tension and compression labels are joined with no separator, for example
            ' "T1=3#16C1=2#12".
            If xl = 1 Then
                Print(12, "REINFORCEMENT AT SUP1:" & T1LB & C1LB & Chr(10))
                Print(12, "REINFORCEMENT AT SUP2:" & T2LB & C2LB & Chr(10))
                Print(12, "REINFORCEMENT AT MIDS:" & TMLB & CMLB & Chr(10))
            End If
            ' These CSV rows are written unquoted. That works because the labels contain no
            ' commas.
            If xl = 2 Then
                Print(12, "REINFORCEMENT AT SUP1:" & T1LB & C1LB & ",,," & Chr(10))
                Print(12, "REINFORCEMENT AT SUP2:" & T2LB & C2LB & ",,," & Chr(10))
                Print(12, "REINFORCEMENT AT MIDS:" & TMLB & CMLB & ",,," & Chr(10))
            End If

            ' The three fields after ST fill the stirrup line. For fields 2,8,150 it reads
            ' "2#8LEG.STR.@150mm SPACING".
            m2 = InStr(1, EXDB3, "ST", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m5 = ARRY(1)
            If xl = 1 Then
                Print(12, "SHEAR REINFORCEMENT:" & m3 & "#" & m4 & "LEG.STR.@" & m5 & "mm SPACING" & Chr(10))
                ' This ductile-spacing note is fixed text and is not taken from the inputs.
                Print(12, "DUCTILE-SPACING OF STIRRUPS 115mm NEAR SUPPORTS FOR 1/6th SPAN" & Chr(10))
            End If
            If xl = 2 Then
                Print(12, "SHEAR REINFORCEMENT:" & m3 & "#" & m4 & "LEG.STR.@" & m5 & "mm SPACING,,," & Chr(10))
                Print(12, "DUCTILE-SPACING OF STIRRUPS 115mm NEAR SUPPORTS FOR 1/6th SPAN,,," & Chr(10))
            End If

        End If
        ' Cantilever design covers only the support-1 moment, steel and shear.
        If m6 = 2 Then
            ' The moment is field 2 of EXDB2 by position, not by a tag.
            DM1 = NthField(EXDB2, 2, "^")
            If xl = 1 Then Print(12, "DESIGN FACTORED MOMENTS: DM1=" & CONVAL(DM1, 8, 1) & "KN.M." & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "DESIGN FACTORED MOMENTS:" & Chr(34) & ",,," & Chr(10) _
            & Chr(34) & "DM1-Mu AT SUP 1=" & Chr(34) & "," & CONVAL(DM1, 8, 1) & ",KN.M.," & Chr(10))
            m2 = InStr(1, EXDB2, "X1", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            X1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PT1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            PC1 = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            ' CInt rounds the steel areas half to even before they are stored in a Single. For
            ' example, 1234.5 becomes 1234.
            t1 = CInt(ARRY(1))
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            c1 = CInt(ARRY(1))
            If xl = 1 Then Print(12, "AT SUP :Mu1/bd2=" & CONVAL(X1, 5, 3) & "N/mm2pt1=" & CONVAL(PT1, 5, 3) & "pc1=" & CONVAL(PC1, 5, 3) _
            & "AST1=" & t1 & "mm2ASC1=" & c1 & "mm2" & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "AT SUP :Mu1/bd2=" & Chr(34) & "," & CONVAL(X1, 5, 3) & ",N/mm2," & Chr(10) _
            & Chr(34) & "pt1=" & Chr(34) & "," & CONVAL(PT1, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "pc1=" & Chr(34) & "," & CONVAL(PC1, 5, 3) & ",," & Chr(10) _
            & Chr(34) & "AST1=" & Chr(34) & "," & t1 & ",mm2," & Chr(10) _
            & Chr(34) & "ASC1=" & Chr(34) & "," & c1 & ",mm2," & Chr(10))

            'VUX1, VUXS
            m2 = InStr(1, EXDB2, "VX", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            VU = ARRY(1)
            ' As in the two-support section, the printed shear values come from the XS record.
            m2 = InStr(1, EXDB2, "XS", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB2, m2 + 3, "^")
            VU = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            VC = ARRY(1)
            ARRY = NEXTSTR(EXDB2, ARRY(0), "^")
            VUS = ARRY(1)
            If xl = 1 Then Print(12, "SHEAR DESIGN: Vu=" & CONVAL(VU, 5, 0) & "KN. Vc=" & CONVAL(VC, 5, 0) & "KN. Vus=" & CONVAL(VUS, 5, 0) & "KN." & Chr(10))
            If xl = 2 Then Print(12, Chr(34) & "SHEAR DESIGN: Vu=" & Chr(34) & "," & CONVAL(VU, 5, 0) & ",KN.," & Chr(10) _
            & Chr(34) & "Vc=" & Chr(34) & "," & CONVAL(VC, 5, 0) & ",KN.," & Chr(10) _
            & Chr(34) & "Vus=" & Chr(34) & "," & CONVAL(VUS, 5, 0) & ",KN.," & Chr(10))

            ' The bar labels use the same four-field format as in the two-support section, for
            ' support 1 only.
            m2 = InStr(1, EXDB3, "T1", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then T1LB = "T1=" & m1 & "#" & m2
            If m3 > 0 Then T1LB = "T1=" & m1 & "#" & m2 & "+" & m3 & "#" & m4
            m2 = InStr(1, EXDB3, "C1", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m1 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m2 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            If m3 = 0 Then C1LB = "C1=" & m1 & "#" & m2
            If m3 > 0 Then C1LB = "C1=" & m1 & "#" & m2 & "+" & m3 & "#" & m4
            If xl = 1 Then Print(12, "REINFORCEMENT AT SUP :" & T1LB & C1LB & Chr(10))
            If xl = 2 Then Print(12, "REINFORCEMENT AT SUP :" & T1LB & C1LB & ",,," & Chr(10))
            ' The stirrup record uses the same three fields as in the two-support section.
            m2 = InStr(1, EXDB3, "ST", CompareMethod.Text)
            ARRY = NEXTSTR(EXDB3, m2 + 3, "^")
            m3 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m4 = ARRY(1)
            ARRY = NEXTSTR(EXDB3, ARRY(0), "^")
            m5 = ARRY(1)
            If xl = 1 Then
                Print(12, "SHEAR REINFORCEMENT:" & m3 & "#" & m4 & "LEG.STR.@" & m5 & "mm SPACING" & Chr(10))
                Print(12, "DUCTILE-SPACING OF STIRRUPS 115mm NEAR SUPPORTS FOR 1/6th SPAN" & Chr(10))
            End If
            If xl = 2 Then
                Print(12, "SHEAR REINFORCEMENT:" & m3 & "#" & m4 & "LEG.STR.AT" & m5 & "mm SPACING,,," & Chr(10))
                Print(12, "DUCTILE-SPACING OF STIRRUPS 115mm NEAR SUPPORTS FOR 1/6th SPAN,,," & Chr(10))
            End If
        End If
        ' Only the text report gets a dashed separator between beams.
        If xl = 1 Then Print(12, "-----------------------------------------------------------------" & Chr(10))
        ' Closing here releases file number 12 for the next call, which reopens it in append mode.
        FileClose(12)
    End Sub
End Class
