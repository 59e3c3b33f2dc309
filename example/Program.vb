' The library's example: reads one setting, then reports a caught exception.
Module Program

    Sub Main()

        ' The configuration file loads here, from the global file if present, else
        ' ConfigMgr_Local.xml in the current directory; a missing file throws at this point.
        Dim objConfig As New clsConfigMgr("SMTPMail")
        ' A missing Server setting prints as an empty string, not an error.
        Console.WriteLine("SMTPMail Server setting: " & objConfig.GetProperty("Server"))

        Try
            Throw New InvalidOperationException("Example failure")
        Catch ex As Exception
            Dim objErrorHandler As New clsErrorHandler("OBRANEX Example")
            objErrorHandler.ProcessError(clsErrorHandler.Action.DefaultSelection, ex, "Reported by the example")
            Dim objSection As New clsConfigMgr("ErrorHandler")
            ' Path and name are joined with no separator.
            Console.WriteLine("Reported '" & ex.Message & "': event log '" & objSection.GetProperty("EventLogName") & _
                              "', error file " & objSection.GetProperty("ErrorFilePath") & objSection.GetProperty("ErrorFileName") & _
                              ", email to " & objSection.GetProperty("To"))
        End Try

    End Sub

End Module
