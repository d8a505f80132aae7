' Stand-in for the AutoCAD host: the application, its one active document and the document manager.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New Database()
        Public ReadOnly Property Editor As New Editor()

        ''' <summary>
        ''' AutoCAD has no public Document constructor; this stub makes one with fresh Database and
        ''' Editor.
        ''' </summary>
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return ApplicationServices.Application.DocumentManager
            End Get
        End Property
    End Class

End Namespace
