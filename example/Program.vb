''' <summary>
''' Reads each path given on the command line into an Mp3Info and prints its tag fields, audio
''' header fields and XML form. A failure on one path is printed and the loop moves on to the next
''' path.
''' </summary>
Module Program

    ' Prints what Mp3Info reads from each MP3 file named on the command line.
    Sub Main(ByVal args() As String)
        For Each path As String In args
            Console.WriteLine("== " & path)
            Try
                Dim info As New MP3Info.Mp3Info(path)
                Console.WriteLine("title:        " & info.title)
                Console.WriteLine("artist:       " & info.artist)
                Console.WriteLine("album:        " & info.album)
                Console.WriteLine("year:         " & info.year)
                Console.WriteLine("comment:      " & info.comment)
                Console.WriteLine("track:        " & info.track)
                Console.WriteLine("genre:        " & info.genre)
                Console.WriteLine("audioVer:     " & info.audioVer)
                Console.WriteLine("layer:        " & info.layer)
                Console.WriteLine("bitRate:      " & info.bitRate)
                Console.WriteLine("frequency:    " & info.frequency)
                Console.WriteLine("stereoMode:   " & info.stereoMode)
                Console.WriteLine("copyright:    " & info.copyright)
                Console.WriteLine("playTime:     " & info.playTime)
                Console.WriteLine("v1TagPresent: " & info.v1TagPresent)
                Console.WriteLine("v2TagPresent: " & info.v2TagPresent)
                Console.WriteLine("V2HeaderSize: " & info.V2HeaderSize)
                ' If evaluates only the chosen branch, so albumImage is touched for its length
                ' only when HasImage is true.
                Console.WriteLine("HasImage:     " & info.HasImage & If(info.HasImage, " (" & info.albumImage.Length & " bytes)", ""))
                Console.WriteLine(info.GenerateXml())
            Catch ex As Exception
                ' The catch sits inside the loop, so a file that cannot be read prints its message
                ' and the remaining paths are still processed.
                Console.WriteLine("error: " & ex.Message)
            End Try
        Next
    End Sub

End Module
