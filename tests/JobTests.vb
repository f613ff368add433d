Imports System.IO
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

' One test a job of the installer (NOTES.md), through the real Form1 on the stand-ins of stubs/,
' then the error paths that the jobs rest on.
Public Class JobTests

    <Fact>
    Public Sub StartOpensTheWindowAndClearsLeftOverTemp()
        Using world As New World()
            ' A leftover temp tree is planted before opening so the test can watch the start-up
            ' sweep remove Minecraft_jar together with its nested net folder.
            Directory.CreateDirectory(Path.Combine(world.Minecraft, "bin/backups/temp/Minecraft_jar/net"))
            world.Open()
            ' Both conditions are polled in one wait because the test needs them to hold at the
            ' same time.
            World.WaitFor(Function() world.Form.Visible AndAlso Not Directory.Exists(Path.Combine(world.Minecraft, "bin/backups/temp/Minecraft_jar")))
            Assert.Equal("Little Blocks Mod Installer", world.Form.Text)
            ' The control named Restore is the TabControl itself, so its pages are compared in
            ' order against the three tab titles.
            Assert.Equal({"Install", "Restore", "Options"}, CType(world.Find("Restore"), TabControl).TabPages.Cast(Of TabPage)().Select(Function(page) page.Text))
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutMinecraftJarSaysSoAndCloses()
        Using world As New World()
            ' Removing the jar that World copied into .minecraft is what drives the installer to
            ' the not-found message.
            File.Delete(Path.Combine(world.Minecraft, "bin/minecraft.jar"))
            world.Open()
            world.Answer("Minecraft.jar file could not be found! Please run minecraft, log in and then use the installer.", "OK")
            ' After OK the form is expected to dispose itself, so the wait is on IsDisposed rather
            ' than on visibility.
            World.WaitFor(Function() world.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub ModInfoComesFromTheSiteAndDropsAModOfAnotherVersion()
        Using world As New World()
            world.CacheMod()
            ' CacheMod writes 1.0, and overwriting it afterwards with 0.9 makes the cached mod
            ' older than the site's version.
            File.WriteAllText(world.ModZip & ".txt", "0.9")
            world.Open()
            World.WaitFor(Function() world.Find("Button1").Enabled)
            Assert.Equal("LittleBlocks 1.0 for Minecraft 1.3.2", world.Find("Label4").Text)
            ' The zip is gone while the .txt now reads 1.0, so the version file is rewritten even
            ' though the zip is not fetched again at start-up.
            Assert.False(File.Exists(world.ModZip))
            Assert.Equal("1.0", File.ReadAllText(world.ModZip & ".txt"))
        End Using
    End Sub

    <Fact>
    Public Sub SiteDownSaysSoUnlessTheModIsCached()
        ' Two worlds in turn. With nothing cached, the test expects the error text and a disabled
        ' Install button. The second world shows that a cached mod alone is enough to enable it.
        Using world As New World(siteUp:=False)
            world.Open()
            World.WaitFor(Function() world.Find("Label2").Text = "can't connect to download site")
            Assert.False(world.Find("Button1").Enabled)
        End Using
        Using world As New World(siteUp:=False)
            world.CacheMod()
            world.Open()
            World.WaitFor(Function() world.Find("Button1").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateNoticeAnsweredYesDropsTheCachedMod()
        Using world As New World()
            ' The site's version file is rewritten with a first field of v2, and the test expects
            ' that to raise the update notice.
            File.WriteAllText(Path.Combine(world.Site, "mods/1.3.2/LittleBlocks1.3.2.txt"), "v2 http://evvofen.example/littleblocks/ 1.0 forge-1.3.2.zip")
            world.CacheMod()
            world.Open()
            world.Answer("There is an updated installer for this mod!" & vbNewLine & "Would you like to visit installer page for download?", "Yes")
            ' Answering Yes must lead to the cached zip being deleted.
            World.WaitFor(Function() Not File.Exists(world.ModZip))
        End Using
    End Sub

    <Fact>
    Public Sub InstallWithoutBackupPutsTheModIntoTheJarAndMinecraft()
        Using world As New World()
            ' ClickInstall opens the window and waits for the site before clicking. Answer blocks
            ' until each box appears, so these calls must follow the order of the installer's
            ' prompts.
            world.ClickInstall()
            world.Answer("Backup Minecraft before installing?", "No")
            world.Answer("LittleBlocks Mod Installed", "OK")
            World.WaitFor(Function() Not world.Find("ProgressBar1").Visible)
            ' The SharpZipLib in the working folder must be byte-identical to the copy World put
            ' on the site under requisites/vital.
            Assert.Equal(File.ReadAllBytes(GetType(FastZip).Assembly.Location), File.ReadAllBytes(Path.Combine(world.WorkDir, "ICSharpCode.SharpZipLib.dll")))
            Dim jar As Dictionary(Of String, String) = World.Unzip(Path.Combine(world.Minecraft, "bin/minecraft.jar"))
            ' The ordinal sort keeps the expected list independent of culture. This listing has no
            ' META-INF entries, while the failed-download test checks that META-INF/MANIFEST.MF
            ' survives an aborted install.
            Assert.Equal({"LittleBlocks.class", "a.class", "aux.class", "fmlversion.properties", "forge/ForgeHooks.class", "net/b.class"}, jar.Keys.OrderBy(Function(name) name, StringComparer.Ordinal))
            ' aux.class is checked by content as well as by name, so a same-named entry with other
            ' bytes fails the test.
            Assert.Equal("stand-in aux3" & vbLf, jar("aux.class"))
            Assert.True(File.Exists(world.ModZip))
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "mods/LittleBlocks.jar")))
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "resources/littleblocks/blocks.png")))
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "littleblocks.txt")))
            ' The temp folder must still exist but hold nothing.
            Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(world.Minecraft, "bin/backups/temp")))
        End Using
    End Sub

    <Fact>
    Public Sub InstallWithoutForgeInTheVersionFileInstallsTheModAlone()
        Using world As New World()
            ' A version line with only three fields names no Forge zip, and the mod's class must
            ' still reach the jar.
            File.WriteAllText(Path.Combine(world.Site, "mods/1.3.2/LittleBlocks1.3.2.txt"), "v1 http://evvofen.example/littleblocks/ 1.0")
            world.ClickInstall()
            world.Answer("Backup Minecraft before installing?", "No")
            world.Answer("LittleBlocks Mod Installed", "OK")
            Assert.Contains("LittleBlocks.class", World.Unzip(Path.Combine(world.Minecraft, "bin/minecraft.jar")).Keys)
        End Using
    End Sub

    <Fact>
    Public Sub InstallWithBackupZipsMinecraftFirst()
        Using world As New World()
            world.ClickInstall()
            world.Answer("Backup Minecraft before installing?", "Yes")
            world.Answer("Depending on how many world saves you have", "OK")
            ' Each prompt must be answered in turn, or the next Answer never finds its box.
            world.Answer("A backup of your Minecraft has been created." & vbNewLine & vbNewLine & "It can be found by going to C:\Minecraft_Backup", "OK")
            world.Answer("LittleBlocks Mod Installed", "OK")
            World.WaitFor(Function() Not world.Find("ProgressBar1").Visible)
            ' Single fails unless exactly one backup was written. The installer's
            ' C:/Minecraft_Backup path resolves to the folder of that name under the working
            ' folder.
            Dim backup As String = Directory.GetFiles(world.Backups).Single()
            ' The name must be two digits, dash, two digits, dash, four digits, @, three or four
            ' digits, then the fixed suffix.
            Assert.Matches("/\d\d-\d\d-\d{4}@\d{3,4} \(Before Installing LittleBlocks\)\.zip$", backup)
            Dim saved As Dictionary(Of String, String) = World.Unzip(backup)
            ' Assert.Subset checks that all four listed paths are in the backup. Other entries may
            ' also be present.
            Assert.Subset(New HashSet(Of String)(saved.Keys), New HashSet(Of String)({"saves/World1/level.dat", "config/OtherMod.cfg", "mods/OtherMod.zip", "bin/minecraft.jar"}))
            ' The backup must skip .tga files. It must also be taken before the mod is written, so
            ' it holds no LittleBlocks.jar.
            Assert.DoesNotContain(saved.Keys, Function(name) name.EndsWith(".tga"))
            Assert.False(saved.ContainsKey("mods/LittleBlocks.jar"))
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "mods/LittleBlocks.jar")))
        End Using
    End Sub

    <Fact>
    Public Sub BackupFailingSaysWhyAndLetsTheWindowClose()
        Using world As New World()
            ' Replacing the backup folder with a plain file of the same name makes the backup fail
            ' with the path error answered below.
            Directory.Delete(world.Backups)
            File.WriteAllText(world.Backups, "")
            world.ClickInstall()
            world.Answer("Backup Minecraft before installing?", "Yes")
            world.Answer("Depending on how many world saves you have", "OK")
            world.Answer("Could not find a part of the path", "OK")
            ' Once Label2 hides, a close request must succeed. Disposal proves this, and Close is
            ' posted to the form's thread.
            World.WaitFor(Function() Not world.Find("Label2").Visible)
            world.Form.BeginInvoke(New MethodInvoker(AddressOf world.Form.Close))
            World.WaitFor(Function() world.Form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub InstallFailingToDownloadRemovesTheCachedDownloads()
        Using world As New World()
            ' Deleting the Forge zip from the site makes its download answer 404, the message
            ' handled below.
            File.Delete(Path.Combine(world.Site, "requisites/1.3.2/forge-1.3.2.zip"))
            world.CacheMod()
            world.ClickInstall()
            world.Answer("Backup Minecraft before installing?", "No")
            world.Answer("The remote server returned an error: (404) Not Found.", "OK")
            ' The failure must remove both cached mod files and Forge, and the jar must keep its
            ' META-INF manifest.
            Assert.False(File.Exists(world.ModZip))
            Assert.False(File.Exists(world.ModZip & ".txt"))
            Assert.False(File.Exists(world.Forge))
            Assert.Contains("META-INF/MANIFEST.MF", World.Unzip(Path.Combine(world.Minecraft, "bin/minecraft.jar")).Keys)
        End Using
    End Sub

    <Fact>
    Public Sub RestoreClearsModsAndUnpacksTheBackup()
        Using world As New World()
            Dim backup As String = Path.Combine(world.Backups, "old.zip")
            ' The backup is zipped from the current .minecraft. A mod is then added and a save
            ' deleted, so the restore must both remove and bring back files.
            Call New FastZip().CreateZip(backup, world.Minecraft, True, "")
            File.WriteAllText(Path.Combine(world.Minecraft, "mods/New.jar"), "new")
            File.Delete(Path.Combine(world.Minecraft, "saves/World1/level.dat"))
            world.Open()
            world.Type("TextBox1", backup)
            world.Click("Button2")
            world.Answer("Are you sure you wish to restore to earlier backup?", "Yes")
            world.Answer("Your backup has been restored.", "OK")
            ' Only OtherMod.zip may remain, since New.jar was added after the backup.
            Assert.Equal({"OtherMod.zip"}, Directory.GetFiles(Path.Combine(world.Minecraft, "mods")).Select(Function(file) Path.GetFileName(file)))
            ' The save deleted after the backup must be back.
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "saves/World1/level.dat")))
        End Using
    End Sub

    <Fact>
    Public Sub RestoreWithoutABackupOrAnsweredNoOrOfAMissingFileKeepsTheMods()
        ' Three cases run on one window: no path typed, the question answered No, and a path to a
        ' file that was never made. After all of them mods/OtherMod.zip must still be there.
        Using world As New World()
            world.Open()
            world.Click("Button2")
            world.Answer("Are you sure you wish to restore to earlier backup?", "Yes")
            world.Answer("Please select a backup before trying to restore.", "OK")
            world.Type("TextBox1", Path.Combine(world.Backups, "old.zip"))
            world.Click("Button2")
            world.Answer("Are you sure you wish to restore to earlier backup?", "No")
            world.Answer("Restore Aborted.", "OK")
            world.Click("Button2")
            world.Answer("Are you sure you wish to restore to earlier backup?", "Yes")
            world.Answer("Could not find file", "OK")
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "mods/OtherMod.zip")))
        End Using
    End Sub

    <Fact>
    Public Sub ResetInstallerDropsTheCacheFetchesSharpZipLibAndRestarts()
        Using world As New World()
            world.CacheMod()
            Directory.CreateDirectory(Path.GetDirectoryName(world.Forge))
            File.WriteAllText(world.Forge, "forge")
            ' The installer runs as its own mono process, since a restart cannot be watched inside
            ' the test process. It gets the world's config folder and proxy through its
            ' environment.
            Dim exe As String = Path.GetFullPath(Path.Combine(World.Stubs, "../src/bin/Debug/net48/LittleBlocksModInstaller.exe"))
            Dim start As New ProcessStartInfo("mono", exe) With {.WorkingDirectory = world.WorkDir, .UseShellExecute = False}
            start.EnvironmentVariables("XDG_CONFIG_HOME") = world.AppData
            start.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & world.Port
            Try
                Using installer As Process = Process.Start(start)
                    ' Each search --sync blocks until a window of exactly that title exists. In
                    ' chained commands, %1 names the first match.
                    Dim window As String = Xdotool("search --sync --name ""^Little Blocks Mod Installer$""")
                    Xdotool("mousemove --window " & window & " 127 9 click 1")
                    Xdotool("search --sync --name ""^LittleBlocks 1.0 for Minecraft 1.3.2$""")
                    Xdotool("search --sync --name ""^Reset Installer$"" mousemove --window %1 5 5 click 1")
                    Xdotool("search --sync --name ""^OK$"" mousemove --window %1 5 5 click 1")
                    ' The first process must exit within 60 seconds. The same title then appearing
                    ' again is the restart.
                    Assert.True(installer.WaitForExit(60000))
                End Using
                Xdotool("search --sync --name ""^Little Blocks Mod Installer$""")
            Finally
                ' pkill by exe path ends the restarted installer, which the test holds no Process
                ' for.
                Process.Start("pkill", "-f " & exe).WaitForExit()
            End Try
            ' After the restart the cached mod and Forge must be gone, and SharpZipLib must be
            ' present again, byte for byte.
            Assert.False(File.Exists(world.ModZip))
            Assert.False(File.Exists(world.Forge))
            Assert.Equal(File.ReadAllBytes(GetType(FastZip).Assembly.Location), File.ReadAllBytes(Path.Combine(world.WorkDir, "ICSharpCode.SharpZipLib.dll")))
        End Using
    End Sub

    <Theory>
    <InlineData("Button7", "Clear all mods in the mods folder?", "Mods Folder Cleared", "mods")>
    <InlineData("Button8", "Clear all config files in the config folder?", "Config Folder Cleared", "config")>
    Public Sub ClearModsAndClearConfigEmptyTheirFolder(ByVal button As String, ByVal question As String, ByVal done As String, ByVal folder As String)
        Using world As New World()
            world.Open()
            world.Click(button)
            world.Answer(question, "Yes")
            world.Answer(done, "OK")
            ' GetFileSystemEntries lists folders as well as files, so empty means neither is left.
            Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(world.Minecraft, folder)))
        End Using
    End Sub

    <Fact>
    Public Sub ClearingAnsweredNoKeepsModsAndConfig()
        Using world As New World()
            world.Open()
            ' Each question answered No must leave its folder's files in place.
            world.Click("Button7")
            world.Answer("Clear all mods in the mods folder?", "No")
            world.Click("Button8")
            world.Answer("Clear all config files in the config folder?", "No")
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "mods/OtherMod.zip")))
            Assert.True(File.Exists(Path.Combine(world.Minecraft, "config/OtherMod.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWhileInstallingAsksToWaitAndKeepsTheWindow()
        Using world As New World()
            ' ClickInstall must come first so the window and install are underway before the lock
            ' is taken.
            world.ClickInstall()
            'the installer's thread waits on its lock "runner2" while the window is closed
            Assert.True(Threading.Monitor.TryEnter("runner2", 60000))
            Try
                world.Answer("Backup Minecraft before installing?", "No")
                ' Close is posted to the form's thread. The wait notice must then appear and the
                ' window stay visible.
                world.Form.BeginInvoke(New MethodInvoker(AddressOf world.Form.Close))
                world.Answer("Please wait until installation finishes.", "OK")
                Assert.True(world.Form.Visible)
            Finally
                ' Releasing the lock lets the install finish, which the final answer and the
                ' hidden progress bar confirm.
                Threading.Monitor.Exit("runner2")
            End Try
            world.Answer("LittleBlocks Mod Installed", "OK")
            World.WaitFor(Function() Not world.Find("ProgressBar1").Visible)
        End Using
    End Sub

    Private Shared Function Xdotool(ByVal args As String) As String
        ' timeout caps each call at 60 seconds, so a search that never matches fails on a non-zero
        ' exit code instead of hanging. For searches, the trimmed output is a window id.
        Dim start As New ProcessStartInfo("timeout", "60 xdotool " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using run As Process = Process.Start(start)
            Dim output As String = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Assert.Equal(0, run.ExitCode)
            Return output.Trim()
        End Using
    End Function

End Class
