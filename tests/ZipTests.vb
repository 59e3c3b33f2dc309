''' <summary>
''' Exercises clsZip on a temporary archive, closing and reopening it between phases so each phase
''' checks what the earlier close kept on disk.
''' </summary>
Public Class ZipTests

    <Fact>
    Public Sub AddsReplacesMovesDeletesListsAndExtracts()
        Dim id As String = Unique("zip")
        Dim folder As String = Path.Combine(Path.GetTempPath(), id)
        Directory.CreateDirectory(Path.Combine(folder, "out"))
        Dim archive As String = Path.Combine(folder, "arch.zip")
        Dim one As String = id & "_one.txt", two As String = id & "two.txt"

        Dim zip As New clsZip(archive, FileMode.OpenOrCreate, 0)
        File.WriteAllText(one, "first")
        zip.AddToArchive(one, False)
        File.WriteAllText(one, "second")
        ' A second add with False leaves the stored "first" entry in place.
        zip.AddToArchive(one, False)
        zip.ExtractFile(Path.Combine(folder, "out"), one)
        Assert.Equal("first", File.ReadAllText(Path.Combine(folder, "out", one)))
        ' True overwrites the entry, so the archive later yields "second".
        zip.AddToArchive(one, True)
        File.WriteAllText(two, "moved")
        zip.MoveToArchive(two, False)
        Assert.False(File.Exists(two))
        File.WriteAllText(two, "kept")
        ' Moving an already stored name with False leaves the source file untouched, and so does
        ' the three-argument call.
        zip.MoveToArchive(two, False)
        zip.MoveToArchive(two, False, True)
        Assert.Equal("kept", File.ReadAllText(two))
        File.Delete(two)
        zip.CloseZip()

        zip.OpenZip(archive, FileMode.Open, 0)
        Assert.Equal({one, two}, zip.GetContentsList().OrderBy(Function(n) n).ToArray())
        ' An empty target extracts beside the archive, into folder.
        zip.ExtractAllFiles("")
        Assert.Equal("second", File.ReadAllText(Path.Combine(folder, one)))
        Assert.Equal("moved", File.ReadAllText(Path.Combine(folder, two)))
        zip.DeleteFromArchive(two)
        Assert.Equal({one}, zip.GetContentsList().ToArray())
        zip.CloseZip()

        ' Opening with 10 sets the old archive aside under a timestamped name and starts empty.
        zip.OpenZip(archive, FileMode.OpenOrCreate, 10)
        Assert.Empty(zip.GetContentsList())
        zip.CloseZip()
        Dim rolled As String = Directory.GetFiles(folder, "arch.zip_*").Single()
        Assert.Matches("arch\.zip_\d{4}_\d{2}_\d{2}_\d{2}_\d{2}_\d{2}$", rolled)
        Assert.Equal({one}, New clsZip(rolled, FileMode.Open, 0).GetContentsList().ToArray())

        ' The source file was written to the working directory, outside folder, so it needs its
        ' own delete.
        File.Delete(one)
        Directory.Delete(folder, True)
    End Sub

End Class
