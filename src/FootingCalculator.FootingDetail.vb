' Reads footing records from FOOTD.TXT and, for each one, asks for a point and draws a footing
' detail in model space: a dimensioned plan of footing, column and pedestal, and above it a
' section with reinforcement, labels and ties. Each record takes two lines, a title and a
' parameter string of keyed values. Each record is drawn inside its own transaction, committed
' only after the whole detail is built. ELx and ELy are used directly as drawing lengths, while
' widths, depths and spacings are divided by 1000. Option Compare Text makes the InStr key
' searches below case-insensitive.
Option Compare Text
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System
Imports System.Math
Imports System.String
Imports System.Windows
Imports System.Array
Imports Assi = ValletroForms.Assistz
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic
Imports System.ComponentModel

Partial Public Class FootingCalculator

#Region "VALLETRO FUNCS"

    Public Sub FOOTD()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        ' File number 1 stays open for the whole loop, so every exit path must close it; the
        ' cancel branch does this before Exit Sub.
        FileOpen(1, "FOOTD.TXT", Microsoft.VisualBasic.OpenMode.Input)

        While EOF(1) = False
            Dim Tr As Transaction
            ' Each pass consumes two lines: the first is drawn as the title text, the second holds
            ' the keyed parameters.
            Dim AA As String = LineInput(1)
            Dim WP As String = LineInput(1)
            Dim pp As New PromptPointOptions("")
            Dim PP2 As PromptPointResult
            pp.Message = ControlChars.Lf & "Pick point: "
            PP2 = doc.Editor.GetPoint(pp)
            Dim Ipt As Point3d = PP2.Value
            ' Only a cancel ends the run, and the file is closed first so file number 1 is free
            ' next time.
            If PP2.Status = PromptStatus.Cancel Then FileClose(1) : Exit Sub
            Dim DD(1) As Object, DRx As Integer, ELx As Single, ELy As Single,
                NRx As Integer, NRy As Integer, DRy As Integer, Bx As Single, By As Single, TP As Single
            Dim DFF, DF1, ECC1, ECC2 As Single
            Dim Dx As Single, Dy As Single, SPCx As Integer, SPCy As Integer, P As Integer
            Dim BasPnt, PointF As Point3d, Txt As String
            Dim PointS() As Point3d, PPP() As Point2d, PointSx() As Point2d
            Dim p1, p2, p3, p4, BasPntx, BasPnty As Point3d
            Dim CSx() As Point2d, DCSx() As Point2d, CSy() As Point2d, DCSy() As Point2d
            Dim pt1, pt2 As Point3d
            Dim Cen As Point2d

            ECC1 = 0 : ECC2 = 0
            ' Each value is read by NEXTSTR starting just past its key, so the offset is key
            ' length plus one (3+1 for ELX, 4+1 for SPCX) to skip a separator; DD(1) carries the
            ' value.
            P = InStr(1, WP, "ELX")
            DD = NEXTSTR(WP, P + 4, "^") : ELx = DD(1)
            P = InStr(1, WP, "ELY")
            DD = NEXTSTR(WP, P + 4, "^") : ELy = DD(1)
            P = InStr(1, WP, "BX")
            DD = NEXTSTR(WP, P + 3, "^") : Bx = DD(1)
            P = InStr(1, WP, "BY")
            DD = NEXTSTR(WP, P + 3, "^") : By = DD(1)
            P = InStr(1, WP, "TP")
            ' TP, DX, DY, DFF and DF1 pass through CInt, so fractional values are rounded to whole
            ' numbers even though they are stored as Single.
            DD = NEXTSTR(WP, P + 3, "^") : TP = CInt(DD(1))
            P = InStr(1, WP, "DX")
            DD = NEXTSTR(WP, P + 3, "^") : Dx = CInt(DD(1))
            P = InStr(1, WP, "DY")
            DD = NEXTSTR(WP, P + 3, "^") : Dy = CInt(DD(1))
            P = InStr(1, WP, "DFF")
            DD = NEXTSTR(WP, P + 4, "^") : DFF = CInt(DD(1))
            P = InStr(1, WP, "DF1")
            DD = NEXTSTR(WP, P + 4, "^") : DF1 = CInt(DD(1))
            P = InStr(1, WP, "NRX")
            DD = NEXTSTR(WP, P + 4, "^") : NRx = DD(1)
            P = InStr(1, WP, "DRX")
            DD = NEXTSTR(WP, P + 4, "^") : DRx = DD(1)
            P = InStr(1, WP, "SPCX")
            DD = NEXTSTR(WP, P + 5, "^") : SPCx = DD(1)
            P = InStr(1, WP, "NRY")
            DD = NEXTSTR(WP, P + 4, "^") : NRy = DD(1)
            P = InStr(1, WP, "DRY")
            DD = NEXTSTR(WP, P + 4, "^") : DRy = DD(1)
            P = InStr(1, WP, "SPCY")
            DD = NEXTSTR(WP, P + 5, "^") : SPCy = DD(1)
            P = InStr(1, WP, "ECC")
            ' ECC is optional: InStr gives 0 when it is absent, leaving both eccentricities at
            ' zero. The second value is read from the position NEXTSTR hands back in DD(0). Abs
            ' drops any sign, so the direction of the eccentricity is not kept.
            If P Then
                DD = NEXTSTR(WP, P + 4, "^")
                ECC1 = Abs(CSng(DD(1)))
                DD = NEXTSTR(WP, CInt(DD(0)), "^")
                ECC2 = Abs(CSng(DD(1)))
            End If
            'CSKOROS ELTOFASA
            If (ECC2 > 0) And (ECC1 = 0) Then
                ' When only the second eccentricity is set, every x/y pair is swapped so the
                ' eccentric direction is always treated as x; e.g. ECC 0 and 0.3 become ECC1 =
                ' 0.3, ECC2 = 0, with ELx and ELy exchanged. TP, DFF and DF1 stay as read.
                ECC1 = ECC2
                ECC2 = 0
                'csere
                Dim s As Object
                s = ELx : ELx = ELy : ELy = s
                s = Bx : Bx = By : By = s
                s = Dx : Dx = Dy : Dy = s
                s = NRx : NRx = NRy : NRy = s
                s = DRx : DRx = DRy : DRy = s
                s = SPCx : SPCx = SPCy : SPCy = s
            End If

            'LEAS
            Tr = db.TransactionManager.StartTransaction()
            ' One transaction per record; leaving this block without reaching Commit discards that
            ' record's entities.
            Using Tr
            SetLayer("FOOTD")
            'blokkot l}tre
            Dim BT As BlockTable = Tr.GetObject(db.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            Dim Btr As BlockTableRecord = Tr.GetObject(BT(BlockTableRecord.ModelSpace), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            ' The title goes at the picked point; the plan starts one unit above it.
            actext1(AA, Ipt, 0.15, 0, 2, 3, Btr, Tr)

            'CSHELYEK KIRAJZ
            BasPnt = New Point3d(Ipt.X, Ipt.Y + 1, Ipt.Z)
            ' The footing outline is ELx wide, centred on the pick X, and ELy tall; e.g. pick
            ' (0,0), ELx 2, ELy 1.5 gives corners (-1,1), (1,1), (1,2.5), (-1,2.5).
            ReDim PointS(3)

            'pointk
            PointS(0) = New Point3d(BasPnt.X - ELx / 2, BasPnt.Y, BasPnt.Z)
            PointS(1) = New Point3d(BasPnt.X + ELx / 2, BasPnt.Y, BasPnt.Z)
            PointS(2) = New Point3d(BasPnt.X + ELx / 2, BasPnt.Y + ELy, BasPnt.Z)
            PointS(3) = New Point3d(BasPnt.X - ELx / 2, BasPnt.Y + ELy, BasPnt.Z)

            'vonalkirajz
            drawpline1(PointS(0), PointS(1), PointS(2), PointS(3), 4, True, Btr, Tr)

            'ELL DIMEK
            PointF = New Point3d((PointS(0).X + PointS(1).X) / 2, PointS(1).Y - 0.25, 0)
            ' The dimension text is overridden with ELx times 1000, so an edge measured as 2 is
            ' labelled 2000.
            drawdim(PointS(0), PointS(1), PointF, 7, 0.5, CStr(ELx * 1000), Btr, Tr, db)

            PointF = New Point3d(PointS(0).X - 0.25, (PointS(0).Y + PointS(3).Y) / 2, 0)
            drawdim(PointS(0), PointS(3), PointF, 7, 0.5, CStr(ELy * 1000), Btr, Tr, db)

            'NR DR DIMEK
            PointF = New Point3d(PointS(1).X + 0.25, (PointS(1).Y + PointS(2).Y) / 2, 0)

            ' The side dimensions carry bar labels instead of lengths, e.g. DRx 16 and SPCx 200
            ' gives "#16@200"; the right edge takes the x bars and the top edge the y bars.
            Txt = "#" & CStr(DRx) & "@" & CStr(SPCx)
            drawdim(PointS(1), PointS(2), PointF, 7, 0.5, Txt, Btr, Tr, db)
            'ha kell akkor a TXT nem kell!
            PointF = New Point3d((PointS(3).X + PointS(2).X) / 2, PointS(3).Y + 0.25, 0)
            Txt = "#" & CStr(DRy) & "@" & CStr(SPCy)
            drawdim(PointS(3), PointS(2), PointF, 7, 0.5, Txt, Btr, Tr, db)

            ''RACS 2 vonal
            ReDim PointSx(3)
            ' The column centre is the footing centre moved left by ECC1 and down by ECC2; e.g.
            ' ECC1 0.3 puts it 0.3 left of centre.
            Cen = New Point2d((PointS(0).X + PointS(2).X) / 2 - ECC1, (PointS(0).Y + PointS(2).Y) / 2 - ECC2)
            ' TP 1 draws a Dx by Dy rectangle; any other TP draws a circle of diameter Dx and
            ' ignores Dy.
            If TP = 1 Then
                PointSx(0) = New Point2d(Cen.X - Dx / 2000, Cen.Y - Dy / 2000)
                PointSx(1) = New Point2d(Cen.X + Dx / 2000, Cen.Y - Dy / 2000)
                PointSx(2) = New Point2d(Cen.X + Dx / 2000, Cen.Y + Dy / 2000)
                PointSx(3) = New Point2d(Cen.X - Dx / 2000, Cen.Y + Dy / 2000)
                drawpline1(PointSx(0), PointSx(1), PointSx(2), PointSx(3), 4, True, Btr, Tr)
            Else
                BasPntx = New Point3d(Cen.X, Cen.Y, 0)
                DrawCircle(BasPntx, Dx / 2000, 4, Btr, Tr)
            End If
            'csak ECC-s

            ReDim PPP(3)
            ' After the swap above, ECC1 = 0 with ECC2 > 0 cannot occur, so these three branches
            ' cover every case and PPP is always set. With no eccentricity the Bx by By pedestal
            ' is centred on the column.
            If ECC1 = 0 And ECC2 = 0 Then
                PPP(0) = New Point2d(Cen.X - Bx / 2000, Cen.Y - By / 2000)
                PPP(1) = New Point2d(Cen.X + Bx / 2000, Cen.Y - By / 2000)
                PPP(2) = New Point2d(Cen.X + Bx / 2000, Cen.Y + By / 2000)
                PPP(3) = New Point2d(Cen.X - Bx / 2000, Cen.Y + By / 2000)
            End If

            ' Eccentric in x only: the pedestal's left edge lines up with the column's left face
            ' and runs Bx/1000 to the right, centred vertically.
            If ECC1 > 0 And ECC2 = 0 Then
                PPP(0) = New Point2d(Cen.X - Dx / 2000, Cen.Y - By / 2000)
                PPP(1) = New Point2d(Cen.X - Dx / 2000 + Bx / 1000, Cen.Y - By / 2000)
                PPP(2) = New Point2d(Cen.X - Dx / 2000 + Bx / 1000, Cen.Y + By / 2000)
                PPP(3) = New Point2d(Cen.X - Dx / 2000, Cen.Y + By / 2000)
            End If
            ' Eccentric both ways: the pedestal's lower-left corner is the column's lower-left
            ' corner, and it is built from there by Bx and By.
            If ECC1 > 0 And ECC2 > 0 Then
                PPP(0) = New Point2d(Cen.X - Dx / 2000, Cen.Y - Dy / 2000)
                PPP(1) = New Point2d(Cen.X - Dx / 2000 + Bx / 1000, Cen.Y - Dy / 2000)
                PPP(2) = New Point2d(PPP(1).X, PPP(1).Y + By / 1000)
                PPP(3) = New Point2d(PPP(2).X - Bx / 1000, PPP(2).Y)
            End If
            drawpline1(PPP(0), PPP(1), PPP(2), PPP(3), 4, True, Btr, Tr)


            'DRY DIM
            'kirajozok
            p1 = New Point3d(PointS(0).X, PointS(0).Y, 0)
            ' Each footing corner is joined to the pedestal corner with the same index, since both
            ' arrays run in the same 0 to 3 order.
            p2 = New Point3d(PPP(0).X, PPP(0).Y, 0)
            acline1(p1, p2, 4, Btr, Tr)
            p1 = New Point3d(PointS(1).X, PointS(1).Y, 0)
            p2 = New Point3d(PPP(1).X, PPP(1).Y, 0)
            acline1(p1, p2, 4, Btr, Tr)

            p1 = New Point3d(PointS(2).X, PointS(2).Y, 0)
            p2 = New Point3d(PPP(2).X, PPP(2).Y, 0)
            acline1(p1, p2, 4, Btr, Tr)

            p1 = New Point3d(PointS(3).X, PointS(3).Y, 0)
            p2 = New Point3d(PPP(3).X, PPP(3).Y, 0)
            acline1(p1, p2, 4, Btr, Tr)

            'DRX dimek
            pt1 = New Point3d(PPP(0).X, PPP(0).Y, 0)
            pt2 = New Point3d(PPP(1).X, PPP(1).Y, 0)
            PointF = New Point3d((PPP(0).X + PPP(1).X) / 2, PPP(0).Y - 0.1, 0)
            ' Bx and By are already in thousandths, so their labels are passed without scaling.
            drawdim(pt1, pt2, PointF, 7, 0.5, CStr(Bx), Btr, Tr, db)
            pt1 = New Point3d(PPP(0).X, PPP(0).Y, 0)
            pt2 = New Point3d(PPP(3).X, PPP(3).Y, 0)
            PointF = New Point3d(PPP(0).X - 0.1, (PPP(0).Y + PPP(3).Y) / 2, 0)
            drawdim(pt1, pt2, PointF, 7, 0.5, CStr(By), Btr, Tr, db)

            'DF DIM
            BasPnt = New Point3d(PPP(1).X + 0.1, (PPP(1).Y + PPP(2).Y) / 2, 0)
            ' The TD label shows DFF turned 90 degrees beside the pedestal; ED shows DF1 just
            ' under the footing's top edge.
            actext1("TD=" & CStr(DFF), BasPnt, 0.09, 90, 7, 3, Btr, Tr)
            BasPntx = New Point3d((PointS(3).X + PointS(2).X) / 2, PointS(3).Y - 0.1, 0)
            actext1("ED=" & CStr(DF1), BasPntx, 0.09, 0, 7, 3, Btr, Tr)

            'DuF
            p1 = New Point3d(PointS(3).X, PointS(3).Y + 1, 0)
            ' The section sits one unit above the plan's top edge and spans the footing width ELx;
            ' its outer edges rise DF1/1000.
            p2 = New Point3d(PointS(2).X, PointS(2).Y + 1, 0)
            acline1(p1, p2, 4, Btr, Tr)

            p3 = New Point3d(p1.X, p1.Y + DF1 / 1000, 0)
            p4 = New Point3d(p2.X, p2.Y + DF1 / 1000, 0)
            acline1(p1, p3, 4, Btr, Tr)
            acline1(p2, p4, 4, Btr, Tr)


            ' Left profile from the edge top up to depth DFF. Without eccentricity it steps in to
            ' the pedestal face at ELx/2 - Bx/2000, then to the column face at ELx/2 - Dx/2000;
            ' e.g. ELx 2, Bx 800, Dx 400 gives 0.6 and 0.8. With eccentricity it rises straight up
            ' at the edge and CSx(2) repeats CSx(1), so the column is flush with the footing edge.
            ' CSx(3) continues 0.75 up as the column.
            ReDim CSx(3)
            CSx(0) = New Point2d(p3.X, p3.Y)
            If ECC1 = 0 Then
                CSx(1) = New Point2d(p3.X + (ELx / 2 - Bx / 2000), p3.Y + (DFF - DF1) / 1000)
            End If
            If ECC1 > 0 Then
                CSx(1) = New Point2d(CSx(0).X, CSx(0).Y + (DFF - DF1) / 1000)
            End If
            If ECC1 = 0 Then
                CSx(2) = New Point2d(p3.X + (ELx / 2 - Dx / 2000), p3.Y + (DFF - DF1) / 1000)
            End If
            If ECC1 > 0 Then
                CSx(2) = CSx(1)
            End If
            CSx(3) = New Point2d(CSx(2).X, CSx(2).Y + 0.75)
            drawpline1(CSx(0), CSx(1), CSx(2), CSx(3), 4, False, Btr, Tr)


            ReDim DCSx(3)
            DCSx(0) = New Point2d(p4.X, p4.Y)
            If ECC1 = 0 Then
                DCSx(1) = New Point2d(p4.X - (ELx / 2 - Bx / 2000), p4.Y + (DFF - DF1) / 1000)
            End If
            If ECC1 > 0 Then
                ' p4.X - ELx equals p3.X, so in the eccentric case the right profile steps to p3.X
                ' + Bx/1000 and the column face to p3.X + Dx/1000, both measured from the left
                ' edge.
                DCSx(1) = New Point2d(p4.X - (ELx - Bx / 1000), p4.Y + (DFF - DF1) / 1000)
            End If
            If ECC1 = 0 Then
                DCSx(2) = New Point2d(p4.X - (ELx / 2 - Dx / 2000), p4.Y + (DFF - DF1) / 1000)
            End If
            If ECC1 > 0 Then
                DCSx(2) = New Point2d(p4.X - (ELx - Dx / 1000), p4.Y + (DFF - DF1) / 1000)
            End If
            DCSx(3) = New Point2d(DCSx(2).X, DCSx(2).Y + 0.75)
            drawpline1(DCSx(0), DCSx(1), DCSx(2), DCSx(3), 4, False, Btr, Tr)

            ReDim PointSx(3)
            ' The bottom bar is inset 0.02 from each edge and 0.03 above the base, with 0.04
            ' upturns at both ends as points 0 and 3.
            PointSx(1) = New Point2d(p1.X + 0.02, p1.Y + 0.03)
            PointSx(2) = New Point2d(p2.X - 0.02, p2.Y + 0.03)
            PointSx(0) = New Point2d(PointSx(1).X, PointSx(1).Y + 0.04)
            PointSx(3) = New Point2d(PointSx(2).X, PointSx(2).Y + 0.04)

            drawpline1(PointSx(0), PointSx(1), PointSx(2), PointSx(3), 5, False, Btr, Tr)

            'csetek
            BasPntx = New Point3d(PointSx(1).X + 0.006, PointSx(1).Y + 0.006, 0)

            ' NRy dots of radius 0.006 sit SPCy/1000 apart from the bar's left end; e.g. NRy 5 and
            ' SPCy 200 give centres 0, 0.2 … 0.8 along. One more dot is always placed at the right
            ' end.
            For i = 0 To (NRy - 1)
                BasPnty = New Point3d(BasPntx.X + (i * SPCy) / 1000, BasPntx.Y, 0)
                DrawCircle(BasPnty, 0.006, 1, Btr, Tr)
            Next i
            BasPntx = New Point3d(PointSx(2).X - 0.006, PointSx(2).Y + 0.006, 0)
            DrawCircle(BasPntx, 0.006, 1, Btr, Tr)

            'ATM DIMEK
            pt1 = New Point3d(p1.X - 0.25, p1.Y, 0)
            pt2 = New Point3d(p1.X - 0.25, p1.Y + DF1 / 1000, 0)
            PointF = New Point3d(p1.X - 0.25, p1.Y + DF1 / 2000, 0)
            drawdim(pt1, pt2, PointF, 7, 0.5, CStr(DF1), Btr, Tr, db)
            pt1 = New Point3d(p1.X - 0.5, p1.Y, 0)
            pt2 = New Point3d(p1.X - 0.5, p1.Y + DFF / 1000, 0)
            PointF = New Point3d(p1.X - 0.5, p1.Y + DFF / 2000, 0)
            drawdim(pt1, pt2, PointF, 7, 0.5, CStr(DFF), Btr, Tr, db)
            BasPntx = New Point3d(PointSx(2).X + 0.2, PointSx(2).Y + 0.25, 0)
            actext1("#" & CStr(DRx) & "@" & CStr(SPCx), BasPntx, 0.09, 0, 7, 4, Btr, Tr)
            ' The x-bar leader starts on the bar at NRy - 2.5 spacings from its left end and bends
            ' at NRy - 0.5 spacings, 0.3 higher.
            pt1 = New Point3d(PointSx(1).X + (NRy - 2.5) * SPCy / 1000, PointSx(1).Y, 0)
            pt2 = New Point3d(PointSx(1).X + (NRy - 0.5) * SPCy / 1000, PointSx(1).Y + 0.3, 0)
            BasPntx = New Point3d(PointSx(2).X + 0.2, PointSx(2).Y + 0.3, 0)
            drawldr(pt1, pt2, BasPntx, 7, 0.5, Btr, Tr)

            'csekko
            BasPntx = New Point3d(PointSx(2).X + 0.1, PointSx(2).Y + 0.4, 0)
            actext1("#" & CStr(DRy) & "@" & CStr(SPCy), BasPntx, 0.09, 0, 7, 4, Btr, Tr)
            ' The first dot centre is 0.006 right of and above the bar start, so this leader
            ' starts at the centre of dot index NRy - 4; e.g. NRy 10 points at the seventh dot.
            pt1 = New Point3d(PointSx(1).X + 0.006 + (NRy - 4) * SPCy / 1000, PointSx(1).Y + 0.006, 0)
            pt2 = New Point3d(PointSx(1).X + (NRy - 3) * SPCy / 1000, PointSx(1).Y + 0.45, 0)
            BasPntx = New Point3d(PointSx(2).X + 0.1, PointSx(2).Y + 0.45, 0)
            drawldr(pt1, pt2, BasPntx, 7, 0.5, Btr, Tr)

            'CSUSZAS/KIL/
            ReDim CSy(2)
            ' In every case each starter bar sits 0.04 inside a column face, since the bar
            ' midpoint equals the footing mid-width. Without eccentricity the left hook points
            ' outward 0.25; with eccentricity it points inward.
            If ECC1 = 0 Then
                CSy(1) = New Point2d((PointSx(1).X + PointSx(2).X) / 2 - Dx / 2000 + 0.04, PointSx(1).Y + 0.013)
            End If
            If ECC1 > 0 Then
                CSy(1) = New Point2d(PointSx(1).X + 0.02, PointSx(1).Y + 0.013)
            End If
            If ECC1 = 0 Then
                CSy(0) = New Point2d(CSy(1).X - 0.25, CSy(1).Y)
            End If
            If ECC1 > 0 Then
                CSy(0) = New Point2d(CSy(1).X + 0.25, CSy(1).Y)
            End If
            ' Both starters run up to the tops of the column lines, CSx(3) and DCSx(3).
            CSy(2) = New Point2d(CSy(1).X, CSx(3).Y)
            drawpline2(CSy(0), CSy(1), CSy(2), 5, Btr, Tr)

            ReDim DCSy(2)
            If ECC1 = 0 Then
                DCSy(1) = New Point2d((PointSx(1).X + PointSx(2).X) / 2 + Dx / 2000 - 0.04, PointSx(2).Y + 0.013)
            End If
            If ECC1 > 0 Then
                DCSy(1) = New Point2d(PointSx(1).X + Dx / 1000 - 0.06, PointSx(2).Y + 0.013)
            End If

            DCSy(0) = New Point2d(DCSy(1).X + 0.25, DCSy(1).Y)
            DCSy(2) = New Point2d(DCSy(1).X, DCSx(3).Y)
            drawpline2(DCSy(0), DCSy(1), DCSy(2), 5, Btr, Tr)

            'sraf
            Dim pLen, pnp As Single

            ' CSy(1) and DCSy(1) share one Y, as both derive from the footing's top edge, so the
            ' ties come out horizontal. pLen works out to DFF/1000 + 0.707; e.g. DFF 600 gives
            ' 1.307.
            pLen = DCSy(2).Y - DCSy(1).Y
            ' CInt rounds the number of 0.175 pitches, e.g. 1.307 / 0.175 = 7.47 gives 7 ties.
            ' Each tie sits i*0.175 - 0.1 above the hooks, so the first is 0.075 up.
            pnp = CInt(pLen / 0.175)

            For i = 1 To pnp
                pt1 = New Point3d(CSy(1).X, CSy(1).Y + (i * 0.175) - 0.1, 0)
                pt2 = New Point3d(DCSy(1).X, DCSy(1).Y + (i * 0.175) - 0.1, 0)
                acline1(pt1, pt2, 1, Btr, Tr)
            Next i

            ' Commit comes only after every entity of this record has been added.
            Tr.Commit()
            End Using
        End While
        ' Reached at end of file; on this path the file is closed here rather than in the cancel
        ' branch.
        FileClose(1)
    End Sub
#End Region

End Class
