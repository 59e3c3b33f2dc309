Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class clsFTP

#Region "Properties declaration"
    ' Remote host info.
    Private m_sRemoteHost As String
    ''' <summary>
    ''' Port used in every request URI; the configuration constructor falls back to 21 when the
    ''' setting is empty, and the explicit constructors default to 21.
    ''' </summary>
    Private m_iRemotePort As Integer
    Private m_sRemotePath As String
    Private m_sRemoteUser As String
    Private m_sRemotePassword As String
    Private m_sMess As String
    ''' <summary>
    ''' Read on every operation: it sets EnableSsl on each FtpWebRequest and, together with
    ''' m_bIgnoreSelfSign, decides which certificate callback _ManageCertificate installs.
    ''' </summary>
    Private m_bEnableSsl As Boolean = False
    ''' <summary>
    ''' Has effect only when m_bEnableSsl is also True; on its own it changes nothing.
    ''' </summary>
    Private m_bIgnoreSelfSign As Boolean = False
#End Region

    ''' <summary>
    ''' Only Binary turns on FtpWebRequest.UseBinary, and ASCII sends the transfer in text mode. The
    ''' listing, size, date, delete, rename and directory calls ignore this and pick their own mode.
    ''' </summary>
    Public Enum FTPTransferType
        Binary
        ASCII
    End Enum

#Region " Constructor / Desctructor "

    ''' <summary>
    ''' FTP Constructor
    ''' </summary>
    ''' <param name="pstrAppName"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrAppName As String)
        ' Host, path, user, password and port come from the named application's settings; the two
        ' SSL flags keep their False defaults unless an overload sets them.
        Dim objConfigMgr As clsConfigMgr
        Dim strRemotePort As String

        objConfigMgr = New clsConfigMgr(pstrAppName)

        m_sRemoteHost = objConfigMgr.GetProperty("FTPRemoteHost")
        m_sRemotePath = objConfigMgr.GetProperty("FTPRemotePath")
        m_sRemoteUser = objConfigMgr.GetProperty("FTPRemoteUser")
        m_sRemotePassword = objConfigMgr.GetProperty("FTPRemotePass")

        'Special case! Need to convert from string to integer
        strRemotePort = objConfigMgr.GetProperty("FTPRemotePort")
        ' Len of an empty or Nothing string is 0, so a missing port setting gives 21; any other
        ' text goes through CInt, which throws for non-numeric values such as "abc".
        If Len(strRemotePort) = 0 Then
            m_iRemotePort = 21
        Else
            m_iRemotePort = CInt(strRemotePort)
        End If

        objConfigMgr = Nothing

    End Sub

    ''' <summary>
    ''' FTP Constructor -- Overload to support FTPS
    ''' </summary>
    ''' <param name="pstrAppName"></param>
    ''' <param name="isEnableSSL"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pstrAppName As String, ByVal isEnableSSL As Boolean, ByVal isIgnoreSelfSignError As Boolean)
        ' Reuses the configuration load, then writes the two flags straight to their fields.
        Call Me.New(pstrAppName)
        m_bEnableSsl = isEnableSSL
        m_bIgnoreSelfSign = isIgnoreSelfSignError
    End Sub

    ''' <summary>
    ''' FTP Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal sRemoteHost As String,
                      ByVal sRemotePath As String,
                      ByVal sRemoteUser As String,
                      ByVal sRemotePassword As String,
                      Optional ByVal iRemotePort As Integer = 21)

        m_sRemoteHost = sRemoteHost
        m_sRemotePath = sRemotePath
        m_sRemoteUser = sRemoteUser
        m_sRemotePassword = sRemotePassword
        m_iRemotePort = iRemotePort
    End Sub

    ''' <summary>
    ''' FTP Constructor -- Overload to support FTPS
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal sRemoteHost As String,
                      ByVal sRemotePath As String,
                      ByVal sRemoteUser As String,
                      ByVal sRemotePassword As String,
                      ByVal bEnableSSL As Boolean,
                      ByVal bIgnoreSelfSignError As Boolean,
                      Optional ByVal iRemotePort As Integer = 21)

        ' The flags go through the properties after the base fields are assigned, which has the
        ' same effect as the field writes in the other overload.
        Call Me.New(sRemoteHost, sRemotePath, sRemoteUser, sRemotePassword, iRemotePort)
        Me.IsEnableSSL = bEnableSSL
        Me.IsIgnoreSelfSignError = bIgnoreSelfSignError

    End Sub

#End Region

#Region "Properties Get/Set"

    '------------------------------------'
    Public Property RemoteHostFTPServer() As String
        Get
            RemoteHostFTPServer = m_sRemoteHost
        End Get
        Set(ByVal Value As String)
            m_sRemoteHost = Value
        End Set
    End Property

    Public Property RemotePort() As Integer
        Get
            RemotePort = m_iRemotePort
        End Get
        Set(ByVal Value As Integer)
            m_iRemotePort = Value
        End Set
    End Property

    Public Property RemotePath() As String
        Get
            RemotePath = m_sRemotePath
        End Get
        Set(ByVal Value As String)
            m_sRemotePath = Value
        End Set
    End Property

    Public Property RemotePassword() As String
        Get
            RemotePassword = m_sRemotePassword
        End Get
        Set(ByVal Value As String)
            m_sRemotePassword = Value
        End Set
    End Property

    Public Property RemoteUser() As String
        Get
            RemoteUser = m_sRemoteUser
        End Get
        Set(ByVal Value As String)
            m_sRemoteUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Each operation reads this anew, so a change takes effect on the next call, both on the
    ''' request's EnableSsl and on the callback _ManageCertificate installs.
    ''' </summary>
    Public Property IsEnableSSL() As Boolean
        Get
            IsEnableSSL = m_bEnableSsl
        End Get
        Set(ByVal Value As Boolean)
            m_bEnableSsl = Value
        End Set
    End Property

    Public Property IsIgnoreSelfSignError() As Boolean
        Get
            IsIgnoreSelfSignError = m_bIgnoreSelfSign
        End Get
        Set(ByVal Value As Boolean)
            m_bIgnoreSelfSign = Value
        End Set
    End Property

#End Region

#Region "PutOneFile method"

    ''' <summary>
    ''' Write a file in binary or ascii format to server
    ''' </summary>
    ''' <param name="sLocalFilePathAndName" >fully qualified path and file name</param>
    ''' <param name="TransferType">file type:  Binary or Ascii</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Sub PutOneFile(ByVal sLocalFilePathAndName As String, ByVal TransferType As FTPTransferType)
        ' Declared outside the Try so Finally can close whichever streams were opened before a
        ' failure.
        Dim LocalStream As FileStream = Nothing
        Dim RequestStream As Stream = Nothing
        Try
            ' Runs first because it sets the process-wide certificate callback and TLS versions
            ' that the upload's connection will use.
            _ManageCertificate()

            '-----------Local file-------------'
            Dim FileInfo As New FileInfo(sLocalFilePathAndName)
            Dim sRemoteFilePathAndName As String = getHostAndPath() & FileInfo.Name

            '-----------Create FTP-------------'
            Dim FtpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, (TransferType = FTPTransferType.Binary), "STOR", False)
            ' Declares the upload size up front from the local file's length.
            FtpWebReq.ContentLength = FileInfo.Length

            'Read local file and write inot FTP
            Dim BufferLength As Integer = 2048
            ' VB sizes the array by its upper bound, so it holds 2049 bytes, but each Read asks
            ' for at most 2048.
            Dim Buffer(BufferLength) As Byte
            Dim ContentLength As Integer
            LocalStream = FileInfo.OpenRead
            RequestStream = FtpWebReq.GetRequestStream()

            'File reading
            ContentLength = LocalStream.Read(Buffer, 0, BufferLength)
            ' Read returns 0 only at end of file, so the loop copies every chunk, the last one
            ' possibly shorter than 2048 bytes.
            While ContentLength <> 0
                RequestStream.Write(Buffer, 0, ContentLength)
                ContentLength = LocalStream.Read(Buffer, 0, BufferLength)
            End While

            'CLose files
            RequestStream.Close()
            LocalStream.Close()

        Catch ex As Exception
            ' Rethrows the original exception with its stack, and the Finally block below still
            ' runs.
            Throw
        Finally
            ' Repeats the closes for the failure path; on success both streams are already closed
            ' and closing again has no effect.
            If RequestStream IsNot Nothing Then RequestStream.Close()
            If LocalStream IsNot Nothing Then LocalStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Put MemoryStream to FTP region
    ''' </summary>
    ''' <param name="inputStream" >MemoryStream to be saved</param>
    ''' <param name="TransferType">file type:  Binary or Ascii</param>
    ''' <remarks></remarks>
    Public Sub PutOneFile(ByVal fileName As String, ByVal inputStream As MemoryStream, ByVal TransferType As FTPTransferType)
        Try
            _ManageCertificate()

            '-----------Create FTP-------------'
            Dim sRemoteFilePathAndName As String = getHostAndPath() & fileName
            ' The remote name is the caller's fileName, taken as is, placed after the configured
            ' host and path.
            Dim _FtpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, (TransferType = FTPTransferType.Binary), "STOR", False)
            ' Uses the full stream length, which matches what is sent only because the position is
            ' reset to 0 before copying.
            _FtpWebReq.ContentLength = inputStream.Length

            'Read MemoryStream, write it to FTP
            Dim _RequestStream As Stream = _FtpWebReq.GetRequestStream()
            Dim _BufferLength As Integer = 2048
            Dim _Buffer(_BufferLength) As Byte
            Dim _ContentLength As Integer

            'Read reading
            inputStream.Position = 0 ' need this to position pointer to beginning of stream
            ' Same 2048-byte chunk loop as the file overload, reading from the memory stream
            ' instead of disk.
            _ContentLength = inputStream.Read(_Buffer, 0, _BufferLength)
            While _ContentLength <> 0
                _RequestStream.Write(_Buffer, 0, _ContentLength)
                _ContentLength = inputStream.Read(_Buffer, 0, _BufferLength)
            End While

            'CLose files
            _RequestStream.Close()

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "GetOneFile method"

    ''' <summary>
    ''' Get a file from FTP
    ''' </summary>
    ''' <param name="sRemoteFileName" >File to get from FTP</param>
    ''' <param name="sLocalFilePathAndName">File to write into locally</param>
    ''' <param name="TransferType">File type:  binary or ascii</param>
    ''' <remarks></remarks>
    Public Sub GetOneFile(ByVal sRemoteFileName As String, ByVal sLocalFilePathAndName As String, ByVal TransferType As FTPTransferType)
        Dim FtpWebResponse As FtpWebResponse = Nothing
        Dim LocalStream As FileStream = Nothing

        Try
            ' Certificate settings are applied before the RETR connection opens.
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sRemoteFileName

            Dim FtpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, (TransferType = FTPTransferType.Binary), "RETR", False)
            ' GetResponse sends RETR and throws a WebException if the server refuses. That happens
            ' before the local file is created, so a missing remote file leaves no empty local
            ' file.
            FtpWebResponse = CType(FtpWebReq.GetResponse(), FtpWebResponse)
            Dim RemoteStream As Stream = FtpWebResponse.GetResponseStream()

            'Read RemoteStream and write in file
            Dim BufferLength As Integer = 2048
            Dim ContentLength As Integer
            Dim Buffer(BufferLength) As Byte
            ' FileMode.Create overwrites an existing local file or creates a new one.
            LocalStream = New FileStream(sLocalFilePathAndName, FileMode.Create)

            'File reading
            ContentLength = RemoteStream.Read(Buffer, 0, BufferLength)
            ' Stops when Read returns 0, which marks the end of the download.
            While ContentLength > 0
                LocalStream.Write(Buffer, 0, ContentLength)
                ContentLength = RemoteStream.Read(Buffer, 0, BufferLength)
            End While

            'CLose streams and FTP Response
            RemoteStream.Close()
            LocalStream.Close()
            FtpWebResponse.Close()

        Catch ex As Exception
            Throw
        Finally
            ' Closing the response also closes its stream.
            If LocalStream IsNot Nothing Then LocalStream.Close()
            If FtpWebResponse IsNot Nothing Then FtpWebResponse.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Get a file from FTP and returns MemoryStream
    ''' </summary>
    ''' <param name="sRemoteFileName" >File to get from FTP</param>
    ''' <param name="TransferType">File type:  binary or ascii</param>
    ''' <remarks></remarks>
    Public Function GetOneFile_CreateStream(ByVal sRemoteFileName As String, ByVal TransferType As FTPTransferType) As MemoryStream

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sRemoteFileName

            ' Same request setup as GetOneFile, but the bytes go into a new MemoryStream instead
            ' of a file.
            Dim _FtpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, (TransferType = FTPTransferType.Binary), "RETR", False)

            'Read RemoteStream and write in file
            Dim _BufferLength As Integer = 2048
            Dim _ContentLength As Integer
            Dim _Buffer(_BufferLength) As Byte
            Dim _destinationStream As New MemoryStream()

            'Sometimes the RemoteStream is longer than the actual file and a lot of null values
            'gets written to file.  Need to explicitly call Dispose on RemoteStream and
            'FtpWebResponse
            Using _FtpWebResponse As FtpWebResponse = CType(_FtpWebReq.GetResponse(), FtpWebResponse)
                ' The Using blocks dispose the response stream and then the response, even when a
                ' read throws.
                Using _RemoteStream As Stream = _FtpWebResponse.GetResponseStream()
                    'File reading
                    _ContentLength = _RemoteStream.Read(_Buffer, 0, _BufferLength)
                    While _ContentLength > 0
                        _destinationStream.Write(_Buffer, 0, _ContentLength)
                        _ContentLength = _RemoteStream.Read(_Buffer, 0, _BufferLength)
                    End While
                End Using

            End Using

            ' Writing leaves the stream's Position at its end, so a caller must set Position to 0
            ' before reading the content back; Length gives the downloaded byte count.
            Return _destinationStream

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "GetFileList method"

    ''' <summary>
    ''' Get file names (<filename><) in the remote path
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetFileList() As String()

        ' Collects the NLST lines joined by "<" so the result can be split into an array at the
        ' end.
        Dim StrList As New StringBuilder
        Dim _ftpWebResponse As WebResponse = Nothing

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath()

            ' NLST returns one name per line, and text mode is used because the listing is read
            ' line by line.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, False, "NLST", False)
            _ftpWebResponse = _ftpWebReq.GetResponse
            Dim _RemoteReader As New StreamReader(_ftpWebResponse.GetResponseStream)

            'Read file list and insert into MyList
            Dim sRead As String = _RemoteReader.ReadLine
            While Not sRead Is Nothing
                StrList.Append(sRead)
                StrList.Append("<")
                sRead = _RemoteReader.ReadLine
            End While

            If StrList.Length > 0 Then
                ' Drops the trailing separator: lines "a.txt" and "b.txt" build "a.txt<b.txt<",
                ' which becomes "a.txt<b.txt" and splits to {"a.txt", "b.txt"}.
                StrList.Remove(StrList.ToString.LastIndexOf("<"), 1)
            End If

            'CLose files
            _RemoteReader.Close()
            _ftpWebResponse.Close()

            ' An empty directory gives an empty array, not one empty name.
            Return StrList.ToString.Split(New Char() {"<"c}, StringSplitOptions.RemoveEmptyEntries)

        Catch ex As Exception
            Throw
        Finally
            ' Closing the response also closes the reader's stream.
            If _ftpWebResponse IsNot Nothing Then _ftpWebResponse.Close()
        End Try

    End Function

#End Region

#Region "GetDirectoryList method"

    ''' <summary>
    ''' Get Directory names (<directoryname><) in the remote path
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetDirectoryList() As String()

        ' Holds only the LIST lines whose first character marks a directory, joined by "<".
        Dim StrList As New StringBuilder
        Dim _ftpWebResponse As WebResponse = Nothing

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath()

            ' LIST returns one full detail line per entry, and the loop below inspects each line's
            ' first character.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, False, "LIST", False)
            _ftpWebResponse = _ftpWebReq.GetResponse
            Dim _RemoteReader As New StreamReader(_ftpWebResponse.GetResponseStream)

            'Read file list and insert into MyList
            Dim sRead As String = _RemoteReader.ReadLine
            While Not sRead Is Nothing

                ' In a Unix-style listing a directory's line starts with "d", and ToUpper lets "d"
                ' or "D" pass; any line with another first character is skipped, whatever the
                ' entry is.
                If sRead.ToUpper.StartsWith("D") Then
                    StrList.Append(sRead)
                    StrList.Append("<")
                End If

                sRead = _RemoteReader.ReadLine
            End While
            If StrList.Length > 0 Then
                ' Same trailing-separator removal as GetFileList.
                StrList.Remove(StrList.ToString.LastIndexOf("<"), 1)
            End If

            'CLose files
            _RemoteReader.Close()
            _ftpWebResponse.Close()

            Dim FilesAndDirs() As String
            Dim FileOnly() As String
            Dim lstfilesOnly As List(Of String)

            ' Split keeps empty entries, so with no directory lines this yields {""}, which
            ' matches no name below and gives an empty result.
            FilesAndDirs = StrList.ToString.Split("<"c)
            ' A second, separate NLST request supplies plain names, since LIST lines carry
            ' permissions, sizes and other columns before the name.
            FileOnly = GetFileList()
            lstfilesOnly = New List(Of String)
            ' Keeps an NLST name when some directory line ends with a space plus that name: a line
            ' beginning "drwxr-xr-x" and ending " logs" keeps "logs", while "a.txt" from a line
            ' starting "-" is dropped.
            For Each sFile As String In FileOnly
                ' A LIST line ends with the entry's whole name.
                If Array.Exists(FilesAndDirs, Function(x As String) x.EndsWith(" " & sFile)) Then
                    lstfilesOnly.Add(sFile)
                End If
            Next
            'save names found in the directory entries
            Return lstfilesOnly.ToArray()

        Catch ex As Exception
            Throw
        Finally
            ' Closes the LIST response if an exception occurred before the close above.
            If _ftpWebResponse IsNot Nothing Then _ftpWebResponse.Close()
        End Try

    End Function

#End Region

#Region "GetFileSize method"

    Public Function GetFileSize(ByVal sFileName As String) As Long

        Try
            _ManageCertificate()
            Dim _iFileSize As Long = 0

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sFileName
            ' SIZE sends no file data; the size arrives in the reply, and FtpWebRequest exposes it
            ' as the response's ContentLength.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, False, "SIZE", False)
            Dim _ftpWResp As FtpWebResponse = CType(_ftpWebReq.GetResponse, FtpWebResponse)
            Dim _ftpStream As Stream = _ftpWResp.GetResponseStream

            ' This value is returned as is, and no body is read.
            _iFileSize = _ftpWResp.ContentLength
            _ftpStream.Close()
            _ftpWResp.Close()

            Return _iFileSize

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "GetFileDateTime method"

    Public Function GetFileDateTime(ByVal sFileName As String) As DateTime

        Try
            _ManageCertificate()
            Dim dFileTime As DateTime

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sFileName
            ' MDTM answers in the status line rather than in a data stream, so no response stream
            ' is opened.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, False, "MDTM", False)
            Dim _ftpWResp As FtpWebResponse = CType(_ftpWebReq.GetResponse, FtpWebResponse)
            Dim sSt As String = _ftpWResp.StatusDescription
            ' The status text begins with the three-digit reply code and a space; Substring(4)
            ' removes those four characters and Trim removes the line ending.
            Dim sSubStr As String = sSt.Substring(4).Trim

            ' The rest must be exactly 14 digits in year, month, day, hour, minute, second order.
            ' Any other shape, such as a fractional-seconds suffix, makes ParseExact throw a
            ' FormatException, which is rethrown. The result has Kind Unspecified.
            dFileTime = DateTime.ParseExact(sSubStr, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat)
            _ftpWResp.Close()

            Return dFileTime

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "DeleteFile method"

    Public Sub DeleteFile(ByVal sRemoteFileName As String)

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sRemoteFileName
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, True, "DELE", False)
            Dim sResult As String = String.Empty
            Dim _ftpWResp As FtpWebResponse = CType(_ftpWebReq.GetResponse, FtpWebResponse)
            Dim _ftpStream As Stream = _ftpWResp.GetResponseStream
            Dim _ftpsReader As StreamReader = New StreamReader(_ftpStream)
            ' The reply body is read to its end before the reader, the stream and the response are
            ' closed, in that order.
            sResult = _ftpsReader.ReadToEnd

            _ftpsReader.Close()
            _ftpStream.Close()
            _ftpWResp.Close()

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

#Region "Rename file method"

    Public Function RenameFile(ByVal sOldFileName As String, ByVal sNewFileName As String) As Boolean

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sOldFileName
            ' RENAME is FtpWebRequest's method name for the rename command, and the new name is
            ' given through RenameTo.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, True, "RENAME", False)
            _ftpWebReq.RenameTo = sNewFileName
            Dim _ftpWResp As FtpWebResponse = CType(_ftpWebReq.GetResponse, FtpWebResponse)
            Dim _ftpStream As Stream = _ftpWResp.GetResponseStream

            _ftpStream.Close()
            _ftpWResp.Close()

            ' Any server refusal surfaces as an exception from GetResponse, so whenever the method
            ' returns, the value is True.
            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Create directory methods"

    Public Function CreateDirectory(ByVal sDirName As String) As Boolean

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sDirName
            ' MKD on the name appended to the configured path; a refusal throws from GetResponse
            ' rather than returning False.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, True, "MKD", False)
            Dim _ftpWResp As FtpWebResponse = CType(_ftpWebReq.GetResponse, FtpWebResponse)
            Dim _ftpStream As Stream = _ftpWResp.GetResponseStream

            _ftpStream.Close()
            _ftpWResp.Close()

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Remove directory method"

    Public Function RemoveDirectory(ByVal sDirName As String) As Boolean

        Try
            _ManageCertificate()

            Dim sRemoteFilePathAndName As String = getHostAndPath() & sDirName
            ' RMD follows the same pattern as CreateDirectory, and the True result means only that
            ' no exception occurred.
            Dim _ftpWebReq As FtpWebRequest = _CreateFTPWebRequest(sRemoteFilePathAndName, m_sRemoteUser, m_sRemotePassword, m_bEnableSsl, True, "RMD", False)
            Dim _ftpWResp As FtpWebResponse = CType(_ftpWebReq.GetResponse, FtpWebResponse)
            Dim _ftpStream As Stream = _ftpWResp.GetResponseStream

            _ftpStream.Close()
            _ftpWResp.Close()

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

#Region "Private method"

    ''' <summary>
    ''' Every operation builds a new request here; new Uri throws a UriFormatException when the host
    ''' or path yields an invalid URI.
    ''' </summary>
    Private Function _CreateFTPWebRequest(ByVal uri As String, ByVal usr As String, ByVal pwd As String, ByVal isSSL As Boolean, ByVal isUseBinary As Boolean,
                                          ByVal ftpMethod As String, ByVal isKeepAlive As Boolean) As FtpWebRequest
        Dim _ftpWebReqCreate As FtpWebRequest
        _ftpWebReqCreate = CType(WebRequest.Create(New Uri(uri)), FtpWebRequest)

        With _ftpWebReqCreate
            .Credentials = New NetworkCredential(usr, pwd)
            .EnableSsl = isSSL
            .UseBinary = isUseBinary
            .Method = ftpMethod
            ' Every caller passes False, so each operation closes its control connection when done
            ' and the next one logs in again.
            .KeepAlive = isKeepAlive
        End With
        Return _ftpWebReqCreate
    End Function

    ''' <summary>
    ''' Called at the start of every public operation, before any connection opens.
    ''' </summary>
    Private Sub _ManageCertificate()
        If m_bEnableSsl AndAlso m_bIgnoreSelfSign Then
            ' ServicePointManager is static, so this callback and the protocol setting below apply
            ' to every TLS connection in the process, and the last instance to call this decides
            ' them for all others.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf _SSLResult_SelfSign
        Else
            ' Setting Nothing restores the default certificate validation.
            ServicePointManager.ServerCertificateValidationCallback = Nothing
        End If

        'Use TLS 1.0, 1.1 or 1.2
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Example: NameMismatch plus ChainErrors masks to NameMismatch and gives False, while
    ''' ChainErrors alone masks to None and gives True.
    ''' </summary>
    Private Function _SSLResult_SelfSign(ByVal sender As Object, ByVal c As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        ' accept an untrusted (self-signed) chain, but still require a present certificate with a matching name
        Return (sslPolicyErrors And Not SslPolicyErrors.RemoteCertificateChainErrors) = SslPolicyErrors.None
    End Function

    Private Function getHostAndPath() As String
        'Format all host and path of any '/' or '\'
        Dim sHost As String

        ' All forward and back slashes are removed from the host, so only the name comes before
        ' the port.
        sHost = m_sRemoteHost.Replace("/", "")
        sHost = sHost.Replace("\", "")
        sHost &= ":" & m_iRemotePort

        Dim sPath As String

        sPath = m_sRemotePath.Replace("/", "")
        sPath = m_sRemotePath.Replace("\", "")

        If m_sRemotePath.Length = 0 Then
            Return "ftp://" & sHost & "/"
        Else
            Return "ftp://" & sHost & "/" & sPath & "/"
        End If
    End Function

#End Region

End Class
