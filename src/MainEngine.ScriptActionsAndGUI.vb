' Holds the engine's script actions, sprite playback and on-screen message list, along with the AI
' data structures and the program entry point. Each Script_Play_ routine takes a mesh index and an
' action slot. It reads that slot's target and value from the mesh's Mesh_Script, then applies the
' effect to meshes, physics bodies, actors, the player or module-wide flags. Script_Cascade lets
' one mesh's script arm others by switching their trigger to TrAuto. Sprite_Update and GUI_Update
' advance per-frame state by sngTick. GUI_AddText feeds the ten-line message list that GUI_Update
' ages and GUI_Render draws.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math
Imports System.Drawing
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports MTV3D65

Partial Module MainEngine


	''' <summary>
	''' Easy starts at 1, so Medium is 2 and Hard is 3.
	''' </summary>
	Public Enum ENUM_AI_Hardness
		AI_Hardness_Easy = 1
		AI_Hardness_Medium
		AI_Hardness_Hard
	End Enum

	''' <summary>
	''' Structures cannot size their arrays at declaration, so Initialize must run before
	''' sAlertSound is indexed; ReDim (6) gives seven slots, 0 through 6.
	''' </summary>
	Private Structure AIPType
		Dim szName As String
		Dim sAlertSound() As soundtype
		Dim bAlertSound As Boolean

		Public Sub Initialize()
			ReDim sAlertSound(6)
		End Sub
	End Structure

	Private Structure InternalScriptType
		Dim Internal_State As Short
		Dim Internal_Action As Short

		Dim bInternal_Bool() As Boolean
		Dim sInternal_Sound() As soundtype
		Dim sngInternal_Sng() As Single

		''' <summary>
		''' ReDim with an upper bound gives 16 booleans, 16 singles and 11 sounds, indexed from 0.
		''' </summary>
		Public Sub Initialize()
			ReDim bInternal_Bool(15)
			ReDim sngInternal_Sng(15)
			ReDim sInternal_Sound(10)
		End Sub
	End Structure

	''' <summary>
	''' Per-actor AI record: health, ammo, weapon, state and action, pathfinding, timers, animation,
	''' cruise points and bullets. The arrays stay unallocated until Initialize runs.
	''' </summary>
	Private Structure ActorType
		Dim szFileName As String
		Dim intId As Short
		Dim intActorHealth As Short
		Dim intActorAmmo As Short
		Dim szAWeapon As String


		Dim Actor_State As ENUM_AI_Actor_State
		Dim Actor_Action As ENUM_AI_Actor_Action


		Dim intDistance As Single
		Dim bPlayerVisible As Boolean
		Dim Params As AI_Actor_Params
		Dim AIPattern As Short
		Dim AIPath As AI_Pathfinding
		Dim sngActionTimeElapsed As Single
		Dim sngShootElapsed As Single
		Dim sngNotFoundTimer As Single
		Dim bUpdateAI As Boolean
		Dim Actor_Internal_State As Short
		Dim Actor_Internal_Action As Short
		Dim bInternalAIScript As Boolean
		Dim iInternalAIScript As Integer


		Dim bInternal_Bool() As Boolean
		Dim sInternal_Sound() As soundtype
		Dim sngInternal_Sng() As Single
		Dim sngStepSound As Single
		Dim sngSearchPathElapsed As Single
		Dim sngNewPosElapsed As Single
		Dim sngSpeed As Single
		Dim sngMessageShown As Single
		Dim szActorMessage As String
		Dim bNewPosStarted As Boolean
		Dim AIDoing As AI_Actor_Progress
		Dim vAPos As TV_3DVECTOR
		Dim vARot As TV_3DVECTOR
		Dim bPlayerInFov As Boolean
		Dim bNotMovingCharacter As Boolean
		Dim Weapon As WeaponType
		Dim vCruisePoints() As TV_3DVECTOR
		Dim intCruisePointNum As Short
		Dim intCruiseCounter As Short
		Dim lCurrAnim As Integer
		Dim sngCurrAnimKeyFrm As Single
		Dim Bullet() As TVMesh
		Dim AIPreset As AIPType

		Dim BloodTexture As TexType

		Dim szVisGroup() As String
		Dim bNoRenderActor As Boolean

		Dim sngLookUpAng As Single

		Dim AIObjOwn As TVAI
		Dim bHasOwnNodes As Boolean
		Dim bStationery As Boolean
		Dim bAIClass As ENUM_Actor_Class
		Dim sngAnimOffset As Single

		Dim szAiType As String
		Dim sngAITimer As Single
		Dim bHandedOverGun As Boolean
		Dim iWeaponIndex As Integer

		''' <summary>
		''' Allocates 201 bullet meshes and the same internal script arrays as InternalScriptType;
		''' no field other than these arrays is reset.
		''' </summary>
		Public Sub Initialize()
			ReDim Bullet(200)
			ReDim bInternal_Bool(15)
			ReDim sngInternal_Sng(15)
			ReDim sInternal_Sound(10)
		End Sub
	End Structure

	Private Structure TimerType
		Dim bEnabled As Boolean
		Dim sngTimer As Single
		Dim iShowTimer As Short
		Dim strTimerText As String
		Dim lStopwatchTex() As Long

		Public Sub Initialize()
			' Sixty-one texture slots, 0 through 60.
			ReDim lStopwatchTex(60)
		End Sub
	End Structure

	''' <summary>
	''' Settings for one mesh to create: file, placement, scale, whether to give it physics or place
	''' it on land, and its color key.
	''' </summary>
	Structure CreateMeshType
		Dim bInBuffer As Boolean
		Dim FileName As String
		Dim Posisition As TV_3DVECTOR
		Dim Rotation As TV_3DVECTOR
		Dim Scale As TV_3DVECTOR
		Dim CreatePhysics As Boolean
		Dim CreateOnLand As Boolean
		Dim ColorKey1 As CONST_TV_COLORKEY
	End Structure

	''' <summary>
	''' No explicit values, so Idle is 0 and BeDeadStomach is 13.
	''' </summary>
	Public Enum ENUM_AI_Actor_Animation
		AI_Actor_Animation_Idle
		AI_Actor_Animation_IdleLook
		AI_Actor_Animation_Shoot
		AI_Actor_Animation_Aim
		AI_Actor_Animation_Reload
		AI_Actor_Animation_Walk
		AI_Actor_Animation_Run
		AI_Actor_Animation_Turn
		AI_Actor_Animation_DieSimple
		AI_Actor_Animation_DieBack
		AI_Actor_Animation_DieForward
		AI_Actor_Animation_DieHeadShot
		AI_Actor_Animation_BeDeadBack
		AI_Actor_Animation_BeDeadStomach
	End Enum

	''' <summary>
	''' The values start at 10 and run to 23.
	''' </summary>
	Public Enum ENUM_AI_Actor_Action
		AI_Actor_Action_IDLE_Alert = 10
		AI_Actor_Action_IDLE_Unobserving
		AI_Actor_Action_SEARCH_Search
		AI_Actor_Action_SEARCH_Wait
		AI_Actor_Action_ATTACK_Aim
		AI_Actor_Action_ATTACK_shoot
		AI_Actor_Action_ATTACK_Motion
		AI_Actor_Action_ATTACK_Pause
		AI_Actor_Action_ATTACK_Flinch
		AI_Actor_Action_ATTACK_Reload
		AI_Actor_Action_DIE_Headshot
		AI_Actor_Action_DIE_Violent
		AI_Actor_Action_DIE_Normal
		AI_Actor_Action_DIE_BeDead
	End Enum

	''' <summary>
	''' Each value is a separate power of two, so states can be combined with Or and tested with
	''' And.
	''' </summary>
	Public Enum ENUM_AI_Actor_State
		AI_Actor_State_IDLE = 1
		AI_Actor_State_SEARCH = 2
		AI_Actor_State_ATTACK = 4
		AI_Actor_State_FLEE = 8
		AI_Actor_State_DIE = 16
	End Enum

	''' <summary>
	''' The internal AI scripts begin at their first state (Case 1), searching along the path.
	''' </summary>
	Public Enum ENUM_AI_Actor_Internal_State
		AI_Actor_Internal_State_Search_Path = 1
	End Enum

	Public Enum ENUM_AI_Actor_Internal_Action
		AI_Actor_Internal_Action_Mover = 1
	End Enum

	Private Structure AI_Actor_Params
		Dim Actor_Health As ENUM_Actor_Health
		Dim Actor_Ammo As ENUM_Actor_Ammo
		Dim Actor_PlyrDist As ENUM_Player_Distance
	End Structure

	Private Structure AI_Actor_Progress
		Dim bMoving As Boolean
		Dim bReloading As Boolean
		Dim bDead As Boolean
		Dim bAnimationPlaying As Boolean
		Dim bHit As Boolean
	End Structure

	Private Structure AI_Pathfinding
		Dim vTargetPos As TV_3DVECTOR
		Dim bFoundNode As Boolean
		Dim vNodePos As TV_3DVECTOR
		Dim bHasPath As Boolean
		Dim intActualNode As Short

	End Structure

	Private Structure BulletType
		Dim intEnemy As Short
		Dim vShotFrom As TV_3DVECTOR
	End Structure

	Private Structure CameraPosType
		Dim pos As TV_3DVECTOR
		Dim index As Short
	End Structure


	''' <summary>
	''' TaPlayer treats the mesh as a pickup: it grants the item named by szTargetValue, destroys
	''' the mesh's physics body and hides the mesh. TaSelf only grants the item and leaves the mesh
	''' in the world.
	''' </summary>
	Private Sub Script_Play_PlayerItem(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaPlayer
					PlayerItems(.Mesh_Script.szTargetValue(iScript_Action)).bHasIt = True
					Physics.DestroyBody(lPhyMeshes(intMeshID))
					Meshes(intMeshID).Enable(False)
				Case ENUM_Script_Target.TaSelf
					PlayerItems(.Mesh_Script.szTargetValue(iScript_Action)).bHasIt = True
			End Select
		End With
	End Sub

	''' <summary>
	''' Weapon_GetWeapon turns the weapon name in szTargetValue into an index into Player.Weapon.
	''' The weapon is marked owned and switched to, and then the pickup mesh and its body are
	''' removed. Any target other than TaPlayer does nothing.
	''' </summary>
	Private Sub Script_Play_PlayerWeapon(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaPlayer
					Player.Weapon(Weapon_GetWeapon(.Mesh_Script.szTargetValue(iScript_Action))).bHasIt = True
					Weapon_Change(.Mesh_Script.szTargetValue(iScript_Action))
					Physics.DestroyBody(lPhyMeshes(intMeshID))
					Meshes(intMeshID).Enable(False)
			End Select
		End With
	End Sub

	''' <summary>
	''' Only TaMesh has an effect: it makes the mesh that Script_Get_MeshID resolves visible again.
	''' </summary>
	Private Sub Script_Play_Show(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaActor

				Case ENUM_Script_Target.TaMesh
					Dim intTargetID As Short = Script_Get_MeshID(intMeshID, iScript_Action)
					Meshes(intTargetID).Enable(True)

				Case ENUM_Script_Target.TaParticleFx

			End Select
		End With
	End Sub

	''' <summary>
	''' Runs only for actor targets and only when at least one actor exists. The actor number in
	''' szTargetValue is converted with CShort and resolved to an actor index.
	''' </summary>
	Private Sub Script_Play_AlertEnemy(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			If .Mesh_Script.Script_Target(iScript_Action) = ENUM_Script_Target.TaActor Then
				If intNumActors > 0 Then
					Dim intTargetID As Short = Script_Get_ActorID(CShort(.Mesh_Script.szTargetValue(iScript_Action)))
					' Sends the actor searching for the player at the script's vCoordinate;
					' clearing sngNotFoundTimer afterwards restarts its give-up countdown.
					AI_Actor_SEARCH_Path(ENUM_Search_Type.ThePlayer, intTargetID, .Mesh_Script.vCoordinate, 0)
					Actor(intTargetID).sngNotFoundTimer = 0
				End If
			End If
		End With
	End Sub

	''' <summary>
	''' ATNormalTrans treats vCoordinate as an offset and moves the body there at once; for example,
	''' a body at (5,0,0) with vCoordinate (0,2,0) ends at (5,2,0). ATPhysicsTrans uses vCoordinate
	''' as a linear velocity and leaves the motion to the physics simulation. Only TaMesh and TaSelf
	''' have effects.
	''' </summary>
	Private Sub Script_Play_Move(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaActor

				Case ENUM_Script_Target.TaMesh
					Dim intTargetID As Short = Script_Get_MeshID(intMeshID, iScript_Action)
					If .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATNormalTrans Then
						Dim vTargetPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(intTargetID))
						Dim vPos As TV_3DVECTOR = Math.VAdd(.Mesh_Script.vCoordinate, vTargetPos)
						Physics.SetBodyPosition(lPhyMeshes(intTargetID), vPos.x, vPos.y, vPos.z)
					ElseIf .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATPhysicsTrans Then
						Physics.SetBodyLinearVelocity(lPhyMeshes(intTargetID), .Mesh_Script.vCoordinate)
					End If

				Case ENUM_Script_Target.TaParticleFx


				Case ENUM_Script_Target.TaPlayer

				Case ENUM_Script_Target.TaSelf
					Dim intTargetID As Short = intMeshID
					If .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATNormalTrans Then
						Dim vTargetPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(intTargetID))
						Dim vPos As TV_3DVECTOR = Math.VAdd(.Mesh_Script.vCoordinate, vTargetPos)
						Physics.SetBodyPosition(lPhyMeshes(intTargetID), vPos.x, vPos.y, vPos.z)
					ElseIf .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATPhysicsTrans Then
						Physics.SetBodyLinearVelocity(lPhyMeshes(intTargetID), .Mesh_Script.vCoordinate)
					End If
			End Select
		End With
	End Sub

	''' <summary>
	''' Only TaSelf has an effect, and both move types set vCoordinate as the body's absolute
	''' rotation instead of adding to it.
	''' </summary>
	Private Sub Script_Play_Rotate(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaActor

				Case ENUM_Script_Target.TaMesh


				Case ENUM_Script_Target.TaParticleFx

				Case ENUM_Script_Target.TaPlayer

				Case ENUM_Script_Target.TaSelf
					If .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATNormalTrans Then
						Physics.SetBodyRotation(lPhyMeshes(intMeshID), .Mesh_Script.vCoordinate.x, .Mesh_Script.vCoordinate.y, .Mesh_Script.vCoordinate.z)
					ElseIf .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATPhysicsTrans Then
						Physics.SetBodyRotation(lPhyMeshes(intMeshID), .Mesh_Script.vCoordinate.x, .Mesh_Script.vCoordinate.y, .Mesh_Script.vCoordinate.z)
					End If
			End Select
		End With
	End Sub

	''' <summary>
	''' Rebuilds the target mesh from the X file in szSpecial. Scale, rotation and position are read
	''' from the old mesh and body before they are destroyed. The position is shifted by
	''' vCoordinate.
	''' </summary>
	Private Sub Script_Play_SwitchModel(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaMesh
					Dim intTargetID As Integer = Script_Get_MeshID(intMeshID, iScript_Action)
					Dim tmpMesh As TVMesh
					Dim vScale As TV_3DVECTOR = Meshes(intTargetID).GetScale
					Dim vRot As TV_3DVECTOR = Physics.GetBodyRotation(lPhyMeshes(intTargetID))
					Dim vPos As TV_3DVECTOR = Physics.GetBodyPosition(lPhyMeshes(intTargetID))
					vPos = Math.VAdd(vPos, .Mesh_Script.vCoordinate)

					Dim szFileName As String = .Mesh_Script.szSpecial(iScript_Action)
					' If the file is already loaded, nothing is rebuilt, so repeating the action
					' causes no reload and no offset move.
					If Mesh(intTargetID).szFileName = szFileName Then Exit Sub
					Mesh(intTargetID).szFileName = szFileName
					tmpMesh = Scene.CreateMeshBuilder
					tmpMesh.LoadXFile(szFileName)
					tmpMesh.SetScale(vScale.x, vScale.y, vScale.z)
					tmpMesh.SetPosition(vPos.x, vPos.y, vPos.z)
					tmpMesh.SetRotation(vRot.x, vRot.y, vRot.z)

					' The slot receives a duplicate of the temporary builder, so the builder can
					' be destroyed straight away.
					Meshes(intTargetID).Destroy()
					Meshes(intTargetID) = tmpMesh.Duplicate
					tmpMesh.Destroy()

					' The old body still refers to the old mesh, so it is replaced by a static
					' body built from the new mesh. After a switch the target no longer responds
					' to physics.
					Physics.DestroyBody(lPhyMeshes(intTargetID))
					lPhyMeshes(intTargetID) = Physics.CreateStaticMeshBody(Meshes(intTargetID))
			End Select
		End With
	End Sub

	Private Sub Script_Play_Door(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaActor

				Case ENUM_Script_Target.TaMesh


				Case ENUM_Script_Target.TaParticleFx

				Case ENUM_Script_Target.TaPlayer

				Case ENUM_Script_Target.TaSelf
					' Only TaSelf has an effect: it sets the hinge on this mesh's door joint to a
					' range of -90 to 90 degrees.
					Physics.SetHingeJointLimits(lPhyMeshesHinge(intMeshID), False, -90, 90)
			End Select
		End With
	End Sub

	''' <summary>
	''' Sets the module-wide ladder flag; the mesh and action arguments are not read.
	''' </summary>
	Private Sub Script_Play_Ladder(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			bEngineModePlayerLadder = True
		End With
	End Sub

	''' <summary>
	''' Only raises bEndGame; the arguments are not read.
	''' </summary>
	Private Sub Script_Play_EndGameToBeC(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			bEndGame = True
		End With
	End Sub

	''' <summary>
	''' Only raises bBlackOutEndGame; the arguments are not read.
	''' </summary>
	Private Sub Script_Play_EndGameBlackOut(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			bBlackOutEndGame = True
		End With
	End Sub

	''' <summary>
	''' The landscape index comes from szTargetValue. ATNormalTrans turns off collision between that
	''' landscape's material group and both player bodies, indexes 0 and 1. ATPhysicsTrans turns it
	''' back on.
	''' </summary>
	Private Sub Script_Play_ToggleCollision(ByVal intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaLandscape
					If .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATNormalTrans Then
						Physics.SetMaterialInteractionCollision(Physics.GetBodyMaterialGroup(lPhyPlayer(0)), _
												Physics.GetBodyMaterialGroup(lPhyLandscapes(.Mesh_Script.szTargetValue(iScript_Action))), False)
						Physics.SetMaterialInteractionCollision(Physics.GetBodyMaterialGroup(lPhyPlayer(1)), _
												Physics.GetBodyMaterialGroup(lPhyLandscapes(.Mesh_Script.szTargetValue(iScript_Action))), False)
					ElseIf .Mesh_Script.Script_ActionMoveType(iScript_Action) = ENUM_Script_ActionMoveType.ATPhysicsTrans Then
						Physics.SetMaterialInteractionCollision(Physics.GetBodyMaterialGroup(lPhyPlayer(0)), _
												Physics.GetBodyMaterialGroup(lPhyLandscapes(.Mesh_Script.szTargetValue(iScript_Action))), True)
						Physics.SetMaterialInteractionCollision(Physics.GetBodyMaterialGroup(lPhyPlayer(1)), _
												Physics.GetBodyMaterialGroup(lPhyLandscapes(.Mesh_Script.szTargetValue(iScript_Action))), True)
					End If
			End Select
		End With
	End Sub

	''' <summary>
	''' Only TaSelf has an effect. If the explosion lies within 100 * iWorldScale * 0.2 of the
	''' module-level vPos, the player takes damage and shakes. An impulse then goes out from the
	''' mesh's body position whatever the distance.
	''' </summary>
	Private Sub Script_Play_Explode(ByRef intMeshID As Short, ByRef iScript_Action As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_Target(iScript_Action)
				Case ENUM_Script_Target.TaActor

				Case ENUM_Script_Target.TaMesh

				Case ENUM_Script_Target.TaParticleFx

				Case ENUM_Script_Target.TaPlayer

				Case ENUM_Script_Target.TaSelf
					Dim fDistPlayer As Single = AI_Actor_Func_Dist3D(vPos, Physics.GetBodyPosition(lPhyMeshes(intMeshID)))
					If fDistPlayer < 100 * iWorldScale * 0.2 Then
						' Damage falls off with distance. With iWorldScale = 1 the radius is 20,
						' and at distance 10 the loss is 100 * (20 / 10 / 10) = 20 health points.
						Player.iHealth = Player.iHealth - (100 * (20 / fDistPlayer / 10 * iWorldScale))
						Player.bShaking = True
						' Shake strength is intSpeed scaled by 10 / distance, so at distance 10
						' with iWorldScale = 1 it equals intSpeed.
						Player.iShakeInternal = Mesh(intMeshID).Mesh_Script.intSpeed * (10 / fDistPlayer / 1 * iWorldScale)
						Player.iShakeForce = 0.7
					End If
					Physics.Explosion(Physics.GetBodyPosition(lPhyMeshes(intMeshID)), .Mesh_Script.intSpeed, (.Mesh_Script.intForce / 6), True)
			End Select
		End With
	End Sub

	''' <summary>
	''' Runs after a mesh's script has fired and arms other meshes by setting their trigger to
	''' TrAuto. CTrAuto arms either every other mesh or the single mesh resolved from
	''' intCascadeValue. CTrDistance arms each other mesh within range.
	''' </summary>
	Private Sub Script_Cascade(ByRef intMeshID As Short)
		With Mesh(intMeshID)
			Select Case .Mesh_Script.Script_CascadeTrigger
				Case ENUM_Script_CascadeTrigger.CTrAuto
					If .Mesh_Script.Script_CascadeTarget = ENUM_Script_CascadeTarget.CTaAll Then
						Dim i As Short
						For i = 0 To intNumMeshes - 1
							With Mesh(i)
								If i <> intMeshID Then
									' A positive cascade delay is copied into each armed mesh's
									' sngDelay; a zero or negative delay leaves that mesh's own
									' delay unchanged.
									If Mesh(intMeshID).Mesh_Script.intCascadeDelay > 0 Then
										.Mesh_Script.sngDelay = Mesh(intMeshID).Mesh_Script.intCascadeDelay
									End If
									.Mesh_Script.Script_Trigger = ENUM_Script_Trigger.TrAuto
								End If
							End With
						Next i
					ElseIf .Mesh_Script.Script_CascadeTarget = ENUM_Script_CascadeTarget.CTaScript Then
						If .Mesh_Script.intCascadeDelay > 0 Then
							' Here the delay goes into the target's intCascadeDelay, not its
							' sngDelay, and the mesh ID is looked up again for each assignment.
							Mesh(Script_Get_MeshIDCascaded(.Mesh_Script.intCascadeValue)).Mesh_Script.intCascadeDelay = .Mesh_Script.intCascadeDelay
							Mesh(Script_Get_MeshIDCascaded(.Mesh_Script.intCascadeValue)).Mesh_Script.Script_Trigger = ENUM_Script_Trigger.TrAuto
						Else
							Mesh(Script_Get_MeshIDCascaded(.Mesh_Script.intCascadeValue)).Mesh_Script.Script_Trigger = ENUM_Script_Trigger.TrAuto
						End If
					End If

				Case ENUM_Script_CascadeTrigger.CTrDistance
					Dim i As Short
					For i = 0 To intNumMeshes - 1
						With Mesh(i)
							If i <> intMeshID Then
								' Inside this With, intCascadeValue belongs to the candidate mesh
								' i, so each mesh sets its own radius for being reached by the
								' cascade.
								If Math.GetDistanceVec3D(Physics.GetBodyPosition(lPhyMeshes(i)), Physics.GetBodyPosition(lPhyMeshes(intMeshID))) < .Mesh_Script.intCascadeValue Then
									If Mesh(intMeshID).Mesh_Script.intCascadeDelay > 0 Then
										.Mesh_Script.sngDelay = Mesh(intMeshID).Mesh_Script.intCascadeDelay
										.Mesh_Script.Script_Trigger = ENUM_Script_Trigger.TrAuto
									Else
										.Mesh_Script.Script_Trigger = ENUM_Script_Trigger.TrAuto
									End If
								End If
							End If
						End With
					Next i
			End Select
		End With
	End Sub

#Region "Sprites"

	''' <summary>
	''' Meshes whose intSpriteID is 0 or less are skipped, so only meshes with a positive sprite ID
	''' animate.
	''' </summary>
	Private Sub Sprite_Update()
		Dim i As Short
		For i = 0 To intNumMeshes - 1
			If Mesh(i).Mesh_Script.intSpriteID > 0 Then
				Sprite_Play(i)
			End If
		Next i
	End Sub

	''' <summary>
	''' While the sprite is active, it is shown and placed each frame. ATMesh follows another mesh,
	''' ATParent follows its owning mesh, and ATSelf uses the fixed vSpritePos. Then the current
	''' frame is drawn and the animation advances.
	''' </summary>
	Private Sub Sprite_Play(ByRef intMeshID As Short)
		With Mesh(intMeshID)
			If .Mesh_Script.ScriptSprite.bSpriteActive Then
				.Mesh_Script.ScriptSprite.SpriteMesh.Enable(True)
				Select Case .Mesh_Script.ScriptSprite.Sprite_AttachType
					Case ENUM_Sprite_Attach.ATMesh
						.Mesh_Script.ScriptSprite.SpriteMesh.SetPosition( _
						Meshes(.Mesh_Script.ScriptSprite.intAttachID).GetPosition.x, Meshes(.Mesh_Script.ScriptSprite.intAttachID).GetPosition.y, _
						Meshes(.Mesh_Script.ScriptSprite.intAttachID).GetPosition.z)

					Case ENUM_Sprite_Attach.ATParent
						.Mesh_Script.ScriptSprite.SpriteMesh.SetPosition(Meshes(intMeshID).GetPosition.x, Meshes(intMeshID).GetPosition.y, Meshes(intMeshID).GetPosition.z)

					Case ENUM_Sprite_Attach.ATSelf
						.Mesh_Script.ScriptSprite.SpriteMesh.SetPosition(.Mesh_Script.ScriptSprite.vSpritePos.x, .Mesh_Script.ScriptSprite.vSpritePos.y, .Mesh_Script.ScriptSprite.vSpritePos.z)
				End Select

				If .Mesh_Script.ScriptSprite.sAmbient.lSound Then
					' The ambient sound is kept at the sprite's position plus its offset, so it
					' moves with the sprite.
					Sound_Update(.Mesh_Script.ScriptSprite.sAmbient, Math.VAdd(.Mesh_Script.ScriptSprite.SpriteMesh.GetPosition, .Mesh_Script.ScriptSprite.sAmbient.vSOffset))
				End If
				.Mesh_Script.ScriptSprite.SpriteMesh.SetTexture(.Mesh_Script.ScriptSprite.lSpriteImages(.Mesh_Script.ScriptSprite.intCounter))
				.Mesh_Script.ScriptSprite.sngSpriteTimer += sngTick

				' A frame advances once the summed sngTick passes sngAnimSpeed; the timer then
				' restarts from 0 and discards any excess.
				If .Mesh_Script.ScriptSprite.sngSpriteTimer > .Mesh_Script.ScriptSprite.sngAnimSpeed Then
					.Mesh_Script.ScriptSprite.intCounter += 1
					.Mesh_Script.ScriptSprite.sngSpriteTimer = 0
				End If

				' Wrapping right after the increment keeps intCounter below intNumSpriteImages
				' before lSpriteImages is next indexed. For example, 4 images with intAnimRepeat 2
				' show 8 frames, then the sprite switches off.
				If .Mesh_Script.ScriptSprite.intCounter >= .Mesh_Script.ScriptSprite.intNumSpriteImages Then
					.Mesh_Script.ScriptSprite.intCounter = 0
					.Mesh_Script.ScriptSprite.intRepeatCounter += 1
					If .Mesh_Script.ScriptSprite.intRepeatCounter >= .Mesh_Script.ScriptSprite.intAnimRepeat Then
						.Mesh_Script.ScriptSprite.intRepeatCounter = 0
						.Mesh_Script.ScriptSprite.bSpriteActive = False
						.Mesh_Script.ScriptSprite.SpriteMesh.Enable(False)
						' Only looping ambient sounds are stopped; one-shot sounds play on after
						' the sprite hides.
						If .Mesh_Script.ScriptSprite.sAmbient.lSound And .Mesh_Script.ScriptSprite.sAmbient.bLoop Then
							Sound_Stop(.Mesh_Script.ScriptSprite.sAmbient.lChannel)
						End If
					End If
				End If
			End If
		End With
	End Sub

	''' <summary>
	''' Linear scan of Sprites with no early exit, so several matches return the last index. With no
	''' match the result stays at the function default of 0.
	''' </summary>
	Private Function Sprite_Get_SpriteID(ByRef intSprID As Short) As Short
		Dim i As Short
		For i = 0 To intNumSprites - 1
			If Sprites(i).intSpriteID = intSprID Then
				Sprite_Get_SpriteID = i
			End If
		Next i
	End Function

#End Region

#Region "GUI"

	''' <summary>
	''' Pushes a message onto the top of the list. Slots 1 to 9 move down one, slot 10's old entry
	''' is overwritten, and the new text starts in slot 1 with its timer at 0. Slot 0 is never used.
	''' </summary>
	Private Sub GUI_AddText(ByRef szGUIText As String)
		Dim i As Short
		For i = 10 To 2 Step -1
			GUITxtArray(i) = GUITxtArray(i - 1)
		Next i
		GUITxtArray(1).szText = szGUIText
		GUITxtArray(1).sGTimer = 0
	End Sub

	''' <summary>
	''' Ages each non-empty message by sngTick * 0.1 and removes it once the total passes 300, which
	''' is an accumulated sngTick of 3000.
	''' </summary>
	Private Sub GUI_Update()
		Dim i As Short
		For i = 1 To 10
			'first, timing
			If GUITxtArray(i).szText <> "" Then
				GUITxtArray(i).sGTimer += sngTick * 0.1
			Else
				GUITxtArray(i).sGTimer = 0
			End If

			'do we need to delete this message?
			If GUITxtArray(i).sGTimer > 300 Then
				Dim t As Short
				' Removal copies only the text of later slots up by one. For i = 3, slots 4 to 10
				' move to 3 to 9 and slot 10 is cleared.
				For t = i To 9
					GUITxtArray(t).szText = GUITxtArray(t + 1).szText
				Next t
				GUITxtArray(10).szText = ""
			End If
		Next i
	End Sub

	''' <summary>
	''' Nothing is drawn while slot 1 is empty, because messages are always added at slot 1 and
	''' removals close the gaps. Each line is drawn twice: black at (10, 18 + i * 10), then white
	''' one pixel up and left, so the white text gets a drop shadow.
	''' </summary>
	Private Sub GUI_Render()
		If GUITxtArray(1).szText <> "" Then
			Dim i As Short
			For i = 1 To 10
				ScreenText.TextureFont_DrawText(GUITxtArray(i).szText, 10, 18 + (i * 10), TV3D65TVGlobals_definst.RGBA(0, 0, 0, 0.7), lFontVerdana)
				ScreenText.TextureFont_DrawText(GUITxtArray(i).szText, 9, 17 + (i * 10), TV3D65TVGlobals_definst.RGBA(1, 1, 1, 0.7), lFontVerdana)
			Next i
		End If
	End Sub

	''' <summary>
	''' Compares against all ten slots, so any exact match returns True and no match leaves the
	''' default False.
	''' </summary>
	Private Function GUI_IsOnList(ByRef szGUIText As String) As Boolean
		Dim i As Short
		For i = 1 To 10
			If szGUIText = GUITxtArray(i).szText Then GUI_IsOnList = True
		Next i
	End Function

	Private Sub GUI_Clear()
		Dim i As Short
		For i = 1 To 10
			GUITxtArray(i).szText = ""
		Next i
	End Sub

#End Region

	''' <summary>
	''' Exits at once if another process with the same name is running. Otherwise it shows the setup
	''' form and starts a message loop with no main form, so the program keeps running until
	''' something calls Application.Exit.
	''' </summary>
	Sub Main(ByVal args As String())
		If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 Then
			MsgBox("Adlerschluss3D is already running." & vbCrLf & "Please close the running process in Taks Manager.")
			Application.Exit()
			End
		End If
		SetupForm.Show()
		System.Windows.Forms.Application.Run()
	End Sub

End Module
