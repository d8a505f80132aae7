' Provides three AutoCAD commands that create and edit design records stored as VALLETRO XData
' strings on drawing entities. SLAB asks for four corners, elevations, a slab type and a boundary
' condition, then draws a 3D face. It runs the matching design routine and stores
' "SLAB^number^type^...;results" on the face. RESLAB reads those records back from selected faces,
' remeasures the spans, switches between one-way and two-way design when the span ratio calls for
' it, and rewrites the record. COLCH replaces the leading type and size fields of COLUMN records
' on selected lines and keeps the rest of each record.
Imports System.Math
Imports System.DateTime

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.PlottingServices
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.GraphicsInterface

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Redesigns slab faces already in the drawing. Each selected 3D face with a SLAB record is
    ''' measured from its stored corners and assigned one-way or two-way design. OSLAB or TSLAB then
    ''' runs with the record, converted if needed, and the record is written back. All faces are
    ''' read and changed in one transaction, which commits after the loop.
    ''' </summary>
    <CommandMethod("RESLAB")>
    Public Sub RESLAB()
        pfslabinput.Show()
        Dim DXFNAME, MSG1, OUTFILE, typ As String, KL, LN, BC As Integer, LX, LY, PLX, PLY, RATIO As Single
        Dim P1, P2, P3, P4 As Point3d
        Dim MSG As String = ""
        Dim ACADDOC As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb1 As Database = ACADDOC.Database
        MSG1 = ACADDOC.Name
        ' The output name is the drawing name up to and including its last dot, plus OUT. For
        ' example, plan.dwg gives plan.OUT, and a name without a dot gives just OUT.
        LN = InStrRev(MSG1, ".", -1, CompareMethod.Text)
        OUTFILE = Left(MSG1, LN) & "OUT"
        ' Any object type may be selected, but only entities whose DXF class name is 3DFACE are
        ' processed; the rest are skipped.
        Dim userSelection As PromptSelectionResult = ACADDOC.Editor.GetSelection()        ' request for objects to be selected in the drawing area
        If userSelection.Status <> PromptStatus.OK Then Exit Sub
        Dim selectionSet As SelectionSet = userSelection.Value
        Dim ssCount As Integer
        ssCount = selectionSet.Count
        Dim KAL As Integer, AN As DBObject
        Dim sSet(ssCount) As SelectedObject
        Dim rbName(1) As Object, rbData(1) As Object
        Dim acTrans1 As Transaction = acCurDb1.TransactionManager.StartTransaction()
        For KAL = 0 To ssCount - 1
            sSet(KAL) = selectionSet.Item(KAL)
            DXFNAME = sSet(KAL).ObjectId.ObjectClass.DxfName
            If DXFNAME = "3DFACE" Then
                AN = acTrans1.GetObject(sSet(KAL).ObjectId, OpenMode.ForRead)
                Dim Face1 As Face = AN
                ' GETEXTDATA is given rbName and rbData for the VALLETRO application, and
                ' rbData(1) is then read as the whole record string.
                GETEXTDATA(AN, rbName, rbData, "VALLETRO")
                ' Only faces whose VALLETRO record starts with SLAB are reclassed. Other faces
                ' are left untouched.
                If NthField(rbData(1), 1, "^") = "SLAB" Then
                    P1 = Face1.GetVertexAt(0)
                    P2 = Face1.GetVertexAt(1)
                    P3 = Face1.GetVertexAt(2)
                    P4 = Face1.GetVertexAt(3)
                    ' Each coordinate is formatted to three decimals and converted back to a
                    ' number, so the design runs on rounded corners; for example 12.34567 becomes
                    ' 12.346.
                    P1 = New Point3d(Format(P1.X, "#.000"), Format(P1.Y, "#.000"), Format(P1.Z, "#.000"))
                    P2 = New Point3d(Format(P2.X, "#.000"), Format(P2.Y, "#.000"), Format(P2.Z, "#.000"))
                    P3 = New Point3d(Format(P3.X, "#.000"), Format(P3.Y, "#.000"), Format(P3.Z, "#.000"))
                    P4 = New Point3d(Format(P4.X, "#.000"), Format(P4.Y, "#.000"), Format(P4.Z, "#.000"))
                    ' Only the part before ';' is kept. MSG starts as the slab's own design
                    ' results, which a redesign below replaces; a cantilever keeps them.
                    typ = NthField(rbData(1), 1, ";")
                    MSG = Mid(rbData(1), Len(typ) + 2)
                    ' LX takes the longer of sides P1-P2 and P3-P4, and LY the longer of P2-P3 and
                    ' P4-P1, so a face that is not a true rectangle is designed on its larger
                    ' spans.
                    LX = Dist2d(P1, P2)
                    LY = Dist2d(P2, P3)
                    PLX = Dist2d(P3, P4)
                    PLY = Dist2d(P4, P1)
                    LX = System.Math.Max(LX, PLX)
                    LY = System.Math.Max(LY, PLY)
                    ' The ratio is always the long span over the short span, so both branches
                    ' apply the same rule. For example, LX 6 and LY 2.5 give 2.4, which is above
                    ' 2.0, so the slab is designed one-way. LX 4 and LY 5 give 1.25, so it is
                    ' designed two-way. A ratio of exactly 2.0 counts as two-way.
                    If LX <= LY Then
                        RATIO = LY / LX
                        If RATIO > 2.0 Then
                            ' DXFNAME is reused here to hold the third ^ field, which is the type
                            ' letter SLAB writes (O, T or C). A C record matches neither test, so
                            ' no design routine runs for a cantilever.
                            DXFNAME = NthField(typ, 3, "^")
                            If DXFNAME = "O" Then
                                OSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                            If DXFNAME = "T" Then
                                ' A two-way record that now needs one-way design is rebuilt with O
                                ' as its type letter, and its number and later fields are kept.
                                typ = "SLAB^" & NthField(typ, 2, "^") & "^O^" & NthFieldRemainder(typ, 4, "^")
                                KL = NthField(typ, 7, "^")
                                ' The two-way boundary code in the seventh field is mapped onto
                                ' the one-way menu. Code 9 (all edges discontinuous) becomes 2
                                ' (short span simply supported), and codes below 9 become 1 (short
                                ' span continuous). A code above 9 sets neither, so BC keeps its
                                ' value from an earlier face, or 0 on the first.
                                If KL = 9 Then BC = 2
                                If KL < 9 Then BC = 1
                                ' Keeping the first six fields and appending BC replaces the
                                ' seventh field, which is the last field in the one-way and
                                ' two-way records SLAB builds.
                                typ = NthFieldPrefix(typ, 6, "^") & BC & "^"
                                OSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                        Else
                            DXFNAME = NthField(typ, 3, "^")
                            If DXFNAME = "T" Then
                                TSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                            If DXFNAME = "O" Then
                                ' A one-way record that now needs two-way design gets T as its
                                ' type letter, and its other fields are kept.
                                typ = "SLAB^" & NthField(typ, 2, "^") & "^T^" & NthFieldRemainder(typ, 4, "^")
                                KL = NthField(typ, 7, "^")
                                ' One-way code 2 (short span simply supported) becomes 9 (all
                                ' edges discontinuous), and every other code becomes 4 (two
                                ' adjacent edges discontinuous).
                                If KL = 2 Then BC = 9 Else BC = 4
                                typ = NthFieldPrefix(typ, 6, "^") & BC & "^"
                                TSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                        End If
                    Else
                        ' This is the same decision with LX as the longer side, and the branches
                        ' below repeat the conversions above.
                        RATIO = LX / LY
                        If RATIO > 2.0 Then
                            DXFNAME = NthField(typ, 3, "^")
                            If DXFNAME = "O" Then
                                OSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                            If DXFNAME = "T" Then
                                typ = "SLAB^" & NthField(typ, 2, "^") & "^O^" & NthFieldRemainder(typ, 4, "^")
                                KL = NthField(typ, 7, "^")
                                If KL = 9 Then BC = 2
                                If KL < 9 Then BC = 1
                                typ = NthFieldPrefix(typ, 6, "^") & BC & "^"
                                OSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                        Else
                            DXFNAME = NthField(typ, 3, "^")
                            If DXFNAME = "T" Then TSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            If DXFNAME = "O" Then
                                typ = "SLAB^" & NthField(typ, 2, "^") & "^T^" & NthFieldRemainder(typ, 4, "^")
                                KL = NthField(typ, 7, "^")
                                If KL = 2 Then BC = 9 Else BC = 4
                                typ = NthFieldPrefix(typ, 6, "^") & BC & "^"
                                TSLAB(P1, P2, P3, P4, typ, 1, OUTFILE, MSG)
                            End If
                        End If
                    End If
                    ' The face was opened for read, so it must be upgraded before XData can be
                    ' assigned.
                    AN.UpgradeOpen()
                    ' The record is rebuilt in the layout SLAB writes (fields, then ';', then MSG)
                    ' so that a later RESLAB run can parse it again. Cantilever faces are
                    ' rewritten with their unchanged record.
                    typ = typ & ";" & MSG
                    Dim xDscrptr1 As New ResultBuffer()
                    xDscrptr1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                    xDscrptr1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, typ))
                    AN.XData = xDscrptr1
                End If
            End If
        Next

        selectionSet.Dispose()
        acTrans1.Commit()
    End Sub
    ''' <summary>
    ''' Draws a new slab as a 3D face and designs it. The user picks four corners and gives a slab
    ''' number, type letter, elevations and boundary condition. The layer name and the three load
    ''' values come from the pfslabinput form. Cancelling any prompt before the face is created
    ''' leaves the drawing unchanged.
    ''' </summary>
    <CommandMethod("SLAB")>
    Public Sub SLAB()
        pfslabinput.Show() '' showing the  slab input form
        Dim LP1, LL1, FF1 As Single, C As String = ""
        Dim ACADDOC As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb1 As Database = ACADDOC.Database
        Dim acTrans As Transaction
        Dim acBlkTbl As BlockTable, acBlkTblRec As BlockTableRecord
        Dim S2 As String
        Dim OUTFILE, MSG1, MSG, B1 As String, LN, M As Int32
        MSG = ""
        MSG1 = ACADDOC.Name
        LN = InStrRev(MSG1, ".", -1, CompareMethod.Text)
        ' The output name follows the same rule as in RESLAB.
        OUTFILE = Left(MSG1, LN) & "OUT"
        Dim ptA As PromptPointResult, ptB As PromptPointResult, ptC As PromptPointResult, ptD As PromptPointResult
        Dim A1 As Point3d, B11 As Point3d, C1 As Point3d, D1 As Point3d
        Dim ppo As New PromptPointOptions("")
        ppo.Message = vbLf & "Specify first point:" ' prompt textbox message on cad
        ptA = ACADDOC.Editor.GetPoint(ppo) ' GET THE POINTS OF THE SLAB FROM CAD
        If ptA.Status = PromptStatus.Cancel Then Exit Sub ' ASK BREAKING IF CANCELLED
        ' From the second point on, each prompt shows a rubber-band line from the previous pick.
        ppo.UseBasePoint = True ' access point from last picked point
        ppo.BasePoint = ptA.Value ' get this from ptA point
        ppo.Message = vbLf & "Specify second point: "
        ptB = ACADDOC.Editor.GetPoint(ppo)
        If ptB.Status = PromptStatus.Cancel Then Exit Sub
        ppo.BasePoint = ptB.Value ' number needed to get length and weidth
        ppo.Message = vbLf & "Specify third point: "
        ptC = ACADDOC.Editor.GetPoint(ppo)
        If ptC.Status = PromptStatus.Cancel Then Exit Sub
        ppo.BasePoint = ptC.Value
        ppo.Message = vbLf & "Specify fourth point: "
        ptD = ACADDOC.Editor.GetPoint(ppo)
        If ptD.Status = PromptStatus.Cancel Then Exit Sub
        Dim pintrslt As PromptIntegerResult = ACADDOC.Editor.GetInteger("Enter slab no:") ' integer for slab no
        If pintrslt.Status = PromptStatus.Cancel Then Exit Sub
        M = pintrslt.Value
        Dim ps1 As PromptResult = ACADDOC.Editor.GetString(vbLf + "Oneway/Twoway/Cantiliver slab")
        If ps1.Status = PromptStatus.Cancel Then Exit Sub
        ' Only the exact letters O, T or C select a type. Any other answer skips the boundary
        ' prompts and the design, but the face is still added, with an empty XData string.
        S2 = UCase(ps1.StringResult)
        B1 = pfslabinput.LRNAME
        LL1 = pfslabinput.ll
        FF1 = pfslabinput.ff
        LP1 = pfslabinput.lp
        SetLayer(B1)   '''SETTING LAYER PRESENT IN B1 VARIABLE(INTERIOR SEPERATE LAYER
        ' VALLETRO is passed to RegApp before any XData under that name is written, because
        ' AutoCAD accepts XData only for a registered application name.
        RegApp("VALLETRO")  ' register application created by valletro
        Dim ps4 As PromptResult = ACADDOC.Editor.GetString(vbLf + "Enter Elevation of corners are same?<Yes/No>")
        If ps4.Status = PromptStatus.Cancel Then Exit Sub
        Dim SZ As Double, S4 As String
        S4 = UCase(ps4.StringResult)
        ' Only the first letter is tested, so Y or Yes both mean one shared elevation; any other
        ' answer asks for each corner's elevation in turn.
        If UCase(Mid(S4, 1, 1)) = "Y" Then
            Dim getdbl2 As PromptDoubleResult = ACADDOC.Editor.GetDouble(vbLf + "Enter elevation of corners in M.:")
            If getdbl2.Status = PromptStatus.Cancel Then Exit Sub
            SZ = getdbl2.Value
            ' X and Y are rounded to three decimals as in RESLAB, and Z is the entered elevation
            ' rounded the same way.
            A1 = New Point3d(Format(ptA.Value.X, "#0.000"), Format(ptA.Value.Y, "#0.000"), Format(SZ, "#0.000"))
            B11 = New Point3d(Format(ptB.Value.X, "#0.000"), Format(ptB.Value.Y, "#0.000"), Format(SZ, "#0.000"))
            C1 = New Point3d(Format(ptC.Value.X, "#0.000"), Format(ptC.Value.Y, "#0.000"), Format(SZ, "#0.000"))
            D1 = New Point3d(Format(ptD.Value.X, "#0.000"), Format(ptD.Value.Y, "#0.000"), Format(SZ, "#0.000"))
        Else
            Dim getdbl As PromptDoubleResult = ACADDOC.Editor.GetDouble(vbLf + "Enter elevation of point-1 in M.:")
            If getdbl.Status = PromptStatus.Cancel Then Exit Sub
            SZ = getdbl.Value
            A1 = New Point3d(Format(ptA.Value.X, "#0.000"), Format(ptA.Value.Y, "#0.000"), Format(SZ, "#0.000"))
            getdbl = ACADDOC.Editor.GetDouble(vbLf + "Enter elevation of point-2 in M.:")
            If getdbl.Status = PromptStatus.Cancel Then Exit Sub
            SZ = getdbl.Value
            B11 = New Point3d(Format(ptB.Value.X, "#.000"), Format(ptB.Value.Y, "#.000"), Format(SZ, "#0.000"))
            getdbl = ACADDOC.Editor.GetDouble(vbLf + "Enter elevation of point-3 in M.:")
            If getdbl.Status = PromptStatus.Cancel Then Exit Sub
            SZ = getdbl.Value
            C1 = New Point3d(Format(ptC.Value.X, "#.000"), Format(ptC.Value.Y, "#.000"), Format(SZ, "#0.000"))
            getdbl = ACADDOC.Editor.GetDouble(vbLf + "Enter elevation of point-4 in M.:")
            If getdbl.Status = PromptStatus.Cancel Then Exit Sub
            SZ = getdbl.Value
            D1 = New Point3d(Format(ptD.Value.X, "#.000"), Format(ptD.Value.Y, "#.000"), Format(SZ, "#0.000"))
        End If
        Dim c9 As Int32
        If S2 = "O" Then
            ' The reply is used only if it is numeric; an empty or cancelled box ends the command
            ' before anything is drawn. The number becomes the seventh field of the record.
            C = InputBox("Enter Boundary Conditions:" & vbLf & "1- for Short span continuous" & vbLf & "2- for short span simply supported" & vbLf & "3- for long span continuous" & vbLf & "4- for long span simply supported" & vbLf)
            If Not IsNumeric(C) Then Exit Sub
            c9 = C
        End If
        If S2 = "T" Then
            C = InputBox("Enter Boundary Conditions:" & vbLf & "1- for Interior panel" & vbLf & "2- for One short edge discontinuous" & vbLf & "3- for One long edge discontinuous" & vbLf & "4- for two adjacent edges discontinuous" & vbLf & "5- for two short edges discontinuous" & vbLf & "6- for two long edges discontinuous" & vbLf & "7- for one long edge continuous" & vbLf & "8- one short edge continuous" & vbLf & "9- for all edges discontinuous" & vbLf)
            If Not IsNumeric(C) Then Exit Sub
            c9 = C
        End If

        Dim D2, D3, D4 As Single
        If S2 = "C" Then
            C = InputBox("Enter Boundary Conditions:" & vbLf & "1- Edge 1 b/w points 1-2 supported" & vbLf & "2- Edge 2 b/w points 2-3 supported" & vbLf & "3- Edge 3 b/w points 3-4 supported" & vbLf & "4- Edge 4 b/w points 4-1 supported" & vbLf)
            If Not IsNumeric(C) Then Exit Sub
            c9 = C
            ' The facia values are split on commas into D2, D3 and D4, for example 0.15,0.6,25,
            ' and stored as fields 8 to 10 of a cantilever record.
            C = InputBox("Enter Facia width-m,height-m,Unit weight in KN/m3 with , seperator" & vbLf)
            If C = "" Then Exit Sub
            D2 = NthField(C, 1, ",")
            D3 = NthField(C, 2, ",")
            D4 = NthField(C, 3, ",")
        End If
        acTrans = acCurDb1.TransactionManager.StartTransaction()
        acBlkTbl = acTrans.GetObject(acCurDb1.BlockTableId, OpenMode.ForRead)
        acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        ' All four edges are made visible, and colour 4 is given to every slab face.
        Dim f1 As New Face(A1, B11, C1, D1, True, True, True, True)
        f1.SetDatabaseDefaults()
        f1.ColorIndex = 4
        acBlkTblRec.AppendEntity(f1)
        acTrans.AddNewlyCreatedDBObject(f1, True)
        ' The face is committed before the design runs so that it has an ObjectId the second
        ' transaction can reopen to attach the record.
        acTrans.Commit()
        If S2 = "O" Then           ' for oneway or cantilever slab call suitable subroutine
            ' This builds the record layout RESLAB reads: SLAB, slab number, type letter, the
            ' three form values and the boundary code, each followed by ^. For example, slab 3,
            ' two-way, code 4 gives SLAB^3^T^ then the form values in fields 4 to 6, then 4^.
            C = "SLAB" & "^" & M & "^" & S2 & "^" & LL1 & "^" & FF1 & "^" & LP1 & "^" & c9 & "^" ' build the expression to wirte in databse
            OSLAB(A1, B11, C1, D1, C, 1, OUTFILE, MSG)
            ' Whatever MSG holds after the design call is appended after ';'.
            C = C & ";" & MSG
        End If
        If S2 = "T" Then
            C = "SLAB" & "^" & M & "^" & S2 & "^" & LL1 & "^" & FF1 & "^" & LP1 & "^" & c9 & "^"
            TSLAB(A1, B11, C1, D1, C, 1, OUTFILE, MSG)
            C = C & ";" & MSG
        End If
        If S2 = "C" Then
            C = "SLAB" & "^" & M & "^" & S2 & "^" & LL1 & "^" & FF1 & "^" & LP1 & "^" & c9 & "^" & D2 & "^" & D3 & "^" & D4 & "^"
            CSLAB(A1, B11, C1, D1, C, 1, OUTFILE, MSG)
            C = C & ";" & MSG
        End If
        Dim xDscrptr As New ResultBuffer()
        acTrans = acCurDb1.TransactionManager.StartTransaction()
        ' The face is opened for write in a new transaction, and its VALLETRO XData is set to the
        ' single record string.
        Dim acObj As DBObject = acTrans.GetObject(f1.ObjectId, OpenMode.ForWrite)
        xDscrptr.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
        xDscrptr.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, C))
        acObj.XData = xDscrptr
        acTrans.Commit()
    End Sub
    ''' <summary>
    ''' Changes the section of existing column lines. The new type and size are asked for once.
    ''' Every selected LINE whose VALLETRO record starts with COLUMN then has its leading type and
    ''' size fields replaced, and the rest of the record is kept.
    ''' </summary>
    <CommandMethod("COLCH")>
    Public Sub COLCH()
        Dim ACADDOC As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb1 As Database = ACADDOC.Database
        Dim userSelection As PromptSelectionResult = ACADDOC.Editor.GetSelection()        ' request for objects to be selected in the drawing area
        If userSelection.Status <> PromptStatus.OK Then Exit Sub
        Dim selectionSet As SelectionSet = userSelection.Value
        Dim ssCount As Integer
        ssCount = selectionSet.Count
        Dim KAL As Integer, AN As DBObject, DXFNAME As String, S1 As String
        Dim sSet(ssCount) As SelectedObject
        Dim rbName(1) As Object, rbData(1) As Object, P1, P2 As Point3d
        ' S1 is reused for the size reply, so the later empty check tests the size, not the type.
        S1 = InputBox("Enter new Column type" & vbLf & "<R>ectangular/<C>ircular" & vbLf)
        Dim S2 As String
        S2 = UCase(S1)
        Dim H1, H2 As String
        H1 = ""
        H2 = ""
        If S2 = "R" Then
            S1 = InputBox("Enter new Width-Dx, Depth-Dy of Column in mm." & vbLf)
            ' Width and depth are the first and second comma-separated values; for example,
            ' 300,600 gives COLUMN^R^300^600^.
            H1 = "COLUMN" & "^" & "R" & "^" & NthField(S1, 1, ",") & "^" & NthField(S1, 2, ",") & "^"
        End If
        If S2 = "C" Then
            S1 = InputBox("Enter new Diameter of Column in mm." & vbLf)
            H1 = "COLUMN" & "^" & "C" & "^" & S1 & "^"
        End If
        ' A cancelled box, or a type other than R or C, changes nothing.
        If H1 = "" Or S1 = "" Then Exit Sub
        Dim acTrans1 As Transaction = acCurDb1.TransactionManager.StartTransaction()
        For KAL = 0 To ssCount - 1
            sSet(KAL) = selectionSet.Item(KAL)
            DXFNAME = sSet(KAL).ObjectId.ObjectClass.DxfName
            AN = acTrans1.GetObject(sSet(KAL).ObjectId, OpenMode.ForRead)
            If DXFNAME = "LINE" Then
                Dim LN1 As Line = AN
                Dim PP As Point3d = LN1.StartPoint
                Dim PP1 As Point3d = LN1.EndPoint
                P1 = New Point3d(Format(PP.X, "#0.000"), Format(PP.Y, "#0.000"), Format(PP.Z, "#0.000"))
                P2 = New Point3d(Format(PP1.X, "#0.000"), Format(PP1.Y, "#0.000"), Format(PP1.Z, "#0.000"))

                GETEXTDATA(AN, rbName, rbData, "VALLETRO")
                If NthField(rbData(1), 1, "^") = "COLUMN" Then
                    ' A rectangular record has two size fields and a circular one has one, so the
                    ' kept part starts at field 5 or field 4. This drops exactly the old type and
                    ' size. For example, an old COLUMN^C^450^ record followed by more fields,
                    ' changed to rectangular 300,600, becomes COLUMN^R^300^600^ followed by those
                    ' same fields.
                    If NthField(rbData(1), 2, "^") = "R" Then H2 = H1 & NthFieldRemainder(rbData(1), 5, "^")
                    If NthField(rbData(1), 2, "^") = "C" Then H2 = H1 & NthFieldRemainder(rbData(1), 4, "^")
                    ' H2 is not reset for each line, so a COLUMN record whose type is neither R
                    ' nor C is written with H2 from an earlier line, or an empty string.
                    AN.UpgradeOpen()
                    Dim xDscrptr1 As New ResultBuffer()
                    xDscrptr1.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                    xDscrptr1.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, H2))
                    AN.XData = xDscrptr1
                End If
            End If
        Next
        selectionSet.Dispose()
        acTrans1.Commit()
    End Sub

End Class
