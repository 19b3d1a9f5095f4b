''' <summary>
''' Builds small MP3 files byte by byte in fresh temporary folders and checks what Mp3Info reads
''' from them: ID3v1 and ID3v2 tags, MPEG audio headers, album art, XML output, a title taken from
''' the file name, ID3v1 writing, and refusal of a file without frame sync. Frames makes audio, and
''' V1Tag, Frame, TextFrame and V2Tag make tag bytes. NewFile joins any mix of them in argument
''' order, so where a tag sits relative to the audio is set by the caller.
''' </summary>
Public Class Mp3InfoTests

    ' MPEG-1 Layer III frames: FF FB 90 44 is 128 kbps, 44100 Hz, joint stereo; a frame is 417 bytes
    Private Shared Function Frames(ByVal count As Integer) As Byte()
        ' Only each frame's 4-byte header is filled and the rest stays zero. The 417 comes from
        ' 144 × 128000 / 44100 = 417.96, rounded down for an unpadded frame, so each header lands
        ' where the previous frame ends.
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

    Private Shared Function Latin1(ByVal text As String) As Byte()
        Return System.Text.Encoding.Latin1.GetBytes(text)
    End Function

    ' ID3v1.1: 30-byte title, artist and album, 4-byte year, 28-byte comment, a zero, track, genre
    Private Shared Function V1Tag(ByVal title As String, ByVal artist As String, ByVal album As String, ByVal year As String, ByVal comment As String, ByVal track As Byte, ByVal genre As Byte) As Byte()
        Dim tag(127) As Byte
        ' 3 + 30 + 30 + 30 + 4 + 28 = 125 bytes, which leaves byte 125 zero as the ID3v1.1 marker.
        ' Year is not padded, so it must be exactly four characters, and no field may exceed its
        ' width, or everything after it shifts.
        Dim text As Byte() = Latin1("TAG" & title.PadRight(30, Chr(0)) & artist.PadRight(30, Chr(0)) & album.PadRight(30, Chr(0)) & year & comment.PadRight(28, Chr(0)))
        Array.Copy(text, tag, text.Length)
        tag(126) = track
        tag(127) = genre
        Return tag
    End Function

    ' An ID3v2.3 frame: its size in plain 32 bits, then two flag bytes
    Private Shared Function Frame(ByVal id As String, ByVal ParamArray parts()() As Byte) As Byte()
        Dim data As Byte() = parts.SelectMany(Function(p) p).ToArray()
        ' On a little-endian host, Reverse turns BitConverter's bytes into big-endian order, so
        ' 206 becomes 00 00 00 CE; the two zeros are the flags.
        Return Latin1(id).Concat(BitConverter.GetBytes(data.Length).Reverse()).Concat(New Byte() {0, 0}).Concat(data).ToArray()
    End Function

    Private Shared Function TextFrame(ByVal id As String, ByVal text As String) As Byte()
        ' The leading zero is the encoding byte for ISO-8859-1.
        Return Frame(id, New Byte() {0}, Latin1(text))
    End Function

    ' A size in sync-safe bytes, 7 bits a byte, as in a tag's header and in an ID3v2.4 frame
    Private Shared Function SyncSafe(ByVal n As Integer) As Byte()
        ' For example, 300 becomes 00 00 02 2C, since 300 >> 7 is 2 and 300 And 127 is 44.
        Return New Byte() {(n >> 21) And 127, (n >> 14) And 127, (n >> 7) And 127, n And 127}
    End Function

    Private Shared Function V2Tag(ByVal version As Byte, ByVal ParamArray frames()() As Byte) As Byte()
        Dim body As Byte() = frames.SelectMany(Function(f) f).ToArray()
        ' The header is ID3, the major version, a zero revision and zero flags, then the sync-safe
        ' size of the frames alone, without the 10 header bytes.
        Return Latin1("ID3").Concat(New Byte() {version, 0, 0}).Concat(SyncSafe(body.Length)).Concat(body).ToArray()
    End Function

    <Fact>
    Public Sub ReadsV1Tag()
        Dim info As New MP3Info.Mp3Info(NewFile("v1.mp3", Frames(10), V1Tag("Small Song", "Mono Band", "Tiny", "1999", "v1 only", 5, 137)))
        Assert.True(info.v1TagPresent)
        Assert.Equal("Small Song", info.title)
        Assert.Equal("Mono Band", info.artist)
        Assert.Equal("Tiny", info.album)
        Assert.Equal("1999", info.year)
        Assert.Equal("v1 only", info.comment)
        Assert.Equal("5", info.track)
        Assert.Equal("Heavy Metal", info.genre)
    End Sub

    <Fact>
    Public Sub PrefersV2TagAndFindsAudioAfterIt()
        ' FF FE passes for an audio frame header; C3 A9 is one character to a UTF-8 decoder; the frame is over 127 bytes
        Dim tag As Byte() = V2Tag(3, Frame("PRIV", Latin1("x"), New Byte() {0, &HFF, &HFE, &HC3, &HA9}, New Byte(199) {}), TextFrame("TIT2", "Latin Title"), TextFrame("TPE1", "Latin Artist"),
                                  TextFrame("TALB", "Latin Album"), TextFrame("TYER", "1987"), TextFrame("TRCK", "4"), TextFrame("TCON", "Ambient"),
                                  Frame("COMM", New Byte() {0, 0, 0, 0, 0}, Latin1("v2 comment")))
        ' The PRIV frame's 206-byte size ends in CE; read as sync-safe it would give 78 and
        ' misplace later frames. The trailing ID3v1 tag of Old values checks that ID3v2 values
        ' win.
        Dim info As New MP3Info.Mp3Info(NewFile("v2.mp3", tag, Frames(10), V1Tag("Old", "Old", "Old", "1900", "old", 1, 8)))
        Assert.True(info.v2TagPresent)
        ' V2HeaderSize is expected to equal the tag's size field, the tag length less its 10-byte
        ' header.
        Assert.Equal(tag.Length - 10, info.V2HeaderSize)
        Assert.Equal("Latin Title", info.title)
        Assert.Equal("Latin Title", info.title2)
        Assert.Equal("Latin Artist", info.artist)
        Assert.Equal("Latin Album", info.album)
        Assert.Equal("1987", info.year)
        Assert.Equal("4", info.track)
        Assert.Equal("Ambient", info.genre)
        ' The COMM data starts with an encoding byte, three language bytes and an empty
        ' description ended by zero, all given as zeros.
        Assert.Equal("v2 comment", info.comment2)
        Assert.Equal("Layer III", info.layer)
        Assert.Equal("128Kbs", info.bitRate)
    End Sub

    <Fact>
    Public Sub ReadsMpeg1AndMpeg2AudioHeaders()
        Dim mpeg1 As New MP3Info.Mp3Info(NewFile("mpeg1.mp3", Frames(77)))
        Assert.Equal("MPEG Version 1", mpeg1.audioVer)
        Assert.Equal("Layer III", mpeg1.layer)
        Assert.Equal("128Kbs", mpeg1.bitRate)
        Assert.Equal("44100 Hz", mpeg1.frequency)
        Assert.Equal("Joint Stereo", mpeg1.stereoMode)
        Assert.False(mpeg1.copyright)
        ' 77 frames are 32,109 bytes, or 256,872 bits, which at 128,000 bits a second is about 2.0
        ' seconds.
        Assert.Equal(2, mpeg1.playTime)

        ' FF F3 50 CC: MPEG-2 Layer III, 40 kbps, 22050 Hz, mono, copyrighted; 10,000 bytes play 2 s
        Dim mpeg2 As New MP3Info.Mp3Info(NewFile("mpeg2.mp3", New Byte() {&HFF, &HF3, &H50, &HCC}, New Byte(9995) {}))
        Assert.Equal("MPEG Version 2", mpeg2.audioVer)
        Assert.Equal("Layer III", mpeg2.layer)
        Assert.Equal("40Kbs", mpeg2.bitRate)
        Assert.Equal("22050 Hz", mpeg2.frequency)
        Assert.Equal("Mono", mpeg2.stereoMode)
        Assert.True(mpeg2.copyright)
        Assert.Equal(2, mpeg2.playTime)
    End Sub

    <Fact>
    Public Sub GeneratesXmlThatParses()
        Dim info As New MP3Info.Mp3Info(NewFile("xml.mp3", Frames(10), V1Tag("Small Song", "Mono Band", "Tiny", "1999", "v1 only", 5, 8)))
        Dim xml As XElement = XElement.Parse(info.GenerateXml())
        Assert.Equal("Small Song", xml.Element("sTitle").Value.Trim())
        ' The XML is expected to give the layer as 1, while the layer property reads Layer III.
        Assert.Equal("1", xml.Element("iLayer").Value)
    End Sub

    <Fact>
    Public Sub TakesOutAlbumArtLargerThanTheFirstRead()
        ' a JPEG's first bytes, then C3 A9 pairs, which a UTF-8 decoder would fold into one character each
        Dim picture As Byte() = New Byte() {&HFF, &HD8}.Concat(System.Text.Encoding.UTF8.GetBytes(New String("é"c, 35000))).ToArray()
        ' an ID3v2.4 tag, its picture the first frame
        Dim apic As Byte() = Frame("APIC", New Byte() {0}, Latin1("image/jpeg"), New Byte() {0, 3, 0}, picture)
        ' ID3v2.4 frame sizes are sync-safe, so the plain size is overwritten. The data is 1 + 10
        ' + 3 + 70,002 = 70,016 bytes, written as 00 04 23 00.
        Array.Copy(SyncSafe(apic.Length - 10), 0, apic, 4, 4)
        Dim info As New MP3Info.Mp3Info()
        info.fileName = NewFile("art.mp3", V2Tag(4, apic, TextFrame("TALB", "After Art")), Frames(10))
        Assert.True(info.HasImage)
        ' Only the picture's own length is compared, so albumImage may hold extra bytes.
        Assert.Equal(picture, info.albumImage.Take(picture.Length))
        Assert.Equal("After Art", info.album)

        ' Assigning fileName on the same instance is expected to reread everything, clearing the
        ' image and tag size left from the previous file.
        info.fileName = NewFile("plain.mp3", Frames(10))
        Assert.False(info.HasImage)
        Assert.Equal(0, info.V2HeaderSize)
    End Sub

    <Fact>
    Public Sub NamesUntaggedSongFromBareFileName()
        Dim path As String = NewFile("07 - Some Artist - Some Song.mp3", Frames(10))
        Dim before As String = System.IO.Directory.GetCurrentDirectory()
        Try
            ' The constructor gets a bare relative name, so the working directory must be the
            ' file's folder; Finally restores it for later tests.
            System.IO.Directory.SetCurrentDirectory(System.IO.Path.GetDirectoryName(path))
            ' The expected title drops the track number, the dashes and the extension.
            Assert.Equal("Some Artist Some Song", New MP3Info.Mp3Info("07 - Some Artist - Some Song.mp3").title)
        Finally
            System.IO.Directory.SetCurrentDirectory(before)
        End Try
    End Sub

    <Fact>
    Public Sub WriteV1TagAppendsOnceThenReplaces()
        Dim path As String = NewFile("song.mp3", Frames(10))
        Dim info As New MP3Info.Mp3Info(path)
        ' The arguments run title, album, artist, track, year, genre, comment, unlike the order
        ' V1Tag takes.
        info.WriteV1Tag("First", "Album One", "Artist One", "2", "1990", "Rock", "note")
        ' 10 frames of 417 bytes plus one 128-byte tag make 4,298 bytes.
        Assert.Equal(10 * 417 + 128, New System.IO.FileInfo(path).Length)
        Assert.Equal("First", New MP3Info.Mp3Info(path).title)

        info.WriteV1Tag("Second", "Album Two", "Artist Two", "7", "2005", "Jazz", "other")
        ' The size is unchanged, so the second write replaces the existing tag rather than
        ' appending another.
        Assert.Equal(10 * 417 + 128, New System.IO.FileInfo(path).Length)
        Dim again As New MP3Info.Mp3Info(path)
        Assert.True(again.v1TagPresent)
        Assert.Equal("Second", again.title)
        Assert.Equal("Artist Two", again.artist)
        Assert.Equal("Album Two", again.album)
        Assert.Equal("2005", again.year)
        Assert.Equal("7", again.track)
        Assert.Equal("other", again.comment)
        Assert.Equal("Jazz", again.genre)

        ' each field keeps to its own bytes
        info.WriteV1Tag(New String("t"c, 40), "Album", "Band", "3", "2020", "Rock", New String("c"c, 40))
        again = New MP3Info.Mp3Info(path)
        ' The title is cut to 30 bytes and the comment to 28, so artist and track still read
        ' correctly.
        Assert.Equal(New String("t"c, 30), again.title)
        Assert.Equal("Band", again.artist)
        Assert.Equal(New String("c"c, 28), again.comment)
        Assert.Equal("3", again.track)
    End Sub

    <Fact>
    Public Sub FileWithoutSyncBitsIsRefused()
        Dim path As String = NewFile("zeros.mp3", New Byte(69999) {})
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New MP3Info.Mp3Info(path))
        ' The message is compared exactly, double space included, so any change to its text must
        ' be matched here.
        Assert.Equal("Unable to find sync bits.  Invalid MP3 file.", ex.Message)
    End Sub

End Class
