' Slab detailing selection form (SLABDINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the SLABD command: layer of the bars drawn and elevation range of the slabs taken.</summary>
    <ComponentModel.Description("Slab detailing selection")>
    Public Class SLABDINPUT
        Inherits InputForm

        <ComponentModel.Description("layer for the bars")> Public lrname As String = "SLABREINF"
        <ComponentModel.Description("lowest elevation, m")> Public lzv As Single = -100000
        <ComponentModel.Description("highest elevation, m")> Public uzv As Single = 100000
    End Class

End Namespace
