' Beam input form (BEAMINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the BEAM command: layer, end elevations, section and end flags of the beam line it draws.</summary>
    <ComponentModel.Description("Beam input")>
    Public Class BEAMINPUT
        Inherits InputForm

        <ComponentModel.Description("layer")> Public LRNAME As String = "BEAM"
        <ComponentModel.Description("start elevation, m")> Public Elev1 As Single = 3
        <ComponentModel.Description("end elevation, m")> Public Elev2 As Single = 3
        <ComponentModel.Description("width, mm")> Public WBM As Single = 230
        <ComponentModel.Description("depth, mm")> Public DBM As Single = 450
        <ComponentModel.Description("start end fixed")> Public SPS As Boolean = True
        <ComponentModel.Description("end fixed")> Public EPS As Boolean = True
        <ComponentModel.Description("halve loads on this beam")> Public SSC As Boolean = False
    End Class

End Namespace
