Imports System.IO
Imports System.Threading

''' <summary>The start: Sub Main, the setup window, the game window and its videos.</summary>
Public Class StartTests

    <Fact>
    Public Sub SubMain_OpensTheSetupWindow()
        Dim thrMain As New Thread(Sub() Game.CallSub("Main", New Object() {New String() {}}))
        thrMain.SetApartmentState(ApartmentState.STA)
        thrMain.IsBackground = True
        thrMain.Start()
        Dim frmSetup As ZaltaRel.SetupForm = Nothing
        Dim swWait As Stopwatch = Stopwatch.StartNew()
        Do While frmSetup Is Nothing AndAlso swWait.ElapsedMilliseconds < 20000
            Thread.Sleep(50)
            frmSetup = Application.OpenForms.OfType(Of ZaltaRel.SetupForm)().FirstOrDefault()
        Loop
        Assert.NotNull(frmSetup)
        Assert.True(frmSetup.cboLevel.Items.Count >= 2)
        frmSetup.Invoke(Sub() frmSetup.Hide())
    End Sub

End Class
