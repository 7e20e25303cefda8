''' <summary>
''' Tests eDCryptFiles against a temporary file that each test gets for itself. The tests cover
''' in-place overwriting, Nothing for a missing path, and which handles Dispose closes. Each test
''' writes known bytes, goes through OpenFileForSecureOverwrite, then reads the file back, and
''' Dispose deletes the file afterwards.
''' </summary>
Public Class eDCryptFilesTests
    Implements IDisposable
    ''' <summary>
    ''' GetTempFileName creates the file empty, so a test that writes nothing still has a file to
    ''' open.
    ''' </summary>
    Private ReadOnly _path As String = Path.GetTempFileName()

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_path)
    End Sub

    <Fact>
    Public Sub OverwritesBytesInPlace()
        File.WriteAllBytes(_path, New Byte() {1, 2, 3, 4, 5})
        Using files As New eDCrypt.eDCryptFiles(), stream = files.OpenFileForSecureOverwrite(_path)
            stream.Seek(1, SeekOrigin.Begin)
            stream.Write(New Byte() {0, 0}, 0, 2)
        End Using
        ' Seeking to 1 and writing two zeros replaces only the second and third bytes.
        Assert.Equal(New Byte() {1, 0, 0, 4, 5}, File.ReadAllBytes(_path))
    End Sub

    <Fact>
    Public Sub GivesNothingForMissingFile()
        File.Delete(_path)
        Using files As New eDCrypt.eDCryptFiles()
            Assert.Null(files.OpenFileForSecureOverwrite(_path))
        End Using
        Assert.False(File.Exists(_path))
    End Sub

    <Fact>
    Public Sub DisposeClosesTheHandle()
        Dim files As New eDCrypt.eDCryptFiles()
        Dim stream = files.OpenFileForSecureOverwrite(_path)
        GC.SuppressFinalize(stream)
        files.Dispose()
        ' Reading Length on the closed stream must throw, and the second Dispose below must not.
        Assert.Throws(Of ObjectDisposedException)(Function() stream.Length)
        files.Dispose()
    End Sub

    <Fact>
    Public Sub DisposeLeavesALaterHandleOpen()
        Dim files As New eDCrypt.eDCryptFiles()
        files.OpenFileForSecureOverwrite(_path).Dispose()
        Using stream = File.OpenWrite(_path)
            ' This handle came from File.OpenWrite and not from files, so it must stay writable,
            ' which gives {1}.
            files.Dispose()
            stream.WriteByte(1)
        End Using
        Assert.Equal(New Byte() {1}, File.ReadAllBytes(_path))
    End Sub

    <Fact>
    Public Sub NextOpenFlushesTheEarlierStreamToItsOwnFile()
        Dim other = Path.GetTempFileName()
        File.WriteAllBytes(_path, New Byte() {1, 2})
        Using files As New eDCrypt.eDCryptFiles(), first = files.OpenFileForSecureOverwrite(_path)
            first.WriteByte(0)
            ' Opening another file must push first's buffered 0 to offset 0 of _path and leave
            ' other empty.
            files.OpenFileForSecureOverwrite(other).Dispose()
        End Using
        Assert.Equal(New Byte() {0, 2}, File.ReadAllBytes(_path))
        Assert.Empty(File.ReadAllBytes(other))
        File.Delete(other)
    End Sub
End Class
