''' <summary>
''' MsgBox waits for an answer, so a job that shows one runs here while a timer on the same
''' thread closes each box, keeping its text and the names of the forms open beside it.
''' </summary>
Friend Class MessageBoxes
    Public ReadOnly Texts As New List(Of String)
    Public ReadOnly FormsBeside As New List(Of String)

    Public Shared Function Answer(ByVal job As Action) As MessageBoxes
        Dim seen As New MessageBoxes
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If form.GetType().Name = "MessageBoxForm" Then
                            seen.Texts.Add(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form))
                            seen.FormsBeside.AddRange(Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).Select(Function(f) f.Name))
                            form.Close()
                        End If
                    Next
                End Sub
            timer.Start()
            job()
        End Using
        Return seen
    End Function
End Class
