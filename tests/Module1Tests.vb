' Module1.Main shares the process's console, working directory and environment: one class, run in turn.
Public Class Module1Tests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temporary work folder
    ''' with an empty instrument folder inside it.
    ''' </summary>
    Private ReadOnly work As String = IO.Directory.CreateTempSubdirectory().FullName
    Private ReadOnly instrument As String = IO.Directory.CreateDirectory(IO.Path.Combine(work, "instrument")).FullName
    Private Const MissingFile As String = "ErrorQuery: -256, File name not found: default.dlog" & vbCrLf

    Private Function Run(instrumentDir As String) As String
        ' Passing Nothing deletes the variable, so Initialize then finds no folder.
        Environment.SetEnvironmentVariable("N67XX_INSTRUMENT_DIR", instrumentDir)
        IO.Directory.SetCurrentDirectory(work)
        Dim output As New IO.StringWriter
        Console.SetOut(output)
        ' The console input holds one blank line, so a single ReadLine gets an empty string and
        ' any later read gets Nothing.
        Console.SetIn(New IO.StringReader(vbCrLf))
        Module1.Main()
        Return output.ToString()
    End Function

    Private Function PutFile(size As Integer) As Byte()
        Dim data(size - 1) As Byte
        Random.Shared.NextBytes(data)
        IO.File.WriteAllBytes(IO.Path.Combine(instrument, "default.dlog"), data)
        Return data
    End Function

    <Theory, InlineData(2500), InlineData(2048)>
    Public Sub CopiesTheFileByteForByte(size As Integer)
        Dim data As Byte() = PutFile(size)
        Dim output As String = Run(instrument)
        Assert.Equal(data, IO.File.ReadAllBytes(IO.Path.Combine(work, "default.dlog")))
        Assert.Matches("^Identifier: \S.*\r\nRevision: \S.*\r\nDescription: \S.*\r\n", output)
        Assert.Contains("Closing initialized driver...", output)
    End Sub

    <Fact>
    Public Sub PrintsQueuedErrorsBeforeCodeZero()
        ' Neither of the first two runs finds default.dlog, so each appends a -256 line to the
        ' instrument folder's error-queue file.
        Run(instrument)
        Run(instrument)
        PutFile(10)
        ' The third run should print both queued errors first, since each ErrorQuery removes the
        ' first line, then code 0 once the queue is empty; the leading vbCrLf makes the first
        ' match start a line.
        Assert.Contains(vbCrLf & MissingFile & MissingFile & "ErrorQuery: 0, No error", Run(instrument))
    End Sub

    <Fact>
    Public Sub FailedInitializeClosesNothing()
        Dim output As String = Run(Nothing)
        Assert.Contains("Exception Error:" & Environment.NewLine & "  No instrument at GPIB0::20::INSTR", output)
        Assert.DoesNotContain("Closing", output)
    End Sub

    <Fact>
    Public Sub MissingFileIsReportedAndTheDriverClosed()
        Dim output As String = Run(instrument)
        Assert.Contains("Exception Error:" & Environment.NewLine & "  File name not found: default.dlog", output)
        Assert.Contains("Closing initialized driver...", output)
        ' The missing file must leave no copy, not even an empty one, in the work folder.
        Assert.False(IO.File.Exists(IO.Path.Combine(work, "default.dlog")))
    End Sub
End Class
