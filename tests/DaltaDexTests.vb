''' <summary>
''' Tests the daltaDex form's Flash update against pages written for the proxy and versions set in
''' the registry. Each test clicks the update button, waits for it to finish, and checks the label
''' and the log of served requests and msiexec calls. xUnit builds a new instance for each test. The
''' constructor removes the Macromedia key, serves a default about table and distribution page, and
''' clears the log, so each test starts with no Flash installed.
''' </summary>
Public Class DaltaDexTests
    ''' <summary>
    ''' Both download links are built from this prefix plus "active_x.msi" or "plugin.msi".
    ''' </summary>
    Const Msi As String = "https://fpdownload.macromedia.com/get/flashplayer/current/licensing/win/install_flash_player_32_"
    Const Rows As String = "<tr><td>Internet Explorer ActiveX</td><td>32.0.0.465</td></tr><tr><td>Firefox, Mozilla - NPAPI</td><td>32.0.0.466</td></tr>"
    Const AboutServed As String = "GET https://www.adobe.com/de/software/flash/about/ 200"
    Const DistributionServed As String = "GET https://www.adobe.com/de/products/flashplayer/distribution3.html 200"
    ''' <summary>
    ''' The MSI is expected under the temp path while it installs, and to be gone afterwards.
    ''' </summary>
    ReadOnly InstallIE As String = "msiexec.exe /i " & Path.GetTempPath() & "FlashIE.msi /qn"
    ReadOnly InstallFF As String = "msiexec.exe /i " & Path.GetTempPath() & "FlashFF.msi /qn"

    Public Sub New()
        ' Passing False means a missing key does not throw.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Macromedia", False)
        About(Rows)
        Distribution(Msi & "active_x.msi")
        ' Cleared after the pages are written, so Log holds only what the test itself caused.
        ClearLog()
    End Sub

    Sub About(html As String)
        Page("www.adobe.com/de/software/flash/about/index.html", "<table>" & html & "</table>")
    End Sub

    Sub Distribution(activeX As String)
        Page("www.adobe.com/de/products/flashplayer/distribution3.html", "<a href=""" & activeX & """>IE</a> <a href=""" & Msi & "plugin.msi"">FF</a>")
    End Sub

    Sub Installed(activeX As String, plugin As String)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Macromedia\FlashPlayerActiveX", "Version", activeX)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Macromedia\FlashPlayerPlugin", "Version", plugin)
    End Sub

    ''' <summary>
    ''' A new form for each call; Click returns once the button is enabled again.
    ''' </summary>
    Function Update() As Form
        Return Click(New daltaDex.Form1())
    End Function

    <Fact>
    Sub OpensReady()
        Using form As New daltaDex.Form1()
            AssertOpensReady(form, "BRITETRO: PelneVex")
        End Using
    End Sub

    <Fact>
    Sub InstallsBothWhenNoneIsInstalled()
        Using form = Update()
            Assert.Equal("Installation abgeschlossen", form.Controls("txt_lbl").Text)
        End Using
        ' The expected order is about page, distribution page, both downloads, then the IE install
        ' before the Firefox install.
        Assert.Equal({AboutServed, DistributionServed, "GET " & Msi & "active_x.msi 200", "GET " & Msi & "plugin.msi 200", InstallIE, InstallFF}, Log())
        Assert.False(File.Exists(Path.GetTempPath() & "FlashIE.msi"))
        Assert.False(File.Exists(Path.GetTempPath() & "FlashFF.msi"))
    End Sub

    <Fact>
    Sub InstallsNothingWhenBothAreCurrent()
        Installed("32.0.0.465", "32.0.0.466")
        Using form = Update()
            Assert.Equal("Die aktuellste Flash-Version für Firefox", form.Controls("txt_lblm").Text)
            Assert.Equal("und Internet Explorer ist bereits installiert.", form.Controls("txt_lbl").Text)
        End Using
        ' When both versions match, not even the distribution page is fetched.
        Assert.Equal({AboutServed}, Log())
    End Sub

    <Fact>
    Sub InstallsOnlyTheOutdatedFirefoxPlugin()
        Installed("32.0.0.465", "31.0.0.1")
        Using form = Update()
            Assert.Equal("Installation abgeschlossen", form.Controls("txt_lbl").Text)
        End Using
        Assert.Equal({AboutServed, DistributionServed, "GET " & Msi & "plugin.msi 200", InstallFF}, Log())
    End Sub

    <Fact>
    Sub ReportsWhatStopsTheUpdate()
        ' A table missing either the ActiveX row or the Firefox row stops the check after the
        ' about page.
        For Each html In {"<tr><td>Safari</td><td>32.0.0.465</td></tr>", "<tr><td>Internet Explorer ActiveX</td><td>32.0.0.465</td></tr>"}
            About(html)
            Using form = Update()
                Assert.Equal("Update-Prüfung zurzeit nicht möglich", form.Controls("txt_lbl").Text)
            End Using
        Next
        About(Rows)
        ' Both cases are rejected after the distribution page and nothing is downloaded. The first
        ' is a host that only begins with the download host's name; the second is an IE link
        ' pointing at plugin.msi.
        For Each activeX In {"https://fpdownload.macromedia.com.example.net/install_flash_player_32_active_x.msi", Msi & "plugin.msi"}
            Distribution(activeX)
            Using form = Update()
                Assert.Equal("Update-Prüfung zurzeit nicht möglich", form.Controls("txt_lbl").Text)
            End Using
        Next
        Dim proxy = Net.WebRequest.DefaultWebProxy
        ' With no reachable proxy, the run adds nothing to the log and is reported as having no
        ' connection.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", 9) ' nothing answers there
        Try
            Using form = Update()
                Assert.Equal("Keine Internet-Verbindung verfügbar", form.Controls("txt_lbl").Text)
            End Using
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
        ' Two about-only runs, then an about and distribution pair for each rejected link.
        Assert.Equal({AboutServed, AboutServed, AboutServed, DistributionServed, AboutServed, DistributionServed}, Log())
    End Sub

    <Fact>
    Sub InstallsUnattendedAndEnds()
        ' Nothing is installed here, so both MSIs must be installed; the GET lines are left out of
        ' the comparison.
        Assert.True(RunUnattended("daltaDex.exe"))
        Assert.Equal({InstallIE, InstallFF}, Log().Where(Function(line) line.StartsWith("msiexec")))
    End Sub
End Class
