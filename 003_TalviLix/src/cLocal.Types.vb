Imports SolsaTix.Tools
Imports System.Data.SQLite
Imports SolsaTix.Plugin.com.Media
Imports System.Xml.Linq
Imports System.Security.Permissions

Partial Friend Class cLocal
    Inherits cMediaVirtual

    ''' <summary>
    ''' Always returns Nothing for now, so every caller has to handle a missing result rather than
    ''' an empty element.
    ''' </summary>
    Public Function Stats_Played_Albums() As System.Xml.Linq.XElement
        Return Nothing
    End Function
    Private Structure tSQLsettings
        Dim SQL As String
        Dim template As XElement
    End Structure
    Public Enum column
        id
        txtid
    End Enum
    Public Enum what
        song
        album
        interpreter
    End Enum
    ''' <summary>
    ''' song.status: 1 = na disku, 100 = čeká ve stahování, 101 = zpracovává se (při selhání 100 + kód chyby)
    ''' </summary>
    Public Enum songStatus
        ok = 1
        down0attempt = 100
        down1process = 101
    End Enum
    ''' <summary>
    ''' Speciální playlist (1-4), do kterého se načítají skladby předané při startu
    ''' </summary>
    Public Enum playlistID
        destination = 3
    End Enum
End Class
