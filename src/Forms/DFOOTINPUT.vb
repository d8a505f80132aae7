' Footing design input form (DFOOTINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>
    ''' Input form of the DFOOT command: footing type code, soil capacity and footing design data.
    ''' foottype is TYPE^side^value^. TYPE picks the routine: ISFOOT isolated square (IFOOT, side and
    ''' value unused), IRFOOT rectangular (RFOOT: side LX or LY, value = that fixed side in m), IEFOOT
    ''' eccentric (EFOOT: side LX, RX, BY or UY = edge the column sits at, value = fixed other side in
    ''' m, 0 for square), ICFOOT corner (CFOOT: side LL, LR, UL or UR, value unused).
    ''' </summary>
    <ComponentModel.Description("Footing design input")>
    Public Class DFOOTINPUT
        Inherits InputForm

        <ComponentModel.Description("ISFOOT^^0^, IRFOOT^LX|LY^m^, IEFOOT^LX|RX|BY|UY^m^, ICFOOT^LL|LR|UL|UR^0^")> Public foottype As String = "ISFOOT^^0^"
        <ComponentModel.Description("safe bearing capacity, kN/m2")> Public sbc As Single = 200
        <ComponentModel.Description("clear cover, mm")> Public cover As Single = 50
        <ComponentModel.Description("main bar 6/8/10/12/16/20/25, mm")> Public diamain As Single = 12
        <ComponentModel.Description("concrete grade, N/mm2")> Public fck As Single = 20
        <ComponentModel.Description("steel, N/mm2")> Public fy1 As Single = 415
    End Class

End Namespace
