' Column schedule height range form (COLDSELINPUT) used by FootingCalculator.
Namespace CadmaxForms

    ''' <summary>
    ''' Form shown by the COLDSEL command: the height ranges of the column schedule, one row each as
    ''' "lower,upper,title" with the levels in m. Each time the form is shown and at every edit the
    ''' rows are written to COLHTP.TXT in the working folder as index^lower^upper^title^, indices
    ''' from 1, for COLUMND. Blank rows are left out.
    ''' </summary>
    <ComponentModel.Description("Column schedule height ranges")>
    Public Class COLDSELINPUT
        Inherits InputForm

        <ComponentModel.Description("one row per range: lower level, upper level, title")> Public ranges As String = "0,3,GROUND FLOOR" & vbCrLf & "3,6,FIRST FLOOR"

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            If Not Visible Then Return
            ' The base form builds a one-line box for the field; it is made a multi-line box once.
            Dim box = Controls(0).Controls.OfType(Of TextBox)().First()
            If Not box.Multiline Then
                box.Multiline = True
                box.Height = 120
                box.ScrollBars = ScrollBars.Vertical
                ClientSize = New Size(ClientSize.Width, Controls(0).PreferredSize.Height)
                box.Text = ranges
                AddHandler box.TextChanged, Sub() WriteRanges()
            End If
            WriteRanges()
        End Sub

        Private Sub WriteRanges()
            Dim rows = ranges.Split({vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Where(Function(r) r.Trim() <> "")
            File.WriteAllLines("COLHTP.TXT", rows.Select(Function(r, i) (i + 1) & "^" & String.Join("^", r.Split(","c).Select(Function(f) f.Trim())) & "^"))
        End Sub
    End Class

End Namespace
