' Defines AutoCAD commands that draw beams and columns as plain lines and label each one with a
' caret-separated tag stored as VALLETRO extended data, plus a command that rewrites the width and
' depth inside existing beam tags. BEAM and COLUMN read sizes and elevations from their forms.
' Before attaching data they make the form's layer current through SetLayer and register VALLETRO
' through RegApp, because AutoCAD rejects XData that names an unregistered application. Each
' drawing command commits the new line in one transaction and attaches its tag in a second.
' DIARODS and STHIC fill caller-supplied arrays with fixed ascending values.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Windows

Partial Public Class FootingCalculator
    ''' <summary>
    ''' Resizes beams already in the drawing: among the selected entities, only LINEs whose VALLETRO
    ''' tag starts with BEAM and whose two endpoints both lie in the entered elevation band get new
    ''' width and depth fields.
    ''' </summary>
    <CommandMethod("BMCH")>
    Public Sub BMCH()
        Dim DCH1, lup1, lup2 As String
        Dim LUP3, LUP4 As Single

        Dim doc1 As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db1 As Database = doc1.Database
        Dim acdbobj As DBObject
        Dim acTrans1 As Autodesk.AutoCAD.DatabaseServices.Transaction
        Dim PsrSelSet As Autodesk.AutoCAD.EditorInput.SelectionSet
        Dim PsrRes As PromptSelectionResult = doc1.Editor.GetSelection
        ' A cancelled or empty selection ends the command before any prompt or transaction.
        If PsrRes.Status <> PromptStatus.OK Then Exit Sub
        Dim lo1 As Integer
        Dim RET1 As String
        PsrSelSet = PsrRes.Value
        Dim leng1 As Integer = PsrSelSet.Count
        Dim svarArray(leng1) As SelectedObject
        Dim RET2(1) As Object
        Dim RET3(1) As Object
        Dim RET4(1) As Object
        ' The band is typed as "lower,upper", for example "3,6". Input without a comma ends the
        ' command.
        lup1 = InputBox("Enter lower Elevation," & vbLf & "Upper Elevation seperated" & vbLf & "by , to select in bewtween beams:")
        If InStr(lup1, ",") = 0 Then Exit Sub
        LUP3 = NthField(lup1, 1, ",")
        LUP4 = NthField(lup1, 2, ",")

        lup2 = InputBox("Enter new size of Beam" & vbLf & "Width , Depth in mm with , comma seperator" & vbLf)
        If lup2 = "" Then Exit Sub
        Dim NW As String = NthField(lup2, 1, ",")
        Dim ND As String = NthField(lup2, 2, ",")
        acTrans1 = db1.TransactionManager.StartTransaction()
        For lo1 = 0 To leng1 - 1
            svarArray(lo1) = PsrSelSet.Item(lo1)
            ' The DXF class name is read from the ObjectId, so the type is known before the object
            ' is opened.
            RET1 = svarArray(lo1).ObjectId.ObjectClass.DxfName

            acdbobj = acTrans1.GetObject(svarArray(lo1).ObjectId, OpenMode.ForRead)
            If RET1 = "LINE" Then

                Dim stpn As Line = acdbobj
                Dim STP, ENP As Point3d
                STP = stpn.StartPoint
                ENP = stpn.EndPoint
                ' Each coordinate is rounded to three decimals through Format before it is
                ' compared with the band.
                STP = New Point3d(Format(STP.X, "#0.000"), Format(STP.Y, "#0.000"), Format(STP.Z, "#0.000"))
                ENP = New Point3d(Format(ENP.X, "#0.000"), Format(ENP.Y, "#0.000"), Format(ENP.Z, "#0.000"))

                ' GETEXTDATA reads the VALLETRO data into RET2 and RET3, and the tag string is
                ' taken from RET3(1).
                GETEXTDATA(acdbobj, RET2, RET3, "VALLETRO")
                If NthField(RET3(1), 1, "^") = "BEAM" Then
                    ' The band is inclusive at both ends and both endpoints must fall inside it.
                    ' With "3,6", a line running from Z 3.000 to Z 6.000 qualifies, while one
                    ' starting at Z 2.999 does not.
                    If STP.Z >= LUP3 And ENP.Z >= LUP3 And STP.Z <= LUP4 And ENP.Z <= LUP4 Then

                        DCH1 = RET3(1)
                        ' Rebuilds the tag with the new width and depth as fields two and three,
                        ' followed by what NthFieldRemainder yields from field 4 of the old tag.
                        DCH1 = "BEAM^" & NW & "^" & ND & "^" & NthFieldRemainder(DCH1, 4, "^")
                        ' The entity was opened for read, so it has to be upgraded before its
                        ' XData can be replaced.
                        acdbobj.UpgradeOpen()
                        Dim resbb As New ResultBuffer
                        resbb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                        resbb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, DCH1))
                        acdbobj.XData = resbb
                    End If
                End If

            End If
        Next


        PsrSelSet.Dispose()
        ' Every qualifying beam changed in the loop is saved by this single commit.
        acTrans1.Commit()
    End Sub
    ''' <summary>
    ''' Draws one beam as a green line between two picked points. The start point gets the form's
    ''' first elevation and the end point the second.
    ''' </summary>
    <CommandMethod("BEAM")>
    Sub BEAM()
        ActiveBeamForm.Show()
        Dim P0, P1, [OR], OR1, LR, SSC, EEC As String
        Dim LUP1, LUP2 As Single
        Dim HALVE1, TAG1 As String
        Dim DIR1 As Boolean = False
        Dim doc1 As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db1 As Database = doc1.Database
        Dim acPnt3d1 As Point3d
        Dim ppor As New PromptPointOptions("")
        Dim PPRES As PromptPointResult
        ppor.Message = ControlChars.Lf & "Specify Start point: "
        PPRES = doc1.Editor.GetPoint(ppor)
        ' Only Cancel ends the command here. Any other non-OK status falls through with the
        ' returned value.
        If PPRES.Status = PromptStatus.Cancel Then Return
        Dim P1n As Point3d = PPRES.Value
        ppor.UseBasePoint = True
        ' The end-point prompt rubber-bands from the start point.
        ppor.BasePoint = PPRES.Value
        ppor.Message = ControlChars.Lf & "Specify End point:  "
        PPRES = doc1.Editor.GetPoint(ppor)
        If PPRES.Status = PromptStatus.Cancel Then Return
        Dim P2 As Point3d = PPRES.Value
        OR1 = ActiveBeamForm.LRNAME
        SetLayer(OR1)
        RegApp("VALLETRO")
        LUP1 = ActiveBeamForm.Elev1.ToString
        LUP2 = ActiveBeamForm.Elev2.ToString

        P1n = New Point3d(P1n.X, P1n.Y, LUP1)
        P2 = New Point3d(P2.X, P2.Y, LUP2)
        P1n = New Point3d(Format(P1n.X, "#0.000"), Format(P1n.Y, "#0.000"), Format(P1n.Z, "#0.000"))
        P2 = New Point3d(Format(P2.X, "#0.000"), Format(P2.Y, "#0.000"), Format(P2.Z, "#0.000"))

        P0 = ActiveBeamForm.WBM.ToString
        P1 = ActiveBeamForm.DBM.ToString
        ' SSC, EEC and HALVE1 are strings, so the integers 1 and 0 are stored as "1" and "0" for
        ' the tag.
        If ActiveBeamForm.SPS = True Then SSC = 1 Else SSC = 0
        If ActiveBeamForm.EPS = True Then EEC = 1 Else EEC = 0
        If ActiveBeamForm.SSC = True Then HALVE1 = 1 Else HALVE1 = 0
        ' When the start flag is off, the line is drawn end to start and the tag records start 1,
        ' end 0. For example, SPS off and EPS on gives a line from P2 to P1n tagged "^1^0^".
        If SSC = "0" Then
            DIR1 = True
            SSC = "1" : EEC = "0"
        End If
        ' Tag layout: BEAM^width^depth^start^end^halve^. BMCH later replaces only the width and
        ' depth fields.
        TAG1 = "BEAM" & "^" & P0 & "^" & P1 & "^" & SSC & "^" & EEC & "^" & HALVE1 & "^"
        Dim acTrans1 As Autodesk.AutoCAD.DatabaseServices.Transaction
        Dim acline As Autodesk.AutoCAD.DatabaseServices.Line
        acTrans1 = db1.TransactionManager.StartTransaction()
        Dim acBlkTbl1 As BlockTable
        acBlkTbl1 = acTrans1.GetObject(db1.BlockTableId, OpenMode.ForRead)
        Dim acBlkTblRc1 As BlockTableRecord
        acBlkTblRc1 = acTrans1.GetObject(acBlkTbl1(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        If DIR1 = False Then
            ' Reversing the points also reverses the elevations, so in the flipped case the line
            ' starts at the second elevation.
            acline = New Line(P1n, P2)
        Else
            acline = New Line(P2, P1n)
        End If
        ' SetDatabaseDefaults picks up the current layer that SetLayer set above.
        acline.SetDatabaseDefaults()
        acline.ColorIndex = 3
        acBlkTblRc1.AppendEntity(acline)
        acTrans1.AddNewlyCreatedDBObject(acline, True)
        acTrans1.Commit()
        Dim LINEREF As DBObject
        Dim resbb As New ResultBuffer
        ' A second transaction reopens the committed line by its ObjectId for write so that the
        ' tag can be attached.
        acTrans1 = db1.TransactionManager.StartTransaction()
        LINEREF = acTrans1.GetObject(acline.ObjectId, OpenMode.ForWrite)

        resbb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
        resbb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, TAG1))
        LINEREF.XData = resbb
        acTrans1.Commit()

    End Sub
    ''' <summary>
    ''' Places a column as a vertical yellow line at the picked point, rising from the form's first
    ''' elevation to its second at the same X and Y.
    ''' </summary>
    <CommandMethod("COLUMN")>
    Sub COLUMN()
        ActiveColumnForm.Show()
        Dim P0, P1, [OR], OR1, LR As String
        Dim LUP1, LUP2, SE1, SE2, DIA1, ang1 As Single
        Dim newORs As String
        Dim SHAPE1, TAG1 As String

        Dim doc1 As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db1 As Database = doc1.Database
        Dim acPnt3d1 As Point3d
        Dim ppor As New PromptPointOptions("")
        Dim PPRES As PromptPointResult
        Dim PARor As New PromptAngleOptions("")
        Dim PARres As PromptAngleResult
        ppor.Message = ControlChars.Lf & "Specify Insertion point: "
        PPRES = doc1.Editor.GetPoint(ppor)
        If PPRES.Status = PromptStatus.Cancel Then Return
        OR1 = ActiveColumnForm.LRNAME
        LUP1 = ActiveColumnForm.Elev1
        LUP2 = ActiveColumnForm.Elev2

        ' Panel1 selects a rectangular section sized by DCX and DCY. Otherwise the section is
        ' circular and sized by DCD.
        If ActiveColumnForm.Panel1 = True Then
            SHAPE1 = "R"
            SE1 = ActiveColumnForm.DCX.ToString
            SE2 = ActiveColumnForm.DCY.ToString
        Else
            SHAPE1 = "C"
            DIA1 = ActiveColumnForm.DCD.ToString
        End If
        SetLayer(OR1)
        RegApp("VALLETRO")
        Dim p11 As New Point3d(PPRES.Value.X, PPRES.Value.Y, LUP1)
        p11 = New Point3d(Format(p11.X, "#0.000"), Format(p11.Y, "#0.000"), Format(p11.Z, "#0.000"))
        Dim p22 As New Point3d(p11.X, p11.Y, LUP2)
        If SHAPE1 = "R" Then
            ' Rectangular tags have five fields (COLUMN^R^x^y^angle^) and circular tags four
            ' (COLUMN^C^diameter^angle^), so field positions after the shape letter depend on the
            ' shape.
            TAG1 = "COLUMN" & "^" & "R" & "^" & SE1 & "^" & SE2 & "^" & ang1 & "^"
        Else

            TAG1 = "COLUMN" & "^" & "C" & "^" & DIA1 & "^" & ang1 & "^"
        End If
        Dim acTrans1 As Autodesk.AutoCAD.DatabaseServices.Transaction
        Dim acline As Autodesk.AutoCAD.DatabaseServices.Line
        acTrans1 = db1.TransactionManager.StartTransaction()
        Dim acBlkTbl1 As BlockTable
        acBlkTbl1 = acTrans1.GetObject(db1.BlockTableId, OpenMode.ForRead)
        Dim acBlkTblRc1 As BlockTableRecord
        acBlkTblRc1 = acTrans1.GetObject(acBlkTbl1(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        p11 = New Point3d(Format(p11.X, "#0.000"), Format(p11.Y, "#0.000"), Format(p11.Z, "#0.000"))
        p22 = New Point3d(Format(p22.X, "#0.000"), Format(p22.Y, "#0.000"), Format(p22.Z, "#0.000"))
        acline = New Line(p11, p22)
        acline.SetDatabaseDefaults()
        acline.ColorIndex = 2
        acBlkTblRc1.AppendEntity(acline)
        acTrans1.AddNewlyCreatedDBObject(acline, True)
        acTrans1.Commit()
        Dim LINEREF As DBObject
        Dim resbb As New ResultBuffer
        acTrans1 = db1.TransactionManager.StartTransaction()
        LINEREF = acTrans1.GetObject(acline.ObjectId, OpenMode.ForWrite)
        resbb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
        resbb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, TAG1))
        LINEREF.XData = resbb
        acTrans1.Commit()
    End Sub
    ''' <summary>
    ''' Makes the named layer current, creating it first when the layer table lacks it, so that
    ''' entities drawn afterwards land on it. Always returns True.
    ''' </summary>
    Public Function SetLayer(ByVal LRNAME As String)
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim LayerId As ObjectId
        Dim lyrTbl As LayerTable
        Using lyrTrans As Autodesk.AutoCAD.DatabaseServices.Transaction =
        db.TransactionManager.StartTransaction()
            ' Start the transaction...

            ' ... open the Layer table for read ...


            lyrTbl = lyrTrans.GetObject(db.LayerTableId,
                                        OpenMode.ForRead)

            If Not lyrTbl.Has(LRNAME) Then

                ' Upgrade the Layer table for write...
                lyrTbl.UpgradeOpen()

                ' There's no layer, so create a new one...
                Dim newLayer As New LayerTableRecord

                newLayer.Name = LRNAME

                ' ... and add the new layer
                lyrTbl.Add(newLayer)
                ' The new record has to be registered with the transaction, or it is not saved on
                ' commit.
                lyrTrans.AddNewlyCreatedDBObject(newLayer, True)


            End If
            ' The layer is looked up while the table is still open.
            LayerId = lyrTbl(LRNAME)
            ' The current layer is set inside the same transaction that may have created the
            ' layer, so the Id is valid when it is assigned.
            db.Clayer = LayerId

            ' Commit the transaction...

            lyrTrans.Commit()
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Ensures that a registered-application record with the given name exists. This must happen
    ''' before any XData naming that application is assigned. Always returns True.
    ''' </summary>
    Public Function RegApp(ByVal appname As String)
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim regAppTbl As RegAppTable
        Dim regAppTblRcd As RegAppTableRecord
        Using acTrans3 As Transaction = db.TransactionManager.StartTransaction()
            regAppTbl = acTrans3.GetObject(db.RegAppTableId, OpenMode.ForRead)

            If Not regAppTbl.Has(appname) Then
                regAppTblRcd = New RegAppTableRecord()
                regAppTblRcd.Name = appname
                regAppTbl.UpgradeOpen()
                regAppTbl.Add(regAppTblRcd)
                acTrans3.AddNewlyCreatedDBObject(regAppTblRcd, True)
                ' The commit only happens when a record was added. When the name already exists
                ' nothing has changed, so leaving the Using block without a commit alters nothing.
                acTrans3.Commit()
            End If
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Writes seven ascending values into indexes 0 to 6, so the caller's array needs at least
    ''' seven elements.
    ''' </summary>
    Sub DIARODS(ByRef DR1() As Single)
        DR1(0) = 6
        DR1(1) = 8
        DR1(2) = 10
        DR1(3) = 12
        DR1(4) = 16
        DR1(5) = 20
        DR1(6) = 25
    End Sub
    ''' <summary>
    ''' Writes twenty-five ascending values, from 50 to 1000, into indexes 0 to 24, so the caller's
    ''' array needs at least twenty-five elements.
    ''' </summary>
    Sub STHIC(ByRef STK1() As Single)
        STK1(0) = 50
        STK1(1) = 75
        STK1(2) = 100
        STK1(3) = 110
        STK1(4) = 120
        STK1(5) = 125
        STK1(6) = 130
        STK1(7) = 140
        STK1(8) = 150
        STK1(9) = 160
        STK1(10) = 175
        STK1(11) = 200
        STK1(12) = 225
        STK1(13) = 250
        STK1(14) = 275
        STK1(15) = 300
        STK1(16) = 350
        STK1(17) = 400
        STK1(18) = 450
        STK1(19) = 500
        STK1(20) = 600
        STK1(21) = 700
        STK1(22) = 800
        STK1(23) = 900
        STK1(24) = 1000
    End Sub
End Class
