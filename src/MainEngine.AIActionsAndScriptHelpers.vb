' Runs per-tick behaviour for AI actors and level scripts: dying and looting bodies, detecting
' when an animation has ended, following and searching node paths, alerting nearby actors, killing
' by area, debug text, index lookups, and a scrolling landscape and track routine. All state lives
' in module arrays, indexed by actor number (Actor, Actors, ActorMeshes, lPhyActors, Path) or by
' mesh number (Mesh, Meshes, lPhyMeshes). AI_Actor_SEARCH_Path builds a node path and resets
' intActualNode to 0. AI_Actor_SEARCH_Move then walks that path every tick and calls SEARCH_Path
' again to reach the next cruise point. Script_Update_Custom_01 must run once with bInit True to
' fill its paging tables before Script_Update_Customs calls it each frame with False.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports MTV3D65
Imports System.Math

Partial Module MainEngine

    '****************************
    '* Object of AI Actor
    '****************************

    'Multiple Pathnodes



    'Custom Scripts
    'DONT add more than 10 custom scripts!!!
    'At least 6= 3trains+2track+trees ; atm there are 10  custom scripts
    '****************************
#Region "Script_Actions"
#Region "Action_DIE"
    ''' <summary>
    ''' Acts on the dying actor's current Actor_Action. DIE_Normal starts a death animation and,
    ''' once that animation ends, switches the actor to DIE_BeDead, where the player can loot the
    ''' body. The Headshot and Violent branches do nothing.
    ''' </summary>
    Private Sub AI_Actor_Update_States_DIE(ByRef intActorNo As Short)
        With Actor(intActorNo)
            Select Case .Actor_Action
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_BeDead

                    ' When bUpdateAI is False, BeDead only poses the body and sets the dead flags.
                    ' When it is True, the branch handles the player picking up the body's weapon
                    ' or ammo.
                    If Not .bUpdateAI Then
                        Actors(intActorNo).SetAnimationLoop(False)
                        AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_BeDeadBack) 'THIS SHOULD BE DIFFERENT

                        .AIDoing.bAnimationPlaying = True
                        .AIDoing.bDead = True

                        ' Removes the actor's physics body so the corpse is no longer simulated.
                        Physics.DestroyBody((lPhyActors(intActorNo)))
                    Else
                        ' Looting happens only when .intDistance is under 1.6 * iWorldScale. With
                        ' iWorldScale 1 that means closer than 1.6 units.
                        If .intDistance < 1.6 * iWorldScale Then
                            ' Picking up a weapon the player lacks gives half of MaxAmmo and sets
                            ' bHandedOverGun, so the body gives no ammo bonus after it.
                            If Not Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).bHasIt Then

                                'Get Actors Weapon
                                Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).bHasIt = True
                                ' The new weapon starts at half capacity. With MaxAmmo 30 the
                                ' player gets 15 rounds.
                                Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).CurrentAmmo = Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).MaxAmmo / 2
                                ' Switches the player to the weapon just taken and clears the
                                ' actor's own bHasIt, so the body no longer holds it.
                                Weapon_Change(Actor(intActorNo).Weapon.name)
                                Call Sound_Play(Sounds.sGetWeapon, .vAPos)
                                Actor(intActorNo).Weapon.bHasIt = False
                                .bHandedOverGun = True
                            Else
                                If Not (.bHandedOverGun) Then
                                    'Get Ammo for Actors Weapon
                                    Call Sound_Play(Sounds.sGetWeapon, .vAPos)
                                    ' Adds half of MaxAmmo to the player's ammo.
                                    Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).CurrentAmmo = Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).CurrentAmmo + Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).MaxAmmo / 2
                                    ' Caps ammo at MaxAmmo. With CurrentAmmo 25 and MaxAmmo 30,
                                    ' the sum is 40, which is cut back to 30.
                                    If Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).CurrentAmmo > Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).MaxAmmo Then Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).CurrentAmmo = Player.Weapon(Weapon_GetWeapon(Actor(intActorNo).Weapon.name)).MaxAmmo
                                    ' Setting the flag makes the ammo bonus a one-time gift per
                                    ' body.
                                    .bHandedOverGun = True
                                End If
                            End If

                        End If
                    End If
                    '*
                    '*
                    '*
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Normal
                    ' bAnimationPlaying makes this block run only on the first tick of DIE_Normal.
                    ' Later ticks take the ElseIf branch and wait for the animation to end.
                    If Not (.AIDoing.bAnimationPlaying) Then
                        Actors(intActorNo).SetAnimationLoop(False)
                        ' The death animation comes from AI_Actor_Func_Rnd3 called with the bounds
                        ' 9 and 10, cast to the animation enum. Looping is turned off first so the
                        ' animation stops at its last frame.
                        AI_Actor_Func_SetAnimation(intActorNo, CType(AI_Actor_Func_Rnd3(9, 10), ENUM_AI_Actor_Animation)) 'THIS SHOULD BE DIFFERENT

                        .AIDoing.bAnimationPlaying = True
                        .AIDoing.bDead = True

                        ' The physics body is removed as soon as the death animation starts, not
                        ' when it ends.
                        Physics.DestroyBody((lPhyActors(intActorNo)))

                    ElseIf .AIDoing.bAnimationPlaying Then
                        ' bAllowEqual True makes an animation frozen on its last keyframe count as
                        ' finished, which is what a non-looping animation does.
                        If AI_Actor_Func_IsAniFinished(intActorNo, True) Then
                            .Actor_Action = ENUM_AI_Actor_Action.AI_Actor_Action_DIE_BeDead
                        End If
                    End If

                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Headshot
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Violent

            End Select
        End With
    End Sub
#End Region
#Region "Action_SEARCH"
#Region "Part_Animation"
    ''' <summary>
    ''' Reports an animation as ended by comparing the keyframe stored on the previous call with the
    ''' current one. If the stored frame is greater, the animation wrapped around or restarted: for
    ''' example stored 24 and current 2 gives True. With bAllowEqual, an unchanged keyframe also
    ''' returns True. The result is False unless one of those tests sets it. Because each call
    ''' overwrites the stored frame, the function must be called every tick to compare consecutive
    ''' frames.
    ''' </summary>
    Private Function AI_Actor_Func_IsAniFinished(ByRef intActorNo As Short, Optional ByRef bAllowEqual As Boolean = False) As Boolean
        Dim AnimActor As MTV3D65.TVActor
        AnimActor = Actors(intActorNo)
        With Actor(intActorNo)
            If .sngCurrAnimKeyFrm > AnimActor.GetKeyFrame() Then
                AI_Actor_Func_IsAniFinished = True
            End If
            If bAllowEqual Then
                If .sngCurrAnimKeyFrm = AnimActor.GetKeyFrame() Then
                    AI_Actor_Func_IsAniFinished = True
                End If
            End If
            ' Stores this tick's keyframe and animation for the next comparison.
            .sngCurrAnimKeyFrm = AnimActor.GetKeyFrame()
            .lCurrAnim = AnimActor.GetCurrentAnimation()
        End With
        AnimActor = Nothing
    End Function

#End Region
#Region "Part_Movement"
    '*****************************************************************
    Private Sub AI_Actor_SEARCH_Move(ByRef intActorNo As Short, Optional ByRef ASpeed As ENUM_Actor_Speed = ENUM_Actor_Speed.Run)
        ' Moves the actor one tick along Path(intActorNo) toward node .AIPath.intActualNode. The
        ' base speed is 40 for Run, 20 for Walk and 10 for Sneak. Any other ASpeed leaves it at 0,
        ' so the body gets no horizontal push.
        Dim sngActorSpeed As Single
        Dim matActor As MTV3D65.TV_3DMATRIX
        With Actor(intActorNo)
            .AIDoing.bMoving = True

            If ASpeed = ENUM_Actor_Speed.Run Then
                Call AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Run)
                sngActorSpeed = 40
            ElseIf ASpeed = ENUM_Actor_Speed.Walk Then
                Call AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Walk)
                sngActorSpeed = 20
            ElseIf ASpeed = ENUM_Actor_Speed.Sneak Then
                Call AI_Actor_Func_SetAnimation(intActorNo, ENUM_AI_Actor_Animation.AI_Actor_Animation_Walk)
                sngActorSpeed = 10
            End If

            ' A node counts as reached within 1.5 * iWorldScale on the ground plane. The actor
            ' then moves to the next node and re-rolls its speed factor from AI_Actor_Func_Rnd2
            ' with the bounds 0.9 and 1.1, scaled by iWorldScale * 0.3.
            If AI_Func_Dist2D(.vAPos, Path(intActorNo).GetNode(.AIPath.intActualNode)) < 1.5 * iWorldScale Then
                .AIPath.intActualNode = .AIPath.intActualNode + 1
                .sngSpeed = AI_Actor_Func_Rnd2(0.9, 1.1) * iWorldScale * 0.3 'Min/Max Speedrandomizing

                ' Past the last node, an actor with cruise points paths to the next one and wraps
                ' around. With intCruisePointNum 3, the counter goes 0, 1, 2 and then back to 0.
                ' An actor without cruise points drops its path and switches to SEARCH_Wait.
                If .AIPath.intActualNode = Path(intActorNo).GetNodeCount Then
                    If (.intCruisePointNum > 0) And (.intCruiseCounter < .intCruisePointNum - 1) Then
                        .intCruiseCounter = .intCruiseCounter + 1
                        Call AI_Actor_SEARCH_Path(ENUM_Search_Type.point, intActorNo, .vCruisePoints(.intCruiseCounter))
                    ElseIf (.intCruisePointNum > 0) And (.intCruiseCounter = .intCruisePointNum - 1) Then
                        .intCruiseCounter = 0
                        Call AI_Actor_SEARCH_Path(ENUM_Search_Type.point, intActorNo, .vCruisePoints(0))
                    Else
                        .AIPath.bHasPath = False
                        Call AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Wait)
                    End If
                End If
            End If
            ' The actor turns toward the target node every tick, so its forward axis, used below,
            ' points along the path.
            Call AI_Actor_Func_TurnTo(Path(intActorNo).GetNode(.AIPath.intActualNode), intActorNo)

            ' The third row of the mesh matrix (m31, m32, m33) is used as the actor's forward
            ' direction.
            matActor = ActorMeshes(intActorNo).GetMatrix()

            '********************************************************
            Dim vOldVel, vNewVel As TV_3DVECTOR
            vOldVel = Physics.GetBodyLinearVelocity(lPhyActors(intActorNo))

            ' Horizontal velocity is forward * sngActorSpeed * 0.3 * sngSpeed, and the old
            ' vertical velocity is kept so gravity and falling still work. For a run with sngSpeed
            ' 0.3, the scale is 40 * 0.3 * 0.3 = 3.6.
            vNewVel = Math.VAdd(Math.VScale(UpgradeSupport.TV3D65TVGlobals_definst.Vector(matActor.m31, matActor.m32, matActor.m33), sngActorSpeed * 0.3 * .sngSpeed), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, vOldVel.y, 0))
            ' Velocity is written only when there is horizontal motion, so a zero speed leaves the
            ' body's current velocity alone.
            If (vNewVel.x <> 0.0 Or vNewVel.z <> 0.0) Then
                ' Footstep sounds need motion that survives rounding to three decimals, so tiny
                ' drift makes no noise.
                If (Round(vNewVel.x, 3) <> 0.0 Or Round(vNewVel.z, 3) <> 0.0) Then
                    With Actor(intActorNo)
                        ' sngStepSound collects sngTick until it passes 300. Then one of four step
                        ' sounds plays, chosen by Int(Rnd * 4 + 1), which gives 1 to 4, and the
                        ' timer restarts.
                        If .sngStepSound > 300 Then
                            .sngStepSound = 0
                            Select Case (Int((Rnd() * 4) + 1))
                                Case 1
                                    Call Sound_Play(Sounds.sAStep1, .vAPos)
                                Case 2
                                    Call Sound_Play(Sounds.sAStep2, .vAPos)
                                Case 3

                                    Call Sound_Play(Sounds.sAStep3, .vAPos)
                                Case 4

                                    Call Sound_Play(Sounds.sAStep4, .vAPos)

                            End Select
                        Else
                            .sngStepSound = .sngStepSound + sngTick
                        End If

                    End With
                End If
                Physics.SetBodyLinearVelocity(lPhyActors(intActorNo), vNewVel)

            End If
            ' Sets damping on the actor's body on every call, using 100 and a zero vector.
            Physics.SetDamping(lPhyActors(intActorNo), 100, New TV_3DVECTOR(0, 0, 0))
            '********************************************************


        End With
    End Sub
#End Region
#Region "Part_Path"

    ''' <summary>
    ''' Forces the actor into the SEARCH state and SEARCH_Search action, picks a target by
    ''' SearchType, then asks the node graph for a path. A Player, Point or Mate target closer than
    ''' 5 * iWorldScale returns early with no new path; for the player, the actor also switches to
    ''' SEARCH_Wait. Flee sets no target, so the previous vTargetPos is kept.
    ''' </summary>
    Private Sub AI_Actor_SEARCH_Path(ByRef SearchType As ENUM_Search_Type, ByRef intActorNo As Short, ByRef vPathTarget As MTV3D65.TV_3DVECTOR, Optional ByRef intMateActorNo As Short = 0)
        Dim vTemp As MTV3D65.TV_3DVECTOR
        Dim lNodes As Integer
        With Actor(intActorNo)
            If .Actor_State <> ENUM_AI_Actor_State.AI_Actor_State_SEARCH Then
                Call AI_Actor_Func_ChangeState(intActorNo, ENUM_AI_Actor_State.AI_Actor_State_SEARCH)
            End If
            If .Actor_Action <> ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Search Then
                Call AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Search)
            End If
            Select Case SearchType
                Case ENUM_Search_Type.ThePlayer
                    If (AI_Func_Dist2D(.vAPos, vPos) > (5 * iWorldScale)) Then
                        .AIPath.vTargetPos = vPos
                    Else
                        Call AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Wait)
                        Exit Sub
                    End If
                Case ENUM_Search_Type.point
                    If (AI_Func_Dist2D(.vAPos, vPathTarget) > (5 * iWorldScale)) Then
                        .AIPath.vTargetPos = vPathTarget
                    Else
                        Exit Sub
                    End If
                Case ENUM_Search_Type.Mate
                    If (AI_Func_Dist2D(.vAPos, ActorMeshes(intMateActorNo).GetPosition()) > (5 * iWorldScale)) Then
                        .AIPath.vTargetPos = ActorMeshes(intMateActorNo).GetPosition()
                    Else
                        Exit Sub
                    End If
                Case ENUM_Search_Type.Flee
                Case ENUM_Search_Type.RandomAroundPlayer
                    ' Picks a random point within plus or minus 10 * iWorldScale of the player's x
                    ' and z, using the player's height. vPos here is the module variable; this
                    ' routine has no local of that name.
                    vTemp = UpgradeSupport.TV3D65TVGlobals_definst.Vector(vPos.x + AI_Actor_Func_Rnd2(-10 * iWorldScale, 10 * iWorldScale), vPos.y, vPos.z + AI_Actor_Func_Rnd2(-10 * iWorldScale, 10 * iWorldScale))
                    If (AI_Func_Dist2D(.vAPos, vTemp) > (-10 * iWorldScale)) Then
                        .AIPath.vTargetPos = vTemp
                    Else
                        Exit Sub
                    End If
            End Select
            ' The path is rebuilt only when .intDistance exceeds 2 * iWorldScale. Otherwise lNodes
            ' stays at its initial 0 and the actor ends up in SEARCH_Wait below.
            If (.intDistance > (2 * iWorldScale)) Then
                If Not .bHasOwnNodes Then
                    ' An actor with its own node set searches .AIObjOwn; otherwise it uses the
                    ' shared AIObjActor graph. FindNodePath writes its result into lNodes.
                    Path(intActorNo) = AIObjActor.FindNodePath(.vAPos, .AIPath.vTargetPos, lNodes)
                Else
                    Path(intActorNo) = .AIObjOwn.FindNodePath(.vAPos, .AIPath.vTargetPos, lNodes)
                End If
            End If
            ' Only an lNodes value of 1 counts as success. It starts the walk at node 0 and clears
            ' the search timer; any other value drops the path and switches to SEARCH_Wait.
            If (lNodes = 1) Then
                .AIPath.bHasPath = True
                .AIPath.intActualNode = 0
                .sngSearchPathElapsed = 0
            Else
                .AIPath.bHasPath = False
                Call AI_Actor_Func_ChangeAction(intActorNo, ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Wait)
            End If

        End With
    End Sub
#End Region
#End Region
#Region "Action_ATTACK"
#Region "Part_Flank"
#End Region
#End Region
#Region "Part_Misc"
    ''' <summary>
    ''' Alerts other actors near this one. Each other actor within 40 * iWorldScale on the ground
    ''' plane, with no wall in between, is sent a Mate search toward this actor: the loop actor is
    ''' the searcher and intActorNo is the mate. Its sngNotFoundTimer is also reset.
    ''' </summary>
    Private Sub AI_Actor_ATTACK_FindMates(ByRef intActorNo As Short)
        Dim intLoop As Short
        Dim ActorMesh As MTV3D65.TVMesh
        ActorMesh = ActorMeshes(intActorNo)
        For intLoop = 0 To intNumActors - 1
            If intLoop <> intActorNo Then
                If (AI_Func_Dist2D(ActorMesh.GetPosition(), Actors(intLoop).GetPosition()) < 40 * iWorldScale) Then
                    If Not (AI_Actor_Func_WallInTheWay(ActorMesh.GetPosition(), Actors(intLoop).GetPosition(), intActorNo)) Then
                        Call AI_Actor_SEARCH_Path(ENUM_Search_Type.Mate, intLoop, ActorMesh.GetPosition(), intActorNo)
                        Actor(intLoop).sngNotFoundTimer = 0
                    End If
                End If
            End If
        Next intLoop
        ActorMesh = Nothing
    End Sub
#End Region
#End Region
#Region "Script_General"
#Region "General"
    ''' <summary>
    ''' Sets health to -10 for every actor within intRadius * iWorldScale of the centre, measured on
    ''' the ground plane. No state or action is changed here; only the health value is set.
    ''' </summary>
    Private Sub AI_Actor_KillActorsByRadius(ByVal vCircCenter As MTV3D65.TV_3DVECTOR, ByVal intRadius As Integer)
        Dim intLoop As Short
        For intLoop = 0 To intNumActors - 1
            If AI_Func_Dist2D(vCircCenter, Actors(intLoop).GetPosition()) < intRadius * iWorldScale Then
                Actor(intLoop).intActorHealth = -10
            End If
        Next intLoop
    End Sub
#End Region
#Region "Debug"


    ''' <summary>
    ''' Returns the name of the animation the actor is currently playing, for debug display.
    ''' </summary>
    Private Function AI_Actor_Debug_GetAnimName(ByRef intActorNo As Short) As String

        AI_Actor_Debug_GetAnimName = Actors(intActorNo).GetAnimationName(Actors(intActorNo).GetCurrentAnimation())

    End Function

    ''' <summary>
    ''' Joins the set AIDoing flags, each with a leading space and a trailing comma. A dead, moving
    ''' actor gives " DEAD, MOVING,". With no flags set the result is empty.
    ''' </summary>
    Private Function AI_Actor_Debug_GetDoingString(ByRef intActorNo As Short) As String
        Dim strSubStr As String
        strSubStr = ""
        With Actor(intActorNo)
            If .AIDoing.bAnimationPlaying Then
                strSubStr = strSubStr & " ANIMPLAY,"
            End If
            If .AIDoing.bDead Then
                strSubStr = strSubStr & " DEAD,"
            End If
            If .AIDoing.bHit Then
                strSubStr = strSubStr & " HIT,"
            End If
            If .AIDoing.bMoving Then
                strSubStr = strSubStr & " MOVING,"
            End If
            If .AIDoing.bReloading Then
                strSubStr = strSubStr & " RELOADING,"
            End If
        End With
        AI_Actor_Debug_GetDoingString = strSubStr
    End Function

    ''' <summary>
    ''' Maps the state enum to its name; an unlisted value gives an empty string.
    ''' </summary>
    Private Function AI_Actor_Debug_GetStateName(ByRef intActorNo As Short) As String
        With Actor(intActorNo)
            Select Case .Actor_State
                Case ENUM_AI_Actor_State.AI_Actor_State_IDLE
                    AI_Actor_Debug_GetStateName = "AI_Actor_State_IDLE"
                Case ENUM_AI_Actor_State.AI_Actor_State_SEARCH
                    AI_Actor_Debug_GetStateName = "AI_Actor_State_SEARCH"
                Case ENUM_AI_Actor_State.AI_Actor_State_ATTACK
                    AI_Actor_Debug_GetStateName = "AI_Actor_State_ATTACK"
                Case ENUM_AI_Actor_State.AI_Actor_State_FLEE
                    AI_Actor_Debug_GetStateName = "AI_Actor_State_FLEE"
                Case ENUM_AI_Actor_State.AI_Actor_State_DIE
                    AI_Actor_Debug_GetStateName = "AI_Actor_State_DIE"
                Case Else
                    AI_Actor_Debug_GetStateName = ""
            End Select
        End With
    End Function

    ''' <summary>
    ''' Maps the action enum to its name; an unlisted value gives "". ATTACK_shoot is shown as
    ''' "ATTACK_Shoot".
    ''' </summary>
    Private Function AI_Actor_Debug_GetActionName(ByRef intActorNo As Short) As String
        With Actor(intActorNo)
            Select Case .Actor_Action
                Case ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Alert
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_IDLE_Alert"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Unobserving
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_IDLE_Unobserving"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Search
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_SEARCH_Search"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_SEARCH_Wait
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_SEARCH_Wait"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Aim
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_ATTACK_Aim"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_shoot
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_ATTACK_Shoot"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Motion
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_ATTACK_Motion"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Pause
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_ATTACK_Pause"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Flinch
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_ATTACK_Flinch"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_ATTACK_Reload
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_ATTACK_Reload"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Headshot
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_DIE_Headshot"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Violent
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_DIE_Violent"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_Normal
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_DIE_Normal"
                Case ENUM_AI_Actor_Action.AI_Actor_Action_DIE_BeDead
                    AI_Actor_Debug_GetActionName = "AI_Actor_Action_DIE_BeDead"
                Case Else
                    AI_Actor_Debug_GetActionName = ""
            End Select
        End With
    End Function
#End Region
#End Region
#Region "Script_Helper"
    ''' <summary>
    ''' Linear search for a script whose intScriptID matches. The loop does not stop early, so with
    ''' duplicates the last match wins. With no match the result stays 0, the same as a hit at index
    ''' 0.
    ''' </summary>
    Private Function Script_Get_ScriptID(ByRef intScrId As Short) As Short
        Dim intLoop As Short
        For intLoop = 0 To intNumScripts - 1
            If Scripts(intLoop).intScriptID = intScrId Then
                Script_Get_ScriptID = intLoop
            End If
        Next intLoop
    End Function

    ''' <summary>
    ''' Finds the mesh whose intId equals the target value stored in slot iScript_Action of mesh
    ''' intMeshID's script. The last match wins, and no match returns 0. The comparison depends on
    ''' Option Strict Off for any type conversion.
    ''' </summary>
    Private Function Script_Get_MeshID(ByRef intMeshID As Short, ByRef iScript_Action As Short) As Short
        Dim intLoop As Short
        For intLoop = 0 To intNumMeshes - 1
            If Mesh(intLoop).intId = Mesh(intMeshID).Mesh_Script.szTargetValue(iScript_Action) Then
                Script_Get_MeshID = intLoop
            End If
        Next intLoop
    End Function

    ''' <summary>
    ''' Turns an actor intId into its array index. The last match wins, and no match returns 0.
    ''' </summary>
    Private Function Script_Get_ActorID(ByRef intSearchActorID As Short) As Short
        Dim intLoop As Short
        For intLoop = 0 To intNumActors - 1
            If Actor(intLoop).intId = intSearchActorID Then
                Script_Get_ActorID = intLoop
            End If
        Next intLoop
    End Function

    ''' <summary>
    ''' Turns a mesh intId into its array index. The last match wins, and no match returns 0.
    ''' </summary>
    Private Function Script_Get_MeshIDCascaded(ByRef intSearchMeshID As Short) As Short
        Dim intLoop As Short
        For intLoop = 0 To intNumMeshes - 1
            If Mesh(intLoop).intId = intSearchMeshID Then
                Script_Get_MeshIDCascaded = intLoop
            End If
        Next intLoop
    End Function
#End Region
#Region "Custom"
#Region "Tools"
    ''' <summary>
    ''' Each frame, runs custom scripts 1 to 10 whose slot in bCustomScriptEnabled is True, passing
    ''' bInit False. Slot 0 is not checked.
    ''' </summary>
    Private Sub Script_Update_Customs()
        If bCustomScriptEnabled(1) Then Call Script_Update_Custom_01(False)
        If bCustomScriptEnabled(2) Then Call Script_Update_Custom_02(False)
        If bCustomScriptEnabled(3) Then Call Script_Update_Custom_03(False)
        If bCustomScriptEnabled(4) Then Call Script_Update_Custom_04(False)
        If bCustomScriptEnabled(5) Then Call Script_Update_Custom_05(False)
        If bCustomScriptEnabled(6) Then Call Script_Update_Custom_06(False)
        If bCustomScriptEnabled(7) Then Call Script_Update_Custom_07(False)
        If bCustomScriptEnabled(8) Then Call Script_Update_Custom_08(False)
        If bCustomScriptEnabled(9) Then Call Script_Update_Custom_09(False)
        If bCustomScriptEnabled(10) Then Call Script_Update_Custom_10(False)
    End Sub
#End Region
#Region "Vechicles"
#Region "Train"
    'Objekt Train
    Private Sub Script_Update_Custom_01(ByVal bInit As Boolean)
        'I know this is a bad way doing this. I just want to test the Landscape.. each track is an own obj.. so each track section - with the trees - + 200m "distance" also the train and the traintree must be doubled...  effect? may rise if PCs have to little VRAM... next time: use distance/Cont-/Multi-levelscripts....
        ' or just render what you see, and not what you just know is exist
        Dim sngTrainTrackSpeed As Single = 0.01
        ' Scrolls three landscapes, three track meshes and all meshes with intId 1011 or 1012
        ' toward negative z by sngTrainTrackSpeed * sngTick each frame. When a watched piece
        ' passes a threshold, the pieces are put back at fixed positions and the paging slots
        ' swapped. The local vPos hides the module-level vPos inside this routine.
        Dim vTrainPos As MTV3D65.TV_3DVECTOR
        Dim vTrackPos As MTV3D65.TV_3DVECTOR
        Dim intLoop As Integer
        Dim i As Short
        Dim LTemp As Integer
        Dim iTemp As Short
        Dim vPos As MTV3D65.TV_3DVECTOR
        'Init
        If bInit Then
            ' Paging slots hold landscape indices 0 to 2 and mesh intIds for the track (2001 to
            ' 2003) and trees (1011 to 1013). Track meshes are looked up by intId, not by index.
            iCustomTrainPaging(1) = 0
            iCustomTrainPaging(2) = 1
            iCustomTrainPaging(3) = 2
            iCustomTrainTrackPaging(1) = 2001
            iCustomTrainTrackPaging(2) = 2002
            iCustomTrainTrackPaging(3) = 2003
            iCustomTrainTreesPaging(1) = 1011
            iCustomTrainTreesPaging(2) = 1012
            iCustomTrainTreesPaging(3) = 1013

            'Reinit (new)
            For intLoop = 0 To intNumMeshes - 1
                ' For each mesh with intId 1011, adds three copies with intId 1012, placed 302,
                ' 604 and 906 units further along z. lPhyMeshes, Meshes and Mesh grow together so
                ' one index refers to the same mesh in all three. The For limit is read once, so
                ' the new copies are not scanned again.
                If Mesh(intLoop).intId = 1011 Then
                    For i = 1 To 3
                        ReDim Preserve lPhyMeshes(UBound(lPhyMeshes) + 1)
                        ReDim Preserve Meshes(UBound(Meshes) + 1)
                        ReDim Preserve Mesh(UBound(Mesh) + 1)
                        Meshes(UBound(Meshes)) = Meshes(intLoop).Duplicate(-1, True)
                        Mesh(UBound(Meshes)).intId = 1012
                        Mesh(UBound(Meshes)).intMeshIndex = Meshes(UBound(Meshes)).GetIndex()
                        vPos = Meshes(intLoop).GetPosition()
                        Meshes(UBound(Meshes)).SetPosition(vPos.x, vPos.y, vPos.z + (302 * i))
                        intNumMeshes = intNumMeshes + 1
                    Next i
                End If
            Next intLoop

            ' Initialisation returns without moving anything.
            Exit Sub
        End If
        'Move
        For i = 0 To intNumLands - 1
            ' Each landscape moves back by speed times tick. With sngTick 16 that is 0.16 units
            ' per frame.
            Landscapes(i).SetPosition(Landscapes(i).GetPosition().x, Landscapes(i).GetPosition().y, Landscapes(i).GetPosition().z - sngTrainTrackSpeed * sngTick)
        Next i
        vPos = Landscapes(iCustomTrainPaging(2)).GetPosition()

        ' When the landscape in slot 2 passes z -112, slots 1, 2 and 3 are reset to z -112, 400
        ' and 912, which are 512 apart. Slots 1 and 3 are then swapped, so the order (0, 1, 2)
        ' becomes (2, 1, 0).
        If vPos.z < -112 Then 'For y Paging Var
            Landscapes(iCustomTrainPaging(1)).SetPosition(272, -108.8, -112)
            Landscapes(iCustomTrainPaging(2)).SetPosition(272, -108.8, 400)
            Landscapes(iCustomTrainPaging(3)).SetPosition(272, -108.8, 400 + 512) 'For y Paging Var
            iTemp = iCustomTrainPaging(1)
            iCustomTrainPaging(1) = iCustomTrainPaging(3)
            iCustomTrainPaging(3) = iTemp
        End If

        For i = 1 To 3
            ' Each track mesh is found again by intId through Helper_GetMeshIndexFromID and moved
            ' back the same distance as the landscapes.
            Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(i))).SetPosition(Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(i))).GetPosition().x, Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(i))).GetPosition().y, Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(i))).GetPosition().z - sngTrainTrackSpeed * sngTick)
        Next i
        ' Meshes with intId 1011 or 1012, including the copies made at init, scroll at the same
        ' rate.
        For LTemp = 0 To intNumMeshes - 1
            If Mesh(LTemp).intId = 1011 Or Mesh(LTemp).intId = 1012 Then
                vTrackPos = Meshes(LTemp).GetPosition()
                Meshes(LTemp).SetPosition(vTrackPos.x, vTrackPos.y, vTrackPos.z - sngTrainTrackSpeed * sngTick)
            End If
        Next LTemp

        'Code moves every track, every time.. that is wrong!
        vTrainPos = Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(2))).GetPosition()

        ' When track slot 2 passes z 132, the three tracks are reset to x 416.1, y -106.6 and z
        ' 132, 441 and 1014, then slots 1 and 3 are swapped, as for the landscapes.
        If vTrainPos.z < 132 Then 'For y Paging Var
            Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(1))).SetPosition(416.1, -106.6, 132)
            Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(2))).SetPosition(416.1, -106.6, 132 + 309)
            Meshes(Helper_GetMeshIndexFromID(iCustomTrainTrackPaging(3))).SetPosition(416.1, -106.6, 132 + 309 + 573)
            iTemp = iCustomTrainTrackPaging(1)
            iCustomTrainTrackPaging(1) = iCustomTrainTrackPaging(3)
            iCustomTrainTrackPaging(3) = iTemp
        End If

    End Sub
#End Region
#End Region
#End Region

End Module
