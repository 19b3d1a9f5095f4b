Public Class Mp3Info

    ''' <summary>
    ''' Leading bytes of the file as read by ReadV2Header, one element longer than the count read
    ''' because ReDim takes an upper bound. Album art is copied out of it at offsets found in the
    ''' decoded string, which works because code page 1252 turns each byte into exactly one
    ''' character.
    ''' </summary>
    Private buff() As Byte
    Private statusMsg As String


    'V1 header values
    Private sfileName As String
    Private sArtist As String
    Private sAlbum As String
    Private sTitle As String
    Private sYear As String
    Private sComment As String
    Private sGenre As String
    Private sTrack As String

    'V2 header values
    Private s2fileName As String
    Private s2Artist As String
    Private s2Album As String
    Private s2Title As String
    Private s2Year As String
    Private s2Comment As String
    Private s2Genre As String
    Private s2Track As String

    'Audio Header values
    Private iAudioVer As Int16
    Private iLayer As Int16
    Private iBitRate As Int16
    Private iChannelMode As Int16
    Private iSampleRate As Int16
    Private bPadding As Boolean
    Private bCopyRight As Boolean

    'Embedded Album Art
    Private ihdrSize As Int64
    Private imgBinData() As Byte
    Private bImageExists As Boolean

    'General values
    Private iFrameSize As Int32
    Private iPlayTime As Int32

    ''' <summary>
    ''' Set when ReadV1Header finds "TAG" in the last 128 bytes and when ReadV2Header accepts an
    ''' "ID3" header. CheckIfValidInfo chooses its branch from these two flags.
    ''' </summary>
    Private bV1Tag As Boolean
    Private bV2Tag As Boolean

    ''' <summary>
    ''' Code page 1252 decodes one byte to one character, so positions found with IndexOf and Mid in
    ''' the decoded text equal byte offsets into the raw buffers. A multibyte encoding would break
    ''' the offset arithmetic in ReadV2Header.
    ''' </summary>
    Private instEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

    ''' <summary>
    ''' On .NET Core and later, code page 1252 is only available after this provider is registered.
    ''' The shared constructor runs before the first instance is built, so the instEncoding field
    ''' initializer can already find it.
    ''' </summary>
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Builds a tab-indented XML fragment by plain concatenation, with one element per private
    ''' field named after that field and lines joined with CRLF. Booleans come out as "True" or
    ''' "False", and the V1 elements carry the merged values left by CheckIfValidInfo.
    ''' </summary>
    Public Function GenerateXml() As String
        Dim LineEnd As String = vbCrLf
        Dim sXml As String

        sXml = vbTab & "<MP3Info>"
        sXml = sXml & LineEnd & vbTab & "<sfileName>" + sfileName + "</sfileName>"
        sXml = sXml & LineEnd & vbTab & "<sArtist>" + sArtist + "</sArtist>"
        sXml = sXml & LineEnd & vbTab & "<sAlbum>" + sAlbum + "</sAlbum>"
        sXml = sXml & LineEnd & vbTab & "<sTitle>" + sTitle + "</sTitle>"
        sXml = sXml & LineEnd & vbTab & "<sYear>" + sYear + "</sYear>"
        sXml = sXml & LineEnd & vbTab & "<sComment>" + sComment + "</sComment>"
        sXml = sXml & LineEnd & vbTab & "<sGenre>" + sGenre + "</sGenre>"
        sXml = sXml & LineEnd & vbTab & "<sTrack>" + sTrack + "</sTrack>"
        sXml = sXml & LineEnd & vbTab & "<s2fileName>" + s2fileName + "</s2fileName>"
        sXml = sXml & LineEnd & vbTab & "<s2Artist>" + s2Artist + "</s2Artist>"
        sXml = sXml & LineEnd & vbTab & "<s2Album>" + s2Album + "</s2Album>"
        sXml = sXml & LineEnd & vbTab & "<s2Title>" + s2Title + "</s2Title>"
        sXml = sXml & LineEnd & vbTab & "<s2Year>" + s2Year + "</s2Year>"
        sXml = sXml & LineEnd & vbTab & "<s2Comment>" + s2Comment + "</s2Comment>"
        sXml = sXml & LineEnd & vbTab & "<s2Genre>" + s2Genre + "</s2Genre>"
        sXml = sXml & LineEnd & vbTab & "<s2Track>" + s2Track + "</s2Track>"
        sXml = sXml & LineEnd & vbTab & "<iAudioVer>" + iAudioVer.ToString + "</iAudioVer>"
        sXml = sXml & LineEnd & vbTab & "<iLayer>" + iLayer.ToString + "</iLayer>"
        sXml = sXml & LineEnd & vbTab & "<iBitRate>" + iBitRate.ToString + "</iBitRate>"
        sXml = sXml & LineEnd & vbTab & "<iChannelMode>" + iChannelMode.ToString + "</iChannelMode>"
        sXml = sXml & LineEnd & vbTab & "<iSampleRate>" + iSampleRate.ToString + "</iSampleRate>"
        sXml = sXml & LineEnd & vbTab & "<bPadding>" + bPadding.ToString + "</bPadding>"
        sXml = sXml & LineEnd & vbTab & "<bCopyRight>" + bCopyRight.ToString + "</bCopyRight>"
        sXml = sXml & LineEnd & vbTab & "<ihdrSize>" + ihdrSize.ToString + "</ihdrSize>"
        sXml = sXml & LineEnd & vbTab & "<bImageExists>" + bImageExists.ToString + "</bImageExists>"
        sXml = sXml & LineEnd & vbTab & "<iFrameSize>" + iFrameSize.ToString + "</iFrameSize>"
        sXml = sXml & LineEnd & vbTab & "<iPlayTime>" + iPlayTime.ToString + "</iPlayTime>"
        sXml = sXml & LineEnd & vbTab & "<bV1Tag>" + bV1Tag.ToString + "</bV1Tag>"
        sXml = sXml & LineEnd & vbTab & "<bV2Tag>" + bV2Tag.ToString + "</bV2Tag>"

        sXml = sXml & LineEnd & vbTab & "</MP3Info>" & LineEnd
        Return sXml

    End Function


    ''' <summary>
    ''' True once ReadV2Header has copied the body of an APIC frame larger than 64 bytes.
    ''' </summary>
    Public ReadOnly Property HasImage() As Boolean
        Get
            Return bImageExists
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored array itself, so changes made by a caller affect this object. It is
    ''' Nothing when no picture was found.
    ''' </summary>
    Public ReadOnly Property albumImage() As Byte()
        Get
            Return imgBinData
        End Get
    End Property

    Public ReadOnly Property GetStatusMessage() As String
        Get
            Return statusMsg
        End Get
    End Property

    Public ReadOnly Property copyright() As Boolean
        Get
            Return bCopyRight
        End Get
    End Property

    ''' <summary>
    ''' Seconds, as estimated from file size and bit rate in ReadV2Header.
    ''' </summary>
    Public ReadOnly Property playTime() As Int32
        Get
            Return iPlayTime
        End Get
    End Property

    ''' <summary>
    ''' The -1 left by ClearObject, when no frame header has been decoded, falls to Case Else.
    ''' </summary>
    Public ReadOnly Property stereoMode() As String
        Get
            Select Case iChannelMode
                Case 0
                    Return "Stereo"
                Case 1
                    Return "Joint Stereo"
                Case 2
                    Return "Dual Channel"
                Case 3
                    Return "Mono"
                Case Else
                    Return "Undetermined"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' ihdrSize is Int64, and the getter narrows it to Int32 implicitly.
    ''' </summary>
    Public ReadOnly Property V2HeaderSize() As Int32
        Get
            Return ihdrSize
        End Get
    End Property

    ''' <summary>
    ''' GetSampleRate with a unit appended. For example, index 0 in an MPEG-1 header gives "44100
    ''' Hz", index 3 gives "-1 Hz", and an MPEG-2.5 header gives "0 Hz".
    ''' </summary>
    Public ReadOnly Property frequency() As String
        Get
            Return GetSampleRate().ToString + " Hz"
        End Get
    End Property

    Public ReadOnly Property v1TagPresent() As Boolean
        Get
            Return bV1Tag
        End Get
    End Property

    Public ReadOnly Property v2TagPresent() As Boolean
        Get
            Return bV2Tag
        End Get
    End Property

    Public ReadOnly Property track() As String
        Get
            Return sTrack.Trim
        End Get
    End Property

    Public ReadOnly Property track2() As String
        Get
            Return s2Track.Trim
        End Get
    End Property

    ''' <summary>
    ''' Decodes the two version bits: 3 is MPEG-1, 2 is MPEG-2 and 0 is MPEG-2.5. The value 1, and
    ''' the -1 from ClearObject, give "Undefined".
    ''' </summary>
    Public ReadOnly Property audioVer() As String
        Get
            Select Case iAudioVer
                Case 3
                    Return "MPEG Version 1"
                Case 2
                    Return "MPEG Version 2"
                Case 0
                    Return "MPEG Version 2.5"
                Case Else
                    Return "Undefined"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The layer bits count down, so 1 means Layer III and 3 means Layer I, opposite to the names.
    ''' </summary>
    Public ReadOnly Property layer() As String
        Get
            Select Case iLayer
                Case 1
                    Return "Layer III"
                Case 2
                    Return "Layer II"
                Case 3
                    Return "Layer I"
                Case Else
                    Return "Undefined"
            End Select
        End Get
    End Property

    Public ReadOnly Property bitRate() As String
        Get
            Return CShort(GetBitRate() / 1000).ToString + "Kbs"
        End Get
    End Property

    ''' <summary>
    ''' Translates the numeric genre string stored by ReadV1Header, for example "17" to "Rock",
    ''' using the same number-name pairs that GetGenreVal maps back. A number missing from the table
    ''' leaves retVal as Nothing.
    ''' </summary>
    Public ReadOnly Property genre() As String
        Get
            Dim retVal As String

            Select Case sGenre
                Case 34
                    retVal = "Acid"
                Case 74
                    retVal = "Acid Jazz"
                Case 73
                    retVal = "Acid Punk"
                Case 99
                    retVal = "Acoustic"
                Case 40
                    retVal = "Alt.Rock"
                Case 20
                    retVal = "Alternative"
                Case 26
                    retVal = "Ambient"
                Case 145
                    retVal = "Anime"
                Case 90
                    retVal = "Avant Garde"
                Case 116
                    retVal = "Ballad"
                Case 41
                    retVal = "Bass"
                Case 135
                    retVal = "Beat"
                Case 85
                    retVal = "Bebob"
                Case 96
                    retVal = "Big Band"
                Case 138
                    retVal = "Black Metal"
                Case 89
                    retVal = "Blue Grass"
                Case 0
                    retVal = "Blues"
                Case 107
                    retVal = "Booty Bass"
                Case 132
                    retVal = "Brit Pop"
                Case 65
                    retVal = "Cabaret"
                Case 88
                    retVal = "Celtic"
                Case 104
                    retVal = "Chamber Music"
                Case 102
                    retVal = "Chanson"
                Case 97
                    retVal = "Chorus"
                Case 136
                    retVal = "Christian Gangsta Rap"
                Case 61
                    retVal = "Christian Rap"
                Case 141
                    retVal = "Christian Rock"
                Case 1
                    retVal = "Classic Rock"
                Case 32
                    retVal = "Classical"
                Case 112
                    retVal = "Club"
                Case 128
                    retVal = "Club - House"
                Case 57
                    retVal = "Comedy"
                Case 140
                    retVal = "Contemporary Christian"
                Case 2
                    retVal = "Country"
                Case 139
                    retVal = "Crossover"
                Case 58
                    retVal = "Cult"
                Case 3
                    retVal = "Dance"
                Case 125
                    retVal = "Dance Hall"
                Case 50
                    retVal = "Darkwave"
                Case 22
                    retVal = "Death Metal"
                Case 4
                    retVal = "Disco"
                Case 55
                    retVal = "Dream"
                Case 127
                    retVal = "Drum & Bass"
                Case 122
                    retVal = "Drum Solo"
                Case 120
                    retVal = "Duet"
                Case 98
                    retVal = "Easy Listening"
                Case 52
                    retVal = "Electronic"
                Case 48
                    retVal = "Ethnic"
                Case 54
                    retVal = "Eurodance"
                Case 124
                    retVal = "Euro - House"
                Case 25
                    retVal = "Euro - Techno"
                Case 84
                    retVal = "Fast Fusion"
                Case 80
                    retVal = "Folk"
                Case 81
                    retVal = "Folk / Rock"
                Case 115
                    retVal = "Folklore"
                Case 119
                    retVal = "Freestyle"
                Case 5
                    retVal = "Funk"
                Case 30
                    retVal = "Fusion"
                Case 36
                    retVal = "Game"
                Case 59
                    retVal = "Gangsta Rap"
                Case 126
                    retVal = "Goa"
                Case 38
                    retVal = "Gospel"
                Case 49
                    retVal = "Gothic"
                Case 91
                    retVal = "Gothic Rock"
                Case 6
                    retVal = "Grunge"
                Case 79
                    retVal = "Hard Rock"
                Case 129
                    retVal = "Hardcore"
                Case 137
                    retVal = "Heavy Metal"
                Case 7
                    retVal = "Hip Hop"
                Case 35
                    retVal = "House"
                Case 100
                    retVal = "Humour"
                Case 131
                    retVal = "Indie"
                Case 19
                    retVal = "Industrial"
                Case 33
                    retVal = "Instrumental"
                Case 46
                    retVal = "Instrumental Pop"
                Case 47
                    retVal = "Instrumental Rock"
                Case 8
                    retVal = "Jazz"
                Case 29
                    retVal = "Jazz - Funk"
                Case 146
                    retVal = "JPop"
                Case 63
                    retVal = "Jungle"
                Case 86
                    retVal = "Latin"
                Case 71
                    retVal = "Lo - fi"
                Case 45
                    retVal = "Meditative"
                Case 142
                    retVal = "Merengue"
                Case 9
                    retVal = "Metal"
                Case 77
                    retVal = "Musical"
                Case 82
                    retVal = "National Folk"
                Case 64
                    retVal = "Native American"
                Case 133
                    retVal = "Negerpunk"
                Case 10
                    retVal = "New Age"
                Case 66
                    retVal = "New Wave"
                Case 39
                    retVal = "Noise"
                Case 11
                    retVal = "Oldies"
                Case 103
                    retVal = "Opera"
                Case 12
                    retVal = "Other"
                Case 75
                    retVal = "Polka"
                Case 134
                    retVal = "Polsk Punk"
                Case 13
                    retVal = "Pop"
                Case 62
                    retVal = "Pop / Funk"
                Case 53
                    retVal = "Pop / Folk"
                Case 109
                    retVal = "Pr0n Groove"
                Case 117
                    retVal = "Power Ballad"
                Case 23
                    retVal = "Pranks"
                Case 108
                    retVal = "Primus"
                Case 92
                    retVal = "Progressive Rock"
                Case 67
                    retVal = "Psychedelic"
                Case 93
                    retVal = "Psychedelic Rock"
                Case 43
                    retVal = "Punk"
                Case 121
                    retVal = "Punk Rock"
                Case 14
                    retVal = "R&B"
                Case 15
                    retVal = "Rap"
                Case 68
                    retVal = "Rave"
                Case 16
                    retVal = "Reggae"
                Case 76
                    retVal = "Retro"
                Case 87
                    retVal = "Revival"
                Case 118
                    retVal = "Rhythmic Soul"
                Case 17
                    retVal = "Rock"
                Case 78
                    retVal = "Rock 'n'Roll"
                Case 143
                    retVal = "Salsa"
                Case 114
                    retVal = "Samba"
                Case 110
                    retVal = "Satire"
                Case 69
                    retVal = "Showtunes"
                Case 21
                    retVal = "Ska"
                Case 111
                    retVal = "Slow Jam"
                Case 95
                    retVal = "Slow Rock"
                Case 105
                    retVal = "Sonata"
                Case 42
                    retVal = "Soul"
                Case 37
                    retVal = "Sound Clip"
                Case 24
                    retVal = "Soundtrack"
                Case 56
                    retVal = "Southern Rock"
                Case 44
                    retVal = "Space"
                Case 101
                    retVal = "Speech"
                Case 83
                    retVal = "Swing"
                Case 94
                    retVal = "Symphonic Rock"
                Case 106
                    retVal = "Symphony"
                Case 147
                    retVal = "Synth Pop"
                Case 113
                    retVal = "Tango"
                Case 18
                    retVal = "Techno"
                Case 51
                    retVal = "Techno - Industrial"
                Case 130
                    retVal = "Terror"
                Case 144
                    retVal = "Thrash Metal"
                Case 60
                    retVal = "Top 40"
                Case 70
                    retVal = "Trailer"
                Case 31
                    retVal = "Trance"
                Case 72
                    retVal = "Tribal"
                Case 27
                    retVal = "Trip Hop"
                Case 28
                    retVal = "Vocal"
            End Select
            If Not IsNumeric(sGenre) Then
                Return sGenre
            Else
                Return retVal
            End If

        End Get
    End Property

    Public ReadOnly Property comment() As String
        Get
            Return sComment
        End Get
    End Property

    Public ReadOnly Property year() As String
        Get
            Return sYear.Trim()
        End Get
    End Property

    Public ReadOnly Property title() As String
        Get
            Return sTitle.Trim
        End Get
    End Property

    Public ReadOnly Property album() As String
        Get
            Return sAlbum.Trim()
        End Get
    End Property

    Public ReadOnly Property artist() As String
        Get
            Return sArtist.Trim()
        End Get
    End Property

    Public ReadOnly Property comment2() As String
        Get
            Return s2Comment
        End Get
    End Property

    Public ReadOnly Property year2() As String
        Get
            Return s2Year.Trim()
        End Get
    End Property

    Public ReadOnly Property title2() As String
        Get
            Return s2Title.Trim()

        End Get
    End Property

    Public ReadOnly Property album2() As String
        Get
            Return s2Album.Trim()
        End Get
    End Property

    Public ReadOnly Property artist2() As String
        Get
            Return s2Artist.Trim()
        End Get
    End Property

    Public Property fileName() As String
        Get
            Return sfileName.Trim
        End Get

        Set(ByVal value As String)
            ' ClearObject runs first so that flags, image data and text from a previously loaded
            ' file do not carry over. CheckIfValidInfo must come after both readers, because it
            ' inspects both tag flags and overwrites V1 fields with V2 values.
            ClearObject()
            sfileName = value
            ReadV1Header(sfileName)
            ReadV2Header(sfileName)
            CheckIfValidInfo()
        End Set
    End Property

    ''' <summary>
    ''' Loads the file immediately, using the same sequence as the fileName setter. Any failure from
    ''' the readers reaches the caller as an exception, so no partly loaded object is returned.
    ''' </summary>
    Public Sub New(ByVal fileName As String)
        Try
            ClearObject()

            sfileName = fileName
            ReadV1Header(fileName)
            ReadV2Header(fileName)
            CheckIfValidInfo()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Produces an empty object; assigning fileName later performs the load.
    ''' </summary>
    Public Sub New()
        ClearObject()
    End Sub

    ''' <summary>
    ''' Resets tag text to empty strings and header indexes to -1, so the properties report
    ''' "Undefined" rather than stale data. ReadV1Header and ReadV2Header clear nothing themselves,
    ''' so calling them directly on a loaded object mixes results.
    ''' </summary>
    Private Sub ClearObject()
        sfileName = ""
        sArtist = ""
        sAlbum = ""
        sTitle = ""
        sYear = ""
        sComment = ""
        sGenre = ""
        statusMsg = ""
        sTrack = ""

        s2fileName = ""
        s2Artist = ""
        s2Album = ""
        s2Title = ""
        s2Year = ""
        s2Comment = ""
        s2Genre = ""
        s2Track = ""
        iAudioVer = -1
        iLayer = -1
        iBitRate = -1
        iChannelMode = -1
        iSampleRate = -1
        bV2Tag = False
        bV1Tag = False
        ihdrSize = 0
        imgBinData = Nothing
        bImageExists = False

    End Sub

    ''' <summary>
    ''' Inverse of the genre property's table, used by WriteV1Tag to turn a genre name into the
    ''' one-byte ID3v1 code. Matching needs the exact spelling, so "Hip Hop" gives 7. Any
    ''' unrecognised name, including an empty one, falls back to 12, the code the genre table names
    ''' "Other".
    ''' </summary>
    Private Function GetGenreVal(ByVal sGenre As String) As Int16

        Select Case sGenre
            Case "Acid Punk"
                Return 73
            Case "Acoustic"
                Return 99
            Case "Alt.Rock"
                Return 40
            Case "Alternative"
                Return 20
            Case "Ambient"
                Return 26
            Case "Anime"
                Return 145
            Case "Avant Garde"
                Return 90
            Case "Ballad"
                Return 116
            Case "Bass"
                Return 41
            Case "Beat"
                Return 135
            Case "Bebob"
                Return 85
            Case "Big Band"
                Return 96
            Case "Black Metal"
                Return 138
            Case "Blue Grass"
                Return 89
            Case "Blues"
                Return 0
            Case "Booty Bass"
                Return 107
            Case "Brit Pop"
                Return 132
            Case "Cabaret"
                Return 65
            Case "Celtic"
                Return 88
            Case "Chamber Music"
                Return 104
            Case "Chanson"
                Return 102
            Case "Chorus"
                Return 97
            Case "Christian Gangsta Rap"
                Return 136
            Case "Christian Rap"
                Return 61
            Case "Christian Rock"
                Return 141
            Case "Classic Rock"
                Return 1
            Case "Classical"
                Return 32
            Case "Club"
                Return 112
            Case "Club - House"
                Return 128
            Case "Comedy"
                Return 57
            Case "Contemporary Christian"
                Return 140
            Case "Country"
                Return 2
            Case "Crossover"
                Return 139
            Case "Cult"
                Return 58
            Case "Dance"
                Return 3
            Case "Dance Hall"
                Return 125
            Case "Darkwave"
                Return 50
            Case "Death Metal"
                Return 22
            Case "Disco"
                Return 4
            Case "Dream"
                Return 55
            Case "Drum & Bass"
                Return 127
            Case "Drum Solo"
                Return 122
            Case "Duet"
                Return 120
            Case "Easy Listening"
                Return 98
            Case "Electronic"
                Return 52
            Case "Ethnic"
                Return 48
            Case "Eurodance"
                Return 54
            Case "Euro - House"
                Return 124
            Case "Euro - Techno"
                Return 25
            Case "Fast Fusion"
                Return 84
            Case "Folk"
                Return 80
            Case "Folk / Rock"
                Return 81
            Case "Folklore"
                Return 115
            Case "Freestyle"
                Return 119
            Case "Funk"
                Return 5
            Case "Fusion"
                Return 30
            Case "Game"
                Return 36
            Case "Gangsta Rap"
                Return 59
            Case "Goa"
                Return 126
            Case "Gospel"
                Return 38
            Case "Gothic"
                Return 49
            Case "Gothic Rock"
                Return 91
            Case "Grunge"
                Return 6
            Case "Hard Rock"
                Return 79
            Case "Hardcore"
                Return 129
            Case "Heavy Metal"
                Return 137
            Case "Hip Hop"
                Return 7
            Case "House"
                Return 35
            Case "Humour"
                Return 100
            Case "Indie"
                Return 131
            Case "Industrial"
                Return 19
            Case "Instrumental"
                Return 33
            Case "Instrumental Pop"
                Return 46
            Case "Instrumental Rock"
                Return 47
            Case "Jazz"
                Return 8
            Case "Jazz - Funk"
                Return 29
            Case "JPop"
                Return 146
            Case "Jungle"
                Return 63
            Case "Latin"
                Return 86
            Case "Lo - fi"
                Return 71
            Case "Meditative"
                Return 45
            Case "Merengue"
                Return 142
            Case "Metal"
                Return 9
            Case "Musical"
                Return 77
            Case "National Folk"
                Return 82
            Case "Native American"
                Return 64
            Case "Negerpunk"
                Return 133
            Case "New Age"
                Return 10
            Case "New Wave"
                Return 66
            Case "Noise"
                Return 39
            Case "Oldies"
                Return 11
            Case "Opera"
                Return 103
            Case "Other"
                Return 12
            Case "Polka"
                Return 75
            Case "Polsk Punk"
                Return 134
            Case "Pop"
                Return 13
            Case "Pop / Funk"
                Return 62
            Case "Pop / Folk"
                Return 53
            Case "Pr0n Groove"
                Return 109
            Case "Power Ballad"
                Return 117
            Case "Pranks"
                Return 23
            Case "Primus"
                Return 108
            Case "Progressive Rock"
                Return 92
            Case "Psychedelic"
                Return 67
            Case "Psychedelic Rock"
                Return 93
            Case "Punk"
                Return 43
            Case "Punk Rock"
                Return 121
            Case "R&B"
                Return 14
            Case "Rap"
                Return 15
            Case "Rave"
                Return 68
            Case "Reggae"
                Return 16
            Case "Retro"
                Return 76
            Case "Revival"
                Return 87
            Case "Rhythmic Soul"
                Return 118
            Case "Rock"
                Return 17
            Case "Rock 'n'Roll"
                Return 78
            Case "Salsa"
                Return 143
            Case "Samba"
                Return 114
            Case "Satire"
                Return 110
            Case "Showtunes"
                Return 69
            Case "Ska"
                Return 21
            Case "Slow Jam"
                Return 111
            Case "Slow Rock"
                Return 95
            Case "Sonata"
                Return 105
            Case "Soul"
                Return 42
            Case "Sound Clip"
                Return 37
            Case "Soundtrack"
                Return 24
            Case "Southern Rock"
                Return 56
            Case "Space"
                Return 44
            Case "Speech"
                Return 101
            Case "Swing"
                Return 83
            Case "Symphonic Rock"
                Return 94
            Case "Symphony"
                Return 106
            Case "Synth Pop"
                Return 147
            Case "Tango"
                Return 113
            Case "Techno"
                Return 18
            Case "Techno - Industrial"
                Return 51
            Case "Terror"
                Return 130
            Case "Thrash Metal"
                Return 144
            Case "Top 40"
                Return 60
            Case "Trailer"
                Return 70
            Case "Trance"
                Return 31
            Case "Tribal"
                Return 72
            Case "Trip Hop"
                Return 27
            Case "Vocal"
                Return 28
            Case Else
                Return 12

        End Select
    End Function

    ''' <summary>
    ''' Reads the ID3v2 tag and then the first MPEG audio frame header. The start of the file is
    ''' decoded into a string so IndexOf and Mid can locate markers, while raw byte tests run on
    ''' buff at the same offsets. Frames are walked from the tag header until the declared tag size
    ''' is reached. A sync search then finds the audio header, whose bits fill the audio fields.
    ''' Throws when no sync pattern is found within the scanned range.
    ''' </summary>
    Public Sub ReadV2Header(ByVal fileName As String)


        Dim sTmp As String
        Dim err As Boolean
        Dim strm As System.IO.FileStream
        Dim fileSize As Int64
        Dim iSize As Int32

        Dim valString As String
        Dim bVal(4) As Int16

        'find the APIC TAG to find the image

        Dim offSet As Int32

        Dim hdrVer As Int16
        Dim tagVal As String
        Dim tagValLen As Int64
        Dim sFrameId As String
        Dim hdrExtendedFlag As Int16

        Dim offSet2 As Int32
        Dim iPos As Int32
        Dim iVal As Int32

        Dim vT As Int16
        Try

            ' The stream is opened with FileShare.Read and closed right after the single Read.
            strm = System.IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            fileSize = strm.Length

            'the tag info is placed in the first few k
            iSize = fileSize
            ' Caps the first read. If the tag declares a larger size, the file is reopened and
            ' read again further down.
            If iSize > 69632 Then
                iSize = 69632
            End If
            ReDim buff(iSize)
            strm.Read(buff, 0, iSize)
            strm.Close()


            ' Mid is 1-based while IndexOf is 0-based, so a marker found by IndexOf at index p is
            ' read with Mid from position p + 1 onward. The offsets below follow this rule.
            valString = instEncoding.GetString(buff)

            iPos = -1

            ' Only an "ID3" that starts within the first 4096 characters counts as a tag header.
            iPos = valString.IndexOf("ID3", iPos + 1)
            If iPos <> -1 And iPos < 4096 Then

                ' Sanity check on the 10-byte header: the major version byte must not be 255, and
                ' each of the four size bytes must be below 128. ID3v2 stores the tag size as a
                ' syncsafe integer with the top bit of every byte clear. Mid(iPos + 4) is the byte
                ' at index iPos + 3.
                If Asc(Mid(valString, iPos + 4, 1)) < 255 And _
                    Asc(Mid(valString, iPos + 7, 1)) < 128 And _
                        Asc(Mid(valString, iPos + 8, 1)) < 128 And _
                            Asc(Mid(valString, iPos + 9, 1)) < 128 And _
                                Asc(Mid(valString, iPos + 10, 1)) < 128 Then
                    bV2Tag = True


                    ' Major version byte; the frame loop uses it to choose how frame sizes are
                    ' decoded.
                    hdrVer = Asc(Mid(valString, iPos + 4, 1))

                    hdrExtendedFlag = Asc(Mid(valString, iPos + 6, 1))


                    ' Copies the four size bytes at indexes iPos + 6 to iPos + 9 into bVal(0..3),
                    ' most significant first.
                    For vT = 3 To 0 Step -1
                        bVal(vT) = Asc(Mid(valString, iPos + 7 + vT, 1))
                    Next
                    ' Example: size bytes 00 00 0F 76 give 15 × 128 + 118 = 2038.
                    ihdrSize = PaddedByteVal(bVal, 4)

                    ' When the tag is bigger than the first read, the whole tag plus 10240 bytes
                    ' is read again from the start. This puts frames near the end of the tag, and
                    ' the audio that follows, into buff.
                    If ihdrSize > iSize Then
                        strm = System.IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        iSize = ihdrSize + 10240
                        ReDim buff(iSize)
                        strm.Read(buff, 0, iSize)
                        strm.Close()

                        valString = instEncoding.GetString(buff)

                    End If

                    ' 1-based position of the first frame, just past the 10-byte tag header.
                    offSet = iPos + 11

                    Do

                        ' Each frame starts with a 10-byte header: a 4-character ID, 4 size bytes
                        ' and 2 flag bytes. The body starts at offSet + 10.
                        sFrameId = Mid(valString, offSet, 4)

                        For vT = 3 To 0 Step -1
                            bVal(vT) = Asc(Mid(valString, offSet + 4 + vT, 1))
                        Next

                        ' Non-APIC frames have their body converted to text now. APIC only records
                        ' its size, since its body is handled as binary below.
                        If sFrameId <> "APIC" Then
                            ' ID3v2.4 stores frame sizes as syncsafe integers, and earlier
                            ' versions as plain big-endian values. For example, bytes 00 00 01 00
                            ' mean 128 under version 4 and 256 otherwise.
                            tagValLen = If(hdrVer = 4, PaddedByteVal(bVal, 4), StraightValue(bVal, 4))

                            '"APIC" can be any size (for the image), so we check for the length of image later

                            If tagValLen > 4096 And Not sFrameId = "APIC" Then
                                ' A text frame larger than 4096 bytes ends the walk. Setting iPos
                                ' to -1 stops the loop and makes the sync search below scan from
                                ' the start of the buffer.
                                iPos = -1
                                Exit Do
                            Else
                                ' Reads tagValLen characters of body starting at 1-based position
                                ' offSet + 10.
                                tagVal = GetTagValue(valString, offSet + 10, tagValLen)
                            End If

                        Else
                            tagValLen = If(hdrVer = 4, PaddedByteVal(bVal, 4), StraightValue(bVal, 4))
                        End If

                        ' Comparing a String with Nothing treats Nothing as empty, so frames whose
                        ' text is empty or zero-length are skipped.
                        If tagVal <> Nothing Or sFrameId = "APIC" Then
                            ' Removes the spaces GetTagValue put in place of the text-encoding
                            ' byte and zero terminators. For example, a TIT2 body 00 'H' 'i' 00
                            ' becomes " Hi " and then "Hi".
                            tagVal = Trim(tagVal)

                            Select Case (sFrameId)

                                Case "APIC"

                                    ' APIC frames of 64 bytes or fewer are ignored.
                                    If tagValLen > 64 Then

                                        ' Searches for the MIME type from index offSet + 9, the
                                        ' frame body's first byte. The result points at the "i" of
                                        ' "image/".
                                        offSet2 = valString.IndexOf("image/", offSet + 9)

                                        'the picture follows the MIME type's zero, the picture type and the description's zero
                                        ReDim imgBinData(tagValLen)
                                        ' The +2 skips the MIME terminator and the picture-type
                                        ' byte, so the outer IndexOf starts inside the
                                        ' description. The +1 steps past the description's
                                        ' terminator. The copy takes tagValLen bytes, the full
                                        ' frame body size, from there.
                                        Array.Copy(buff, valString.IndexOf(Chr(0), valString.IndexOf(Chr(0), offSet2) + 2) + 1, imgBinData, 0, tagValLen)

                                        ' Takes up to six characters after "image/" as the
                                        ' extension. For example, "png" followed by a zero and the
                                        ' picture-type byte is cut at the zero to "png".
                                        sTmp = valString.Substring(offSet2 + 6, 6)

                                        offSet2 = sTmp.IndexOf(Chr(0))
                                        If offSet2 >= 0 Then
                                            sTmp = sTmp.Substring(0, offSet2)

                                        End If

                                        ' Set as soon as the bytes are copied, independent of the
                                        ' file write below.
                                        bImageExists = True

                                        sTmp = sTmp.Trim()
                                        ' The extension becomes part of a file name, so it is used
                                        ' only when it holds no directory, volume or invalid path
                                        ' characters.
                                        If sTmp.IndexOfAny(New Char() {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar, System.IO.Path.VolumeSeparatorChar}) < 0 AndAlso _
                                            sTmp.IndexOfAny(System.IO.Path.InvalidPathChars) < 0 Then
                                            ' Writes the copied bytes to "C:\temp." plus the
                                            ' extension, for example "C:\temp.jpeg", replacing any
                                            ' earlier file there.
                                            WriteBytesToFile(imgBinData, tagValLen, "C:\temp." + sTmp)
                                        End If

                                    End If
                                ' Only these frame IDs are kept, and any other frame is stepped
                                ' over. COMM keeps its whole body as text.
                                Case "TCON"
                                    s2Genre = tagVal
                                Case "TIT2"
                                    s2Title = tagVal
                                Case "TPE1"
                                    s2Artist = tagVal
                                Case "TALB"
                                    s2Album = tagVal
                                Case "TYER"
                                    s2Year = tagVal
                                Case "COMM"
                                    s2Comment = tagVal
                                Case "TRCK"
                                    s2Track = tagVal

                            End Select

                        End If

                        ' Advances past the frame header and body. Padding after the last frame
                        ' reads as an all-zero ID with size 0, so the loop moves 10 bytes at a
                        ' time until the tag size is reached.
                        offSet = offSet + tagValLen + 10

                    Loop Until offSet >= iPos + ihdrSize

                End If
            End If

            'Now, loop to find the first sync byte
            'ie, the first encoded bit of MP3 data
            If iPos = -1 Or iPos > 10240 Then
                ' When no tag was accepted or the frame walk was abandoned, the scan starts from
                ' byte 0. It looks within the first 10240 bytes for 0xFF followed by a byte with
                ' its top three bits set.
                iPos = 0
                Do
                    If (buff(iPos) And 255) = 255 And (buff(iPos + 1) And 224) = 224 Then
                        Exit Do
                    End If
                    iPos = iPos + 1
                Loop Until iPos >= 10240 Or iPos >= buff.Length - 5
            Else
                ' Otherwise the audio is expected right after the tag; for example, ihdrSize 2048
                ' gives byte 2058.
                iPos = ihdrSize + 10
            End If


            ' A second, stricter scan starts from that point. It needs the top four bits of the
            ' second byte set and gives up past index 64512.
            iVal = iPos
            err = True

            Do
                If (buff(iVal) And 255) = 255 And (buff(iVal + 1) And 240) = 240 Then
                    err = False
                Else
                    iVal = iVal + 1
                End If

            Loop Until err = False Or iVal > 64512

            ' Rechecks with the three-bit mask. This also fails when the scan ran out without a
            ' match, which leads to the exception below.
            If (buff(iVal) And 255) = 255 And (buff(iVal + 1) And 224) = 224 Then

                iAudioVer = (buff(iVal + 1) And 24) / 8
                iLayer = (buff(iVal + 1) And 6) / 2

                iBitRate = (buff(iVal + 2) And 240) / 16
                iSampleRate = (buff(iVal + 2) And 12) / 4

                If (buff(iVal + 2) And 2) = 2 Then
                    bPadding = True
                Else
                    bPadding = False
                End If

                If (buff(iVal + 3) And 8) = 8 Then
                    bCopyRight = True
                Else
                    bCopyRight = False
                End If


                iChannelMode = (buff(iVal + 3) And 192) / 64


                If bPadding = False Then
                    ' Bytes per frame are 144 × bit rate / sample rate, rounded by CInt. For
                    ' 128000 and 44100 this is 417.96, rounded to 418, or 419 with padding.
                    iFrameSize = CInt((144 * GetBitRate()) / GetSampleRate())
                Else
                    iFrameSize = CInt((144 * GetBitRate()) / GetSampleRate() + 1)
                End If


                ' Estimated seconds at a constant bit rate: bytes after the tag divided by bytes
                ' per second. For example, 4,000,000 bytes with no tag at 128 kbps gives 4,000,000
                ' / 16000 = 250. ID3v1 tag bytes are not subtracted.
                iPlayTime = (fileSize - ihdrSize) / (GetBitRate() / 8)

            Else
                Throw New System.Exception("Unable to find sync bits.  Invalid MP3 file.")

            End If


        Catch ex As System.Exception
            ' Every failure, including file access errors, reaches the caller as a plain Exception
            ' carrying only the original message.
            Throw New System.Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Turns len characters starting at 1-based position offset into text. Every character below 32
    ''' or above 122 becomes a space, so encoding bytes, zero terminators and characters past "z",
    ''' such as "{" or accented letters, turn into spaces. Returns Nothing when len is 0.
    ''' </summary>
    Private Function GetTagValue(ByVal src As String, ByVal offset As Int32, ByVal len As Int16) As String

        Dim rVal As String = Nothing
        Dim iVal As Int16

        For cnt As Int16 = 1 To len
            iVal = Asc(Mid(src, offset - 1 + cnt, 1))

            If iVal = 0 Or iVal < 32 Or iVal > 122 Then
                rVal &= " "
            Else

                rVal &= Mid(src, offset - 1 + cnt, 1)

            End If

        Next

        Return rVal

    End Function

    ' Gets the value for each bit in sequence
    Private Function StraightValue(ByVal val() As Int16, ByVal numvals As Int16) As Int64
        ' Combines numvals bytes big-endian: the last byte is weighted 1 and each earlier one 256
        ' times more. For example, 00 00 01 02 gives 256 + 2 = 258.
        Dim cntr As Int16 = 0

        Dim retVal As Int64 = 0
        Dim v As Int16

        For v = numvals - 1 To 0 Step -1
            retVal += val(v) * (2 ^ (cntr * 8))
            cntr += 1
        Next

        Return retVal

    End Function

    ''' <summary>
    ''' Decodes a syncsafe integer, where only the low 7 bits of each byte count. The last byte
    ''' supplies bits 0–6 and each earlier byte the next seven, so 00 00 02 01 gives 2 × 128 + 1 =
    ''' 257. Bit 7 of every byte is ignored.
    ''' </summary>
    Private Function PaddedByteVal(ByVal val() As Int16, ByVal numVals As Int16) As Int64

        Dim i, j As Int16
        Dim retVal As Int64
        Dim pos As Int16 = 0

        For i = numVals - 1 To 0 Step -1

            For j = 0 To 6
                If (val(i) And 2 ^ j) Then

                    retVal += (2 ^ pos)
                End If
                pos = pos + 1
            Next

        Next

        Return retVal

    End Function

    ''' <summary>
    ''' Reads the last 128 bytes, where an ID3v1 tag lives. Title, artist, album, year and comment
    ''' are fixed-width at 1-based positions 4, 34, 64, 94 and 98, followed by the track at 127 and
    ''' the genre at 128. These match the 0-based offsets WriteV1Tag writes. A file shorter than 128
    ''' bytes makes the Seek fail, and the error is rethrown as a plain Exception.
    ''' </summary>
    Public Sub ReadV1Header(ByVal fileName As String)

        Dim fSize As Int32
        Dim fstm As System.IO.FileStream
        ' Only the first 128 elements are filled.
        Dim v1Hdr(256) As Byte
        Dim v1HdrText As String
        Dim trackVal As String
        Dim iVal As Int16
        Try

            fstm = System.IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            fSize = fstm.Length()

            fstm.Seek(fSize - 128, IO.SeekOrigin.Begin)
            fstm.Read(v1Hdr, 0, 128)

            v1HdrText = instEncoding.GetString(v1Hdr)

            ' Zero padding is turned into spaces so Trim can strip it. The title is kept untrimmed
            ' here and trimmed by the title property.
            v1HdrText = v1HdrText.Replace(Chr(0), " "c)

            If Mid(v1HdrText, 1, 3) = "TAG" Then
                bV1Tag = True
                'Collect tag Information
                sTitle = Mid(v1HdrText, 4, 30)
                sArtist = Trim(Mid(v1HdrText, 34, 30))
                sAlbum = Trim(Mid(v1HdrText, 64, 30))
                sYear = Trim(Mid(v1HdrText, 94, 4))
                sComment = Trim(Mid(v1HdrText, 98, 28))

                ' Byte 127 is the track number. Because zeros became spaces above, a missing track
                ' reads as 32, which the check below maps back to "0".
                trackVal = Mid(v1HdrText, 127, 1)
                iVal = Asc(Mid(trackVal, 1, 1))
                sTrack = iVal.ToString()
                If sTrack = "32" Then
                    sTrack = "0"
                End If

                ' The genre is stored as the decimal value of the last byte, which the genre
                ' property translates.
                sGenre = CStr(Asc(Mid(v1HdrText, 128, 1)))

            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)

        Finally
            ' fstm is Nothing when File.Open itself failed, hence the check.
            If Not fstm Is Nothing Then fstm.Close()
        End Try
    End Sub

    Private Function GetBitRate() As Int32

        Dim x As Int16

        'Trying to follow the spec here
        'MPEG
        'Version 1, Layer 1, 32, 64, 96, 128, 160, 192, 224, 256, 288, 320, 352, 384, 416, 448
        'Version 1, Layer 2, 32, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 384
        'Version 1, Layer 3, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320
        'MPEG 2, 3
        'Layer 1, 32, 48, 56, 64, 80, 80, 96, 112, 128, 144, 160, 176, 192, 224, 256
        'Layer 2 and 3, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160


        If iAudioVer = 3 Then  'MPEG 1

            Select Case (iLayer)
                Case 3 'I
                    x = 1
                Case 2 'II 
                    x = 1
                Case 1 'III
                    Select Case iBitRate
                        Case 1
                            x = 32
                        Case 2
                            x = 40
                        Case 3
                            x = 48
                        Case 4
                            x = 56
                        Case 5
                            x = 64
                        Case 6
                            x = 80
                        Case 7
                            x = 96
                        Case 8
                            x = 112
                        Case 9
                            x = 128
                        Case 10
                            x = 160
                        Case 11
                            x = 192
                        Case 12
                            x = 224
                        Case 13
                            x = 256
                        Case 14
                            x = 320
                        Case Else
                            x = 1

                    End Select
                Case Else
                    x = 1
            End Select

        ElseIf iAudioVer = 2 Then 'MPEG 2

            Select Case (iLayer)
                Case 3 'I
                    x = 1
                Case 2 'II
                    x = 1
                Case 1 'III
                    Select Case iBitRate
                        Case 1
                            x = 8
                        Case 2
                            x = 16
                        Case 3
                            x = 24
                        Case 4
                            x = 32
                        Case 5
                            x = 40
                        Case 6
                            x = 48
                        Case 7
                            x = 56
                        Case 8
                            x = 64
                        Case 9
                            x = 80
                        Case 10
                            x = 96
                        Case 11
                            x = 112
                        Case 12
                            x = 128
                        Case 13
                            x = 144
                        Case 14
                            x = 160
                        Case Else
                            x = 1
                    End Select
                Case Else
                    x = 1

            End Select
        End If

        ' x is Int16, but the product widens to Int32, so 320 × 1000 = 320000 fits.
        Return x * 1000

    End Function

    ''' <summary>
    ''' Returns hertz for sample-rate indexes 0–2. Index 3 gives -1, and versions other than MPEG-1
    ''' and MPEG-2 leave x at 0.
    ''' </summary>
    Private Function GetSampleRate() As Int32

        Dim x As Int32

        If iAudioVer = 3 Then  'MPEG 1
            Select Case (iSampleRate)
                Case 0
                    x = 44100
                Case 1
                    x = 48000
                Case 2
                    x = 32000
                Case Else
                    x = -1
            End Select
        ElseIf iAudioVer = 2 Then 'MPEG2
            Select Case (iSampleRate)
                Case 0
                    x = 22050
                Case 1
                    x = 24000
                Case 2
                    x = 16000
                Case Else
                    x = -1
            End Select
        End If

        Return x

    End Function

    ''' <summary>
    ''' Merges or fills in the V1 fields, and must run after both readers.
    ''' </summary>
    Public Sub CheckIfValidInfo()
        Dim fileNameOnly As String
        Dim iPosSlash As Int16
        Dim songTitle As String = ""

        ' With no tags at all, the title is built from the file name. Example: "C:\music\03 - Some
        ' Song.mp3" becomes "03 - Some Song" after the last four characters are dropped. It then
        ' splits into "03 " and " Some Song", and the all-digit "03" is dropped, leaving "Some
        ' Song".
        If bV1Tag = False And bV2Tag = False Then
            'this is an mp3, but no tag information is located. Use filename for title.

            iPosSlash = sfileName.LastIndexOfAny("/\")
            ' LastIndexOfAny returns -1 when there is no slash, so Substring(0) keeps the whole
            ' name.
            fileNameOnly = sfileName.Substring(iPosSlash + 1)

            ' Drops the last four characters, such as ".mp3".
            fileNameOnly = Left(fileNameOnly, fileNameOnly.Length() - 4)
            Dim sToken() As String = Split(fileNameOnly, "-")

            Dim vS As Int16

            For vS = 0 To sToken.Length - 1

                ' IsAllDigits returns True for an empty token, so empty pieces from "--" are
                ' skipped too.
                If Me.IsAllDigits(Trim(sToken(vS))) = False Then
                    songTitle &= Trim(sToken(vS)) & " "
                End If
            Next

            sTitle = songTitle.Trim()

        ElseIf bV1Tag = False And bV2Tag = True Or bV1Tag = True And bV2Tag = True Then
            'Use V2 information if it is present
            'If 2 sets of info are present,
            'CHOOSE V2 over V1 NO MATTER WHAT!!


            If Not s2Artist = "" Then
                ' Reached whenever a V2 tag exists, with or without V1. Each non-empty V2 value
                ' replaces the V1 value, and empty ones leave V1 data in place. The comment is not
                ' merged. With only a V1 tag, nothing changes.
                sArtist = s2Artist
            End If

            If Not s2Album = "" Then
                sAlbum = s2Album
            End If

            If Not s2Title = "" Then
                sTitle = s2Title
            End If

            If Not s2Track = "" Then
                sTrack = s2Track
            End If

            If Not s2Year = "" Then
                sYear = s2Year
            End If

            If Not s2Genre = "" Then
                sGenre = s2Genre
            End If


        End If

    End Sub


    ''' <summary>
    ''' Checks that each character is "0" to "9". An empty string returns True because the loop
    ''' never runs.
    ''' </summary>
    Private Function IsAllDigits(ByVal token As String) As Boolean
        Dim retVal As Boolean = True
        Dim vS As Int16
        For vS = 1 To token.Length
            If Asc(Mid(token, vS, 1)) < 48 Or Asc(Mid(token, vS, 1)) > 57 Then
                retVal = False
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Builds a 128-byte ID3v1 block from the arguments and writes it to the loaded file in
    ''' sfileName. The parameters shadow the fields of the same names, so stored values and
    ''' properties stay unchanged until the file is loaded again. Text is encoded as code page 1252
    ''' and cut to the field widths; shorter values leave zero bytes behind them.
    ''' </summary>
    Public Function WriteV1Tag(ByVal sTitle As String, ByVal sAlbum As String, ByVal sArtist As String, ByVal sTrack As String, ByVal sYear As String, ByVal sGenre As String, ByVal sComment As String) As Boolean
        Dim v1Hdr(256) As Byte
        Dim v1HdrText As String
        Dim fSize As Int32

        Dim fstm As System.IO.FileStream


        Dim buff(128) As Byte
        ' buff starts all zero, so unused field bytes stay as zero padding.
        Dim bVal() As Byte = instEncoding.GetBytes("TAG")
        Array.Copy(bVal, 0, buff, 0, bVal.Length)

        bVal = instEncoding.GetBytes(sTitle)
        Array.Copy(bVal, 0, buff, 3, Math.Min(bVal.Length, 30))

        bVal = instEncoding.GetBytes(sArtist)
        Array.Copy(bVal, 0, buff, 33, Math.Min(bVal.Length, 30))

        bVal = instEncoding.GetBytes(sAlbum)
        Array.Copy(bVal, 0, buff, 63, Math.Min(bVal.Length, 30))

        bVal = instEncoding.GetBytes(sYear)
        Array.Copy(bVal, 0, buff, 93, Math.Min(bVal.Length, 4))

        bVal = instEncoding.GetBytes(sComment)
        Array.Copy(bVal, 0, buff, 97, Math.Min(bVal.Length, 28))

        ' Val reads the leading number, so "7/12" gives 7 and an empty track gives 0.
        buff(126) = Val(sTrack)
        ' Unknown genre names are written as 12.
        buff(127) = GetGenreVal(sGenre)


        Try

            ' Opens the path loaded earlier for reading and writing. A new object with no file
            ' loaded has an empty sfileName and fails here.
            fstm = System.IO.File.Open(sfileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.Read)

            fSize = fstm.Length()

            fstm.Seek(fSize - 128, IO.SeekOrigin.Begin)
            fstm.Read(v1Hdr, 0, 128)

            v1HdrText = instEncoding.GetString(v1Hdr)

            ' An existing tag is overwritten in place. Otherwise the block is appended, making the
            ' file 128 bytes longer.
            If Mid(v1HdrText, 1, 3) = "TAG" Then
                fstm.Seek(fSize - 128, IO.SeekOrigin.Begin)
            Else
                fstm.Seek(fSize, IO.SeekOrigin.Begin)
            End If

            ' Failures are rethrown as plain Exceptions rather than returning False.
            fstm.Write(buff, 0, 128)
            Return True
        Catch ex As Exception

            Throw New System.Exception(ex.Message)

        Finally
            If Not fstm Is Nothing Then fstm.Close()
        End Try


    End Function

    ''' <summary>
    ''' Creates or replaces fName and writes the first size bytes of arr. An error while opening
    ''' propagates, since the stream is created before the Try. Errors from Write are caught and
    ''' dropped, and Finally always closes the stream.
    ''' </summary>
    Private Sub WriteBytesToFile(ByVal arr() As Byte, ByVal size As Int32, ByVal fName As String)

        Dim fStm As New System.IO.FileStream(fName, System.IO.FileMode.Create, System.IO.FileAccess.Write)

        Try
            fStm.Write(arr, 0, size)
        Catch ex As System.Exception

        Finally
            fStm.Close()
        End Try

    End Sub

End Class
