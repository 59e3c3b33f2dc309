Option Explicit On

Imports System.IO.Path
Imports System.IO.Packaging
Imports System.IO

Public Class clsZip
    Private _zip As Package = Nothing
    Private _ZipFilePathAndName As String = String.Empty
#Region "Sub New"
    Public Sub New()
    End Sub
    Public Sub New(ByVal ZipFilePathAndName As String, ByVal ZipFileOpenMode As System.IO.FileMode, ByVal zipFileSizeMax As Long)
        MyClass.New()
        OpenZip(ZipFilePathAndName, ZipFileOpenMode, zipFileSizeMax)
    End Sub
#End Region

#Region "Open/Close File"
    Public Sub OpenZip(ByVal ZipFilePathAndName As String, ByVal ZipFileOpenMode As System.IO.FileMode, ByVal zipFileSizeMax As Long)
        ' Closes any open package first, so each instance holds at most one archive.
        CloseZip()
        If zipFileSizeMax > 0 Then
            Dim fi As IO.FileInfo = New IO.FileInfo(ZipFilePathAndName)
            If fi.Exists Then
                If fi.Length > zipFileSizeMax Then
                    ' Only when zipFileSizeMax is above zero is an oversized archive renamed, with
                    ' "_yyyy_MM_dd_HH_mm_ss" appended after its extension. The open that follows
                    ' then uses the original path.
                    fi.MoveTo(ZipFilePathAndName & Format(Now(), "_yyyy_MM_dd_HH_mm_ss"))
                End If
            End If
        End If

        _zip = ZipPackage.Open(ZipFilePathAndName, ZipFileOpenMode, FileAccess.ReadWrite)
        _ZipFilePathAndName = ZipFilePathAndName
    End Sub
    Public Sub CloseZip()
        If _zip IsNot Nothing Then
            _zip.Close()
            _zip = Nothing
        End If
    End Sub


#End Region

#Region "Add/Remove file"
    Public Sub MoveToArchive(ByVal fileToAdd As String, ByVal ReplaceIfExists As Boolean, ByVal MoveEvenIfReadOnly As Boolean)
        ' The file is archived first, so it is deleted only after AddToArchive has succeeded.
        ' A file that AddToArchive leaves out, because its part exists, is kept.
        If _zip.PartExists(_getPartURI(fileToAdd)) AndAlso Not ReplaceIfExists Then Return
        AddToArchive(fileToAdd, ReplaceIfExists)
        'If warn and remove, remove the file
        Try
            File.Delete(fileToAdd)
        Catch unReadOnlyEx As UnauthorizedAccessException
            ' A read-only file is cleared and deleted only when MoveEvenIfReadOnly is set.
            ' Otherwise the error is dropped, and the file stays both on disk and in the archive.
            If MoveEvenIfReadOnly Then
                File.SetAttributes(fileToAdd, FileAttributes.Normal)
                File.Delete(fileToAdd)
            End If
        Catch OtherEx As Exception
            Throw
        End Try
    End Sub
    Public Sub MoveToArchive(ByVal fileToAdd As String, ByVal ReplaceIfExists As Boolean)
        If _zip.PartExists(_getPartURI(fileToAdd)) AndAlso Not ReplaceIfExists Then Return
        AddToArchive(fileToAdd, ReplaceIfExists)
        File.Delete(fileToAdd)
    End Sub
    Public Sub AddToArchive(ByVal fileToAdd As String, ByVal ReplaceIfExists As Boolean)
        Dim zipUri As Uri = _getPartURI(fileToAdd)
        Dim contentType As String = "application/zip"

        ' 3. Add the file into the Part if not exists or Replace if Exists is true
        If Not (_zip.PartExists(zipUri)) Then
            ' 2. Create the new part if does not exit.
            _createPart(zipUri, contentType, CompressionOption.Normal, fileToAdd)
        Else
            ' When ReplaceIfExists is False, the existing part is kept and the new file is not
            ' added.
            If ReplaceIfExists Then
                _zip.DeletePart(zipUri)
                _createPart(zipUri, contentType, CompressionOption.Normal, fileToAdd)

            End If
        End If
    End Sub
    Private Sub _createPart(ByVal partURI As Uri, _
                              ByVal contentType As String, _
                              ByVal Compression As CompressionOption, _
                              ByVal fileToAdd As String)
        Dim zipPart As PackagePart = _zip.CreatePart(partURI, contentType, _
                                                      Compression)
        ' copy the data into the part stream file
        Dim fileBytes As Byte() = File.ReadAllBytes(fileToAdd)
        Using partStream As Stream = zipPart.GetStream
            partStream.Write(fileBytes, 0, fileBytes.Length)
        End Using
    End Sub
    'Deleting a file from the archive
    Public Sub DeleteFromArchive(ByVal fileToDelete As String)
        'Part Names
        Dim zipFileUri As Uri = _getPartURI(fileToDelete)
        _zip.DeletePart(zipFileUri)
    End Sub

    Private Function _getPartURI(ByVal fileName As String) As Uri
        Return PackUriHelper.CreatePartUri(New Uri(fileName, UriKind.Relative))
    End Function

#End Region

#Region "Listing and Extraction"
    Public Function GetContentsList() As List(Of String)
        Dim myList As List(Of String) = New List(Of String)
        For Each part As PackagePart In _zip.GetParts
            Dim fileName As String = part.Uri.OriginalString.Substring(1)
            ' Hides the .psmdcp core-properties part and every part whose name contains "_rels". A
            ' user file with "_rels" in its name is hidden too.
            If GetExtension(fileName) = ".psmdcp" Or _
                fileName.IndexOf("_rels") > -1 Then
                ' Don't need this file. It's the Metadata file
                ' containing contant types or the file used to define releationship 
            Else
                myList.Add(fileName)
            End If
        Next
        Return myList
    End Function
    Public Sub ExtractAllFiles(ByVal Folder As String)
        'Convience function for Getting, Extracting all Contents
        ' into a list 
      
        'Get list of contents, Loop thru each item in list and extract to Folder
        '1. Create a string array to determine File List,
        '2. Loop thru it and call ExtractFile( ) on each item
        Dim myList As List(Of String) = GetContentsList()

        For Each item As String In myList
            ExtractFile(Folder, item)
        Next

    End Sub
    Public Sub ExtractFile(ByVal Folder As String, ByVal FileToExtract As String)
        ' loading and saving the file in the zip archive
        Dim part As PackagePart = Nothing
        ' Get the URI of  part
        Dim zipUri As Uri = _getPartURI(FileToExtract)
        ' Get the part from the URI
        part = _zip.GetPart(zipUri)
        Dim outFileName As String = part.Uri.OriginalString.Substring(1)
        Dim partStream As Stream = part.GetStream
        ' The buffer size comes from the part length. Read may return fewer bytes than asked, so
        ' the loop repeats until the buffer is full or the stream ends.
        Dim output As Byte() = New Byte(partStream.Length - 1) {}
        Dim totalRead As Integer = 0
        Do While totalRead < output.Length
            Dim bytesRead As Integer = partStream.Read(output, totalRead, output.Length - totalRead)
            If bytesRead = 0 Then Exit Do
            totalRead += bytesRead
        Loop
        partStream.Close()
        ' Extract to current folder or Folder if it was present
        ' The part name, unescaped, is the archived file's own name.
        outFileName = Uri.UnescapeDataString(outFileName)
        ' An empty Folder extracts next to the archive file.
        If Folder.Length = 0 Then
            File.WriteAllBytes(_getExtractPath(GetDirectoryName(_ZipFilePathAndName), outFileName), output)
        Else
            File.WriteAllBytes(_getExtractPath(Folder, outFileName), output)
        End If

    End Sub
    Private Function _getExtractPath(ByVal baseDir As String, ByVal outFileName As String) As String
        Dim fullBase As String = GetFullPath(baseDir & DirectorySeparatorChar)
        If Not fullBase.EndsWith(DirectorySeparatorChar.ToString()) Then
            fullBase &= DirectorySeparatorChar
        End If
        Dim fullTarget As String = GetFullPath(baseDir & DirectorySeparatorChar & outFileName)
        ' The separator added above stops "C:\out" from prefix-matching "C:\out2\x". Any entry
        ' whose full path leaves baseDir, for example through "..", is refused.
        If Not fullTarget.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Archive entry '" & outFileName & "' resolves outside the extraction folder.")
        End If
        Return fullTarget
    End Function
#End Region


End Class
