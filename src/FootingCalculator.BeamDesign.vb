' Implements the DBEAM command, which designs beams drawn as AutoCAD lines and stores the results
' on each line as extended data. DBEAM collects the selected lines whose VALLETRO record marks
' them as beams inside the form's elevation band, and passes each one's span and records to
' DBEAM1. DBEAM1 returns strings through ByRef arrays, and DBEAM writes them back as CADMAX2 and
' CADMAX3 records on lines found again by their rounded endpoints. DBEAM1 parses keyed,
' ^-separated load records, factors and combines the forces, and raises the depth from the BDEPTH
' table when a span rule needs it. It then builds its result strings with STEEL, STEEL1 and
' STEEL2.
Imports CadmaxForms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Returns the field after the first case-insensitive occurrence of STR2 in STR1, taken from
    ''' element 1 of the NEXTSTR result. The start POS1 + LEN2 + 1 skips the key and one separator
    ''' character: in "A^KEY^12^" the key starts at 3, so reading begins at 7, on "12".
    ''' </summary>
    Public Function SUBSTR(ByVal STR1, ByVal STR2, ByVal SEP) As String
        Dim RET2(1) As Object, LEN2, POS1 As Integer
        LEN2 = Len(STR2)
        POS1 = InStr(1, STR1, STR2, CompareMethod.Text)
        If POS1 <> 0 Then
            RET2 = NEXTSTR(STR1, POS1 + LEN2 + 1, SEP)
            SUBSTR = RET2(1)
        Else
            ' Chr(255) is returned when the key is absent, which keeps that case apart from a key
            ' whose field is empty.
            SUBSTR = (Chr(255))
        End If
    End Function
#Region "DBEAM"
    ''' <summary>
    ''' Form.Show returns at once, so the elevation bounds below are whatever the form holds at that
    ''' moment. All three passes (collect, design, write back) run inside one transaction.
    ''' </summary>
    <CommandMethod("DBEAM")> Public Sub DBEAM()
        BeamDesignForm.Show()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim res As PromptSelectionResult = ed.GetSelection()
        ' A cancelled or empty selection leaves before any transaction is started.
        If res.Status <> PromptStatus.OK Then Exit Sub
        Dim ss As SelectionSet = res.Value
        Dim numentities As Integer = ss.Count


        Dim ids(numentities) As SelectedObject
        Dim ret1(1), ret2(1) As Object, i, ii, j, k As Integer
        Dim elevmax, elevmin As Single
        ' Beam data sits in parallel arrays indexed by j from 1 up to the upper bound of 5000, and
        ' slot 0 is never filled.
        Dim p3d1(5000), p3d2(5000) As Point3d
        Dim leng(5000) As Single
        Dim exdb(5000), exdb1(5000), exdbw(5000), exdbq(5000) As String
        Dim exdb2(5000), exdb3(5000), exdb4(5000) As String

        j = 0
        ' A line qualifies only if both end Z values lie inside this band, bounds included.
        elevmin = BeamDesignForm.elevmin
        elevmax = BeamDesignForm.elevmax

        Using trans As Transaction = db.TransactionManager.StartTransaction

        For i = 0 To numentities - 1
            ids(i) = ss.Item(i)
            Select Case ids(i).ObjectId.ObjectClass.DxfName
                Case "LINE"
                    Dim Obj As DBObject = trans.GetObject(ids(i).ObjectId, OpenMode.ForRead)
                    Dim objline As Line = Obj
                    Dim PT1 As Point3d = objline.StartPoint
                    Dim PT2 As Point3d = objline.EndPoint
                    ' Coordinates go through a three-decimal Format and back, so these points
                    ' equal the ones rebuilt the same way in the write-back pass.
                    PT1 = New Point3d(Format(PT1.X, "#0.000"), Format(PT1.Y, "#0.000"), Format(PT1.Z, "#0.000"))
                    PT2 = New Point3d(Format(PT2.X, "#0.000"), Format(PT2.Y, "#0.000"), Format(PT2.Z, "#0.000"))

                    GETEXTDATA(Obj, ret1, ret2, "VALLETRO")
                    ' At this stage any VALLETRO record that contains BEAM, in any letter case,
                    ' qualifies.
                    If InStr(1, ret2(1), "BEAM", CompareMethod.Text) <> 0 Then
                        If PT1.Z >= elevmin And PT2.Z >= elevmin And PT1.Z <= elevmax And PT2.Z <= elevmax Then
                            j = j + 1
                            p3d1(j) = PT1
                            p3d2(j) = PT2
                            leng(j) = Dist2d(p3d1(j), p3d2(j))
                            exdb(j) = ret2(1)
                            ' ELTAVIO carries the keyed load fields that DBEAM1 parses: KFL, FMD,
                            ' SFD, FML, SFL and FMM.
                            GETEXTDATA(Obj, ret1, ret2, "ELTAVIO")
                            exdb1(j) = ret2(1)
                            ' Wind and seismic records are read only when the VALLETRO record
                            ' holds the ;WL^ or ;EL^ mark. Otherwise the empty string makes DBEAM1 use zero.
                            If InStr(1, exdb(j), ";WL^", CompareMethod.Text) <> 0 Then
                                GETEXTDATA(Obj, ret1, ret2, "CADMAXW")
                                exdbw(j) = ret2(1)
                            Else
                                exdbw(j) = ((""))
                            End If
                            If InStr(1, exdb(j), ";EL^", CompareMethod.Text) <> 0 Then
                                GETEXTDATA(Obj, ret1, ret2, "CADMAXQ")
                                exdbq(j) = ret2(1)
                            Else
                                exdbq(j) = ((""))
                            End If
                        End If
                    End If
            End Select
        Next i
        ' k fixes the number of beams collected, and both later loops run over 1 to k.
        k = j
        For ii = 1 To k
            ' Every argument is ByRef. DBEAM1 fills exdb2, exdb3 and exdb4 for this beam, and
            ' exdb4 stays empty unless the depth was raised.
            DBEAM1(leng(ii), exdb(ii), exdb1(ii), exdbw(ii), exdbq(ii), exdb2(ii), exdb3(ii), exdb4(ii))
        Next ii

        ' The write-back pass reopens each line and rounds its points exactly as the first pass
        ' did, so the coordinate comparison below can match.
        For i = 0 To numentities - 1
            Select Case ids(i).ObjectId.ObjectClass.DxfName
                Case "LINE"
                    Dim Obj As DBObject = trans.GetObject(ids(i).ObjectId, OpenMode.ForRead)
                    Dim objline As Line = Obj
                    Dim PT1 As Point3d = objline.StartPoint
                    Dim PT2 As Point3d = objline.EndPoint
                    PT1 = New Point3d(Format(PT1.X, "#0.000"), Format(PT1.Y, "#0.000"), Format(PT1.Z, "#0.000"))
                    PT2 = New Point3d(Format(PT2.X, "#0.000"), Format(PT2.Y, "#0.000"), Format(PT2.Z, "#0.000"))
                    GETEXTDATA(Obj, ret1, ret2, "VALLETRO")
                    ' Here the first ^ field must equal BEAM, which is stricter than the substring
                    ' test of the first pass. Elevation is not checked again, but only points
                    ' stored under the band can match.
                    If NthField(ret2(1), 1, "^") = "BEAM" Then
                        For ii = 1 To k
                            ' Endpoints must match in the same order, so a reversed line does not
                            ' match. When several stored beams share both points, each writes in
                            ' turn and the last write stands.
                            If p3d1(ii) = PT1 And p3d2(ii) = PT2 Then
                                ' The object was opened ForRead, and it must be upgraded before
                                ' XData can be assigned.
                                Obj.UpgradeOpen()
                                Dim xData As New ResultBuffer
                                ' The VALLETRO record is replaced only for a deepened beam. The new
                                ' BEAM^width^depth^ head is followed by the original record from
                                ' field 4 on.
                                If exdb4(ii) <> "" Then
                                    xData.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                                    xData.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, (exdb4(ii) + NthFieldRemainder(ret2(1), 4, "^"))))
                                    Obj.XData = xData
                                End If

                                ' AutoCAD rejects XData whose application name is not registered
                                ' in the drawing, so both names go to RegApp before they are used.
                                RegApp("CADMAX2")
                                RegApp("CADMAX3")
                                ' xData keeps growing and is assigned again after each pair. The
                                ' final assignment therefore carries the VALLETRO record (when
                                ' present), CADMAX2 and CADMAX3 together.
                                xData.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAX2"))
                                xData.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, exdb2(ii)))
                                Obj.XData = xData
                                xData.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "CADMAX3"))
                                xData.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, exdb3(ii)))
                                Obj.XData = xData

                            End If
                        Next ii
                    End If
            End Select
        Next i
        ss.Dispose()
        ' Without Commit, the transaction is rolled back when the Using block disposes it, and all
        ' XData changes are lost.
        trans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Width, depth and the two end indicators come from fields 2 to 5 of EXDB. Loads come from the
    ''' ELTAVIO, CADMAXW and CADMAXQ records.
    ''' </summary>
    Public Sub DBEAM1(ByRef SPAN As Single, ByRef EXDB As String, ByRef EXDB1 As String, ByRef EXDBW As String, ByRef EXDBQ As String, ByRef EXDB2 As String, ByRef EXDB3 As String, ByRef EXDB4 As String)
        ' All outputs come back through the ByRef strings. EXDB2 holds the factored forces and the
        ' STEEL and STEEL1 strings, EXDB3 holds the size and STEEL2 strings, and EXDB4 holds the
        ' new VALLETRO head.
        Dim MX, BDMIN As Single
        Dim BD(26) As Single
        Dim RET2(1) As Object
        Dim LEN2, II As Integer
        Dim BDCH, DMIN, DTRY As Single
        Dim SB1, SB2, SBM, LX1, STX1 As String
        Dim T1, C1, T2, C2, TM, CM As String
        Dim LENX, MXX, MFIW1, MFIW2, SFIW1, SFIW2, MFIQ1, MFIQ2, SFIQ1, SFIQ2 As Single
        Dim LENY, MYY, VXX, VYY As Single
        Dim JOIND, KOIND, IFTXT As Integer
        Dim MFIX1, MFIX2, SFIX1, SFIX2, MXMIN, MFIXX As Single
        Dim MFIY1, MFIY2, SFIY1, SFIY2 As Single
        Dim BT1, AT1, BT2, AT2, BTM, ATM, MXYY As Single
        Dim LVX1, LVX2, BTOPM1, ATOPM1, BTOPM2, ATOPM2 As Single
        Dim MXX1, MXX2, MXX3, MXX4, MXX5, MYY1, MYY2, MYY3, MYY4, MYY5 As Single
        Dim VXX1, VXX2, VXX3, VXX4, VXX5, VYY1, VYY2, VYY3, VYY4, VYY5 As Single
        Dim MY, LMX, LMY As Single

        ' BD receives the candidate depths, and the depth rules below scan it from index 0 to 26.
        BDEPTH(BD)
        ' Fields convert implicitly to Single and Integer. "BEAM^300^500^1^1" gives width 300,
        ' depth 500 and both end flags set to 1.
        BDCH = NthField(EXDB, 2, "^")
        DMIN = NthField(EXDB, 3, "^")
        ' DTRY keeps the depth as read, so the end of the method can tell whether a rule raised
        ' it.
        DTRY = DMIN
        JOIND = NthField(EXDB, 4, "^")
        KOIND = NthField(EXDB, 5, "^")
        ' InStr gives the position of the key's first letter, so adding 4 skips three letters and
        ' one separator. A missing key gives 0, and reading then starts at character 4. The first
        ' field after KFL is skipped.
        LEN2 = InStr(1, EXDB1, "KFL", CompareMethod.Text)
        RET2 = NEXTSTR(EXDB1, LEN2 + 4, "^")
        RET2 = NEXTSTR(EXDB1, RET2(0), "^")
        IFTXT = RET2(1)
        ' LENY and LENX are read only when the IFTXT field is non-zero.
        If IFTXT <> 0 Then
            RET2 = NEXTSTR(EXDB1, RET2(0), "^")
            LENY = RET2(1)
            RET2 = NEXTSTR(EXDB1, RET2(0), "^")
            LENX = RET2(1)
        End If
        SB1 = "" : SB2 = "" : LX1 = "" : STX1 = "" : T1 = "" : C1 = "" : T2 = "" : C2 = "" : TM = "" : CM = "" : SBM = ""
        MFIX1 = 0 : MFIY1 = 0 : SFIX1 = 0 : SFIY1 = 0 : MFIX2 = 0 : MFIY2 = 0 : SFIX2 = 0 : SFIY2 = 0

        ' FMD, SFD, FML and SFL each hold two values. The first adds to an X quantity and the
        ' second to a Y quantity, and suffix 1 marks the FMD and SFD records while suffix 2 marks
        ' FML and SFL.
        LEN2 = InStr(1, EXDB1, "FMD", CompareMethod.Text)
        RET2 = NEXTSTR(EXDB1, LEN2 + 4, "^")
        MFIX1 = MFIX1 + CSng(RET2(1))
        RET2 = NEXTSTR(EXDB1, RET2(0), "^")
        MFIY1 = MFIY1 + CSng(RET2(1))

        LEN2 = InStr(1, EXDB1, "SFD", CompareMethod.Text)
        RET2 = NEXTSTR(EXDB1, LEN2 + 4, "^")
        SFIX1 = SFIX1 + CSng(RET2(1))
        RET2 = NEXTSTR(EXDB1, RET2(0), "^")
        SFIY1 = SFIY1 + CSng(RET2(1))

        LEN2 = InStr(1, EXDB1, "FML", CompareMethod.Text)
        RET2 = NEXTSTR(EXDB1, LEN2 + 4, "^")
        MFIX2 = MFIX2 + CSng(RET2(1))
        RET2 = NEXTSTR(EXDB1, RET2(0), "^")
        MFIY2 = MFIY2 + CSng(RET2(1))

        LEN2 = InStr(1, EXDB1, "SFL", CompareMethod.Text)
        RET2 = NEXTSTR(EXDB1, LEN2 + 4, "^")
        SFIX2 = SFIX2 + CSng(RET2(1))
        RET2 = NEXTSTR(EXDB1, RET2(0), "^")
        SFIY2 = SFIY2 + CSng(RET2(1))

        ' The first FMM value, MFIXX, chooses the design branch by exact comparison with 0 and
        ' SPAN. The second value starts MXMIN.
        LEN2 = InStr(1, EXDB1, "FMM", CompareMethod.Text)
        RET2 = NEXTSTR(EXDB1, LEN2 + 4, "^")
        MFIXX = RET2(1)
        RET2 = NEXTSTR(EXDB1, RET2(0), "^")
        MXMIN = RET2(1)
        ' In this branch, summed magnitudes get a flat 1.5 factor and any wind or seismic record
        ' is ignored. For example, MFIX1 = -20 and MFIX2 = 12 give MXX = 1.5 × 32 = 48.
        If MFIXX = 0 Or MFIXX = SPAN Then

            MXX = (Math.Abs(MFIX1) + Math.Abs(MFIX2)) * 1.5
            MYY = (Math.Abs(MFIY1) + Math.Abs(MFIY2)) * 1.5
            VXX = (Math.Abs(SFIX1) + Math.Abs(SFIX2)) * 1.5
            VYY = (Math.Abs(SFIY1) + Math.Abs(SFIY2)) * 1.5

            STEEL(MXX, BDCH, DMIN, SB1)
            STEEL(MYY, BDCH, DMIN, SB2)
            ' Fields 4 and 5 of each STEEL result string are taken as the bar values BT and AT.
            BT1 = NthField(SB1, 4, "^")
            AT1 = NthField(SB1, 5, "^")
            BT2 = NthField(SB2, 4, "^")
            AT2 = NthField(SB2, 5, "^")

            If MFIXX = 0 Then
                ' This exchanges BT1 and AT1 and keeps the original order in BTM and ATM. BT1 = 3
                ' and AT1 = 5 become BT1 = 5, AT1 = 3, BTM = 3 and ATM = 5.
                MXMIN = MXX : BTOPM1 = BT1 : ATOPM1 = AT1
                BT1 = ATOPM1 : AT1 = BTOPM1 : BTM = AT1 : ATM = BT1 : SBM = SB1
            End If

            ' If SPAN is 0, both blocks run, and this one overwrites MXMIN, BTM, ATM and SBM.
            If MFIXX = SPAN Then
                MXMIN = MYY : BTOPM2 = BT2 : ATOPM2 = AT2
                BT2 = ATOPM2 : AT2 = BTOPM2 : BTM = AT2 : ATM = BT2 : SBM = SB2
            End If

            LVX1 = Math.Abs(VXX) : LVX2 = Math.Abs(VYY)

            ' Shear steel follows the larger shear magnitude, paired with that side's BT. A tie
            ' goes to the X side, and in the MFIXX = 0 case BT1 already holds the exchanged value.
            If LVX1 >= LVX2 Then
                STEEL1(LVX1, BT1, BDCH, DMIN, LX1, STX1)
            End If

            If LVX1 < LVX2 Then
                STEEL1(LVX2, BT2, BDCH, DMIN, LX1, STX1)
            End If

        Else

            ' Local Singles start at 0. A missing record or missing key therefore leaves the wind
            ' values at zero, and the seismic block below works the same way.
            If EXDBW <> "" Then
                LEN2 = InStr(1, EXDBW, "FMW", CompareMethod.Text)
                If LEN2 <> 0 Then
                    RET2 = NEXTSTR(EXDBW, LEN2 + 4, "^")
                    MFIW1 = Math.Abs(CSng(RET2(1)))
                    RET2 = NEXTSTR(EXDBW, RET2(0), "^")
                    MFIW2 = Math.Abs(CSng(RET2(1)))

                End If
                LEN2 = InStr(1, EXDBW, "SFW", CompareMethod.Text)
                If LEN2 <> 0 Then
                    RET2 = NEXTSTR(EXDBW, LEN2 + 4, "^")
                    SFIW1 = Math.Abs(CSng(RET2(1)))
                    RET2 = NEXTSTR(EXDBW, RET2(0), "^")
                    SFIW2 = Math.Abs(CSng(RET2(1)))

                End If
            Else

                MFIW1 = 0 : MFIW2 = 0 : SFIW1 = 0 : SFIW2 = 0
            End If

            If EXDBQ <> "" Then
                LEN2 = InStr(1, EXDBQ, "FMQ", CompareMethod.Text)
                If LEN2 <> 0 Then
                    RET2 = NEXTSTR(EXDBQ, LEN2 + 4, "^")
                    MFIQ1 = Math.Abs(CSng(RET2(1)))
                    RET2 = NEXTSTR(EXDBQ, RET2(0), "^")
                    MFIQ2 = Math.Abs(CSng(RET2(1)))

                End If
                LEN2 = InStr(1, EXDBQ, "SFQ", CompareMethod.Text)
                If LEN2 <> 0 Then
                    RET2 = NEXTSTR(EXDBQ, LEN2 + 4, "^")
                    SFIQ1 = Math.Abs(CSng(RET2(1)))
                    RET2 = NEXTSTR(EXDBQ, RET2(0), "^")
                    SFIQ2 = Math.Abs(CSng(RET2(1)))
                End If
            Else

                MFIQ1 = 0 : MFIQ2 = 0 : SFIQ1 = 0 : SFIQ2 = 0

            End If

            ' Five combinations are formed per quantity, and MAX with a floor of 0 selects among
            ' them. With X1 = 10, X2 = 6, W1 = 8 and Q1 = 0, the values are 24, 27, 15, 28.8 and
            ' 19.2, and 28.8 governs.
            MXX1 = 1.5 * (Math.Abs(MFIX1) + Math.Abs(MFIX2))
            MXX2 = 1.5 * (Math.Abs(MFIX1) + Math.Abs(MFIW1))
            MXX3 = 1.5 * (Math.Abs(MFIX1) + Math.Abs(MFIQ1))
            MXX4 = 1.2 * (Math.Abs(MFIX1) + Math.Abs(MFIX2) + Math.Abs(MFIW1))
            MXX5 = 1.2 * (Math.Abs(MFIX1) + Math.Abs(MFIX2) + Math.Abs(MFIQ1))

            MXX = MAX(MXX1, MXX2, MXX3, MXX4, MXX5, 0)

            MYY1 = 1.5 * (Math.Abs(MFIY1) + Math.Abs(MFIY2))
            MYY2 = 1.5 * (Math.Abs(MFIY1) + Math.Abs(MFIW2))
            MYY3 = 1.5 * (Math.Abs(MFIY1) + Math.Abs(MFIQ2))
            MYY4 = 1.2 * (Math.Abs(MFIY1) + Math.Abs(MFIY2) + Math.Abs(MFIW2))
            MYY5 = 1.2 * (Math.Abs(MFIY1) + Math.Abs(MFIY2) + Math.Abs(MFIQ2))

            MYY = MAX(MYY1, MYY2, MYY3, MYY4, MYY5, 0)

            VXX1 = 1.5 * (Math.Abs(SFIX1) + Math.Abs(SFIX2))
            VXX2 = 1.5 * (Math.Abs(SFIX1) + Math.Abs(SFIW1))
            VXX3 = 1.5 * (Math.Abs(SFIX1) + Math.Abs(SFIQ1))
            VXX4 = 1.2 * (Math.Abs(SFIX1) + Math.Abs(SFIX2) + Math.Abs(SFIW1))
            VXX5 = 1.2 * (Math.Abs(SFIX1) + Math.Abs(SFIX2) + Math.Abs(SFIQ1))

            VXX = MAX(VXX1, VXX2, VXX3, VXX4, VXX5, 0)

            VYY1 = 1.5 * (Math.Abs(SFIY1) + Math.Abs(SFIY2))
            VYY2 = 1.5 * (Math.Abs(SFIY1) + Math.Abs(SFIW2))
            VYY3 = 1.5 * (Math.Abs(SFIY1) + Math.Abs(SFIQ2))
            VYY4 = 1.2 * (Math.Abs(SFIY1) + Math.Abs(SFIY2) + Math.Abs(SFIW2))
            VYY5 = 1.2 * (Math.Abs(SFIY1) + Math.Abs(SFIY2) + Math.Abs(SFIQ2))

            VYY = MAX(VYY1, VYY2, VYY3, VYY4, VYY5, 0)

            ' Only this branch scales MXMIN here. In the other branch, MXMIN was set from an
            ' already factored MXX or MYY.
            MXMIN = MXMIN * 1.5

            T1 = "" : C1 = "" : T2 = "" : C2 = "" : TM = "" : CM = ""
            SB1 = "" : SB2 = "" : SBM = "" : LX1 = "" : STX1 = ""

            ' This branch designs only when both end flags are 1. Flags equal to 0 are handled by
            ' the blocks after it.
            If JOIND = 1 And KOIND = 1 Then


                ' With both end flags set, the minimum depth is SPAN × 1000 / 18. A span of 6.0
                ' gives 333.3, and the first BD entry at or above that is taken, or the last,
                ' 2000, when none is.
                BDMIN = SPAN * 1000.0 / 18

                If DMIN < BDMIN Then

                    For II = 0 To 26
                        If BD(II) >= BDMIN Then Exit For
                    Next II
                    ' After a full loop without Exit For, II is 27, and Math.Min keeps the index
                    ' at 26.
                    DMIN = BD(Math.Min(II, 26))
                End If

                For II = 1 To 2
                    MX = Math.Abs(MXX)
                    STEEL(MX, BDCH, DMIN, SB1)
                    MX = Math.Abs(MYY)
                    STEEL(MX, BDCH, DMIN, SB2)
                    MX = Math.Abs(MXMIN)
                    STEEL(MX, BDCH, DMIN, SBM)
                Next II

                ' Bar values for the X, Y and MXMIN moments all come from fields 4 and 5 of their
                ' STEEL strings.
                BT1 = NthField(SB1, 4, "^") : AT1 = NthField(SB1, 5, "^") : BT2 = NthField(SB2, 4, "^") : AT2 = NthField(SB2, 5, "^") : BTM = NthField(SBM, 4, "^") : ATM = NthField(SBM, 5, "^")

                LVX1 = Math.Abs(VXX) : LVX2 = Math.Abs(VYY)

                If LVX1 >= LVX2 Then
                    STEEL1(LVX1, BT1, BDCH, DMIN, LX1, STX1)
                End If

                If LVX1 < LVX2 Then
                    STEEL1(LVX2, BT2, BDCH, DMIN, LX1, STX1)
                End If

            End If
        End If

        ' This covers both MFIXX cases and the both-ends-1 case. MXYY, the largest of the six bar
        ' values, is passed to every STEEL2 call as the common reference.
        If MFIXX = 0 Or MFIXX = SPAN Or (JOIND = 1 And KOIND = 1) Then
            MXYY = MAX(BT1, AT1, BT2, AT2, BTM, ATM)
            STEEL2(MXYY, BT1, T1)
            STEEL2(MXYY, AT1, C1)
            STEEL2(MXYY, BT2, T2)
            STEEL2(MXYY, AT2, C2)
            STEEL2(MXYY, BTM, TM)
            STEEL2(MXYY, ATM, CM)


            ' EXDB2 layout: MX, then three moments; VX, then two shears; then the X1, X2, XM and
            ' XS labels, each followed by its STEEL or STEEL1 string.
            EXDB2 = ("MX^" & Format(MXX, "#0.00") & "^" & Format(MYY, "#0.00") &
                     "^" & Format(MXMIN, "#0.00") & "^" & "VX^" & Format(VXX, "#0.00") & "^" & Format(VYY, "#0.00") & "^X1^" & SB1 & "X2^" & SB2 &
                     "XM^" & SBM & "XS^" & LX1)


            ' EXDB3 layout: SIZE, then width and depth rounded to whole numbers by "#0"; then the
            ' T1 through CM labels, each followed by its STEEL2 string, and ST followed by the
            ' stirrup string.
            EXDB3 = ("SIZE^" & Format(BDCH, "#0") & "^" & Format(DMIN, "#0") & "^T1^" & T1 & "C1^" & C1 &
                     "T2^" & T2 & "C2^" & C2 & "TM^" & TM & "CM^" & CM & "ST^" & STX1)
        End If


        ' JOIND = 0 uses the Y-side moment and shear, written under the X2, T2 and C2 labels. This
        ' block runs after the block above, so its EXDB2 and EXDB3 replace any strings set there.
        If JOIND = 0 Then

            ' The span/10 rule asks for more depth than span/18. A span of 6.0 requires at least
            ' 600, and the depth is raised to the first BD entry at or above that.
            BDMIN = SPAN * 1000.0 / 10
            If DMIN < BDMIN Then
                For II = 0 To 26
                    If BD(II) >= BDMIN Then Exit For
                Next II
                DMIN = BD(Math.Min(II, 26))
            End If

            MY = Math.Abs(MYY)
            STEEL(MY, BDCH, DMIN, SB1)
            BT1 = NthField(SB1, 4, "^")
            AT1 = NthField(SB1, 5, "^")

            LMY = Math.Abs(VYY)
            STEEL1(LMY, BT1, BDCH, DMIN, LX1, STX1)

            ' The zeros fill the unused slots of the six-argument MAX, leaving the larger of BT1
            ' and AT1.
            MXYY = MAX(BT1, AT1, 0, 0, 0, 0)
            STEEL2(MXYY, BT1, T1)
            STEEL2(MXYY, AT1, C1)


            EXDB2 = ("MX^" & Format(MYY, "#0.00") & "^" & "VX^" & Format(VYY, "#0.00") & "^X2^" & SB1 &
                     "XS^" & LX1)


            EXDB3 = ("SIZE^" & Format(BDCH, "#0") & "^" & Format(DMIN, "#0") & "^T2^" & T1 & "C2^" & C1 &
                     "ST^" & STX1)

        End If

        ' KOIND = 0 uses the X-side moment and shear, written under the X1, T1 and C1 labels. When
        ' both flags are 0 this block runs last, so its strings are kept. The depth was already
        ' raised to meet the same BDMIN, so the search below leaves it unchanged.
        If KOIND = 0 Then

            BDMIN = SPAN * 1000.0 / 10
            If DMIN < BDMIN Then
                For II = 0 To 26
                    If BD(II) >= BDMIN Then Exit For
                Next II
                DMIN = BD(Math.Min(II, 26))
            End If

            MX = Math.Abs(MXX)
            STEEL(MX, BDCH, DMIN, SB1)
            BT1 = NthField(SB1, 4, "^")
            AT1 = NthField(SB1, 5, "^")

            LMX = Math.Abs(VXX)
            STEEL1(LMX, BT1, BDCH, DMIN, LX1, STX1)

            MXYY = MAX(BT1, AT1, 0, 0, 0, 0)
            STEEL2(MXYY, BT1, T1)
            STEEL2(MXYY, AT1, C1)

            EXDB2 = ("MX^" & Format(MXX, "#0.00") & "^" & "VX^" & Format(VXX, "#0.00") & "^X1^" & SB1 &
                     "XS^" & LX1)


            EXDB3 = ("SIZE^" & Format(BDCH, "#0") & "^" & Format(DMIN, "#0") & "^T1^" & T1 & "C1^" & C1 &
                     "ST^" & STX1)

        End If

        ' DTRY holds the depth read from the record. EXDB4 is non-empty only when the
        ' minimum-depth rule raised it, and only then is the VALLETRO record rewritten.
        If DMIN > DTRY Then
            ' With width 300 and a depth raised to 600, the head becomes "BEAM^300^600^", and
            ' DBEAM appends the original record from field 4 on.
            EXDB4 = ("BEAM^" & Format(BDCH, "#0") & "^" & Format(DMIN, "#0") & "^")
        Else
            EXDB4 = ("")
        End If


    End Sub
#End Region

End Class
