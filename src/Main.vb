Module Main

    Sub Main()

        'Because the command argument is optional, define the default
        Dim maxAge As Integer = 7

        If My.Application.CommandLineArgs.Count = 0 Then
            SearchAndReport(maxAge)

        ElseIf My.Application.CommandLineArgs.Count = 1 Then
            'If they want help, show the help
            If My.Application.CommandLineArgs.Item(0) = "/?" Then
                PrintHelp()
                PressAnyKeyToExit()
            Else

                Try
                    ' Converting the string argument throws InvalidCastException when it is not
                    ' numeric and OverflowException when it is outside the Integer range. Both are
                    ' caught below.
                    maxAge = My.Application.CommandLineArgs.Item(0)
                    ' Zero passes this check and reports only events written since midnight today.
                    If maxAge < 0 Then
                        Console.WriteLine("We can not go forward in time. Enter a positive number.")
                        PrintHelp()
                        PressAnyKeyToExit()
                    Else
                        SearchAndReport(maxAge)
                    End If
                Catch ex As InvalidCastException
                    Console.WriteLine("The parameter must be an integer.")
                    PrintHelp()
                    PressAnyKeyToExit()
                Catch ex As OverflowException
                    Console.WriteLine("The number is too large.")
                    PrintHelp()
                    PressAnyKeyToExit()
                End Try
            End If
        Else
            Console.WriteLine("There can only be 1 command line argument.")
            PrintHelp()
            PressAnyKeyToExit()
        End If

    End Sub

    Private Sub SearchAndReport(ByVal maxAge As Integer)
        Dim logMessages As List(Of String)

        Console.WriteLine("Searching for backup errors in the Windows Application log..." & ControlChars.NewLine)

        ' When nothing matches, the list is empty and the program ends without any pause.
        logMessages = FindLogEntries(maxAge)
        'Only the message for the last event will not be followed by a prompt because
        'the last interaction with the user will be the "Press any key to exit."
        'Therefore, the index for iteration of the loop begins at zero and stops
        'before the end
        If logMessages.Count > 0 Then
            ' With a single entry this loop runs zero times, so only the final message and exit
            ' prompt are shown.
            For index As Integer = 0 To logMessages.Count - 2
                Console.WriteLine(logMessages.Item(index))
                Console.WriteLine("Press any key to continue..." & ControlChars.NewLine)
                Console.ReadKey()
            Next
            Console.WriteLine(logMessages.Item(logMessages.Count - 1))
            Console.WriteLine("Press any key to exit")
            Console.ReadKey()
        End If
    End Sub

    Private Sub PrintHelp()
        Console.WriteLine("Scans for logged errors from the Backup Utility for Windows")
        Console.WriteLine(ControlChars.NewLine & ControlChars.Tab & """Backup Monitor"" [maximum age of a reportable event] ")
        Console.WriteLine(ControlChars.NewLine & "Without parameters, the program will use the default age of 7 days. Events that happened more than 7 days ago will not be reported.")
    End Sub

    Private Sub PressAnyKeyToExit()
        Console.WriteLine("Press any key to exit")
        Console.ReadKey()
    End Sub

    Private Function FindLogEntries(ByVal maximumAge As Integer) As List(Of String)
        Dim appLog As New EventLog("Application")
        Dim logEntries As EventLogEntryCollection = appLog.Entries
        Dim logMessages As New List(Of String)

        For Each log As EventLogEntry In logEntries
            'Look for backup errors in the application logs
            'Info on the eventID: http://www.eventid.net/display.asp?eventid=58&source=ntbackup
            'Only find those that happen within a given time period
            If log.EntryType = EventLogEntryType.Error AndAlso _
               log.Source.Equals("ntbackup", StringComparison.OrdinalIgnoreCase) AndAlso RecentEntry(log, maximumAge) Then
                ' The source match ignores case, and the time is formatted in the current culture.
                logMessages.Add(log.TimeWritten.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat) _
                                & ControlChars.NewLine & log.Message)
            End If
        Next
        appLog.Close()
        Return logMessages
    End Function

    Private Function RecentEntry(ByVal eventEntry As EventLogEntry, ByVal maximumAge As Integer) As Boolean
        ' The cutoff is local midnight, not the current time. With 7 and a run at 15:00, events
        ' from up to 7 days and 15 hours ago still count. An age reaching back past the earliest
        ' date counts every event.
        Return maximumAge > (DateTime.Today - DateTime.MinValue).Days OrElse _
               DateTime.Compare(eventEntry.TimeWritten, DateTime.Today.AddDays(-1 * maximumAge)) >= 0
    End Function

End Module
