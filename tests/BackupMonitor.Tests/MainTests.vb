' Each test runs the built BackupMonitor.exe under mono, as a user does, against Mono's own
' Application log kept as files in a fresh temporary folder.
Public Class MainTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder, so no test sees another's events.
    ''' </summary>
    Private ReadOnly logFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Const Searching As String = "Searching for backup errors in the Windows Application log..." & vbLf & vbLf
    Private Const Help As String = "Scans for logged errors from the Backup Utility for Windows" & vbLf

    Public Sub New()
        ' The Application folder must exist before the variable below points the event log at the
        ' parent folder.
        Directory.CreateDirectory(Path.Combine(logFolder, "Application"))
        ' Read by EventLog here and inherited by the program started below.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & logFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder and every event written into it are deleted recursively after each test.
        Directory.Delete(logFolder, True)
    End Sub

    ' Writes an event and returns its time and message as the program shows them.
    Private Function Write(source As String, type As EventLogEntryType, message As String, Optional written As Date = Nothing) As String
        EventLog.WriteEntry(source, message, type, 58)
        Dim applicationLog = Path.Combine(logFolder, "Application")
        ' This relies on each entry being stored as its own numbered file, so after three writes
        ' the newest is 3.log.
        Dim file = Path.Combine(applicationLog, Directory.GetFiles(applicationLog, "*.log").Length & ".log")
        ' A date left at its default keeps the file's real write time.
        If written <> Nothing Then IO.File.SetLastWriteTime(file, written)
        ' The time is read back from the file, so the expected text matches the stored time even
        ' when it was just backdated.
        Return IO.File.GetLastWriteTime(file).ToString() & vbLf & message & vbLf
    End Function

    Private Function Run(arguments As String) As String
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackupMonitor.exe") & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using program = Process.Start(start)
            ' Closing input keeps the program's key prompts from waiting on the test.
            program.StandardInput.Close()
            ' Output is read fully before waiting, so a full pipe cannot stall the child while the
            ' test waits for it to exit.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            ' Carriage returns are removed so the expectations hold with either newline style.
            Return output.Replace(vbCr, "")
        End Using
    End Function

    <Fact>
    Public Sub DefaultScanShowsRecentBackupErrorsOneAtATime()
        Dim first = Write("ntbackup", EventLogEntryType.Error, "The operation did not successfully complete.")
        Write("ntbackup", EventLogEntryType.Information, "The operation was successfully completed.")
        Write("OtherApp", EventLogEntryType.Error, "Another program failed.")
        Write("ntbackup", EventLogEntryType.Error, "Ten days old.", Date.Now.AddDays(-10))
        Dim second = Write("NTBackup", EventLogEntryType.Error, "The media was not found.")

        ' Only the two recent ntbackup errors appear, whatever the source's case, oldest first,
        ' with continue between them and exit after the last.
        Assert.Equal(Searching & first & "Press any key to continue..." & vbLf & vbLf & second & "Press any key to exit" & vbLf, Run(""))
    End Sub

    <Fact>
    Public Sub ScanWithAnAgeReportsErrorsFromThatManyDaysBackToMidnight()
        Dim tenDays = Write("ntbackup", EventLogEntryType.Error, "Ten days old.", Date.Now.AddDays(-10))
        ' One minute before today's midnight, this entry falls just outside an age of zero.
        Write("ntbackup", EventLogEntryType.Error, "Yesterday.", Date.Today.AddMinutes(-1))
        Dim today = Write("ntbackup", EventLogEntryType.Error, "Today.")

        Assert.Contains(tenDays, Run("30"))
        ' A million days is still accepted, unlike 99999999999 below.
        Assert.Contains(tenDays, Run("1000000"))
        Assert.Equal(Searching & today & "Press any key to exit" & vbLf, Run("0"))
    End Sub

    <Fact>
    Public Sub NothingFoundEndsWithoutAPrompt()
        ' With an empty log, only the heading is printed.
        Assert.Equal(Searching, Run(""))
    End Sub

    <Fact>
    Public Sub HelpIsShownForQuestionMark()
        Dim output = Run("/?")
        Assert.StartsWith(Help, output)
        Assert.EndsWith("Press any key to exit" & vbLf, output)
    End Sub

    <Theory>
    <InlineData("-1", "We can not go forward in time. Enter a positive number.")>
    <InlineData("abc", "The parameter must be an integer.")>
    <InlineData("99999999999", "The number is too large.")>
    <InlineData("7 7", "There can only be 1 command line argument.")>
    Public Sub WrongArgumentsGiveTheirMessageAndHelp(arguments As String, message As String)
        ' The entry is there so the output shows the program stops before scanning.
        Write("ntbackup", EventLogEntryType.Error, "Not scanned.")
        Dim output = Run(arguments)
        Assert.StartsWith(message & vbLf & Help, output)
        Assert.EndsWith("Press any key to exit" & vbLf, output)
    End Sub

End Class
