' Actor and vehicle AI helpers: per-frame bullet flight and hit handling, overhead message
' display, state/action setters, random numbers, alerting of nearby actors, distances, animation
' switching, and field-of-view and turn-direction tests. Most routines index the module-level
' Actor data array and the matching Actors, ActorMeshes and Vehicles engine objects by the same
' number. The FOV and angle routines share the scratch camera cFooCamera and overwrite its
' position and rotation on every call. Bullets are written by AI_Actor_Func_CreateBullet and then
' advanced and retired each frame by AI_Actor_Update_Bullets.
Imports System
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.Collection
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.VBMath
Imports MTV3D65
Imports System.Runtime.InteropServices

Partial Module MainEngine
    ''' <summary>
    ''' Counts bullet hits on the player dummy; it is only incremented, in AI_Actor_Update_Bullets.
    ''' </summary>
    Dim sDummyCounter As Single

#Region "AI_Actor"
    ''' <summary>
    ''' Advances every enabled bullet in slots 1 to 200 of one actor, then sweeps from where the
    ''' bullet was to where it now is and disables it on a hit.
    ''' </summary>
    Private Sub AI_Actor_Update_Bullets(ByRef intActorNo As Short)
        If Actor(intActorNo).Bullet Is Nothing = True Then Exit Sub
        Dim bColl As Boolean = False
        Dim ACResult As TV_COLLISIONRESULT
        Dim intMeshIndex As Short
        For i As Short = 1 To 200
            With Actor(intActorNo).Bullet(i)
                If .IsEnabled = True Then
                    Dim vP1 As TV_3DVECTOR = Actor(intActorNo).vAPos
                    Dim vP2 As TV_3DVECTOR = .GetPosition
                    ' Bullets that are more than 150 world units (scaled by iWorldScale) from
                    ' their owner are retired before they move.
                    If Math.GetDistance3D(vP1.x, vP1.y, vP1.z, vP2.x, vP2.y, vP2.z) > 150 * iWorldScale Then
                        .Enable(False)
                    End If
                    If .IsEnabled = True Then
                        ' Step length scales with the frame tick, so bullet speed does not depend
                        ' on frame rate.
                        .MoveRelative(sngTick * 1.0F, 0, 0)
                    End If
                    ' The owner's collision is turned off only for the sweep so the bullet cannot
                    ' hit its shooter, then turned back on at once.
                    Actors(intActorNo).SetCollisionEnable(False)
                    ' The sweep runs from vP2, the position before the move, to the new position,
                    ' so a fast bullet cannot skip through a thin object between frames.
                    bColl = Scene.AdvancedCollision(vP2, .GetPosition, ACResult, CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Or CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE Or CONST_TV_OBJECT_TYPE.TV_OBJECT_ACTOR, 3)
                    Actors(intActorNo).SetCollisionEnable(True)
                    If bColl = True Then
                        ' An actor or a landscape only stops the bullet. For a mesh the entity ID decides.
                        If ACResult.eCollidedObjectType = CONST_TV_OBJECT_TYPE.TV_OBJECT_ACTOR Then
                            .Enable(False)
                        ElseIf ACResult.eCollidedObjectType = CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Then
                            Select Case ACResult.iEntityID
                                ' A hit on the current player dummy mesh costs the player the
                                ' shooter weapon's NormalShot damage and starts the hit and blood
                                ' overlay at half alpha.
                                Case lPlayerEntityID(Player.intCPDummy)
                                    Sound_Play(Sounds.sBulletHit, ACResult.vCollisionImpact)
                                    Player.iHealth -= Actor(intActorNo).Weapon.NormalShot
                                    Player.bHitDisplay = True
                                    Player.sngBloodAlpha = 0.5!
                                    sDummyCounter += 1
                                    .Enable(False)
                                Case Else
                                    ' Other meshes are judged by their tag: an empty or
                                    ' "playerdummy" tag gives index 0 and the bullet flies on,
                                    ' while a tag converting to a number above 0 stops it.
                                    Dim strCheckMeshTag As String = TV3D65TVGlobals_definst.GetMeshFromEntityID(ACResult.iEntityID).GetTag
                                    If strCheckMeshTag <> "" And strCheckMeshTag <> "playerdummy" Then
                                        intMeshIndex = TV3D65TVGlobals_definst.GetMeshFromEntityID(ACResult.iEntityID).GetTag
                                    Else
                                        intMeshIndex = 0
                                    End If
                                    If intMeshIndex > 0 Then
                                        .Enable(False)
                                    End If
                            End Select
                        ElseIf ACResult.eCollidedObjectType = CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE Then
                            .Enable(False)
                        End If
                    End If
                End If
            End With
        Next i
    End Sub

    ''' <summary>
    ''' Draws the actor's pending message as a billboard 10 units above it, once per call. Counting
    ''' from 0 up to 99 gives 100 draws, and the 101st call clears the text and resets the counter.
    ''' </summary>
    Private Sub AI_Actor_Update_Message(ByRef intActorNo As Short)
        With Actor(intActorNo)
            If .szActorMessage <> "" Then
                If .sngMessageShown < 100 Then
                    ScreenText.TextureFont_DrawBillboardText(.szActorMessage, .vAPos.x, .vAPos.y + 10, .vAPos.z, TV3D65TVGlobals_definst.RGBA(0.5, 1, 0, 0.9), -1, 30, 30)
                    .sngMessageShown = .sngMessageShown + 1
                ElseIf .sngMessageShown >= 100 Then
                    .szActorMessage = ""
                    .sngMessageShown = 0
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sets the state unconditionally, unlike ChangeAction, which is blocked for dead actors.
    ''' </summary>
    Private Sub AI_Actor_Func_ChangeState(ByRef intActorNo As Short, ByRef sState As ENUM_AI_Actor_State)
        Actor(intActorNo).Actor_State = sState
    End Sub

    ''' <summary>
    ''' Once AIDoing.bDead is set, action changes are ignored, so a dead actor keeps its last
    ''' action.
    ''' </summary>
    Private Sub AI_Actor_Func_ChangeAction(ByRef intActorNo As Short, ByRef sAction As ENUM_AI_Actor_Action)
        With Actor(intActorNo)
            If .AIDoing.bDead = False Then
                .Actor_Action = sAction
            End If
        End With
    End Sub

    ''' <summary>
    ''' Uses the actor's own height for the target point, so the actor only turns about its vertical
    ''' axis and never tilts up or down.
    ''' </summary>
    Private Sub AI_Actor_Func_TurnTo(ByRef vTurnToPos As TV_3DVECTOR, ByRef intActorNo As Short)
        Actors(intActorNo).LookAtPoint(TV3D65TVGlobals_definst.Vector(vTurnToPos.x, Actors(intActorNo).GetPosition.y, vTurnToPos.z), True)
    End Sub

    ''' <summary>
    ''' Randomize reseeds from the timer on each call. Rnd is in [0,1), so the result is in [0,max);
    ''' max 10 gives 0 to just under 10.
    ''' </summary>
    Private Function AI_Actor_Func_Rnd(ByRef max As Single) As Single
        Randomize()
        AI_Actor_Func_Rnd = Rnd() * max
    End Function

    ''' <summary>
    ''' Result is in [min,max): min 2, max 6 and Rnd 0.5 give 4.
    ''' </summary>
    Private Function AI_Actor_Func_Rnd2(ByRef min As Single, ByRef max As Single) As Single
        Randomize()
        AI_Actor_Func_Rnd2 = Rnd() * (max - min) + min
    End Function

    ''' <summary>
    ''' The Single result is rounded when stored as Short, so max itself can come back: min 2, max 5
    ''' and Rnd 0.9 give 4.7, stored as 5.
    ''' </summary>
    Private Function AI_Actor_Func_Rnd3(ByRef min As Short, ByRef max As Short) As Short
        Randomize()
        AI_Actor_Func_Rnd3 = Rnd() * (max - min) + min
    End Function

    ''' <summary>
    ''' Every other actor within 20 world units of CenterActor on the XZ plane starts a Mate search
    ''' toward that actor, and its not-found timer is reset.
    ''' </summary>
    Private Sub AI_Actor_Func_AlertActors(ByRef CenterActor As Short)
        If intNumActors > 0 Then
            For i As Short = 0 To intNumActors - 1
                If i <> CenterActor Then
                    If AI_Func_Dist2D2Actor(CenterActor, i) < 20 * iWorldScale Then
                        AI_Actor_SEARCH_Path(ENUM_Search_Type.Mate, i, TV3D65TVGlobals_definst.Vector3(0, 0, 0), CenterActor)
                        Actor(i).sngNotFoundTimer = 0
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Horizontal distance using x and z only; height is ignored.
    ''' </summary>
    Private Function AI_Func_Dist2D(ByRef vPos1 As TV_3DVECTOR, ByRef vPos2 As TV_3DVECTOR) As Single
        AI_Func_Dist2D = Math.GetDistance2D(vPos1.x, vPos1.z, vPos2.x, vPos2.z)
    End Function

    Private Function AI_Actor_Func_Dist3D(ByRef vPos1 As TV_3DVECTOR, ByRef vPos2 As TV_3DVECTOR) As Single
        AI_Actor_Func_Dist3D = Math.GetDistance3D(vPos1.x, vPos1.y, vPos1.z, vPos2.x, vPos2.y, vPos2.z)
    End Function

    ''' <summary>
    ''' Horizontal distance from the module-level position vPos to the given actor.
    ''' </summary>
    Private Function AI_Func_Dist2DActor(ByRef intActorNo As Short) As Single
        With Actor(intActorNo)
            AI_Func_Dist2DActor = Math.GetDistance2D(vPos.x, vPos.z, .vAPos.x, .vAPos.z)
        End With
    End Function

    Private Function AI_Func_Dist2D2Actor(ByRef intActorNo1 As Short, ByRef intActorNo2 As Short) As Single
        AI_Func_Dist2D2Actor = Math.GetDistance2D(Actor(intActorNo1).vAPos.x, Actor(intActorNo1).vAPos.z, Actor(intActorNo2).vAPos.x, Actor(intActorNo2).vAPos.z)
    End Function

    ''' <summary>
    ''' Starts a 0.2 blend to the named animation when it is not already playing. The result is True
    ''' only when the name is already current, so the call that starts the blend returns False.
    ''' </summary>
    Private Function AI_Actor_Func_SetAnimation_ByName(ByRef intActorNo As Short, ByRef szAnimation As String) As Boolean
        With Actors(intActorNo)
            If .GetAnimationName(.GetCurrentAnimation()) <> szAnimation Then
                .BlendAnimationTo(.GetAnimationIDByName(szAnimation), 0.2F)
            Else
                AI_Actor_Func_SetAnimation_ByName = True
            End If
        End With
    End Function

    ''' <summary>
    ''' Maps the AI animation enum to a clip and blends to it in 0.2. The result is True only if
    ''' that clip is already playing, so callers can poll until it is current.
    ''' </summary>
    Private Function AI_Actor_Func_SetAnimation(ByRef intActorNo As Short, ByRef sAnimation As ENUM_AI_Actor_Animation) As Boolean
        With Actors(intActorNo)
            Select Case sAnimation
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Idle
                    ' Weapon-driven clips also copy the weapon's vertical offset into
                    ' sngAnimOffset; the fixed-name clips below reset it to 0.
                    If .GetAnimationName(.GetCurrentAnimation()) <> Actor(intActorNo).Weapon.IdleAnimName Then
                        .BlendAnimationTo(.GetAnimationIDByName(Actor(intActorNo).Weapon.IdleAnimName), 0.2F)
                        Actor(intActorNo).sngAnimOffset = Actor(intActorNo).Weapon.IdleAnimY
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                ' IdleLook uses the same weapon idle clip as Idle.
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_IdleLook
                    If .GetAnimationName(.GetCurrentAnimation()) <> Actor(intActorNo).Weapon.IdleAnimName Then
                        .BlendAnimationTo(.GetAnimationIDByName(Actor(intActorNo).Weapon.IdleAnimName), 0.2F)
                        Actor(intActorNo).sngAnimOffset = Actor(intActorNo).Weapon.IdleAnimY
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Shoot
                    If .GetAnimationName(.GetCurrentAnimation()) <> Actor(intActorNo).Weapon.ShootAnimName Then
                        .BlendAnimationTo(.GetAnimationIDByName(Actor(intActorNo).Weapon.ShootAnimName), 0.2F)
                        Actor(intActorNo).sngAnimOffset = Actor(intActorNo).Weapon.ShootAnimY
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Aim
                    If .GetAnimationName(.GetCurrentAnimation()) <> Actor(intActorNo).Weapon.AimAnimName Then
                        .BlendAnimationTo(.GetAnimationIDByName(Actor(intActorNo).Weapon.AimAnimName), 0.2F)
                        Actor(intActorNo).sngAnimOffset = Actor(intActorNo).Weapon.AimAnimY
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Reload
                    If .GetAnimationName(.GetCurrentAnimation()) <> Actor(intActorNo).Weapon.ReloadAnimName Then
                        .BlendAnimationTo(.GetAnimationIDByName(Actor(intActorNo).Weapon.ReloadAnimName), 0.2F)
                        Actor(intActorNo).sngAnimOffset = Actor(intActorNo).Weapon.ReloadAnimY
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Walk
                    If .GetAnimationName(.GetCurrentAnimation()) <> Actor(intActorNo).Weapon.WalkAnimName Then
                        .BlendAnimationTo(.GetAnimationIDByName(Actor(intActorNo).Weapon.WalkAnimName), 0.2F)
                        Actor(intActorNo).sngAnimOffset = Actor(intActorNo).Weapon.WalkAnimY
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Run
                    If .GetAnimationName(.GetCurrentAnimation()) <> "run2" Then
                        .BlendAnimationTo(.GetAnimationIDByName("run2"), 0.2F)
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                ' Turning reuses the plain "walk" clip, not the weapon walk clip.
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_Turn
                    If .GetAnimationName(.GetCurrentAnimation()) <> "walk" Then
                        .BlendAnimationTo(.GetAnimationIDByName("walk"), 0.2F)
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_DieSimple
                    If .GetAnimationName(.GetCurrentAnimation()) <> "die_simple" Then
                        .BlendAnimationTo(.GetAnimationIDByName("die_simple"), 0.2F)
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_DieBack
                    If .GetAnimationName(.GetCurrentAnimation()) <> "die_backwards1" Then
                        .BlendAnimationTo(.GetAnimationIDByName("die_backwards1"), 0.2F)
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_DieForward
                    If .GetAnimationName(.GetCurrentAnimation()) <> "die_forwards" Then
                        .BlendAnimationTo(.GetAnimationIDByName("die_forwards"), 0.2F)
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_DieHeadShot
                    If .GetAnimationName(.GetCurrentAnimation()) <> "die_headshot" Then
                        .BlendAnimationTo(.GetAnimationIDByName("die_headshot"), 0.2F)
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                ' Dead poses are switched with SetAnimationID, with no blend, so the body snaps
                ' into its final pose.
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_BeDeadBack
                    If .GetAnimationName(.GetCurrentAnimation()) <> "deadback" Then
                        .SetAnimationID(.GetAnimationIDByName("deadback"))
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
                Case ENUM_AI_Actor_Animation.AI_Actor_Animation_BeDeadStomach
                    If .GetAnimationName(.GetCurrentAnimation()) <> "deadstomach" Then
                        .SetAnimationID(.GetAnimationIDByName("deadstomach"))
                        Actor(intActorNo).sngAnimOffset = 0.0F
                    Else
                        AI_Actor_Func_SetAnimation = True
                    End If
            End Select
        End With
    End Function

    ''' <summary>
    ''' Takes the first disabled slot from 1 to 200, places it 0.7 world units above the actor's
    ''' position, aims it at vPos and enables it.
    ''' </summary>
    Private Sub AI_Actor_Func_CreateBullet(ByRef intActorNo As Short)
        Dim intNewBullet As Short
        With Actor(intActorNo)
            For i As Short = 1 To 200
                If .Bullet(i).IsEnabled = False Then intNewBullet = i : Exit For
            Next i
            .Bullet(intNewBullet).SetPosition(.vAPos.x, .vAPos.y + 0.7 * iWorldScale, .vAPos.z)
            .Bullet(intNewBullet).LookAtPoint(vPos, False)
            .Bullet(intNewBullet).Enable(True)
        End With
    End Sub

    ''' <summary>
    ''' True when vPos lies within the actor's view cone. Both directions are normalized, so the dot
    ''' product is the cosine of the angle between them, and the 0.3 limit admits targets up to
    ''' about 72.5 degrees either side of the facing.
    ''' </summary>
    Private Function AI_Actor_Func_IsInFOV(ByRef intActorNo As Short) As Boolean

        Dim sngDotProduct As Single
        Dim matActorRot As TV_3DMATRIX
        Dim vVE As TV_3DVECTOR
        Dim vPosB As TV_3DVECTOR

        'Update Camera
        cFooCamera.SetPosition(Actor(intActorNo).vAPos.x, Actor(intActorNo).vAPos.y, Actor(intActorNo).vAPos.z)

        ' The rotation comes from ActorMeshes, not Actors; the camera look-at minus its position
        ' then gives the facing vector.
        matActorRot = ActorMeshes(intActorNo).GetRotationMatrix 'Get Rotation
        cFooCamera.SetRotationMatrix(matActorRot) 'Set Rotation
        vPosB = Math.VSubtract(cFooCamera.GetLookAt, cFooCamera.GetPosition) 'Get Direction Vector
        vPosB = Math.VNormalize(vPosB) 'Normalize
        vVE = Math.VSubtract(vPos, cFooCamera.GetPosition) 'Vector2Enemy
        vVE = Math.VNormalize(vVE) 'Normalize
        sngDotProduct = Math.VDotProduct(vVE, vPosB) 'DotProduct

        If sngDotProduct > 0.3 Then
            AI_Actor_Func_IsInFOV = True
        End If

    End Function

    ''' <summary>
    ''' Same cone test as AI_Actor_Func_IsInFOV, but against an explicit target position instead of
    ''' vPos.
    ''' </summary>
    Private Function AI_Actor_Func_IsInFOV_ByPos(ByRef intActorNo As Short, ByRef vTPos As TV_3DVECTOR) As Boolean

        Dim sngDotProduct As Single
        Dim matActorRot As TV_3DMATRIX
        Dim vVE As TV_3DVECTOR
        Dim vPosB As TV_3DVECTOR

        'Update Camera
        cFooCamera.SetPosition(Actor(intActorNo).vAPos.x, Actor(intActorNo).vAPos.y, Actor(intActorNo).vAPos.z)

        matActorRot = ActorMeshes(intActorNo).GetRotationMatrix 'Get Rotation
        cFooCamera.SetRotationMatrix(matActorRot) 'Set Rotation
        vPosB = Math.VSubtract(cFooCamera.GetLookAt, cFooCamera.GetPosition) 'Get Direction Vector
        vPosB = Math.VNormalize(vPosB) 'Normalize
        vVE = Math.VSubtract(vTPos, cFooCamera.GetPosition) 'Vector2Enemy
        vVE = Math.VNormalize(vVE) 'Normalize
        sngDotProduct = Math.VDotProduct(vVE, vPosB) 'DotProduct

        If sngDotProduct > 0.3 Then
            AI_Actor_Func_IsInFOV_ByPos = True
        End If

    End Function

    ''' <summary>
    ''' Unsigned angle in degrees, from 0 to 180, between the actor's facing and vPos. The camera is
    ''' placed at vPos.y, so the vector to the target has no height component; use
    ''' AI_Actor_Func_GetAngleSign for the side.
    ''' </summary>
    Private Function AI_Actor_Func_GetAngle(ByRef intActorNo As Short) As Single

        Dim sngDotProduct As Single
        Dim matActorRot As TV_3DMATRIX
        Dim vVE As TV_3DVECTOR
        Dim vPosB As TV_3DVECTOR

        'Update Camera
        cFooCamera.SetPosition(Actor(intActorNo).vAPos.x, vPos.y, Actor(intActorNo).vAPos.z)

        matActorRot = ActorMeshes(intActorNo).GetRotationMatrix 'Get Rotation
        cFooCamera.SetRotationMatrix(matActorRot) 'Set Rotation
        vPosB = Math.VSubtract(cFooCamera.GetLookAt, cFooCamera.GetPosition) 'Get Direction Vector
        vPosB = Math.VNormalize(vPosB) 'Normalize
        vVE = Math.VSubtract(vPos, cFooCamera.GetPosition) 'Vector2Enemy
        vVE = Math.VNormalize(vVE) 'Normalize
        sngDotProduct = Math.VDotProduct(vVE, vPosB) 'DotProduct

        ' ACos of the dot product: a dot of 1 gives 0 degrees, 0 gives 90 and -1 gives 180.
        AI_Actor_Func_GetAngle = Math.Rad2Deg(Math.ACos(sngDotProduct)) 'fetch angle in degrees

    End Function

    ''' <summary>
    ''' Same as AI_Actor_Func_GetAngle, with the camera raised to the target's height instead of
    ''' vPos.y.
    ''' </summary>
    Private Function AI_Actor_Func_GetAngle_ByPos(ByRef intActorNo As Short, vTPos As TV_3DVECTOR) As Single

        Dim sngDotProduct As Single
        Dim matActorRot As TV_3DMATRIX
        Dim vVE As TV_3DVECTOR
        Dim vPosB As TV_3DVECTOR

        'Update Camera
        cFooCamera.SetPosition(Actor(intActorNo).vAPos.x, vTPos.y, Actor(intActorNo).vAPos.z)

        matActorRot = ActorMeshes(intActorNo).GetRotationMatrix 'Get Rotation
        cFooCamera.SetRotationMatrix(matActorRot) 'Set Rotation
        vPosB = Math.VSubtract(cFooCamera.GetLookAt, cFooCamera.GetPosition) 'Get Direction Vector
        vPosB = Math.VNormalize(vPosB) 'Normalize
        vVE = Math.VSubtract(vTPos, cFooCamera.GetPosition) 'Vector2Enemy
        vVE = Math.VNormalize(vVE) 'Normalize
        sngDotProduct = Math.VDotProduct(vVE, vPosB) 'DotProduct

        AI_Actor_Func_GetAngle_ByPos = Math.Rad2Deg(Math.ACos(sngDotProduct)) 'fetch angle in degrees

    End Function

    ''' <summary>
    ''' Returns 1, 0 or -1 from the sign of the y part of the cross product of the actor's forward
    ''' vector and the flat vector from vPos to the actor. Both points are set to height 100, so
    ''' only the XZ plane counts.
    ''' </summary>
    Private Function AI_Actor_Func_GetAngleSign(ByRef intActorNo As Short) As Single

        Dim matRotActor As TV_3DMATRIX
        Dim vDirOrg, vTo, vCross As TV_3DVECTOR

        vDirOrg.x = 0
        vDirOrg.y = 0
        vDirOrg.z = 1

        matRotActor = Actors(intActorNo).GetRotationMatrix
        ' The local forward axis (0,0,1) is rotated into world space by the actor's rotation
        ' matrix.
        Math.TVVec3TransformCoord(vDirOrg, vDirOrg, matRotActor)

        ' Example: forward (0,0,1) with the actor at x=1 and vPos at x=0 gives vTo (1,0,0), and
        ' cross.y = 1*1 - 0*0 = 1, so the result is 1.
        vTo = Math.VSubtract(TV3D65TVGlobals_definst.Vector(Actor(intActorNo).vAPos.x, 100, Actor(intActorNo).vAPos.z), TV3D65TVGlobals_definst.Vector(vPos.x, 100, vPos.z))

        vCross = Math.VCrossProduct(vDirOrg, vTo)

        Select Case vCross.y
            Case Is > 0
                AI_Actor_Func_GetAngleSign = 1
            Case 0
                AI_Actor_Func_GetAngleSign = 0
            Case Is < 0
                AI_Actor_Func_GetAngleSign = -1
        End Select

    End Function

    ''' <summary>
    ''' Same side test as AI_Actor_Func_GetAngleSign, against an explicit target position.
    ''' </summary>
    Private Function AI_Actor_Func_GetAngleSign_ByPos(ByRef intActorNo As Short, ByVal vTPos As TV_3DVECTOR) As Single

        Dim matRotActor As TV_3DMATRIX
        Dim vDirOrg, vTo, vCross As TV_3DVECTOR

        vDirOrg.x = 0
        vDirOrg.y = 0
        vDirOrg.z = 1

        matRotActor = Actors(intActorNo).GetRotationMatrix
        Math.TVVec3TransformCoord(vDirOrg, vDirOrg, matRotActor)

        vTo = Math.VSubtract(TV3D65TVGlobals_definst.Vector(Actor(intActorNo).vAPos.x, 100, Actor(intActorNo).vAPos.z), TV3D65TVGlobals_definst.Vector(vTPos.x, 100, vTPos.z))

        vCross = Math.VCrossProduct(vDirOrg, vTo)


        Select Case vCross.y
            Case Is > 0
                AI_Actor_Func_GetAngleSign_ByPos = 1
            Case 0
                AI_Actor_Func_GetAngleSign_ByPos = 0
            Case Is < 0
                AI_Actor_Func_GetAngleSign_ByPos = -1
        End Select

    End Function
#End Region

#Region "AI_Vehicle"
    Private Sub AI_Vehicle_Func_ChangeState(ByRef iVC As Short, ByRef sState As ENUM_AI_Vehicle_State)
        Vehicles(iVC).Vehicle_State = sState
    End Sub

    Private Sub AI_Vehicle_Func_ChangeAction(ByRef iVC As Short, ByRef sAction As ENUM_AI_Vehicle_Action)
        Vehicles(iVC).Vehicle_Action = sAction
    End Sub

    ''' <summary>
    ''' Side test for a vehicle: the rotation comes from whichever chassis mesh is used, attached or
    ''' single, and the position from the physics chassis body.
    ''' </summary>
    Private Function AI_Vehicle_Func_GetAngleSign(ByRef intVehicle As Short, ByVal vTo As TV_3DVECTOR) As Single

        Dim matRotVehicle As TV_3DMATRIX
        Dim vDirOrg, vDirTo, vCross As TV_3DVECTOR

        vDirOrg.x = 0
        vDirOrg.y = 0
        vDirOrg.z = 1

        If Vehicles(intVehicle).bHasAttachment Then
            matRotVehicle = Vehicles(intVehicle).Vehicle_ChassisA.GetRotationMatrix
        Else
            matRotVehicle = Vehicles(intVehicle).Vehicle_ChassisS.GetRotationMatrix
        End If

        Dim vChassisPos As TV_3DVECTOR = Physics.GetBodyPosition(Vehicles(intVehicle).lPhyChassis)

        Math.TVVec3TransformCoord(vDirOrg, vDirOrg, matRotVehicle)

        vDirTo = Math.VSubtract(TV3D65TVGlobals_definst.Vector(vChassisPos.x, 100, vChassisPos.z), TV3D65TVGlobals_definst.Vector(vTo.x, 100, vTo.z))

        vCross = Math.VCrossProduct(vDirOrg, vDirTo)

        ' Halving cross.y and then rounding makes a dead zone. Math.Round rounds halves to even,
        ' so any |cross.y| up to 1 gives 0, and 3 gives 1.5, which rounds to 2 and returns 1.
        Select Case System.Math.Round(vCross.y * 0.5, 0) '0.5 for threshold
            Case Is > 0
                AI_Vehicle_Func_GetAngleSign = 1
            Case 0
                AI_Vehicle_Func_GetAngleSign = 0
            Case Is < 0
                AI_Vehicle_Func_GetAngleSign = -1
        End Select

    End Function
#End Region

#Region "AI_Functions"
    ''' <summary>
    ''' Storing the text is all that is needed; AI_Actor_Update_Message draws it and clears it
    ''' later.
    ''' </summary>
    Private Sub AI_Actor_Func_Message(ByRef intActorNo As Short, ByRef szMessage As String)
        Actor(intActorNo).szActorMessage = szMessage
    End Sub

    ''' <summary>
    ''' True when Physics.AdvancedCollision finds anything between the two points. The current
    ''' player dummy, and the given actor when its index is 0 or more, are taken out of both scene
    ''' and physics collision for the test so they do not block it.
    ''' </summary>
    Private Function AI_Actor_Func_WallInTheWay(ByRef vPosition1 As TV_3DVECTOR, ByRef vPosition2 As TV_3DVECTOR, Optional ByRef intNoCollForActor As Short = -1) As Boolean
        Dim ACResult As TV_COLLISIONRESULT

        If intNoCollForActor > -1 Then
            Actors(intNoCollForActor).SetCollisionEnable(False)
            Physics.SetBodyCollidable(lPhyActors(intNoCollForActor), False)
        End If
        ' The player dummy is always excluded, so the player's own body never counts as a wall.
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(False)
        Physics.SetBodyCollidable(lPhyPlayer(Player.intCPDummy), False)

        AI_Actor_Func_WallInTheWay = Physics.AdvancedCollision(vPosition1, vPosition2, ACResult)
        ' Collision is restored in reverse order before returning, so later collision queries see
        ' every body again.
        Physics.SetBodyCollidable(lPhyPlayer(Player.intCPDummy), True)
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(True)
        If intNoCollForActor > -1 Then
            Actors(intNoCollForActor).SetCollisionEnable(True)
            Physics.SetBodyCollidable(lPhyActors(intNoCollForActor), True)
        End If
    End Function
#End Region

End Module
