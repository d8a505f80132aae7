' Extended data form (XDATA) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>Form kept by FootingCalculator as XDataForm; src reads no values from it.</summary>
    <ComponentModel.Description("Extended data")>
    Public Class XDATA
        Inherits InputForm
    End Class

End Namespace
