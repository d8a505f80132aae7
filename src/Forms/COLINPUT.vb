' Column input form (COLINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the COLUMN command: layer, elevations and section of the column line it draws.</summary>
    <ComponentModel.Description("Column input")>
    Public Class COLINPUT
        Inherits InputForm

        <ComponentModel.Description("layer")> Public LRNAME As String = "COLUMN"
        <ComponentModel.Description("bottom elevation, m")> Public Elev1 As Single = 0
        <ComponentModel.Description("top elevation, m")> Public Elev2 As Single = 3
        <ComponentModel.Description("rectangular; off = circular")> Public Panel1 As Boolean = True
        <ComponentModel.Description("rectangular side X, mm")> Public DCX As Single = 300
        <ComponentModel.Description("rectangular side Y, mm")> Public DCY As Single = 450
        <ComponentModel.Description("circular diameter, mm")> Public DCD As Single = 450
    End Class

End Namespace
