Imports System.Drawing

''' <summary>The pick-mode editor (F11), AddModel (Q), the copies to the clipboard (M, P) and the debug overlays.</summary>
Public Class EditorTests

#Region "Helpers"
    ''' <summary>Q opens AddModel; the player fills it and presses OK (or cancel), returns to the game window and left-clicks.</summary>
    Private Shared Sub AddModel(ByVal szFile As String, Optional ByVal szOffset As String = "0 0 0", Optional ByVal szRotation As String = "0 0 0", Optional ByVal szScale As String = "1 1 1", Optional ByVal bPhysics As Boolean = False, Optional ByVal bCancel As Boolean = False)
        Game.LevelView()                                ' the cursor at the top, in the sky: the click picks nothing, so the model goes to its offset
        Game.MouseMove(Game.iMouseX, 0)
        ' Ten frames let the view settle after the cursor moves, so the later click picks against
        ' the levelled view.
        Game.Frames(10)
        Game.Press(Keys.Q)
        ' Pressing Q for one frame opens the dialog; First() throws if no AddModel form is open,
        ' which fails the test at this step.
        Dim frmAdd As ZaltaRel.AddModel = Application.OpenForms.OfType(Of ZaltaRel.AddModel)().First()
        ' The engine stays disabled while the dialog is open; OK and Cancel both enable it again,
        ' as the check after the button shows.
        Assert.False(Game.Field("bEnableEngine"))
        frmAdd.txtFile.Text = szFile
        frmAdd.txtOffset.Text = szOffset
        frmAdd.txtRotation.Text = szRotation
        frmAdd.txtScale.Text = szScale
        frmAdd.chkPhysics.Checked = bPhysics
        If bCancel Then frmAdd.btnCancel.PerformClick() Else frmAdd.btnOK.PerformClick()
        Assert.True(Game.Field("bEnableEngine"))
        ' Focus goes back to the game window, as when the player returns to it, before the click.
        Game.Window.Focus()
        ' After Cancel this click only picks. After OK it places the model and picks it, so
        ' callers can read MeshPick.iPickedMesh straight after.
        Game.Click(MouseButtons.Left)
    End Sub

    ''' <summary>Pixels of the frame on screen in the box that the test accepts by colour.</summary>
    Private Shared Function Pixels(ByVal rcBox As Rectangle, ByVal fnColour As Func(Of Color, Boolean)) As Integer
        ' The engine writes the current frame to a temp file, which is read back as a bitmap.
        Dim szFile As String = IO.Path.GetTempFileName()
        Game.Field("Engine").Screenshot(szFile, 0)
        ' Using disposes the bitmap before the delete below, so the file is no longer held open.
        Using bmpShot As New Bitmap(szFile)
            ' Right and Bottom are exclusive. For Rectangle(10, 40, 300, 70), x runs 10 to 309 and
            ' y runs 40 to 109, which is 21000 pixels tested.
            For x As Integer = rcBox.Left To rcBox.Right - 1
                For y As Integer = rcBox.Top To rcBox.Bottom - 1
                    ' The count builds up in the function's own return variable, which starts at
                    ' 0.
                    If fnColour(bmpShot.GetPixel(x, y)) Then Pixels += 1
                Next
            Next
        End Using
        IO.File.Delete(szFile)
    End Function

    ''' <summary>The time the own profiler shows for a section, or Nothing when the name is not registered.</summary>
    Private Shared Function ShownMs(ByVal szName As String) As Object
        ' colSections is a private shared dictionary of Profiler, keyed by section name, so it is
        ' read by reflection.
        Dim dicSections As IDictionary = GetType(ZaltaRel.Profiler).GetField("colSections", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        ' Returning Nothing rather than 0 lets callers tell a name that was never registered from
        ' a section timed at zero.
        If Not dicSections.Contains(szName) Then Return Nothing
        ' The value comes back boxed, so callers compare it directly or convert it, as the
        ' profiler tests do.
        Return dicSections(szName).GetType().GetField("dShownMs").GetValue(dicSections(szName))
    End Function

    ''' <summary>
    ''' This is the top-left box where pick mode draws its green editor text.
    ''' </summary>
    Private Shared ReadOnly rcEditorText As New Rectangle(10, 40, 300, 70)
    ''' <summary>
    ''' Only strongly green pixels count, with G above 200 and both R and B below 60, so the frame's
    ''' other colours are not counted.
    ''' </summary>
    Private Shared ReadOnly fnGreen As Func(Of Color, Boolean) = Function(c) c.G > 200 And c.R < 60 And c.B < 60
#End Region

    <Fact>
    Public Sub F11_SwitchesPickMode_EditorTextShowsThePickedModel()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode")
                          Assert.False(Game.Field("bEngineModePick"))
                          Game.Press(Keys.F11)
                          Assert.True(Game.Field("bEngineModePick"))
                          ' Pick mode is on but no mesh is picked, so no green text is drawn yet.
                          Assert.Equal(0, Pixels(rcEditorText, fnGreen))       ' nothing picked yet
                          AddModel("models\crate.x")
                          ' Two frames give the editor text time to be drawn for the newly picked
                          ' mesh.
                          Game.Frames(2)
                          ' More than 100 green pixels shows that the text is on screen; leaving
                          ' pick mode clears it again.
                          Assert.True(Pixels(rcEditorText, fnGreen) > 100)
                          Game.Press(Keys.F11)
                          Assert.False(Game.Field("bEngineModePick"))
                          Assert.Equal(0, Pixels(rcEditorText, fnGreen))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Q_AddModel_NextLeftClickCreatesThePickedMesh()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode")
                          ' The mesh count before any add. New meshes are appended, so the first
                          ' new one takes index iMeshes.
                          Dim iMeshes As Integer = Game.Field("intNumMeshes")
                          AddModel("models\crate.x", bCancel:=True)                 ' cancel: the click picks, nothing is made
                          ' CreateMeshBuffer.bInBuffer is checked false after each add, so no mesh
                          ' creation is left half done.
                          Assert.False(Game.Member("CreateMeshBuffer", "bInBuffer"))
                          Assert.Equal(iMeshes, CInt(Game.Field("intNumMeshes")))
                          ' Offset, rotation in degrees, scale and physics are each checked below
                          ' against the created mesh.
                          AddModel("models\crate.x", "1 2 3", "0 90 0", "2 2 2", bPhysics:=True)
                          Assert.False(Game.Member("CreateMeshBuffer", "bInBuffer"))
                          Assert.Equal(iMeshes + 1, CInt(Game.Field("intNumMeshes")))
                          ' The new mesh is picked at once, at the index it was appended at.
                          Assert.Equal(iMeshes, CInt(Game.Member("MeshPick", "iPickedMesh")))
                          Dim oMesh As Object = Game.Field("Mesh")(iMeshes), oMeshes As Object = Game.Field("Meshes")(iMeshes)
                          ' The first new id in this level is 9900.
                          Assert.Equal(9900, CInt(oMesh.intId))
                          Assert.Equal("models\crate.x", oMesh.szFileName)
                          Assert.True(oMesh.bNewlyCreated And oMesh.bTouched)
                          ' The 90 degrees given in the dialog are stored as radians, PI/2 ≈
                          ' 1.5708, compared to four decimals.
                          Assert.Equal(Math.PI / 2, oMeshes.GetRotation.y, 4)
                          Assert.Equal(2.0!, CSng(oMeshes.GetScale.x))
                          ' With physics checked the mesh gets a nonzero physics handle. The
                          ' barrel, added without it, gets 0.
                          Assert.NotEqual(0, CInt(Game.Field("lPhyMeshes")(iMeshes)))
                          AddModel("models\barrel.x")
                          ' Ids go up by one for each model added: 9900, then 9901.
                          Assert.Equal(9901, CInt(Game.Field("Mesh")(iMeshes + 1).intId))
                          Assert.Equal(0, CInt(Game.Field("lPhyMeshes")(iMeshes + 1)))
                          Game.Start("03_campgate.xml", "-Real game mode,+Pick mode")     ' new ids stay above the level's (up to 20062)
                          ' Start shows a new setup window, so focus must return to the game
                          ' window before the next add.
                          Game.Window.Focus()
                          AddModel("models\crate.x")
                          ' The highest level id is 20062, so the next new id is 20063.
                          Assert.Equal(20063, CInt(Game.Field("Mesh")(CInt(Game.Member("MeshPick", "iPickedMesh"))).intId))
                          Dim szLevel As String = Game.LevelVariant("00_prison.xml", "<mesh id=""1"" ", "<mesh id=""9900"" ")   ' a level id equal to the first new id
                          Game.Start(szLevel, "-Real game mode,+Pick mode")
                          ' The level is already loaded, so its temporary copy is deleted at once,
                          ' as LevelVariant requires of its caller.
                          IO.File.Delete(IO.Path.Combine(Application.StartupPath, "levels", szLevel))
                          Game.Window.Focus()
                          AddModel("models\crate.x")
                          ' 9900 is taken by the level's own mesh, so the added model skips to
                          ' 9901.
                          Assert.Equal(9901, CInt(Game.Field("Mesh")(CInt(Game.Member("MeshPick", "iPickedMesh"))).intId))
                      End Sub)
    End Sub

    <Fact>
    Public Sub ShotAtAnAddedModel_HitsNoLevelMesh()
        Game.Play(Me, Sub()
                          ' No actors are loaded, so nothing else in the level reacts to the shot.
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode,+No actors")
                          AddModel("models\crate.x", "0 1.3 -5")                   ' an added mesh has no tag
                          ' Leaving pick mode makes the left click fire a shot instead of picking.
                          Game.Press(Keys.F11)
                          ' This waits up to 300 frames, checked every ten, until the player's
                          ' drawing animation has ended and a shot can be fired.
                          FramesUntil(Function() Not Game.Member("Player", "bPlayerDrawing"), 300)
                          Game.AimAt(0, -10)
                          Game.Click(MouseButtons.Left)
                          Game.Frames(10)
                          Assert.Equal(0, CInt(Game.Field("Mesh")(0).MMaterial.sSound.lChannel))     ' mesh 0, the floor, plays no dirt sound
                      End Sub)
    End Sub

    <Fact>
    Public Sub RightShiftClick_PicksTheMeshUnderTheCursor()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode")
                          ' The cursor in the middle of a level view; the player 4 in front of the crate (mesh 106, 2 x 2 x 2, at (6,1,12)).
                          Game.iMouseX = Game.Window.ClientSize.Width \ 2
                          Game.LevelView()
                          Dim sngYaw As Single = Game.Field("vAngle").x
                          ' The body is put 4 units behind the crate along the view's yaw. With
                          ' yaw 0 it goes to (6 - 0, 1, 12 - 4) = (6, 1, 8), facing +z toward the
                          ' crate.
                          Game.Field("Physics").SetBodyPosition(Game.Field("lPhyPlayer")(1), 6 - 4 * Math.Sin(sngYaw), 1.0F, 12 - 4 * Math.Cos(sngYaw))
                          ' Ten frames let the moved body carry the view before the pick.
                          Game.Frames(10)
                          ' A left click with right Shift held picks the mesh under the cursor.
                          Game.KeyDown(Keys.RShiftKey)
                          Game.Click(MouseButtons.Left)
                          Game.KeyUp(Keys.RShiftKey)
                          ' Helper_GetMeshIndexFromID turns the level id 106 into its index in the
                          ' mesh list.
                          Assert.Equal(CInt(Game.CallSub("Helper_GetMeshIndexFromID", 106)), CInt(Game.Member("MeshPick", "iPickedMesh")))
                          ' The water (y -10, under the land) is no mesh of the level's list: looking down at it picks nothing.
                          Game.Field("Physics").SetBodyPosition(Game.Field("lPhyPlayer")(1), 0.0F, -8.0F, 80.0F)
                          ' Moving the cursor to the bottom edge pitches the view down toward the
                          ' water.
                          Game.MouseMove(Game.iMouseX, Game.Window.ClientSize.Height) : Game.Frames(3)
                          Game.KeyDown(Keys.RShiftKey)
                          Game.Click(MouseButtons.Left)
                          Game.KeyUp(Keys.RShiftKey)
                          ' -1 means no mesh is picked.
                          Assert.Equal(-1, CInt(Game.Member("MeshPick", "iPickedMesh")))
                      End Sub)
    End Sub

    <Fact>
    Public Sub Q_LetGoInAddModel_OpensItOnce()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode")
                          ' Q goes down in the game window but is never let go there.
                          Game.KeyDown(Keys.Q)
                          Game.Frames(1)
                          ' Single() fails if the hold opened no dialog or more than one.
                          Application.OpenForms.OfType(Of ZaltaRel.AddModel)().Single().btnOK.PerformClick()   ' Q is let go there, unheard by the game window
                          Game.Window.Focus()
                          ' Frames run on with Q still counted as down in the game window; the
                          ' dialog must not open again.
                          Game.Frames(3)
                          Assert.Empty(Application.OpenForms.OfType(Of ZaltaRel.AddModel)())
                          Assert.True(Game.Field("bEnableEngine"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub PickedMesh_NumpadKeysMoveRotateScaleResetAndHide_LRebuildsLandscapes()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode")
                          ' The crate is placed at 5 5 5, away from the land.
                          AddModel("models\crate.x", "5 5 5")
                          Dim oMesh As Object = Game.Field("Meshes")(CInt(Game.Member("MeshPick", "iPickedMesh")))
                          ' fnAfter reads a value, holds the key for three frames plus the frame
                          ' after release, and returns the change. Only its sign is asserted.
                          Dim fnAfter As Func(Of Keys, Func(Of Object), Single) = Function(kKey, fnRead)
                                                                                      Dim sngBefore As Single = fnRead()
                                                                                      Game.Press(kKey, 3)
                                                                                      Return fnRead() - sngBefore
                                                                                  End Function
                          Assert.True(fnAfter(Keys.NumPad8, Function() oMesh.GetPosition.y) > 0)
                          Assert.True(fnAfter(Keys.NumPad2, Function() oMesh.GetPosition.y) < 0)
                          Assert.True(fnAfter(Keys.NumPad4, Function() oMesh.GetPosition.x) > 0)
                          Assert.True(fnAfter(Keys.NumPad6, Function() oMesh.GetPosition.x) < 0)
                          Assert.True(fnAfter(Keys.NumPad7, Function() oMesh.GetPosition.z) > 0)
                          Assert.True(fnAfter(Keys.NumPad9, Function() oMesh.GetPosition.z) < 0)
                          ' Divide turns the mesh about y and Multiply about x; the reset below
                          ' undoes both.
                          Assert.True(fnAfter(Keys.Divide, Function() oMesh.GetRotation.y) > 0)
                          Assert.True(fnAfter(Keys.Multiply, Function() oMesh.GetRotation.x) > 0)
                          Assert.True(fnAfter(Keys.NumPad1, Function() oMesh.GetScale.x) > 0)
                          Assert.True(fnAfter(Keys.NumPad3, Function() oMesh.GetScale.x) < 0)
                          ' Add raises and Subtract lowers the editor's move speed, not the mesh
                          ' itself.
                          Assert.True(fnAfter(Keys.Add, Function() Game.Field("sngEditorMoveSpeed")) > 0)
                          Assert.True(fnAfter(Keys.Subtract, Function() Game.Field("sngEditorMoveSpeed")) < 0)
                          Game.Press(Keys.Decimal)                                  ' back on the land, unrotated
                          ' The reset puts the mesh's y at the first landscape's height under its
                          ' x and z.
                          Assert.Equal(CSng(Game.Field("Landscapes")(0).GetHeight(oMesh.GetPosition.x, oMesh.GetPosition.z)), CSng(oMesh.GetPosition.y))
                          Assert.Equal(0.0!, CSng(oMesh.GetRotation.x + oMesh.GetRotation.y))
                          ' Delete hides the mesh instead of removing it; the mesh object stays
                          ' readable.
                          Game.Press(Keys.Delete)
                          Assert.False(oMesh.IsEnabled)
                          Dim oLand As Object = Game.Field("Landscapes")(0)
                          ' After one frame with L held, the first landscape is already a new
                          ' object.
                          Game.KeyDown(Keys.L) : Game.Frames(1)
                          Dim oNewLand As Object = Game.Field("Landscapes")(0)
                          ' Five more frames with L still held, then release, must not rebuild
                          ' again.
                          Game.Frames(5) : Game.KeyUp(Keys.L) : Game.Frames(1)
                          Assert.NotSame(oLand, oNewLand)
                          Assert.Same(oNewLand, Game.Field("Landscapes")(0))        ' held, L rebuilds once
                          Assert.True(Game.Field("intNumLands") > 0)
                      End Sub)
    End Sub

    <Fact>
    Public Sub M_CopiesTouchedEnabledMeshesAsLevelXml()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode")
                          AddModel("models\crate.x", "1 2 3", "0 90 0")
                          AddModel("models\barrel.x")
                          ' The barrel is the picked mesh, so Delete hides it and leaves the crate
                          ' shown.
                          Game.Press(Keys.Delete)                                   ' a hidden mesh is not copied
                          ' The clipboard is cleared first, so only text written by M can pass.
                          Clipboard.Clear()
                          Game.Press(Keys.M)
                          Dim szCopy As String = Clipboard.GetText()
                          Assert.Contains("<mesh id=""9900"" type=""file"" load=""1""", szCopy)
                          Assert.Contains("<filename type=""x"">models\crate.x</filename>", szCopy)
                          ' The copy keeps its indentation of five tabs; the default scale 1 1 1
                          ' is written out.
                          Assert.Contains("<scales>" & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & "<scale><x>1</x><y>1</y><z>1</z></scale>", szCopy)
                          Assert.Contains("<position><x>1</x><y>2</y><z>3</z></position>", szCopy)
                          ' Rotation is copied in degrees, as typed in the dialog, although it is
                          ' stored in radians.
                          Assert.Contains("<rotation><x>0</x><y>90</y><z>0</z></rotation>", szCopy)
                          Assert.Contains("<lightmaterial>Material04</lightmaterial>", szCopy)
                          ' Each mesh block ends with a blank line.
                          Assert.EndsWith("</mesh>" & vbCrLf & vbCrLf, szCopy)
                          ' The hidden barrel's id 9901 must not appear.
                          Assert.DoesNotContain("9901", szCopy)
                      End Sub)
    End Sub

    <Fact>
    Public Sub R_And_MiddleButton_PlaceMarkers_P_CopiesThemAsAINodes()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+Pick mode")
                          ' intFreeMesh is the next free marker slot; each marker placed moves it
                          ' up by one.
                          Dim iFree As Integer = Game.Field("intFreeMesh")
                          Game.LevelView() : Game.MouseMove(0, Game.Window.ClientSize.Height) : Game.Frames(10)   ' looks down at the floor
                          ' R and the middle button each place a marker, hence the rise of two.
                          Game.Press(Keys.R)
                          Game.Click(MouseButtons.Middle)
                          Assert.Equal(iFree + 2, CInt(Game.Field("intFreeMesh")))
                          ' The middle button's marker, in slot iFree + 1, lies on the floor at
                          ' height 0.
                          Assert.Equal(0.0!, CSng(Game.Field("TempMesh")(iFree + 1).GetPosition.y))   ' at the pick's impact
                          Game.Press(Keys.P)
                          ' Each node is one CRLF-ended line; empty entries are dropped.
                          Dim szNodes() As String = Clipboard.GetText().Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                          Assert.Equal(iFree + 1, szNodes.Length)
                          ' A comma is allowed in the numbers, so the match holds under cultures
                          ' that write decimals with one.
                          Assert.All(szNodes, Sub(szNode) Assert.Matches("^<node><x>[-0-9.,]+</x><y>[-0-9.,]+</y><z>[-0-9.,]+</z></node>$", szNode))
                          Game.Start("00_prison.xml", "-Real game mode,+Pick mode")     ' no AI nodes, so every marker is parked
                          Game.Window.Focus()
                          ' Known text is set first, so an empty clipboard afterwards shows that P
                          ' cleared it.
                          Clipboard.SetText("before")
                          Game.Press(Keys.P)                                        ' nothing to copy: the clipboard is only cleared
                          Assert.Equal("", Clipboard.GetText())
                      End Sub)
    End Sub

    <Fact>
    Public Sub Overlays_FPSAndOwnProfilerAreDrawn()
        Game.Play(Me, Sub()
                          Game.Start("01_start.xml", "-Real game mode,+FPS,+Own profiler,+Physics debug")
                          ' Forty frames let the overlays draw and the profiler gather loops.
                          Game.Frames(40)
                          ' The FPS text is white, in a small box in the top-left corner.
                          Assert.True(Pixels(New Rectangle(5, 5, 60, 12), Function(c) c.R > 200 And c.G > 200 And c.B > 200) > 20)
                          ' The profiler text is yellow, with R and G high and B low, over a box
                          ' 14 rows of 14 pixels high.
                          Assert.True(Pixels(New Rectangle(8, 32, 300, 14 * 14), Function(c) c.R > 200 And c.G > 200 And c.B < 60) > 500)
                          Assert.True(ShownMs("Checking") > 0 And ShownMs("2D") > 0)      ' sections the loop runs
                          Assert.Equal(0.0, ShownMs("Map"))                               ' registered, never run
                      End Sub)
    End Sub

    <Fact>
    Public Sub Profiler_TimesRegisteredSectionsPerLoopUntilReset()
        Game.Play(Me, Sub()
                          ' Only registered names are timed; the unregistered name below leaves no
                          ' entry.
                          ZaltaRel.Profiler.Register("Test", "Group")
                          ' The own stopwatch wraps the timed block, so it is an upper bound for
                          ' the profiler's time.
                          Dim swOwn As Stopwatch = Stopwatch.StartNew()
                          ' HookUp times the code until its result is disposed at End Using.
                          Using ZaltaRel.Profiler.HookUp("Test")
                              Threading.Thread.Sleep(40)
                          End Using
                          swOwn.Stop()
                          Using ZaltaRel.Profiler.HookUp("Unregistered")
                          End Using
                          ZaltaRel.Profiler.EndLoop()
                          ' Two loops end before the reset. 40 ms in one of the two loops averages
                          ' to about 20, so double the shown value is checked from 39, allowing 1
                          ' ms of rounding.
                          ZaltaRel.Profiler.EndLoop()
                          ' ResetTimers moves the gathered times into the shown values read by
                          ' ShownMs.
                          ZaltaRel.Profiler.ResetTimers()
                          Assert.InRange(2 * CDbl(ShownMs("Test")), 39.0, swOwn.Elapsed.TotalMilliseconds)   ' averaged over two loops
                          Assert.Null(ShownMs("Unregistered"))
                          ZaltaRel.Profiler.EndLoop()
                          ' After a single loop with no Test block, the shown time drops back to
                          ' 0.
                          ZaltaRel.Profiler.ResetTimers()
                          Assert.Equal(0.0, ShownMs("Test"))                              ' a loop without the section
                      End Sub)
    End Sub

End Class
