' Stand-in for the AutoCAD host: the editor's prompts, answered by lines of text, and selection sets.
Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' Each Editor prompt prints its message to Output and takes the next line of Input as the
    ''' answer, while WinForms messages keep flowing. Points and numbers are parsed with the
    ''' invariant culture and asked again until they parse, and ESC or end of input gives Cancel.
    ''' Selections come from model space by ALL, a W window or handles, and a SelectionFilter then
    ''' narrows them.
    ''' </summary>
    Public Enum PromptStatus
        Cancel = -5002
        [Error] = -5001
        None = 5000
        OK = 5100
    End Enum

    Public Class PromptOptions
        Public Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptAngleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = "Select objects:"
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public Property Value As Point3d
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public Property Value As Double
    End Class

    Public Class PromptAngleResult
        Inherits PromptDoubleResult
    End Class

    Public Class PromptIntegerResult
        Inherits PromptResult
        Public Property Value As Integer
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public Property Value As SelectionSet
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId

        Public Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IDisposable
        Private ReadOnly items As List(Of SelectedObject)

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            items = ids.Select(Function(id) New SelectedObject(id)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return items(index)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Keeps entities whose DXF name (code 0) and layer (code 8) fit the given
    ''' comma-separated wildcard patterns.</summary>
    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()

        Public Sub New(values As TypedValue())
            Me.values = values
        End Sub

        Friend Function Accepts(e As Entity) As Boolean
            For Each tv In values
                ' Only codes 0 and 8 are checked and any other code is passed over, so a filter
                ' on, say, color (62) keeps entities that AutoCAD would drop; VB Like patterns are
                ' used here instead of AutoCAD wildcards, so characters such as @ and ~ lose their
                ' AutoCAD meaning.
                Dim actual As String = If(tv.TypeCode = DxfCode.Start, e.DxfName, If(tv.TypeCode = DxfCode.LayerName, e.Layer, Nothing))
                If actual IsNot Nothing AndAlso Not CStr(tv.Value).Split(","c).Any(Function(p) actual.ToUpperInvariant() Like p.Trim().ToUpperInvariant()) Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>Answers each prompt with the next line of Input (ESC or the end of input cancels),
    ''' keeping WinForms messages flowing while it waits.</summary>
    Public Class Editor
        Public Shared Property Input As TextReader = Console.In
        Public Shared Property Output As TextWriter = Console.Out

        ''' <summary>Reads the next line of Input, echoed, keeping WinForms messages flowing while it waits.</summary>
        Friend Shared Function ReadLine() As String
            Output.Flush()
            Dim reader = Input
            Dim pending = Threading.Tasks.Task.Run(Function() reader.ReadLine())
            While Not pending.Wait(20)
                System.Windows.Forms.Application.DoEvents()
            End While
            If pending.Result IsNot Nothing Then Output.WriteLine(pending.Result)
            Return pending.Result
        End Function

        ''' <summary>Prints the message and reads one line; Nothing when the user cancels.</summary>
        Private Function Ask(message As String) As String
            Output.Write(message.TrimStart(vbLf(0)) & " ")
            Dim line As String = ReadLine()
            If line Is Nothing OrElse line.Trim().ToUpperInvariant() = "ESC" Then Return Nothing
            Return line.Trim()
        End Function

        Private Shared Function ParseNumbers(text As String) As Double()
            Dim parts = text.Split(","c)
            Dim values(parts.Length - 1) As Double
            For i = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i), NumberStyles.Float, CultureInfo.InvariantCulture, values(i)) Then Return Nothing
            Next
            Return values
        End Function

        Private Shared Function ParsePoint(text As String) As Point3d?
            Dim v = ParseNumbers(text)
            If v Is Nothing OrElse v.Length < 2 OrElse v.Length > 3 Then Return Nothing
            Return New Point3d(v(0), v(1), If(v.Length = 3, v(2), 0))
        End Function

        Private Function AskPoint(message As String) As PromptPointResult
            Do
                Dim line = Ask(message)
                If line Is Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Cancel}
                Dim p = ParsePoint(line)
                If p.HasValue Then Return New PromptPointResult With {.Status = PromptStatus.OK, .Value = p.Value}
                Output.WriteLine("Point or option keyword required.")
            Loop
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Return AskPoint(options.Message)
        End Function

        ''' <summary>
        ''' basePoint is ignored here, while AutoCAD draws the rubber-band rectangle from it.
        ''' </summary>
        Public Function GetCorner(message As String, basePoint As Point3d) As PromptPointResult
            Return AskPoint(message)
        End Function

        Public Function GetDouble(message As String) As PromptDoubleResult
            Do
                Dim line = Ask(message)
                If line Is Nothing Then Return New PromptDoubleResult With {.Status = PromptStatus.Cancel}
                Dim v = ParseNumbers(line)
                If v IsNot Nothing AndAlso v.Length = 1 Then Return New PromptDoubleResult With {.Status = PromptStatus.OK, .Value = v(0)}
                Output.WriteLine("Requires numeric value.")
            Loop
        End Function

        Public Function GetInteger(message As String) As PromptIntegerResult
            Do
                Dim line = Ask(message)
                Dim value As Integer
                If line Is Nothing Then Return New PromptIntegerResult With {.Status = PromptStatus.Cancel}
                If Integer.TryParse(line, value) Then Return New PromptIntegerResult With {.Status = PromptStatus.OK, .Value = value}
                Output.WriteLine("Requires an integer value.")
            Loop
        End Function

        ''' <summary>
        ''' The whole trimmed line is returned with its spaces, while AutoCAD's GetString without
        ''' AllowSpaces ends the answer at the first space.
        ''' </summary>
        Public Function GetString(message As String) As PromptResult
            Dim line = Ask(message)
            If line Is Nothing Then Return New PromptResult With {.Status = PromptStatus.Cancel}
            Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = line}
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>ALL, a window "W x1,y1 x2,y2" (entities lying wholly inside), or handles.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim line = Ask(options.MessageForAdding)
            If line Is Nothing Then Return New PromptSelectionResult With {.Status = PromptStatus.Cancel}
            Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim found As IEnumerable(Of Entity) = ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.ModelSpace.Entities()
            If words.Length = 3 AndAlso words(0).ToUpperInvariant() = "W" AndAlso ParsePoint(words(1)).HasValue AndAlso ParsePoint(words(2)).HasValue Then
                Dim a = ParsePoint(words(1)).Value, b = ParsePoint(words(2)).Value
                found = found.Where(Function(e) e.Points().All(Function(p) p.X >= Math.Min(a.X, b.X) AndAlso p.X <= Math.Max(a.X, b.X) AndAlso p.Y >= Math.Min(a.Y, b.Y) AndAlso p.Y <= Math.Max(a.Y, b.Y)))
            ElseIf line.ToUpperInvariant() <> "ALL" Then
                Dim wanted = words.SelectMany(Function(w) w.Split(","c)).Where(Function(w) w <> "").Select(Function(w) w.ToUpperInvariant()).ToList()
                found = found.Where(Function(e) wanted.Contains(Hex(e.Handle)))
            End If
            If filter IsNot Nothing Then found = found.Where(AddressOf filter.Accepts)
            Dim ids = found.Select(Function(e) e.ObjectId).ToList()
            Output.WriteLine(ids.Count & " found")
            If ids.Count = 0 Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = New SelectionSet(ids)}
        End Function
    End Class

End Namespace
