' Wall input form (WALLINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the WALL command: layer, base elevations, end heights and thickness of the wall face.</summary>
    <ComponentModel.Description("Wall input")>
    Public Class WALLINPUT
        Inherits InputForm

        <ComponentModel.Description("layer")> Public LRNAME As String = "WALL"
        <ComponentModel.Description("start base elevation, m")> Public elw1 As Single = 3
        <ComponentModel.Description("end base elevation, m")> Public elw2 As Single = 3
        <ComponentModel.Description("start height, m")> Public hw1 As Single = 3
        <ComponentModel.Description("end height, m")> Public hw2 As Single = 3
        <ComponentModel.Description("thickness, m")> Public ww As Single = 0.23F
    End Class

End Namespace
