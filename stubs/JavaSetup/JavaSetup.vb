' Stand-in for the Java offline installer that javadl.sun.com serves: writes its arguments to $STUB_LOG
' and ends with the exit code in $STUB_JAVASETUP_EXIT (0 when unset), as a failed install would.
Module JavaSetup
    Function Main(args As String()) As Integer
        IO.File.AppendAllText(Environment.GetEnvironmentVariable("STUB_LOG"), "JavaSetup.exe " & String.Join(" ", args) & vbLf)
        Return CInt(Val(Environment.GetEnvironmentVariable("STUB_JAVASETUP_EXIT")))
    End Function
End Module
