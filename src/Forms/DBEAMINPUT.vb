' Beam design input form (DBEAMINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the DBEAM command: elevation range of the beams to design and the beam design data.</summary>
    <ComponentModel.Description("Beam design input")>
    Public Class DBEAMINPUT
        Inherits InputForm

        <ComponentModel.Description("lowest elevation, m")> Public elevmin As Single = -100000
        <ComponentModel.Description("highest elevation, m")> Public elevmax As Single = 100000
        <ComponentModel.Description("concrete grade 15-40, N/mm2")> Public FCK As Single = 20
        <ComponentModel.Description("main steel, N/mm2")> Public FY1 As Single = 415
        <ComponentModel.Description("stirrup steel, N/mm2")> Public FY2 As Single = 415
        <ComponentModel.Description("main bar 6/8/10/12/16/20/25, mm")> Public DIAMAIN As Single = 16
        <ComponentModel.Description("stirrup bar, mm")> Public DIASTR As Single = 8
        <ComponentModel.Description("clear cover, mm")> Public COVER As Single = 25
    End Class

End Namespace
