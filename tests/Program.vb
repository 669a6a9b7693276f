' Runs the built OLIMPORT.exe under Mono as a person would: its arguments, its own store file and
' its standard input. A message box is closed with Return, as a person would close it.
Public Class Run
    Public Output As String
    Public Errors As String
    Public ExitCode As Integer
    Public Store As XDocument

    Public Sub New(arguments As String, store As String, Optional input As String = "", Optional environment As String = "", Optional closeBox As String = Nothing)
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim storeFile = Path.GetTempFileName()
        File.WriteAllText(storeFile, store)
        Dim info As New ProcessStartInfo("mono", Path.Combine(folder, "OLIMPORT.exe") & " " & arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("OUTLOOK_STORE") = storeFile
        For Each pair In environment.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            info.EnvironmentVariables(pair.Split("="c)(0)) = pair.Split("="c)(1)
        Next
        Dim closer = If(closeBox Is Nothing, Nothing, Process.Start("bash", "-c ""for i in $(seq 200); do w=$(xdotool search --name '^" & closeBox & "$' | head -1); if [ -n \""$w\"" ]; then sleep 0.3; xdotool windowfocus $w; xdotool key --window $w Return; exit 0; fi; sleep 0.2; done; exit 1"""))
        Using program = Process.Start(info)
            Dim errorText = program.StandardError.ReadToEndAsync()
            program.StandardInput.Write(input)
            program.StandardInput.Close()
            Output = program.StandardOutput.ReadToEnd()
            Assert.True(program.WaitForExit(60000), "OLIMPORT did not end")
            Errors = errorText.Result
            ExitCode = program.ExitCode
        End Using
        If closer IsNot Nothing Then
            closer.WaitForExit()
            Assert.True(closer.ExitCode = 0, "no message box titled " & closeBox)
        End If
        Me.Store = XDocument.Load(storeFile)
        File.Delete(storeFile)
    End Sub

    ' The chart that the run printed.
    Public ReadOnly Property Chart As XElement
        Get
            Return XElement.Parse(Output)
        End Get
    End Property
End Class
