' Builds the options window: on load it reads settings from Media.local into the controls, fills
' the storage list from the storage table and sums song sizes per source. Handlers write each
' change back to Media.local. storage_data keeps the loaded storage rows in the same order as
' listStorageSylaza's items, so a list index also picks the matching row. The initiated flag stays
' False until loading ends, so the storage-limit handler does not save the value that Load itself
' puts into the control.
Imports System.Threading
Imports System.Data.SQLite
Imports System.Xml.Linq

Public Class OptionsWindow
    Private storage_Sylaza_DB As String
    Private storage_Sylaza_selIndex As Integer
    Private storage_limit As Integer
    Private storage_data As XElement
    ''' <summary>
    ''' Becomes True only as the last step of Load. Setting storage_limit_size.Value while loading
    ''' fires its ValueChanged handler, and that handler saves nothing until this is True.
    ''' </summary>
    Private initiated As Boolean = False

    Private Sub OptionsWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Call LoadStorages()
        storage_limit = Media.local("storage-limit")
        storage_limit_size.Value = storage_limit
        Call DatabasesCount()

        ' Setting SelectedIndex fires ComboBox1_SelectedIndexChanged, which has no initiated
        ' guard, so the loaded mode is written straight back to Media.local. Setting
        ' CheckBox2.Checked below does the same when the value changes.
        ComboBox1.SelectedIndex = MinimizationMode

        CheckBox2.Checked = Media.local("player-autoplay") = "1"

        LabelVersion.Text = "v" & AppVersion
        initiated = True
    End Sub

    Private Sub LoadStorages()
        Dim xStorages As XName
        Dim xStorage As XElement
        Dim xStorage_path, xStorage_id As XName

        xStorages = XNamespace.Get("").GetName("storage")
        xStorage_id = XNamespace.Get("").GetName("id")
        xStorage_path = XNamespace.Get("").GetName("path")

        listStorageSylaza.Items.Clear()

        ' The XElement built here is a per-row template with %id% and %path% markers. The loop
        ' below reads storage_data as one child element per row, each with id and path children.
        xStorage = New XElement(xStorages)
        xStorage.Add(New XElement(xStorage_id, "%id%"))
        xStorage.Add(New XElement(xStorage_path, "%path%"))
        storage_data = SQLtoXML(Nothing, "SELECT id, path FROM storage WHERE id>0", xStorage.ToString, True, "data")

        ' This must be set before the loop. Setting SelectedIndex there fires
        ' listStorageSylaza_SelectedIndexChanged, which then finds the same id and skips the
        ' prompt.
        storage_Sylaza_DB = Media.local("sylaza-storage-id")

        ' Items are added in storage_data order, so item N always matches element N. The selection
        ' handler and Button5_Click depend on this.
        For Each xStorage In storage_data.Elements
            listStorageSylaza.Items.Add(NicePath(xStorage.Elements(xStorage_path).Value))
            If storage_Sylaza_DB = xStorage.Elements(xStorage_id).Value Then
                listStorageSylaza.SelectedIndex = listStorageSylaza.Items.Count - 1
                storage_Sylaza_selIndex = listStorageSylaza.SelectedIndex
            End If
        Next xStorage
    End Sub

    Private Sub DatabasesCount()
        Dim xDatabases As XElement
        Dim xDatabase As XElement
        Dim xStorageId, xTotalSizeId, xStorage As XName

        xStorage = XNamespace.Get("").GetName("storage")
        xStorageId = XNamespace.Get("").GetName("id")
        xTotalSizeId = XNamespace.Get("").GetName("size")

        ListBox1.Items.Clear()

        Dim totalsize As Long = 0
        Dim dbTypes As New Dictionary(Of String, String)
        dbTypes.Add("1-", "i-legálně.cz")
        dbTypes.Add("2-", "Vlastní databáze")
        dbTypes.Add("5-", "Bandzone.cz")
        xDatabase = New XElement(xStorage)
        xDatabase.Add(New XElement(xStorageId, "%dbid%"))
        xDatabase.Add(New XElement(xTotalSizeId, "%totalsize%"))

        ' The query groups songs by the first two characters of their id, such as "1-", and those
        ' characters are looked up in dbTypes. Each prefix the query returns must be a key there,
        ' or the lookup throws.
        xDatabases = SQLtoXML(Nothing, "SELECT SUBSTR(id,1,2) as dbid, SUM(fsize) AS totalsize FROM song WHERE status='1' GROUP BY dbid", xDatabase.ToString, True, "data")
        For Each xDatabase In xDatabases.Elements
            ' SUM yields no value for a group with no sizes, so the empty text becomes "0" before
            ' CLng reads it.
            If xDatabase.Elements(xTotalSizeId).Value = "" Then xDatabase.Elements(xTotalSizeId).Value = "0"
            ' Each size is multiplied by 1024 only for display. The running total keeps the
            ' unscaled value and is scaled once at the end, so sizes 2048 and 1024 give a total of
            ' 3072, shown as 3072*1024.
            ListBox1.Items.Add(dbTypes(xDatabase.Elements(xStorageId).Value) & vbTab & FileSize2String(CLng(xDatabase.Elements(xTotalSizeId).Value) * 1024))
            totalsize = totalsize + CLng(xDatabase.Elements(xTotalSizeId).Value)
        Next
        Label3.Text = "Celkem: " & FileSize2String(totalsize * 1024)
    End Sub

    Private Function NicePath(ByVal path As String) As String
        Try
            Dim startPath = path.Split("\")
            ' Paths over 50 characters keep their first 34 characters, then the third-last and
            ' second-last backslash segments. For a path ending in "\", the last segment is empty,
            ' so the two folders before it are shown. A path with fewer than three segments makes
            ' the index negative; the Catch then returns the path unchanged.
            If path.Length > 50 Then
                Return path.Substring(0, 34) & "... \" & startPath(startPath.Count - 3) & "\" & startPath(startPath.Count - 2)
            Else
                Return path
            End If
        Catch ex As Exception
            Return path
        End Try
    End Function

    Private Sub listStorageSylaza_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listStorageSylaza.SelectedIndexChanged
        Dim newId As Integer
        Dim xID As XName
        xID = XNamespace.Get("").GetName("id")
        Try
            ' The id text is converted to Integer. The Catch handles a selected index outside
            ' storage_data and an id that is not numeric.
            newId = storage_data.Elements.ElementAt(listStorageSylaza.SelectedIndex).Elements(xID).Value
            If storage_Sylaza_DB <> newId Then
                Select Case MsgBox("Opravdu si přejete změnit adresář pro ukládání hudby?", MsgBoxStyle.OkCancel)
                    Case MsgBoxResult.Ok
                        ' Only the setting is saved here. The running application keeps its
                        ' current folder until restart, as the message says.
                        If newId > 0 Then
                            storage_Sylaza_DB = newId
                            Media.local("sylaza-storage-id") = newId
                            storage_Sylaza_selIndex = listStorageSylaza.SelectedIndex
                            MsgBox("Změna nastavení se projeví až po restartu aplikace.", MsgBoxStyle.Information)
                        End If
                    Case MsgBoxResult.Cancel
                        ' Restoring the old index fires this handler again, but the id then
                        ' matches storage_Sylaza_DB, so no second prompt appears.
                        listStorageSylaza.SelectedIndex = storage_Sylaza_selIndex
                End Select
            End If
        Catch ex As Exception
            MsgBox("Nastavení se nepodařilo provést.", MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub storage_limit_size_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles storage_limit_size.ValueChanged
        ' The label updates even during loading. The value is in MiB and is shown in GiB rounded
        ' to one decimal, so 3000 gives 2.9.
        l_storage_size.Text = "MiB = " & Math.Round(storage_limit_size.Value / 1024, 1) & " GiB"
        If initiated = False Then Exit Sub
        If storage_limit_size.Value <> storage_limit Then
            storage_limit = storage_limit_size.Value
            Media.local("storage-limit") = storage_limit
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Button2.Enabled = False
        Media.local.AutoReleaseDatabase()
        Call DatabasesCount()
        Button2.Enabled = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'add new storage
        Dim newThread As New Thread(AddressOf _AddStorage)
        ' The directory dialog runs on its own STA thread. Join blocks the window until the dialog
        ' closes, so LoadStorages then sees any new row.
        newThread.SetApartmentState(Threading.ApartmentState.STA)
        newThread.Start()
        newThread.Join()
        Call LoadStorages()
    End Sub

    Private Sub _AddStorage()
        Dim path As String
        Dim db As SQLiteConnection = Nothing
        path = DialogSelectDirectory("Zadejte umístění adresáře, který chcete přidat jako nové uložiště:", Environment.GetFolderPath(Environment.SpecialFolder.MyMusic))
        If path <> "" Then
            ' The duplicate check compares paths in lower case. Single quotes are doubled to keep
            ' the SQL literal valid. The insert runs only when the lookup returns id "0", which
            ' the code treats as no existing row.
            If SQLoneRow(db, "SELECT id FROM storage WHERE lower(path)='" & path.ToLower.Replace("'", "''") & "'", True)("id") = "0" Then
                db = Nothing
                SQLexecute(db, "INSERT INTO storage (path) VALUES ('" & path.Replace("'", "''") & "');", True)
            End If
        Else
            ' An empty result from the dialog, including a cancel, ends up here.
            MsgBox("Zadaný adresář neexistuje.", MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub r_miniPlayer1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles r_miniPlayer1.CheckedChanged
    End Sub

    Private Sub r_miniPlayer2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles r_miniPlayer2.CheckedChanged
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Button3.Enabled = False
        Call CacheDelete()
        Button3.Enabled = True
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Registers .mp3 files to open with the currently running executable.
        Call CreateFileAssociation(".mp3", "izyPlayer", "Music file", Application.ExecutablePath)
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim xPath As XName
        xPath = XNamespace.Get("").GetName("path")
        ' With no storage selected there is nothing to open. Otherwise Explorer opens the path of
        ' the row at the same index.
        If listStorageSylaza.SelectedIndex < 0 Then Exit Sub
        Process.Start("explorer.exe", storage_data.Elements.ElementAt(listStorageSylaza.SelectedIndex).Elements(xPath).Value)
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Try
            ' A missing or unlaunchable file raises an exception, and its message is shown.
            Shell(Application.StartupPath & "\DRMupgrade.exe", AppWinStyle.NormalFocus)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        MinimizationMode = ComboBox1.SelectedIndex
        ' The mode is stored as an integer, which Load later puts back into
        ' ComboBox1.SelectedIndex.
        Media.local("local-miniplayer-openmode") = CInt(MinimizationMode)
    End Sub

    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        ' Stored as "1" or "0" because Load only checks for "1".
        Media.local("player-autoplay") = IIf(CheckBox2.Checked = True, "1", "0")
    End Sub
End Class
