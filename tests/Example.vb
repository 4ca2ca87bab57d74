' The start: the example program reads its commands from standard input.
Public Class Example
    <Fact>
    Public Sub CommandsFromStandardInput()
        ' As in the Database tests, the example runs inside a domain named EDGE whose setup copies
        ' the current one.
        Dim edge As AppDomain = AppDomain.CreateDomain("EDGE", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim run = CType(edge.CreateInstanceAndUnwrap(GetType(ExampleRun).Assembly.FullName, GetType(ExampleRun).FullName), ExampleRun)
            ' Each input line is one command: set a cell, the on command with 13, set another
            ' cell, then call a handler function; the output is split on both line-ending forms.
            Dim lines() As String = run.Run("set TestResults_v1 0 reporting_detection_limit 0.5" & vbLf & "on 13" & vbLf &
                "set FieldResults_v1 0 result_value 9.2" & vbLf & "call GetTestID TestResults_v1 0 dt_result" & vbLf).Split({vbCrLf, vbLf}, StringSplitOptions.None)
            ' Error lines are table, row, column and code separated by tabs; the new reporting
            ' limit must yield exactly one detect_flag line with code 5.
            Assert.Equal(1, lines.Count(Function(l) l.StartsWith("TestResults_v1" & vbTab & "0" & vbTab & "detect_flag" & vbTab & "5" & vbTab)))
            Assert.Contains(lines, Function(l) l.StartsWith("TestResults_v1: ") AndAlso l.Contains("reporting_detection_limit=0.5"))
            ' After "on 13", setting result_value to 9.2 must give exactly one line with code 13.
            Assert.Equal(1, lines.Count(Function(l) l.StartsWith("FieldResults_v1" & vbTab & "0" & vbTab & "result_value" & vbTab & "13" & vbTab)))
            ' The two lines before the last split piece are the call's result and its dt_result
            ' line.
            Assert.Equal({"100", "dt_result: "}, lines.Skip(lines.Length - 3).Take(2))
        Finally
            AppDomain.Unload(edge)
        End Try
    End Sub

    <Fact>
    Public Sub LogAppendsOneLine()
        Dim share As String = "/fileserver.example/departments/IT/EquisCustomLogs"
        ' Creating the folder first lets WriteToFile append even on a fresh machine, and the GUID
        ' makes the last line identify this write.
        IO.Directory.CreateDirectory(share)
        Dim text As String = "line " & Guid.NewGuid().ToString()
        Call New EQEDDCHKHandler().WriteToFile(text)
        Assert.Equal(text, IO.File.ReadAllLines(share & "/log.txt").Last())
    End Sub
End Class

''' <summary>The example's Main, run with the given standard input in the AppDomain this is made in.</summary>
Public Class ExampleRun
    Inherits MarshalByRefObject

    Public Function Run(input As String) As String
        Dim output As New IO.StringWriter()
        ' Console's reader and writer are set for this domain only, so Main reads the given
        ' commands and its output is captured.
        Console.SetIn(New IO.StringReader(input))
        Console.SetOut(output)
        Assert.Equal(0, EddCheck.Main({"sample.xml"}))
        Return output.ToString()
    End Function
End Class
