' Helpers for tests run under stubs/run: the pages that the stand-in proxy serves, its log, the forms.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Stubs

    ' Writes the file that the proxy serves for https://<url>.
    Sub Page(url As String, html As String)
        Dim file = Path.Combine(Environment.GetEnvironmentVariable("STUB_SITES"), url)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, html)
    End Sub

    ' The requests the proxy served and the calls of the stand-in programs, since the last ClearLog.
    Function Log() As String()
        Return IO.File.ReadAllLines(Environment.GetEnvironmentVariable("STUB_LOG"))
    End Function

    Sub ClearLog()
        IO.File.WriteAllText(Environment.GetEnvironmentVariable("STUB_LOG"), "")
    End Sub

    Sub AssertOpensReady(form As Form, title As String)
        form.Show()
        Assert.Equal(title & " " & form.GetType().Assembly.GetName().Version.ToString(3), form.Text)
        Assert.Equal("Bereit zur Update-Prüfung", form.Controls("txt_lbl").Text)
        Assert.True(form.Controls("btn_Update").Enabled)
    End Sub

    ' Shows the form, clicks its update button and waits until the button is enabled again.
    Function Click(form As Form) As Form
        form.Show()
        Dim button = CType(form.Controls("btn_Update"), Button)
        button.PerformClick()
        Dim deadline = Now.AddSeconds(30)
        While Not button.Enabled And Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.True(button.Enabled)
        Return form
    End Function

    ' Runs the program (beside the tests, not xunit's shadow copy) with -a as a child process; True when it ends by itself.
    ' Under Mono the single-instance pipe now and then closes the child's X connection at its start, before any
    ' request ("Could not open display"): such a start is made again.
    Function RunUnattended(program As String) As Boolean
        For attempt = 1 To 3
            Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) & """ -a") With {.UseShellExecute = False, .RedirectStandardError = True}
            Using child = Process.Start(start)
                Dim errors = child.StandardError.ReadToEndAsync()
                If Not child.WaitForExit(60000) Then Return False
                If Not errors.Result.Contains("Could not open display") Then Return True
            End Using
        Next
        Return False
    End Function
End Module
