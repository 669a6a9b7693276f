<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the built OLIMPORT.exe under Mono as a person would: its arguments, its own store file and
' its standard input. Message boxes with the given title are closed with Return, as a person would.
Public Module Stores
    Public ReadOnly Sample As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-store.xml"))
End Module

Public Class Run
    Public Output As String
    Public Errors As String
    Public ExitCode As Integer
    Public Boxes As Integer
    Public Store As XDocument

    Private Const CloseBoxes = "n=0; last=; while kill -0 $1 2>/dev/null; do w=$(xdotool search --name ""^$2\$"" 2>/dev/null | head -1)
if [ -n ""$w"" ] && [ ""$w"" != ""$last"" ]; then sleep 0.3; xdotool windowfocus $w; xdotool key --window $w Return; n=$((n+1)); last=$w; fi; sleep 0.2; done; echo $n"

    Public Sub New(arguments As String, store As String, Optional input As String = "", Optional box As String = "Error", Optional culture As String = "en_US.UTF-8", Optional folder As String = Nothing)
        Dim storeFile = Path.GetTempFileName()
        File.WriteAllText(storeFile, store)
        Dim info As New ProcessStartInfo("mono", Path.Combine(If(folder, AppDomain.CurrentDomain.BaseDirectory), "OLIMPORT.exe") & " " & arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("OUTLOOK_STORE") = storeFile
        info.EnvironmentVariables("LANG") = culture
        Using program = Process.Start(info)
            Dim closer = Process.Start(New ProcessStartInfo("bash", "-s " & program.Id & " " & box) With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            closer.StandardInput.Write(CloseBoxes)
            closer.StandardInput.Close()
            Dim outputText = program.StandardOutput.ReadToEndAsync()
            Dim errorText = program.StandardError.ReadToEndAsync()
            program.StandardInput.Write(input)
            program.StandardInput.Close()
            Dim ended = program.WaitForExit(60000)
            If Not ended Then program.Kill()
            Assert.True(ended, "OLIMPORT did not end")
            Output = outputText.Result
            Errors = errorText.Result
            ExitCode = program.ExitCode
            Boxes = CInt(closer.StandardOutput.ReadToEnd())
        End Using
        Me.Store = XDocument.Load(storeFile)
        File.Delete(storeFile)
    End Sub

    ' The chart that the run printed.
    Public ReadOnly Property Chart As XElement
        Get
            Return XElement.Parse(Output)
        End Get
    End Property

    ' Each line of the chart as its subject (column 5) and its symbols' dates and types.
    Public ReadOnly Property Rows As String()
        Get
            Return Chart.Elements("line").Select(Function(l) l.Elements("cell").First(Function(c) c.@column = "5").Value & ":" &
                String.Join(",", l.Elements("symbol").Select(Function(s) s.@date & " " & s.@type))).ToArray()
        End Get
    End Property

    ' The chart's date headings as "level unit count".
    Public ReadOnly Property Headings As String()
        Get
            Return Chart.Elements("heading").Select(Function(h) h.@level & " " & h.@unit & " " & h.@count).ToArray()
        End Get
    End Property
End Class
