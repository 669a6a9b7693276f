' Stand-in for Visual Basic's GetObject(PathName), which under Mono ends in Marshal.BindToMoniker,
' a member Mono does not implement. As COM's file moniker would, it makes the chart program and has
' it open the document. It is compiled into OLIMPORT, so Module1's own call binds to it first.
Module FileMoniker
    Function GetObject(PathName As String) As Object
        Dim chart = CreateObject("Milestones")
        chart.open(PathName)
        Return chart
    End Function
End Module
