' Holds the engine, level and sound state shared across the module, plus the routines that tear a
' level down, roll the credits and drive FMOD sound. Level content sits in parallel arrays indexed
' 0 to count - 1, such as Meshes, lPhyMeshes and Mesh with intNumMeshes, so Engine_LevelUnLoad
' frees scene objects and physics bodies in matching loops. Engine_UnInit fixes the shutdown
' order. Sound_Create records handles in the 200-slot lAllSounds table that
' Sound_UnloadLevelSounds walks later. The routines that create, play, move, pause or release
' sounds do nothing while bSoundEnable is off.
#Region "Imports"
Imports MTV3D65

' MTV3D65 = the dll name, you use this instead of TV3D65
' Trick to NOT have to change ALL my code.

Imports System.Drawing
#End Region

Partial Module MainEngine
    ' API
    ' user32 is not there under Mono: the open form that holds the keyboard focus stands for the focused window.
    Public Function GetFocus() As Integer
        ' Walks Application.OpenForms in order and returns the first form whose ContainsFocus is
        ' true, which includes focus held by a child control; 0 means none of the application's
        ' forms has focus, as when another program is active.
        For Each frmOpen As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
            If frmOpen.ContainsFocus Then Return frmOpen.Handle.ToInt32
        Next
        Return 0
    End Function

#Region "Engine/Level loader variables"
    '--------------------------------------------------
    '           Engine/Level loader variables
    '--------------------------------------------------
    Public EngineSettings As EngineSettingsType         ' used for settings
    Private bEngineModeViewer As Boolean                ' if engine is in viewer mode
    Private bEngineModeInVehicle As Boolean             ' if player is in vehicle
    Private bEngineModePlayer As Boolean                ' if engine is in player mode
    Private bStartSoundPlaying As Boolean           ' if background level sound is playing (custom loading screen with sound)
#End Region

#Region "TV3D65 Classes"
    '--------------------------------------------------
    '           TV3D65 Classes
    '--------------------------------------------------

    ' REMOVED MULTI-ENGINE SUPPORT, primary reason is that all plugins only run on 1 engine anyway.
    Public Engine As MTV3D65.TVEngine           ' TV Engine core
    Dim Scene As MTV3D65.TVScene                    ' Scene class
    Dim Inp As MTV3D65.TVInputEngine                ' Input class
    Dim AIObjActor As MTV3D65.TVAI                  ' AI
#End Region

#Region "Level variables"
    '--------------------------------------------------
    '                 Level variables
    '--------------------------------------------------
    Private lSoundSystem As Integer
    Private Sounds As GlobalSoundsType

    Private intNumMaps As Short
    Private intNumMMaterials As Short
    Private intNumAIPTypes As Short
    Private intNumVPTypes As Short

    Private Landscapes() As TVLandscape
    Private lPhyLandscapes() As Integer
    Private intNumLands As Short

    Private Vehicles() As VehicleType
    Private intNumVehicles As Short

    ''' <summary>
    ''' Meshes, lPhyMeshes and Mesh share indices 0 to intNumMeshes - 1: scene mesh, physics body,
    ''' and per-mesh data such as its ambient sound and script.
    ''' </summary>
    Private Meshes() As TVMesh
    Private lPhyMeshes() As Integer
    Private intNumMeshes As Short
    Private Mesh() As MeshType

    Private MiniMeshes() As TVMiniMesh
    Private intNumMiniMeshes As Short

    ''' <summary>
    ''' The actor arrays share one index per actor; ActorMeshes, ActorWeapons and Actor(i).Bullet
    ''' are released on unload only for actors whose bUpdateAI is set.
    ''' </summary>
    Private intNumActors As Short
    Private Actors() As TVActor
    Private ActorMeshes() As TVMesh
    Private ActorWeapons() As TVActor
    Private lPhyActors() As Integer
    Private Actor() As ActorType
    Private ActorWeapon() As WeaponType

    Private intNumWeapons As Short

    Private GlowRSurface1 As TVRenderSurface
    Private DOFSurface1 As TVRenderSurface
    ''' <summary>
    ''' Render_Rendersurface draws the water surfaces only when both bLevelHasWater and bWaterShader
    ''' are set, and Engine_LevelUnLoad destroys them under the same pair of flags.
    ''' </summary>
    Private bLevelHasWater As Boolean
    Private WaterMesh As TVMesh
    Private WaterRSurface1 As TVRenderSurface
    Private WaterRSurface2 As TVRenderSurface

    Private iScreenWidth As Short
    Private iScreenHeight As Short
    Private sHeightScale As Single
    Public sngTick As Single

    Private vPos As TV_3DVECTOR
    ''' <summary>
    ''' vAngle.x serves as the heading: Sound_UpdateSystem turns it into the listener's forward
    ''' vector (sin, 0, cos), and leaving a vehicle resets all three components to 0.
    ''' </summary>
    Private vAngle As TV_3DVECTOR
    Public Player As PlayerType
    Private PlayerWeapons() As TVActor

    Private Sprites() As SpriteType
    Private intNumSprites As Short
    Private Scripts() As ScriptType
    Private intNumScripts As Short

#End Region

#Region "Engine loop/init/deinit functions"
    '--------------------------------------------------
    '        Engine loop/init/deinit function
    '--------------------------------------------------
    Public bEnableEngine As Boolean
    Private bQuitLoop As Boolean
    Private bPause As Boolean
    Dim bDoLoop As Boolean                          ' Loop
    Dim bEndGameLoop As Boolean                     ' if engine needs to unload level when loop ends
    Dim szCHANGELEVEL As String                     ' used to load a new level

    ''' <summary>
    ''' Acts only while in a vehicle, switching the mode flags to on-foot. With a vehicle index, a
    ''' wheeled vehicle's body is frozen, Player.sngMass is put back on the player body chosen by
    ''' Player.intCPDummy, and the view angle is zeroed; with the default -1 only the flags change.
    ''' </summary>
    Private Sub Engine_ChangeToPlayer(Optional ByRef FromVehicleID As Short = -1)
        Dim bCancel As Boolean

        If bEngineModeInVehicle = True And bCancel = False Then
            bEngineModePlayer = True
            bEngineModeInVehicle = False

            If FromVehicleID > -1 Then
                If Vehicles(FromVehicleID).bHasWheels = True Then
                    Physics.FreezeBody(Vehicles(FromVehicleID).lPhyVehicle)
                End If

                Physics.SetBodyMass(lPhyPlayer(Player.intCPDummy), Player.sngMass)
                vAngle.x = 0
                vAngle.y = 0
                vAngle.z = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Level sounds are released while the mesh, sprite and script arrays and their counts still
    ''' exist, before Engine_LevelUnLoad resets them. The credits need the engine, the textures and
    ''' the credits sound, which the unload skips in its lAllSounds pass. Sound_UnInit closes FMOD
    ''' only after that, and the engine is released last before End terminates the process.
    ''' </summary>
    Private Sub Engine_UnInit()
        ' Uninit the engine
        Sound_UnloadLevelSounds()
        Render_Credits()
        Engine_LevelUnLoad()
        Sound_UnInit()

        If EngineSettings.bFullscreen = True Then Engine.ShowWinCursor(True)
        Engine_EngineUnLoad()
        End

    End Sub

    Private Sub Engine_EngineUnLoad()
        ' LevelLoader is dropped and the thread waits 200 ms with one message pump before
        ' Engine.ReleaseAll; Engine is Nothing afterwards, so no engine call may follow.
        LevelLoader = Nothing
        Threading.Thread.Sleep(200)
        Application.DoEvents()
        Engine.ReleaseAll()
        Engine = Nothing
    End Sub

    ''' <summary>
    ''' Scrolls the credits texture up the screen until intInc passes 1600 or Escape is held, under
    ''' black bands whose alpha runs between 1 and 0 at the top and bottom; in viewer mode the loop
    ''' is skipped, and only the texture load and delete run.
    ''' </summary>
    Private Sub Render_Credits()
        ' Show credits

        Dim intTextureCredits As Integer
        Dim ti As TV_TEXTURE
        Dim sngCreditTick As Single
        Dim intInc As Int16
        Dim bEndLoop As Boolean

        If Sounds.sCredits.lSound <> 0 And EngineSettings.bMusicEnable = True Then
            Sound_Play(Sounds.sCredits, vPos)
        End If

        intTextureCredits = Textures.LoadTexture("textures\hud\credits.png", "credits")
        ti = Textures.GetTextureInfo(intTextureCredits)

        Dim sngHHScale As Single
        sngHHScale = iScreenHeight / 640

        ' Starting at -100 puts the texture's top edge at y = 100; each step lifts it by 1, so the
        ' roll lasts 1701 steps, from -100 to 1601.
        intInc = -100

        If bEngineModeViewer = True Then bEndLoop = True

        Do Until bEndLoop = True
            sngCreditTick += Engine.AccurateTimeElapsed

            ' Leftover time above 25 is discarded at each reset, so there is at most one step per
            ' frame and a slow frame does not skip ahead; the roll therefore takes at least 1701
            ' frames.
            If sngCreditTick > 25 Then
                sngCreditTick = 0
                intInc += 1
            End If

            Engine.Clear()
            Screen2D.Action_Begin2D()

            ' The texture is drawn 480 wide and centred: on a 1024-wide screen x runs from 272 to
            ' 752, and y runs from -intInc to 880 - intInc, a fixed height of 880.
            Screen2D.Draw_Texture(intTextureCredits, (iScreenWidth - 480) / 2, -intInc, 480 + ((iScreenWidth - 480) / 2), 880 - intInc)


            Screen2D.Draw_FilledBox(0, 0, iScreenWidth, 100 * sHeightScale, TV3D65TVGlobals_definst.RGBA(0, 0, 0, 1), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 1), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 0), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 0))
            Screen2D.Draw_FilledBox(0, iScreenHeight - (100 * sHeightScale), iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(0, 0, 0, 0), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 0), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 1), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 1))

            Screen2D.Action_End2D()
            Engine.RenderToScreen()

            If intInc > 1600 Then bEndLoop = True
            If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_ESCAPE) Then bEndLoop = True
        Loop

        Textures.DeleteTexture(intTextureCredits)
    End Sub

    ''' <summary>
    ''' Frees what the current level created, in a fixed order: sound channels, landscapes, meshes,
    ''' vehicles, minimeshes, actors, weapons, sprites, scripts, temporary meshes, player bodies and
    ''' bullets, then the scene's leftovers, textures, water, AI, lights and script sounds. The
    ''' loops run on the intNum counts, so each array must be at least that long; the counts are
    ''' zeroed only at the end.
    ''' </summary>
    Private Sub Engine_LevelUnLoad()


#Region "Music/Sounds"
        '--------------------------------------------------
        '              Music/Sounds
        '--------------------------------------------------
        ' RELEASE SOUNDS

        If Sounds.sLevelMusic.lSound <> 0 And EngineSettings.bMusicEnable = True Then
            Sound_Stop(Sounds.sLevelMusic.lChannel)
        End If

        If Sounds.sLevelAmbient.lSound <> 0 Then
            Sound_Stop(Sounds.sLevelAmbient.lChannel)
        End If

#End Region

#Region "Destroy Landscapes"
        '--------------------------------------------------
        '              Destroy Landscapes
        '--------------------------------------------------
        Dim sCount As Short

        ' Destroy Landscapes
        For sCount = 0 To intNumLands - 1
            Physics.DestroyBody(lPhyLandscapes(sCount))

            Landscapes(sCount).DeleteAll()
            Landscapes(sCount) = Nothing
        Next

#End Region

#Region "Destroy Meshes"
        '--------------------------------------------------
        '                  Destroy Meshes
        '--------------------------------------------------
        For sCount = 0 To intNumMeshes - 1
            If Mesh(sCount).sAmbient.lSound <> 0 Then Sound_Stop(Mesh(sCount).sAmbient.lChannel)
            If Mesh(sCount).Mesh_Script.ScriptSprite.sAmbient.lSound <> 0 Then Sound_Stop(Mesh(sCount).Mesh_Script.ScriptSprite.sAmbient.lChannel)

            Physics.DestroyBody(lPhyMeshes(sCount))
            Meshes(sCount) = Nothing
        Next
        ReDim Mesh(0)

#End Region

#Region "Destroy Vehicles"
        '--------------------------------------------------
        '                 Destroy Vehicles
        '--------------------------------------------------
        Dim intBulletX As Object
        Dim intX As Object

        For sCount = 0 To intNumVehicles - 1
            ' Only wheeled vehicles have a separate vehicle body; every vehicle has a chassis body
            ' plus intWheelCount wheel bodies and wheel objects, indexed from 0.
            If Vehicles(sCount).bHasWheels = True Then
                Physics.DestroyBody(Vehicles(sCount).lPhyVehicle)
            End If

            Physics.DestroyBody(Vehicles(sCount).lPhyChassis)

            For intX = 0 To Vehicles(sCount).intWheelCount - 1
                Physics.DestroyBody(Vehicles(sCount).lPhyWheels(intX))
                Vehicles(sCount).Vehicle_Wheels(intX).Destroy()
                Vehicles(sCount).Vehicle_Wheels(intX) = Nothing
            Next

            ' bHasAttachment selects which chassis object the vehicle holds, Vehicle_ChassisA or
            ' Vehicle_ChassisS, and only that one is destroyed.
            If Vehicles(sCount).bHasAttachment = True Then
                Vehicles(sCount).Vehicle_ChassisA.Destroy()
                Vehicles(sCount).Vehicle_ChassisA = Nothing
            Else
                Vehicles(sCount).Vehicle_ChassisS.Destroy()
                Vehicles(sCount).Vehicle_ChassisS = Nothing
            End If

            ReDim Mesh(0)
        Next

#End Region

#Region "Destroy MiniMeshes"
        '--------------------------------------------------
        '                Destroy MiniMeshes
        '--------------------------------------------------
        For sCount = 0 To intNumMiniMeshes - 1
            MiniMeshes(sCount).Destroy()
            MiniMeshes(sCount) = Nothing
        Next

#End Region

#Region "Destroy Actors, their meshes and weapons"
        '--------------------------------------------------
        '            Destroy Actors and their Meshes/Weapons
        '--------------------------------------------------
        For sCount = 0 To intNumActors - 1
            Physics.DestroyBody(lPhyActors(sCount))

            ' Every actor loses its physics body and TVActor, but only actors with bUpdateAI own a
            ' mesh, an optional weapon and a bullet set; the bullets are destroyed as 201 entries,
            ' 0 to 200, when the array and its first entry exist.
            If Actor(sCount).bUpdateAI = True Then

                ActorMeshes(sCount).Destroy()
                ActorMeshes(sCount) = Nothing

                If Not ActorWeapons(sCount) Is Nothing Then ActorWeapons(sCount).Destroy()

                If Not Actor(sCount).Bullet Is Nothing Then
                    If Not Actor(sCount).Bullet(0) Is Nothing Then
                        For intBulletX = 0 To 200
                            Actor(sCount).Bullet(intBulletX).Destroy()
                        Next
                    End If
                End If
            End If

            Actors(sCount).Destroy()
            Actors(sCount) = Nothing
        Next

        ReDim Actor(0)
        ReDim ActorWeapon(0)
#End Region

#Region "Weapons"
        '--------------------------------------------------
        '                    Weapons
        '--------------------------------------------------
        For sCount = 0 To intNumWeapons - 1
            PlayerWeapons(sCount) = Nothing
        Next
#End Region

#Region "Sprites"
        '--------------------------------------------------
        '                      Sprites
        '--------------------------------------------------
        For sCount = 0 To intNumSprites - 1
            ReDim Sprites(0)
        Next
#End Region

#Region "Scripts"
        '--------------------------------------------------
        '                      Scripts
        '--------------------------------------------------
        For sCount = 0 To intNumScripts - 1
            ReDim Scripts(0)
        Next
#End Region

#Region "TempMesh"
        '--------------------------------------------------
        '                    TempMesh
        '--------------------------------------------------
        ' destroy tempmeshes
        For sCount = 0 To 99
            ' Player item slots 0 to 99 are marked not held, so the next level starts with none.
            PlayerItems(sCount).bHasIt = False
        Next

        For sCount = 1 To 5000
            ' Slots 1 to 5000 are destroyed one by one with no Nothing check, so every slot must
            ' hold an object when this runs; the same holds for the 201 bullets below.
            TempMesh(sCount).Destroy()
            TempMesh(sCount) = Nothing
        Next
#End Region

#Region "Player shadow"
        '--------------------------------------------------
        '                   Player shadow
        '--------------------------------------------------
        Physics.DestroyBody(lPhyPlayer(1))
        ' The player's bodies, dummies and up-joints exist at indices 1 and 2, and both sets are
        ' removed.
        PlayerDummy(1).Destroy()
        Physics.DestroyBody(lPhyPlayerUpJoint(1))

        Physics.DestroyBody(lPhyPlayer(2))
        PlayerDummy(2).Destroy()
        Physics.DestroyBody(lPhyPlayerUpJoint(2))
#End Region

#Region "Bullets"
        '--------------------------------------------------
        '                    Bullets
        '--------------------------------------------------
        For sCount = 0 To 200
            Bullet(sCount).Destroy()
        Next

#End Region

#Region "Destroy all meshes, actors, minimeshes, landscapes"
        '--------------------------------------------------
        ' Destroy all meshes, actors, minimeshes, landscapes
        '--------------------------------------------------
        Scene.DestroyAllMeshes()
        Scene.DestroyAllActors()
        Scene.DestroyAllMinimeshes()
        Scene.DestroyAllLandscapes()
#End Region

#Region "Textures"
        '--------------------------------------------------
        '                      Textures
        '--------------------------------------------------
        ' Remove textures from memory
        Textures.DeleteAllTextures()
#End Region

#Region "Water"
        '--------------------------------------------------
        '                      Water
        '--------------------------------------------------
        If bLevelHasWater = True Then
            ' With the water shader on, both reflection surfaces are destroyed; without it, only
            ' the WaterMesh reference is dropped. Clearing bLevelHasWater makes
            ' Render_Rendersurface skip water until the flag is set again.
            If EngineSettings.bWaterShader = True Then
                WaterRSurface1.Destroy()
                WaterRSurface2.Destroy()
            Else
                WaterMesh = Nothing
            End If
            bLevelHasWater = False
        End If
#End Region

#Region "Lights"
        '--------------------------------------------------
        '                       Lights
        '--------------------------------------------------
        ' Destroy lights
        AIObjActor.Destroy()
        Lights.DeleteAllLights()
#End Region

#Region "Scripts"
        '--------------------------------------------------
        '              Scripts enabled/loaded
        '--------------------------------------------------
        For sCount = 1 To 10
            ' Custom script slots run 1 to 10. Each slot is marked disabled and unloaded, and
            ' every internal sound of the slot with a non-zero lSound has its channel paused
            ' through Sound_Stop.
            bCustomScriptEnabled(sCount) = False
            bCustomScriptLoaded(sCount) = False

            If Not InternalScripts(sCount).sInternal_Sound Is Nothing Then
                For sVarCount As Short = 0 To UBound(InternalScripts(sCount).sInternal_Sound)
                    If InternalScripts(sCount).sInternal_Sound(sVarCount).lSound <> 0 Then Sound_Stop(InternalScripts(sCount).sInternal_Sound(sVarCount).lChannel)
                Next sVarCount
            End If
        Next sCount
#End Region

#Region "Reset variables"
        '--------------------------------------------------
        '                  Reset variables
        '--------------------------------------------------
        intNumLands = 0
        intNumMeshes = 0
        intNumMiniMeshes = 0
        intNumActors = 0
        intNumWeapons = 0
        intNumSprites = 0
        intNumScripts = 0
        intNumVehicles = 0

        intNumAIPTypes = 0
        intNumMaps = 0
        intNumMMaterials = 0
        intNumVPTypes = 0

        intNewMeshCounter = 9900
#End Region

        ' This also runs on the shutdown path through Engine_UnInit, where the game loop does not
        ' remove the profiler sections itself.
        Engine_UnInit_Profiler()
    End Sub

#End Region

#Region "Sound functions"
    '--------------------------------------------------
    '                 Sound functions
    '--------------------------------------------------
    Private Sub Sound_Init_Speech()
    End Sub

    ''' <summary>
    ''' FMOD is created and initialised with 200 channels, and the 3D doppler, distance and rolloff
    ''' scales are all set to 1. The master group volume becomes lSoundVolume / 10, so a setting of
    ''' 10 gives full volume 1.0 and 5 gives 0.5. Unlike the other sound routines, this one does not
    ''' test bSoundEnable.
    ''' </summary>
    Private Sub Sound_Init()
        Dim lMasterGroup As Integer
        Dim result As Object = fmodex.FMOD_System_Create(lSoundSystem)
        result = fmodex.FMOD_System_Init(lSoundSystem, 200, fmodex.FMOD_INITFLAGS.FMOD_INIT_NORMAL, 0)
        result = fmodex.FMOD_System_Set3DSettings(lSoundSystem, 1, 1, 1)
        result = fmodex.FMOD_System_GetMasterChannelGroup(lSoundSystem, lMasterGroup)
        fmodex.FMOD_ChannelGroup_SetVolume(lMasterGroup, EngineSettings.lSoundVolume / 10)
    End Sub

    ''' <summary>
    ''' Runs after every level sound has been released in Engine_UnInit; the system handle is closed
    ''' before it is released.
    ''' </summary>
    Private Sub Sound_UnInit()
        If EngineSettings.bSoundEnable = True Then
            Dim result As Object = fmodex.FMOD_System_Close(lSoundSystem)
            result = fmodex.FMOD_System_Release(lSoundSystem)
        End If
    End Sub

    Private Sub Sound_UnloadLevelSounds()
        ' Any failing release is skipped and the remaining sounds are still released. An ambient
        ' recorded in lAllSounds is left to the last loop, so no handle is released twice.
        On Error Resume Next
        If EngineSettings.bSoundEnable = True Then
            Dim sCount As Short
            Dim result As Object

            For sCount = 0 To intNumMeshes - 1
                If Mesh(sCount).sAmbient.lSound <> 0 And Array.IndexOf(lAllSounds, Mesh(sCount).sAmbient.lSound) = -1 Then
                    result = fmodex.FMOD_Sound_Release(Mesh(sCount).sAmbient.lSound)
                End If
            Next

            For sCount = 0 To intNumSprites - 1
                If Sprites(sCount).sAmbient.lSound <> 0 And Array.IndexOf(lAllSounds, Sprites(sCount).sAmbient.lSound) = -1 Then
                    result = fmodex.FMOD_Sound_Release(Sprites(sCount).sAmbient.lSound)
                End If
            Next

            For sCount = 0 To intNumScripts - 1
                If Scripts(sCount).sAmbient.lSound <> 0 And Array.IndexOf(lAllSounds, Scripts(sCount).sAmbient.lSound) = -1 Then
                    result = fmodex.FMOD_Sound_Release(Scripts(sCount).sAmbient.lSound)
                End If
            Next

            ' Sound_Create never fills slot 0, so the walk starts at 1. The credits sound is
            ' skipped because Engine_UnInit plays it in Render_Credits after this runs.
            For sCount = 1 To 200
                If Sounds.sCredits.lSound <> lAllSounds(sCount) AndAlso lAllSounds(sCount) <> 0 Then
                    result = fmodex.FMOD_Sound_Release(lAllSounds(sCount))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Puts the listener at vPos with zero velocity, up along +Y and forward from the heading
    ''' vAngle.x; for example, 0 faces (0, 0, 1) and pi/2 faces (1, 0, 0). It then steps FMOD,
    ''' restarts looping mesh ambients whose channel is no longer playing, and moves each mesh
    ''' ambient to its mesh position plus vSOffset.
    ''' </summary>
    Private Sub Sound_UpdateSystem()
        Dim sCount As Short
        Dim result As Object
        Dim vForward, vListenerPos, vUp, vVel As fmodex.FMOD_VECTOR

        If EngineSettings.bSoundEnable = True Then
            vListenerPos.x = vPos.x
            vListenerPos.y = vPos.y
            vListenerPos.z = vPos.z

            vForward.x = System.Math.Sin(vAngle.x)
            vForward.z = System.Math.Cos(vAngle.x)
            vForward.y = 0

            vUp.x = 0
            vUp.y = 1
            vUp.z = 0

            result = fmodex.FMOD_System_Set3DListenerAttributes(lSoundSystem, 0, vListenerPos, vVel, vForward, vUp)
            result = fmodex.FMOD_System_Update(lSoundSystem)

            For sCount = 0 To intNumMeshes - 1
                If Mesh(sCount).sAmbient.lSound <> 0 Then
                    If Mesh(sCount).sAmbient.bLoop = True And Sound_IsPlaying(Mesh(sCount).sAmbient) = False Then
                        Sound_Play(Mesh(sCount).sAmbient, Math.VAdd(Meshes(sCount).GetPosition(), Mesh(sCount).sAmbient.vSOffset))
                    End If

                    Sound_Update(Mesh(sCount).sAmbient, Math.VAdd(Meshes(sCount).GetPosition(), Mesh(sCount).sAmbient.vSOffset))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the channel is queried and the FMOD result is ignored; if lPlaying is not written it
    ''' stays 0, so the answer is False.
    ''' </summary>
    Private Function Sound_IsPlaying(ByRef sSound As soundtype) As Boolean
        Dim lPlaying As Integer
        Dim result As Object = fmodex.FMOD_Channel_IsPlaying(sSound.lChannel, lPlaying)
        Return lPlaying <> 0
    End Function

    ''' <summary>
    ''' When sound is disabled, this returns an empty soundtype whose lSound is 0, which callers
    ''' test with lSound &lt;&gt; 0. A zero min or max distance keeps the file's own value. bLoud
    ''' forces the default volume to 1. If all 200 lAllSounds slots are taken, the handle is not
    ''' recorded and Sound_UnloadLevelSounds releases it only as a mesh, sprite or script ambient.
    ''' </summary>
    Private Function Sound_Create(ByRef szFile As String, Optional ByRef sMinDist As Single = 0, Optional ByRef sMaxDist As Single = 0, Optional ByRef bLoop As Boolean = False, Optional ByRef b2DSound As Boolean = False, Optional ByRef lSoundPriority As Integer = 128, Optional ByVal bLoud As Boolean = False) As soundtype
        Dim sngFrequency, sngPan As Single
        Dim lPriority As Integer
        Dim sngVolume As Single
        Dim sCount As Short
        Dim lSound As Integer
        Dim result As fmodex.FMOD_RESULT
        Dim sngMaxDist, sngMinDist As Single
        Dim newSound As soundtype

        If EngineSettings.bSoundEnable = True Then
            If b2DSound = True Then
                result = fmodex.FMOD_System_CreateSound(lSoundSystem, szFile, fmodex.FMOD_MODE.FMOD_2D Or fmodex.FMOD_MODE.FMOD_HARDWARE, lSound)
            Else
                result = fmodex.FMOD_System_CreateSound(lSoundSystem, szFile, fmodex.FMOD_MODE.FMOD_3D Or fmodex.FMOD_MODE.FMOD_HARDWARE, lSound)
            End If
            Sound_Errcheck(result)

            ' The sound's own 3D distances are read first so that a zero argument keeps them: if
            ' they are min 1 and max 100, sMinDist 0 with sMaxDist 50 yields 1 and 50.
            result = fmodex.FMOD_Sound_Get3DMinMaxDistance(lSound, sngMinDist, sngMaxDist)
            If sMinDist <> 0 Then sngMinDist = sMinDist
            If sMaxDist <> 0 Then sngMaxDist = sMaxDist
            result = fmodex.FMOD_Sound_Set3DMinMaxDistance(lSound, sngMinDist, sngMaxDist)

            ' Looping for 3D sounds is set only here; a 2D sound first gets a non-looping 3D
            ' log-rolloff mode, which the 2D block below then overwrites using bLoop.
            If bLoop = True And b2DSound = False Then
                result = fmodex.FMOD_Sound_SetMode(lSound, fmodex.FMOD_MODE.FMOD_LOOP_NORMAL Or fmodex.FMOD_MODE.FMOD_3D_LOGROLLOFF)
            Else
                result = fmodex.FMOD_Sound_SetMode(lSound, fmodex.FMOD_MODE.FMOD_LOOP_OFF Or fmodex.FMOD_MODE.FMOD_3D_LOGROLLOFF)
            End If

            If b2DSound = True Then
                If bLoop = True Then
                    result = fmodex.FMOD_Sound_SetMode(lSound, fmodex.FMOD_MODE.FMOD_LOOP_NORMAL Or fmodex.FMOD_MODE.FMOD_2D)
                Else
                    result = fmodex.FMOD_Sound_SetMode(lSound, fmodex.FMOD_MODE.FMOD_LOOP_OFF Or fmodex.FMOD_MODE.FMOD_2D)
                End If
            End If

            ' Frequency and pan keep the sound's defaults; priority always becomes lSoundPriority,
            ' which is 128 unless given, and volume becomes 1 only with bLoud.
            result = fmodex.FMOD_Sound_GetDefaults(lSound, sngFrequency, sngVolume, sngPan, lPriority)
            If bLoud = True Then
                result = fmodex.FMOD_Sound_SetDefaults(lSound, sngFrequency, 1, sngPan, lSoundPriority)
            Else
                result = fmodex.FMOD_Sound_SetDefaults(lSound, sngFrequency, sngVolume, sngPan, lSoundPriority)
            End If

            newSound.lSound = lSound

            For sCount = 1 To 200
                If lAllSounds(sCount) = 0 Then
                    lAllSounds(sCount) = lSound
                    Exit For
                End If
            Next

            newSound.bLoop = bLoop
            Sound_Errcheck(result)
        End If

        Return newSound
    End Function

    ''' <summary>
    ''' Writes one generic log line for any result other than FMOD_OK and lets the caller carry on.
    ''' </summary>
    Private Sub Sound_Errcheck(ByRef result As fmodex.FMOD_RESULT)
        If result <> fmodex.FMOD_RESULT.FMOD_OK Then
            Engine.AddToLog("error loading sound")
        End If
    End Sub

    ''' <summary>
    ''' The sound starts paused on a free channel, gets its position and zero velocity, and only
    ''' then is unpaused, so it is not heard before it is placed. The channel handle is written back
    ''' to sSound.lChannel through ByRef, and Sound_Update, Sound_IsPlaying and Sound_Stop use it
    ''' later.
    ''' </summary>
    Private Sub Sound_Play(ByRef sSound As soundtype, ByRef vSPos As TV_3DVECTOR)
        Dim result As Object
        Dim vSoundPos, vSoundVel As fmodex.FMOD_VECTOR

        If EngineSettings.bSoundEnable = True Then
            vSoundPos.x = vSPos.x
            vSoundPos.y = vSPos.y
            vSoundPos.z = vSPos.z

            result = fmodex.FMOD_System_PlaySound(lSoundSystem, fmodex.FMOD_CHANNELINDEX.FMOD_CHANNEL_FREE, sSound.lSound, 1, sSound.lChannel)
            result = fmodex.FMOD_Channel_Set3DAttributes(sSound.lChannel, vSoundPos, vSoundVel)
            result = fmodex.FMOD_Channel_SetPaused(sSound.lChannel, 0)
            Sound_Errcheck(CInt(result))
        End If
    End Sub

    Private Sub Sound_Update(ByRef sSound As soundtype, ByRef vSPos As TV_3DVECTOR)
        Dim result As Object
        Dim vSoundPos, vSoundVel As fmodex.FMOD_VECTOR

        If EngineSettings.bSoundEnable = True Then
            vSoundPos.x = vSPos.x
            vSoundPos.y = vSPos.y
            vSoundPos.z = vSPos.z

            result = fmodex.FMOD_Channel_Set3DAttributes(sSound.lChannel, vSoundPos, vSoundVel)
        End If
    End Sub

    ''' <summary>
    ''' Takes a channel handle rather than a soundtype and pauses the channel if it is playing,
    ''' instead of stopping it; a channel that is not playing is left untouched.
    ''' </summary>
    Private Sub Sound_Stop(ByRef lChannel As Integer)
        Dim lPlaying As Integer

        If EngineSettings.bSoundEnable = True Then
            Dim result As Object = fmodex.FMOD_Channel_IsPlaying(lChannel, lPlaying)
            If lPlaying <> 0 Then
                result = fmodex.FMOD_Channel_SetPaused(lChannel, 1)
            End If
        End If
    End Sub
#End Region

End Module
