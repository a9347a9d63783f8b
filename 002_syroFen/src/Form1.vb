Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' Cached copy of the download page. Each check overwrites it and
    ''' webclient_DownloadDataCompleted parses it afterwards.
    ''' </summary>
    Dim htmlPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "lanverixJavaUpdate\java.html")
    ''' <summary>
    ''' The installer always goes to this same temp name, so a new download replaces any leftover
    ''' copy. It is deleted only after a successful install.
    ''' </summary>
    Dim temp As String = Path.GetTempPath & "JavaSetup.exe"
    ''' <summary>
    ''' Item(0) is read in Form1_Shown and Endaction. With no arguments that access throws, and both
    ''' callers catch it and treat it as interactive mode.
    ''' </summary>
    Dim CommandLineArgs As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' Set from the parsed page and kept across the two async downloads, so
    ''' webclient_DownloadDataCompleted2 can store it in the registry after the install succeeds.
    ''' </summary>
    Dim BundleID As String

    ''' <summary>
    ''' Starts the chain: page download, then webclient_DownloadDataCompleted parses it and starts
    ''' the installer download, then webclient_DownloadDataCompleted2 installs. The button stays
    ''' disabled until Endaction re-enables it.
    ''' </summary>
    Private Sub btn_Update_Click(sender As Object, e As EventArgs) Handles btn_Update.Click
        Dim DownloadTarget As New Uri("https://www.java.com/de/download/manual.jsp")
        Dim downloader As New System.Net.WebClient()
        Dim targetFile As FileInfo

        targetFile = New FileInfo(htmlPath)
        btn_Update.Enabled = False
        txt_lbl.Text = ""

        ' The parent folder of htmlPath is created first so the download has a folder to write
        ' into.
        If Not (Directory.Exists(targetFile.Directory.FullName)) Then
            Directory.CreateDirectory(targetFile.Directory.FullName)
        End If
        AddHandler downloader.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted

        ' This catch only covers errors raised while starting the request. Network failures arrive
        ' later as e.Error in the completion handler.
        Try
            downloader.DownloadFileAsync(DownloadTarget, htmlPath)
        Catch
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Me.Endaction()
        End Try
    End Sub

    Private Sub webclient_DownloadDataCompleted(sender As Object, e As AsyncCompletedEventArgs)
        Dim Pos1, Pos2, Pos3 As Integer
        Dim targetFile As FileInfo
        Dim oldVersion As String

        If e.Error IsNot Nothing Then
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Me.Endaction()
            Return
        End If

        Dim htmlstring As String = File.ReadAllText(htmlPath)

        ' InStr is 1-based and returns 0 when the text is absent, so 0 means the page lacks the
        ' expected section.
        Pos3 = InStr(htmlstring, "Download der Java-Software für Windows Offline")
        oldVersion = "0"
        If Pos3 = 0 Then
            txt_lbl.Text = "Update-Prüfung zurzeit nicht möglich"
            System.Windows.Forms.Application.DoEvents()
            Me.Endaction()
            Return
        End If

        ' The search starts at the section heading, so the first BundleId= after it is used rather
        ' than any earlier one.
        Pos1 = InStr(Pos3, htmlstring, "BundleId=")
        ' Pos2 keeps its default 0 when Pos1 is 0, so the single check below covers either marker
        ' missing.
        If Pos1 <> 0 Then Pos2 = InStr(Pos1, htmlstring, """")
        If Pos2 = 0 Then
            txt_lbl.Text = "Update-Prüfung zurzeit nicht möglich"
            System.Windows.Forms.Application.DoEvents()
            Me.Endaction()
            Return
        End If

        ' Skips the 9 characters of "BundleId=" and stops before the closing quote. For example,
        ' Pos1 = 100 and Pos2 = 115 give Mid(htmlstring, 109, 6), the characters at positions 109
        ' to 114.
        BundleID = Mid(htmlstring, Pos1 + 9, Pos2 - Pos1 - 9)

        Try
            ' With no stored value GetValue returns Nothing, so the key is created and the update
            ' continues. An exception while reading leads to the same path.
            Dim read As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\lanverixJavaUpdate", "BundleID", Nothing)
            If read Is Nothing Then
                My.Computer.Registry.LocalMachine.CreateSubKey("Software\lanverixJavaUpdate")
            Else
                oldVersion = read
                ' Plain string equality, so any differing id, not only a newer one, leads to a
                ' reinstall.
                If oldVersion = BundleID Then
                    txt_lbl.Text = "Die aktuellste Java-Version ist bereits installiert"
                    System.Windows.Forms.Application.DoEvents()
                    Me.Endaction()
                    Return
                End If
            End If
        Catch ex As Exception
            My.Computer.Registry.LocalMachine.CreateSubKey("Software\lanverixJavaUpdate")
        End Try
        ' The scraped id is escaped so its characters cannot change the query string.
        Dim DownloadTarget As New Uri("https://javadl.sun.com/webapps/download/AutoDL?BundleId=" & Uri.EscapeDataString(BundleID))
        Dim downloader As New System.Net.WebClient()

        targetFile = New FileInfo(temp)
        If Not (Directory.Exists(targetFile.Directory.FullName)) Then
            Directory.CreateDirectory(targetFile.Directory.FullName)
        End If
        AddHandler downloader.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted2
        ' Progress feeds the bar whose Maximum was set to 100 in Form1_Load.
        AddHandler downloader.DownloadProgressChanged, AddressOf webclient_DownloadProgress
        downloader.DownloadFileAsync(DownloadTarget, temp)
        txt_lbl.Text = "Java-Installer wird heruntergeladen..."
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub webclient_DownloadDataCompleted2(sender As Object, e As AsyncCompletedEventArgs)
        If e.Error IsNot Nothing Then
            pgb_bar1.Value = 0
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Me.Endaction()
            Return
        End If
        txt_lbl.Text = "Java wird installiert..."
        System.Windows.Forms.Application.DoEvents()
        Dim wmicprocess As New Process()
        wmicprocess.StartInfo.FileName = "wmic.exe"
        ' Uninstalls existing product entries matching the name and package filters, skipping
        ' 64-bit, Development and SDK entries. WaitForExit makes the uninstall finish before the
        ' installer starts.
        wmicprocess.StartInfo.Arguments = "product where ""name like 'Java%' and packagename like 'jre%' and not name like '%64-bit%' and not name like '% Development %' and not name like '% SDK %'"" call uninstall /nointeractive"
        wmicprocess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        wmicprocess.Start()
        wmicprocess.WaitForExit()
        wmicprocess.Dispose()

        Dim installprocess As New Process()
        installprocess.StartInfo.Arguments = "/s"
        installprocess.StartInfo.FileName = temp
        installprocess.Start()
        installprocess.WaitForExit()
        ' The exit code is read before Dispose releases the process object.
        Dim failed As Boolean = installprocess.ExitCode <> 0
        installprocess.Dispose()
        pgb_bar1.Value = 0
        If failed Then
            txt_lbl.Text = "Installation fehlgeschlagen"
            System.Windows.Forms.Application.DoEvents()
            Me.Endaction()
            Return
        End If
        txt_lbl.Text = "Installation abgeschlossen"
        btn_Update.Enabled = True
        Try
            ' The id is stored only after exit code 0, so a failed install keeps the old id and
            ' the next check tries again.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\lanverixJavaUpdate", "BundleID", BundleID, RegistryValueKind.String)
            ' This shares the Try with the registry write, so if that write throws, the installer
            ' file is left in temp.
            My.Computer.FileSystem.DeleteFile(temp)
        Catch
        End Try
        Me.Endaction()

    End Sub

    ''' <summary>
    ''' Only the installer download registers this handler; the page download reports no progress.
    ''' </summary>
    Private Sub webclient_DownloadProgress(sender As Object, e As DownloadProgressChangedEventArgs)

        pgb_bar1.Value = e.ProgressPercentage

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        pgb_bar1.Maximum = 100
        Text = "BRITETRO: PriveTro " & Me.ComponentVersion
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' With -a or /a the check starts as soon as the form is shown, and Endaction later ends the
    ''' program. Any exception, including a missing argument, is swallowed and the form stays idle.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            If Trim(CommandLineArgs.Item(0)) = "-a" Or Trim(CommandLineArgs.Item(0)) = "/a" Then
                Dim DownloadTarget As New Uri("https://www.java.com/de/download/manual.jsp")
                Dim downloader As New System.Net.WebClient()
                Dim targetFile As FileInfo

                targetFile = New FileInfo(htmlPath)
                btn_Update.Enabled = False

                If Not (Directory.Exists(targetFile.Directory.FullName)) Then
                    Directory.CreateDirectory(targetFile.Directory.FullName)
                End If
                AddHandler downloader.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted

                downloader.DownloadFileAsync(DownloadTarget, htmlPath)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Every outcome of a check ends here. In automatic mode the process ends; otherwise, or when
    ''' the argument is missing and Item(0) throws, the button is re-enabled.
    ''' </summary>
    Function Endaction()
        Try
            If Trim(CommandLineArgs.Item(0)) = "-a" Or Trim(CommandLineArgs.Item(0)) = "/a" Then
                End
            Else
                btn_Update.Enabled = True
            End If
        Catch
            btn_Update.Enabled = True
        End Try
    End Function

    Public ReadOnly Property ComponentVersion As String
        Get
            Dim ver As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Return String.Concat(ver.Major, ".", ver.Minor, ".", ver.Build)
        End Get
    End Property


End Class
