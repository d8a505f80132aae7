' Stair detailing input form (STAIRDINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the STAIRD command: layer and stair geometry; shows the flight size STAIRD measured.</summary>
    <ComponentModel.Description("Stair detailing input")>
    Public Class STAIRDINPUT
        Inherits InputForm

        <ComponentModel.Description("layer")> Public LRNAME As String = "STAIR"
        <ComponentModel.Description("tread, m")> Public tr As Single = 0.3F
        <ComponentModel.Description("riser, m")> Public rs As Single = 0.15F
        <ComponentModel.Description("number of steps")> Public ns As Single = 10
        <ComponentModel.Description("landing length, m")> Public ld As Single = 1.2F
        <ComponentModel.Description("measured horizontal run, m"), ComponentModel.ReadOnlyAttribute(True)> Public Hdist As Single = 0
        <ComponentModel.Description("measured vertical rise, m"), ComponentModel.ReadOnlyAttribute(True)> Public Vdist As Single = 0
    End Class

End Namespace
