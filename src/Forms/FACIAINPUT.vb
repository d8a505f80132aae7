' Facia input form (FACIAINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the FACIA command: layer, base elevations, end heights and width of the facia face.</summary>
    <ComponentModel.Description("Facia input")>
    Public Class FACIAINPUT
        Inherits InputForm

        <ComponentModel.Description("layer")> Public LRNAME As String = "FACIA"
        <ComponentModel.Description("start base elevation, m")> Public elw1 As Single = 3
        <ComponentModel.Description("end base elevation, m")> Public elw2 As Single = 3
        <ComponentModel.Description("start height, m")> Public hw1 As Single = 0.6F
        <ComponentModel.Description("end height, m")> Public hw2 As Single = 0.6F
        <ComponentModel.Description("width, m")> Public ww As Single = 0.1F
    End Class

End Namespace
