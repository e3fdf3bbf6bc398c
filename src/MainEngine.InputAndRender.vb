' Handles keyboard and mouse input each frame and draws the weapon, sky, water and 2D text layers.
' Check_Input reads the mouse state once, then checks the viewer, player, vehicle and pick
' (editor) mode flags to decide which keys act on the player, the current vehicle or the picked
' mesh. Most one-shot actions use a module-level latch flag, so they fire once per press and rearm
' only when the key or button is released; movement, shooting and editor nudges repeat every frame
' while held. Update_Physics advances the physics world from the frame tick. The Render_ routines
' draw the weapon, sky and water, plus 2D text that must stay between Action_BeginText and
' Action_EndText.
Option Strict Off
Option Explicit On

Imports MTV3D65
Imports VB = Microsoft.VisualBasic

Partial Module MainEngine
	'2dt engine modes

	'2dt system settings
	Public CreateMeshBuffer As CreateMeshType

	'2dt level objects

	'2dt screen and timing

	
	
	Dim strPosBuffer As String
	''' <summary>
	''' Counter shown at the top of the clipboard text by Helper_PlayerPosCopy; strPosBuffer above
	''' keeps growing across calls, so each copy holds every position taken so far.
	''' </summary>
	Dim intPosBufferNum As Short
	
	
	'2dt special keys
	Dim bKeyPressedR As Boolean
	''' <summary>
	''' Press latches: each is set when its key first reads as down and cleared only when the key
	''' reads as up, so the guarded action runs once per press rather than once per frame.
	''' </summary>
	Dim bKeyPressedP As Boolean
	Dim bKeyPressedM As Boolean
	Dim bKeyPressedI As Boolean
    Dim bKeyPressedLShift As Boolean
	Dim bKeyPressedRShift As Boolean
	Dim bKeyPressedF12 As Boolean
	Dim bKeyPressedF11 As Boolean
	Dim bKeyPressedPause As Boolean
	Dim bKeyPressedRCtrl As Boolean
	Dim bKeyPressedNumPlus As Boolean
	Dim bKeyPressedNumMinus As Boolean
	Dim bKeyPressedRAlt As Boolean
	Dim bKeyPressedL As Boolean
	
	
	
	'2dt mouse
	Dim Mb1 As Boolean
	''' <summary>
	''' Mb1 to Mb3 hold this frame's button states from GetMouseState and carry no history; shooting
	''' and reloading read them directly, so those repeat every frame while a button is held.
	''' </summary>
	Dim Mb2 As Boolean
	Dim Mb3 As Boolean
	''' <summary>
	''' Latches for the middle and left buttons, so box creation and picking run once per click.
	''' </summary>
	Dim bMouseButt3 As Boolean
	Dim bMouseButt1 As Boolean
	
	
	'2dt player
	
	
	'2dt varables
	Dim sWidthScale As Single
	''' <summary>
	''' Index used by NUM+ and NUM-, kept between 0 and intNumActors - 1 by the clamps in
	''' Check_Input.
	''' </summary>
	Dim intSelectedActor As Short

	
	'2dt game objectrs
	
	

    Private Sub Helper_TempMeshPosCopy()
        ' With bDirectCopy set True, each kept mesh becomes one compact node line instead of the
        ' indented multi-line position block.
        Dim bDirectCopy As Boolean
        Dim strBuffer As String
        Dim i As Integer
        Dim tmpPos As TV_3DVECTOR
        bDirectCopy = True
        strBuffer = ""

        ' Scans the fixed slots 1 to 5000 in order, so the clipboard lists meshes by slot number.
        For i = 1 To 5000
            tmpPos = TempMesh(i).GetPosition
            ' Rounding to two decimals comes before the -10000 test, so a coordinate such as
            ' -10000.004 rounds to -10000 and that mesh is skipped as parked.
            tmpPos.x = System.Math.Round(tmpPos.x, 2)
            tmpPos.y = System.Math.Round(tmpPos.y, 2)
            tmpPos.z = System.Math.Round(tmpPos.z, 2)
            ' A mesh is copied only if none of its three rounded coordinates equals -10000; a
            ' match on any one axis drops it.
            If (tmpPos.x <> -10000) And (tmpPos.y <> -10000) And (tmpPos.z <> -10000) Then
                If bDirectCopy = False Then
                    strBuffer = strBuffer & vbCrLf & "TEMPMESH" & i & vbCrLf & _
                    vbTab & vbTab & vbTab & vbTab & "<position>" & vbCrLf & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & "<x>" & tmpPos.x & "</x>" & vbCrLf & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & "<y>" & tmpPos.y & "</y>" & vbCrLf & _
                    vbTab & vbTab & vbTab & vbTab & vbTab & "<z>" & tmpPos.z & "</z>" & vbCrLf & _
                    vbTab & vbTab & vbTab & vbTab & "</position>"
                Else
                    strBuffer = strBuffer & vbCrLf & "<node><x>" & tmpPos.x & "</x><y>" & tmpPos.y & "</y><z>" & tmpPos.z & "</z></node>"
                End If
            End If
        Next i

        ' Clearing first means that when nothing is collected, the clipboard is left empty rather
        ' than holding the previous copy.
        My.Computer.Clipboard.Clear()
        ' SetText refuses empty text, as when every temp mesh is still parked.
        If strBuffer <> "" Then My.Computer.Clipboard.SetText(strBuffer)
    End Sub

	Private Sub Helper_PlayerPosCopy (ByVal vPosi As TV_3DVECTOR)
		Dim bDirectCopy As Boolean
		Dim tmpPos As TV_3DVECTOR
		
		bDirectCopy = True
		' Works on a copy of the passed vector, so rounding does not touch the caller's value.
		tmpPos = vPosi
		
		tmpPos.x = System.Math.Round(tmpPos.x, 2)
		tmpPos.y = System.Math.Round(tmpPos.y, 2)
		tmpPos.z = System.Math.Round(tmpPos.z, 2)
		If bDirectCopy = False Then
			strPosBuffer = strPosBuffer & vbCrLf & vbTab & vbTab & vbTab & vbTab & "<position>" & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & "<x>" & tmpPos.x & "</x>" & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & "<y>" & tmpPos.y & "</y>" & vbCrLf & vbTab & vbTab & vbTab & vbTab & vbTab & "<z>" & tmpPos.z & "</z>" & vbCrLf & vbTab & vbTab & vbTab & vbTab & "</position>"
		Else
			' Appends rather than replaces, so the buffer holds one indented position line for
			' each call since startup.
			strPosBuffer = strPosBuffer & vbCrLf & vbTab & vbTab & vbTab & vbTab & "<position><x>" & tmpPos.x & "</x><y>" & tmpPos.y & "</y><z>" & tmpPos.z & "</z></position>"
		End If
		
		My.Computer.Clipboard.Clear()
		' The counter is written before it is incremented: the first copy is headed 0, and after
		' two calls the text is headed 1 followed by two position lines.
		My.Computer.Clipboard.SetText(CStr(intPosBufferNum) & vbCrLf & strPosBuffer)
		
		intPosBufferNum = intPosBufferNum + 1
	End Sub
	
	Private Sub Helper_Screenshot()
		'10052006 Screenshot
		' The name has one-second resolution. Shots taken in the same second get the same file
		' name, which is written to the working directory.
		Engine.Screenshot("Screenshot" & Now.ToString("yyMMddHHmmss") & ".png", CONST_TV_IMAGEFORMAT.TV_IMAGE_PNG)
	End Sub
	
	Private Sub Engine_SwitchViewer()
		' Each call flips the mode, so the same key alternates between viewer and normal play.
		bEngineModeViewer = Not bEngineModeViewer
        If bEngineModeViewer Then
            ' Zero gravity lets the viewer float freely; weapons, HUD and actor debug drawing are
            ' switched off together.
            cGravity = 0
            EngineSettings.bRenderWeapons = False
            EngineSettings.bRenderHUD = False
            EngineSettings.bDrawActorDebug = False
            Physics.SetGlobalGravity(UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, cGravity, 0))
        Else
            ' Leaving the viewer restores -9.81 gravity and turns weapons and HUD back on, but
            ' bDrawActorDebug stays off until something else sets it.
            cGravity = -9.81
            Physics.SetGlobalGravity(UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, cGravity, 0))
            EngineSettings.bRenderWeapons = True
            EngineSettings.bRenderHUD = True
        End If
    End Sub
	
    ''' <summary>
    ''' Called once per frame; the order matters because later blocks can overwrite what earlier
    ''' ones set in the same frame, for example the editor reset after the editor moves.
    ''' </summary>
    Private Sub Check_Input()
        Dim vPBuffer As TV_3DVECTOR
        Dim vRBuffer As TV_3DVECTOR
        Dim vSBuffer As TV_3DVECTOR

        ' Mouse buttons are read once here and used by every block below, so shooting and picking
        ' in the same frame see the same state.
        Inp.GetMouseState(Mx, My_Renamed, Mb1, Mb2, Mb3)
        '//////////////////////////////////////////////////////////
        '#1 - Special Keys and Options
        '//////////////////////////////////////////////////////////


        'Switching to Viewer Mode (F12)
        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_F12) And bKeyPressedF12 = False And EngineSettings.bRealGameMode = False) Then
            Engine_SwitchViewer()
            bKeyPressedF12 = True
        ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_F12) = False) Then
            bKeyPressedF12 = False
        End If
        
        'Switching to Mapeditor Mode (F11)
        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_F11) And bKeyPressedF11 = False And EngineSettings.bRealGameMode = False) Then
            bEngineModePick = Not bEngineModePick
            bKeyPressedF11 = True
        ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_F11) = False) Then
            bKeyPressedF11 = False
        End If
        
        'Precise Rotating Of an prepick (RSHIFT)
        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_RIGHTSHIFT) And bKeyPressedRShift = False) Then
            bKeyPressedRShift = True
        ElseIf Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_RIGHTSHIFT) = False Then
            bKeyPressedRShift = False
        End If

        'Precise Position ajusting of an prepick (RALT)
        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_ALT_RIGHT) And bKeyPressedRAlt = False) Then
            bKeyPressedRAlt = True
        ElseIf Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_ALT_RIGHT) = False Then
            bKeyPressedRAlt = False
        End If

        'Precise Scaling Size of an prepick (RCTRL)
        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_RIGHTCONTROL) And bKeyPressedRCtrl = False) Then
            bKeyPressedRCtrl = True
        ElseIf Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_RIGHTCONTROL) = False Then
            bKeyPressedRCtrl = False
        End If

        '//////////////////////////////////////////////////////////
        '#2 Player Mode
        '//////////////////////////////////////////////////////////
        If bEngineModeViewer = False And bEngineModeInVehicle = False Then
            'Crouching
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_LEFTCONTROL) Then
                Update_PlayerCrouch(True)
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_LEFTSHIFT) = False) Then
                Update_PlayerCrouch(False)
            End If

            'JUMP!
            'Jump (LShift)
            If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_LEFTSHIFT) And bKeyPressedLShift = False) Then
                Update_PlayerJump()
                bKeyPressedLShift = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_LEFTSHIFT) = False) Then
                bKeyPressedLShift = False
            End If


            'Switching to Weapon1 (Colt)
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_1) Then
                Weapon_Change("colt")
            End If
            'Switching to Weapon2 (98k)
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_2) Then
                Weapon_Change("98k")
            End If
            'Switching to Weapon3 (MP40)
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_3) Then
                Weapon_Change("mp40")
            End If

            'Shoot (Mbutton1)
            If Mb1 = True Then
                Weapon_AShoot()
            End If

            'Reload (Mbutton2)
            If Mb2 = True Then
                Weapon_AReload()
            End If

            'SCOPE (I)
            If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_I) And bKeyPressedI = False) Then
                Weapon_ChangeScoped(False)
                bKeyPressedI = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_I) = False) Then
                bKeyPressedI = False
            End If

            'Change Selected Actor (NUM + / NUM - )
            If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADMINUS) And bKeyPressedNumMinus = False) Then
                intSelectedActor = intSelectedActor - 1
                If intSelectedActor < 0 Then intSelectedActor = 0
                bKeyPressedNumMinus = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADMINUS) = False) Then
                bKeyPressedNumMinus = False
            End If

            If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADPLUS) And bKeyPressedNumPlus = False) Then
                intSelectedActor = intSelectedActor + 1
                ' Clamps to the last actor, so pressing at the end keeps the index unchanged.
                If intSelectedActor > intNumActors - 1 Then intSelectedActor = intNumActors - 1
                bKeyPressedNumPlus = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADPLUS) = False) Then
                bKeyPressedNumPlus = False
            End If
        End If

        '//////////////////////////////////////////////////////////
        '#3 Movement Keys
        '//////////////////////////////////////////////////////////
        'FORWARD FORWARD FORWARD
        If bEngineModePlayer = True Then
            '//////////////////////////////////////////////////////////
            '#Player Mode
            '//////////////////////////////////////////////////////////'
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_W) Then
                ' These only set vMove components and do not clear them here; S is checked after W
                ' and D after A, so holding both gives -1.
                vMove.x = 1
            End If


            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_S) Then
                vMove.x = -1
            End If

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_A) Then
                vMove.z = 1
            End If

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_D) Then
                vMove.z = -1
            End If

        ElseIf (bEngineModeInVehicle = True) Then
            '//////////////////////////////////////////////////////////
            '#Vehicle Mode
            '//////////////////////////////////////////////////////////
            'Numpad Controls

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD7) Then
                ' The numpad pairs pass an axis index from 0 to 3 and a direction of 1 or -1 to
                ' Vehicle_RotateAttachment; the editor block uses the same keys for mesh moves.
                Vehicle_RotateAttachment(intSVehicle, 0, 1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD3) Then
                Vehicle_RotateAttachment(intSVehicle, 0, -1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD6) Then
                Vehicle_RotateAttachment(intSVehicle, 1, 1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD4) Then
                Vehicle_RotateAttachment(intSVehicle, 1, -1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD2) Then
                Vehicle_RotateAttachment(intSVehicle, 2, -1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD8) Then
                Vehicle_RotateAttachment(intSVehicle, 2, 1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD9) Then
                Vehicle_RotateAttachment(intSVehicle, 3, -1)
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD1) Then
                Vehicle_RotateAttachment(intSVehicle, 3, 1)
            End If

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_I) Then
                ' Altitude changes by 0.2 world-scale units per frame while held, so the rate
                ' follows frame rate.
                lVehAlt = lVehAlt + 0.2 * iWorldScale
            End If

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_K) Then
                lVehAlt = lVehAlt - 0.2 * iWorldScale
            End If

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_J) Then
                ' PI / 140 radians, about 1.29 degrees, per frame while held.
                lVehRot = lVehRot + PI / 140
            End If
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_L) Then
                lVehRot = lVehRot - PI / 140
            End If


            ' W wins over S; with neither held the vehicle brakes every frame.
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_W) Then
                Vehicle_Acc(intSVehicle)
            ElseIf Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_S) Then
                Vehicle_DeAcc(intSVehicle)
            Else
                Vehicle_Break(intSVehicle)
            End If

            With Vehicles(intSVehicle)
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_A) Or Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_D) Then
                    ' Turn rate shrinks as wheel speed rises: wheel speed 50 and tick 20 give 50 *
                    ' 2e-6 * 20 = 0.002 per frame; above 100 the result goes negative and is
                    ' replaced by 0.001. The rate is only recomputed while A or D is held.
                    .sngTurnSpeed = (100 - .sngWheelSpeed) * 2.0E-06 * sngTick
                    If .sngTurnSpeed < 0 Then
                        .sngTurnSpeed = 1.0E-03
                    End If
                End If

                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_A) Then
                    .sngTurn = .sngTurn - .sngTurnSpeed
                End If
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_D) Then
                    .sngTurn = .sngTurn + .sngTurnSpeed
                End If

                ' Once A is released a left turn returns toward center by 0.1 per frame and snaps
                ' to 0 at -0.1 or above: -0.25 becomes -0.15, then -0.05, which snaps to 0.
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_A) = False And .sngTurn < 0 Then
                    .sngTurn = .sngTurn + 0.1
                    If .sngTurn >= -0.1 Then
                        .sngTurn = 0
                    End If
                End If
                ' The right-turn return mirrors this, but it starts only above 0.01 and snaps to 0
                ' at 0.1 or below.
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_D) = False And .sngTurn > 0.01 Then
                    .sngTurn = .sngTurn - 0.1
                    If .sngTurn <= 0.1 Then
                        .sngTurn = 0
                    End If
                End If
                ' Steering is clamped to plus or minus 0.35, keeping the sign.
                If System.Math.Abs(.sngTurn) > 0.35 Then
                    .sngTurn = 0.35 * System.Math.Sign(.sngTurn)
                End If
                If .bHasWheels = True Then
                    ' Wheels 0 and 2 are steered; wheel 2 also supplies the speed that feeds the
                    ' next frame's turn rate.
                    Physics.SetVehicleWheelSteering(.lPhyVehicle, .lPhyWheels(0), .sngTurn)
                    Physics.SetVehicleWheelSteering(.lPhyVehicle, .lPhyWheels(2), .sngTurn)
                    Physics.GetVehicleWheelSpeed(.lPhyVehicle, .lPhyWheels(2), .sngLon, .sngLat)
                    .sngWheelSpeed = .sngLon + System.Math.Abs(.sngLat)
                    ' Sums longitudinal speed with the size of lateral speed, scales by -3 and
                    ' floors with Int: lon -10 and lat 2 give -8, then 24.
                    .sngWheelSpeed = Int(.sngWheelSpeed * -3)
                End If
            End With

            'Leave Vehicle
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_B) Then
                ' Not latched; Engine_ChangeToPlayer is called each frame B reads as held while
                ' still in vehicle mode.
                Engine_ChangeToPlayer(intSVehicle)
            End If

        End If

        '//////////////////////////////////////////////////////////
        '#3 - Editor Keys
        '//////////////////////////////////////////////////////////
        If bEngineModePick = True And EngineSettings.bRealGameMode = False Then
            'MOVE TO YOUR PLACE
            ' The latch makes one landscape a press. In vehicle mode the same key also turns.
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_L) And bKeyPressedL = False Then
                Create_Landscape()
                bKeyPressedL = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_L) = False) Then
                bKeyPressedL = False
            End If

            If ((MeshPick.iPickedMesh > -1) And (intNumMeshes > 0)) Then

                ' Position, rotation and scale are read once before any key is checked, so every
                ' setter below starts from these values. When two keys of one kind are held, the
                ' later call overwrites the earlier one: Num8 with Num4 moves only along x.
                vPBuffer = Meshes(MeshPick.iPickedMesh).GetPosition
                vRBuffer = Meshes(MeshPick.iPickedMesh).GetRotation
                vSBuffer = Meshes(MeshPick.iPickedMesh).GetScale


                'Up UP
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD8) Then
                    Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x, vPBuffer.y + sngEditorMoveSpeed, vPBuffer.z)
                End If

                'DOWN DOWN
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD2) Then
                    Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x, vPBuffer.y - sngEditorMoveSpeed, vPBuffer.z)
                End If

                'LEFT
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD4) Then
                    Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x + sngEditorMoveSpeed, vPBuffer.y, vPBuffer.z)
                End If

                'RIGHT
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD6) Then
                    Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x - sngEditorMoveSpeed, vPBuffer.y, vPBuffer.z)
                End If

                'Up
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD7) Then
                    Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x, vPBuffer.y, vPBuffer.z + sngEditorMoveSpeed)
                End If

                'Down
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD9) Then
                    Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x, vPBuffer.y, vPBuffer.z - sngEditorMoveSpeed)
                End If

                'Rotate Y+ (NUM /)
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADSLASH) Then
                    ' The rotation step is 1.5 times sngEditorMoveSpeed per frame; at speed 0.1
                    ' that is 0.15.
                    Meshes(MeshPick.iPickedMesh).SetRotation(vRBuffer.x, vRBuffer.y + 0.05 * sngEditorMoveSpeed * 30, vRBuffer.z)
                End If

                'Rotate X+ (NUM *)
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADSTAR) Then
                    Meshes(MeshPick.iPickedMesh).SetRotation(vRBuffer.x + 0.05 * sngEditorMoveSpeed * 30, vRBuffer.y, vRBuffer.z)
                End If

                'Scale Up
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD1) Then
                    ' Scaling is multiplicative, 2 percent per frame, so about 35 frames double
                    ' the size; Num3 runs after Num1 and wins when both are held.
                    Meshes(MeshPick.iPickedMesh).SetScale(vSBuffer.x * 1.02, vSBuffer.y * 1.02, vSBuffer.z * 1.02)
                End If

                'Scale Down
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPAD3) Then
                    Meshes(MeshPick.iPickedMesh).SetScale(vSBuffer.x / 1.02, vSBuffer.y / 1.02, vSBuffer.z / 1.02)
                End If

                'Down
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADMINUS) Then
                    ' Move speed changes by 0.0002 per frame with no bound here; once it drops
                    ' below zero the move and rotate keys act in reverse.
                    sngEditorMoveSpeed = sngEditorMoveSpeed - 0.0002
                End If

                'Up
                If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADPLUS) Then
                    sngEditorMoveSpeed = sngEditorMoveSpeed + 0.0002
                End If

                'Reset Transformatioin to 0 but stay on the landscape
                If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_NUMPADPERIOD)) Then
                    ' Runs after the move keys, so it overrides them in that frame. The height
                    ' comes from the first landscape at the mesh's x and z; with no landscapes
                    ' only the rotation is reset.
                    If Not Landscapes Is Nothing Then Meshes(MeshPick.iPickedMesh).SetPosition(vPBuffer.x, Landscapes(0).GetHeight(vPBuffer.x, vPBuffer.z), vPBuffer.z)
                    Meshes(MeshPick.iPickedMesh).SetRotation(0, 0, 0)
                End If

                'KILL KILL KILL
                If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_DELETE)) Then
                    ' Hides the mesh through Enable(False) rather than removing it; its slot and
                    ' pick index stay.
                    Meshes(MeshPick.iPickedMesh).Enable(False)
                End If
            End If

            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_M) And bKeyPressedM = False Then
                Helper_CopyPickObjects()
                bKeyPressedM = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_M) = False) Then
                bKeyPressedM = False
            End If

            'Pick an object
            If (Mb1 And bMouseButt1 = False) Then
                If CreateMeshBuffer.bInBuffer Then
                    Helper_CreateNewMesh(CreateMeshBuffer.FileName, CreateMeshBuffer.Posisition, CreateMeshBuffer.Rotation, CreateMeshBuffer.Scale, CreateMeshBuffer.CreatePhysics, CreateMeshBuffer.CreateOnLand, CreateMeshBuffer.ColorKey1)
                    'OK .. RESET
                    CreateMeshBuffer = New CreateMeshType
                Else
                    ' Replacing the buffer with a fresh CreateMeshType clears bInBuffer, so the
                    ' next click picks instead of placing again.
                    Helper_PickObject(bKeyPressedRShift, bKeyPressedRCtrl, bKeyPressedRAlt)
                End If
                bMouseButt1 = True
            ElseIf Mb1 = False Then
                bMouseButt1 = False
            End If


            'Starting the model viewer
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_Q) Then
                ' Not latched; it opens the model form and sets bEnableEngine to False every frame
                ' Q is held.
                AddModel.Show()
                bEnableEngine = False
            End If


        End If

        ' Pause is checked in every mode, including real game mode.
        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_PAUSE)) And (bKeyPressedPause = False) Then
            bPause = Not bPause
            bKeyPressedPause = True
        ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_PAUSE) = False) Then
            bKeyPressedPause = False
        End If

        'Create Objects only if cdev mode is enabled
        If (bEngineModePick = True And EngineSettings.bRealGameMode = False) Then
            'INSTANT CREATE (MButton3)
            If (Mb3 And bMouseButt3 = False) Then
                ' Middle click and R each create a box through separate latches, so holding both
                ' creates two.
                Helper_CreateBox()
                bMouseButt3 = True
            ElseIf Mb3 = False Then
                bMouseButt3 = False
            End If

            'Create (R)
            If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_R) And bKeyPressedR = False) Then
                Helper_CreateBox()
                bKeyPressedR = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_R) = False) Then
                bKeyPressedR = False
            End If

            'Position Copy of FreeFloatObject
            If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_P) And bKeyPressedP = False) Then
                Helper_TempMeshPosCopy()
                bKeyPressedP = True
            ElseIf (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_P) = False) Then
                bKeyPressedP = False
            End If
        End If

        If (Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_X) = True) Then
            ' Not latched, so each frame X is held calls Helper_Screenshot.
            Helper_Screenshot()
        End If

        If (intNumVehicles > 0) Then
        End If
    End Sub

    ''' <summary>
    ''' When sngTick is 0 the world advances by a fixed step of 0.033333335 with 0.2 as the second
    ''' argument; otherwise it advances by sngTick * 0.002, so a tick of 16 gives 0.032.
    ''' </summary>
    Private Sub Update_Physics()
        If EngineSettings.bDrawPhyDebug = True Then
            Physics.RenderDebugInfo(True)
        End If
        If sngTick = 0 Then
            Physics.SimulateFixedStep(0.033333335, 0.2)
        Else
            Physics.Simulate(sngTick * 0.002)
        End If
    End Sub
    Private Sub Render_Weapons()
        '//////////////////////////////////////////////////////////
        '#2 OK NEW STUFF !!! render wepoan (Mesh Actor)
        '//////////////////////////////////////////////////////////
        Dim Weapon As TVActor
        If Not (Player.iSelWeapon = -1) Then
            Weapon = PlayerWeapons(Player.iSelWeapon)
            If (Player.bDead = False) Then
                If (Player.bScopeMode = False) Then
                    ' Clearing depth before drawing puts the weapon on top of the scene geometry;
                    ' nothing is drawn while dead or scoped.
                    Engine.ClearDepthBuffer()
                    Weapon.Render(True)
                End If
            End If
            ' Only drops the local reference; the actor stays in PlayerWeapons.
            Weapon = Nothing
        End If
    End Sub
    Private Sub Render_Atmosphere()
        ' Both branches draw the skybox; fog only skips the atmosphere pass.
        If bLevelHasFog = True Then
            Atmosphere.SkyBox_Render()
        Else
            Atmosphere.SkyBox_Render()
            Atmosphere.Atmosphere_Render()
        End If

        ' The plain water mesh is drawn only when the water shader is off, so a shader path must
        ' draw water itself.
        If (EngineSettings.bWaterShader = False And bLevelHasWater = True) Then
            WaterMesh.Render()
        End If
    End Sub
    Private Sub Render_2D(ByVal bOnlyFPS As Boolean)
        Dim tWidth, tHeight As Single
        Dim strBuffer As String

        ''Render a textline ;)
        ScreenText.Action_BeginText()
        If EngineSettings.bFPS = True Then
            ' Shadow is drawn first at 6,6 and the white text last at 5,5, so the text sits one
            ' pixel up-left on top.
            ScreenText.TextureFont_DrawText(Engine.GetFPS() & " FPS", 6, 6, UpgradeSupport.TV3D65TVGlobals_definst.RGBA(0.0#, 0.0#, 0.0#, 0.4!), lFontVerdana)
            ScreenText.TextureFont_DrawText(Engine.GetFPS() & " FPS", 5, 5, UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1.0#, 1.0#, 1.0#, 0.8!), lFontVerdana)

        End If

        '/////////////////////////////////////////////////////////////////////
        '(2) NORMAL TEXT and MESSAGES  (Small)
        '(2.1) Paused ----------------------------------------------------
        If (bPause = True) Then
            If bExitConfirm Then
                strBuffer = "Do you want to quit playing? (Y/N)"
            Else
                strBuffer = "Paused"
            End If
            ' Centers on screen: with width 1024 and text width 200 the shadow starts at x 412 and
            ' the text 3 pixels up-left at 409.
            ScreenText.TextureFont_GetTextSize(strBuffer, lFontStartUp, tWidth, tHeight)
            'Shadow
            ScreenText.TextureFont_DrawText(strBuffer, (iScreenWidth / 2) - (tWidth / 2), (iScreenHeight / 2) - (tHeight / 2), UpgradeSupport.TV3D65TVGlobals_definst.RGBA(0.0#, 0.0#, 0.0#, 0.6!), lFontStartUp)
            'Text
            ScreenText.TextureFont_DrawText(strBuffer, (iScreenWidth / 2) - (tWidth / 2) - 3, (iScreenHeight / 2) - (tHeight / 2) - 3, UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1.0#, 1.0#, 1.0#, 0.9!), lFontStartUp)
        End If
        '//////////////////////////////////////////////////////////
        '#5 - GUI - Render Console etc
        '//////////////////////////////////////////////////////////
        GUI_Render()

        ' FPS-only mode still draws the pause text and the GUI, then closes the text block before
        ' returning.
        If (bOnlyFPS = True) Then
            ScreenText.Action_EndText()
            Exit Sub
        End If

        '/////////////////////////////////////////////////////////////////////
        '(5) DEBUG MODE Persistent (Only shown if Debug = True)
        '(5.1) Show the Mouse Pos ----------------------------------------
        If EngineSettings.bRealGameMode = False Then
            ' Shows vPos rounded to one decimal, drawn only in translucent black.
            ScreenText.TextureFont_DrawText("X: " & (System.Math.Round((vPos.x), 1)) & " Y: " & (System.Math.Round((vPos.y), 1)) & " Z: " & (System.Math.Round((vPos.z), 1)), 6, 20, UpgradeSupport.TV3D65TVGlobals_definst.RGBA(0.0#, 0.0#, 0.0#, 0.4!), lFontVerdana)
        End If

        '(5.8) Show the Mouse Mode in Picking Mode -----------------------
        If bEngineModePick = True And EngineSettings.bRealGameMode = False Then
            Render_2D_PickMode()
        End If

        '(5.9) Actor Debug
        If EngineSettings.bDrawActorDebug = True And EngineSettings.bRealGameMode = False Then
            Render_2D_ActorDebug()
        End If

        If EngineSettings.bProfilerOwn = True And EngineSettings.bRealGameMode = False Then
            Dim v2DPos As New TV_2DVECTOR
            v2DPos.x = 8
            v2DPos.y = 32
            Profiler.Display(v2DPos)
        End If
        '//////////////////////////////////////////////////////////
        '#4 HUD RENDER
        '//////////////////////////////////////////////////////////
        If EngineSettings.bRenderHUD = True Then
            'MUNI
            If Not (Player.iSelWeapon = -1) Then
                ' HUD positions scale with sWidthScale and sHeightScale and are measured up from
                ' the screen bottom: 39 * sHeightScale above it.
                ScreenText.TextureFont_DrawText(Player.Weapon(Player.iSelWeapon).CurrentAmmo, 15 * sWidthScale, iScreenHeight - (39 * sHeightScale), UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1.0#, 1.0#, 1.0#, 0.6!), lFontVerdanaSmall)
            End If
            'HEALTH
            If Player.bDead = False Then
                ScreenText.TextureFont_DrawText(Player.iHealth, 258 * sWidthScale, iScreenHeight - (39 * sHeightScale), UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1.0#, 1.0#, 1.0#, 0.6!), lFontVerdanaSmall)
            End If
        End If
        ScreenText.Action_EndText()
    End Sub
End Module
