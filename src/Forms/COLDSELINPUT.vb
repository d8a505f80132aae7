' Column selection form (COLDSELINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Form shown by the COLDSEL command; src reads no values from it.</summary>
    <ComponentModel.Description("Column selection")>
    Public Class COLDSELINPUT
        Inherits InputForm
    End Class

End Namespace
