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
End Class
