Imports System.IO

Public Class clsFileAccess

#Region "Declarations"

    ''' <summary>
    ''' Directory used when a caller gives no error directory; combined with cstrErrFileName, the
    ''' default log is C:\DefaultErrorLog.dat.
    ''' </summary>
    Dim cstrErrorPath As String = "C:\"
    Dim cstrErrFileName As String = "DefaultErrorLog.dat"

#End Region

#Region "WriteToErrorFile Methods"

    ''' <summary>
    ''' The four overloads only fill in empty strings for omitted arguments, which _WriteToErrorFile
    ''' then replaces with the defaults.
    ''' </summary>
    Public Function WriteToErrorFile(ByVal ex As System.Exception) As Boolean
        Return _WriteToErrorFile(ex, "", "", "")
    End Function

    Public Function WriteToErrorFile(ByVal ex As System.Exception, _
                                    ByVal customMsg As String) As Boolean
        Return _WriteToErrorFile(ex, customMsg, "", "")
    End Function

    Public Function WriteToErrorFile(ByVal ex As System.Exception, _
                                    ByVal customMsg As String, _
                                    ByVal errorDirPath As String) As Boolean
        Return _WriteToErrorFile(ex, customMsg, errorDirPath, "")
    End Function

    Public Function WriteToErrorFile(ByVal ex As System.Exception, _
                                      ByVal customMsg As String, _
                                      ByVal errorDirPath As String, _
                                      ByVal errorFileName As String) As Boolean
        Return _WriteToErrorFile(ex, customMsg, errorDirPath, errorFileName)
    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file, so the file holds only fileContents followed by
    ''' a line break.
    ''' </summary>
    Public Sub CreateFile(ByVal outputPathAndFile As String, ByVal fileContents As String)
        _writeFile(outputPathAndFile, fileContents, System.IO.FileMode.Create)
    End Sub

    ''' <summary>
    ''' FileMode.Append creates the file if it is missing and adds fileContents plus a line break at
    ''' the end.
    ''' </summary>
    Public Sub AppendFile(ByVal outputPathAndFile As String, ByVal fileContents As String)
        _writeFile(outputPathAndFile, fileContents, System.IO.FileMode.Append)
    End Sub

    Private Sub _writeFile(ByVal outputPathAndFile As String, ByVal fileContents As String, ByVal fileMode As FileMode)

        Dim fsOut As Stream
        Dim srOut As StreamWriter

        ' Opened outside the Try, so a missing directory or a locked file throws to the caller;
        ' once the writer exists, Finally closes it and, with it, the file.
        fsOut = File.Open(outputPathAndFile, fileMode, System.IO.FileAccess.Write)

        srOut = New StreamWriter(fsOut)
        Try
            srOut.WriteLine(fileContents)
        Finally
            srOut.Close()
        End Try
        srOut = Nothing
        fsOut = Nothing

    End Sub

    ''' <summary>
    ''' Unlike _writeFile, this never throws from the file write; any failure yields False instead.
    ''' </summary>
    Private Function _WriteToErrorFile(ByVal ex As System.Exception, _
                                        Optional ByVal customMsg As String = "", _
                                        Optional ByVal errorDirPath As String = "", _
                                        Optional ByVal errorFileName As String = "") As Boolean

        Dim fsOut As Stream = Nothing
        Dim srOut As StreamWriter
        Dim contents As String

        ' A Nothing argument compares equal to "" in VB, so it also falls back to the default.
        If errorDirPath = "" Then errorDirPath = cstrErrorPath
        If errorFileName = "" Then errorFileName = cstrErrFileName

        Try

            ' FileShare.None makes a concurrent writer fail to open the file, which lands in the
            ' Catch and returns False.
            fsOut = File.Open(Path.Combine(errorDirPath, errorFileName), _
                                System.IO.FileMode.Append, _
                                System.IO.FileAccess.Write, _
                                System.IO.FileShare.None)
            srOut = New StreamWriter(fsOut)

            ' Without a custom message the entry has three lines plus a separator; with one, a
            ' Custom Message line follows the timestamp. Now is formatted with the current
            ' culture.
            If customMsg = "" Then
                contents = "Timestamp: " & Now & vbCrLf & _
                           "Source: " & ex.Source & vbCrLf & _
                           "Message: " & ex.Message & vbCrLf & _
                           "----------------------------"
            Else
                contents = "Timestamp: " & Now & vbCrLf & _
                    "Custom Message: " & customMsg & vbCrLf & _
                    "Source: " & ex.Source & vbCrLf & _
                    "Message: " & ex.Message & vbCrLf & _
                    "----------------------------"
            End If

            srOut.WriteLine(contents)
            srOut.Close()

            Return True

        Catch Ex2 As Exception
            ' The file is released even when the write failed, so later calls can open it.
            If fsOut IsNot Nothing Then
                Try
                    fsOut.Dispose()
                Catch
                End Try
            End If
            Return False

        End Try

    End Function


#End Region

End Class
