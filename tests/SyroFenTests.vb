''' <summary>
''' Tests the syroFen form's Java update. The form reads the download page, takes the BundleId from
''' the offline link, compares it with the one recorded in the registry, and on a difference
''' downloads, uninstalls the old JREs, runs the installer, and records the id. The constructor
''' removes the key, serves the offline link, and clears the log before each test.
''' </summary>
Public Class SyroFenTests
    Const Key As String = "HKEY_LOCAL_MACHINE\Software\lanverixJavaUpdate"
    Const PageServed As String = "GET https://www.java.com/de/download/manual.jsp 200"
    ''' <summary>
    ''' Expected uninstall: 32-bit JREs only, leaving development kits and SDKs in place.
    ''' </summary>
    Const Uninstall As String = "wmic.exe product where name like 'Java%' and packagename like 'jre%' and not name like '%64-bit%' and not name like '% Development %' and not name like '% SDK %' call uninstall /nointeractive"
    ''' <summary>
    ''' The link is found by its title text and its href; the expected recorded id is 245479.
    ''' </summary>
    Const Offline As String = "<a title=""Download der Java-Software für Windows Offline"" href=""https://javadl.sun.com/webapps/download/AutoDL?BundleId=245479"">"
    ReadOnly Installer As String = Path.GetTempPath() & "JavaSetup.exe"

    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree("Software\lanverixJavaUpdate", False)
        Manual(Offline)
        ClearLog()
    End Sub

    Sub Manual(html As String)
        Page("www.java.com/de/download/manual.jsp", html)
    End Sub

    Function Update() As Form
        Return Click(New syroFen.Form1())
    End Function

    <Fact>
    Sub OpensReady()
        Using form As New syroFen.Form1()
            AssertOpensReady(form, "BRITETRO: PriveTro")
        End Using
    End Sub

    <Fact>
    Sub InstallsWhenNoBundleIsRecorded()
        Using form = Update()
            Assert.Equal("Installation abgeschlossen", form.Controls("txt_lbl").Text)
        End Using
        ' The uninstall runs before the silent (/s) install; the id is written, and the installer
        ' is deleted, only after success.
        Assert.Equal({PageServed, "GET https://javadl.sun.com/webapps/download/AutoDL?BundleId=245479 200", Uninstall, "JavaSetup.exe /s"}, Log())
        Assert.Equal("245479", Registry.GetValue(Key, "BundleID", Nothing))
        Assert.False(File.Exists(Installer))
    End Sub

    <Fact>
    Sub InstallsNothingWhenTheBundleIsRecorded()
        Registry.SetValue(Key, "BundleID", "245479")
        Using form = Update()
            ' An equal recorded id ends the run after fetching the page.
            Assert.Equal("Die aktuellste Java-Version ist bereits installiert", form.Controls("txt_lbl").Text)
        End Using
        Assert.Equal({PageServed}, Log())
    End Sub

    <Fact>
    Sub ReportsWhatStopsTheUpdate()
        ' Neither a link without the offline title nor the title without a link can be checked.
        Manual("<a href=""https://javadl.sun.com/webapps/download/AutoDL?BundleId=245479"">Windows</a>")
        Using form = Update()
            Assert.Equal("Update-Prüfung zurzeit nicht möglich", form.Controls("txt_lbl").Text)
        End Using
        Manual("<h2>Download der Java-Software für Windows Offline</h2>")
        Using form = Update()
            Assert.Equal("Update-Prüfung zurzeit nicht möglich", form.Controls("txt_lbl").Text)
        End Using
        ' The download of BundleId=1 is expected to fail, reported as no connection, with the
        ' progress bar back at 0.
        Manual("Download der Java-Software für Windows Offline <a href=""https://javadl.sun.com/webapps/download/AutoDL?BundleId=1"">")
        Using form = Update()
            Assert.Equal("Keine Internet-Verbindung verfügbar", form.Controls("txt_lbl").Text)
            Assert.Equal(0, CType(form.Controls("pgb_bar1"), ProgressBar).Value)
        End Using
        ' None of these three runs reaches wmic or the installer.
        Assert.DoesNotContain(Log(), Function(line) Not line.StartsWith("GET"))
        Manual(Offline)
        ' A nonzero installer exit must be reported as failed and must leave no BundleID recorded.
        Environment.SetEnvironmentVariable("STUB_JAVASETUP_EXIT", "1603")
        Try
            Using form = Update()
                Assert.Equal("Installation fehlgeschlagen", form.Controls("txt_lbl").Text)
            End Using
        Finally
            Environment.SetEnvironmentVariable("STUB_JAVASETUP_EXIT", Nothing)
        End Try
        Assert.Null(Registry.GetValue(Key, "BundleID", Nothing))
    End Sub

    <Fact>
    Sub InstallsUnattendedAndEnds()
        Assert.True(RunUnattended("syroFen.exe"))
        Assert.Equal({Uninstall, "JavaSetup.exe /s"}, Log().Where(Function(line) Not line.StartsWith("GET")))
    End Sub
End Class
