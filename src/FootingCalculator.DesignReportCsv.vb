' Writes a CSV design report for the footings, beams or columns picked in the active drawing,
' appending it to a file named after the drawing with a CSV extension. The member type and a Z
' range come from pfdespro. Selected entities are filtered by DXF class and by a tag in their
' xdata, and their caret-separated xdata strings are gathered into parallel arrays indexed by a
' running counter. Footings are written directly with derived moments and shear stresses, and each
' beam is handed to PROBEAM with the file name. Column lines are paired with load points at the
' same XY, sorted by Z, and reported one span at a time, all inside one transaction whose objects
' are opened for read.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Math
Imports ValletroForms
Imports Eltavio.Valletro.Global_variables

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Registers DESPEXEL as an AutoCAD command, so typing that name runs the method below.
    ''' </summary>
    <CommandMethod("DESPEXEL")>
    Public Sub DESPEXEL()
        ' The form is shown before anything else, and its memb, lzv and uzv values are read only
        ' after the selection prompt returns.
        pfdespro.Show()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim SS As SelectionSet, Rs As PromptSelectionResult
        ' IBEAM is never set before use, so it starts at the Integer default of 0. Only one member
        ' branch runs per call, so that start holds in both the beam and column branches. In the
        ' column branch IBEAM counts column lines, not beams.
        Dim I, J, K, N, IFOOT, IBEAM, ICOLUMN, INOD, JTLD, IG, IG1, IG2, IG3, IG5, IG6, V As Integer
        ' ECOLN1 holds the indices, 1 to 100, of the load points found under one column line.
        ' JNODC is the swap slot for sorting them.
        Dim ECOLN1(100) As Integer, LCCOL, LCOLL, JNODC As Integer
        Dim NBAR1, DBAR1, ASTEEL, NBAR2, DBAR2, TIEDIA, TIESPC As Integer
        Dim TOPBX, TOPBY, COLTYP, DX1, DY1, DF, DF1, NX, DSX, NY, DSY, SPCX, SPCY As Single
        Dim LFT, SBC, ELX, ELY, SOILP, ECX, ECY, CX1, CY, MOMX, MOMY As Single
        Dim PUX1, PUY1, PUX2, PUY2, PUX3, PUX4, PUZ, PUZX As Single
        Dim PD1, PL1, PUX31, PUY31, PUZ31 As Single
        Dim PUX32, PUY32, PUZ32, PCENT, MUX1, MUY1, PUZZ, PUZY, PUZZX, INTRX, AREQ As Single
        Dim LZV As Single, UZV As Single
        Dim MEMB As String, SO As String, TEXT1 As String
        Dim ABM As String = ""
        Dim ABM1, ABM2, ABM3, ABM4, ABM5, ABM6, ABM11, ABM1D, ABM2D, ABM3D As String
        Dim MAINBAR As String = ""
        Dim LATBAR As String = ""
        Dim P1 As Point2D, P2 As Point2D, P3 As Point2D, P4 As Point2D, P5 As Point2D
        Dim Pv1 As Point3D, Pv2 As Point3D
        Dim CEKOUNT As Integer
        ' If the user cancels the prompt, the method leaves before the transaction or the report
        ' file is opened, so there is nothing to clean up.
        Rs = doc.Editor.GetSelection()
        If Rs.Status <> PromptStatus.OK Then Exit Sub
        SS = Rs.Value
        N = SS.Count
        ' Member counters start at 1, so up to 5000 members fit. SKEY is indexed from 0 by
        ' selection position and sized by the selection.
        Dim STELB(5000) As String
        Dim STELBT1(5000) As String
        Dim STELBW(5000) As String
        Dim STELBQ(5000) As String
        Dim STELBT(5000) As String
        Dim STELBV(5000) As String
        Dim FOOT1(5000) As String
        Dim STELBS(5000) As String
        Dim STELCT(5000) As String
        Dim STELCW(5000) As String
        Dim STELCQ(5000) As String
        Dim STELCE(5000) As String
        ' TLTX and TLTY hold the start and end points of accepted beam or column lines. TLTZ holds
        ' the positions of accepted load points.
        Dim TLTX(5000) As Point3d
        Dim TLTY(5000) As Point3d
        Dim TLTZ(5000) As Point3d
        Dim SKEY(N) As SelectedObject
        ' GETEXTDATA fills DATA and PSTY, and the code reads the tagged string from PSTY(1). DATAA
        ' takes each NEXTSTR result: element 0 is passed back as the next start position, and
        ' element 1 is read as the field value.
        Dim DATA(1) As Object
        Dim PSTY(1) As Object
        Dim DATAA(1) As Object
        'CSV method----------------------------------------------------------
        Dim ImportFileName As String = doc.Name
        ' InStrRev finds the last dot, and Left keeps the name up to and including it, so
        ' "plan.dwg" becomes "plan.CSV". With no dot, Countt is 0 and the file name is just "CSV".
        Dim Countt As Integer = InStrRev(ImportFileName, ".", -1, CompareMethod.Text)
        Dim importfilename1 As String = Microsoft.VisualBasic.Left(ImportFileName, Countt) & "CSV"
        'CSV method end ----------------------------------------------------------
        MEMB = pfdespro.memb
        LZV = pfdespro.lzv
        UZV = pfdespro.uzv
        ' Every GetObject below opens for read. The Finally block disposes the transaction even
        ' when an exception cuts the loops short.
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Try
        ' IFOOT and ICOLUMN are reset here. In the footing branch IFOOT is both the count and the
        ' last used slot, starting from index 1.
        IFOOT = 0
        ICOLUMN = 0
        '----FOOTING----
        If MEMB = "FOOT" Then
            ' Only lightweight polylines are considered as footings. Other entity classes in the
            ' selection are skipped silently.
            For CEKOUNT = 0 To N - 1
                SKEY(CEKOUNT) = SS.Item(CEKOUNT)
                Dim oid As ObjectId = SKEY(CEKOUNT).ObjectId
                Dim classm As String
                classm = oid.ObjectClass.DxfName
                If classm = "LWPOLYLINE" Then
                    Dim DBOG As DBObject = tr.GetObject(SKEY(CEKOUNT).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim POLY As Polyline = DBOG
                    'check for xdata------------
                    GETEXTDATA(DBOG, DATA, PSTY, "VALLETRO")
                    If InStr(1, PSTY(1), "FOOT", CompareMethod.Text) Then
                        IFOOT = IFOOT + 1
                        ' The footing outline is read from its first four vertices. A polyline
                        ' with fewer vertices makes GetPoint2dAt throw, and that ends the command
                        ' through the Finally block.
                        P1 = POLY.GetPoint2dAt(0)
                        P2 = POLY.GetPoint2dAt(1)
                        P3 = POLY.GetPoint2dAt(2)
                        P4 = POLY.GetPoint2dAt(3)
                        ' Format rounds each coordinate to three decimals as a string, which
                        ' converts back to Double implicitly when the point is built.
                        P1 = New Point2D(Format(P1.X, "#0.000"), Format(P1.Y, "#0.000"))
                        P2 = New Point2D(Format(P2.X, "#0.000"), Format(P2.Y, "#0.000"))
                        P3 = New Point2D(Format(P3.X, "#0.000"), Format(P3.Y, "#0.000"))
                        P4 = New Point2D(Format(P4.X, "#0.000"), Format(P4.Y, "#0.000"))
                        ' The centre takes X from the midpoint of vertices 1 and 2, and Y from the
                        ' midpoint of vertices 1 and 3. Example: P1=(0,0), P2=(2,0), P3=(2,3) give
                        ' (1,1.5).
                        P5 = New Point2D((P1.X + P2.X) / 2, (P1.Y + P3.Y) / 2)
                        P5 = New Point2D(Format(P5.X, "#0.000"), Format(P5.Y, "#0.000"))
                        STELB(IFOOT) = PSTY(1)
                        ' When ECC is present, the two values after it are subtracted from the
                        ' centre. The start position I+4 skips the three tag letters and one
                        ' separator. Example: centre (1,1.5) with ECC 0.2 and 0.1 becomes
                        ' (0.8,1.4).
                        I = InStr(1, STELB(IFOOT), "ECC", CompareMethod.Text)
                        If I Then
                            DATAA = NEXTSTR(STELB(IFOOT), I + 4, "^")
                            CX1 = DATAA(1)
                            DATAA = NEXTSTR(STELB(IFOOT), DATAA(0), "^")
                            CY = DATAA(1)
                            P5 = New Point2D(P5.X - CX1, P5.Y - CY)
                        End If
                        ' FOOT1 keeps the centre as "x^y^", the form GRIDP takes here and again
                        ' for column points.
                        FOOT1(IFOOT) = Format(P5.X, "#0.000") & "^" & Format(P5.Y, "#0.000") & "^"
                    End If
                End If
            Next
            ' IG freezes the footing count. With no tagged footings, the file is still opened for
            ' Append and closed, and nothing is written to it.
            IG = IFOOT
            ' Append keeps earlier reports in the same file, so repeated runs add blocks after the
            ' previous ones.
            FileOpen(12, importfilename1, Microsoft.VisualBasic.OpenMode.Append)
            For I = 1 To IG
                ' Doubled quotes produce quoted CSV cells. The trailing commas pad each row to
                ' four columns, and vbLf ends the row because Print adds no line break of its own.
                Print(12, """DESIGN OF FOOTING:""" & ",""" & GRIDP(FOOT1(I)) & Chr(34) & ",," & vbLf)
                Print(12, """TYPE OF FOOTING:""" & ",,," & vbLf)
                ' The first caret field chooses the type label. A code other than the four listed
                ' prints no label row.
                SO = NthField(STELB(I), 1, "^")
                If SO = "ISFOOT" Then
                    Print(12, """ISOLATED SQUARE FOOTING""" & ",,," & vbLf)
                End If
                If SO = "IRFOOT" Then
                    Print(12, """ISOLATED RECTANGULAR; FOOTING""" & ",,," & vbLf)
                End If
                If SO = "IEFOOT" Then
                    Print(12, """ISOLATED ECCENTRIC FOOTING""" & ",,," & vbLf)
                End If
                If SO = "ICFOOT" Then
                    Print(12, """ISOLATED CORNER FOOTING""" & ",,," & vbLf)
                End If
                ' SUBSTR looks values up by tag. Its results are converted implicitly to Single,
                ' so a non-numeric value makes the assignment throw.
                LFT = SUBSTR(STELB(I), "LFT", "^")
                SBC = SUBSTR(STELB(I), "SBC", "^")
                Print(12, """LOAD ON FOOTING=""" & "," & CONVAL(LFT, 8, 0) & ",KN.," & vbLf & """SBC OF SOIL=""" & "," & CONVAL(SBC, 8, 2) & ",KN/M2," & vbLf)
                ' ELX is the footing length and ELY the width in metres, SOILP the soil pressure in
                ' kN/m2 (SP).
                ELX = SUBSTR(STELB(I), "ELX", "^")
                ELY = SUBSTR(STELB(I), "ELY", "^")
                SOILP = SUBSTR(STELB(I), "SP", "^")
                Print(12, """Lx Length OF FOOTING=""" & "," & CONVAL(ELX, 5, 2) & ",M.," & vbLf & """Ly Width of footing""" & "," & CONVAL(ELY, 5, 2) & ",M.," & vbLf & """SOIL PRESSURE=""" & "," & CONVAL(SOILP, 7, 2) & ",KN/M2," & vbLf)
                ' TOPBX, TOPBY, DX1, DY1, DF and DF1 are millimetres. They are divided by 1000 or 2000
                ' wherever they are combined with the metre values above.
                TOPBX = SUBSTR(STELB(I), "BX", "^")
                TOPBY = SUBSTR(STELB(I), "BY", "^")
                COLTYP = SUBSTR(STELB(I), "TP", "^")
                DX1 = SUBSTR(STELB(I), "DX", "^")
                DY1 = SUBSTR(STELB(I), "DY", "^")
                DF = SUBSTR(STELB(I), "DFF", "^")
                DF1 = SUBSTR(STELB(I), "DF1", "^")
                NX = SUBSTR(STELB(I), "NRX", "^")
                DSX = SUBSTR(STELB(I), "DRX", "^")
                SPCX = SUBSTR(STELB(I), "SPCX", "^")
                NY = SUBSTR(STELB(I), "NRY", "^")
                DSY = SUBSTR(STELB(I), "DRY", "^")
                SPCY = SUBSTR(STELB(I), "SPCY", "^")
                ' The eccentricity is reset for each footing, so a value from the previous footing
                ' cannot carry over when this one has no ECC tag.
                ECX = 0
                ECY = 0
                ' This parses the same two ECC values as the centre shift above. Here they only
                ' choose which moment formula applies.
                V = InStr(1, STELB(I), "ECC", CompareMethod.Text)
                If V Then
                    DATAA = NEXTSTR(STELB(I), V + 4, "^")
                    ECX = DATAA(1)
                    DATAA = NEXTSTR(STELB(I), DATAA(0), "^")
                    ECY = DATAA(1)
                End If
                ' This is the cantilever moment of soil pressure about the column face: pressure
                ' times width times projection squared, over two. A centred column projects ELX/2
                ' less half the column size, and DX1/2000 turns millimetres into that half width
                ' in metres. Example: SOILP=150, ELY=2, ELX=2 and DX1=400 give 150*2*(1-0.2)^2/2 = 96
                ' kN.m.
                If ECX = 0 Then
                    MOMX = SOILP * ELY * (ELX / 2 - DX1 / 2000) ^ 2 / 2
                End If
                ' This mirrors the X case with the axes swapped: footing length ELX times the
                ' squared Y projection.
                If ECY = 0 Then
                    MOMY = SOILP * ELX * (ELY / 2 - DY1 / 2000) ^ 2 / 2
                End If
                ' With an eccentricity the projection is the whole length less half the column
                ' size.
                If ECX <> 0 Then
                    ' With the numbers from the centred example (SOILP=150, ELY=2, ELX=2,
                    ' DX1=400), this gives 150*2*(2-0.2)^2/2 = 486 kN.m. A nonzero ECX or ECY of
                    ' either sign switches the formula.
                    MOMX = SOILP * ELY * (ELX - DX1 / 2000) ^ 2 / 2
                End If
                If ECY <> 0 Then
                    MOMY = SOILP * ELX * (ELY - DY1 / 2000) ^ 2 / 2
                End If
                Print(12, """MOMENT ALONG X-DIRN.=""" & "," & CONVAL(MOMX, 10, 2) & ",KN.M.," & vbLf)
                Print(12, """MOMENT ALONG Y-DIRN.=""" & "," & CONVAL(MOMY, 10, 2) & ",KN.M.," & vbLf)
                Print(12, """DEPTH OF FOOTING=""" & "," & CONVAL(DF, 5, 0) & ",mm.," & vbLf & """EDGE DEPTH=""" & "," & CONVAL(DF1, 5, 0) & ",mm.," & vbLf)
                Print(12, """Bx TOP length OF FOOTING=""" & "," & CONVAL(TOPBX, 5, 0) & ",mm.," & vbLf & """By TOP width OF FOOTING=""" & "," & CONVAL(TOPBY, 5, 0) & ",mm.," & vbLf)
                ' A COLTYP of 1 prints both column sizes, and 2 prints DX1 as the diameter. Any
                ' other value prints no column size.
                If COLTYP = 1 Then
                    Print(12, """Dx SIZE OF COLUMN=""" & "," & CONVAL(DX1, 5, 0) & ",mm.," & vbLf & """Dy SIZE OF COLUMN=""" & "," & CONVAL(DY1, 5, 0) & ",mm.," & vbLf)
                End If
                If COLTYP = 2 Then
                    Print(12, """DIAMETER OF COLUMN=""" & "," & CONVAL(DX1, 5, 0) & ",mm.," & vbLf)
                End If
                ' The bar strings are joined from Single values without formatting. Example: NX=8,
                ' DSX=12 and SPCX=150 give "8#12@150mm.".
                Print(12, """REINFORCEMENT ALONG X-DIRECTION=""" & "," & NX & "#" & DSX & "@" & SPCX & "mm.,," & vbLf)
                Print(12, """REINFORCEMENT ALONG Y-DIRECTION=""" & "," & NY & "#" & DSY & "@" & SPCY & "mm.,," & vbLf)
                ' Punching stress in N/mm2 is the soil pressure on the footing area outside the
                ' column, times 1000 to turn kN into N, divided by column perimeter times full
                ' depth in mm. Example: SOILP=150, a 2 m x 2 m footing, a 400 x 400 column and DF=500
                ' give 150*3.84*1000/(1600*500) = 0.72.
                PUX1 = SOILP * (ELX * ELY - DX1 / 1000 * (DY1 / 1000)) * 1000 / ((2 * DX1 + 2 * DY1) * DF)
                ' PUY1 starts as the full depth less 40 mm. Below, it is reduced to the depth at
                ' the shear section.
                PUY1 = DF - 40
                ' PUZ is half the length less the top length, in metres. PUZX is the soil force in
                ' kN on a strip of that length across the full width ELY.
                PUZ = ELX / 2 - TOPBX / 1000
                PUZX = SOILP * PUZ * ELY
                ' PUX2 is half the length less half the top length, the run over which depth and
                ' width change from their outer values to their top values.
                PUX2 = ELX / 2 - TOPBX / 2000
                ' Depth and width at the shear section shrink in the ratio PUZ/PUX2. The depth
                ' goes from DF-40 towards DF1-40, and the width from the full footing width
                ' towards the top width TOPBY.
                PUX3 = (DF - DF1) / PUX2 * PUZ
                PUY1 = PUY1 - PUX3
                PUX4 = (ELY * 1000 - TOPBY) / PUX2 * PUZ
                PUX4 = ELY * 1000 - PUX4
                ' Worked example: ELX=ELY=2, TOPBX=TOPBY=500, DF=500, DF1=200, SOILP=150. Then
                ' PUZ=0.5, PUZX=150, PUX2=0.75, PUX3=300/0.75*0.5=200, PUY1=460-200=260,
                ' PUX4=2000-1000=1000, and PUY2=150*1000/(260*1000)=0.58 N/mm2.
                PUY2 = PUZX * 1000 / (PUY1 * PUX4)
                ' The limits in the labels are fixed text. PUX1 and PUY2 are printed without being
                ' compared to them.
                Print(12, """PUNCHING SHEAR STRESS(<2.8N/mm2)=""" & "," & CONVAL(PUX1, 5, 2) & ",N/mm2," & vbLf)
                Print(12, """DIAGONAL SHEAR STRESS(<0.39N/mm2)=""" & "," & CONVAL(PUY2, 5, 2) & ",N/mm2," & vbLf)
            Next
            ' This closes the file after all footings. The Finally block calls FileClose(12) again
            ' after every branch.
            FileClose(12)
        End If
        '----BEAM----
        If MEMB = "BEAM" Then
            ' Beams are LINE entities whose xdata tag contains BEAM.
            For CEKOUNT = 0 To N - 1
                SKEY(CEKOUNT) = SS.Item(CEKOUNT)
                Dim oid As ObjectId = SKEY(CEKOUNT).ObjectId
                Dim classm As String
                classm = oid.ObjectClass.DxfName
                If classm = "LINE" Then
                    Dim DBOG As DBObject = tr.GetObject(SKEY(CEKOUNT).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim PersonalLine As Line = DBOG
                    Pv1 = PersonalLine.StartPoint
                    Pv2 = PersonalLine.EndPoint
                    Pv1 = New Point3D(Format((Pv1.X), "#0.000"), Format(Pv1.Y, "#0.000"), Format(Pv1.Z, "#0.000"))
                    Pv2 = New Point3D(Format(Pv2.X, "#0.000"), Format(Pv2.Y, "#0.000"), Format(Pv2.Z, "#0.000"))
                    'check for xdata------------
                    GETEXTDATA(DBOG, DATA, PSTY, "VALLETRO")
                    If InStr(1, PSTY(1), "BEAM", CompareMethod.Text) Then
                        ' Both end Z values must lie within LZV to UZV inclusive. Example: LZV=0
                        ' and UZV=3 accept ends at Z=3 but reject an end at 3.5.
                        If LZV <= Pv1.Z And UZV >= Pv1.Z And LZV <= Pv2.Z And UZV >= Pv2.Z Then
                            IBEAM = IBEAM + 1
                            TLTX(IBEAM) = Pv1
                            TLTY(IBEAM) = Pv2
                            ' The tagged string must be copied before the next GETEXTDATA call,
                            ' because each call overwrites PSTY.
                            STELB(IBEAM) = PSTY(1)
                            GETEXTDATA(DBOG, DATA, PSTY, "ELTAVIO")
                            STELBT1(IBEAM) = PSTY(1)
                            'WIND data (if any) here from WL structure
                            If InStr(1, STELB(IBEAM), ";WL^", CompareMethod.Text) Then
                                GETEXTDATA(DBOG, DATA, PSTY, "CADMAXW")
                                STELBW(IBEAM) = PSTY(1)
                            Else
                                STELBW(IBEAM) = ""
                            End If
                            If InStr(1, STELB(IBEAM), ";EL^", CompareMethod.Text) Then
                                GETEXTDATA(DBOG, DATA, PSTY, "CADMAXQ")
                                STELBQ(IBEAM) = PSTY(1)
                            Else
                                STELBQ(IBEAM) = ""
                            End If
                            GETEXTDATA(DBOG, DATA, PSTY, "CADMAX2")
                            STELBT(IBEAM) = PSTY(1)
                            GETEXTDATA(DBOG, DATA, PSTY, "CADMAX3")
                            STELBV(IBEAM) = PSTY(1)
                            ' Each beam is passed on as soon as it is accepted. This branch never
                            ' opens file 12 itself, so all beam output goes through PROBEAM using
                            ' the file name.
                            Call PROBEAM(importfilename1, TLTX(IBEAM), TLTY(IBEAM), STELB(IBEAM), STELBT1(IBEAM), STELBW(IBEAM), STELBQ(IBEAM), STELBT(IBEAM), STELBV(IBEAM), 2)
                        End If
                    End If
                End If
            Next
        End If
        '----COLUMN----
        If MEMB = "COLUMN" Then
            ' Column lines go into TLTX, TLTY and STELBS under the IBEAM counter. Load points
            ' tagged TLD go into TLTZ and the STELC arrays under ICOLUMN. A selection may mix both
            ' kinds.
            For CEKOUNT = 0 To N - 1
                SKEY(CEKOUNT) = SS.Item(CEKOUNT)
                Dim oid As ObjectId = SKEY(CEKOUNT).ObjectId
                Dim classm As String
                classm = oid.ObjectClass.DxfName
                If classm = "LINE" Then
                    Dim DBOG As DBObject = tr.GetObject(SKEY(CEKOUNT).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim PersonalLine As Line = DBOG
                    Pv1 = PersonalLine.StartPoint
                    Pv2 = PersonalLine.EndPoint
                    Pv1 = New Point3D(Format((Pv1.X), "#0.000"), Format(Pv1.Y, "#0.000"), Format(Pv1.Z, "#0.000"))
                    Pv2 = New Point3D(Format(Pv2.X, "#0.000"), Format(Pv2.Y, "#0.000"), Format(Pv2.Z, "#0.000"))
                    'check for xdata------------
                    GETEXTDATA(DBOG, DATA, PSTY, "VALLETRO")
                    If InStr(1, PSTY(1), "COLUMN", CompareMethod.Text) Then
                        ' Column lines use the same inclusive Z test on both ends as beams.
                        If LZV <= Pv1.Z And UZV >= Pv1.Z And LZV <= Pv2.Z And UZV >= Pv2.Z Then
                            IBEAM = IBEAM + 1
                            TLTX(IBEAM) = Pv1
                            TLTY(IBEAM) = Pv2
                            STELBS(IBEAM) = PSTY(1)
                        End If
                    End If
                End If
                If classm = "POINT" Then
                    Dim DBOG As DBObject = tr.GetObject(SKEY(CEKOUNT).ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    Dim PersonalPoint As DBPoint = DBOG
                    Pv1 = PersonalPoint.Position
                    Pv1 = New Point3D(Format((Pv1.X), "#0.000"), Format(Pv1.Y, "#0.000"), Format(Pv1.Z, "#0.000"))
                    GETEXTDATA(DBOG, DATA, PSTY, "VALLETRO")
                    ' A point qualifies only when its VALLETRO string contains TLD, and only its
                    ' own Z is tested against the range.
                    INOD = InStr(1, PSTY(1), "TLD", CompareMethod.Text)
                    If INOD Then
                        If LZV <= Pv1.Z And UZV >= Pv1.Z Then
                            ICOLUMN = ICOLUMN + 1
                            TLTZ(ICOLUMN) = Pv1
                            STELCT(ICOLUMN) = PSTY(1)
                            'WIND data (if any) here from WL structure
                            I = InStr(1, STELCT(ICOLUMN), ";WL", CompareMethod.Text)
                            If I Then
                                GETEXTDATA(DBOG, DATA, PSTY, "CADMAXW")
                                STELCW(ICOLUMN) = PSTY(1)
                            Else
                                STELCW(ICOLUMN) = ""
                            End If
                            I = InStr(1, STELCT(ICOLUMN), ";EL", CompareMethod.Text)
                            If I Then
                                GETEXTDATA(DBOG, DATA, PSTY, "CADMAXQ")
                                STELCQ(ICOLUMN) = PSTY(1)
                            Else
                                STELCQ(ICOLUMN) = ""
                            End If
                            GETEXTDATA(DBOG, DATA, PSTY, "ELTAVIO")
                            STELCE(ICOLUMN) = PSTY(1)
                        End If
                    End If
                End If
            Next
            IG = IBEAM
            IG6 = ICOLUMN
            FileOpen(12, importfilename1, Microsoft.VisualBasic.OpenMode.Append)
            ' For each column line, the matching load points are those with exactly its start X
            ' and Y. Exact equality works here because both sides were rounded to three decimals
            ' above.
            For I = 1 To IG
                LCCOL = 0
                For J = 1 To IG6
                    If TLTX(I).X = TLTZ(J).X And TLTX(I).Y = TLTZ(J).Y Then
                        LCCOL = LCCOL + 1
                        ECOLN1(LCCOL) = J
                    End If
                Next
                'LCCOL is no of columns supporting a beam in question
                For J = 1 To LCCOL
                    ' This is an exchange sort that puts the matched points in ascending Z.
                    ' Example: Z values 6, 0, 3 become 0, 6, 3 after J=1 and 0, 3, 6 after J=2.
                    For K = J + 1 To LCCOL
                        If TLTZ(ECOLN1(K)).Z < TLTZ(ECOLN1(J)).Z Then
                            JNODC = ECOLN1(K)
                            ECOLN1(K) = ECOLN1(J)
                            ECOLN1(J) = JNODC
                        End If
                    Next
                Next
                ' N points give N-1 spans between neighbours. With zero or one matched point the
                ' loop does not run, and that column line writes nothing.
                LCOLL = LCCOL - 1
                For J = 1 To LCOLL
                    ' TEXT1 has the same "x^y^" form as FOOT1, so GRIDP gets one format for both
                    ' footings and columns.
                    TEXT1 = CStr(TLTZ(ECOLN1(J)).X) + "^" + CStr(TLTZ(ECOLN1(J)).Y) + "^"
                    ' The heading names the span by its lower and upper Z. The span's loads and
                    ' design data come from the upper point, J+1.
                    Print(12, "DESIGN DETAILS OF COLUMN:" & GRIDP(TEXT1) & "-" & CStr(TLTZ(ECOLN1(J)).Z) & "-" & CStr(TLTZ(ECOLN1(J + 1)).Z) & ",,," & vbLf)
                    INOD = InStr(1, STELCT(ECOLN1(J + 1)), "TLD", CompareMethod.Text)
                    ' The member number is printed only when TLD is not at the very start of the
                    ' string. It is taken from caret field 2 as an Integer.
                    If INOD <> 0 And INOD > 1 Then
                        JTLD = NthField(STELCT(ECOLN1(J + 1)), 2, "^")
                        Print(12, """STAAD ANALYSIS MEMBER NO:""" & "," & JTLD & ",," & vbLf)
                    End If
                    ' The section shape comes from field 2 of the column line's string. For "R",
                    ' fields 3 to 5 are width, depth and angle; for "C", field 3 is the diameter.
                    ' PUX2 and PUZ are reused to hold these sizes for the steel area later.
                    If NthField(STELBS(I), 2, "^") = "R" Then
                        PUX2 = NthField(STELBS(I), 3, "^")
                        PUZ = NthField(STELBS(I), 4, "^")
                        PUZX = NthField(STELBS(I), 5, "^")
                        Print(12, """Dx WIDTH OF COLUMN=""" & "," & PUX2 & ",mm.," & vbLf & """Dy DEPTH OF COLUMN=""" & "," & PUZ & ",mm.," & vbLf & """ANGLE OF ORIENTATION=""" & "," & PUZX & ",DEG," & vbLf)
                    End If
                    If NthField(STELBS(I), 2, "^") = "C" Then
                        PUX2 = NthField(STELBS(I), 3, "^")
                        Print(12, """DIAMETER OF COLUMN:""" & "," & PUX2 & ",mm.," & vbLf)
                    End If
                    ' The two values after TLD on the upper point are read as dead and live axial
                    ' loads.
                    INOD = InStr(1, STELCT(ECOLN1(J + 1)), "TLD", CompareMethod.Text)
                    DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), INOD + 4, "^")
                    PD1 = DATAA(1)
                    DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                    PL1 = DATAA(1)
                    Print(12, "RESULTS AFTER ANALYSIS:,,," & vbLf)
                    Print(12, """AXIAL LOADS:""" & ",,," & vbLf & """PDL-DEAD LOAD=""" & "," & CONVAL(PD1, 10, 2) & ",KN.," & vbLf & """PLL-LIVE LOAD=""" & "," & CONVAL(PL1, 10, 2) & ",KN.," & vbLf)
                    ' The DMU and LMU tags are read from the lower point. Of the four values after
                    ' each tag, the second and fourth are printed as the X and Y moments.
                    V = InStr(1, STELCT(ECOLN1(J)), "DMU", CompareMethod.Text)
                    If V Then
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), V + 4, "^")
                        ABM = "DMU " & DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), DATAA(0), "^")
                        ABM1 = DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), DATAA(0), "^")
                        ABM = ABM & " " & DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), DATAA(0), "^")
                        ABM2 = DATAA(1)
                        Print(12, """D.L.M.FROM LOWER TO UPPER:""" & ",,," & vbLf & """Mdx1=""" & "," & ABM1 & ",KN.M.," & vbLf & """Mdy1=""" & "," & ABM2 & ",KN.M.," & vbLf)
                    End If
                    V = InStr(1, STELCT(ECOLN1(J)), "LMU", CompareMethod.Text)
                    If V Then
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), V + 4, "^")
                        ABM = "LMU " & DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), DATAA(0), "^")
                        ABM1 = DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), DATAA(0), "^")
                        ABM = ABM & " " & DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J)), DATAA(0), "^")
                        ABM2 = DATAA(1)
                        Print(12, """L.L.M.FROM LOWER TO UPPER:""" & ",,," & vbLf & """Mlx1=""" & "," & ABM1 & ",KN.M.," & vbLf & """Mly1=""" & "," & ABM2 & ",KN.M.," & vbLf)
                    End If
                    V = InStr(1, STELCT(ECOLN1(J + 1)), "DMD", CompareMethod.Text)
                    If V Then
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), V + 4, "^")
                        ' For DMD and LMD on the upper point, the first and third values are
                        ' skipped, and the second and fourth are kept.
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                        ABM1 = DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                        ABM2 = DATAA(1)
                        Print(12, """D.L.M.FROM UPPER TO LOWER:""" & ",,," & vbLf & """Mdx2=""" & "," & ABM1 & ",KN.M.," & vbLf & """Mdy2=""" & "," & ABM2 & ",KN.M.," & vbLf)
                    End If
                    V = InStr(1, STELCT(ECOLN1(J + 1)), "LMD", CompareMethod.Text)
                    If V Then
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), V + 4, "^")
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                        ABM1 = DATAA(1)
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                        DATAA = NEXTSTR(STELCT(ECOLN1(J + 1)), DATAA(0), "^")
                        ABM2 = DATAA(1)
                        Print(12, """L.L.M.FROM UPPER TO LOWER:""" & ",,," & vbLf & """Mlx2=""" & "," & ABM1 & ",KN.M.," & vbLf & """Mly2=""" & "," & ABM2 & ",KN.M.," & vbLf)
                    End If
                    ' All six values start at "0", so the CSng comparisons below always have
                    ' numbers even when FMU, FMD or the upper point's data is missing.
                    ABM1 = "0"
                    ABM5 = "0"
                    ABM2 = "0"
                    ABM6 = "0"
                    ABM3 = "0"
                    ABM4 = "0"
                    ' The wind block is printed only when the lower point has wind data. The upper
                    ' point is consulted only inside this block.
                    If STELCW(ECOLN1(J)) <> "" Then
                        ABM11 = STELCW(ECOLN1(J))
                        ' Field 2 of the wind string is taken as the axial force, and the FMU and
                        ' FMD values give the moments.
                        ABM1 = NthField(ABM11, 2, "^")
                        V = InStr(1, ABM11, "FMU", CompareMethod.Text)
                        If V Then
                            DATAA = NEXTSTR(ABM11, V + 4, "^")
                            DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                            ABM2 = DATAA(1)
                            DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                            DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                            ABM3 = DATAA(1)
                        End If
                        If STELCW(ECOLN1(J + 1)) <> "" Then
                            ABM11 = STELCW(ECOLN1(J + 1))
                            ABM5 = NthField(ABM11, 2, "^")
                            V = InStr(1, ABM11, "FMD", CompareMethod.Text)
                            If V Then
                                DATAA = NEXTSTR(ABM11, V + 4, "^")
                                DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                                ABM6 = DATAA(1)
                                DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                                DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                                ABM4 = DATAA(1)
                            End If
                        End If
                        ' Each printed value is the larger of the lower and upper readings,
                        ' compared as signed numbers. Example: "12.5" against "9" keeps 12.5, but
                        ' -20 against 5 keeps 5.
                        If CSng(ABM1) > CSng(ABM5) Then
                            ABM1D = ABM1
                        Else
                            ABM1D = ABM5
                        End If
                        If CSng(ABM2) > CSng(ABM6) Then
                            ABM2D = ABM2
                        Else
                            ABM2D = ABM6
                        End If
                        If CSng(ABM3) > CSng(ABM4) Then
                            ABM3D = ABM3
                        Else
                            ABM3D = ABM4
                        End If
                        Print(12, """WIND FORCES:""" & ",,," & vbLf)
                        Print(12, """AXIAL FORCE DUE TO WIND=""" & "," & ABM1D & ",KN.," & vbLf & """Mwx=""" & "," & ABM2D & ",KN.M.," & vbLf & """Mwy=""" & "," & ABM3D & ",KN.M.," & vbLf)
                    End If
                    ' The reset repeats for the earthquake block, which follows the same
                    ' lower-then-upper rules as the wind block.
                    ABM1 = "0"
                    ABM5 = "0"
                    ABM2 = "0"
                    ABM6 = "0"
                    ABM3 = "0"
                    ABM4 = "0"
                    If STELCQ(ECOLN1(J)) <> "" Then
                        ABM11 = STELCQ(ECOLN1(J))
                        ABM1 = NthField(ABM11, 2, "^")
                        V = InStr(1, ABM11, "FMU", CompareMethod.Text)
                        If V Then
                            DATAA = NEXTSTR(ABM11, V + 4, "^")
                            DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                            ABM2 = DATAA(1)
                            DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                            DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                            ABM3 = DATAA(1)
                        End If
                        If STELCQ(ECOLN1(J + 1)) <> "" Then
                            ABM11 = STELCQ(ECOLN1(J + 1))
                            ABM5 = NthField(ABM11, 2, "^")
                            V = InStr(1, ABM11, "FMD", CompareMethod.Text)
                            If V Then
                                DATAA = NEXTSTR(ABM11, V + 4, "^")
                                DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                                ABM6 = DATAA(1)
                                DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                                DATAA = NEXTSTR(ABM11, DATAA(0), "^")
                                ABM4 = DATAA(1)
                            End If
                        End If
                        If CSng(ABM1) > CSng(ABM5) Then
                            ABM1D = ABM1
                        Else
                            ABM1D = ABM5
                        End If
                        If CSng(ABM2) > CSng(ABM6) Then
                            ABM2D = ABM2
                        Else
                            ABM2D = ABM6
                        End If
                        If CSng(ABM3) > CSng(ABM4) Then
                            ABM3D = ABM3
                        Else
                            ABM3D = ABM4
                        End If
                        Print(12, """EQ. FORCES:""" & ",,," & vbLf)
                        Print(12, """AXIAL FORCE DUE TO EQ=""" & "," & ABM1D & ",KN.," & vbLf & """Mqx=""" & "," & ABM2D & ",KN.M.," & vbLf & """Mqy=""" & "," & ABM3D & ",KN.M.," & vbLf)
                    End If
                    ' Field 1 of the design string picks one of ten load-combination labels. Any
                    ' other value prints no combination row.
                    IG1 = NthField(STELCE(ECOLN1(J + 1)), 1, "^")
                    ' The three values after DS1 are printed as the factored Pu, Mux and Muy.
                    INOD = InStr(1, STELCE(ECOLN1(J + 1)), "DS1", CompareMethod.Text)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), INOD + 4, "^")
                    PUX31 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUY31 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUZ31 = DATAA(1)
                    Print(12, """DESIGN PROCEDURE:""" & ",,," & vbLf)
                    If IG1 = 1 Then
                        Print(12, """LOAD COMBINATION:1.5DL+1.5LL""" & ",,," & vbLf)
                    End If
                    If IG1 = 2 Then
                        Print(12, """LOAD COMBINATION:1.5DL+1.5WL""" & ",,," & vbLf)
                    End If
                    If IG1 = 3 Then
                        Print(12, """LOAD COMBINATION:1.5DL-1.5WL""" & ",,," & vbLf)
                    End If
                    If IG1 = 4 Then
                        Print(12, """LOAD COMBINATION:1.5DL+1.5EQ""" & ",,," & vbLf)
                    End If
                    If IG1 = 5 Then
                        Print(12, """LOAD COMBINATION:1.5DL-1.5EQ""" & ",,," & vbLf)
                    End If
                    If IG1 = 6 Then
                        Print(12, """LOAD COMBINATION:1.2DL+1.2LL+1.2WL""" & ",,," & vbLf)
                    End If
                    If IG1 = 7 Then
                        Print(12, """LOAD COMBINATION:1.2DL+1.2LL-1.2WL""" & ",,," & vbLf)
                    End If
                    If IG1 = 8 Then
                        Print(12, """LOAD COMBINATION:1.2DL+1.2LL+1.2EQ""" & ",,," & vbLf)
                    End If
                    If IG1 = 9 Then
                        Print(12, """LOAD COMBINATION:1.2DL+1.2LL-1.2EQ""" & ",,," & vbLf)
                    End If
                    If IG1 = 10 Then
                        Print(12, """LOAD COMBINATION:0.9DL+1.5EQ""" & ",,," & vbLf)
                    End If
                    Print(12, """DESIGN FACTORED LOADS:""" & ",,," & vbLf & """Pu=""" & "," & PUX31 & ",KN.," & vbLf & """Mux=""" & "," & PUY31 & ",KN.M.," & vbLf & """Muy=""" & "," & PUZ31 & ",KN.M.," & vbLf)
                    ' DS2 carries twelve values in fixed order: the two slenderness flags, three
                    ' load ratios, pc, the two chart moments, Puz, Pu/Puz, the exponent and the
                    ' interaction result.
                    IG5 = InStr(1, STELCE(ECOLN1(J + 1)), "DS2", CompareMethod.Text)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), IG5 + 4, "^")
                    IG2 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    IG3 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUX32 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUY32 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUZ32 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PCENT = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    MUX1 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    MUY1 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUZZ = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUZY = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    PUZZX = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    INTRX = DATAA(1)
                    ABM = ""
                    ' A flag of 1 marks that axis as slender. Both flags give
                    ' "SLENDER-X+SLENDER-Y", only Y gives "+SLENDER-Y", and neither prints Short
                    ' Column.
                    If IG2 = 1 Then
                        ABM = "SLENDER-X"
                    End If
                    If IG3 = 1 Then
                        ABM = ABM & "+SLENDER-Y"
                    End If
                    If ABM = "" Then
                        Print(12, """Short Column" & Chr(34) & ",,," & vbLf)
                    Else
                        Print(12, """Long Column-""" & ABM & ",,," & vbLf)
                    End If
                    If NthField(STELBS(I), 2, "^") = "C" Then
                        ' For a circular column the area is pc percent of the gross area, 0.785 (pi/4)
                        ' times the diameter squared, as in DESPROC. Example: pc=0.3 and D=400 give
                        ' 0.003*0.785*160000 = 377 mm2.
                        AREQ = PCENT / 100 * 0.785 * PUX2 ^ 2
                        Print(12, """Pu/FckD2=""" & "," & CONVAL(PUX32, 5, 3) & ",," & vbLf & """Mux/FckD3=""" & "," & CONVAL(PUY32, 5, 3) & ",," & vbLf & """Muy/FckD3=""" & "," & CONVAL(PUZ32, 5, 3) & ",," & vbLf)
                        Print(12, """pc=""" & "," & PCENT & ",," & vbLf & """Areq=""" & "," & CONVAL(AREQ, 8, 0) & ",mm2," & vbLf)
                        Print(12, """FROM CHARTS Mux1/FckD3=""" & "," & CONVAL(MUX1, 5, 3) & ",," & vbLf & """Muy1/FckD3=""" & "," & CONVAL(MUY1, 5, 3) & ",," & vbLf)
                    Else
                        ' For a rectangular section, the area is pc percent of width times depth.
                        ' Example: pc=1.2 with 300 x 450 gives 0.012*135000 = 1620 mm2.
                        AREQ = PCENT / 100 * PUX2 * PUZ
                        Print(12, """Pu/Fckbd=""" & "," & CONVAL(PUX32, 5, 3) & ",," & vbLf & """Mux/Fckbd2=""" & "," & CONVAL(PUY32, 5, 3) & ",," & vbLf & """Muy/Fckbd2=""" & "," & CONVAL(PUZ32, 5, 3) & ",," & vbLf)
                        Print(12, """pc=""" & "," & PCENT & ",," & vbLf & """Areq=""" & "," & CONVAL(AREQ, 8, 0) & ",mm2," & vbLf)
                        Print(12, """FROM CHARTS""" & ",,," & vbLf & """Mux1/Fckbd2=""" & "," & CONVAL(MUX1, 5, 3) & ",," & vbLf & """Muy1/Fckbd2=""" & "," & CONVAL(MUY1, 5, 3) & ",," & vbLf)
                    End If
                    Print(12, """Puz=""" & "," & PUZZ & ",KN.," & vbLf & """Pu/Puz=""" & "," & PUZY & ",," & vbLf & """ALFA=""" & "," & PUZZX & ",," & vbLf)
                    ' The trailing text is fixed. INTRX is printed as read and is not compared
                    ' with 1.0.
                    Print(12, """(Mux/Mux1)^ALFA+(Muy/Muy1)^ALFA=""" & "," & INTRX & ",< 1.0 HENCE SAFE," & vbLf)
                    V = InStr(1, STELCE(ECOLN1(J + 1)), "DS3", CompareMethod.Text)
                    ' DS3 has two skipped values first. Then come the steel area, two main bar
                    ' groups printed as NBAR1#DBAR1 and NBAR2#DBAR2, then tie size and tie spacing.
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), V + 4, "^")
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    ASTEEL = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    NBAR1 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    DBAR1 = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    ' An empty field is taken as 0, because assigning an empty string to an
                    ' Integer throws. NBAR2 = 0 then selects the single-group text.
                    If DATAA(1) <> "" Then
                        NBAR2 = DATAA(1)
                    End If
                    If DATAA(1) = "" Then
                        NBAR2 = 0
                    End If
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    If DATAA(1) <> "" Then
                        DBAR2 = DATAA(1)
                    End If
                    If DATAA(1) = "" Then
                        DBAR2 = 0
                    End If
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    ' The tie diameter and spacing follow the two bar groups and are read as
                    ' Integers.
                    TIEDIA = DATAA(1)
                    DATAA = NEXTSTR(STELCE(ECOLN1(J + 1)), DATAA(0), "^")
                    TIESPC = DATAA(1)
                    ' ABM is reused here to hold the finished steel-area row.
                    ABM = """AREA OF STEEL=""," & ASTEEL & ",mm2,"
                    If NBAR2 = 0 Then
                        MAINBAR = "MAIN REINFORCEMENT:" & NBAR1 & "#" & DBAR1 & ",,,"
                    End If
                    If NBAR2 > 0 Then
                        ' With a second group the text joins both groups. Example: 4, 16, 2, 12
                        ' give "4#16+2#12".
                        MAINBAR = "MAIN REINFORCEMENT:" & NBAR1 & "#" & DBAR1 & "+" & NBAR2 & "#" & DBAR2 & ",,,"
                    End If
                    ' LATBAR contains its own vbLf, so a single Print writes two rows. The 110 mm
                    ' ductile spacing is fixed text.
                    LATBAR = "LATERAL REINFORCEMENT: #" & TIEDIA & "TIES AT" & TIESPC & "mm. SPACING,,," & vbLf & "DUCTILE REINFORCEMENT: #" & TIEDIA & "TIES @ 110mm. SPACING 1/6 th Height of column,,,"
                    Print(12, ABM & vbLf)
                    Print(12, MAINBAR & vbLf)
                    Print(12, LATBAR & vbLf)
                Next J
            Next I
            FileClose(12)
        End If
        ' The selection set is disposed, and the transaction is committed only when no exception
        ' occurred. Otherwise Dispose in the Finally block ends it without a commit.
        SS.Dispose()
        tr.Commit()
        Finally
            ' Closing file 12 here also covers an exception thrown while a report block was being
            ' written.
            FileClose(12)
            tr.Dispose()
        End Try
    End Sub
End Class
