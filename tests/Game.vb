Imports System.Reflection
Imports System.Threading

' The children run one at a time: the game's own timing is real time, which a busy machine stretches.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program as a player does: the setup window's controls, the game window's keys and
''' mouse, and the program's own game loop. MainEngine's routines and
''' fields are Private, so they are reached by reflection.
''' </summary>
Public Module Game
    Public ReadOnly tEngine As Type = GetType(ZaltaRel.GameForm).Assembly.GetType("ZaltaRel.MainEngine")
    Private Const BF As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private WithEvents tmrBreak As System.Windows.Forms.Timer    ' ends the game loop after iStopAt ticks, a tick a frame
    Private iTicks, iStopAt As Integer

#Region "Child process"
    Public bInChild As Boolean      ' this copy is the child that plays a test's steps

    ''' <summary>
    ''' Plays a test's steps in a child copy of the test exe, so the program starts from its own
    ''' folder with fresh state; a failure there fails the test with the child's output.
    ''' bEnds: the steps end the program (quit, end of game), as End does, with exit code 0.
    ''' </summary>
    Public Sub Play(ByVal oTest As Object, ByVal actSteps As Action, Optional ByVal bEnds As Boolean = False, <Runtime.CompilerServices.CallerMemberName> Optional ByVal szTest As String = "")
        If bInChild Then
            actSteps()
            If bEnds Then Console.WriteLine("The program did not end.") : Environment.Exit(4)
            Exit Sub
        End If
        Dim szOutput As String = ""
        Dim iExit As Integer = ChildProcess.RunChild(oTest.GetType(), szTest, szOutput)
        Assert.True(iExit = 0, "exit code " & iExit & ": " & szOutput)
    End Sub
#End Region

#Region "Module state"
    Public Function Field(ByVal szName As String) As Object
        Return tEngine.GetField(szName, BF).GetValue(Nothing)
    End Function

    Public Sub SetField(ByVal szName As String, ByVal oValue As Object)
        tEngine.GetField(szName, BF).SetValue(Nothing, oValue)
    End Sub

    ''' <summary>A field of a structure held in a module field, e.g. Member("Player", "iHealth").</summary>
    Public Function Member(ByVal szField As String, ByVal szMember As String) As Object
        Dim oBox As Object = Field(szField)
        Return oBox.GetType().GetField(szMember, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(oBox)
    End Function

    Public Sub SetMember(ByVal szField As String, ByVal szMember As String, ByVal oValue As Object)
        Dim oBox As ValueType = Field(szField)      ' a ValueType, not an Object, so VB sets the box itself and not a copy
        oBox.GetType().GetField(szMember, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).SetValue(oBox, oValue)
        SetField(szField, oBox)
    End Sub

    Public Function CallSub(ByVal szName As String, ByVal ParamArray oArgs() As Object) As Object
        Return tEngine.GetMethod(szName, BF).Invoke(Nothing, oArgs)
    End Function

    ''' <summary>Writes levels\zz_szLevel, a copy of the level with szOld replaced by szNew, and returns its name; the caller deletes it.</summary>
    Public Function LevelVariant(ByVal szLevel As String, ByVal szOld As String, ByVal szNew As String) As String
        Dim szDir As String = IO.Path.Combine(Application.StartupPath, "levels")
        Dim szText As String = IO.File.ReadAllText(IO.Path.Combine(szDir, szLevel))
        Assert.Contains(szOld, szText)
        IO.File.WriteAllText(IO.Path.Combine(szDir, "zz_" & szLevel), szText.Replace(szOld, szNew))
        Return "zz_" & szLevel
    End Function
#End Region

#Region "Start and frames"
    Public ReadOnly Property Window As ZaltaRel.GameForm
        Get
            Return Application.OpenForms.OfType(Of ZaltaRel.GameForm)().FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' Starts a level from a new setup window as the player does: options named with + are
    ''' checked, with - unchecked; then New game (or Continue), the intro ends at its timer tick,
    ''' Create_All builds the level and the loop runs a frame.
    ''' </summary>
    Public Function Start(ByVal szLevel As String, Optional ByVal szOptions As String = "", Optional ByVal iHardness As Integer = 2, Optional ByVal bContinue As Boolean = False) As ZaltaRel.SetupForm
        If tmrBreak Is Nothing Then tmrBreak = New System.Windows.Forms.Timer With {.Interval = 1, .Enabled = True}
        If Field("Engine") IsNot Nothing AndAlso Field("bDoLoop") Then CallSub("Engine_LevelUnLoad")
        Dim frmSetup As New ZaltaRel.SetupForm
        frmSetup.cboLevel.SelectedItem = szLevel
        frmSetup.cboHardness.SelectedIndex = iHardness - 1
        For Each szOption As String In szOptions.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim iItem As Integer = frmSetup.lstOptions.Items.IndexOf(szOption.Trim().Substring(1))
            frmSetup.lstOptions.SetItemChecked(iItem, szOption.Trim().StartsWith("+"))
        Next
        frmSetup.Show()
        iStopAt = iTicks + 1
        If bContinue Then frmSetup.btnContinue.PerformClick() Else frmSetup.btnNewGame.PerformClick()
        Pump(Function() Window.VideoTimer.Enabled = False)
        Return frmSetup
    End Function

    ''' <summary>Runs the program's own game loop for about iFrames frames.</summary>
    Public Sub Frames(Optional ByVal iFrames As Integer = 1)
        iStopAt = iTicks + iFrames
        SetField("bQuitLoop", False)
        CallSub("Engine_GameLoop")
    End Sub

    ''' <summary>Pumps window messages until the condition holds (or 20 seconds pass).</summary>
    Public Sub Pump(ByVal fnDone As Func(Of Boolean))
        Dim swWait As Stopwatch = Stopwatch.StartNew()
        Do Until fnDone() OrElse swWait.ElapsedMilliseconds > 20000
            Application.DoEvents()
            Thread.Sleep(1)
        Loop
    End Sub

    Private Sub tmrBreak_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrBreak.Tick
        iTicks += 1
        If iTicks >= iStopAt Then SetField("bQuitLoop", True)
    End Sub
#End Region

#Region "Keys and mouse, given to the game window"
    Private Sub Raise(ByVal szEvent As String, ByVal eArgs As EventArgs)
        GetType(Control).GetMethod(szEvent, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Window, New Object() {eArgs})
    End Sub

    Public Sub KeyDown(ByVal kKey As Keys)
        Raise("OnKeyDown", New KeyEventArgs(kKey))
    End Sub

    Public Sub KeyUp(ByVal kKey As Keys)
        Raise("OnKeyUp", New KeyEventArgs(kKey))
    End Sub

    ''' <summary>Posts a key-down message to the game window as Mono does for X input: the X keycode in bits 16-23 of LParam.</summary>
    Public Sub PostKeyDown(ByVal iVirtualKey As Integer, ByVal iXKeycode As Integer)
        Dim tMsg As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.Msg")
        Dim miPost As MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BF, Nothing, {GetType(IntPtr), tMsg, GetType(IntPtr), GetType(IntPtr)}, Nothing)
        miPost.Invoke(Nothing, {Window.Handle, [Enum].ToObject(tMsg, &H100), New IntPtr(iVirtualKey), New IntPtr(iXKeycode << 16)})
    End Sub

    ''' <summary>Holds a key down for some frames, then lets it go.</summary>
    Public Sub Press(ByVal kKey As Keys, Optional ByVal iFrames As Integer = 1)
        KeyDown(kKey)
        Frames(iFrames)
        KeyUp(kKey)
        Frames(1)
    End Sub

    Public Sub MouseMove(ByVal iX As Integer, ByVal iY As Integer)
        Raise("OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, iX, iY, 0))
    End Sub

    Public iMouseX As Integer       ' where the tests last put the cursor across

    ''' <summary>Runs frames, ten at a time, until the condition holds or iMaxFrames pass.</summary>
    Public Function FramesUntil(ByVal fnDone As Func(Of Boolean), ByVal iMaxFrames As Integer) As Boolean
        For i As Integer = 1 To iMaxFrames \ 10
            If fnDone() Then Return True
            Frames(10)
        Next
        Return fnDone()
    End Function

    ''' <summary>The turn, in radians, that would face the player toward (x, z).</summary>
    Public Function TurnToward(ByVal sngX As Single, ByVal sngZ As Single) As Double
        Dim vPos As Object = Field("vPos")
        Return Math.IEEERemainder(Math.Atan2(sngX - vPos.x, sngZ - vPos.z) - Field("vAngle").x, 2 * Math.PI)
    End Function

    ''' <summary>Levels the view with the mouse, keeping the cursor at iMouseX: down against the pitch stop (0.9), then up by as much; the cursor ends half way down.</summary>
    Public Sub LevelView()
        Dim iY As Integer = Window.ClientSize.Height \ 2
        MouseMove(iMouseX, iY - 450) : Frames(10)
        MouseMove(iMouseX, iY + 450) : Frames(10)
        MouseMove(iMouseX, iY) : Frames(10)
    End Sub

    ''' <summary>Levels the view, then turns it with the mouse until it faces (x, z).</summary>
    Public Sub AimAt(ByVal sngX As Single, ByVal sngZ As Single)
        LevelView()
        For iTry As Integer = 1 To 6
            Dim dTurn As Double = TurnToward(sngX, sngZ)
            If Math.Abs(dTurn) < 0.005 Then Exit For
            iMouseX += CInt(dTurn * 500)
            MouseMove(iMouseX, Window.ClientSize.Height \ 2)
            Frames(10)
        Next
    End Sub

    Public Sub Click(ByVal mbButton As MouseButtons, Optional ByVal iFrames As Integer = 1)
        Raise("OnMouseDown", New MouseEventArgs(mbButton, 1, 0, 0, 0))
        Frames(iFrames)
        Raise("OnMouseUp", New MouseEventArgs(mbButton, 1, 0, 0, 0))
        Frames(1)
    End Sub
#End Region

End Module
