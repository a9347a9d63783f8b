Imports System.IO
Imports System.Net

Public Class Form1
    ''' <summary>
    ''' The page saved here and the distribution page on the next line sit in the same AppData
    ''' subfolder, so creating this file's directory before the first download also covers the
    ''' second download.
    ''' </summary>
    Dim aboutPath As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "lanverixFlashUpdate\Flashabout.html")
    Dim distributionPath As String = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "lanverixFlashUpdate\FlashDL.html")
    ''' <summary>
    ''' GetTempPath ends with a directory separator, so plain concatenation gives a full file path.
    ''' The same path is used for the download, for msiexec, and for deletion in cleanup.
    ''' </summary>
    Dim tempie As String = System.IO.Path.GetTempPath & "FlashIE.msi"
    Dim tempff As String = System.IO.Path.GetTempPath & "FlashFF.msi"
    Dim CommandLineArgs As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' The second download handler sets this, and it decides which installer is fetched. The third
    ''' download handler and InstallFlash read it to pick the matching msiexec run.
    ''' </summary>
    Dim CurrentTask As Integer = 0 '1=ff 2=ie 3=beide
    Dim Winver As String = Environment.OSVersion.ToString()

    ''' <summary>
    ''' Starts the chain: about page, then the first completion handler, then the distribution page,
    ''' then the second handler, then the installer download, then the third handler or a direct
    ''' install. The button stays disabled until Endaction or InstallFlash turns it on again.
    ''' </summary>
    Private Sub btn_Update_Click(sender As System.Object, e As System.EventArgs) Handles btn_Update.Click
        'Update-Check und HTML-Datei speichern
        Dim url As New Uri("https://www.adobe.com/de/software/flash/about/")
        Dim client As New WebClient
        Dim fi As New FileInfo(aboutPath)
        btn_Update.Enabled = False
        txt_lbl.Text = ""
        txt_lblm.Text = ""
        txt_lblo.Text = ""
        If Not System.IO.Directory.Exists(fi.Directory.FullName) Then
            System.IO.Directory.CreateDirectory(fi.Directory.FullName)
        End If
        ' The handler is attached before the download starts, so the completion event cannot fire
        ' with no handler attached.
        AddHandler client.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted
        Try
            client.DownloadFileAsync(url, aboutPath)
        Catch
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            ' DoEvents lets the label repaint right away, because the UI thread may be busy or
            ' about to exit.
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the about page has been saved. It reads the latest version for each browser build
    ''' from the page, compares it with the registry, and sets CurrentTask.
    ''' </summary>
    Private Sub webclient_DownloadDataCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)


        'HTML-Datei lesen, Update-Check durchführen

        If e.Error IsNot Nothing Then
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End If

        Dim ffstring As Integer
        Dim iestring As Integer

        Dim HTMLdocFlash As String = File.ReadAllText(aboutPath)

        iestring = InStr(HTMLdocFlash, "Internet Explorer ActiveX")
        ffstring = InStr(HTMLdocFlash, "Firefox, Mozilla - NPAPI")

        ' If either label text is missing, the page layout is not what the parsing below expects,
        ' so the check stops here.
        If iestring = 0 Or ffstring = 0 Then
            txt_lbl.Text = "Update-Prüfung zurzeit nicht möglich"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End If



        ' The version is read from the first table cell after each label. InStr with a start
        ' position searches forward from that label.
        Dim TagStringStartIE As Integer = InStr(iestring, HTMLdocFlash, "<td>")
        Dim TagStringEndIE As Integer = InStr(TagStringStartIE, HTMLdocFlash, "</td>")

        Dim TagStringStartFF As Integer = InStr(ffstring, HTMLdocFlash, "<td>")
        Dim TagStringEndFF As Integer = InStr(TagStringStartFF, HTMLdocFlash, "</td>")

        ' For example, if "<td>" is at position 100 and "</td>" at 112, Mid starts at 104 (just
        ' past the tag) with length 112-100-4=8. That yields characters 104 to 111, the cell text
        ' only.
        Dim latestIE = Mid(HTMLdocFlash, TagStringStartIE + 4, TagStringEndIE - TagStringStartIE - 4)
        Dim latestFF = Mid(HTMLdocFlash, TagStringStartFF + 4, TagStringEndFF - TagStringStartFF - 4)


        Dim url2 As New Uri("https://www.adobe.com/de/products/flashplayer/distribution3.html")
        Dim client As New WebClient

        'Check clientseitigen Flash-Version
        Try
            ' GetValue returns the Nothing default when the value is absent, and it throws if the
            ' key cannot be read. The Catch below then chooses task 3.
            Dim clientflashIE As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Macromedia\FlashPlayerActiveX", "Version", Nothing)
            Dim clientflashFF As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Macromedia\FlashPlayerPlugin", "Version", Nothing)
            ' Only when both installed versions exist are they compared as plain strings against
            ' the page's cell text. Any mismatch counts as outdated, without ordering versions.
            If Not clientflashIE Is Nothing And Not clientflashFF Is Nothing Then
                If latestIE = clientflashIE And latestFF = clientflashFF Then 'IE und FF gleich
                    ' When the OS version string contains "6.2.", only the browser-plugin build is
                    ' handled here. The ActiveX case just shows a message and ends, and task 3 is
                    ' narrowed to task 1 below.
                    If InStr(Winver, "6.2.") <> 0 Then
                        txt_lblo.Text = "Die aktuellste Flash-Version für Firefox ist bereits "
                        txt_lblm.Text = "installiert.  Flash für Internet Explorer wird von "
                        txt_lbl.Text = "Windows-Update aktualisiert."
                        System.Windows.Forms.Application.DoEvents()
                        Call Endaction()
                        Exit Sub
                    Else
                        txt_lblm.Text = "Die aktuellste Flash-Version für Firefox"
                        txt_lbl.Text = "und Internet Explorer ist bereits installiert."
                        System.Windows.Forms.Application.DoEvents()
                        Call Endaction()
                        Exit Sub
                    End If
                ElseIf latestIE = clientflashIE And latestFF <> clientflashFF Then 'nur FF zu aktualisieren
                    CurrentTask = 1
                ElseIf latestFF = clientflashFF And latestIE <> clientflashIE Then 'nur IE zu aktualisieren
                    CurrentTask = 2
                    If InStr(Winver, "6.2.") <> 0 Then
                        txt_lblo.Text = "Die aktuellste Flash-Version für Firefox ist bereits "
                        txt_lblm.Text = "installiert.  Flash für Internet Explorer wird von "
                        txt_lbl.Text = "Windows-Update aktualisiert."
                        System.Windows.Forms.Application.DoEvents()
                        Call Endaction()
                        Exit Sub
                    End If
                Else 'beide zu aktualisieren
                    CurrentTask = 3
                    If InStr(Winver, "6.2.") <> 0 Then
                        CurrentTask = 1 ' nur FF
                    End If
                End If
            Else
                CurrentTask = 3 'Keine Flash-Version gefunden - beides updaten / installieren
            End If

        Catch ex As Exception 'beides updaten / installieren
            CurrentTask = 3

        End Try


        ' The distribution page is always downloaded, even when only one installer is needed,
        ' because both URLs are taken from it.
        AddHandler client.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted2
        Try
            client.DownloadFileAsync(url2, distributionPath)
        Catch
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End Try
        txt_lbl.Text = "Flash-Installer wird heruntergeladen..."
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Private Sub webclient_DownloadDataCompleted2(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' Zero means no task was chosen, so nothing is downloaded.
        If CurrentTask = 0 Then
            Call Endaction()
            Exit Sub
        End If
        If e.Error IsNot Nothing Then
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End If
        'HTML-Datei lesen, URL raussammeln, Download starten 
        Dim HTMLdocFlash2 As String = File.ReadAllText(distributionPath)

        ' InStr gives the position where the filename starts. Adding its length (12 here, 10 on
        ' the next line) points just past the name, and that is where the reverse search for the
        ' host prefix begins.
        Dim TagStringEnd1 As Integer = InStr(HTMLdocFlash2, "active_x.msi") + 12
        Dim TagStringEnd2 As Integer = InStr(HTMLdocFlash2, "plugin.msi") + 10

        ' For example, if the prefix is at 50 and "active_x.msi" at 80, the end is 92. Mid(…, 50,
        ' 42) covers characters 50 to 91, which ends at the last letter of the filename. The
        ' result is the full URL.
        Dim Tagstringstart1 As Integer = InStrRev(HTMLdocFlash2, "https://fpdownload.macromedia.com", TagStringEnd1)
        Dim Tagstringstart2 As Integer = InStrRev(HTMLdocFlash2, "https://fpdownload.macromedia.com", TagStringEnd2)

        ' If a filename is missing, its end is just the length added to zero, and the reverse
        ' search can then find no prefix. A zero start for either URL aborts the update.
        If Tagstringstart1 = 0 Or Tagstringstart2 = 0 Then
            txt_lbl.Text = "Update-Prüfung zurzeit nicht möglich"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End If

        Dim VarFileurlie As String = Mid(HTMLdocFlash2, Tagstringstart1, TagStringEnd1 - Tagstringstart1)
        Dim VarFileurlff As String = Mid(HTMLdocFlash2, Tagstringstart2, TagStringEnd2 - Tagstringstart2)

        Dim fileurlie = New Uri(VarFileurlie)
        Dim fileurlff = New Uri(VarFileurlff)

        ' Only URLs with the https scheme and exactly this host, compared without regard to case,
        ' go on to download and install.
        If Not IsInstallerUri(fileurlie) Or Not IsInstallerUri(fileurlff) Then
            txt_lbl.Text = "Update-Prüfung zurzeit nicht möglich"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End If

        Dim client As New WebClient
        ' Single downloads run asynchronously with live progress. Completion goes to the third
        ' handler, which installs the one matching package.
        If CurrentTask = 1 Then 'Start FF-Download
            Try
                client.DownloadFileAsync(fileurlff, tempff)
                AddHandler client.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted3
                AddHandler client.DownloadProgressChanged, AddressOf webclient_DownloadProgress
            Catch
                txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
                System.Windows.Forms.Application.DoEvents()
                Call Endaction()
            End Try

        ElseIf CurrentTask = 2 Then 'Start IE-Download
            Try
                client.DownloadFileAsync(fileurlie, tempie)
                AddHandler client.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted3
                AddHandler client.DownloadProgressChanged, AddressOf webclient_DownloadProgress
            Catch
                txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
                System.Windows.Forms.Application.DoEvents()
                Call Endaction()
            End Try
        ElseIf CurrentTask = 3 Then 'Start Download beider Flash-Versionen
            'Download IE-Version
            Try
                ' Task 3 downloads both files synchronously on the UI thread, so no progress
                ' events arrive. The bar is set by hand: 25 after the first file, 50 after the
                ' second, then 75 and 100 in InstallFlash.
                client.DownloadFile(fileurlie, tempie)
            Catch
                txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
                System.Windows.Forms.Application.DoEvents()
                Call Endaction()
                Exit Sub
            End Try
            pgb_bar1.Value = 25
            Try
                client.DownloadFile(fileurlff, tempff)
            Catch
                txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
                System.Windows.Forms.Application.DoEvents()
                Call Endaction()
                Exit Sub
            End Try
            pgb_bar1.Value = 50
            Call InstallFlash(3)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for an https URI whose host is exactly the installer host.
    ''' </summary>
    Private Function IsInstallerUri(ByVal u As Uri) As Boolean
        Return u.Scheme = Uri.UriSchemeHttps AndAlso String.Equals(u.Host, "fpdownload.macromedia.com", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs msiexec quietly (/i with /qn) on the downloaded package or packages and waits for each
    ''' run to finish. It then writes an auto-update config if none exists, reports the result,
    ''' deletes the temporary files, and calls Endaction.
    ''' </summary>
    Function InstallFlash(ByVal Taskid As Integer)

        txt_lbl.Text = "Flash wird installiert..."
        System.Windows.Forms.Application.DoEvents()

        Dim installproc As New Process
        installproc.StartInfo.Arguments = "/i " & """" & tempie & """" & " /qn"
        installproc.StartInfo.FileName = "msiexec.exe"

        Dim installproc2 As New Process
        installproc2.StartInfo.Arguments = "/i " & """" & tempff & """" & " /qn"
        installproc2.StartInfo.FileName = "msiexec.exe"


        ' Task 1 runs only the plugin package and task 2 only the ActiveX package. Task 3 runs the
        ' ActiveX package first, then the plugin package.
        If Taskid = 1 Then
            installproc2.Start()
            installproc2.WaitForExit()
        ElseIf Taskid = 2 Then
            installproc.Start()
            installproc.WaitForExit()
        ElseIf Taskid = 3 Then
            installproc.Start()
            installproc.WaitForExit()
            pgb_bar1.Value = 75
            installproc2.Start()
            installproc2.WaitForExit()
            pgb_bar1.Value = 100
        End If
        '0 = installiert, 3010 = installiert, Neustart erforderlich
        Dim failed As Boolean = (Taskid <> 1 AndAlso installproc.ExitCode <> 0 AndAlso installproc.ExitCode <> 3010) Or (Taskid <> 2 AndAlso installproc2.ExitCode <> 0 AndAlso installproc2.ExitCode <> 3010)
        ' ExitCode was read above, before Dispose, because it cannot be read after the process is
        ' disposed.
        installproc.Dispose()
        installproc2.Dispose()
        Dim WinDir As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        Dim MacroDir As String
        ' The SysWOW64 folder is preferred when it exists, otherwise System32. The config is
        ' written only if the chosen Flash folder exists.
        If Directory.Exists(WinDir & "\SysWOW64\Macromed\Flash") Then
            MacroDir = WinDir & "\SysWOW64\Macromed\Flash"
        Else
            MacroDir = WinDir & "\System32\Macromed\Flash"
        End If
        If Directory.Exists(MacroDir) = True Then
            ' An existing mms.cfg is left untouched. The two settings are written only to a newly
            ' created file.
            If File.Exists(MacroDir & "\mms.cfg") = False Then
                File.Create(MacroDir & "\mms.cfg").Dispose()
                Dim CFGFILE As New StreamWriter(MacroDir & "\mms.cfg", False)
                CFGFILE.WriteLine("SilentAutoUpdateEnable=1")
                CFGFILE.WriteLine("AutoUpdateDisable=0")
                CFGFILE.Close()

            End If
        End If

        txt_lbl.Text = If(failed, "Installation fehlgeschlagen", "Installation abgeschlossen")
        btn_Update.Enabled = True
        Call cleanup()
        Call Endaction()
    End Function

    ''' <summary>
    ''' Used only for the single-package tasks 1 and 2. Task 3 installs directly from the second
    ''' handler.
    ''' </summary>
    Private Sub webclient_DownloadDataCompleted3(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing Then
            txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
            System.Windows.Forms.Application.DoEvents()
            Call Endaction()
            Exit Sub
        End If
        If CurrentTask = 1 Then
            Call InstallFlash(1)
        ElseIf CurrentTask = 2 Then
            Call InstallFlash(2)
        End If
    End Sub
    ''' <summary>
    ''' Wired only to the asynchronous single downloads. ProgressPercentage stays within the bar's
    ''' 0–100 range set in Form1_Load.
    ''' </summary>
    Private Sub webclient_DownloadProgress(sender As Object, e As DownloadProgressChangedEventArgs)
        pgb_bar1.Value = e.ProgressPercentage
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.pgb_bar1.Maximum = 100
        ' The window title shows the three-part version from ComponentVersion.
        Me.Text = "BRITETRO: PelneVex " & ComponentVersion
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Private Sub Form1_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown


        Try
            ' With no arguments, CommandLineArgs(0) throws, and the outer empty Catch swallows it,
            ' so a normal start just shows the form. "-a" or "/a" repeats the button's work
            ' without user input.
            If Trim(CommandLineArgs(0)) = "-a" Or Trim(CommandLineArgs(0)) = "/a" Then
                'Update-Check und HTML-Datei speichern
                Dim url As New Uri("https://www.adobe.com/de/software/flash/about/")
                Dim client As New WebClient
                Dim fi As New FileInfo(aboutPath)
                btn_Update.Enabled = False
                txt_lbl.Text = ""
                If Not System.IO.Directory.Exists(fi.Directory.FullName) Then
                    System.IO.Directory.CreateDirectory(fi.Directory.FullName)
                End If
                AddHandler client.DownloadFileCompleted, AddressOf webclient_DownloadDataCompleted
                Try
                    client.DownloadFileAsync(url, aboutPath)
                Catch
                    txt_lbl.Text = "Keine Internet-Verbindung verfügbar"
                    System.Windows.Forms.Application.DoEvents()
                    Call Endaction()
                    Exit Sub
                End Try
            End If
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Deletes the temporary files and then either ends the whole process in "-a" or "/a" mode or
    ''' turns the button back on. When there are no arguments, the index lookup throws, and the
    ''' Catch performs the same cleanup and re-enable.
    ''' </summary>
    Function Endaction()
        Try
            Call cleanup()
            If Trim(CommandLineArgs(0)) = "-a" Or Trim(CommandLineArgs(0)) = "/a" Then
                End
            End If
            btn_Update.Enabled = True
        Catch
            Call cleanup()
            btn_Update.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Each deletion has its own Try, so a locked or missing file does not stop the others.
    ''' File.Delete does not throw for a path that does not exist.
    ''' </summary>
    Function cleanup()
        Try
            File.Delete(tempie)
        Catch ex As Exception

        End Try
        Try
            File.Delete(tempff)
        Catch ex As Exception

        End Try
        Try
            File.Delete(aboutPath)
        Catch ex As Exception

        End Try
        Try
            File.Delete(distributionPath)
        Catch ex As Exception
        End Try
    End Function


    Public ReadOnly Property ComponentVersion() As String
        Get
            Dim currentVersion As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Return currentVersion.Major & "." & currentVersion.Minor & "." & currentVersion.Build
        End Get
    End Property
End Class
