Imports System.Threading
Imports System.Threading.Thread
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net
Imports System
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft
Imports System.Linq

''' <summary>
''' Installs a mod into the game's jar and folders from a Windows Forms window, and also offers
''' backup, restore and folder-clearing tools. On load, a BackgroundWorker fetches a version text.
''' Timer1_Tick splits that text into tokens to learn the mod version, an optional prerequisite
''' archive name and whether a newer installer exists, and it keeps the cached mod archive in step
''' with that version. The install button first makes sure the zip library DLL is present.
''' InstallMod then either runs backup on a thread, which hands back to callInstaller on the UI
''' thread, or calls callInstaller directly; callInstaller starts Installer on another thread.
''' Installer downloads whatever is missing, unpacks minecraft.jar and the archives into temp
''' folders, merges their files, repacks and replaces the jar, and deletes the temp folders, while
''' the worker threads touch controls only through Invoke and the threadwork flag guards closing.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Every path field below is built from this roaming application data folder; field
    ''' initializers run in declaration order, so it must stay declared first.
    ''' </summary>
    Dim appdata As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

    'set the folder locations
    Dim jarPath As String = appdata & "\.minecraft\bin\minecraft.jar"
    ''' <summary>
    ''' minecraft.jar is unpacked into this folder, edited there and repacked from it; tempclear
    ''' deletes it.
    ''' </summary>
    Dim savePath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\"
    ''' <summary>
    ''' The rebuilt jar is written here and only then copied over jarPath, so a failure while
    ''' zipping leaves the live jar unchanged.
    ''' </summary>
    Dim jarNewPath As String = appdata + "\.minecraft\bin\backups\temp\minecraft.jar"
    ''' <summary>
    ''' The jar's META-INF folder once unpacked; Installer deletes it before repacking.
    ''' </summary>
    Dim Metainf As String = appdata & "\.minecraft\bin\backups\temp\Minecraft_jar\META-INF"

    'set the mods source and destination
    Dim modPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\"
    ''' <summary>
    ''' Subfolders of the unpacked mod archive. class is merged into the unpacked jar; mods,
    ''' resources and minecraft go to the matching places under .minecraft. A subfolder the archive
    ''' lacks simply skips its merge step.
    ''' </summary>
    Dim classPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\class\"
    Dim modsPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\mods\"
    Dim resPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\resources\"
    Dim minecraftPath As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_mod\minecraft\"

    'set the minecraft jar and res/mod
    Dim class1Path As String = appdata + "\.minecraft\bin\backups\temp\Minecraft_jar\"
    ''' <summary>
    ''' Live targets of the merge. class1Path above is the same folder as savePath, so class files
    ''' from the mod land at the root of the rebuilt jar.
    ''' </summary>
    Dim res1Path As String = appdata + "\.minecraft\resources\"
    Dim mods1Path As String = appdata & "\.minecraft\mods\"
    ''' <summary>
    ''' Root of the game folder: backup zips all of it, restore extracts over it, and the archive's
    ''' minecraft subfolder is merged into it.
    ''' </summary>
    Dim minecraft1Path As String = appdata + "\.minecraft\"
    Dim configPath As String = appdata + "\.minecraft\config\"

    'Threading Backups
    Dim minecraftBackup As String = "C:\Minecraft_Backup"
    ''' <summary>
    ''' True while backup or Installer runs. Form1_FormClosing reads it to keep the window open.
    ''' </summary>
    Dim threadwork As Boolean

    'set temp web version array
    Dim version_parts As String()

    'set a variant of strings for the version info (set in background worker)
    'Get Project Info
    Dim version_info As String
    ''' <summary>
    ''' The installed value is read from the ".txt" file beside the cached archive; the new value is
    ''' the third token of the fetched version text. When they differ, Timer1_Tick discards the
    ''' cached archive.
    ''' </summary>
    Dim modVersion_Installed As String
    Dim modVersion_new As String
    Dim webpage As String = "http://evvofen.example/littleblocks/"
    Dim modIs As String = "LittleBlocks"
    ''' <summary>
    ''' Version text read by the background worker; Timer1_Tick expects tokens separated by
    ''' whitespace.
    ''' </summary>
    Dim aboutdownload As String = "http://www.draledor.example/mods/1.3.2/LittleBlocks1.3.2.txt"
    Dim mod_download As String = "http://www.draledor.example/mods/1.3.2/LittleBlocks1.3.2.zip"
    ''' <summary>
    ''' Cached mod archive, reused across runs. modtemp &amp; ".txt" holds the mod version this
    ''' archive was fetched for.
    ''' </summary>
    Dim modtemp As String = appdata & "\brivanor\mod_temp\LittleBlocks1.3.2.zip"

    ''' <summary>
    ''' Compared with the first token of the version text; any other value triggers the update
    ''' prompt.
    ''' </summary>
    Dim version As String = "v1"
    Dim msgboxname As String = modIs & " Mod Installed"
    Dim minecraftversion As String = " for Minecraft 1.3.2"
    ''' <summary>
    ''' Appended in parentheses to every backup zip name.
    ''' </summary>
    Dim backupname As String = "Before Installing " & modIs

    'Forge
    Dim forgetouse As String = appdata & "\brivanor\mod_prerequisites\"
    ''' <summary>
    ''' Prerequisite archive file name, taken from the optional fourth token. While it is Nothing,
    ''' Installer skips downloading it and finds no local file to extract.
    ''' </summary>
    Dim forgeversion As String
    ''' <summary>
    ''' forgeversion is appended to this base for the download and to forgetouse for the local copy.
    ''' </summary>
    Dim forgetodownload As String = "http://www.draledor.example/requisites/1.3.2/"

    ''' <summary>
    ''' Local class file that AuxFixAdd writes into the jar under the entry name aux.class; it is
    ''' deleted when that write fails, so the next install fetches it again.
    ''' </summary>
    Dim auxpath As String = appdata & "\brivanor\mod_prerequisites\AuxFix\aux3.class"

    ''' <summary>
    ''' Each download makes a new instance and stores it here.
    ''' </summary>
    Private WithEvents _Downloader As WebFileDownloader

    'SHA-256 of the ICSharpCode.SharpZipLib.dll (1.4.2) that the installer is built with
    Dim sharpziplibHash As String = "cb9c05b5a1e1db26ff43490ee26f2e02abae3f321d2dd5ddd43a68da48eab83d"


    ''' <summary>
    ''' With an install running, OK cancels the close. Cancel clears threadwork and calls Close
    ''' again, and that second pass through this handler lets the close go ahead.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If threadwork Then
            Dim msgBResult As MsgBoxResult = MsgBox("Please wait until installation finishes.", MsgBoxStyle.OkCancel)
            If msgBResult = MsgBoxResult.Cancel Then
                threadwork = False
                Me.Close()
            ElseIf msgBResult = MsgBoxResult.Ok Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no jar there is nothing to patch, so the window is closed straight away.
        If My.Computer.FileSystem.FileExists(jarPath) = False Then
            MsgBox("Minecraft.jar file could not be found! Please run minecraft, log in and then use the installer.")
            Me.Close()
        End If

        ' Fetches the version text; the result arrives in BackgroundWorker1_ProgressChanged.
        If Not Me.BackgroundWorker1.IsBusy Then
            Me.BackgroundWorker1.RunWorkerAsync()
        End If

        ' Removes leftovers of an interrupted earlier run. It runs on its own thread so the window
        ' does not wait for large deletions.
        Dim tempclear As New Threading.Thread(AddressOf Me.tempclear)
        tempclear.Start()
    End Sub


    ''' <summary>
    ''' Fetches the zip library only when it is absent from the working directory, checks its hash,
    ''' then restarts the process so the new copy can be loaded.
    ''' </summary>
    Public Sub SharpDownloadCheck()
        Try
            If My.Computer.FileSystem.FileExists(Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") = False Then
                _Downloader = New WebFileDownloader()
                _Downloader.DownloadFileWithProgress("http://www.draledor.example/requisites/vital/ICSharpCode.SharpZipLib.dll", Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")
                SharpCheck()
                Application.Restart()
            End If
        Catch ex As Exception
            ' Reached when the download fails or when SharpCheck rejects the file and throws.
            MsgBox("Installer cannot download file for resource extracting. Please either restart the installer and try again or run the installer as administrator or download the file manually and place it next to the installer." & vbNewLine & " To download manually open this link in web browser https://downloads.draledor.example/ICSharpCode.SharpZipLib.dll")
        End Try

    End Sub

    'a downloaded library that is not the one the installer is built with is deleted, not loaded
    Private Sub SharpCheck()
        ' The hash is turned into lowercase hex to match the stored string; for example, bytes AB
        ' 01 become "AB-01" from BitConverter, then "AB01" with the dashes removed, then "ab01".
        Using sha As SHA256 = SHA256.Create()
            If BitConverter.ToString(sha.ComputeHash(File.ReadAllBytes(Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll"))).Replace("-", "").ToLower() <> sharpziplibHash Then
                My.Computer.FileSystem.DeleteFile(Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")
                Throw New IOException("The downloaded ICSharpCode.SharpZipLib.dll is not the expected file.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Puts the zip library next to the executable before any FastZip or ZipFile use, then starts
    ''' the install.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Try
            If My.Computer.FileSystem.FileExists(Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") = False Then

                ' The embedded copy is tried first; if saving it fails, SharpDownloadCheck
                ' downloads one instead.
                ResourcesExtract.SaveToDisk("ICSharpCode.SharpZipLib.dll", Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll")

                Me.Refresh()
            End If
        Catch ex As Exception
            SharpDownloadCheck()
        End Try



        ' Runs whichever way the library step above ended.
        InstallMod()
    End Sub

    Private Sub InstallMod()
        Try
            Dim msgBResult As MsgBoxResult = MsgBox("Backup Minecraft before installing?", MsgBoxStyle.YesNo)
            If msgBResult = MsgBoxResult.Yes Then
                Label2.Visible = True
                Label2.Text = "Backing Up Minecraft.."
                ' Set before the thread starts so that closing is guarded for the whole backup.
                threadwork = True

                ' backup calls callInstaller itself, and only after the zip has been written, so a
                ' failed backup never starts the install.
                Dim backupThread As New Threading.Thread(AddressOf Me.backup)
                backupThread.Start()

            ElseIf msgBResult = MsgBoxResult.No Then
                Label2.Visible = True
                Label2.Text = "Installing Mod.."
                callInstaller()
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Must run on the UI thread because it sets ProgressBar1 directly; backup reaches it through
    ''' Invoke.
    ''' </summary>
    Sub callInstaller()
        Try
            threadwork = True
            ProgressBar1.Visible = True
            Dim installerThread As New Threading.Thread(AddressOf Me.Installer)
            installerThread.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Zips the whole game folder into a time-stamped archive on C:, then starts the install.
    ''' </summary>
    Sub backup()
        'create runner and break on thread
        SyncLock "runner"
            Try
                'first message 
                MsgBox("Depending on how many world saves you have and how big they are the backup might take a while. Please be Patient!")
                If Not System.IO.Directory.Exists("C:\Minecraft_Backup\") Then
                    System.IO.Directory.CreateDirectory("C:\Minecraft_Backup\")
                End If

                ' Runs on a worker thread, so every label change is marshalled with Invoke.
                Invoke(Sub() Label2.Text = "packing backup files")

                'prepare name of the backup
                Dim placedate As String = Format(Now, "dd-MM-yyyy")
                ' "H" gives the hour with no leading zero and "mm" gives the minutes, so 9:07
                ' becomes "907" and 14:30 becomes "1430". It is joined to the day-month-year part
                ' with "@".
                Dim placetime As String = Format(Now, "Hmm")
                Dim zipdate As String = placedate & "@" & placetime

                Invoke(Sub() Label2.Text = "removing tga files")

                'remove tga files 
                If System.IO.Directory.Exists(appdata & "\.minecraft\screenshots") AndAlso System.IO.Directory.GetFiles(appdata & "\.minecraft\screenshots", "*.tga").Length > 0 Then
                    ' Kill throws when nothing matches the pattern, which the GetFiles check above
                    ' prevents. Removing these files keeps them out of the archive.
                    Kill(appdata & "\.minecraft\screenshots\*.tga")
                End If

                'set full backup folder name
                Dim zippath As String = "C:\Minecraft_Backup\" & zipdate & " (" & backupname & ").zip"
                ' The archive is written outside minecraft1Path, so the zip being created is not
                ' part of its own source.
                Invoke(Sub() Label2.Text = "compressing backup files")

                'set zip string
                Dim Backupm As New FastZip() 'create object

                'compress
                Backupm.CreateZip(zippath, minecraft1Path, True, "")

                'Message user that we are done zipping
                MsgBox("A backup of your Minecraft has been created." & vbNewLine & vbNewLine & "It can be found by going to C:\Minecraft_Backup")

                ' Reached only after the zip succeeds.
                Invoke(Sub() Me.callInstaller())
            Catch ex As Exception
                ' The install is not started, and the flag is cleared so the window can close.
                threadwork = False
                Invoke(Sub() Label2.Visible = False)
                MsgBox(ex.Message)
            End Try
        End SyncLock

    End Sub
    ''' <summary>
    ''' Runs on its own thread and performs the whole install in order: download missing parts,
    ''' unpack, merge, repack, replace the jar, restore aux.class, then clean up.
    ''' </summary>
    Sub Installer()

        'create runner and break on thread
        SyncLock "runner2"
            Try
                Invoke(Sub()
                           ProgressBar1.Value = 2
                           Label2.Text = "clearing check"
                       End Sub)

                Invoke(Sub()
                           ProgressBar1.Value = 6
                           Label2.Text = "loading package"
                       End Sub)


                ' aux3.class is fetched once and reused on later runs until AuxFixAdd deletes it
                ' after a failure.
                If My.Computer.FileSystem.FileExists(auxpath) = False Then
                    If My.Computer.FileSystem.DirectoryExists(appdata & "\brivanor\mod_prerequisites\AuxFix\") = False Then
                        My.Computer.FileSystem.CreateDirectory(appdata & "\brivanor\mod_prerequisites\AuxFix\")
                    End If

                    _Downloader = New WebFileDownloader()
                    _Downloader.DownloadFileWithProgress("http://www.draledor.example/requisites/vital/aux3.class", auxpath)
                End If


                ' The prerequisite is fetched only when the version text named one and no local
                ' copy exists yet.
                If forgeversion <> Nothing Then
                    If Not My.Computer.FileSystem.DirectoryExists(forgetouse) Then
                        My.Computer.FileSystem.CreateDirectory(forgetouse)
                    End If
                    If Not My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                        _Downloader = New WebFileDownloader()
                        _Downloader.DownloadFileWithProgress(forgetodownload & forgeversion, forgetouse & forgeversion)
                    End If
                End If

                If Not My.Computer.FileSystem.FileExists(modtemp) Then
                    ' The arguments mean no credentials, show the download UI, a 2000 ms timeout,
                    ' and overwrite the target.
                    My.Computer.Network.DownloadFile(mod_download, modtemp, Nothing, Nothing, True, 2000, True)
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 10
                           Label2.Text = "extracting resources"
                       End Sub)

                'delete aux
                AuxFixDelete()

                'Extract the minecraft.jar
                If My.Computer.FileSystem.FileExists(jarPath) Then
                    ' aux.class has already been removed from the jar, so nothing named aux
                    ' reaches the disk; AUX is a reserved device name on Windows.
                    Dim jarfix1 As New FastZip()
                    jarfix1.ExtractZip(jarPath, savePath, "")
                Else
                    Exit Sub
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 15
                           Label2.Text = "check META-INF"
                       End Sub)

                'remove META-INF
                If My.Computer.FileSystem.DirectoryExists(Metainf) Then
                    ' Dropping META-INF removes the jar's signature files, which would not match
                    ' the modified classes.
                    My.Computer.FileSystem.DeleteDirectory(Metainf, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 22
                           Label2.Text = "adding resources"
                       End Sub)

                ' The prerequisite archive is unpacked only when the unpacked jar has no
                ' fmlversion.properties and a local copy exists. It goes into modPath before the
                ' mod archive, so both feed the same merge below.
                If My.Computer.FileSystem.FileExists(savePath & "fmlversion.properties") = False Then
                    If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                        Dim Extracts As New FastZip()
                        Extracts.ExtractZip(forgetouse & forgeversion, modPath, "")
                    End If
                End If

                If My.Computer.FileSystem.FileExists(modtemp) Then
                    Dim Extract As New FastZip()
                    Extract.ExtractZip(modtemp, modPath, "")
                End If

                ' Copies only the top-level entries: each file is overwritten, and each folder is
                ' merged recursively with overwrite. The same pattern repeats for mods, resources
                ' and minecraft.
                If My.Computer.FileSystem.DirectoryExists(classPath) Then
                    Dim source As New System.IO.DirectoryInfo(classPath)
                    For Each fsi As FileSystemInfo In source.GetFileSystemInfos
                        Dim Destination As String = System.IO.Path.Combine(class1Path, fsi.Name)
                        If TypeOf fsi Is System.IO.FileInfo Then
                            System.IO.File.Copy(fsi.FullName, Destination, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(fsi.FullName, Destination, True)
                        End If
                    Next
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 29
                           Label2.Text = "adding class files"
                       End Sub)

                ' Created because the merge below copies into it.
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If

                Invoke(Sub() ProgressBar1.Value = 33)


                If My.Computer.FileSystem.DirectoryExists(modsPath) Then
                    Dim source As New System.IO.DirectoryInfo(modsPath)
                    For Each fsi As FileSystemInfo In source.GetFileSystemInfos
                        Dim Destination As String = System.IO.Path.Combine(mods1Path, fsi.Name)
                        If TypeOf fsi Is System.IO.FileInfo Then
                            System.IO.File.Copy(fsi.FullName, Destination, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(fsi.FullName, Destination, True)
                        End If
                    Next
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 37
                           Label2.Text = "adding resources"
                       End Sub)

                'res fix time
                If My.Computer.FileSystem.DirectoryExists(resPath) Then
                    Dim source As New System.IO.DirectoryInfo(resPath)
                    Invoke(Sub() ProgressBar1.Value = 39)

                    For Each fsi As FileSystemInfo In source.GetFileSystemInfos
                        Dim Destination As String = System.IO.Path.Combine(res1Path, fsi.Name)
                        If TypeOf fsi Is System.IO.FileInfo Then
                            System.IO.File.Copy(fsi.FullName, Destination, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(fsi.FullName, Destination, True)
                        End If
                    Next
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 45
                           Label2.Text = "doing more stuff"
                       End Sub)

                ' This subfolder maps onto the game root, so the archive can place files anywhere
                ' under .minecraft.
                If My.Computer.FileSystem.DirectoryExists(minecraftPath) Then
                    Dim source As New System.IO.DirectoryInfo(minecraftPath)
                    Invoke(Sub() ProgressBar1.Value = 50)

                    For Each fsi As FileSystemInfo In source.GetFileSystemInfos
                        Dim Destination As String = System.IO.Path.Combine(minecraft1Path, fsi.Name)
                        If TypeOf fsi Is System.IO.FileInfo Then
                            System.IO.File.Copy(fsi.FullName, Destination, True)
                        Else
                            My.Computer.FileSystem.CopyDirectory(fsi.FullName, Destination, True)
                        End If
                    Next
                End If

                Invoke(Sub()
                           ProgressBar1.Value = 56
                           Label2.Text = "adding resources.."
                       End Sub)
                Invoke(Sub() ProgressBar1.Value = 60)


                'compress new minecraft.jar
                Dim jarfix2 As New FastZip()
                ' Recursive, with an empty filter, so everything left in savePath goes into the
                ' new jar.
                jarfix2.CreateZip(jarNewPath, savePath, True, "")

                Invoke(Sub()
                           ProgressBar1.Value = 69
                           Label2.Text = "finishing.."
                       End Sub)
                Invoke(Sub() ProgressBar1.Value = 72)

                'replace minecraft.jar
                My.Computer.FileSystem.CopyFile(jarNewPath, jarPath, True)

                ' The new jar is now live; AuxFixAdd next writes aux.class straight into it.
                Invoke(Sub()
                           ProgressBar1.Value = 78
                           Label2.Text = "almost done.."
                       End Sub)

                'add AuxFix
                AuxFixAdd()

                'remove mod and jar folder
                My.Computer.FileSystem.DeleteDirectory(savePath, FileIO.DeleteDirectoryOption.DeleteAllContents)

                Invoke(Sub()
                           ProgressBar1.Value = 89
                           Label2.Text = "removing temp files"
                       End Sub)

                ' tempclear performs the same deletions for runs that stop partway.
                My.Computer.FileSystem.DeleteDirectory(modPath, FileIO.DeleteDirectoryOption.DeleteAllContents)

                Invoke(Sub() ProgressBar1.Value = 94)
                My.Computer.FileSystem.DeleteFile(jarNewPath)

                Invoke(Sub()
                           ProgressBar1.Value = 100
                           Label2.Text = "installed"
                       End Sub)


                MsgBox(msgboxname)
                ' threadwork is cleared inside the Invoke, together with hiding the controls.
                Invoke(Sub()
                           Label2.Text = " "
                           ProgressBar1.Visible = False
                           Label2.Visible = False
                           threadwork = False
                       End Sub)
            Catch ex As Exception
                ' The inner Try keeps errors during cleanup from escaping the thread, because an
                ' unhandled exception on a plain Thread ends the process.
                Try
                    threadwork = False

                    Invoke(Sub()
                               ProgressBar1.Visible = False
                               Label2.Visible = False
                           End Sub)
                    ' The cached downloads and the version file are removed, so a retry fetches
                    ' everything fresh.
                    If My.Computer.FileSystem.FileExists(modtemp) Then
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If
                    If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                        My.Computer.FileSystem.DeleteFile(forgetouse & forgeversion)
                    End If
                    If My.Computer.FileSystem.FileExists(modtemp & ".txt") Then
                        My.Computer.FileSystem.DeleteFile(modtemp & ".txt")
                    End If

                    ' Restores the zip library if it was missing; a missing library is one way
                    ' this Catch is reached.
                    SharpDownloadCheck()

                    Dim tempclear As New Threading.Thread(AddressOf Me.tempclear)
                    tempclear.Start()
                    MsgBox(ex.Message)
                Catch ex1 As Exception

                End Try
            End Try
        End SyncLock

    End Sub
    ''' <summary>
    ''' Opens the mod's page in the default browser.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        System.Diagnostics.Process.Start(webpage)
    End Sub

    ''' <summary>
    ''' Removes the unpacked jar, the unpacked mod and the rebuilt jar. Errors are ignored, so a
    ''' locked file only leaves its leftovers in place.
    ''' </summary>
    Private Sub tempclear()
        Try
            If My.Computer.FileSystem.DirectoryExists(savePath) Then
                My.Computer.FileSystem.DeleteDirectory(savePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If

            If My.Computer.FileSystem.DirectoryExists(modPath) Then
                My.Computer.FileSystem.DeleteDirectory(modPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            If My.Computer.FileSystem.FileExists(jarNewPath) Then
                My.Computer.FileSystem.DeleteFile(jarNewPath)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the game folder with the contents of the chosen backup zip.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            Dim msgBResult As MsgBoxResult = MsgBox("Are you sure you wish to restore to earlier backup?", MsgBoxStyle.YesNo)
            If msgBResult = MsgBoxResult.Yes Then
                ' The mods folder is emptied only when a restore will really run, because
                ' extraction adds and overwrites but never removes mods installed since the
                ' backup.
                If TextBox1.Text <> "" AndAlso My.Computer.FileSystem.FileExists(TextBox1.Text) AndAlso My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    'delete mods folder
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    'recreate
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If
                'check to see if we selected a file
                If TextBox1.Text = "" Then
                    MsgBox("Please select a backup before trying to restore.")
                Else
                    Label3.Text = "Please Wait... Restoring"
                    ' Extraction runs on the UI thread and blocks repainting, so Refresh shows the
                    ' label before it starts.
                    Label3.Refresh()
                    Label3.Text = "Please Wait... Restoring"
                    'create new fastzip
                    Dim Backupe As New FastZip()
                    'extract that backup
                    Backupe.ExtractZip(TextBox1.Text, minecraft1Path, "")
                    ' ExtractZip extracts into minecraft1Path, over the existing files.
                    Beep()
                    MsgBox("Your backup has been restored.")
                    TextBox1.Text = ""
                    Label3.Text = ""
                End If
            ElseIf msgBResult = MsgBoxResult.No Then
                MsgBox("Restore Aborted.")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the backup folder path only once the folder exists.
    ''' </summary>
    Private Sub TabPage2_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabPage2.Enter
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            Label5.Text = minecraftBackup
        End If
    End Sub

    ''' <summary>
    ''' Opens the backup folder in Explorer.
    ''' </summary>
    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label5.Click
        If My.Computer.FileSystem.DirectoryExists(minecraftBackup) Then
            System.Diagnostics.Process.Start(minecraftBackup)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. On success it passes the version text on; offline, it falls back to
    ''' the cached archive.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim DownloadSite As New System.Net.WebClient
            ' ReportProgress hands the text to ProgressChanged on the UI thread as UserState; the
            ' 100 is only the percent argument.
            BackgroundWorker1.ReportProgress(100, DownloadSite.DownloadString(aboutdownload))
            BackgroundWorker1.CancelAsync()
        Catch ex As Exception
            ' Offline path: no version number is known, so the label shows only the name, and
            ' Timer1 is stopped.
            Invoke(Sub()
                       Timer1.Enabled = False
                       Label4.Text = modIs & " " & minecraftversion
                   End Sub)

            If My.Computer.FileSystem.FileExists(modtemp) Then

                Dim FileInformation As FileInfo = My.Computer.FileSystem.GetFileInfo(modtemp)

                ' A cached archive of at least 2 bytes is enough to enable an offline install;
                ' under that, Button1 is left unchanged.
                If FileInformation.Length >= 2 Then
                    Invoke(Sub() Button1.Enabled = True)
                End If
            Else
                Invoke(Sub()
                           Label2.Visible = True
                           Label2.Text = "can't connect to download site"
                       End Sub)
            End If
            BackgroundWorker1.CancelAsync()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the trimmed text and lets Timer1_Tick parse it on the UI thread.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        version_info = e.UserState.ToString.Trim
        Timer1.Enabled = True
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim dialog As New OpenFileDialog

        dialog.InitialDirectory = "C:\Minecraft_Backup\"
        dialog.Filter = "Zip Files|*.zip"
        dialog.FilterIndex = 1
        ' Restores Environment.CurrentDirectory after browsing; the library path used by Button1,
        ' SharpDownloadCheck and Button6 depends on it.
        dialog.RestoreDirectory = True

        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            TextBox1.Text = dialog.FileName

        End If
    End Sub

    ''' <summary>
    ''' Parses the version text once, then stops the timer. Token 0 is the installer version, 1 the
    ''' update page, 2 the mod version and 3 the optional prerequisite file.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If Not version_info = Nothing Then
                Timer1.Enabled = False
                ' A Nothing separator array splits on any whitespace, and RemoveEmptyEntries drops
                ' empty pieces between runs of it. For example, "v2 PAGE 1.4 pre.zip" gives four
                ' tokens: "v2", "PAGE", "1.4" and "pre.zip".
                version_parts = version_info.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
                ' With fewer than three tokens this throws; the outer Catch swallows it, the timer
                ' is already off, and nothing else happens.
                modVersion_new = version_parts(2).Trim
                If version_parts.Count > 3 Then
                    forgeversion = version_parts(3).Trim
                End If

                Label4.Text = modIs & " " & modVersion_new & minecraftversion

                If My.Computer.FileSystem.FileExists(modtemp) Then

                    Dim FileInformation As FileInfo = My.Computer.FileSystem.GetFileInfo(modtemp)

                    ' A cached archive of 120 bytes or less is deleted, so Installer downloads it
                    ' again.
                    If FileInformation.Length <= 120 Then
                        My.Computer.FileSystem.DeleteFile(modtemp)
                    End If
                End If


                Button1.Enabled = True
                ' The first run records the version; later runs compare against it and, on a
                ' change, delete the stale archive and record the new version.
                If Not My.Computer.FileSystem.FileExists(modtemp & ".txt") Then
                    My.Computer.FileSystem.WriteAllText(modtemp & ".txt", modVersion_new, False)
                ElseIf My.Computer.FileSystem.FileExists(modtemp & ".txt") Then
                    modVersion_Installed = My.Computer.FileSystem.ReadAllText(modtemp & ".txt")

                    If modVersion_Installed = modVersion_new Then

                    Else
                        If My.Computer.FileSystem.FileExists(modtemp) Then
                            My.Computer.FileSystem.DeleteFile(modtemp)
                        End If
                        My.Computer.FileSystem.WriteAllText(modtemp & ".txt", modVersion_new, False)
                    End If
                End If
                If version_parts(0) = "" Then
                    Exit Sub
                End If

                ' Matching "v1" means this installer is current, and no prompt is shown.
                If version_parts(0) = version Then
                    Exit Sub
                End If

                Dim msgBResult As MsgBoxResult = MsgBox("There is an updated installer for this mod!" & vbNewLine & "Would you like to visit installer page for download?", MsgBoxStyle.YesNo)

                If msgBResult = MsgBoxResult.Yes Then
                    Try
                        Dim updateUrl As String = version_parts(1).Trim
                        ' Only http or https addresses are passed to Process.Start, so any other
                        ' token text is never launched.
                        If updateUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse updateUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                            System.Diagnostics.Process.Start(updateUrl)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Removes the cached archive after the prompt. If it is missing, the delete
                    ' throws, and the outer Catch swallows it.
                    My.Computer.FileSystem.DeleteFile(modtemp)

                End If
            End If
        Catch ex As Exception

        End Try




    End Sub

    ''' <summary>
    ''' Opens the game folder in Explorer.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Try
            System.Diagnostics.Process.Start(minecraft1Path)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every cached download and the version file, makes sure the verified zip library is
    ''' present, and restarts, so the next run starts from scratch.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Try
            If My.Computer.FileSystem.FileExists(modtemp) Then
                My.Computer.FileSystem.DeleteFile(modtemp)
            End If

            If My.Computer.FileSystem.FileExists(forgetouse & forgeversion) Then
                My.Computer.FileSystem.DeleteFile(forgetouse & forgeversion)
            End If

            If My.Computer.FileSystem.FileExists(modtemp & ".txt") Then
                My.Computer.FileSystem.DeleteFile(modtemp & ".txt")
            End If

            If My.Computer.FileSystem.FileExists(Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll") = False Then
                ' The library is downloaded with the UI shown, a 2000 ms timeout and overwrite on,
                ' then checked by SharpCheck; a mismatch deletes it and reaches the Catch.
                My.Computer.Network.DownloadFile("http://www.draledor.example/requisites/vital/ICSharpCode.SharpZipLib.dll", Environment.CurrentDirectory & "\ICSharpCode.SharpZipLib.dll", Nothing, Nothing, True, 2000, True)
                SharpCheck()
            End If

            MsgBox("Reset Complete - Restart Installer")

            Application.Restart()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Either branch ends with an empty mods folder that exists.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Try
            Dim response As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("Clear all mods in the mods folder?", "Delete Confirm", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
            If response = System.Windows.Forms.DialogResult.Yes Then
                If Not My.Computer.FileSystem.DirectoryExists(mods1Path) Then
                    'create
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                Else
                    'delete
                    My.Computer.FileSystem.DeleteDirectory(mods1Path, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    'recreate
                    My.Computer.FileSystem.CreateDirectory(mods1Path)
                End If
                MsgBox("Mods Folder Cleared")
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        
    End Sub

    ''' <summary>
    ''' Same delete-and-recreate scheme as Button7, applied to the config folder.
    ''' </summary>
    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        Try
            Dim response As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("Clear all config files in the config folder?", "Delete Confirm", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
            If response = System.Windows.Forms.DialogResult.Yes Then
                If Not My.Computer.FileSystem.DirectoryExists(configPath) Then
                    'create
                    My.Computer.FileSystem.CreateDirectory(configPath)
                Else
                    'delete
                    My.Computer.FileSystem.DeleteDirectory(configPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    'recreate
                    My.Computer.FileSystem.CreateDirectory(configPath)
                End If
                MsgBox("Config Folder Cleared")
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the aux.class entry from the live jar in place, before Installer unpacks it. Any
    ''' error, such as a jar without that entry or a locked jar, is ignored.
    ''' </summary>
    Private Sub AuxFixDelete()
        Try
            Using Zip As ZipFile = New ZipFile(jarPath)
                Zip.BeginUpdate()
                Zip.Delete("aux.class")
                Zip.CommitUpdate()
                Zip.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds auxpath to the finished jar under the entry name aux.class. On failure the local copy
    ''' is deleted, so the next install downloads it again.
    ''' </summary>
    Private Sub AuxFixAdd()
        Try
            Using Zip As ZipFile = New ZipFile(jarPath)
                Zip.BeginUpdate()
                Zip.Add(auxpath, "aux.class")
                Zip.CommitUpdate()
                Zip.Close()
            End Using
        Catch ex As Exception
            MsgBox("Cannot add aux.class! Please make sure minecraft is closed the try installing again!!")
            If My.Computer.FileSystem.FileExists(auxpath) Then
                My.Computer.FileSystem.DeleteFile(auxpath)
            End If
        End Try
    End Sub


End Class
