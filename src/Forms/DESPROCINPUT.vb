' Design report input form (DESPROCINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of DESPROC and DESPEXEL: member type reported and elevation range taken.</summary>
    <ComponentModel.Description("Design report input")>
    Public Class DESPROCINPUT
        Inherits InputForm

        <ComponentModel.Description("FOOT, BEAM or COLUMN")> Public memb As String = "FOOT"
        <ComponentModel.Description("lowest elevation, m")> Public lzv As Single = -100000
        <ComponentModel.Description("highest elevation, m")> Public uzv As Single = 100000
    End Class

End Namespace
