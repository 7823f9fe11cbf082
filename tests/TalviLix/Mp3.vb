''' <summary>
''' Makes silent MP3 files for the tests: MPEG-1 Layer III frames at 32 kbit/s, 44.1 kHz, mono
''' (104 bytes each, 1152 samples), tagged with TagLibSharp.
''' </summary>
Friend Module Mp3

    Public Sub Make(ByVal file As String, ByVal seconds As Double, ByVal title As String, Optional ByVal artist As String = "", Optional ByVal album As String = "", Optional ByVal year As UInteger = 0, Optional ByVal genre As String = "", Optional ByVal track As UInteger = 0)
        Dim frames As Integer = CInt(Math.Ceiling(seconds * 44100 / 1152))
        Dim data(frames * 104 - 1) As Byte
        For i As Integer = 0 To frames - 1
            data(i * 104) = &HFF : data(i * 104 + 1) = &HFB : data(i * 104 + 2) = &H10 : data(i * 104 + 3) = &HC0
        Next
        IO.File.WriteAllBytes(file, data)
        Using f As TagLib.File = TagLib.File.Create(file)
            f.Tag.Title = title
            If artist <> "" Then f.Tag.Performers = {artist}
            f.Tag.Album = album
            f.Tag.Year = year
            If genre <> "" Then f.Tag.Genres = {genre}
            f.Tag.Track = track
            f.Save()
        End Using
    End Sub

End Module
