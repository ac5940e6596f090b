Imports System.IO
Imports System.IO.Compression
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Auth
Imports Microsoft.WindowsAzure.Storage.Blob

''' <summary>
''' Splash form that starts the admin program, first refreshing its install folder from a cloud blob
''' when the blob's date differs from the recorded one, then closes itself.
''' </summary>
Public Class frmSplashAdm
    ''' <summary>
    ''' Holds the storage account name, key and container name loaded in the Shown handler, which
    ''' BPFileDate and Download later read on the worker thread.
    ''' </summary>
    Dim mKeys As New MyKeys
    Private Sub frmSplashAdm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Any load failure is caught, so LaunchIt still runs and mKeys keeps whatever values
            ' it has.
            mKeys = New MyKeys
            mKeys.SettingsPath = Path.Combine(Application.StartupPath, "Keys.xml")
            mKeys.EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"
            mKeys.Load()
        Catch ex As Exception
        End Try

        LaunchIt()
    End Sub

    ''' <summary>
    ''' Finds a process with the admin program's name, brings it to the front and sends it Enter
    ''' ("~" in SendKeys).
    ''' </summary>
    Function AdminRunning() As Boolean
        AdminRunning = False

        Dim p As Process = Process.GetProcessesByName("BrewPOS Admin").FirstOrDefault
        If p IsNot Nothing Then
            AppActivate(p.Id)
            SendKeys.SendWait("~")
            AdminRunning = True
        End If
    End Function

    Private Sub LaunchIt()
        Try
            ' An existing instance means nothing is downloaded or started and the splash just
            ' closes.
            If AdminRunning() Then
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        ' Creating both folders first gives the date file, the zip and the extraction target
        ' somewhere to live.
        If Not IO.Directory.Exists("C:\BrewPOS") Then IO.Directory.CreateDirectory("C:\BrewPOS")
        If Not IO.Directory.Exists("C:\BrewPOS\BPA") Then IO.Directory.CreateDirectory("C:\BrewPOS\BPA")
        ' RunWorkerAsync throws if the worker is already busy, hence the check.
        If Not bwDownload.IsBusy = True Then
            bwDownload.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Starts the exe with its own folder as working directory, does nothing if the exe is absent,
    ''' and shows start errors in a message box.
    ''' </summary>
    Private Sub Launch()
        Dim strPath As String = Path.Combine("C:\BrewPOS\BPA", "BrewPOS Admin.exe")

        If File.Exists(strPath) Then
            Try
                Dim psi As New ProcessStartInfo(Path.GetFullPath(strPath))
                psi.WorkingDirectory = "C:\BrewPOS\BPA"

                Process.Start(psi)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Falls back to Now when the file is missing, empty or unparsable, and Now almost never equals
    ''' the blob date, so a download follows.
    ''' </summary>
    Private Function GetLastUpdated() As Date
        GetLastUpdated = Now

        Dim path As String = "C:\BrewPOS\lastupdadm.txt"
        If File.Exists(path) Then
            Dim ls As String = ""
            Using sr As StreamReader = New StreamReader(path)
                ls = sr.ReadToEnd
            End Using

            If ls.Length > 0 Then
                If IsDate(ls) Then GetLastUpdated = CDate(ls)
            End If
        End If
    End Function

    Private Sub SaveLastUpdated(dDate As Date)
        Dim path As String = "C:\BrewPOS\lastupdadm.txt"
        If File.Exists(path) Then File.Delete(path)

        Using writer As StreamWriter = New StreamWriter(path)
            ' Written with default Date formatting so GetLastUpdated can read it back with IsDate
            ' and CDate.
            writer.Write(dDate.ToString)
        End Using
    End Sub

    Private Sub bwDownload_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwDownload.DoWork
        Try
            Dim lastUp As Date = GetLastUpdated()
            Dim bpDate As Date = BPFileDate(lastUp)
            ' Any difference, older or newer, triggers an update; if BPFileDate fails it returns
            ' lastUp unchanged, so no download happens.
            If Not DateTime.Compare(lastUp, bpDate) = 0 Then
                bwDownload.ReportProgress(10)
                Download()

                ' Recorded only after Download returns without raising, so a failed update is
                ' tried again on the next launch.
                SaveLastUpdated(bpDate)
            End If

            Launch()

            ' Keeps the splash up for five seconds after starting the program, before code 100
            ' closes it.
            Threading.Thread.Sleep(5000)
            bwDownload.ReportProgress(100)
        Catch ex As Exception
            ' Code 99 carries the error text as UserState.
            bwDownload.ReportProgress(99, ex.Message)
        End Try
    End Sub

    Private Sub bwDownload_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwDownload.ProgressChanged
        ' Runs on the UI thread: 10 shows "Updating", 99 shows the error, waits, launches anyway
        ' and closes, and 100 closes.
        Select Case e.ProgressPercentage
            Case 10
                lblMsg.Text = "Updating"
                lblMsg.Refresh()
            Case 99
                lblMsg.Text = e.UserState.ToString
                lblMsg.Visible = True
                lblMsg.Refresh()

                Threading.Thread.Sleep(5000)

                Launch()

                Me.Close()
            Case 100
                lblMsg.Text = "Loading..."
                lblMsg.Refresh()

                Me.Close()
        End Select
    End Sub

    Private Function BPFileDate(d As Date) As Date
        Try
            Dim storageCredentials As New StorageCredentials(mKeys.AZStorageName, mKeys.AZKey)

            Dim storageAccount As New CloudStorageAccount(storageCredentials, True)
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            Dim container As CloudBlobContainer
            Dim blockBlob As CloudBlockBlob

            container = blobClient.GetContainerReference(mKeys.AZBlobConainer)
            blockBlob = container.GetBlockBlobReference("bpa.zip")

            ' Fills the blob's Properties so LastModified has a value.
            blockBlob.FetchAttributes()


            ' Formatting with "G" and converting back to Date drops fractional seconds, so
            ' 14:03:27.512 becomes 14:03:27, matching a date round-tripped through the text file.
            d = Format(blockBlob.Properties.LastModified.Value.ToLocalTime.DateTime, "G")
        Catch ex As Exception
        End Try

        BPFileDate = d
    End Function

    ''' <summary>
    ''' Re-raised errors reach DoWork's Catch, which reports code 99 and skips SaveLastUpdated.
    ''' </summary>
    Private Function Download() As Boolean
        Try
            Dim storageCredentials As New StorageCredentials(mKeys.AZStorageName, mKeys.AZKey)

            Dim storageAccount As New CloudStorageAccount(storageCredentials, True)
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            Dim container As CloudBlobContainer
            Dim blockBlob As CloudBlockBlob

            container = blobClient.GetContainerReference(mKeys.AZBlobConainer)
            blockBlob = container.GetBlockBlobReference("bpa.zip")

            ' FileMode.Create overwrites any earlier zip.
            Using stream As System.IO.Stream = New FileStream("C:\BrewPOS\bpa.zip", FileMode.Create)
                blockBlob.DownloadToStream(stream)
            End Using

            Dim bpa As String = "C:\BrewPOS\BPA"
            Dim settingsFileName = "BPSettings.bin"

            If Directory.Exists(bpa) Then
                'copy settings file from old directory 
                If File.Exists(Path.Combine(bpa, settingsFileName)) Then
                    ' The settings file is parked one level up because the loops below delete
                    ' everything inside the install folder.
                    If File.Exists("C:\BrewPOS\" & settingsFileName) Then File.Delete("C:\BrewPOS\" & settingsFileName)
                    File.Copy(Path.Combine(bpa, settingsFileName), "C:\BrewPOS\" & settingsFileName)
                End If

                Dim R As String
                For Each R In Directory.GetFiles(bpa)
                    File.Delete(R)
                Next
                For Each R In Directory.GetDirectories(bpa)
                    Directory.Delete(R, True)
                Next
            End If

            ' Extraction fails on files that already exist, which is why the folder was emptied
            ' first; the parked settings file then moves back in.
            ZipFile.ExtractToDirectory("C:\BrewPOS\bpa.zip", bpa)
            If File.Exists("C:\BrewPOS\" & settingsFileName) Then
                File.Move("C:\BrewPOS\" & settingsFileName, Path.Combine(bpa, settingsFileName))
            End If

            Download = True
        Catch ex As Exception
            ' Rethrows using the original HResult, source and message.
            Err.Raise(ex.HResult, ex.Source, ex.Message)
        End Try
    End Function
End Class
