' The start: the example program reads its commands from standard input.
Public Class Example
    <Fact>
    Public Sub CommandsFromStandardInput()
        Dim output As New IO.StringWriter()
        Dim standardOut = Console.Out
        Console.SetIn(New IO.StringReader("set TestResults_v1 0 reporting_detection_limit 0.5" & vbLf & "call GetTestID TestResults_v1 0 dt_result" & vbLf))
        Console.SetOut(output)
        Try
            Assert.Equal(0, EddCheck.Main({"sample.xml"}))
        Finally
            Console.SetOut(standardOut)
        End Try
        Dim lines() As String = output.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal(1, lines.Count(Function(l) l.StartsWith("TestResults_v1" & vbTab & "0" & vbTab & "detect_flag" & vbTab & "5" & vbTab)))
        Assert.Equal({"100", "dt_result: "}, lines.Skip(lines.Length - 3).Take(2))
    End Sub
End Class
