' Stand-in for the AutoCAD host: its command line. It loads the plug-in, finds its CommandMethod
' commands and runs the commands typed on standard input, one a line.
Imports System.Globalization
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace StandIn

    Public Class CommandLine
        Private Shared ReadOnly commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly instances As New Dictionary(Of Type, Object)

        ''' <summary>Usage: AutoCAD.exe plug-in.dll drawing-path</summary>
        Public Shared Function Main(args As String()) As Integer
            If args.Length <> 2 Then
                Console.Error.WriteLine("usage: mono AutoCAD.exe <plug-in dll> <drawing path>")
                Return 2
            End If
            Open(Assembly.LoadFrom(args(0)), args(1))
            Editor.Output.WriteLine("Drawing " & Application.DocumentManager.MdiActiveDocument.Name & ", " & commands.Count & " commands loaded.")
            Do
                Editor.Output.Write("Command: ")
                Dim line = Editor.ReadLine()
                If line Is Nothing OrElse line.Trim().ToUpperInvariant() = "QUIT" Then Return 0
                If line.Trim() <> "" Then Execute(line.Trim())
            Loop
        End Function

        ''' <summary>Opens a new empty drawing of the given path and loads the plug-in's commands.</summary>
        Public Shared Sub Open(plugIn As Assembly, drawingPath As String)
            Application.DocumentManager.MdiActiveDocument = New Document(Path.GetFullPath(drawingPath))
            instances.Clear()
            commands.Clear()
            For Each t In plugIn.GetTypes()
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
                    Dim attr = m.GetCustomAttribute(Of CommandMethodAttribute)()
                    If attr IsNot Nothing Then commands(attr.GlobalName) = m
                Next
            Next
        End Sub

        ''' <summary>Runs one command by name, as typed at the command line; an exception in it is printed.</summary>
        Public Shared Sub Execute(name As String)
            ' Unlike AutoCAD's LIST command, which asks you to select objects and reports only
            ' those, this stub takes no selection and prints every entity in model space.
            If name.ToUpperInvariant() = "LIST" Then
                List(Application.DocumentManager.MdiActiveDocument.Database, Editor.Output)
                Return
            End If
            Dim m As MethodInfo = Nothing
            If Not commands.TryGetValue(name, m) Then
                Editor.Output.WriteLine("Unknown command """ & name & """.")
                Return
            End If
            Try
                m.Invoke(If(m.IsStatic, Nothing, Instance(m.DeclaringType)), Nothing)
            Catch ex As TargetInvocationException
                Editor.Output.WriteLine("; error in " & name.ToUpperInvariant() & ": " & ex.InnerException.ToString())
            End Try
        End Sub

        ''' <summary>The document's one instance of a class with command methods, made at its first use.</summary>
        Public Shared Function Instance(type As Type) As Object
            Dim target As Object = Nothing
            If Not instances.TryGetValue(type, target) Then
                target = Activator.CreateInstance(type)
                instances(type) = target
            End If
            Return target
        End Function

        Private Shared Function Text(p As Point3d) As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.###},{1:0.###},{2:0.###})", p.X, p.Y, p.Z)
        End Function

        ''' <summary>Prints every entity of model space with its points, radius or text, and XData.</summary>
        Public Shared Sub List(db As Database, output As TextWriter)
            For Each e In db.ModelSpace.Entities()
                Dim line = Hex(e.Handle) & " " & e.DxfName & " layer=" & e.Layer & " color=" & e.ColorIndex &
                           " " & String.Join(" ", e.Points().Select(AddressOf Text))
                If TypeOf e Is Circle Then line &= " radius=" & CType(e, Circle).Radius.ToString(CultureInfo.InvariantCulture)
                If TypeOf e Is DBText Then line &= " text=""" & CType(e, DBText).TextString & """"
                If TypeOf e Is AlignedDimension Then line &= " text=""" & CType(e, AlignedDimension).DimensionText & """"
                output.WriteLine(line)
                Dim xdata = e.XData
                If xdata Is Nothing Then Continue For
                Dim group As String = Nothing
                For Each tv In xdata.AsArray()
                    If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                        If group IsNot Nothing Then output.WriteLine(group)
                        group = "  " & CStr(tv.Value) & ":"
                    Else
                        group &= " " & Convert.ToString(tv.Value, CultureInfo.InvariantCulture)
                    End If
                Next
                output.WriteLine(group)
            Next
        End Sub
    End Class

End Namespace
