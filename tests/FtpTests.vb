''' <summary>
''' Runs clsFTP against a live FTP server, configured either by the SampleFTP section or by explicit
''' host, remote directory, user, password and port. Each test creates uniquely named files or
''' directories and checks them through listings, downloads, size and timestamp. It then removes
''' them so the remote tree ends as it began.
''' </summary>
Public Class FtpTests

    ''' <summary>
    ''' Byte values cycle from 0 to 250, so index 251 holds 0 and index 300 holds 49. A transfer
    ''' that dropped or shifted bytes would not match.
    ''' </summary>
    Private Shared ReadOnly Data As Byte() = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray()

    <Fact>
    Public Sub PutsGetsListsAndManagesRemoteFiles()
        Dim ftp As New clsFTP("SampleFTP")
        Dim name As String = Unique("ftpfile")
        Dim local As String = Path.Combine(Path.GetTempPath(), name & ".bin")
        File.WriteAllBytes(local, Data)

        ' An upload from a local path keeps the file name, here name.bin. A stream upload takes an
        ' explicit remote name.
        ftp.PutOneFile(local, clsFTP.FTPTransferType.Binary)
        ftp.PutOneFile(name & ".mem", New MemoryStream(Data), clsFTP.FTPTransferType.Binary)
        Assert.Contains(name & ".bin", ftp.GetFileList())
        Assert.Contains(name & ".mem", ftp.GetFileList())

        ftp.GetOneFile(name & ".mem", local & ".back", clsFTP.FTPTransferType.Binary)
        Assert.Equal(Data, File.ReadAllBytes(local & ".back"))
        Assert.Equal(Data, ftp.GetOneFile_CreateStream(name & ".bin", clsFTP.FTPTransferType.Binary).ToArray())
        Assert.Equal(CLng(Data.Length), ftp.GetFileSize(name & ".bin"))
        ' The remote timestamp is compared in UTC with five minutes of slack either side.
        Assert.InRange(ftp.GetFileDateTime(name & ".bin"), DateTime.UtcNow.AddMinutes(-5), DateTime.UtcNow.AddMinutes(5))

        Assert.True(ftp.CreateDirectory(name & "_dir"))
        Dim dirs As String() = ftp.GetDirectoryList()
        Assert.Contains(name & "_dir", dirs)
        Assert.DoesNotContain(name & ".bin", dirs)

        Assert.True(ftp.RenameFile(name & ".mem", name & ".renamed"))
        Assert.Contains(name & ".renamed", ftp.GetFileList())
        Assert.DoesNotContain(name & ".mem", ftp.GetFileList())
        ftp.DeleteFile(name & ".renamed")
        ftp.DeleteFile(name & ".bin")
        Assert.True(ftp.RemoveDirectory(name & "_dir"))
        Assert.DoesNotContain(ftp.GetFileList(), Function(f) f.StartsWith(name))
        File.Delete(local)
        File.Delete(local & ".back")
    End Sub

    <Fact>
    Public Sub FtpsAcceptsTheSelfSignedCertificateOnlyWhenAsked()
        Dim name As String = Unique("ftps") & ".bin"
        ' The two Booleans switch on TLS and accept the server's certificate. The strict client
        ' below keeps TLS but checks the certificate, so its handshake fails.
        Dim ftps As New clsFTP("127.0.0.1", "", "obranexftp", "obranexftp", True, True, 2121)
        ftps.PutOneFile(name, New MemoryStream(Data), clsFTP.FTPTransferType.Binary)
        Assert.Equal(Data, ftps.GetOneFile_CreateStream(name, clsFTP.FTPTransferType.Binary).ToArray())

        Dim strict As New clsFTP("SampleFTP", True, False)
        Assert.Throws(Of System.Security.Authentication.AuthenticationException)(Function() strict.GetOneFile_CreateStream(name, clsFTP.FTPTransferType.Binary))
        ftps.DeleteFile(name)
    End Sub

    <Fact>
    Public Sub ListingsMatchWholeNamesAndEmptyDirectoriesListNothing()
        Dim dir As String = Unique("ftpdir")
        Dim ftp As New clsFTP("SampleFTP")
        ftp.CreateDirectory(dir)
        ' A client rooted in the new directory reports empty listings as empty arrays. The
        ' directory list later holds "sub_dir" but not the file "sub", so entries match by whole
        ' name.
        Dim inner As New clsFTP("127.0.0.1", dir, "obranexftp", "obranexftp", 2121)
        Assert.Empty(inner.GetFileList())
        Assert.Empty(inner.GetDirectoryList())

        inner.CreateDirectory("sub_dir")
        inner.PutOneFile("sub", New MemoryStream(Data), clsFTP.FTPTransferType.Binary)
        Assert.Equal({"sub_dir"}, inner.GetDirectoryList())
        inner.DeleteFile("sub")
        inner.RemoveDirectory("sub_dir")
        ftp.RemoveDirectory(dir)
    End Sub

    <Fact>
    Public Sub MissingRemoteFileThrows()
        Dim ftp As New clsFTP("127.0.0.1", "", "obranexftp", "obranexftp", 2121)
        ' A missing remote file surfaces as the WebException from the FTP request.
        Assert.Throws(Of System.Net.WebException)(Function() ftp.GetOneFile_CreateStream("no_such_file.bin", clsFTP.FTPTransferType.Binary))
    End Sub

End Class
