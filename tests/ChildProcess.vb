''' <summary>
''' Jobs that end the program (quit, end of game) run in a child copy of the test exe: Main runs
''' the named scenario, and the parent reads its exit code and output.
''' </summary>
Public Module ChildProcess
    Public Function Main(ByVal args As String()) As Integer
        GetType(ChildProcess).Assembly.GetType(args(0)).GetMethod(args(1)).Invoke(Nothing, Nothing)
        Console.WriteLine("the scenario returned without ending the program")
        Return 2
    End Function

    ''' <summary>Runs Type.Method in a child process; returns its exit code and what it printed.</summary>
    Public Function RunChild(ByVal tScenario As Type, ByVal szMethod As String, ByRef szOutput As String) As Integer
        Dim psiChild As New ProcessStartInfo("mono", """" & GetType(ChildProcess).Assembly.Location & """ " & tScenario.FullName & " " & szMethod)
        psiChild.UseShellExecute = False
        psiChild.RedirectStandardOutput = True
        psiChild.EnvironmentVariables("MONO_IOMAP") = "all"
        Using prcChild As Process = Process.Start(psiChild)
            Dim tskOutput As Threading.Tasks.Task(Of String) = prcChild.StandardOutput.ReadToEndAsync()
            Dim bEnded As Boolean = prcChild.WaitForExit(180000)
            If Not bEnded Then prcChild.Kill()
            szOutput = tskOutput.Result
            Return If(bEnded, prcChild.ExitCode, -1)
        End Using
    End Function
End Module
