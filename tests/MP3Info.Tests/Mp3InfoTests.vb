Public Class Mp3InfoTests

    ' MPEG-1 Layer III frames: FF FB 90 44 is 128 kbps, 44100 Hz, joint stereo; a frame is 417 bytes
    Private Shared Function Frames(ByVal count As Integer) As Byte()
        Dim data(count * 417 - 1) As Byte
        For i As Integer = 0 To count - 1
            Array.Copy(New Byte() {&HFF, &HFB, &H90, &H44}, 0, data, i * 417, 4)
        Next
        Return data
    End Function

    Private Shared Function NewFile(ByVal name As String, ByVal ParamArray parts()() As Byte) As String
        Dim folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())
        System.IO.Directory.CreateDirectory(folder)
        Dim path As String = System.IO.Path.Combine(folder, name)
        System.IO.File.WriteAllBytes(path, parts.SelectMany(Function(p) p).ToArray())
        Return path
    End Function

    <Fact>
    Public Sub WriteV1TagAppendsOnceThenReplaces()
        Dim path As String = NewFile("song.mp3", Frames(10))
        Dim info As New MP3Info.Mp3Info(path)
        info.WriteV1Tag("First", "Album One", "Artist One", "2", "1990", "Rock", "note")
        Assert.Equal(10 * 417 + 128, New System.IO.FileInfo(path).Length)
        Assert.Equal("First", New MP3Info.Mp3Info(path).title)

        info.WriteV1Tag("Second", "Album Two", "Artist Two", "7", "2005", "Jazz", "other")
        Assert.Equal(10 * 417 + 128, New System.IO.FileInfo(path).Length)
        Dim again As New MP3Info.Mp3Info(path)
        Assert.True(again.v1TagPresent)
        Assert.Equal("Second", again.title)
        Assert.Equal("Artist Two", again.artist)
        Assert.Equal("Album Two", again.album)
        Assert.Equal("2005", again.year)
        Assert.Equal("7", again.track)
        Assert.Equal("Jazz", again.genre)
    End Sub

    <Fact>
    Public Sub FileWithoutSyncBitsIsRefused()
        Dim path As String = NewFile("zeros.mp3", New Byte(69999) {})
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New MP3Info.Mp3Info(path))
        Assert.Equal("Unable to find sync bits.  Invalid MP3 file.", ex.Message)
    End Sub

End Class
