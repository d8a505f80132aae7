' Provides AutoCAD commands for a building model. WALL and FACIA each draw a 3D face between two
' picked points, using elevations and heights read from an input form, and tag it with a
' caret-separated VALLETRO xdata string. LOADCH rewrites the load fields in the VALLETRO string of
' SLAB faces whose corners all lie inside an elevation band. EDITXDATA lets the user retype the
' VALLETRO string of selected lines. The drawing commands call SetLayer and RegApp before creating
' the face, so the face goes on the form's layer and the application name is handled before xdata
' is attached.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Partial Public Class FootingCalculator

    ''' <summary>
    ''' Set by COLDSEL once its form's Show call has returned.
    ''' </summary>
    Public ColdselDone As Boolean = False
    ''' <summary>
    ''' Each form is created once with the class instance, so every run of a command reuses the same
    ''' form object and whatever values it still holds.
    ''' </summary>
    Public ActiveColumnForm As New CadmaxForms.COLINPUT
    Public ActiveBeamForm As New CadmaxForms.BEAMINPUT
    Public pfslabinput As New CadmaxForms.SLABINPUT
    Public pfwall As New CadmaxForms.WALLINPUT
    Public pffacia As New CadmaxForms.FACIAINPUT
    Public BeamDesignForm As New CadmaxForms.DBEAMINPUT
    Public ColumnDesignForm As New CadmaxForms.DCOLUMNINPUT
    Public FootingDesignForm As New CadmaxForms.DFOOTINPUT
    Public pfcoldsel As New CadmaxForms.COLDSELINPUT
    Public BeamDetailForm As New CadmaxForms.BEAMDSELINPUT
    Public SlabDetailForm As New CadmaxForms.SLABDINPUT
    Public pfdespro As New CadmaxForms.DESPROCINPUT
    Public pfstaird As New CadmaxForms.STAIRDINPUT
    Public XDataForm As New CadmaxForms.XDATA

    <CommandMethod("COLDSEL")>
    Public Sub COLDSEL()
        pfcoldsel.Show()
        ' The flag is set as soon as Show returns, whatever the user later does in the form.
        ColdselDone = True

    End Sub

    <CommandMethod("FACIA")>
    Public Sub FACIA()
        ' The facia form is shown first, but its values are read only after both points have been
        ' picked.
        pffacia.Show()
        Dim DWG As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = DWG.Database
        Dim ftr As PromptPointResult
        Dim PPO As New PromptPointOptions("")
        PPO.Message = vbLf & "Specify Start point: "
        ftr = DWG.Editor.GetPoint(PPO)
        ' Only Cancel ends the command here; any other status goes on and uses ftr.Value.
        If ftr.Status = PromptStatus.Cancel Then Return
        ' With the start point as base point, the editor draws a rubber-band line from it while
        ' the end point is picked.
        PPO.UseBasePoint = True
        PPO.BasePoint = ftr.Value
        PPO.Message = vbLf & "Specify End point:  "
        Dim ltr As PromptPointResult = DWG.Editor.GetPoint(PPO)
        If ltr.Status = PromptStatus.Cancel Then Return
        Dim elw1, elw2, hw1, hw2, ww As Single
        ' Each form value is turned into text and then implicitly converted back to Single, so the
        ' text must parse as a number.
        elw1 = pffacia.elw1.ToString
        elw2 = pffacia.elw2.ToString
        hw1 = pffacia.hw1.ToString
        hw2 = pffacia.hw2.ToString
        ww = pffacia.ww.ToString
        Dim LRNAME As String = pffacia.LRNAME
        SetLayer(LRNAME)
        RegApp("VALLETRO")
        ' Corners run start-bottom, end-bottom, end-top, start-top. For example, start (0,0), end
        ' (5,0), elw1 0, hw1 3, elw2 0.5 and hw2 2.5 give (0,0,0), (5,0,0.5), (5,0,3) and (0,0,3).
        Dim point1 As New Point3d(ftr.Value.X, ftr.Value.Y, elw1)
        ' Format rounds each coordinate to three decimals as text, which converts back to a
        ' number, so 12.34567 becomes 12.346.
        point1 = New Point3d(Format(point1.X, "#0.000"), Format(point1.Y, "#0.000"), Format(point1.Z, "#0.000"))
        Dim point2 As New Point3d(ltr.Value.X, ltr.Value.Y, elw2)
        point2 = New Point3d(Format(point2.X, "#0.000"), Format(point2.Y, "#0.000"), Format(point2.Z, "#0.000"))
        Dim point3 As New Point3d(ltr.Value.X, ltr.Value.Y, elw2 + hw2)
        point3 = New Point3d(Format(point3.X, "#0.000"), Format(point3.Y, "#0.000"), Format(point3.Z, "#0.000"))
        Dim point4 As New Point3d(ftr.Value.X, ftr.Value.Y, elw1 + hw1)
        point4 = New Point3d(Format(point4.X, "#0.000"), Format(point4.Y, "#0.000"), Format(point4.Z, "#0.000"))

        ' Declared outside the Using block so the second transaction can still reach the face's
        ' ObjectId after the first one commits.
        Dim face As Face
        Using Tr As Transaction = db.TransactionManager.StartTransaction
            Dim Bt As BlockTable = Tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            ' Open the Block table record Model Space for write
            Dim Btr As BlockTableRecord = Tr.GetObject(Bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' The four True arguments make every edge of the face visible.
            face = New Face(point1, point2, point3, point4, True, True, True, True)
            face.SetDatabaseDefaults()
            face.ColorIndex = 5
            Btr.AppendEntity(face)
            Tr.AddNewlyCreatedDBObject(face, True)
            Tr.Commit()
        End Using
        ' The string holds the kind and the width, each followed by a caret, so ww 0.23 gives
        ' "FACIA^0.23^".
        Dim sXData As String = "FACIA^" & ww & "^"
        Dim pObj As DBObject
        ' Create an empty ResultBuffer
        Dim Rb As ResultBuffer = New ResultBuffer
        ' The first transaction has already committed the face, so it is opened again by id here
        ' to attach the xdata.
        Using Tr As Transaction = db.TransactionManager.StartTransaction
            pObj = Tr.GetObject(face.ObjectId, OpenMode.ForWrite)
            ' Add the Regapp name for the Xdata, default is 1001
            Rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
            Rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, sXData))
            ' Assigning XData sets the VALLETRO group to this application name plus the one
            ' string.
            pObj.XData = Rb
            Tr.Commit()
        End Using
    End Sub

    <CommandMethod("WALL")>
    Public Sub WALL()
        pfwall.Show()
        Dim DWG As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = DWG.Database
        Dim tran As Transaction
        Dim ftr As PromptPointResult
        Dim PPO As New PromptPointOptions("")
        PPO.Message = vbLf & "Specify Start point: "
        ftr = DWG.Editor.GetPoint(PPO)
        If ftr.Status = PromptStatus.Cancel Then Return
        PPO.UseBasePoint = True
        PPO.BasePoint = ftr.Value
        PPO.Message = vbLf & "Specify End point:  "
        Dim ltr As PromptPointResult = DWG.Editor.GetPoint(PPO)
        If ltr.Status = PromptStatus.Cancel Then Return
        Dim elw1, elw2, hw1, hw2, ww As Single
        ' These form values are assigned straight to Single, with no text round trip as in FACIA.
        elw1 = pfwall.elw1
        elw2 = pfwall.elw2
        hw1 = pfwall.hw1
        hw2 = pfwall.hw2
        ww = pfwall.ww
        Dim LRNAME As String = pfwall.LRNAME
        SetLayer(LRNAME)
        RegApp("VALLETRO")

        Dim point1 As New Point3d(ftr.Value.X, ftr.Value.Y, elw1)
        point1 = New Point3d(Format(point1.X, "#0.000"), Format(point1.Y, "#0.000"), Format(point1.Z, "#0.000"))
        Dim point2 As New Point3d(ltr.Value.X, ltr.Value.Y, elw2)
        point2 = New Point3d(Format(point2.X, "#0.000"), Format(point2.Y, "#0.000"), Format(point2.Z, "#0.000"))
        Dim point3 As New Point3d(ltr.Value.X, ltr.Value.Y, elw2 + hw2)
        point3 = New Point3d(Format(point3.X, "#0.000"), Format(point3.Y, "#0.000"), Format(point3.Z, "#0.000"))
        Dim point4 As New Point3d(ftr.Value.X, ftr.Value.Y, elw1 + hw1)
        point4 = New Point3d(Format(point4.X, "#0.000"), Format(point4.Y, "#0.000"), Format(point4.Z, "#0.000"))
        ' One transaction both creates the face and attaches its xdata, and it commits once at the
        ' end.
        tran = db.TransactionManager.StartTransaction
        Dim bt As BlockTable = tran.GetObject(db.BlockTableId, OpenMode.ForRead)
        Dim btr As BlockTableRecord = tran.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim face As New Face(point1, point2, point3, point4, True, True, True, True)
        face.SetDatabaseDefaults()
        face.ColorIndex = 5
        btr.AppendEntity(face)
        tran.AddNewlyCreatedDBObject(face, True)
        ' Same layout as FACIA, so ww 0.3 gives "WALL^0.3^".
        Dim sXData As String = "WALL^" & ww & "^"
        Dim pObj As DBObject
        ' Create an empty ResultBuffer
        Dim Rb As ResultBuffer = New ResultBuffer
        ' The face was added in this same transaction, so it can be opened here by id before the
        ' commit.
        pObj = tran.GetObject(face.ObjectId, OpenMode.ForWrite)
        ' Add the Regapp name for the Xdata, default is 1001
        Rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
        Rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, sXData))
        pObj.XData = Rb
        tran.Commit()
    End Sub


    <CommandMethod("LOADCH")>
    Public Sub LOADCH()
        Dim p0, p1, p2, p3 As Point3d
        Dim pd As String
        Dim lvinp As String = InputBox("Enter Lower, Upper Elevation" & vbLf & "to select in between slabs" & vbLf)
        ' The first input holds the lower elevation before the comma and the upper after it, as in
        ' "3,6". A cancelled box, or one value without a comma, changes nothing.
        If InStr(lvinp, ",") = 0 Then Exit Sub
        ' Text before the comma is the lower bound and text after it is the upper bound, both
        ' converted to Single.
        Dim elb As Single = NthField(lvinp, 1, ",")
        Dim eub As Single = NthField(lvinp, 2, ",")
        ' The three load values stay as text and are copied into the xdata string unchanged.
        Dim ldinp As String = InputBox("Enter Live Load, Floor Finish, Light Partition in KN/m2" & vbLf & "with , separator" & vbLf)
        If ldinp = "" Then Exit Sub
        Dim lldint As String = NthField(ldinp, 1, ",")
        Dim flfsh As String = NthField(ldinp, 2, ",")
        Dim ltwl As String = NthField(ldinp, 3, ",")
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim resultTarget As PromptSelectionResult = doc.Editor.GetSelection()
        If resultTarget.Status <> PromptStatus.OK Then Exit Sub
        Dim sset As SelectionSet = resultTarget.Value
        Dim counter As Integer = sset.Count
        Dim i As Integer
        ' The array has one more slot than the selection, and only indexes 0 to counter-1 are
        ' filled.
        Dim objectArray(counter) As SelectedObject
        Dim pObj As DBObject
        ' GETEXTDATA fills these, and rb(1) is then read as the entity's VALLETRO string.
        Dim rbf(1), rb(1) As Object
        Dim sfdsl, slvpl As String
        Dim bfrpt As String
        Dim tran As Transaction = db.TransactionManager.StartTransaction
        For i = 0 To counter - 1
            objectArray(i) = sset(i)
            ' Only 3D faces are examined, and every other selected type is skipped.
            Select Case objectArray(i).ObjectId.ObjectClass.DxfName
                Case "3DFACE"
                    pObj = tran.GetObject(objectArray(i).ObjectId, OpenMode.ForRead)
                    Dim fc As Face = pObj
                    GETEXTDATA(pObj, rbf, rb, "VALLETRO")
                    ' Only faces whose VALLETRO string has SLAB as its first field are touched.
                    ' Faces made by WALL and FACIA carry WALL or FACIA there instead.
                    If NthField(rb(1), 1, "^") = "SLAB" Then
                        p0 = fc.GetVertexAt(0)
                        p1 = fc.GetVertexAt(1)
                        p2 = fc.GetVertexAt(2)
                        p3 = fc.GetVertexAt(3)
                        ' The "#.000" pattern drops the leading zero, so 0.5 becomes ".500", which
                        ' still converts back to 0.5.
                        p0 = New Point3d(Format(p0.X, "#.000"), Format(p0.Y, "#.000"), Format(p0.Z, "#.000"))
                        p1 = New Point3d(Format(p1.X, "#.000"), Format(p1.Y, "#.000"), Format(p1.Z, "#.000"))
                        p2 = New Point3d(Format(p2.X, "#.000"), Format(p2.Y, "#.000"), Format(p2.Z, "#.000"))
                        p3 = New Point3d(Format(p3.X, "#.000"), Format(p3.Y, "#.000"), Format(p3.Z, "#.000"))

                        ' The band is inclusive at both ends. With elb 3 and eub 6, a face with
                        ' all corners at 3.000 passes, while one corner at 6.001 leaves the face
                        ' unchanged.
                        If p0.Z >= elb And p0.Z <= eub And
                               p1.Z >= elb And p1.Z <= eub And
                               p2.Z >= elb And p2.Z <= eub And
                               p3.Z >= elb And p3.Z <= eub Then
                            pd = rb(1)
                            ' The new string is built from three parts. NthFieldPrefix gives the
                            ' part for position 3, the three loads follow with a caret after each,
                            ' and NthFieldRemainder gives the part from position 7.
                            sfdsl = NthFieldPrefix(pd, 3, "^")
                            slvpl = lldint & "^" & flfsh & "^" & ltwl & "^"
                            bfrpt = NthFieldRemainder(pd, 7, "^")
                            pd = sfdsl & slvpl & bfrpt
                            ' The face was opened for reading, so it must be upgraded before its
                            ' xdata can be changed.
                            pObj.UpgradeOpen()
                            ' Create an empty ResultBuffer
                            Dim Rbx As ResultBuffer = New ResultBuffer
                            ' Add the Regapp name for the Xdata, default is 1001
                            Rbx.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                            Rbx.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, pd))
                            ' This buffer replaces the face's VALLETRO data with the single rebuilt
                            ' string.
                            pObj.XData = Rbx
                        End If
                    End If

            End Select
        Next
        ' Every change waits for this single commit after the loop, so all qualifying faces are
        ' updated together.
        sset.Dispose()
        tran.Commit()
    End Sub


    <CommandMethod("EDITXDATA")>
    Public Sub EDITXDATA()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim resultTarget As PromptSelectionResult = doc.Editor.GetSelection()
        If resultTarget.Status <> PromptStatus.OK Then Exit Sub
        Dim sset As SelectionSet = resultTarget.Value
        Dim counter As Integer = sset.Count
        Dim i As Integer
        Dim pObj As DBObject
        Dim strt As String
        Dim objectArray(counter) As SelectedObject
        Dim rbf(1), rb(1) As Object
        Dim tran As Transaction = db.TransactionManager.StartTransaction
        For i = 0 To counter - 1
            objectArray(i) = sset(i)
            Select Case objectArray(i).ObjectId.ObjectClass.DxfName
                ' Only lines are edited, and every other selected type is skipped.
                Case "LINE"
                    pObj = tran.GetObject(objectArray(i).ObjectId, OpenMode.ForRead)
                    Dim lnn As Line = pObj
                    Dim Rbx As ResultBuffer
                    GETEXTDATA(pObj, rbf, rb, "VALLETRO")
                    ' The current string is shown in a message box before the edit prompt appears.
                    MsgBox(rb(1))
                    ' The current string is offered as the default, so confirming it unchanged
                    ' rewrites the same value. The entered text replaces the line's whole VALLETRO
                    ' string.
                    strt = InputBox("eNTER String", , rb(1))
                    ' Cancel keeps this line's string and ends the command.
                    If strt = "" Then Exit For
                    ' The line was opened for reading, so it is upgraded before its xdata is
                    ' replaced.
                    pObj.UpgradeOpen()
                    Rbx = New ResultBuffer
                    Rbx.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VALLETRO"))
                    Rbx.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, strt))
                    pObj.XData = Rbx
            End Select
        Next
        ' Exit For still reaches this commit, so lines edited before a cancel keep their new
        ' strings.
        tran.Commit()
    End Sub


End Class
