Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' The hand-off to the updater, run as a user runs the player: TalviLix.exe on a copy of the install
''' tree, against a second stand-in (port 3129) whose data file announces a newer component.
''' </summary>
Public Class UpdateHandOffTests

    Private Shared Sub CopyTree(ByVal source As String, ByVal target As String)
        ' Directories are created before files so that every copied file has a folder to land in.
        For Each dir As String In Directory.GetDirectories(source, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(dir.Replace(source, target))
        Next
        ' GetDirectories does not return the root itself, so a source with no subfolders still
        ' needs its target created here.
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            File.Copy(f, f.Replace(source, target), True)
        Next
    End Sub

    <Fact>
    Public Sub NewerComponentIsDownloadedAndInstalledOnExit()
        ' Only program, update and skins are copied, so the updater writes into this private tree
        ' and InstallRoot stays as it was.
        Dim root As String = NewTempDir()
        For Each part As String In {"program", "update", "skins"}
            CopyTree(Path.Combine(InstallRoot, part), Path.Combine(root, part))
        Next
        ' The component is downloaded into data/tmp. The test later waits on skins-izy.tmp in that
        ' folder.
        Directory.CreateDirectory(Path.Combine(root, "data", "tmp"))
        MakeInstalledDatabase()

        Dim servers As String = Path.Combine(InstallRoot, "..", "stubs", "Servers")
        Dim data As String = Path.Combine(root, "catalogue.xml")
        ' The empty components element is swapped for one component at version 18 whose
        ' version.txt holds "18". The check after exit reads that same value back.
        File.WriteAllText(data, File.ReadAllText(Path.Combine(servers, "catalogue.xml")).Replace("<components />", "<components><component name=""skins-izy"" version=""18""><file name=""version.txt"">18</file></component></components>"))
        ' The server gets the servers folder, the edited data file and port 3129. It runs without
        ' the shell so the Finally block can kill it.
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(servers, "bin", "Debug", "net48", "Servers.exe") & """ """ & servers & """ """ & data & """ 3129") With {.UseShellExecute = False})
        Try
            Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(root, "program", "TalviLix.exe") & """") With {.UseShellExecute = False}
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            ' A fresh HOME keeps the player from picking up state left by other runs.
            psi.EnvironmentVariables("HOME") = NewTempDir()
            ' The proxy routes the player's HTTP requests to the local server on port 3129.
            psi.EnvironmentVariables("http_proxy") = "http://127.0.0.1:3129"
            ' Windows already open under this title are recorded, so CloseWindow closes only the
            ' window this player opens.
            Dim already As String() = Windows("izyPlayer \(beta\)")
            Using player As Process = Process.Start(psi)
                Assert.True(WaitUntil(Function() File.Exists(Path.Combine(root, "data", "tmp", "skins-izy.tmp")), 60), "component downloaded")
                ' Closing the main window lets the player exit, which starts the hand-off to the
                ' updater.
                Assert.True(WaitUntil(Function() CloseWindow("izyPlayer \(beta\)", already), 60), "main window")
                Assert.True(player.WaitForExit(30000), "player exits")
            End Using

            ' update_tmp\AutoUpdate.exe izyupdate waits 5 s, installs, then update\AutoUpdate.exe delete-tmp
            Assert.True(WaitUntil(Function() File.Exists(Path.Combine(root, "skins", "izy", "version.txt")), 40), "component installed")
            Assert.Equal("18", File.ReadAllText(Path.Combine(root, "skins", "izy", "version.txt")))
            ' The component's previous layout.html must be backed up under data/backup/skins-izy
            ' before the new files replace it.
            Assert.True(File.Exists(Path.Combine(root, "data", "backup", "skins-izy", "layout.html")))
            ' The update_tmp folder disappearing marks the end of the hand-off.
            Assert.True(WaitUntil(Function() Not Directory.Exists(Path.Combine(root, "update_tmp")), 30), "update_tmp removed")
        Finally
            ' The server is killed in Finally so port 3129 is freed even when an assertion fails.
            server.Kill()
        End Try
    End Sub

End Class
