''' <summary>
''' Checks that a freshly shown Form1's title ends with its own assembly's version.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FormOpensWithVersionInTitle()
        Using form As New Form1()
            form.Show()
            Assert.Equal("Install Pacific Solution Components for Measure - " & GetType(Form1).Assembly.GetName().Version.ToString(), form.Text)
        End Using
    End Sub
End Class
