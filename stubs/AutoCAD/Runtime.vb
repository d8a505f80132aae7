' Stand-in for the AutoCAD host: command registration and run-time class information.
Namespace Autodesk.AutoCAD.Runtime

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Public Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

End Namespace
