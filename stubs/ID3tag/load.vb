' Stand-in for the makers' tag reader (SolsaTix.ID3tag.load), which can't be had. It hands on to
' TagLibSharp. Only the members cLocal.DWLdataInfo reads. A file TagLibSharp can't read throws,
' as the caller expects (it then uses its default record).

Public Class load

    Public title As String
    Public artist As String
    Public album As String
    Public year As String
    Public genre As String
    Public track As String
    Public description As String

    Public Sub New(ByVal path As String)
        Using f As TagLib.File = TagLib.File.Create(path)
            title = f.Tag.Title & ""
            artist = f.Tag.FirstPerformer & ""
            album = f.Tag.Album & ""
            year = f.Tag.Year.ToString
            genre = f.Tag.FirstGenre & ""
            track = f.Tag.Track.ToString
            description = f.Tag.Comment & ""
        End Using
    End Sub

End Class
