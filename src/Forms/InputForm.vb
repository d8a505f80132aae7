' Base of the CADMAX input forms: shows a label and an editor for every public field of the derived form.
Namespace CadmaxForms

    ''' <summary>
    ''' A derived form declares its inputs as public fields with start values. On first display
    ''' this form adds a CheckBox for each Boolean field and a TextBox for each String or Single
    ''' field, and every edit is written into the field at once. Closing only hides the form, and
    ''' each time it is shown again the editors are refreshed from the fields. A field marked
    ''' ReadOnlyAttribute(True) is shown in a read-only box; a DescriptionAttribute adds a caption
    ''' (on the class it becomes the window title).
    ''' </summary>
    Public Class InputForm
        Inherits Form

        Private ReadOnly Editors As New List(Of KeyValuePair(Of Reflection.FieldInfo, Control))
        Private Built As Boolean
        Private Refreshing As Boolean

        Public Sub New()
            Dim title = DirectCast(Attribute.GetCustomAttribute(Me.GetType(), GetType(ComponentModel.DescriptionAttribute)), ComponentModel.DescriptionAttribute)
            Text = If(title Is Nothing, Me.GetType().Name, title.Description)
            TopMost = True
            ShowInTaskbar = False
            MaximizeBox = False
            MinimizeBox = False
            AutoScroll = True
            StartPosition = FormStartPosition.CenterScreen
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            BuildControls()
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            If Visible Then
                BuildControls()
                RefreshControls()
            End If
            MyBase.OnVisibleChanged(e)
        End Sub

        ''' <summary>Shows the form; one already on the screen shows the field values a command wrote since.</summary>
        Public Shadows Sub Show()
            If Visible Then RefreshControls()
            MyBase.Show()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
        End Sub

        Private Sub BuildControls()
            If Built Then Return
            Built = True
            Dim table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Location = New Point(0, 0), .Padding = New Padding(6)}
            For Each field In Me.GetType().GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
                Dim f = field
                Dim editor As Control
                If f.FieldType Is GetType(Boolean) Then
                    Dim box As New CheckBox With {.AutoSize = True}
                    AddHandler box.CheckedChanged, Sub() Store(f, box.Checked)
                    editor = box
                Else
                    Dim ro = DirectCast(Attribute.GetCustomAttribute(f, GetType(ComponentModel.ReadOnlyAttribute)), ComponentModel.ReadOnlyAttribute)
                    Dim box As New TextBox With {.Width = 160, .ReadOnly = ro IsNot Nothing AndAlso ro.IsReadOnly}
                    AddHandler box.TextChanged, Sub() Store(f, box.Text)
                    editor = box
                End If
                Dim note = DirectCast(Attribute.GetCustomAttribute(f, GetType(ComponentModel.DescriptionAttribute)), ComponentModel.DescriptionAttribute)
                table.Controls.Add(New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left,
                    .Text = If(note Is Nothing, f.Name, f.Name & "  (" & note.Description & ")")})
                table.Controls.Add(editor)
                Editors.Add(New KeyValuePair(Of Reflection.FieldInfo, Control)(f, editor))
            Next
            Controls.Add(table)
            Dim pref = table.PreferredSize
            ClientSize = New Size(Math.Max(pref.Width + SystemInformation.VerticalScrollBarWidth, 240), Math.Max(Math.Min(pref.Height, 640), 40))
        End Sub

        ''' <summary>Writes an edit into its field; text that does not parse leaves a Single unchanged.</summary>
        Private Sub Store(f As Reflection.FieldInfo, value As Object)
            If Refreshing Then Return
            If f.FieldType Is GetType(Single) Then
                Dim number As Single
                If Single.TryParse(CStr(value).Trim(), Globalization.NumberStyles.Float,
                                   Globalization.CultureInfo.InvariantCulture, number) Then f.SetValue(Me, number)
            Else
                f.SetValue(Me, value)
            End If
        End Sub

        ''' <summary>Shows the current field values, including any a command wrote before Show.</summary>
        Private Sub RefreshControls()
            Refreshing = True
            Try
                For Each pair In Editors
                    Dim value = pair.Key.GetValue(Me)
                    If TypeOf pair.Value Is CheckBox Then
                        DirectCast(pair.Value, CheckBox).Checked = CBool(value)
                    ElseIf TypeOf value Is Single Then
                        pair.Value.Text = CSng(value).ToString(Globalization.CultureInfo.InvariantCulture)
                    Else
                        pair.Value.Text = CStr(value)
                    End If
                Next
            Finally
                Refreshing = False
            End Try
        End Sub

    End Class

End Namespace
