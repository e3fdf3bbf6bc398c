' Runs the per-frame engine loop. Profiler sections are registered by name, and each focused frame
' checks state, renders, updates, composites depth of field and glow, refreshes the off-screen
' surfaces and reads keys. Engine_GameLoop keeps going until bQuitLoop is set, a pending level
' change hands over to Create_All, or Check_Input2 clears bDoLoop; in that last case bEndGameLoop
' triggers the sound stops and Engine_UnInit. A loading sound that is still playing holds the loop
' before any frame work. The frame counter c paces the profiler timer resets.
Imports MTV3D65

Partial Module MainEngine
#Region "Engine loop functions"
    '--------------------------------------------------
    '                 Engine loop functions
    '--------------------------------------------------
    Dim c As Integer                                ' loop counter for resetting the profiler timers

    ''' <summary>
    ''' These names must match the strings given to Profiler.HookUp in the loop and to Unregister in
    ''' Engine_UnInit_Profiler; Checking is registered without a group.
    ''' </summary>
    Private Sub Engine_Init_Profiler()
        ' Init Profiler
        Profiler.Register("Actors", "Rendering")
        Profiler.Register("Meshes", "Rendering")
        Profiler.Register("Atmosphere", "Rendering")
        Profiler.Register("Vehicles", "Rendering")
        Profiler.Register("Landscapes", "Rendering")
        Profiler.Register("Shadows", "Rendering")
        Profiler.Register("2D", "Rendering")
        Profiler.Register("Rendersurface", "Rendering")
        Profiler.Register("RenderToScreen", "Rendering")
        Profiler.Register("Map", "Rendering")
        Profiler.Register("Physics", "Updating")
        Profiler.Register("AI", "Updating")
        Profiler.Register("Player", "Updating")
        Profiler.Register("Checking")
    End Sub

    Private Sub Engine_UnInit_Profiler()
        ' UnInit Profiler
        Profiler.Unregister("Actors")
        Profiler.Unregister("Meshes")
        Profiler.Unregister("Atmosphere")
        Profiler.Unregister("Vehicles")
        Profiler.Unregister("Landscapes")
        Profiler.Unregister("Shadows")
        Profiler.Unregister("2D")
        Profiler.Unregister("Rendersurface")
        Profiler.Unregister("RenderToScreen")
        Profiler.Unregister("Map")
        Profiler.Unregister("Physics")
        Profiler.Unregister("AI")
        Profiler.Unregister("Player")
        Profiler.Unregister("Checking")
    End Sub

    ''' <summary>
    ''' A level change returns right after Create_All(False) and skips the shutdown block; only an
    ''' exit through the Loop While condition reaches the bEndGameLoop check.
    ''' </summary>
    Private Sub Engine_GameLoop()
        Do
            If bQuitLoop = True Then Exit Sub


            ' Loading sound
            If Sounds.sCustLoad.lSound <> 0 And EngineSettings.bSoundEnable = True And bStartSoundPlaying = True Then

                ' While the custom loading sound still plays, the frame is skipped and only
                ' messages are pumped, so the level starts once that sound ends; clearing the flag
                ' makes later iterations skip this check.
                If Sound_IsPlaying(Sounds.sCustLoad) = True Then
                    Application.DoEvents()
                    Continue Do
                Else
                    bStartSoundPlaying = False
                End If
            End If
            Dim Hwnd As Integer
            ' GetFocus gives the handle of the application's form that holds focus, or 0, so the
            ' comparison fails whenever another window is active.
            Hwnd = MainEngine.GetFocus

            ' Main game loop
            If bEnableEngine = True Then

                If Hwnd = GameForm.Handle.ToInt32 Then
                    c += 1

                    ' ------------------
                    '   Change level
                    ' ------------------
                    ' we use this way of changing levels because the scripts just run too slow.
                    If szCHANGELEVEL <> "" Then
                        ' A non-empty szCHANGELEVEL is acted on at the start of a frame, before
                        ' any rendering or updating, so the old level is never half-drawn when it
                        ' is unloaded.
                        Engine_UnInit_Profiler()

                        Engine_LevelUnLoad()
                        Create_All(False)
                        Exit Sub
                    Else
                        ' Using disposes what Profiler.HookUp returns when its block ends, even on
                        ' an exception, which bounds each named section inside the StartLoop to
                        ' EndLoop frame.
                        Profiler.StartLoop()

                        Engine.Clear()
                        sngTick = Engine.AccurateTimeElapsed()

                        ' This makes sure all checkings completes before rendering starts
                        Using Profiler.HookUp("Checking")
                            Check_All()
                        End Using

                        Render_All()
                        Update_All()

                        Using Profiler.HookUp("RenderToScreen")

                            ' These effects are drawn before Render_Rendersurface calls
                            ' UpdateDepthOfField and UpdateGlow later in the frame, so they use
                            ' the updates made in the previous frame.
                            If EngineSettings.bDOF = True Then GFXEffects.DrawDepthOfField()

                            If EngineSettings.bGlow = True Then GFXEffects.DrawGlow()
                            Engine.RenderToScreen()

                        End Using

                        Using Profiler.HookUp("Rendersurface")
                            Render_Rendersurface()
                        End Using

                        Check_Input2()

                        ' reset the timers every 30 iterations
                        If c Mod 30 = 0 Then
                            ' c runs 1 to 30 and is reset on the 30th focused frame, so the timers
                            ' reset once every 30 such frames.
                            Profiler.ResetTimers()
                            c = 0
                        End If

                        Profiler.EndLoop()
                    End If

                Else
                    ' Without focus the thread sleeps 100 ms before pumping messages, so an
                    ' inactive window does not spin the CPU.
                    Threading.Thread.Sleep(100)
                End If
                Application.DoEvents()
            Else
                Application.DoEvents()
            End If
        Loop While bDoLoop = True

        ' Check_Input2 sets bEndGameLoop at the same time as it clears bDoLoop; if bDoLoop is
        ' cleared on its own, the method returns with the level still loaded.
        If bEndGameLoop = True Then
            ' unloading everything

            If Sounds.sLevelAmbient.lSound <> 0 Then Sound_Stop(Sounds.sLevelAmbient.lChannel)

            If Sounds.sLevelMusic.lSound <> 0 And EngineSettings.bMusicEnable = True Then
                Sound_Stop(Sounds.sLevelMusic.lChannel)
            End If

            Engine_UnInit()
        End If
    End Sub

    ' Key checking variables
    Dim bKeyPressedE As Boolean
    Dim bKeyPressedEsc As Boolean
    Dim bExitConfirm As Boolean

    ''' <summary>
    ''' The latch flag makes Escape act once per press, on the first frame the key is down, and
    ''' rearm only after release; E keeps the same kind of latch. In a menu-started session Escape
    ''' pauses and raises bExitConfirm, after which Z quits or N resumes.
    ''' </summary>
    Private Sub Check_Input2()
        ' ----------------------------------
        '  Doing stuff with key input
        ' ----------------------------------


        If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_E) = True And bKeyPressedE = False Then
            bKeyPressedE = True
        ElseIf Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_E) = False Then
            bKeyPressedE = False
        End If

        If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_ESCAPE) = True And bKeyPressedEsc = False Then
            bKeyPressedEsc = True
            If EngineSettings.bStartedByMenu = False Then
                bDoLoop = False
                bEndGameLoop = True
            Else
                bExitConfirm = True
                bPause = True
            End If
        ElseIf Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_ESCAPE) = False Then
            bKeyPressedEsc = False
        End If

        ' Exit confirm
        If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_Z) = True And bExitConfirm = True Then
            bDoLoop = False
            bEndGameLoop = True
        End If
        If Inp.IsKeyPressed(CONST_TV_KEY.TV_KEY_N) = True And bExitConfirm = True Then
            bExitConfirm = False
            bPause = False
        End If

    End Sub

    Private Sub Render_Rendersurface()
        ' Renders rendersurfaces
        If bLevelHasWater = True Then
            If EngineSettings.bWaterShader = True Then
                ' The water mesh is hidden while both water surfaces are drawn, so it does not
                ' appear in its own images, and is shown again afterwards.
                WaterMesh.Enable(False)
                WaterRSurface1.StartRender()

                ' Non-optimized reflection
                Render_Atmosphere()
                Render_Meshes(True)
                WaterRSurface1.EndRender()

                WaterRSurface2.StartRender()
                Render_Atmosphere()
                Render_Meshes(True)
                WaterRSurface2.EndRender()

                WaterMesh.Enable(True)
            End If
        End If

        ' ------------------
        '   DOF Surface
        ' ------------------
        If EngineSettings.bDOF = True Then
            DOFSurface1.StartRender()
            Render_Atmosphere()
            Render_Landscapes(False)
            Render_Actors(False, True)
            Render_Meshes(False)

            DOFSurface1.EndRender()
            GFXEffects.UpdateDepthOfField()
        End If

        ' ------------------
        '     Render glow
        ' ------------------
        If EngineSettings.bGlow = True Then
            GlowRSurface1.StartRender()
            Render_Atmosphere()
            Render_Landscapes(False)
            Render_Actors(False, True)
            Render_Meshes(False)
            GlowRSurface1.EndRender()
            GFXEffects.UpdateGlow()
        End If
    End Sub
#End Region

End Module
