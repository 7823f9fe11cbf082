Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' The updater's jobs, each run as AutoUpdate.exe on a temporary install tree.
''' </summary>
Public Class UpdaterTests

    ''' <summary>
    ''' The install tree that every helper below builds under; xUnit makes a new instance of the
    ''' class for each test, so each test gets its own root.
    ''' </summary>
    Private ReadOnly root As String = NewTempDir()

    ''' <summary>
    ''' Copies every file of the built install's update folder into root\folder, overwriting any
    ''' already there, and returns the path of the AutoUpdate.exe copy. Running that copy from
    ''' inside the temporary tree is why the tests read all results under root.
    ''' </summary>
    Private Function Updater(ByVal folder As String) As String
        Dim dir As String = Path.Combine(root, folder)
        Directory.CreateDirectory(dir)
        For Each f As String In Directory.GetFiles(Path.Combine(InstallRoot, "update"))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)), True)
        Next
        Return Path.Combine(dir, "AutoUpdate.exe")
    End Function

    ''' <summary>
    ''' Puts a package at root\data\tmp\name.tmp. When asZip is true it is a zip of a staging folder
    ''' holding sub\file.txt with the given content. Otherwise it is a plain text file that is no
    ''' zip. A package named "plugins-izy" is the one the tests pair with the installed folder
    ''' plugins\izy.
    ''' </summary>
    Private Sub Component(ByVal name As String, ByVal content As String, ByVal asZip As Boolean)
        Dim staging As String = Path.Combine(root, "staging-" & name)
        Directory.CreateDirectory(Path.Combine(staging, "sub"))
        File.WriteAllText(Path.Combine(staging, "sub", "file.txt"), content)
        Directory.CreateDirectory(Path.Combine(root, "data", "tmp"))
        Dim tmp As String = Path.Combine(root, "data", "tmp", name & ".tmp")
        If asZip Then ZipFile.CreateFromDirectory(staging, tmp) Else File.WriteAllText(tmp, "no zip")
    End Sub

    ''' <summary>
    ''' Writes the component's current content as root\folder\sub\file.txt, the same layout the
    ''' packages unpack to.
    ''' </summary>
    Private Sub Installed(ByVal folder As String, ByVal content As String)
        Directory.CreateDirectory(Path.Combine(root, folder, "sub"))
        File.WriteAllText(Path.Combine(root, folder, "sub", "file.txt"), content)
    End Sub

    <Fact>
    Public Sub InstallReplacesComponentsAndKeepsBackups()
        Installed("skins", "old skin")
        Installed(Path.Combine("plugins", "izy"), "old plugin")
        Component("skins", "new skin", True)
        Component("plugins-izy", "new plugin", True)

        ' The tests treat each returned entry as a message the run showed, so an empty list means
        ' the install went through silently.
        Dim boxes As List(Of String) = RunWithDialogs(Updater("update"), "install", "izyPlayer")

        Assert.Empty(boxes)
        Assert.Equal("new skin", File.ReadAllText(Path.Combine(root, "skins", "sub", "file.txt")))
        Assert.Equal("new plugin", File.ReadAllText(Path.Combine(root, "plugins", "izy", "sub", "file.txt")))
        ' Backups go under data\backup by package name, so plugins\izy is kept as
        ' data\backup\plugins-izy.
        Assert.Equal("old skin", File.ReadAllText(Path.Combine(root, "data", "backup", "skins", "sub", "file.txt")))
        Assert.Equal("old plugin", File.ReadAllText(Path.Combine(root, "data", "backup", "plugins-izy", "sub", "file.txt")))
        ' No .tmp package is left after a good install.
        Assert.Empty(Directory.GetFiles(Path.Combine(root, "data", "tmp")))
    End Sub

    <Fact>
    Public Sub IzyupdateInstallsThenDeleteTmpRemovesUpdateTmp()
        ' The installed updater has to exist as well, since the run from update_tmp hands over to
        ' it; at the end the test checks that it survives while update_tmp goes.
        Updater("update")
        Installed("skins", "old skin")
        Component("skins", "new skin", True)

        Dim boxes As List(Of String) = RunWithDialogs(Updater("update_tmp"), "izyupdate", "izyPlayer")

        Assert.Empty(boxes)
        Assert.Equal("new skin", File.ReadAllText(Path.Combine(root, "skins", "sub", "file.txt")))
        ' update\AutoUpdate.exe delete-tmp waits 3 s, then removes update_tmp
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Polls every 0.5 s for up to 30 s, far beyond the helper's 3 s wait, so a slow machine
        ' does not fail the test.
        While Directory.Exists(Path.Combine(root, "update_tmp")) AndAlso watch.Elapsed.TotalSeconds < 30
            Thread.Sleep(500)
        End While
        Assert.False(Directory.Exists(Path.Combine(root, "update_tmp")))
        Assert.True(File.Exists(Path.Combine(root, "update", "AutoUpdate.exe")))
    End Sub

    <Fact>
    Public Sub BrokenPackageShowsErrorAndLeavesComponent()
        ' an earlier update's backup stays a backup
        Installed(Path.Combine("data", "backup", "skins"), "older skin")
        Installed("skins", "old skin")
        ' With asZip false the package is a text file, so unpacking it must fail.
        Component("skins", "new skin", False)

        Dim boxes As List(Of String) = RunWithDialogs(Updater("update"), "install", "izyPlayer")

        Assert.Single(boxes)
        Assert.Contains("Chyba při aktualizaci komponent.", boxes(0))
        Assert.Equal("old skin", File.ReadAllText(Path.Combine(root, "skins", "sub", "file.txt")))
        ' A failed install must not overwrite an earlier backup of the same component.
        Assert.Equal("older skin", File.ReadAllText(Path.Combine(root, "data", "backup", "skins", "sub", "file.txt")))
    End Sub

    <Fact>
    Public Sub LockedComponentFileShowsErrorAndRestoresComponents()
        Installed("skins", "old skin")
        Installed(Path.Combine("plugins", "izy"), "old plugin")
        Component("skins", "new skin", True)
        Component("plugins-izy", "new plugin", True)
        ' a file that can be neither moved nor replaced, as one in use on Windows
        Dim locked As String = Path.Combine(root, "skins", "sub", "file.txt")
        ' chattr +i makes the file immutable, so it can be neither moved nor replaced. The Finally
        ' block clears the flag even when the run throws; otherwise the file could not be read and
        ' compared afterwards, nor the temporary tree removed.
        Tool("chattr", "+i """ & locked & """")
        Dim boxes As List(Of String)
        Try
            boxes = RunWithDialogs(Updater("update"), "install", "(izyPlayer|AutoUpdate)")
        Finally
            Tool("chattr", "-i """ & locked & """")
        End Try

        ' Contains rather than Single, because more than one message may appear in this case.
        Assert.Contains(boxes, Function(b) b.Contains("Chyba při aktualizaci komponent."))
        Assert.Equal("old skin", File.ReadAllText(locked))
        ' The plugin was not locked yet is back at its old content too: a failure in one component
        ' rolls back the others.
        Assert.Equal("old plugin", File.ReadAllText(Path.Combine(root, "plugins", "izy", "sub", "file.txt")))
    End Sub

    <Fact>
    Public Sub NoArgumentEndsAtOnce()
        Installed("skins", "old skin")
        Component("skins", "new skin", True)

        ' The empty argument starts no job.
        Dim boxes As List(Of String) = RunWithDialogs(Updater("update"), "", "izyPlayer", 15)

        Assert.Empty(boxes)
        ' The package is still in data\tmp, so nothing was installed.
        Assert.True(File.Exists(Path.Combine(root, "data", "tmp", "skins.tmp")))
    End Sub

End Class
