' Per-frame scripted behaviour for single actors, plus the generic AI state handlers that Script
' 10 falls back to. Each Script_NN routine is called once with bInitialize True to create its
' sounds and set its starting state, then repeatedly without it. Between calls, progress lives on
' the actor in Actor_Internal_State, bInternal_Bool, sngInternal_Sng and sInternal_Sound, and
' every timer advances by a multiple of sngTick. Script 04 plays a timed voice, footstep and
' lock-sound sequence, swings the physics body of mesh 30100 on a motorised hinge, and then
' watches the player. Script 10 plays five dialogue lines while freezing the player, then runs
' AI_Actor_Update_States_MAIN, which dispatches to the SEARCH, ATTACK and IDLE handlers that
' switch actions, animations and timers.
Partial Module MainEngine

    ''' <summary>
    ''' Hinge joint handles indexed by mesh index, the value Helper_GetMeshIndexFromID returns, in
    ''' parallel with lPhyMeshes; the script code reads it to limit, drive and measure the hinge
    ''' attached to mesh 30100.
    ''' </summary>
    Dim lPhyMeshesHinge() As Integer


    'Physics

    'Math

#Region "Script 04"

    ''' <summary>
    ''' Four-step sequence. State 1 runs the voice and footsteps on a timer, state 2 plays the lock
    ''' sound and then starts the hinge motor, state 3 waits for the hinge to open far enough, and
    ''' state 4 turns toward the player. Nothing here sets state 1, so the sequence only starts when
    ''' another routine sets Actor_Internal_State to 1.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_04(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        ' The initialization call only loads the four sounds used later: index 0 is the voice, 1
        ' the hinge movement, 2 the lock and 3 the footsteps.
        If bInitialize = True Then
            'Sounds
            Actor(intActorNo).sInternal_Sound(0) = Sound_Create("sounds\voices\powcampprison.wav", 50, 50, False, True, 128, True)
            Actor(intActorNo).sInternal_Sound(1) = Sound_Create("sounds\doormove9.wav", 50, 50, False, False, 128, True)
            Actor(intActorNo).sInternal_Sound(2) = Sound_Create("sounds\door_lock_2.wav", 50, 50, False, False, 128, True)
            Actor(intActorNo).sInternal_Sound(3) = Sound_Create("sounds\footsteps-4.wav", 50, 50, True, False, 128, True)
            Exit Sub
        End If

        Dim sngRotateStep As Single, sngRotation As Single, vRot As MTV3D65.TV_3DVECTOR

        Select Case Actor(intActorNo).Actor_Internal_State
            Case 1
                ' bInternal_Bool(0) latches, so the voice starts only on the first call in state 1
                ' rather than every frame.
                If Actor(intActorNo).bInternal_Bool(0) = False Then
                    Sound_Play(Actor(intActorNo).sInternal_Sound(0), vPos)
                    Actor(intActorNo).bInternal_Bool(0) = True
                End If

                ' Worked example: with sngTick = 20 each call adds 1. Footsteps then begin on the
                ' 101st call, and the move to state 2 happens on the 301st call.
                Actor(intActorNo).sngInternal_Sng(0) += 0.05 * sngTick

                If Actor(intActorNo).sngInternal_Sng(0) > 100 And Actor(intActorNo).bInternal_Bool(2) = False Then
                    Sound_Play(Actor(intActorNo).sInternal_Sound(3), Actor(intActorNo).vAPos)
                    Actor(intActorNo).bInternal_Bool(2) = True
                End If

                ' The footstep channel must be stopped explicitly before leaving state 1, because
                ' no later state touches sound 3.
                If Actor(intActorNo).sngInternal_Sng(0) > 300 Then
                    Sound_Stop(Actor(intActorNo).sInternal_Sound(3).lChannel)
                    Actor(intActorNo).Actor_Internal_State = 2
                End If

            Case 2
                If Actor(intActorNo).bInternal_Bool(1) = False Then
                    ' The lock sound is placed at the physics body of mesh 30100, so it comes from
                    ' the hinged object rather than from the actor.
                    Sound_Play(Actor(intActorNo).sInternal_Sound(2), Physics.GetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(30100))))
                    Actor(intActorNo).bInternal_Bool(1) = True
                End If

                Actor(intActorNo).sngInternal_Sng(1) += 0.05 * sngTick

                If Actor(intActorNo).sngInternal_Sng(1) > 100 Then
                    ' Resetting the timer is not needed for state 3. State 2 is left immediately
                    ' afterwards, so this block runs only once.
                    Actor(intActorNo).sngInternal_Sng(1) = 0

                    Sound_Play(Actor(intActorNo).sInternal_Sound(1), Physics.GetBodyPosition(lPhyMeshes(Helper_GetMeshIndexFromID(30100))))
                    ' The limits and the motor are both set on the same hinge handle that state 3
                    ' later reads the angle from.
                    Physics.SetHingeJointLimits(lPhyMeshesHinge(Helper_GetMeshIndexFromID(30100)), True, Math.Deg2Rad(360), Math.Deg2Rad(0))
                    Physics.SetHingeJointMotor(lPhyMeshesHinge(Helper_GetMeshIndexFromID(30100)), True, True, 2, 2)

                    Actor(intActorNo).Actor_Internal_State = 3

                End If

            Case 3
                sngRotation = Physics.GetHingeJointAngle(lPhyMeshesHinge(Helper_GetMeshIndexFromID(30100)))

                ' The motor stays on until the hinge angle reaches 2.26 in whatever units
                ' GetHingeJointAngle returns. Switching it off then leaves the body where it
                ' stopped, and the script moves to the watching state.
                If sngRotation >= 2.26 Then
                    Physics.SetHingeJointMotor(lPhyMeshesHinge(Helper_GetMeshIndexFromID(30100)), False, False, 0, 0)
                    Actor(intActorNo).Actor_Internal_State = 4
                End If

            Case 4
                ' The actor reacts only when the player is both visible and closer than 10 units.
                ' Otherwise it keeps its current facing.
                If Actor(intActorNo).bPlayerVisible = True And Actor(intActorNo).intDistance < 10 Then
                    sngRotation = AI_Actor_Func_GetAngle(intActorNo)
                    ' Within 10 degrees the actor snaps straight to the player and pauses its
                    ' attack action. Beyond 10 degrees it walks round in limited steps.
                    If sngRotation <= 10 Then
                        AI_Actor_Func_TurnTo(vPos, intActorNo)
                        AI_Actor_Func_SetAnimation_ByName(intActorNo, "look_idle")
                        AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                        Actor(intActorNo).bNewPosStarted = False

                    ElseIf sngRotation > 10 Then
                        AI_Actor_Func_SetAnimation_ByName(intActorNo, "walk2handed")
                        vRot = Actors(intActorNo).GetRotation

                        ' The step is capped at sngTick * 0.4 degrees per call. Example: with
                        ' sngTick = 20 and an angle of 25, the yaw moves 8 degrees this call. The
                        ' first branch only applies when the remaining angle is no larger than the
                        ' cap, which prevents overshooting.
                        If sngRotation <= sngTick * 0.4 Then
                            sngRotateStep = sngRotation
                        Else
                            sngRotateStep = sngTick * 0.4
                        End If

                        ' The sign of the angle picks the direction. A sign of 1 decreases yaw and
                        ' -1 increases it, and any other value leaves the rotation unchanged.
                        If AI_Actor_Func_GetAngleSign(intActorNo) = 1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                        ElseIf AI_Actor_Func_GetAngleSign(intActorNo) = -1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                        End If
                    End If
                End If

                ' The mesh 30107 test uses the segment from vOlPos to vPos, i.e. the player's
                ' movement over this frame. When that segment crosses the mesh while the player is
                ' visible, bInternalAIScript is cleared, which is the only way out of state 4.
                If Actor(intActorNo).bPlayerVisible = True And Meshes(Helper_GetMeshIndexFromID(30107)).Collision(vOlPos, vPos, MTV3D65.CONST_TV_TESTTYPE.TV_TESTTYPE_ACCURATETESTING) Then
                    Actor(intActorNo).bInternalAIScript = False
                End If

        End Select
    End Sub

#End Region

#Region "Script 05"

    ''' <summary>
    ''' Watching behaviour with no state machine. It works like state 4 of Script 04, but it also
    ''' makes the body of mesh 30107 non-collidable once the player crosses that mesh.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_05(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        If bInitialize = True Then
            Exit Sub
        End If

        Dim sngRotateStep As Single, sngRotation As Single, vRot As MTV3D65.TV_3DVECTOR

        With Actor(intActorNo)
            If .bPlayerVisible = True And .intDistance < 10 Then
                sngRotation = AI_Actor_Func_GetAngle(intActorNo)

                If sngRotation <= 10 Then
                    AI_Actor_Func_TurnTo(vPos, intActorNo)
                    AI_Actor_Func_SetAnimation_ByName(intActorNo, "look_idle")
                    AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                    .bNewPosStarted = False
                ElseIf sngRotation > 10 Then
                    AI_Actor_Func_SetAnimation_ByName(intActorNo, "walk2handed")
                    vRot = Actors(intActorNo).GetRotation

                    If sngRotation <= sngTick * 0.4 Then
                        sngRotateStep = sngRotation
                    Else
                        sngRotateStep = sngTick * 0.4
                    End If

                    If AI_Actor_Func_GetAngleSign(intActorNo) = 1 Then
                        Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                    ElseIf AI_Actor_Func_GetAngleSign(intActorNo) = -1 Then
                        Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                    End If
                End If
            End If

            If .bPlayerVisible = True And Meshes(Helper_GetMeshIndexFromID(30107)).Collision(vOlPos, vPos, MTV3D65.CONST_TV_TESTTYPE.TV_TESTTYPE_ACCURATETESTING) Then
                .bInternalAIScript = False
                ' Collision is switched off on the same mesh that triggered the exit, so after the
                ' handover the player can pass through that body in the physics simulation.
                Physics.SetBodyCollidable(lPhyMeshes(Helper_GetMeshIndexFromID(30107)), False)
            End If
        End With
    End Sub

#End Region

#Region "Script 06"

    ''' <summary>
    ''' Both the initialization call and the per-frame call return without changing the actor.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_06(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        If bInitialize = True Then
            Exit Sub
        End If
    End Sub

#End Region

#Region "Script 07"

    Private Sub AI_Actor_Execute_Internal_Script_07(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        If bInitialize = True Then
            Exit Sub
        End If
    End Sub

#End Region

#Region "Script 08"

    Private Sub AI_Actor_Execute_Internal_Script_08(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        If bInitialize = True Then
            Exit Sub
        End If
    End Sub

#End Region


#Region "Script 09"

    Private Sub AI_Actor_Execute_Internal_Script_09(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        If bInitialize = True Then
            Exit Sub
        End If

    End Sub

#End Region

#Region "Script 10"

    ''' <summary>
    ''' Boss dialogue sequence. State -1 waits for the player to come close, states 0 to 4 each play
    ''' one dialogue line, and state 5 hands the actor to the generic AI with shooting enabled.
    ''' </summary>
    Private Sub AI_Actor_Execute_Internal_Script_10(ByRef intActorNo As Short, Optional ByVal bInitialize As Boolean = False)
        If bInitialize = True Then
            Actor(intActorNo).sInternal_Sound(0) = Sound_Create("sounds\voices\bossdia1.wav", 500, 500, False, True, 128, True)
            Actor(intActorNo).sInternal_Sound(1) = Sound_Create("sounds\voices\bossdia2.wav", 10, 1000, False, False, 128, True)
            Actor(intActorNo).sInternal_Sound(2) = Sound_Create("sounds\voices\bossdia3.wav", 500, 500, False, True, 128, True)
            Actor(intActorNo).sInternal_Sound(3) = Sound_Create("sounds\voices\bossdia4.wav", 10, 1000, False, False, 128, True)
            Actor(intActorNo).sInternal_Sound(4) = Sound_Create("sounds\voices\bossdia5.wav", 10, 1000, False, False, 128, True)

            ' State -1 is the waiting state. The proximity check below is the only place that
            ' moves the actor out of it.
            Actor(intActorNo).Actor_Internal_State = -1
            Exit Sub
        End If


        'terminate script if robot is dead
        If Actor(intActorNo).intActorHealth <= 0 Then
            Sound_Stop(Actor(intActorNo).sInternal_Sound(0).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(1).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(2).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(3).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(4).lChannel)
            bEndGameWon = True
            Exit Sub
        End If

        'kill sounds if player is dead
        If Player.bDead = True Then
            Sound_Stop(Actor(intActorNo).sInternal_Sound(0).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(1).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(2).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(3).lChannel)
            Sound_Stop(Actor(intActorNo).sInternal_Sound(4).lChannel)
            bEndGameWon = False
            Exit Sub
        End If

        With Actor(intActorNo)

            ' Entering state 0 happens before the Select, so the first dialogue line starts in the
            ' same call. The player is frozen here and released only when state 5 is reached.
            If .bPlayerInFov = True And .bPlayerVisible = True And .Actor_Internal_State = -1 And .intDistance < 5 Then
                .Actor_Internal_State = 0
                Player.bNoShootAllowed = True
                Player.bNoMoveAllowed = True
                AI_Actor_Func_SetAnimation_ByName(intActorNo, "idle")
            End If

            Select Case .Actor_Internal_State
                Case 0
                    ' Each dialogue state follows the same pattern. A latch plays its line once,
                    ' and the state advances only after the line has finished and the player is
                    ' still in view and visible; if the player looks away, the sequence waits.
                    If .bInternal_Bool(0) = False Then
                        Sound_Play(.sInternal_Sound(0), vPos)
                        .bInternal_Bool(0) = True
                    End If

                    If .bInternal_Bool(0) = True And Sound_IsPlaying(.sInternal_Sound(0)) = False And _
                       .bPlayerInFov = True And .bPlayerVisible = True Then

                        .Actor_Internal_State = 1

                    End If
                Case 1
                    If .bInternal_Bool(1) = False Then
                        Sound_Play(.sInternal_Sound(1), .vAPos)
                        .bInternal_Bool(1) = True
                    End If

                    If .bInternal_Bool(1) = True And Sound_IsPlaying(.sInternal_Sound(1)) = False And _
                       .bPlayerInFov = True And .bPlayerVisible = True Then

                        .Actor_Internal_State = 2

                    End If
                Case 2
                    If .bInternal_Bool(2) = False Then
                        Sound_Play(.sInternal_Sound(2), vPos)
                        .bInternal_Bool(2) = True
                    End If

                    If .bInternal_Bool(2) = True And Sound_IsPlaying(.sInternal_Sound(2)) = False And _
                       .bPlayerInFov = True And .bPlayerVisible = True Then

                        .Actor_Internal_State = 3

                    End If

                Case 3
                    If .bInternal_Bool(3) = False Then
                        Sound_Play(.sInternal_Sound(3), .vAPos)
                        .bInternal_Bool(3) = True
                    End If

                    If .bInternal_Bool(3) = True And Sound_IsPlaying(.sInternal_Sound(3)) = False And _
                        .bPlayerInFov = True And .bPlayerVisible = True Then

                        .Actor_Internal_State = 4

                    End If

                Case 4
                    If .bInternal_Bool(4) = False Then
                        Sound_Play(.sInternal_Sound(4), .vAPos)
                        .bInternal_Bool(4) = True
                    End If

                    If .bInternal_Bool(4) = True And Sound_IsPlaying(.sInternal_Sound(4)) = False And _
                        .bPlayerInFov = True And .bPlayerVisible = True Then

                        ' Leaving the last dialogue state lifts both player restrictions set when
                        ' the sequence began.
                        .Actor_Internal_State = 5
                        Player.bNoShootAllowed = False
                        Player.bNoMoveAllowed = False

                    End If
            End Select

            ' During dialogue (states 0 to 4) the actor only turns to face a visible player within
            ' 40 units, using the same 10-degree snap and sngTick * 0.4 step cap as the other
            ' scripts. No animation is changed here.
            If .Actor_Internal_State < 5 And .Actor_Internal_State > -1 Then
                If .bPlayerVisible = True And .intDistance < 40 Then
                    Dim sngRotation As Single = AI_Actor_Func_GetAngle(intActorNo)

                    If sngRotation <= 10 Then
                        AI_Actor_Func_TurnTo(vPos, intActorNo)
                        .bNewPosStarted = False
                    ElseIf sngRotation > 10 Then
                        Dim sngRotateStep As Single, vRot As MTV3D65.TV_3DVECTOR

                        vRot = Actors(intActorNo).GetRotation

                        If sngRotation <= sngTick * 0.4 Then : sngRotateStep = sngRotation
                        Else : sngRotateStep = sngTick * 0.4
                        End If

                        If AI_Actor_Func_GetAngleSign(intActorNo) = 1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                        ElseIf AI_Actor_Func_GetAngleSign(intActorNo) = -1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                        End If
                    End If
                End If
            ' From state 5 on, this script runs the generic AI update, transition and bullet
            ' routines itself each call. It also re-asserts the player's freedom of movement and
            ' shooting every frame.
            ElseIf .Actor_Internal_State = 5 Then

                Player.bNoShootAllowed = False
                Player.bNoMoveAllowed = False

                AI_Actor_Update_States_MAIN(intActorNo)
                AI_Actor_Update_StateTransition(intActorNo)
                AI_Actor_Update_Bullets(intActorNo)

                Actor(intActorNo).Weapon.MaxDistance = 1
            End If


        End With
    End Sub

#End Region

#Region "States"

    ''' <summary>
    ''' Dispatches on Actor_State to the matching handler. A state value not listed here produces no
    ''' update.
    ''' </summary>
    Private Sub AI_Actor_Update_States_MAIN(ByRef intActorNo As Short)
        Select Case Actor(intActorNo).Actor_State
            Case ENUM_AI_Actor_State.AI_Actor_State_SEARCH
                AI_Actor_Update_States_SEARCH(intActorNo)
            Case ENUM_AI_Actor_State.AI_Actor_State_ATTACK
                AI_Actor_Update_States_ATTACK(intActorNo)
            Case ENUM_AI_Actor_State.AI_Actor_State_IDLE
                AI_Actor_Update_States_IDLE(intActorNo)
            Case ENUM_AI_Actor_State.AI_Actor_State_FLEE
                AI_Actor_Update_States_FLEE(intActorNo)
            Case ENUM_AI_Actor_State.AI_Actor_State_DIE
                AI_Actor_Update_States_DIE(intActorNo)
        End Select
    End Sub

    ''' <summary>
    ''' Only the two idle actions pick an animation. Any other action leaves the current animation
    ''' as it is.
    ''' </summary>
    Private Sub AI_Actor_Update_States_IDLE(ByRef intActorNo As Short)
        Select Case Actor(intActorNo).Actor_Action
            'Idle
            Case ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Unobserving
                AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Idle)
            Case ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Alert
                AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_IdleLook)

        End Select

    End Sub

    ''' <summary>
    ''' On Error Resume Next makes any failing statement in this routine fall through to the next
    ''' one. A failure in a sound or animation call therefore does not end the update.
    ''' </summary>
    Private Sub AI_Actor_Update_States_ATTACK(ByRef intActorNo As Short)
        On Error Resume Next

        ' The angle to the player is read once, up front, and shared by the shoot and aim
        ' branches.
        Dim sngRotation As Single = AI_Actor_Func_GetAngle(intActorNo)

        With Actor(intActorNo)
            Select Case .Actor_Action
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_shoot
                    ' Shooting needs the angle to be strictly under 10 degrees, whereas aiming
                    ' snaps at 10 or less. At or above 10 the action falls back to Aim.
                    If sngRotation < 10 Then
                        Sound_Update(.Weapon.sShoot, .vAPos)
                        AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Shoot)
                        ' One bullet is fired each time the shoot animation reports finished, so
                        ' the fire rate follows the animation length. BarCounter counts shots and
                        ' is reset to zero during reloading.
                        If AI_Actor_Func_IsAniFinished(intActorNo, False) = True Then
                            AI_Actor_Func_CreateBullet(intActorNo)  'ShootBullet
                            .intActorAmmo -= 1    'LessAmmo
                            .Weapon.BarCounter += 1
                            Sound_Play(.Weapon.sShoot, .vAPos)
                        End If
                    Else
                        AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim)
                    End If
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim
                    If sngRotation <= 10 Then
                        AI_Actor_Func_TurnTo(vPos, intActorNo)
                        AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                        .bNewPosStarted = False
                    ElseIf sngRotation > 10 Then

                        ' sngStepSound accumulates raw sngTick. Once it passes 100, one of four
                        ' step sounds is picked at random: Int(Rnd() * 4 + 1) gives 1 to 4,
                        ' because Rnd() is below 1.
                        If .sngStepSound > 100 Then
                            .sngStepSound = 0

                            Select Case CShort(Int(Rnd() * 4 + 1))
                                Case 1 : Sound_Play(Sounds.sAStep1, .vAPos)
                                Case 2 : Sound_Play(Sounds.sAStep2, .vAPos)
                                Case 3 : Sound_Play(Sounds.sAStep3, .vAPos)
                                Case 4 : Sound_Play(Sounds.sAStep4, .vAPos)
                            End Select

                        End If
                        .sngStepSound += sngTick

                        AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Walk)
                        Dim vRot As MTV3D65.TV_3DVECTOR = Actors(intActorNo).GetRotation()

                        Dim sngRotateStep As Single

                        ' This uses the same per-call turn cap as the scripts, at most sngTick *
                        ' 0.4 degrees toward the player.
                        If sngRotation <= sngTick * 0.4 Then : sngRotateStep = sngRotation
                        Else : sngRotateStep = sngTick * 0.4
                        End If

                        If AI_Actor_Func_GetAngleSign(intActorNo) = 1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y - Math.Deg2Rad(sngRotateStep) * 1, 0)
                        ElseIf AI_Actor_Func_GetAngleSign(intActorNo) = -1 Then
                            Actors(intActorNo).SetRotation(0, vRot.y + Math.Deg2Rad(sngRotateStep) * 1, 0)
                        End If
                    End If
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause

                    ' Example: with sngTick = 20 the timer gains 2 per call. It passes 10 on the
                    ' 6th call, then resets and switches to shoot.
                    .sngActionTimeElapsed += 0.1 * sngTick
                    If .sngActionTimeElapsed > 10 Then

                        .sngActionTimeElapsed = 0
                        AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_shoot)
                    End If
                    AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Idle)
                ' A flinch lasts a single call and goes straight to Pause.
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Flinch
                    AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause)
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Reload
                    Sound_Update(.Weapon.sReload, .vAPos)
                    ' Reloading takes two phases keyed on AIDoing.bReloading. The first call
                    ' starts the animation and sound. Later calls zero BarCounter and wait for the
                    ' animation to finish before returning to Aim and clearing the flag.
                    If .AIDoing.bReloading = False Then
                        AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Reload)
                        .AIDoing.bReloading = True
                        Sound_Play(.Weapon.sReload, .vAPos)
                    ElseIf .AIDoing.bReloading = True Then
                        .Weapon.BarCounter = 0
                        If AI_Actor_Func_IsAniFinished(intActorNo, False) = True Then
                            AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim)
                            .AIDoing.bReloading = False
                        End If
                    End If
            End Select
        End With
    End Sub

    Private Sub AI_Actor_Update_States_SEARCH(ByRef intActorNo As Short)
        With Actor(intActorNo)
            ' Actors flagged as not moving never search. They are switched to IDLE with the Alert
            ' action instead.
            If .bNotMovingCharacter = True Then
                AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_IDLE)
                AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Alert)
                Exit Sub
            End If

            Select Case .Actor_Action
                Case ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Search
                    ' Without a path, the TVPath object is replaced with a fresh one and the actor
                    ' stands still. A timer counts 0.05 * sngTick per call and requests a new path
                    ' to the player's current position vPos once it reaches 10.
                    If .AIPath.bHasPath = False Then
                        Path(intActorNo) = Nothing
                        Path(intActorNo) = New MTV3D65.TVPath

                        .AIDoing.bMoving = False
                        .sngSearchPathElapsed += 0.05 * sngTick
                        If .sngSearchPathElapsed >= 10 Then
                            AI_Actor_SEARCH_Path(ENUM_Search_Type.ThePlayer, intActorNo, vPos, 0)
                            ' The timer restarts at a random AI_Actor_Func_Rnd(15) value rather
                            ' than 0. This changes when the next path request falls, so actors do
                            ' not all ask at the same moment.
                            .sngSearchPathElapsed = 0 + AI_Actor_Func_Rnd(15)
                        End If
                    ElseIf .AIPath.bHasPath = True Then

                        ' Actors with cruise points walk along the path, and all others run.
                        If .intCruisePointNum > 0 Then
                            AI_Actor_SEARCH_Move(intActorNo, ENUM_Actor_Speed.Walk)
                        Else
                            AI_Actor_SEARCH_Move(intActorNo, ENUM_Actor_Speed.Run)
                        End If
                    End If
                Case ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Wait
                    .AIDoing.bMoving = False
                    ' Example: with sngTick = 20 this adds 2 per call and passes 15 on the 8th
                    ' call. The actor then returns to Search.
                    .sngActionTimeElapsed += 0.1 * sngTick
                    If .sngActionTimeElapsed > 15 Then
                        .sngActionTimeElapsed = 0
                        AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Search)
                    End If
                    AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Idle)
            End Select
        End With
    End Sub

    ''' <summary>
    ''' The FLEE state has no behaviour, so an actor in this state keeps its last animation and
    ''' position.
    ''' </summary>
    Private Sub AI_Actor_Update_States_FLEE(ByRef intActorNo As Short)

    End Sub

#End Region
End Module
