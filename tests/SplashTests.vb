Imports System.IO
Imports System.IO.Compression
Imports BPShell_Admin
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Auth
Imports Microsoft.WindowsAzure.Storage.Blob
Imports Xunit

' Each test starts the built BPShellAdmin.exe in a fresh folder with the C: drive stand-in,
' against the storage stand-in (stubs/storage.sh), and reads what it left. They share the blob.
Public Class SplashTests
    ''' <summary>
    ''' Runs the built BPShellAdmin.exe as a child process and checks the files it leaves in a
    ''' per-instance temp folder. The constructor creates that folder and links the two spellings of
    ''' the install path together. Publish zips an admin executable and uploads it to the one
    ''' bpa.zip blob that every test shares. RunSplash waits for the program and asserts a zero
    ''' exit, and the assertions then read lastUpdated, the BPA folder and the admin.log written by
    ''' the launched program.
    ''' </summary>
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' On Unix the backslashes are ordinary characters, so this names a single file called
    ''' C:\BrewPOS\lastupdadm.txt directly inside dir.
    ''' </summary>
    Private ReadOnly lastUpdated As String = Path.Combine(dir, "C:\BrewPOS\lastupdadm.txt")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(dir, "C:", "BrewPOS"))
        ' The link dir/C:/BrewPOS/BPA points up to the entry dir/C:\BrewPOS\BPA, so the nested
        ' path and the backslash-named one reach the same folder once it exists.
        Dim ln As New ProcessStartInfo("ln", "-s '../../C:\BrewPOS\BPA' BPA") With {.UseShellExecute = False, .WorkingDirectory = Path.Combine(dir, "C:", "BrewPOS")}
        Process.Start(ln).WaitForExit()
    End Sub

    Private Function InBPA(name As String) As String
        Return Path.Combine(dir, "C:\BrewPOS\BPA", name)
    End Function

    ''' <summary>
    ''' The account name, key and container come from Keys.xml beside the test binaries; the
    ''' container is created if absent so a fresh account works for both upload and delete.
    ''' </summary>
    Private Function Blob() As CloudBlockBlob
        Dim keys As New MyKeys With {.SettingsPath = Path.Combine(bin, "Keys.xml")}
        keys.Load()
        Dim container = New CloudStorageAccount(New StorageCredentials(keys.AZStorageName, keys.AZKey), True).CreateCloudBlobClient().GetContainerReference(keys.AZBlobConainer)
        container.CreateIfNotExists()
        Return container.GetBlockBlobReference("bpa.zip")
    End Function

    Private Sub Publish()
        Dim zip = Path.Combine(dir, "published.zip")
        Using archive = ZipFile.Open(zip, ZipArchiveMode.Create)
            archive.CreateEntryFromFile(Path.Combine(bin, "BrewPOS Admin.exe"), "BrewPOS Admin.exe")
            ' The entry holds no data and only puts a Data folder into the archive.
            archive.CreateEntry("Data/readme.txt")
        End Using
        Blob().UploadFromFile(zip)
    End Sub

    Private Sub RunSplash(Optional lang As String = "C.UTF-8")
        Dim psi As New ProcessStartInfo(Path.Combine(bin, "BPShellAdmin.exe")) With {.UseShellExecute = False, .WorkingDirectory = dir}
        psi.EnvironmentVariables("LANG") = lang
        Using p = Process.Start(psi)
            ' Waits up to 40 seconds, and kills the process before the assertion fails so it does
            ' not outlive the test.
            Dim exited = p.WaitForExit(40000)
            If Not exited Then p.Kill()
            Assert.True(exited, "the splash did not close")
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub StartsAndClosesWithNothingPublished()
        ' With no blob, the BPA folder must still appear, but no date is written and no admin is
        ' started.
        Blob().DeleteIfExists()
        RunSplash()
        Assert.True(Directory.Exists(Path.Combine(dir, "C:\BrewPOS\BPA")))
        Assert.False(File.Exists(lastUpdated))
        Assert.False(File.Exists(InBPA("admin.log")))
    End Sub

    <Fact>
    Public Sub UpdatesAndLaunches()
        Publish()
        RunSplash("de_DE.UTF-8")
        Dim published = Blob()
        published.FetchAttributes()
        Assert.True(File.Exists(InBPA("BrewPOS Admin.exe")))
        ' The program ran under LANG de_DE, so its stored date is parsed with de-DE rules and must
        ' equal the blob's LastModified in local time.
        Assert.Equal(published.Properties.LastModified.Value.ToLocalTime().DateTime, Date.Parse(File.ReadAllText(lastUpdated), New Globalization.CultureInfo("de-DE")))
        ' admin.log ends with the working directory it was started in, which shows the admin ran
        ' inside BPA.
        Assert.EndsWith("BrewPOS\BPA" & vbLf, File.ReadAllText(InBPA("admin.log")))
    End Sub

    <Fact>
    Public Sub KeepsSettingsAndSkipsWhenCurrent()
        Publish()
        Directory.CreateDirectory(Path.Combine(dir, "C:\BrewPOS\BPA"))
        File.WriteAllText(InBPA("BPSettings.bin"), "settings")
        RunSplash()
        Assert.Equal("settings", File.ReadAllText(InBPA("BPSettings.bin")))

        ' The archive lacks this file, so it surviving the next run means nothing was extracted,
        ' and its removal after the date is spoiled means the update cleared it while
        ' BPSettings.bin stayed.
        File.WriteAllText(InBPA("left.txt"), "")
        RunSplash()
        Assert.True(File.Exists(InBPA("left.txt")), "an unchanged blob was downloaded again")

        File.WriteAllText(lastUpdated, "no date")
        RunSplash()
        Assert.False(File.Exists(InBPA("left.txt")), "an unreadable date did not update")
        Assert.Equal("settings", File.ReadAllText(InBPA("BPSettings.bin")))
    End Sub

    <Fact>
    Public Sub ClosesWhenAdminAlreadyRuns()
        Publish()
        Dim admin = Path.Combine(dir, "BrewPOS Admin")
        ' A copy of sleep named BrewPOS Admin runs as a process of that name for 60 seconds, and
        ' the splash must close without writing the date or extracting.
        File.Copy("/bin/sleep", admin)
        Dim running = Process.Start(New ProcessStartInfo(admin, "60") With {.UseShellExecute = False})
        Try
            RunSplash()
        Finally
            running.Kill()
            running.WaitForExit()
        End Try
        Assert.False(File.Exists(lastUpdated))
        Assert.False(File.Exists(InBPA("BrewPOS Admin.exe")))
    End Sub

    <Fact>
    Public Sub LaunchesInstalledAdminWhenUpdateFails()
        Publish()
        Directory.CreateDirectory(Path.Combine(dir, "C:\BrewPOS\BPA"))
        File.Copy(Path.Combine(bin, "BrewPOS Admin.exe"), InBPA("BrewPOS Admin.exe"))
        ' A directory occupies the entry named C:\BrewPOS\bpa.zip, and the test expects the
        ' written date to stay unchanged and the installed admin to be launched.
        Directory.CreateDirectory(Path.Combine(dir, "C:\BrewPOS\bpa.zip"))
        File.WriteAllText(lastUpdated, "01/01/2020 00:00:00")
        RunSplash()
        Assert.Equal("01/01/2020 00:00:00", File.ReadAllText(lastUpdated))
        Assert.True(File.Exists(InBPA("admin.log")))
    End Sub
End Class
