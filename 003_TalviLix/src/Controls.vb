''' <summary>
''' Obsluha požadavků podle jejich akce (atribut action). Neznámá akce vrací Nothing a požadavek se
''' nezpracuje. Je to třída se sdílenou funkcí, ne modul, aby Process nezakryl
''' System.Diagnostics.Process v ostatních souborech.
''' </summary>
Friend NotInheritable Class Controls

    ''' <summary>
    ''' Maps an action name to a delegate that takes one Object argument. Nothing is run here; the
    ''' caller invokes the returned delegate with its own argument. Each matching Case returns at
    ''' once, so at most one branch is taken.
    ''' </summary>
    Public Shared Function Process(ByVal action As String) As Action(Of Object)
        Select Case action
            Case "clientinit" : Return AddressOf FceDefinitions.ClientInit

            Case "playerplay" : Return AddressOf FceDefinitions.PlayerPlayTrack
            Case "playerpause" : Return AddressOf FceDefinitions.PlayerPause
            Case "playerforward" : Return AddressOf FceDefinitions.PlayForward
            Case "playerprevious" : Return AddressOf FceDefinitions.PlayPrevious
            Case "playermove" : Return AddressOf FceDefinitions.PlayerMove
            Case "playervolume" : Return AddressOf FceDefinitions.PlayerVolume
            Case "playerremovequeue" : Return AddressOf FceDefinitions.PlayerRemoveQueue

            Case "playlistscroll" : Return AddressOf FceDefinitions.PlaylistScroll
            Case "playlistmove" : Return AddressOf FceDefinitions.PlaylistMove
            Case "playlistdelete" : Return AddressOf FceDefinitions.PlaylistDeleteTrack
            ' These handlers take no argument, so a lambda wraps the call to fit Action(Of
            ' Object), and the argument r is ignored.
            Case "playlistshuffle" : Return Sub(r) FceDefinitions.PlaylistShuffle()
            Case "playlistnew" : Return AddressOf FceDefinitions.PlaylistNew
            Case "playlistrename" : Return AddressOf FceDefinitions.PlaylistRename
            Case "playlistcontrol" : Return AddressOf FceDefinitions.PlaylistControl
            Case "playlistswitch" : Return AddressOf FceDefinitions.PlaylistSwitch
            Case "playlistaction" : Return AddressOf FceDefinitions.PlaylistAction
            Case "getplaylists" : Return AddressOf FceDefinitions.GetPlaylists

            ' Select Case compares whole strings, not prefixes. "track" matches only itself, so
            ' "trackstatus" and the other track actions below go to their own handlers.
            Case "track" : Return AddressOf FceDefinitions.Track
            Case "trackstatus" : Return AddressOf FceDefinitions.TrackStatus
            Case "trackscore" : Return AddressOf FceDefinitions.TrackScore
            Case "trackdownload" : Return AddressOf FceDefinitions.TrackDownload
            Case "trackedit" : Return AddressOf FceDefinitions.TrackEdit
            Case "trackbuy" : Return AddressOf FceDefinitions.TrackBuy

            Case "search" : Return AddressOf FceDefinitions.Search
            Case "autocomplete" : Return AddressOf FceDefinitions.AutoComplete
            Case "catalogue" : Return AddressOf FceDefinitions.Catalogue
            Case "myradio" : Return AddressOf FceDefinitions.MyRadio

            Case "formsubmit" : Return AddressOf FceDefinitions.FormSubmit
            Case "logoutlicense" : Return AddressOf FceDefinitions.LogoutLicense
            Case "logoutuser" : Return AddressOf FceDefinitions.LogoutUser

            ' The action name and the handler name differ here: "unsortedscan" is served by
            ' ScanDirectory.
            Case "unsortedscan" : Return AddressOf FceDefinitions.ScanDirectory
            Case "unsortedadd" : Return AddressOf FceDefinitions.UnsortedAdd
            Case "import" : Return AddressOf FceDefinitions.Import
            Case "albumcover" : Return AddressOf FceDefinitions.AlbumCover

            Case "cmd" : Return AddressOf FceDefinitions.Cmd
            ' Like "playlistshuffle", this lambda drops the passed argument, because DeviceSync is
            ' called with none.
            Case "devicesync" : Return Sub(r) FceDefinitions.DeviceSync()
            Case "appoptions" : Return AddressOf FceDefinitions.AppOptions
            Case "server" : Return AddressOf FceDefinitions.Server
            Case "api" : Return AddressOf FceDefinitions.Api
            ' Abort is also called with no argument, so the value given to the returned delegate
            ' is discarded.
            Case "abort" : Return Sub(r) FceDefinitions.Abort()
        End Select
        ' This line is reached only when no Case matched, so callers must check for Nothing before
        ' invoking the result.
        Return Nothing
    End Function

End Class
