''' <summary>
''' Runs an option that OLIMPORT does not recognise and expects a clean exit with no output or error
''' text.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub NoRecognisedOptionEndsDoingNothing()
        Dim run As New Run("opt9", "<store current=""Tasks""><folder name=""Tasks"" /></store>")
        Assert.True(run.ExitCode = 0, run.Errors)
        Assert.Equal("", run.Output)
        Assert.Equal("", run.Errors)
    End Sub
End Class
