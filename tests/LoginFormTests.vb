Imports Xunit

Public Class LoginFormTests
    <Fact>
    Public Sub OpensWithItsImages()
        ' The image sizes show that the form's embedded images loaded. AcceptButton is OK, so
        ' Enter presses it.
        Using Form As New LoginForm()
            Form.Show()
            Assert.True(Form.Visible)
            Assert.Equal(New Drawing.Size(372, 171), Form.LogoPictureBox.Image.Size)
            Assert.Equal(New Drawing.Size(39, 33), Form.PictureBox1.Image.Size)
            Assert.Equal("&Username :", Form.UsernameLabel.Text)
            Assert.Equal("&Password :", Form.PasswordLabel.Text)
            Assert.True(Form.UsernameTextBox.Visible AndAlso Form.PasswordTextBox.Visible)
            Assert.Same(Form.OK, Form.AcceptButton)
        End Using
    End Sub
End Class
