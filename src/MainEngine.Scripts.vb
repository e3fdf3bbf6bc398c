' Runs the per-frame behaviour scripts attached to meshes. Script_Update visits every mesh that
' has a script, lets Script_Trigger decide whether the trigger holds this frame, and lets
' Script_Play run the action list once the mesh is playing. Script_Activate checks the condition
' and raises bActive. Script_CheckLimit decides when a run is over, and Script_Update then counts
' it, plays the end sound and starts the sprite. All of this state lives in each
' Mesh(i).Mesh_Script: the bActive, bPlaying and bNoPlay flags, the repeat and trigger counters,
' and the delay and run timers. The vis-group helpers switch meshes, actors, the landscape or the
' water shader on or off by group name.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Math
Imports System.Security.Cryptography
Imports System.IO
Imports System.Drawing.Printing
Imports MTV3D65
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX

Partial Module MainEngine

    ''' <summary>
    ''' Called once per frame. Custom scripts update first, then each mesh script steps through
    ''' trigger, play, start and limit in that fixed order. The order is what lets a single frame
    ''' both start a run and count the end of one.
    ''' </summary>
    Private Sub Script_Update()



        'Custom Scripts Update------------------------------------------
        Script_Update_Customs()
        '---------------------------------------------------------------
        'Check and Activate Conditions----------------------------------
        Dim da As Short
        For da = 0 To intNumMeshes - 1
            With Mesh(da)
                ' A mesh takes part only if it has a script, is not locked by bNoPlay, and still
                ' has repeats left. An intRepeat of -1 means unlimited. For example, with
                ' intRepeat 3 the counter runs 0, 1, 2, and once it reaches 3 the mesh is skipped
                ' for good. VB's And evaluates every operand here.
                If .intScriptID > -1 And ((.Mesh_Script.intRepeat > .Mesh_Script.intRepeatCounter) Or (.Mesh_Script.intRepeat = -1)) And .Mesh_Script.bNoPlay = False Then
                    Script_Trigger(da)
                    ' Script_Play is called before this frame's start check, so a run that begins
                    ' in this frame has its actions played from the next call of Script_Update.
                    If .Mesh_Script.bPlaying = True Then
                        Script_Play(da)
                    End If
                    ' A run starts only when the trigger set bActive in this same frame, because
                    ' Script_Trigger clears bActive on every call.
                    If .Mesh_Script.bPlaying = False And .Mesh_Script.bActive = True Then
                        .Mesh_Script.bPlaying = True
                        ' The start position and rotation are stored here. The distance limits in
                        ' Script_CheckLimit measure movement from voldpos, so a new start point is
                        ' taken for each run.
                        .Mesh_Script.voldpos = Physics.GetBodyPosition(lPhyMeshes(da))
                        .Mesh_Script.vOldRot = Meshes(da).GetRotation
                    End If
                    Dim bRunEnded As Boolean = False
                    ' The limit is checked right after a run may have started, so a limit that is
                    ' already met ends the run in the frame it began.
                    If .Mesh_Script.bPlaying = True And Script_CheckLimit(da) Then
                        .Mesh_Script.bPlaying = False
                        bRunEnded = True
                    End If
                    Dim db As Short
                    ' Script_CheckLimit also resets sngDelayTimer when the limit is reached, so
                    ' the next run waits the full sngDelay again. A run is counted only in the
                    ' frame it ends, not in the idle frames after it.
                    If bRunEnded And Script_CheckLimit(da) And .Mesh_Script.bPlaying = False Then
                        'reset script
                        .Mesh_Script.sngTimerAll = 0
                        ' sngTimerAll is zeroed above so that an LTimeAll limit measures each run
                        ' from zero. The counter added here is the one compared with intRepeat in
                        ' the entry condition.
                        .Mesh_Script.intRepeatCounter += 1
                        ' The end-of-run sound plays only when sAmbient holds a non-zero lSound
                        ' handle and the script is set to sound at its end.
                        If Not .Mesh_Script.sAmbient.lSound = 0 Then
                            If .Mesh_Script.Script_SoundStart = ENUM_Script_SoundStart.SSAtScriptEnd Then
                                Dim bSkipSound As Boolean
                                ' Other meshes that share this mesh's intId are checked. If any of
                                ' them has bNoPlay set, bSkipSound is raised and the sound is not
                                ' played.
                                For db = 0 To intNumMeshes - 1
                                    With Mesh(db)
                                        If db <> da Then
                                            If .intId = Mesh(da).intId Then
                                                If .Mesh_Script.bNoPlay = True Then bSkipSound = True
                                            End If
                                        End If
                                    End With
                                Next
                                ' The sound is placed at the physics body's current position
                                ' shifted by the sound's own vSOffset, not at the mesh's visual
                                ' position.
                                If bSkipSound = False Then Sound_Play(.Mesh_Script.sAmbient, Math.VAdd(Physics.GetBodyPosition(lPhyMeshes(da)), .Mesh_Script.sAmbient.vSOffset))
                            End If
                        End If
                        ' Each completed run gives the script sprite a chance to start.
                        ' Script_SpriteActivate does nothing once the sprite is already active.
                        Script_SpriteActivate(da)
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the script's condition is met. CnWeapon and CnNull always pass, and CnItem
    ''' passes only when the player holds the item indexed by intCondValue. Any other case, and a
    ''' missing item, fall through to the function's default of False.
    ''' </summary>
    Private Function Script_CheckCond(ByRef intMeshID As Short) As Boolean
        Select Case Mesh(intMeshID).Mesh_Script.Script_ConditionType
            Case ENUM_Script_CondType.CnItem
                If PlayerItems(Mesh(intMeshID).Mesh_Script.intCondValue).bHasIt Then Return True
            Case ENUM_Script_CondType.CnWeapon
                Return True
            Case ENUM_Script_CondType.CnNull
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Starts the script sprite once. It needs a positive intSpriteID and an inactive sprite. When
    ''' it starts, it plays the sprite's ambient sound at the sprite mesh's position.
    ''' </summary>
    Private Sub Script_SpriteActivate(ByRef intMeshID As Short)
        With Mesh(intMeshID).Mesh_Script
            If (.intSpriteID > 0) And Not .ScriptSprite.bSpriteActive Then
                .ScriptSprite.bSpriteActive = True
                Sound_Play(.ScriptSprite.sAmbient, .ScriptSprite.SpriteMesh.GetPosition)
                ' A sprite set to attach to its parent is bound to this mesh, and its position is
                ' copied from the mesh at the moment of activation.
                If .ScriptSprite.Sprite_AttachType = ENUM_Sprite_Attach.ATParent Then
                    .ScriptSprite.intAttachID = intMeshID
                    .ScriptSprite.vSpritePos = Meshes(intMeshID).GetPosition
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Raises the bCollided flag on a mesh. The TrBullet case in Script_Trigger reads that flag,
    ''' counts it as one hit and then clears it.
    ''' </summary>
    Private Sub Script_SetBulletCollided(ByRef intMeshID As Short)
        With Mesh(intMeshID)
            Mesh(intMeshID).bCollided = True
        End With
    End Sub

    ''' <summary>
    ''' Decides, one trigger type per mesh, whether the script fires this frame. A firing trigger
    ''' goes through Script_Activate, so the condition check still applies.
    ''' </summary>
    Private Sub Script_Trigger(ByRef intMeshID As Short)
        With Mesh(intMeshID)
            ' bActive is cleared first, so it stays True only in frames where the trigger actually
            ' fires.
            .Mesh_Script.bActive = False
            Select Case .Mesh_Script.Script_Trigger
                Case ENUM_Script_Trigger.TrAuto
                    Script_Activate(intMeshID)
                Case ENUM_Script_Trigger.TrBullet
                    ' Each hit counts once, because the flag is cleared as soon as it is counted.
                    ' For example, with intTriggerValue 3 the third hit activates the script, and
                    ' every later hit activates it again, since the counter only grows.
                    If Mesh(intMeshID).bCollided = True Then
                        .Mesh_Script.intTriggerCounter += 1
                        Mesh(intMeshID).bCollided = False
                        If .Mesh_Script.intTriggerValue <= .Mesh_Script.intTriggerCounter Then
                            Script_Activate(intMeshID)
                        End If
                    End If
                Case ENUM_Script_Trigger.TrDistance
                    Dim dist As Single
                    ' The trigger fires while the body lies strictly closer to vPos than
                    ' intTriggerValue. A body exactly at that distance does not fire it.
                    dist = Math.GetDistanceVec3D(Physics.GetBodyPosition(lPhyMeshes(intMeshID)), vPos)
                    If dist < .Mesh_Script.intTriggerValue Then
                        Script_Activate(intMeshID)
                    End If
                Case ENUM_Script_Trigger.TrCollide
                    ' The mesh must intersect the path from vOlPos to vPos. Each ladder action is
                    ' handed to Script_Play_Ladder with its index d, and Script_Activate is called
                    ' once for every other action in the list.
                    If Meshes(intMeshID).Collision(vOlPos, vPos) Then
                        Dim d As Integer
                        For Each sAction As ENUM_Script_Action In .Mesh_Script.Script_Action
                            ' d follows the For Each position, so it indexes Script_Action and its
                            ' parallel arrays in step with sAction.
                            If .Mesh_Script.Script_Action(d) = ENUM_Script_Action.ALadder Then
                                Script_Play_Ladder(intMeshID, d)
                            Else
                                Script_Activate(intMeshID)
                            End If
                            d = d + 1
                        Next
                    End If
                Case ENUM_Script_Trigger.TrUseKey
                    ' The use key fires the script only when the body is within intTriggerValue of
                    ' vPos, using the same distance rule as TrDistance.
                    If bKeyPressedE And Math.GetDistanceVec3D(Physics.GetBodyPosition(lPhyMeshes(intMeshID)), vPos) < .Mesh_Script.intTriggerValue Then
                        Script_Activate(intMeshID)
                        Dim bKeyPress As Boolean = False
                    End If
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Slots 1 to 10 are visited in order. For each slot whose custom script is loaded, Initialize
    ''' is called first, and then the slot's update routine is run once with True.
    ''' </summary>
    Private Sub Script_Custom_Init()
        If bCustomScriptLoaded(1) = True Then
            InternalScripts(1).Initialize()

            Call Script_Update_Custom_01(True)
        End If
        If bCustomScriptLoaded(2) = True Then
            InternalScripts(2).Initialize()

            Call Script_Update_Custom_02(True)
        End If
        If bCustomScriptLoaded(3) = True Then
            InternalScripts(3).Initialize()

            Call Script_Update_Custom_03(True)
        End If
        If bCustomScriptLoaded(4) = True Then
            InternalScripts(4).Initialize()

            Call Script_Update_Custom_04(True)
        End If
        If bCustomScriptLoaded(5) = True Then
            InternalScripts(5).Initialize()

            Call Script_Update_Custom_05(True)
        End If
        If bCustomScriptLoaded(6) = True Then
            InternalScripts(6).Initialize()

            Call Script_Update_Custom_06(True)
        End If
        If bCustomScriptLoaded(7) = True Then
            InternalScripts(7).Initialize()

            Call Script_Update_Custom_07(True)
        End If
        If bCustomScriptLoaded(8) = True Then
            InternalScripts(8).Initialize()

            Call Script_Update_Custom_08(True)
        End If
        If bCustomScriptLoaded(9) = True Then
            InternalScripts(9).Initialize()

            Call Script_Update_Custom_09(True)
        End If
        If bCustomScriptLoaded(10) = True Then
            InternalScripts(10).Initialize()

            Call Script_Update_Custom_10(True)
        End If
    End Sub
    ''' <summary>
    ''' When the condition passes, bActive is set for Script_Update to start or keep a run. When it
    ''' fails, nothing starts, and the script's second text is shown instead.
    ''' </summary>
    Private Sub Script_Activate(ByRef intMeshID As Short)

        With Mesh(intMeshID)
            If Script_CheckCond(intMeshID) Then
                ' sngTimerIn grows by one tenth of sngTick per call, the same rate Script_Play
                ' uses for its timers. TrCollide can call this more than once in a frame, and each
                ' call adds again.
                .Mesh_Script.sngTimerIn = .Mesh_Script.sngTimerIn + (sngTick / 10)
                .Mesh_Script.bActive = True
            Else
                ' The failure text is added only when it is non-empty and not already on the GUI
                ' list, so holding the trigger does not stack copies.
                If .Mesh_Script.szText2 <> "" Then
                    If GUI_IsOnList(.Mesh_Script.szText2) = False Then
                        GUI_AddText(.Mesh_Script.szText2)
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns True once the script's limit is reached and resets sngDelayTimer in that case.
    ''' Otherwise it returns the function's default of False.
    ''' </summary>
    Private Function Script_CheckLimit(ByRef intMeshID As Short) As Boolean

        Dim bCheckLimit As Boolean

        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Limit
                ' With no limit the check passes at once, so a run ends in the same call of
                ' Script_Update that tests it.
                Case ENUM_Script_Limit.LNoLimit
                    bCheckLimit = True
                Case ENUM_Script_Limit.LTimeAll
                    ' LTimeAll compares the run timer that Script_Play advances after the delay.
                    ' LTimeIn compares the active-trigger time that Script_Activate adds up.
                    If .Mesh_Script.sngTimerAll >= .Mesh_Script.intLimitValue Then bCheckLimit = True
                Case ENUM_Script_Limit.LTimeIn
                    If .Mesh_Script.sngTimerIn >= .Mesh_Script.intLimitValue Then bCheckLimit = True
                Case ENUM_Script_Limit.LDistanceX
                    ' Each single-axis limit uses the absolute change since the run started. For
                    ' example, with a start y of 10 and intLimitValue 5, the LDistanceY case ends
                    ' the run at y of 15 or above, or at 5 or below.
                    If Abs(Physics.GetBodyPosition(lPhyMeshes(intMeshID)).x - .Mesh_Script.voldpos.x) >= .Mesh_Script.intLimitValue Then bCheckLimit = True
                Case ENUM_Script_Limit.LDistanceY

                    If Abs(Physics.GetBodyPosition(lPhyMeshes(intMeshID)).y - .Mesh_Script.voldpos.y) >= .Mesh_Script.intLimitValue Then bCheckLimit = True
                Case ENUM_Script_Limit.LDistanceZ

                    If Abs(Physics.GetBodyPosition(lPhyMeshes(intMeshID)).z - .Mesh_Script.voldpos.z) >= .Mesh_Script.intLimitValue Then bCheckLimit = True

                Case ENUM_Script_Limit.LDistance2D
                    ' The 2D distance uses only x and z, so vertical movement does not count
                    ' toward this limit.
                    If Math.GetDistance2D(Physics.GetBodyPosition(lPhyMeshes(intMeshID)).x, Physics.GetBodyPosition(lPhyMeshes(intMeshID)).z, .Mesh_Script.voldpos.x, .Mesh_Script.voldpos.z) >= .Mesh_Script.intLimitValue Then bCheckLimit = True

                Case ENUM_Script_Limit.LDistance3D
                    If Math.GetDistanceVec3D(Physics.GetBodyPosition(lPhyMeshes(intMeshID)), .Mesh_Script.voldpos) >= .Mesh_Script.intLimitValue Then bCheckLimit = True
            End Select
        End With
        ' Resetting sngDelayTimer here makes the next run wait the full sngDelay before
        ' Script_Play runs any actions.
        If bCheckLimit Then
            Script_CheckLimit = True
            Mesh(intMeshID).Mesh_Script.sngDelayTimer = 0
        End If
    End Function


    ''' <summary>
    ''' Runs every action in the list on each call made while the mesh is playing, but only after
    ''' the delay has passed. It then handles the start sound, the first text, the cascade, the
    ''' texture swap and the repeat bookkeeping.
    ''' </summary>
    Private Sub Script_Play(ByRef intMeshID As Short)
        Dim bPickupRefused As Boolean = False
        With Mesh(intMeshID)
            ' The delay builds at sngTick times 0.1 per call. For example, with sngTick 16 and
            ' sngDelay 50 it grows 1.6 per call, and actions first run on the 32nd call, when it
            ' reaches 51.2.
            .Mesh_Script.sngDelayTimer = .Mesh_Script.sngDelayTimer + (sngTick * 0.1)
            If .Mesh_Script.sngDelayTimer > .Mesh_Script.sngDelay Then
                ' sngTimerAll counts only time after the delay, and that is the value the LTimeAll
                ' limit checks.
                .Mesh_Script.sngTimerAll = .Mesh_Script.sngTimerAll + (sngTick * 0.1)
                Dim da As Integer, dc As Short
                da = 0
                ' da counts in step with the loop. It is the index into the parallel arrays
                ' Script_Target and szTargetValue.
                For Each action As ENUM_Script_Action In .Mesh_Script.Script_Action
                    Select Case action
                        Case ENUM_Script_Action.ANull
                        Case ENUM_Script_Action.AMove
                            Script_Play_Move(intMeshID, da)
                        ' Nothing happens for ALadder here. Ladders run from Script_Trigger under
                        ' the TrCollide case.
                        Case ENUM_Script_Action.ALadder

                        Case ENUM_Script_Action.ARotate
                            Script_Play_Rotate(intMeshID, da)
                        Case ENUM_Script_Action.ADoor
                            Script_Play_Door(intMeshID, da)
                        Case ENUM_Script_Action.AGoto
                            Script_Play_Goto(intMeshID, da)
                        Case ENUM_Script_Action.ACruise
                            Script_Play_Cruise(intMeshID, da)
                        Case ENUM_Script_Action.ASpawn

                        Case ENUM_Script_Action.AHide
                            Script_Play_Hide(intMeshID, da)
                        Case ENUM_Script_Action.AShow
                            Script_Play_Show(intMeshID, da)
                        Case ENUM_Script_Action.ALevel
                            Script_Play_Level(intMeshID, da)
                        Case ENUM_Script_Action.AKill

                        Case ENUM_Script_Action.AExplode
                            Script_Play_Explode(intMeshID, da)
                        Case ENUM_Script_Action.AVehicle

                        Case ENUM_Script_Action.AAlertEnemy
                            Script_Play_AlertEnemy(intMeshID, da)
                        Case ENUM_Script_Action.APlayerAmmo
                            ' Only the result of the last pickup action in the list remains in
                            ' bPickupRefused.
                            bPickupRefused = Script_Play_PlayerAmmo(intMeshID, da)
                        Case ENUM_Script_Action.APlayerHealth
                            bPickupRefused = Script_Play_PlayerHealth(intMeshID, da)
                        Case ENUM_Script_Action.APlayerArmor
                            bPickupRefused = Script_Play_PlayerArmor(intMeshID, da)
                        Case ENUM_Script_Action.APlayerWeapon
                            Script_Play_PlayerWeapon(intMeshID, da)
                        Case ENUM_Script_Action.APlayerItem
                            Script_Play_PlayerItem(intMeshID, da)
                        Case ENUM_Script_Action.AEndGameBlackout
                            Script_Play_EndGameBlackOut(intMeshID, da)
                        Case ENUM_Script_Action.AEndGameToBeC
                            Script_Play_EndGameToBeC(intMeshID, da)
                        Case ENUM_Script_Action.AToggleCollision
                            Script_Play_ToggleCollision(intMeshID, da)
                        Case ENUM_Script_Action.ADisableVisGroup
                            Script_Play_VisGroup_Disable(intMeshID, da)
                        Case ENUM_Script_Action.AEnableVisGroup
                            Script_Play_VisGroup_Enable(intMeshID, da)
                        Case ENUM_Script_Action.ASwitchModel
                            Script_Play_SwitchModel(intMeshID, da)
                        Case ENUM_Script_Action.ACustomScript
                            Script_Play_EnableCustom(intMeshID, da)


                    End Select
                    da = da + 1
                Next
                ' The start sound follows the same intId skip rule as the end sound. It is played
                ' in every call that gets past the delay, not only in the first one.
                If Not .Mesh_Script.sAmbient.lSound = 0 Then
                    If .Mesh_Script.Script_SoundStart = ENUM_Script_SoundStart.SSAtScriptStart Then
                        Dim bSkipSound As Boolean
                        For dc = 0 To intNumMeshes - 1
                            With Mesh(dc)
                                If dc <> intMeshID Then
                                    If .intId = Mesh(intMeshID).intId Then
                                        If .Mesh_Script.bNoPlay = True Then bSkipSound = True
                                    End If
                                End If
                            End With
                        Next
                        If bSkipSound = False Then Sound_Play(.Mesh_Script.sAmbient, Math.VAdd(Physics.GetBodyPosition(lPhyMeshes(intMeshID)), .Mesh_Script.sAmbient.vSOffset))
                    End If
                End If
                ' The first text is held back while bOtherPlayerStart is set or when a pickup was
                ' refused. It is not added again while it is already on the GUI list.
                If Not .Mesh_Script.szText1 = "" And bOtherPlayerStart = False And bPickupRefused = False Then
                    If GUI_IsOnList(.Mesh_Script.szText1) = False Then
                        GUI_AddText(.Mesh_Script.szText1)
                    End If
                End If
                ' Script_Cascade is called only when intCascadeValue is -1 or higher than that.
                If .Mesh_Script.intCascadeValue > -1 Then
                    Script_Cascade(intMeshID)
                End If
                If .Mesh_Script.bChangeTextures = True Then
                    ' lTextures and lTexturesGroup are parallel arrays, and entry dc of each gives
                    ' the texture and the group it goes on. The loop runs up to the upper bound of
                    ' lTextures.
                    For dc = 0 To UBound(.Mesh_Script.lTextures)
                        Meshes(intMeshID).SetTexture(.Mesh_Script.lTextures(dc), .Mesh_Script.lTexturesGroup(dc))
                    Next
                End If
                ' A refused pickup does not count as a run, so it stays for later. A one-shot
                ' script locks itself out of Script_Update after its first pass.
                If bPickupRefused Then
                    .Mesh_Script.intRepeatCounter -= 1
                ElseIf .Mesh_Script.intRepeat = 1 Then
                    .Mesh_Script.bNoPlay = True
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Enables a custom script slot. szTargetValue holds the slot number as text, and only the
    ''' TaPlayer target is acted on.
    ''' </summary>
    Private Sub Script_Play_EnableCustom(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaPlayer

                    ' CShort turns the target text into the slot index. Text that is not a number
                    ' makes the conversion throw.
                    bCustomScriptEnabled(CShort(.Mesh_Script.szTargetValue(iScript_Action))) = True

            End Select
        End With
    End Sub
    ''' <summary>
    ''' Sends the actor named in szTargetValue on a path search toward vCoordinate and zeroes its
    ''' sngNotFoundTimer. Nothing happens when there are no actors.
    ''' </summary>
    Private Sub Script_Play_Goto(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaActor
                    If intNumActors > 0 Then
                        Dim intActorID As Short
                        intActorID = Script_Get_ActorID(.Mesh_Script.szTargetValue(iScript_Action))
                        AI_Actor_SEARCH_Path(ENUM_Search_Type.point, intActorID, .Mesh_Script.vCoordinate, 0)
                        Actor(intActorID).sngNotFoundTimer = 0
                    End If
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Hands the script's cruise route to the named actor. It sets the actor's point count and
    ''' point array, restarts its counter at 0, and starts a path search toward the first point.
    ''' </summary>
    Private Sub Script_Play_Cruise(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaActor
                    If intNumActors > 0 Then
                        Dim intActorID As Short
                        intActorID = Script_Get_ActorID(.Mesh_Script.szTargetValue(iScript_Action))
                        ' The ReDim sizes the array to intCruisePointNum entries, so a count of 0
                        ' gives an empty array and vCruisePoints(0) below would fail.
                        ReDim Actor(intActorID).vCruisePoints(.Mesh_Script.intCruisePointNum - 1)
                        Actor(intActorID).intCruiseCounter = 0
                        Actor(intActorID).intCruisePointNum = .Mesh_Script.intCruisePointNum
                        Actor(intActorID).vCruisePoints = .Mesh_Script.vCruisePoints
                        AI_Actor_SEARCH_Path(ENUM_Search_Type.point, intActorID, .Mesh_Script.vCruisePoints(0), 0)
                        Actor(intActorID).sngNotFoundTimer = 5000
                    End If
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Only the TaMesh target acts here. The target mesh is looked up by Script_Get_MeshID and
    ''' disabled, while its physics body is left in place.
    ''' </summary>
    Private Sub Script_Play_Hide(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaActor

                Case ENUM_Script_Target.TaMesh
                    Dim intMeshID2 As Short
                    intMeshID2 = Script_Get_MeshID(intMeshID, iScript_Action)
                    Meshes(intMeshID2).Enable(False)
                Case ENUM_Script_Target.TaParticleFx

            End Select
        End With
    End Sub
    ''' <summary>
    ''' Queues a level change through szCHANGELEVEL and EngineSettings, may set a different player
    ''' start, and writes the player's state to data\data.dat under the startup folder.
    ''' </summary>
    Private Sub Script_Play_Level(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        Dim da As Short
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaPlayer
                    szCHANGELEVEL = .Mesh_Script.szTargetValue(iScript_Action)
                    EngineSettings.bNewGame = False
                    EngineSettings.szLevel = szCHANGELEVEL
                    ' A start point is taken only when all three coordinates are non-zero. For
                    ' example, (10, 0, 5) is ignored and the default start is kept.
                    If .Mesh_Script.vCoordinate.x <> 0 And .Mesh_Script.vCoordinate.y <> 0 And .Mesh_Script.vCoordinate.z <> 0 Then
                        vOtherPlayerStart = .Mesh_Script.vCoordinate
                        ' intForce is reused as the start rotation and szText1 as the start vis
                        ' group. Because bOtherPlayerStart becomes True, Script_Play then stops
                        ' showing szText1 as text.
                        sngOtherPlayerStartRot = .Mesh_Script.intForce
                        strOtherPlayerStartVisGroup = .Mesh_Script.szText1
                        bOtherPlayerStart = True
                    End If

                    ' The file is overwritten. It holds the level, the difficulty, the health and
                    ' the selected weapon, followed by one pair of lines per weapon. Changing that
                    ' order changes the file layout.
                    Dim w As New StreamWriter(Application.StartupPath & "\data\data.dat", False)
                    w.WriteLine(EngineSettings.szLevel)
                    w.WriteLine(EngineSettings.GameHardness)
                    w.WriteLine(Player.iHealth)
                    w.WriteLine(Player.iSelWeapon)
                    For da = 0 To intNumWeapons - 1
                        ' CInt of a Boolean gives -1 for True and 0 for False, so bHasIt is
                        ' written as -1 or 0.
                        w.WriteLine(CInt(Player.Weapon(da).bHasIt))
                        w.WriteLine(Player.Weapon(da).CurrentAmmo)
                    Next
                    w.Close()
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Returns True when the pickup is refused, which happens when the weapon's ammo is already at
    ''' or above MaxAmmo. Otherwise it adds intSpeed and returns False. Other targets return False.
    ''' </summary>
    Private Function Script_Play_PlayerAmmo(ByRef intMeshID As Short, ByRef iScript_Action As Short) As Boolean
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaPlayer
                    ' szTargetValue is text used directly as the weapon index, which works through
                    ' the implicit conversion that Option Strict Off allows.
                    If Player.Weapon(.Mesh_Script.szTargetValue(iScript_Action)).CurrentAmmo >= Player.Weapon(.Mesh_Script.szTargetValue(iScript_Action)).MaxAmmo Then Return 1
                    ' The ammo is not capped. A weapon 1 short of MaxAmmo that gets an intSpeed of
                    ' 30 ends 29 above MaxAmmo.
                    Player.Weapon(.Mesh_Script.szTargetValue(iScript_Action)).CurrentAmmo += .Mesh_Script.intSpeed
                    Return 0
            End Select
        End With
    End Function
    ''' <summary>
    ''' Passes the target's group name to Engine_VisGroup_Disable. Only the TaVisGroup target is
    ''' acted on.
    ''' </summary>
    Private Sub Script_Play_VisGroup_Disable(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaVisGroup
                    Engine_VisGroup_Disable(.Mesh_Script.szTargetValue(iScript_Action))
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Hides every mesh and actor whose group list contains szVisGroup. Two names are special and
    ''' return early: "landscape" and "SPECIAL_WATER".
    ''' </summary>
    Private Sub Engine_VisGroup_Disable(ByVal szVisGroup As String)
        ' "landscape" only clears bLandscapeRender. No mesh or actor is searched.
        If szVisGroup = "landscape" Then
            bLandscapeRender = False


            Exit Sub
        End If
        Dim da, db, dc, dd As Integer
        For da = 0 To intNumMeshes - 1
            With Mesh(da)
                ' Meshes flagged bNewlyCreated are skipped. Array.IndexOf gives -1 when the group
                ' is not in the mesh's list.
                If .bNewlyCreated = False Then
                    db = Array.IndexOf(Mesh(da).szVisGroup, szVisGroup)
                    If db <> -1 Then
                        ' The first mesh found in "SPECIAL_WATER" turns off the water shader and
                        ' exits, so no mesh in that group is disabled and no actor is touched.
                        If szVisGroup = "SPECIAL_WATER" Then
                            EngineSettings.bWaterShader = False
                            Exit Sub
                        End If
                        Meshes(da).Enable(False)
                        If .bVisGroupToggleColl(db) = True Then
                        End If

                    End If
                End If
            End With
        Next
        ' An actor in the group is not disabled. It is only marked with bNoRenderActor.
        For dc = 0 To intNumActors - 1
            dd = Array.IndexOf(Actor(dc).szVisGroup, szVisGroup)
            If dd <> -1 Then
                Actor(dc).bNoRenderActor = True
            End If
        Next
    End Sub
    ''' <summary>
    ''' Mirrors Engine_VisGroup_Disable, with the same special names and skips, but it sets the
    ''' landscape render, the water shader, the meshes and the actors back on.
    ''' </summary>
    Private Sub Engine_VisGroup_Enable(ByVal szVisGroup As String)
        If szVisGroup = "landscape" Then
            bLandscapeRender = True

            Exit Sub
        End If
        Dim da, db, dc, dd As Integer
        For da = 0 To intNumMeshes - 1
            With Mesh(da)
                If .bNewlyCreated = False Then
                    db = Array.IndexOf(Mesh(da).szVisGroup, szVisGroup)
                    If db <> -1 Then
                        If szVisGroup = "SPECIAL_WATER" Then
                            EngineSettings.bWaterShader = True
                            Exit Sub
                        End If
                        Meshes(da).Enable(True)
                        If .bVisGroupToggleColl(db) = True Then
                        End If

                    End If
                End If
            End With
        Next
        For dc = 0 To intNumActors - 1
            dd = Array.IndexOf(Actor(dc).szVisGroup, szVisGroup)
            If dd <> -1 Then
                Actor(dc).bNoRenderActor = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Passes the target's group name to Engine_VisGroup_Enable. Only the TaVisGroup target is
    ''' acted on.
    ''' </summary>
    Private Sub Script_Play_VisGroup_Enable(ByRef intMeshID As Short, ByRef iScript_Action As Short)
        With Mesh(intMeshID)

            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaVisGroup
                    Engine_VisGroup_Enable(.Mesh_Script.szTargetValue(iScript_Action))
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Returns True when the pickup is refused. When it is accepted, it returns False and removes
    ''' the pickup from the world.
    ''' </summary>
    Private Function Script_Play_PlayerHealth(ByRef intMeshID As Short, ByRef iScript_Action As Short) As Boolean
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaPlayer

                    ' A health pickup is refused at full health, 100, and fills no higher than that.
                    If Player.iHealth = 100 Then
                        Return 1
                    Else
                        ' On acceptance, the sound plays at the pickup mesh's position, and the
                        ' mesh's physics body is then destroyed and the mesh disabled. For
                        ' example, health of 80 with an intSpeed of 25 reaches 105 and is cut back
                        ' to 100.
                        Sound_Play(Sounds.sGetHealth, Meshes(intMeshID).GetPosition)
                        Player.iHealth += .Mesh_Script.intSpeed
                        If Player.iHealth > 100 Then Player.iHealth = 100
                        Physics.DestroyBody(lPhyMeshes(intMeshID))
                        Meshes(intMeshID).Enable(False)
                        Return 0
                    End If
            End Select
        End With
    End Function

    ''' <summary>
    ''' Adds intSpeed to the armor with no cap and no refusal. The function has no Return, so it
    ''' always gives False and never blocks the text or the run count.
    ''' </summary>
    Private Function Script_Play_PlayerArmor(ByRef intMeshID As Short, ByRef iScript_Action As Short) As Boolean
        With Mesh(intMeshID)
            Select Case .Mesh_Script.Script_Target(iScript_Action)
                Case ENUM_Script_Target.TaPlayer
                    Player.iArmor += .Mesh_Script.intSpeed

            End Select
        End With
    End Function

End Module
