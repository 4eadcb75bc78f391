''' <summary>
''' Runs a job the way a user sits in front of it: what Excel shows on standard output is kept,
''' each message box is read and its first button (OK) pressed, and a save dialog gets FileName
''' typed in and Save pressed, or Cancel when FileName is Nothing.
''' </summary>
Friend Class UserInput
    Public Property FileName As String
    Public ReadOnly Property Messages As New List(Of String)
    Public Property Shown As String

    Public Function Run(ByVal job As Action) As UserInput
        Dim oldOut = Console.Out
        Dim output As New StringWriter
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, AddressOf Answer
            timer.Start()
            Console.SetOut(output)
            Try
                job()
            Finally
                Console.SetOut(oldOut)
            End Try
        End Using
        Shown = output.ToString
        Return Me
    End Function

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each form In Application.OpenForms.Cast(Of Form).ToArray
            Dim buttons = AllControls(form).OfType(Of Button).ToList
            If form.GetType.Name = "MessageBoxForm" Then
                Messages.Add(CStr(form.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)))
                buttons(0).PerformClick()
            ElseIf buttons.Exists(Function(b) b.Text = "Cancel") Then
                If FileName Is Nothing Then
                    buttons.Find(Function(b) b.Text = "Cancel").PerformClick()
                Else
                    AllControls(form).OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileName
                    buttons.Find(Function(b) b.Text = "Save").PerformClick()
                End If
            End If
        Next
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function
End Class
