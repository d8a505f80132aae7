' Slab input form (SLABINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Input form of SLAB and RESLAB: layer, loads stored on the slab and the slab design data.</summary>
    <ComponentModel.Description("Slab input")>
    Public Class SLABINPUT
        Inherits InputForm

        ''' <summary>
        ''' InputForm builds one labelled editor for each public field declared here, and the
        ''' caption in brackets comes from the Description. LRNAME is the only String field, so any
        ''' text typed into it is stored exactly as typed, even when empty.
        ''' </summary>
        <ComponentModel.Description("layer")> Public LRNAME As String = "SLAB"
        ''' <summary>
        ''' This and every Single field below is parsed with the invariant culture, so 2.5 is
        ''' accepted. Text such as 2,5 or 2x does not parse and leaves the previous value in place.
        ''' </summary>
        <ComponentModel.Description("live load, kN/m2")> Public ll As Single = 2
        <ComponentModel.Description("floor finish, kN/m2")> Public ff As Single = 1
        <ComponentModel.Description("light partition, kN/m2")> Public lp As Single = 1
        <ComponentModel.Description("concrete grade, N/mm2")> Public fck As Single = 20
        <ComponentModel.Description("main steel, N/mm2")> Public fy1 As Single = 415
        <ComponentModel.Description("distribution steel, N/mm2")> Public fy2 As Single = 415
        <ComponentModel.Description("minimum thickness, mm")> Public stk As Single = 100
        <ComponentModel.Description("clear cover, mm")> Public cover As Single = 20
        <ComponentModel.Description("minimum main bar, mm")> Public mrd As Single = 8
        <ComponentModel.Description("main spacing min, mm")> Public mspmin As Single = 100
        <ComponentModel.Description("main spacing max, mm")> Public mspmax As Single = 300
        <ComponentModel.Description("minimum distribution bar, mm")> Public drd As Single = 8
        <ComponentModel.Description("distribution spacing min, mm")> Public dspmin As Single = 100
        <ComponentModel.Description("distribution spacing max, mm")> Public dspmax As Single = 300
    End Class

End Namespace
