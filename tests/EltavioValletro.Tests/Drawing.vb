' Test helper: opens a new drawing in a fresh folder and runs commands through the stand-in's command line.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports StandIn

Public Class Drawing
    Public ReadOnly Folder As String
    Public ReadOnly Plugin As FootingCalculator
    Private ReadOnly log As New StringWriter()

    ''' <summary>A new empty drawing TEST.DWG in a new folder, which becomes the current folder.</summary>
    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "ev-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        CommandLine.Open(GetType(FootingCalculator).Assembly, Path.Combine(Folder, "TEST.DWG"))
        Plugin = CommandLine.Instance(GetType(FootingCalculator))
        Editor.Output = log
    End Sub

    ''' <summary>Runs a command, answering its prompts with the given lines; returns what it printed.</summary>
    Public Function Run(command As String, ParamArray answers As String()) As String
        Dim start = log.ToString().Length
        Editor.Input = New StringReader(String.Join(vbLf, answers))
        CommandLine.Execute(command)
        Dim printed = log.ToString().Substring(start)
        Assert.DoesNotContain("; error", printed)
        Return printed
    End Function

    ''' <summary>The entities of model space that are not erased.</summary>
    Public Function Entities() As List(Of Entity)
        Return Application.DocumentManager.MdiActiveDocument.Database.ModelSpace.Entities().ToList()
    End Function

    ''' <summary>The single data string that an entity's record of the given application holds.</summary>
    Public Shared Function Record(e As Entity, app As String) As String
        Dim rb = e.GetXDataForApplication(app)
        Return If(rb Is Nothing, Nothing, CStr(rb.AsArray()(1).Value))
    End Function

    Public Function ReadFile(name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, name))
    End Function
End Class
