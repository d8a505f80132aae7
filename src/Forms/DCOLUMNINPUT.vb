' Column design input form (DCOLUMNINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of the column design (DCOL): steel limits, bar sizes, options and materials.</summary>
    <ComponentModel.Description("Column design input")>
    Public Class DCOLUMNINPUT
        Inherits InputForm

        <ComponentModel.Description("minimum steel, %")> Public pmin As Single = 0.8F
        <ComponentModel.Description("minimum main bar, mm")> Public diamain As Single = 12
        <ComponentModel.Description("minimum tie bar, mm")> Public diatie As Single = 8
        <ComponentModel.Description("apply minimum eccentricity")> Public emin As Boolean = True
        <ComponentModel.Description("add slenderness moments")> Public slender As Boolean = True
        <ComponentModel.Description("concrete grade, N/mm2")> Public fck As Single = 25
        <ComponentModel.Description("steel, N/mm2")> Public fy1 As Single = 415
        <ComponentModel.Description("clear cover, mm")> Public cover As Single = 40
    End Class

End Namespace
