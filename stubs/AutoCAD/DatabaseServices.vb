' Stand-in for the AutoCAD host: the drawing database, its tables, transactions, entities and XData.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        Start = 0
        LayerName = 8
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextMid = 4
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IDisposable
        Private ReadOnly items As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            items.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            items.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return items.ToArray()
        End Function

        Public Function GetEnumerator() As ResultBufferEnumerator
            Return New ResultBufferEnumerator(items)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ResultBufferEnumerator
        Private ReadOnly items As List(Of TypedValue)
        Private index As Integer = -1

        Friend Sub New(items As List(Of TypedValue))
            Me.items = items
        End Sub

        Public ReadOnly Property Current As TypedValue
            Get
                Return items(index)
            End Get
        End Property

        Public Function MoveNext() As Boolean
            index += 1
            Return index < items.Count
        End Function
    End Class

    ''' <summary>Names one object of a database; the stand-in keeps the object itself.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Target.DxfName)
            End Get
        End Property
    End Structure

    Public MustInherit Class DBObject
        Implements IDisposable
        Private ReadOnly groupsByApp As New List(Of KeyValuePair(Of String, List(Of TypedValue)))
        Friend Property Database As Database
        Public Property Handle As Long
        Public Property IsErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Database Is Nothing, Nothing, New ObjectId(Me))
            End Get
        End Property

        Public MustOverride ReadOnly Property DxfName As String

        ''' <summary>Reading gives every application's groups, or Nothing; setting replaces only the
        ''' groups of the applications that the buffer names, each of which must be registered.</summary>
        Public Property XData As ResultBuffer
            Get
                If groupsByApp.Count = 0 Then Return Nothing
                Dim rb As New ResultBuffer()
                For Each app In groupsByApp
                    rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, app.Key))
                    app.Value.ForEach(AddressOf rb.Add)
                Next
                Return rb
            End Get
            Set(value As ResultBuffer)
                Dim groups As List(Of TypedValue) = Nothing
                For Each tv In value.AsArray()
                    If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                        Dim app As String = CStr(tv.Value)
                        If Database IsNot Nothing AndAlso Not Database.RegAppTable.Has(app) Then
                            Throw New InvalidOperationException("eRegappIdNotFound: " & app)
                        End If
                        Dim at As Integer = groupsByApp.FindIndex(Function(p) p.Key = app)
                        groups = New List(Of TypedValue)
                        If at < 0 Then
                            groupsByApp.Add(New KeyValuePair(Of String, List(Of TypedValue))(app, groups))
                        Else
                            groupsByApp(at) = New KeyValuePair(Of String, List(Of TypedValue))(app, groups)
                        End If
                    ElseIf groups Is Nothing Then
                        Throw New InvalidOperationException("eBadDxfSequence: XData must start with a 1001 group")
                    Else
                        groups.Add(tv)
                    End If
                Next
                groupsByApp.RemoveAll(Function(p) p.Value.Count = 0)
            End Set
        End Property

        Public Function GetXDataForApplication(appName As String) As ResultBuffer
            Dim at As Integer = groupsByApp.FindIndex(Function(p) p.Key = appName)
            If at < 0 Then Return Nothing
            Dim rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))
            groupsByApp(at).Value.ForEach(AddressOf rb.Add)
            Return rb
        End Function

        ''' <summary>
        ''' This does nothing here, because the stub keeps no open modes. AutoCAD turns an object
        ''' opened for read into one that is open for write.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        Public Sub [Erase](erasing As Boolean)
            IsErased = erasing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String
        Public Property ColorIndex As Integer = 256
        Public Property Linetype As String = "ByLayer"

        ''' <summary>Gives the entity the current layer of the active drawing.</summary>
        Public Sub SetDatabaseDefaults()
            ' Only the layer is set. AutoCAD's SetDatabaseDefaults also applies the current color,
            ' linetype and other entity defaults.
            Layer = ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.CurrentLayerName
        End Sub

        ''' <summary>The points that the command line's LIST prints and a selection window tests.</summary>
        Public MustOverride Function Points() As Point3d()
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub

        Public Overrides ReadOnly Property DxfName As String = "LINE"

        Public Overrides Function Points() As Point3d()
            Return {StartPoint, EndPoint}
        End Function
    End Class

    Public Class Face
        Inherits Entity
        Private ReadOnly vertices(3) As Point3d

        Public Sub New(p1 As Point3d, p2 As Point3d, p3 As Point3d, p4 As Point3d,
                       e1 As Boolean, e2 As Boolean, e3 As Boolean, e4 As Boolean)
            ' The four edge-visibility flags are ignored, unlike AutoCAD's Face, which keeps one
            ' for each edge.
            vertices(0) = p1 : vertices(1) = p2 : vertices(2) = p3 : vertices(3) = p4
        End Sub

        Public Function GetVertexAt(index As Short) As Point3d
            Return vertices(index)
        End Function

        Public Overrides ReadOnly Property DxfName As String = "3DFACE"

        Public Overrides Function Points() As Point3d()
            Return CType(vertices.Clone(), Point3d())
        End Function
    End Class

    Public Class Polyline
        Inherits Entity
        Private ReadOnly vertices As New List(Of Point2d)
        Public Property Closed As Boolean

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            ' Bulge and widths are dropped. AutoCAD's Polyline stores them with the vertex, so
            ' arcs and widths are lost here.
            vertices.Insert(index, pt)
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return vertices(index)
        End Function

        Public Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"

        Public Overrides Function Points() As Point3d()
            Return vertices.Select(Function(p) New Point3d(p.X, p.Y, 0)).ToArray()
        End Function
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub

        Public Overrides ReadOnly Property DxfName As String = "POINT"

        Public Overrides Function Points() As Point3d()
            Return {Position}
        End Function
    End Class

    Public Class Circle
        Inherits Entity
        Public Property Center As Point3d
        Public Property Radius As Double

        Public Overrides ReadOnly Property DxfName As String = "CIRCLE"

        Public Overrides Function Points() As Point3d()
            Return {New Point3d(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3d(Center.X + Radius, Center.Y + Radius, Center.Z)}
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double
        Public Property Rotation As Double
        Public Property HorizontalMode As TextHorizontalMode

        Public Overrides ReadOnly Property DxfName As String = "TEXT"

        Public Overrides Function Points() As Point3d()
            Return {If(HorizontalMode = TextHorizontalMode.TextLeft, Position, AlignmentPoint)}
        End Function
    End Class

    Public Class Leader
        Inherits Entity
        Private ReadOnly vertices As New List(Of Point3d)
        Public Property HasArrowHead As Boolean
        Public Property Dimscale As Double = 1

        Public Sub AppendVertex(pt As Point3d)
            vertices.Add(pt)
        End Sub

        Public Overrides ReadOnly Property DxfName As String = "LEADER"

        Public Overrides Function Points() As Point3d()
            Return vertices.ToArray()
        End Function
    End Class

    Public Class AlignedDimension
        Inherits Entity
        Public Property XLine1Point As Point3d
        Public Property XLine2Point As Point3d
        Public Property DimLinePoint As Point3d
        Public Property Dimscale As Double = 1
        Public Property DimensionStyle As ObjectId
        Public Property DimensionText As String = ""

        Public Overrides ReadOnly Property DxfName As String = "DIMENSION"

        Public Overrides Function Points() As Point3d()
            Return {XLine1Point, XLine2Point, DimLinePoint}
        End Function
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return Me.GetType().Name.Replace("TableRecord", "").ToUpperInvariant()
            End Get
        End Property
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Private ReadOnly records As New Dictionary(Of String, SymbolTableRecord)(StringComparer.OrdinalIgnoreCase)

        Public Function Has(name As String) As Boolean
            Return records.ContainsKey(name)
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                ' A missing name throws KeyNotFoundException from the dictionary, where AutoCAD
                ' raises its own runtime exception.
                Return records(name).ObjectId
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New InvalidOperationException("eDuplicateRecordName: " & record.Name)
            records.Add(record.Name, record)
            Database.AddObject(record)
            Return record.ObjectId
        End Function

        Public Overrides ReadOnly Property DxfName As String = "TABLE"
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class RegAppTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly appended As New List(Of Entity)

        Public Function AppendEntity(entity As Entity) As ObjectId
            If entity.Layer Is Nothing Then entity.Layer = Database.CurrentLayerName
            Database.AddObject(entity)
            appended.Add(entity)
            Return entity.ObjectId
        End Function

        ''' <summary>The entities of this block that are not erased, in the order they were added.</summary>
        Public Function Entities() As IEnumerable(Of Entity)
            Return appended.Where(Function(e) Not e.IsErased).ToList()
        End Function

    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            ' The open mode is ignored and the stored object is returned. Writing to an object
            ' opened ForRead therefore does not throw eNotOpenForWrite, as it does in AutoCAD.
            If id.Target Is Nothing Then Throw New InvalidOperationException("eNullObjectId")
            If id.Target.IsErased Then Throw New InvalidOperationException("eWasErased")
            Return id.Target
        End Function

        ''' <summary>
        ''' This does nothing here. AutoCAD hands the new object to the transaction, so that it is
        ''' committed or undone along with it.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        ''' <summary>
        ''' Commit and Dispose both do nothing, so every change stays even when the transaction is
        ''' disposed without Commit. AutoCAD aborts such a transaction and undoes its changes.
        ''' </summary>
        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    Public Class Database
        Private nextHandle As Long = &H20
        Private ReadOnly linetypes As New LinetypeTable()
        Public ReadOnly Property TransactionManager As New TransactionManager()
        Friend ReadOnly Property RegAppTable As New RegAppTable()
        Public Property Clayer As ObjectId
        Public Property Pdmode As Integer
        Public Property Pdsize As Double
        Public ReadOnly Property Dimstyle As ObjectId
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property RegAppTableId As ObjectId
        Public ReadOnly Property LinetypeTableId As ObjectId

        Public Sub New()
            ' This builds only model space, layer 0, the ACAD application, the Continuous linetype
            ' and a Standard dimension style. AutoCAD's default drawing also has paper space and
            ' the ByLayer and ByBlock linetypes, among others.
            Dim blocks As New BlockTable(), layers As New LayerTable()
            For Each table As SymbolTable In {blocks, layers, RegAppTable, linetypes}
                AddObject(table)
            Next
            BlockTableId = blocks.ObjectId : LayerTableId = layers.ObjectId
            RegAppTableId = RegAppTable.ObjectId : LinetypeTableId = linetypes.ObjectId
            blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            Clayer = layers.Add(New LayerTableRecord With {.Name = "0"})
            RegAppTable.Add(New RegAppTableRecord With {.Name = "ACAD"})
            linetypes.Add(New LinetypeTableRecord With {.Name = "Continuous"})
            Dim standard As New DimStyleTableRecord With {.Name = "Standard"}
            AddObject(standard)
            Dimstyle = standard.ObjectId
        End Sub

        Friend Sub AddObject(obj As DBObject)
            obj.Database = Me
            obj.Handle = nextHandle
            nextHandle += 1
        End Sub

        Friend ReadOnly Property CurrentLayerName As String
            Get
                Return CType(Clayer.Target, SymbolTableRecord).Name
            End Get
        End Property

        ''' <summary>The model space block, whose entities the command line lists and selects.</summary>
        Public ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return CType(CType(BlockTableId.Target, BlockTable)(BlockTableRecord.ModelSpace).Target, BlockTableRecord)
            End Get
        End Property

        ''' <summary>The host reads the named line type from the given file; the stand-in only records its name.</summary>
        Public Sub LoadLineTypeFile(name As String, fileName As String)
            linetypes.Add(New LinetypeTableRecord With {.Name = name})
        End Sub
    End Class

End Namespace
