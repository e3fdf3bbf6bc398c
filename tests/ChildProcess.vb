''' <summary>
''' A test's steps run in a child copy of the test exe (Game.Play): Main plays the named test,
''' and the parent reads its exit code and output.
''' </summary>
Public Module ChildProcess
    <STAThread>
    Public Function Main(ByVal args As String()) As Integer
        Game.bInChild = True
        Dim tTest As Type = GetType(ChildProcess).Assembly.GetType(args(0))
        Try
            tTest.GetMethod(args(1)).Invoke(Activator.CreateInstance(tTest), Nothing)
        Catch ex As Reflection.TargetInvocationException
            Console.WriteLine(ex.InnerException.ToString())
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>Runs the test Type.Method in a child process; returns its exit code and what it printed.</summary>
    Public Function RunChild(ByVal tTest As Type, ByVal szMethod As String, ByRef szOutput As String) As Integer
        Dim psiChild As New ProcessStartInfo("mono", "--debug """ & New Uri(GetType(ChildProcess).Assembly.CodeBase).LocalPath & """ " & tTest.FullName & " " & szMethod)
        psiChild.UseShellExecute = False
        psiChild.RedirectStandardOutput = True
        psiChild.RedirectStandardError = True
        psiChild.EnvironmentVariables("MONO_IOMAP") = "all"
        Using prcChild As Process = Process.Start(psiChild)
            Dim tskOutput As Threading.Tasks.Task(Of String) = prcChild.StandardOutput.ReadToEndAsync()
            Dim tskErrors As Threading.Tasks.Task(Of String) = prcChild.StandardError.ReadToEndAsync()
            Dim bEnded As Boolean = prcChild.WaitForExit(180000)
            If Not bEnded Then prcChild.Kill()
            szOutput = tskOutput.Result & tskErrors.Result
            Return If(bEnded, prcChild.ExitCode, -1)
        End Using
    End Function
End Module
