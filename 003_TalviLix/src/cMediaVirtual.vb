' Declares the abstract base for a media source: derived classes supply the database number,
' search, catalogue browsing, album track lists, download info, URL adjustment, unlocking, sample
' URLs and data import, mostly as XML elements. Two protected helpers are shared: one builds an
' optional attribute, the other builds a placeholder song, interpreter and album record from a
' file path alone.
Imports System.Xml.Linq
Imports System.IO
Imports SolsaTix.Plugin.com.Media

<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class cMediaVirtual

    '//basic funxtions
    Public MustOverride ReadOnly Property db() As Integer
    Public MustOverride Function Search(ByVal request As cRequest, ByVal text As String, ByVal what() As String, Optional ByVal offset As Integer = 0, Optional ByVal shortCount As Boolean = True) As XElement
    Public MustOverride Function GetAvailableTypes() As Collection
    Public MustOverride Function DWLdataInfo(ByVal DataID As String, Optional ByVal XMLdbData As XElement = Nothing) As XElement
    Public MustOverride Function GetAdjustRemoteURL(ByVal path As String) As String
    Public MustOverride Function UnlockData(ByVal data As String) As Boolean
    Public MustOverride Function Catalogue(ByVal request As cRequest, ByVal type As String, ByVal id As String, ByVal what() As String) As XElement
    Public MustOverride Function TracksByAlbum(ByVal AlbumID As String, ByVal request As cRequest) As XElement
    ''' <summary>
    ''' The ByRef xml parameter lets an override hand back an XML element alongside the returned URL
    ''' string.
    ''' </summary>
    Public MustOverride Function SampleDataUrl(ByVal DataID As String, ByVal request As cRequest, Optional ByRef xml As XElement = Nothing) As String
    Public MustOverride Sub DataImport()


    ''' <summary>
    ''' Returns Nothing instead of an attribute when the value is missing, so that in XML content or
    ''' literals the attribute is simply left out; the Object return type allows this.
    ''' </summary>
    Protected Function NewXAttribute(ByVal name As String, ByVal value As String) As Object
        If value Is Nothing Or value Is "" Then Return Nothing
        Return New XAttribute(name, value)
    End Function

    ''' <summary>
    ''' Path must have at least four characters, or Substring throws.
    ''' </summary>
    Protected Function DefaultDWLdataInfo(ByVal Path As String, Optional ByVal DataDB As String = "2") As XElement
        Dim trackNum% = 0
        Dim Name, interpName, albumName As String
        Name = "Unknown" : interpName = "Unknown interpreter" : albumName = "Unknown album"

        ' For ".cda" paths, the two characters before the extension are read as the track number:
        ' "Track07.cda" gives "Audio CD Track #07" and trackNum 7; non-digit characters there make
        ' Convert.ToInt32 throw.
        If Path.Substring(Path.Length - 4).ToLower = ".cda" Then
            Name = "Audio CD Track #" & Path.Substring(Path.Length - 6, 2)
            trackNum = Convert.ToInt32(Path.Substring(Path.Length - 6, 2))
            interpName = "Audio CD" : albumName = "Audio CD"
        End If


        ' Status is "1" (matching songStatus.ok) when the file exists, else "0"; every id is left
        ' empty and DataDB is repeated in each db element.
        Return _
        <data>
            <song>
                <db><%= DataDB %></db>
                <id></id>
                <status><%= IIf(File.Exists(Path), "1", "0") %></status>
                <path><%= Path %></path>
                <name><%= Name %></name>
                <genre></genre>
                <track><%= trackNum %></track>
                <duration>0</duration>
                <description></description>
                <storage>
                    <id>0</id>
                    <path></path>
                </storage>

            </song>
            <interpreter>
                <db><%= DataDB %></db>
                <id></id>
                <name><%= interpName %></name>
            </interpreter>

            <album>
                <db><%= DataDB %></db>
                <id></id>
                <name><%= albumName %></name>
                <year>0</year>
                <trackcount>0</trackcount>
                <duration>0</duration>
                <cover></cover>

                <interpreter>
                    <db><%= DataDB %></db>
                    <id></id>
                    <name><%= interpName %></name>
                </interpreter>

            </album>
        </data>

    End Function


End Class
