' Beam detailing selection form (BEAMDSELINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the BEAMD command: elevation range of the beams taken.</summary>
    <ComponentModel.Description("Beam detailing selection")>
    Public Class BEAMDSELINPUT
        Inherits InputForm

        <ComponentModel.Description("lowest elevation, m")> Public lzv As Single = -100000
        <ComponentModel.Description("highest elevation, m")> Public uzv As Single = 100000
    End Class

End Namespace
