Public Class StartTests
    <Fact>
    Public Sub MainFormOpensWithItsTitle()
        Using form As New JalriRex.MainForm()
            form.Show()
            Application.DoEvents()
            Assert.True(form.Visible)
            Assert.Equal("JalriRex", form.Text)
        End Using
    End Sub
End Class
