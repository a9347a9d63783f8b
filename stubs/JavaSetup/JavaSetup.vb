' Stand-in for the Java offline installer that javadl.sun.com serves: writes its arguments to $STUB_LOG.
Module JavaSetup
    Sub Main(args As String())
        IO.File.AppendAllText(Environment.GetEnvironmentVariable("STUB_LOG"), "JavaSetup.exe " & String.Join(" ", args) & vbLf)
    End Sub
End Module
