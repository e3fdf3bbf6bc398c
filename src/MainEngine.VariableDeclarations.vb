' Holds the module-wide engine state (TV3D factories, mesh and physics-handle arrays, input and
' mode flags) and the start-up, cutscene and vehicle routines that share it. Engine_Init turns
' EngineSettings into a configured TVEngine, scene, sound and input setup, then starts the intro
' through Cutscene_PlayVideo. Cutscene_PlayVideo clears bEnableEngine, sets bQuitLoop and plays a
' video into the form's picture box from the next VideoPlayer slot. When a video ends,
' VideoPlayer_Ending or Cutscene_EndVideo releases that slot and restores the display, builds the
' level with Create_All only after the intro, and re-enters Engine_GameLoop in normal or end-game
' mode. The vehicle routines drive entries of Vehicles through Physics wheel-torque calls and bone
' rotations.
Imports MTV3D65
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.DirectX.AudioVideoPlayback
Imports MSXML2


Partial Module MainEngine


    '************************************************************************************
    '***** CROSS AND GLOBAL VARIABLES *****
    '************************************************************************************

    Public VideoPlayer(10) As Video
    ''' <summary>
    ''' Index of the video slot in use, shared by Cutscene_PlayVideo, VideoPlayer_Ending and
    ''' Cutscene_EndVideo; the ending routines act on whatever slot it points at, so starting a
    ''' second video before the first ends moves it away from the earlier player.
    ''' </summary>
    Public iCurrVideo As Short = 0
    ''' <summary>
    ''' Set just before the intro plays and cleared in Cutscene_EndVideo, so only the first video
    ''' end runs Create_All(True).
    ''' </summary>
    Dim bIntroPlay As Boolean

    Dim LevelLoader As New DOMDocument
    ''' <summary>
    ''' Scales the pick-up radius in Vehicle_GetNear: 1 gives 7.15 units, 2 gives 14.3.
    ''' </summary>
    Dim iWorldScale As Short = 1
    Dim sngSpeedUp As Single = 1.0F
    Dim Textures As New TVTextureFactory
    Dim Lights As New TVLightEngine
    Dim Materials As New TVMaterialFactory
    Dim Physics As New TVPhysics
    ''' <summary>
    ''' This field is named Math, so inside the module Math.Rad2Deg and Math.Deg2Rad resolve to this
    ''' TVMathLibrary instance, while the bare PI used below comes from Imports System.Math.
    ''' </summary>
    Dim Math As New TVMathLibrary

    Dim Atmosphere As New TVAtmosphere
    Dim GFXEffects As New TVGraphicEffect
    Dim Screen2D As New TVScreen2DImmediate
    Dim ScreenText As New TVScreen2DText
    Dim lAllSounds(200) As Integer

    '//////// Object Vars
    Dim cFooCamera As New TVCamera
    Dim lTorchLight As Long

    Dim Camera As TVCameraFactory

    Dim SoftLightShader As TVShader

    Dim bPlayerModel As Boolean = False
    Dim bShowAINodeas As Boolean = True
    Dim bShadowMap As Boolean = False
    Dim iCustomTrainPaging(3) As Short
    Dim iCustomTrainTrackPaging(3) As Short
    Dim iCustomTrainTreesPaging(3) As Short


    '//////// Player Vars

    '////////

    Dim bEndGameWon As Boolean = False

    '****

    '////////

    '************************************************************************************
    '***** LEVEL VARIABLES *****
    '************************************************************************************

    Dim lPhyMat1 As Integer
    Dim lPhyMat2 As Integer
    Dim lPhyMat3 As Integer

    Dim DecalMesh As TVMesh

    Dim strDebugInfoToDraw As String
    Dim bDrawDebug As Boolean
    Dim vertang As Single
    Dim horizang As Single
    Public sngTimeAgg As Single

    Dim sngAveragedTimeElapsed As Single
    Dim sngOldTimeElapsed As Single
    Dim vTestPos As TV_3DVECTOR

    Dim Mscroll As Integer

    Dim vActorPos As TV_3DVECTOR

    Dim vOldBulletPos As TV_3DVECTOR
    Dim bLevelLoading As Boolean

    Dim vDoBulletPos As TV_3DVECTOR

    ''' <summary>
    ''' VB array declarations give the upper bound, so this holds 100 entries, 0 to 99.
    ''' </summary>
    Dim PlayerItems(99) As PlayerItemType
    Dim sngWaterTimer As Single

    Dim DummyMesh(100) As TVMesh
    Dim TempMesh(5000) As TVMesh
    Dim PlayerDummy(2) As TVMesh
    Dim PlayerDummyWeapon(2) As TVMesh
    Dim PlayerDummyUpJoint(2) As TVMesh
    ''' <summary>
    ''' Indexed by Player.intCPDummy in Vehicle_ChangeTo; bound 2 gives three entries, matching the
    ''' other player arrays here.
    ''' </summary>
    Dim lPhyPlayer(2) As Integer
    Dim lPhyPlayerWeapon(2) As Integer
    Dim lPhyPlayerUpJoint(2) As Integer
    Dim lPlayerEntityID(2) As Integer
    ''' <summary>
    ''' Bullet, vBulletStart and lPhyBullet share the bound 200 (201 entries), so one index is valid
    ''' in all three.
    ''' </summary>
    Dim Bullet(200) As TVMesh
    Dim vBulletStart(200) As TV_3DVECTOR
    Dim lPhyBullet(200) As Integer

    ''' <summary>
    ''' Declared without bounds, so it is Nothing until a ReDim sizes it.
    ''' </summary>
    Dim lPhyDummy() As Integer

    Dim bFinishLoadingAtVideoEnd As Boolean

    Dim BloodSpriteMesh As TVMesh
    Dim sngBloodTimer As Single
    Dim bBloodSprayEnabled As Boolean

    Dim lBloodSprayTexture(10) As Integer

    Dim bKeyPressedLCtrl As Boolean
    Dim bKeyPressedQ As Boolean
    Dim bMouseButt2 As Boolean

    Dim TreadMesh As TVMesh
    Dim lTreadMesh As Integer
    Dim lTreadTex1() As Integer
    Dim lTreadTex2() As Integer
    Dim lTreadAni1 As Integer
    Dim lTreadAni2 As Integer

    Dim intVehNum As Short


    'EDITOR STUFF
    '################################################################################


    ' Script System
    Dim InternalScripts(10) As InternalScriptType
    Dim bCustomScriptEnabled(10) As Boolean
    Dim bCustomScriptLoaded(10) As Boolean


    Dim bCheckDuplicate As Boolean = False


    Dim intNewMeshCounter As Single = 9900
    Dim GUITxtArray(10) As GUITextType


#Region "Initialize Subs/Functions"



    ''' <summary>
    ''' Copies the mode flags from EngineSettings, creates and configures the engine and scene,
    ''' starts sound, speech and input, and ends by starting the intro video, after which the engine
    ''' stays idle until Cutscene_EndVideo runs.
    ''' </summary>
    Public Sub Engine_Init()

        bEngineModeViewer = EngineSettings.bViewerMode
        bEngineModePick = EngineSettings.bPickMode

        ' Viewer mode turns gravity off and hides weapons, HUD and actor debug; any other mode
        ' uses -9.81 gravity and renders weapons.
        If bEngineModeViewer = True Then
            cGravity = 0
            EngineSettings.bRenderWeapons = False
            EngineSettings.bRenderHUD = False
            EngineSettings.bDrawActorDebug = False
        Else
            cGravity = -9.81
            EngineSettings.bRenderWeapons = True
        End If

        sDummyCounter = 0

        iScreenWidth = EngineSettings.iResW
        iScreenHeight = EngineSettings.iResH

        Engine = New TVEngine
        Engine.AllowMultithreading(True)

        If EngineSettings.bLicenseFile = True Then
            Engine.SetLicenseFile("zaltarel.lic")
        End If

        If EngineSettings.bTVDebug = True Then
            Engine.SetDebugMode(True, True, False, True)
            Engine.SetDebugFile("ZaltaRelDebug.txt")
        Else
            Engine.SetDebugMode(False, False, False)
        End If

        ' Windowed takes precedence over fullscreen; with neither flag set no 3D device is created
        ' here.
        If EngineSettings.bWindowed = True Then
            Engine.SetFPUPrecision(True)
            GameForm.ClientSize = New System.Drawing.Size(iScreenWidth, iScreenHeight)
            ' Centres the form using its outer size: a 1040-pixel-wide form on a 1920-pixel screen
            ' gets Left = (1920 - 1040) / 2 = 440.
            GameForm.Location = New System.Drawing.Point((Screen.PrimaryScreen.Bounds.Width - GameForm.Width) / 2, (Screen.PrimaryScreen.Bounds.Height - GameForm.Height) / 2)
            Engine.Init3DWindowed(GameForm.Handle.ToInt32, True)
            Engine.GetViewport.SetAutoResize(True)
        ElseIf EngineSettings.bFullscreen = True Then
            Engine.SetFPUPrecision(True)
            Engine.Init3DFullscreen(EngineSettings.iResW, EngineSettings.iResH, EngineSettings.iResBpp, EngineSettings.bTNL, EngineSettings.bVSync, EngineSettings.iDepthBuffer, EngineSettings.sGamma, GameForm.Handle)
        End If

        Engine.SetSearchDirectory(My.Application.Info.DirectoryPath)
        Engine.SetFPUPrecision(True)

        If EngineSettings.bProfilerTV = True Then
            Engine.EnableProfiler(True, False)
        End If

        Engine.SetVSync(EngineSettings.bVSync)
        Engine.EnableSmoothTime(True, 16)
        Engine.SetAntialiasing(EngineSettings.bAntialias, CONST_TV_MULTISAMPLE_TYPE.TV_MULTISAMPLE_8_SAMPLES)
        Engine.DisplayFPS(False)


        GFXEffects.ChangeGamma(EngineSettings.sGamma)
        ' Ratios to a 1024x768 base: 1280x960 gives 1.25 for both, 1920x1080 gives 1.875 wide and
        ' 1.40625 high.
        sHeightScale = iScreenHeight / 768
        sWidthScale = iScreenWidth / 1024

        Engine.SetAngleSystem(CType(0, CONST_TV_ANGLE))


        Scene = New TVScene

        Scene.SetDepthBuffer(CONST_TV_DEPTHBUFFER.TV_ZBUFFER)
        Scene.SetTextureFilter(EngineSettings.iTextFilter)
        Scene.SetViewFrustum(60, 2000)
        Scene.SetShadeMode(EngineSettings.iShademode)
        Scene.SetShadowParameters(UpgradeSupport.TV3D65TVGlobals_definst.RGBA(0.1, 0.1, 0.1, 0.4), False)
        Scene.SetAutoTransColor(-327764, False)

        Screen2D.Settings_SetAlphaBlending(True, CONST_TV_BLENDINGMODE.TV_BLEND_ALPHA)
        Screen2D.Settings_SetAlphaTest(False, 0)

        Textures.SetTextureMode(CType(2, CONST_TV_TEXTUREMODE))

        szCHANGELEVEL = EngineSettings.szLevel

        If EngineSettings.bSoundEnable = True Then
            Sound_Init()
        End If

        ' Speech is set up whether or not bSoundEnable is on; only Sound_Init depends on it.
        Sound_Init_Speech()

        Inp = New TVInputEngine

        bIntroPlay = True

        ' bIntroPlay was set True on the line before, so the intro always plays at start-up.
        If (bIntroPlay = True) Then
            Cutscene_PlayVideo(Application.StartupPath & "\videos\intro.wmv", True)
        End If

    End Sub

    ''' <summary>
    ''' Clears bEnableEngine and sets bQuitLoop before playback, loads the file into the next
    ''' VideoPlayer slot and renders it inside GameForm.VideoPicture at the configured resolution;
    ''' bInit additionally resizes the form and, in fullscreen, removes its border.
    ''' </summary>
    Private Sub Cutscene_PlayVideo(ByVal szVidFIle As String, Optional ByVal bInit As Boolean = False)

        bEnableEngine = False
        bQuitLoop = True


        ' The counter is raised before use, so slot 0 is never filled. VideoPlayer has indices 0
        ' to 10: after slot 10 the counter goes back to 1, whose video was released when it ended.
        iCurrVideo = iCurrVideo Mod UBound(VideoPlayer) + 1

        Dim size As System.Drawing.Size = New System.Drawing.Size()
        size.Width = EngineSettings.iResW
        size.Height = EngineSettings.iResH


        ' Only the first call resizes the form itself; later cutscenes reuse the size already set.
        If bInit = True Then
            If EngineSettings.bFullscreen = True Then
                GameForm.FormBorderStyle = FormBorderStyle.None
            End If

            GameForm.ClientSize = size
        End If

        GameForm.Refresh()
        VideoPlayer(iCurrVideo) = New Video(szVidFIle)

        If EngineSettings.bSoundEnable = False Then
            ' DirectX AudioVideoPlayback volume runs from -10000 up to 0, so this silences the
            ' video when sound is disabled.
            VideoPlayer(iCurrVideo).Audio.Volume = -10000
        End If

        GameForm.VideoPicture.Visible = True

        ' Making the picture box the owner draws the video inside that control instead of its own
        ' window.
        VideoPlayer(iCurrVideo).Owner = GameForm.VideoPicture

        GameForm.VideoPicture.Size = size

        VideoPlayer(iCurrVideo).HideCursor()

        GameForm.VideoPicture.Top = 0
        GameForm.VideoPicture.Left = 0

        VideoPlayer(iCurrVideo).Play()
        GameForm.VideoPicture.Visible = True
        bVideoPlaying = True

        ' Enabled only after Play so the timer never sees a slot that has not been filled.
        GameForm.VideoTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Stops the current slot before Cutscene_EndVideo disposes it.
    ''' </summary>
    Private Sub VideoPlayer_Ending()
        VideoPlayer(iCurrVideo).Stop()
        Cutscene_EndVideo()
    End Sub

    ''' <summary>
    ''' Hides and releases the current video, hands the window back to the engine, then decides what
    ''' runs next: the intro end builds the level, a pending skip flag returns early, an ended game
    ''' enters the end-game loop, and anything else resumes the normal loop.
    ''' </summary>
    Public Sub Cutscene_EndVideo()
        GameForm.VideoPicture.Visible = False

        ' The slot is disposed and cleared only if it has not been disposed already.
        If VideoPlayer(iCurrVideo).Disposed = False Then
            VideoPlayer(iCurrVideo).Dispose()
            VideoPlayer(iCurrVideo) = Nothing
        End If


        GameForm.Refresh()

        ' The video took over the form, so the engine's display mode is switched back on the same
        ' handle before rendering resumes.
        If EngineSettings.bFullscreen Then
            Engine.SwitchFullscreen(EngineSettings.iResW, EngineSettings.iResH, EngineSettings.iResBpp, EngineSettings.iDepthBuffer, GameForm.Handle)
        Else
            Engine.SwitchWindowed(GameForm.Handle)
        End If


        Dim bLoadLevel As Boolean

        ' The intro branch runs once, because bIntroPlay is cleared here before Create_All(True)
        ' loads the level.
        If (bIntroPlay = True) Then
            bEnableEngine = True
            bVideoPlaying = False
            bIntroPlay = False
            bLoadLevel = True
            Create_All(True)
        Else
            bLoadLevel = False
        End If

        ' One-shot flag: cleared and returns without restarting the loop, though a pending intro
        ' level load above has already run.
        If (bSkipGameLoopStartVideoEnd = True) Then
            bSkipGameLoopStartVideoEnd = False
            Exit Sub
        End If

        ' End game: clears bDoLoop, sets bEndGameLoop and keeps the engine disabled before
        ' entering the loop; otherwise the engine is re-enabled and the normal loop restarts.
        If (bEndGame = True) Then

            bDoLoop = False
            bEndGameLoop = True
            bQuitLoop = False
            bEnableEngine = False


            Engine_GameLoop()

        Else

            bEnableEngine = True
            bVideoPlaying = False
            bQuitLoop = False
            Engine_GameLoop()
        End If
    End Sub

    ''' <summary>
    ''' Converts 0.5 to text to learn the current culture's decimal separator, rewrites the other
    ''' separator to match, then lets VB's implicit string-to-Single conversion parse it; with a ","
    ''' culture, "1.25" becomes "1,25" and yields 1.25. If the separator is neither character, the
    ''' result stays 0.
    ''' </summary>
    Private Function CConv(ByRef szValue As String) As Single
        Dim strDecimal As String
        Dim SngNt As Single
        Dim strNewVal As String
        'Decimal set like System
        strDecimal = Mid(0.5, 2, 1)
        If strDecimal = "." Then
            strNewVal = Replace(szValue, ",", ".")
            SngNt = strNewVal

            'Decimal set like local
        ElseIf strDecimal = "," Then
            strNewVal = Replace(szValue, ".", ",")
            SngNt = strNewVal
        End If
        CConv = SngNt
    End Function


    ''' <summary>
    ''' Searches Vehicles for a matching intVehicleID (not an array index); the first match sets the
    ''' player's body mass to 0, switches to in-vehicle mode, stores the array index in intSVehicle
    ''' and plays the start sound at the chassis. With no match nothing changes.
    ''' </summary>
    Private Sub Vehicle_ChangeTo(ByRef VehicleId As Short)

        Dim i As Short

        If (intNumVehicles > 0) Then


            For i = 0 To intNumVehicles - 1

                If Vehicles(i).intVehicleID = VehicleId Then
                    Physics.SetBodyMass(lPhyPlayer(Player.intCPDummy), 0)
                    bEngineModePlayer = False
                    bEngineModeInVehicle = True
                    intSVehicle = i
                    Sound_Play(Vehicles(i).sSoundStart, Physics.GetBodyPosition((Vehicles(i).lPhyChassis)))
                    Exit For
                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Here VehicleId is used directly as the Vehicles index. Each axis moves by PI/100 * Rotation
    ''' * sngAttSpeed * its axis component in radians, then is clamped in degrees to limit1..limit2;
    ''' with Rotation 1, speed 1 and axis 1 a call adds about 1.8 degrees, so 29.5 with limits
    ''' -30..30 becomes 31.3 and is clamped to 30.
    ''' </summary>
    Private Sub Vehicle_RotateAttachment(ByRef VehicleId As Short, ByRef AttID As Short, ByRef Rotation As Short)
        Dim i As Integer
        Dim bEnableAttachment As Boolean

        If (Vehicles(VehicleId).bHasAttachment = True) Then
            ' An AttID past the end of vAttachmentRot returns without changes.
            If UBound(Vehicles(VehicleId).vAttachmentRot) < AttID Then
                Exit Sub
            End If

            ' A lower limit of -999 turns off both the range check and the clamping for every axis
            ' of this attachment.
            If (Vehicles(VehicleId).sngAttachmentLimit1(AttID) = -999) Then
                bEnableAttachment = True
            End If

            Dim Axis1, Axis2, Axis3 As Boolean

            Dim tempVector As TV_3DVECTOR

            tempVector.X = Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).X)
            tempVector.Y = Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).Y)
            tempVector.Z = Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).Z)

            ' Each flag is True when that axis is outside the limits; the same two limits apply to
            ' X, Y and Z. An axis already outside the range is not moved at all, while clamping
            ' keeps an axis that is moved inside it.
            Axis1 = Not (tempVector.X >= Vehicles(VehicleId).sngAttachmentLimit1(AttID) And tempVector.X <= Vehicles(VehicleId).sngAttachmentLimit2(AttID))
            Axis2 = Not (tempVector.Y >= Vehicles(VehicleId).sngAttachmentLimit1(AttID) And tempVector.Y <= Vehicles(VehicleId).sngAttachmentLimit2(AttID))
            Axis3 = Not (tempVector.Z >= Vehicles(VehicleId).sngAttachmentLimit1(AttID) And tempVector.Z <= Vehicles(VehicleId).sngAttachmentLimit2(AttID))

            If (Not Axis1 Or bEnableAttachment) Then
                Vehicles(VehicleId).vAttachmentRot(AttID).X = Vehicles(VehicleId).vAttachmentRot(AttID).X + PI / 100 * Rotation * Vehicles(VehicleId).sngAttSpeed(AttID) * Vehicles(VehicleId).vAttachmentAxis(AttID).X
                If (Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).X) < Vehicles(VehicleId).sngAttachmentLimit1(AttID) And Not bEnableAttachment) Then
                    Vehicles(VehicleId).vAttachmentRot(AttID).X = Math.Deg2Rad(Vehicles(VehicleId).sngAttachmentLimit1(AttID))
                End If
                If (Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).X) > Vehicles(VehicleId).sngAttachmentLimit2(AttID) And Not bEnableAttachment) Then
                    Vehicles(VehicleId).vAttachmentRot(AttID).X = Math.Deg2Rad(Vehicles(VehicleId).sngAttachmentLimit2(AttID))
                End If
            End If


            If (Not Axis2 Or bEnableAttachment) Then
                Vehicles(VehicleId).vAttachmentRot(AttID).Y = Vehicles(VehicleId).vAttachmentRot(AttID).Y + PI / 100 * Rotation * Vehicles(VehicleId).sngAttSpeed(AttID) * Vehicles(VehicleId).vAttachmentAxis(AttID).Y
                If (Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).Y) < Vehicles(VehicleId).sngAttachmentLimit1(AttID) And Not bEnableAttachment) Then
                    Vehicles(VehicleId).vAttachmentRot(AttID).Y = Math.Deg2Rad(Vehicles(VehicleId).sngAttachmentLimit1(AttID))
                End If
                If (Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).Y) > Vehicles(VehicleId).sngAttachmentLimit2(AttID) And Not bEnableAttachment) Then
                    Vehicles(VehicleId).vAttachmentRot(AttID).Y = Math.Deg2Rad(Vehicles(VehicleId).sngAttachmentLimit2(AttID))
                End If
            End If

            If (Not Axis3 Or bEnableAttachment) Then
                Vehicles(VehicleId).vAttachmentRot(AttID).Z = Vehicles(VehicleId).vAttachmentRot(AttID).Z + PI / 100 * Rotation * Vehicles(VehicleId).sngAttSpeed(AttID) * Vehicles(VehicleId).vAttachmentAxis(AttID).Z
                If (Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).Z) < Vehicles(VehicleId).sngAttachmentLimit1(AttID) And Not bEnableAttachment) Then
                    Vehicles(VehicleId).vAttachmentRot(AttID).Z = Math.Deg2Rad(Vehicles(VehicleId).sngAttachmentLimit1(AttID))
                End If
                If (Math.Rad2Deg(Vehicles(VehicleId).vAttachmentRot(AttID).Z) > Vehicles(VehicleId).sngAttachmentLimit2(AttID) And Not bEnableAttachment) Then
                    Vehicles(VehicleId).vAttachmentRot(AttID).Z = Math.Deg2Rad(Vehicles(VehicleId).sngAttachmentLimit2(AttID))
                End If
            End If

            ' The second dimension of lngAttachmentBone lists the bones of this attachment; only
            ' entries above 0 are rotated, so bone 0 is never addressed, and each gets the stored
            ' radian angles.
            For i = 0 To UBound(Vehicles(VehicleId).lngAttachmentBone, 2)
                If Vehicles(VehicleId).lngAttachmentBone(AttID, i) > 0 Then
                    Vehicles(VehicleId).Vehicle_ChassisA.SetBoneRotation(Vehicles(VehicleId).lngAttachmentBone(AttID, i), Vehicles(VehicleId).vAttachmentRot(AttID).X, Vehicles(VehicleId).vAttachmentRot(AttID).Y, Vehicles(VehicleId).vAttachmentRot(AttID).Z, True)
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Vehicles without wheels are skipped; otherwise sngAccForce is applied as torque to wheels 0
    ''' to 3, in the order 0, 2, 1, 3.
    ''' </summary>
    Private Sub Vehicle_Acc(ByRef VehicleId As Short)
        Dim sngAccFWDTemp As Single

        If (Vehicles(VehicleId).bHasWheels = False) Then
            Exit Sub
        End If

        sngAccFWDTemp = Vehicles(VehicleId).sngAccForce

        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(0), sngAccFWDTemp, -1000)
        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(2), sngAccFWDTemp, -1000)


        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(1), sngAccFWDTemp, -1000)
        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(3), sngAccFWDTemp, -1000)
    End Sub

    ''' <summary>
    ''' Applies the negated sngAccForce only to wheels 0 and 2; wheels 1 and 3 are not set here.
    ''' </summary>
    Private Sub Vehicle_DeAcc(ByRef VehicleId As Short)
        Dim sngAccBWDTemp As Single
        Dim sngBreakForceTemp As Single

        If (Vehicles(VehicleId).bHasWheels = False) Then
            Exit Sub
        End If

        sngAccBWDTemp = Vehicles(VehicleId).sngAccForce
        sngBreakForceTemp = Vehicles(VehicleId).sngBreakForce

        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(0), -sngAccBWDTemp, -1000)
        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(2), -sngAccBWDTemp, -1000)


    End Sub

    ''' <summary>
    ''' Sets zero drive torque and the larger -10000 value on all four wheels; wheel-less vehicles
    ''' are skipped.
    ''' </summary>
    Private Sub Vehicle_Break(ByRef VehicleId As Short)
        If (Vehicles(VehicleId).bHasWheels = False) Then
            Exit Sub
        End If

        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(0), 0, -10000)
        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(2), 0, -10000)

        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(1), 0, -10000)
        Physics.SetVehicleWheelTorque(Vehicles(VehicleId).lPhyVehicle, Vehicles(VehicleId).lPhyWheels(3), 0, -10000)

    End Sub

    ''' <summary>
    ''' Returns the intVehicleID of the first vehicle in array order whose chassis lies within 7.15
    ''' * iWorldScale of vPos, not necessarily the closest one. With no vehicle in range, or
    ''' intNumVehicles at 0, the loop finishes without assigning and the function returns the Short
    ''' default 0.
    ''' </summary>
    Private Function Vehicle_GetNear() As Short
        Dim i As Short

        For i = 0 To intNumVehicles - 1
            If (Math.TVVec3Distance(Physics.GetBodyPosition(Vehicles(i).lPhyChassis), vPos) < 7.15 * iWorldScale) Then
                Vehicle_GetNear = Vehicles(i).intVehicleID
                Exit For
            End If
        Next

    End Function

#End Region

End Module
