' Handles three kinds of game logic: building or loading the vehicle AI node graph from the level
' XML, running the player's weapon (switching, firing, reloading, scope, animation and bullets)
' and refreshing the AI actors' cached status. Weapon_Update is the per-frame entry for the
' weapon: it moves and animates the weapon mesh, closes finished draw, shoot and reload states,
' then steps every bullet. Weapon_UpdateBullets reports each ray hit to Weapon_CheckHit, which
' applies damage, sound and impulse. The weapon routines share the Player busy flags, which keep
' drawing, shooting and reloading apart.
Imports MTV3D65

Partial Module MainEngine

    ''' <summary>
    ''' Holds only the most recently built debug box, because each node marker overwrites it.
    ''' </summary>
    Private DummyTemp As TVMesh

    'Variables

#Region "Main Functions - AI Vehicle"

    ''' <summary>
    ''' A single TVAI object is created before the loop, so every vehicle_aigraph entry adds nodes
    ''' to, or loads into, that same object.
    ''' </summary>
    Private Sub Create_Vehicle_AINodesForLevel()
        'Creates AI Vehicle Nodes
        Dim i As Short
        Dim sngX As Single
        Dim sngZ As Single
        AIObjVehicle = New TVAI
        ReDim PathVehicle(intNumVehicles - 1)
        Dim intSteps1 As Short
        Dim intSteps2 As Short
        Dim X As MSXML2.IXMLDOMNode
        Dim NODE As MSXML2.IXMLDOMNode
        Dim NODELIST As MSXML2.IXMLDOMNodeList
        Dim bColl As Boolean
        Dim bSaveit As Boolean
        Dim bCreate As Boolean
        Dim vecAdd As TV_3DVECTOR
        Dim intDefaultWeight As Short
        ' If the level has no vehicle_aigraph element, the graph stays empty and no markers are
        ' drawn.
        NODELIST = LevelLoader.selectNodes("//level/head/vehicle_aigraph")
        If NODELIST.length > 0 Then
            For Each X In NODELIST
                ' The "recreate" and "save" attribute texts are converted implicitly to Boolean,
                ' so they must read as True/False values or the conversion throws.
                bCreate = X.attributes.getNamedItem("recreate").text
                bSaveit = X.attributes.getNamedItem("save").text

                Dim szPath As String
                szPath = X.selectSingleNode("file").text

                ' The recreate path lays a regular grid of nodes over the first landscape. For
                ' example, xmin 0, xmax 100 and step 25 give X = 0, 25, 50, 75, 100, and the same
                ' on Z, so 5 × 5 = 25 nodes.
                If bCreate Then
                    AIObjVehicle.InitNodeSystem()

                    AIObjVehicle.SetNodeSystemParameters(X.selectSingleNode("parameters/sradius").text, _
                                                         X.selectSingleNode("parameters/altchange").text)

                    Dim intBX As Short
                    Dim intEX As Short
                    Dim intBZ As Short
                    Dim intEZ As Short
                    intBX = X.selectSingleNode("parameters/xmin").text
                    intEX = X.selectSingleNode("parameters/xmax").text
                    intBZ = X.selectSingleNode("parameters/zmin").text
                    intEZ = X.selectSingleNode("parameters/zmax").text

                    intSteps1 = (intEX - intBX) / X.selectSingleNode("parameters/step").text
                    intSteps2 = (intEZ - intBZ) / X.selectSingleNode("parameters/step").text

                    bColl = X.selectSingleNode("parameters/collision").text

                    ' Both loops include their end value, so xmax and zmax get nodes whenever they
                    ' land exactly on a step.
                    For sngX = intBX To intEX Step CInt(X.selectSingleNode("parameters/step").text)
                        For sngZ = intBZ To intEZ Step CInt(X.selectSingleNode("parameters/step").text)
                            intDefaultWeight = 1
                            vecAdd.x = sngX
                            vecAdd.z = sngZ
                            ' Each node sits half a world unit above the terrain height at its X/Z
                            ' point, and every grid node gets weight 1.
                            vecAdd.y = Landscapes(0).GetHeight(sngX, sngZ) + 0.5 * iWorldScale
                            AIObjVehicle.AddNode(vecAdd.x, vecAdd.y, vecAdd.z, intDefaultWeight)

                            ' Places a yellow 1×1×1 box at each grid node as a visible marker.
                            DummyTemp = Scene.CreateMeshBuilder
                            DummyTemp.CreateBox(1, 1, 1)
                            DummyTemp.SetColor(UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1, 1, 0, 1))
                            DummyTemp.SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                            DummyTemp.SetPosition(vecAdd.x, vecAdd.y, vecAdd.z)
                        Next
                    Next

                    ' Extra hand-placed nodes are read from the aigraph path rather than
                    ' vehicle_aigraph. Each one takes its coordinates through CConv and its weight
                    ' from the node's weight attribute.
                    NODELIST = LevelLoader.selectNodes("//level/head/aigraph/additionalnodes/node")

                    For Each NODE In NODELIST
                        AIObjVehicle.AddNode(CConv(NODE.selectSingleNode("x").text), _
                                      CConv(NODE.selectSingleNode("y").text), CConv(NODE.selectSingleNode("z").text), _
                                      NODE.attributes.getNamedItem("weight").text)
                    Next

                    ' The graph is built only after all grid and extra nodes are added. The file
                    ' is saved afterwards, so a saved file always holds the finished graph.
                    AIObjVehicle.CreateNodeGraph(False)
                    If bSaveit Then
                        AIObjVehicle.Save(szPath)
                    End If
                Else
                    ' Without recreate, the graph comes only from the file named in the entry's
                    ' file element.
                    AIObjVehicle.Load(szPath)

                    ' bShowNodes is fixed to True, so each loaded node is marked with a green box.
                    Dim bShowNodes As Boolean = True
                    Dim i2 As Short
                    If bShowNodes Then
                        For i2 = 0 To AIObjVehicle.GetNodeCount() - 1
                            DummyTemp = Scene.CreateMeshBuilder
                            DummyTemp.CreateBox(1, 1, 1)
                            vecAdd = AIObjVehicle.GetNodePosition(i2)
                            DummyTemp.SetColor(UpgradeSupport.TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1))
                            DummyTemp.SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                            DummyTemp.SetPosition(vecAdd.x, vecAdd.y, vecAdd.z)
                        Next
                    End If

                End If
            Next
        End If
    End Sub

#End Region

#Region "Main Functions - Weapons"
    ''' <summary>
    ''' Switches only to a different weapon the player owns, and only while alive and not drawing,
    ''' shooting or reloading. Any other request is silently ignored.
    ''' </summary>
    Private Sub Weapon_Change(ByRef szWeapon As String)
        Dim i As Short
        Dim iNewIndex As Short
        iNewIndex = Weapon_GetWeapon(szWeapon)
        If Player.iSelWeapon <> iNewIndex And Player.Weapon(iNewIndex).bHasIt = True And _
            Player.bPlayerDrawing = False And Player.bPlayerShooting = False And Player.bPlayerReloading = False And _
            Player.bDead = False Then
            'Make all weapons invisible
            For i = 0 To intNumWeapons - 1
                ' Each weapon is hidden by disabling it, moving it to vOutPosition and stopping
                ' its animation, so only the chosen one stays active.
                PlayerWeapons(i).Enable(False)
                PlayerWeapons(i).SetPosition(vOutPosition.x, vOutPosition.y, vOutPosition.z)
                PlayerWeapons(i).StopAnimation()
            Next i
            'Make new one visible
            PlayerWeapons(iNewIndex).Enable(True)
            ' Collision is turned off on the visible weapon mesh, presumably so it does not block
            ' line tests near the player.
            PlayerWeapons(iNewIndex).SetCollisionEnable(False)

            Player.iSelWeapon = iNewIndex
            ' Scope mode is forced off first, and then the draw animation starts. That sets
            ' bPlayerDrawing, which blocks shooting until Weapon_Update sees the draw animation
            ' end.
            Weapon_ChangeScoped(True)
            Weapon_ADraw()
        End If
    End Sub
    ''' <summary>
    ''' Linear search on ShortName. If no weapon matches, the function ends without Return and
    ''' yields the Short default 0, the first weapon.
    ''' </summary>
    Private Function Weapon_GetWeapon(ByRef szWeaponName As String) As Short
        Dim i As Short
        For i = 0 To intNumWeapons - 1
            If Player.Weapon(i).ShortName = szWeaponName Then
                Return i
            End If
        Next i
    End Function

    ''' <summary>
    ''' Dispatches on the kind of object the bullet ray hit: actor, mesh or landscape. Any other
    ''' type leaves the bullet flying.
    ''' </summary>
    Private Sub Weapon_CheckHit(ByRef BulletId As Short, ByRef Entity As Integer, ByRef GroupId As Integer, ByRef BoneId As Integer, ByRef CollObjType As Integer, ByRef vImpact As TV_3DVECTOR, ByRef vNormal As TV_3DVECTOR)
        Dim intActorNo As Short
        Dim fForce As Single
        Dim szNum As String
        Dim vTempAngle As TV_3DVECTOR

        Dim intMeshIndex As Short = -1

        If CollObjType = CONST_TV_OBJECT_TYPE.TV_OBJECT_ACTOR Then
            ' A hit on the actor named "weapon" returns without disabling the bullet, so the
            ' bullet keeps moving.
            If UpgradeSupport.TV3D65TVGlobals_definst.GetActorFromEntityID(Entity).GetName = "weapon" Then
                Exit Sub
            Else
                Bullet(BulletId).Enable(False)

                szNum = UpgradeSupport.TV3D65TVGlobals_definst.GetActorFromEntityID(Entity).GetName
                ' Actors named "actornotenemy" stop the bullet but take no damage. Every other
                ' actor's name must be its numeric index into Actor, or CShort throws.
                If szNum = "actornotenemy" Then Exit Sub

                intActorNo = CShort(szNum)
                With Actor(intActorNo)
                    ' Damage applies only to a living actor with nonzero health: health minus the
                    ' selected weapon's NormalShot, plus the hit flag and message for the AI to
                    ' react to.
                    If .AIDoing.bDead = False And .intActorHealth <> 0 Then
                        Sound_Play(Sounds.sBulletHit, .vAPos)
                        .intActorHealth = .intActorHealth - Player.Weapon(Player.iSelWeapon).NormalShot
                        .AIDoing.bHit = True
                        .szActorMessage = "HITHITHIT"
                    End If
                End With

            End If
        ElseIf CollObjType = CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Then
            szNum = UpgradeSupport.TV3D65TVGlobals_definst.GetMeshFromEntityID(Entity).GetTag()

            ' An empty tag or "playerdummy" leaves intMeshIndex at -1, so no mesh is handled.
            If szNum <> "" And szNum <> "playerdummy" Then
                intMeshIndex = CShort(szNum)
            End If

            If intMeshIndex > -1 Then

                Bullet(BulletId).Enable(False)


                ' Meshes with a script ID of 0 or more report the bullet collision to the script
                ' system through their mesh index.
                If Mesh(intMeshIndex).intScriptID > -1 Then
                    Bullet(BulletId).Enable(False)
                    Script_SetBulletCollided(intMeshIndex)
                End If

                ' A mesh with a named material plays that material's sound at the impact point.
                If Mesh(intMeshIndex).MMaterial.szName <> "" Then Sound_Play(Mesh(intMeshIndex).MMaterial.sSound, vImpact)

                If Mesh(intMeshIndex).iBodyType = 1 Then
                    vTempAngle = Bullet(BulletId).GetRotation()
                    ' Force is sngForceDamp × 50 × iWorldScale × 0.4, which is 20 × sngForceDamp ×
                    ' iWorldScale. For example, ForceDamp 0.5 at scale 1 gives 10. The horizontal
                    ' direction comes from the bullet's Y rotation, and the vertical part comes
                    ' from sin of its Z rotation.
                    fForce = Mesh(intMeshIndex).MMaterial.sngForceDamp * 50 * iWorldScale * 0.4

                    Physics.AddImpulseToPoint(lPhyMeshes(intMeshIndex), _
                        UpgradeSupport.TV3D65TVGlobals_definst.Vector(System.Math.Sin(Bullet(BulletId).GetRotation().y) * fForce, _
                        System.Math.Sin(Bullet(BulletId).GetRotation().z) * fForce, _
                        System.Math.Cos(Bullet(BulletId).GetRotation().y) * fForce), vImpact)

                End If
            ElseIf intMeshIndex = -133 Then
                Sound_Play(Engine_GetMMaterial("water").sSound, vImpact)
            End If
        ElseIf CollObjType = CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE Then
            ' Landscape hits always stop the bullet and play the "dirt" material sound.
            Bullet(BulletId).Enable(False)
            Sound_Play(Engine_GetMMaterial("dirt").sSound, vImpact)
        End If
    End Sub
    ''' <summary>
    ''' Returns a copy of the first material whose name matches.
    ''' </summary>
    Private Function Engine_GetMMaterial(ByRef szMatName As String) As MMaterialType
        Dim i As Short

        ' Blanking szName first means a failed lookup returns a record with an empty name, which
        ' callers can test.
        Engine_GetMMaterial.szName = ""

        For i = 0 To intNumMMaterials - 1
            If TempMMaterials(i).szName = szMatName Then
                Engine_GetMMaterial = TempMMaterials(i)
                Exit Function
            End If
        Next i
    End Function

    ''' <summary>
    ''' Same lookup pattern as Engine_GetMMaterial, over AIPresets. No match gives a record with an
    ''' empty szName.
    ''' </summary>
    Private Function Engine_GetAIPreset(ByRef szAIPName As String) As AIPType
        Dim i As Short

        Engine_GetAIPreset.szName = ""

        For i = 0 To intNumAIPTypes - 1
            If AIPresets(i).szName = szAIPName Then
                Engine_GetAIPreset = AIPresets(i)
                Exit Function
            End If
        Next i
    End Function

    ''' <summary>
    ''' Same lookup pattern over VehiclePresets. No match gives an empty szName.
    ''' </summary>
    Private Function Engine_GetVPreset(ByRef szVPName As String) As VPType
        Dim i As Short

        Engine_GetVPreset.szName = ""

        For i = 0 To intNumVPTypes - 1
            If VehiclePresets(i).szName = szVPName Then
                Engine_GetVPreset = VehiclePresets(i)
                Exit Function
            End If
        Next i
    End Function

    ''' <summary>
    ''' Fires one shot when a weapon is selected, shooting is allowed and ammo is not zero.
    ''' </summary>
    Private Sub Weapon_AShoot()
        If Player.iSelWeapon <> -1 And Player.bNoShootAllowed = False Then
            If Player.Weapon(Player.iSelWeapon).CurrentAmmo = 0 Then Exit Sub

            ' Once BarCounter reaches ReloadAfter, the fire request turns into a reload instead of
            ' a shot.
            If Player.Weapon(Player.iSelWeapon).BarCounter >= Player.Weapon(Player.iSelWeapon).ReloadAfter Then
                Weapon_AReload()
                Exit Sub
            End If
            If Player.bPlayerReloading = False And Player.bPlayerDrawing = False Then
                Player.bPlayerShooting = True
                ' Weapon_SetAnimation returns False only when it just switched to the shoot
                ' animation. A press while that animation is still current therefore fires
                ' nothing. A new shot is possible only after Weapon_Update has moved the weapon
                ' back to idle or empty.
                If Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).ShootAnim) = False Then
                    Weapon_CreateBullet()
                    ' Each shot spends one round and adds one to BarCounter, so ReloadAfter
                    ' consecutive shots force a reload.
                    Player.Weapon(Player.iSelWeapon).CurrentAmmo = Player.Weapon(Player.iSelWeapon).CurrentAmmo - 1
                    Sound_Play(Player.Weapon(Player.iSelWeapon).sShoot, vPos)
                    Player.Weapon(Player.iSelWeapon).BarCounter = Player.Weapon(Player.iSelWeapon).BarCounter + 1

                    ' The muzzle flash group is switched on here, and the next Weapon_Update
                    ' switches it off, so it shows for about one frame.
                    If Player.Weapon(Player.iSelWeapon).MuzzGroup > -1 Then
                        PlayerWeapons(Player.iSelWeapon).SetGroupEnable(Player.Weapon(Player.iSelWeapon).MuzzGroup, True)
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts the draw animation unless a reload or shot is running. bPlayerDrawing stays set until
    ''' Weapon_Update sees the animation end.
    ''' </summary>
    Private Sub Weapon_ADraw()
        If Player.iSelWeapon <> -1 Then

            If Player.bPlayerReloading = False And Player.bPlayerShooting = False Then
                Player.bPlayerDrawing = True
                Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).DrawAnim)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With bReset, scope mode is forced off and the normal FOV is restored. Otherwise the scope
    ''' toggles between the player's FOV and the weapon's iScopeFOV, but only for a scoped weapon.
    ''' </summary>
    Private Sub Weapon_ChangeScoped(Optional ByVal bReset As Boolean = False)
        If bReset Then
            Player.bScopeMode = False
            Scene.GetCamera.SetViewFrustum(Player.sngFOV, Player.sngFarPlane, 0.01)
        Else
            If Player.iSelWeapon = -1 Then Exit Sub
            If Player.Weapon(Player.iSelWeapon).bScoped = False Then Exit Sub

            If Player.bScopeMode Then
                Player.bScopeMode = False
                Scene.GetCamera.SetViewFrustum(Player.sngFOV, Player.sngFarPlane, 0.01)
            Else
                Player.bScopeMode = True
                Scene.GetCamera.SetViewFrustum(Player.Weapon(Player.iSelWeapon).iScopeFOV, Player.sngFarPlane, 0.01)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloading first drops the scope. It only starts when nothing else is animating, and then it
    ''' sets bPlayerReloading.
    ''' </summary>
    Private Sub Weapon_AReload()
        If Player.iSelWeapon <> -1 Then
            ' A reload is refused when CurrentAmmo is 0.
            If Player.Weapon(Player.iSelWeapon).CurrentAmmo = 0 Then Exit Sub
            If Player.bScopeMode Then Weapon_ChangeScoped(True)

            If Player.bPlayerShooting = False And Player.bPlayerDrawing = False Then
                Player.bPlayerReloading = True

                ' Sound and the BarCounter reset happen only when the reload animation was newly
                ' set, so repeated presses during a reload do nothing more.
                If Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).ReloadAnim) = False Then
                    Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).ReloadAnim)

                    Sound_Play(Player.Weapon(Player.iSelWeapon).sReload, vPos)
                    Player.Weapon(Player.iSelWeapon).BarCounter = 0
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Per-frame weapon step. It advances and plays the animation, glues the mesh to the player's
    ''' position and view angles, and hides the muzzle flash. Then it ends whichever busy state has
    ''' finished and updates all bullets.
    ''' </summary>
    Private Sub Weapon_Update()
        If Player.iSelWeapon <> -1 Then
            PlayerWeapons(Player.iSelWeapon).Update()
            ' The playback speed is picked by the animation that was current at the start of the
            ' frame.
            Weapon_PlayAnimation()
            'Reposition
            PlayerWeapons(Player.iSelWeapon).SetPosition(vPos.x, vPos.y + 0.0357 * iWorldScale, vPos.z)
            ' The PI / 2 offset turns the Y rotation 90 degrees from vAngle.x. vAngle.y is
            ' applied at 80%.
            PlayerWeapons(Player.iSelWeapon).SetRotation(0, vAngle.x + PI / 2, vAngle.y * 0.8F)
            ' Hides the muzzle flash that Weapon_AShoot enabled on the previous frame.
            If Player.Weapon(Player.iSelWeapon).MuzzGroup > -1 Then

                PlayerWeapons(Player.iSelWeapon).SetGroupEnable(Player.Weapon(Player.iSelWeapon).MuzzGroup, False)
            End If
            'Check End of Draw-Animation
            If Player.bPlayerDrawing = True Then
                If Player.bPlayerReloading = False And Player.bPlayerShooting = False Then
                    ' When the draw ends, the weapon goes to idle if it has ammo and to the empty
                    ' animation otherwise. The shoot and reload checks below do the same.
                    If Weapon_IsAniFinished() Then
                        Player.bPlayerDrawing = False

                        If Player.Weapon(Player.iSelWeapon).CurrentAmmo > 0 Then
                            Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).IdleAnim)
                        Else
                            Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).EmptyAnim)
                        End If

                    End If
                End If
            End If
            'Check End of Shoot-Animation
            If Player.bPlayerShooting = True Then
                ' Keeps the shot sound positioned on the player while the shot animation runs.
                Sound_Update(Player.Weapon(Player.iSelWeapon).sShoot, vPos)
                If Player.bPlayerReloading = False And Player.bPlayerDrawing = False Then
                    If Weapon_IsAniFinished() Then
                        Player.bPlayerShooting = False
                        If Player.Weapon(Player.iSelWeapon).CurrentAmmo > 0 Then
                            Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).IdleAnim)
                        Else
                            Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).EmptyAnim)
                        End If
                    End If
                End If
            End If
            'Check End of Reload-Animation
            If Player.bPlayerReloading = True Then
                ' Keeps the reload sound following the player while the reload runs.
                Sound_Update(Player.Weapon(Player.iSelWeapon).sReload, vPos)
                If Player.bPlayerShooting = False And Player.bPlayerDrawing = False Then
                    If Weapon_IsAniFinished() Then
                        Player.bPlayerReloading = False
                        If Player.Weapon(Player.iSelWeapon).CurrentAmmo > 0 Then
                            Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).IdleAnim)
                        Else
                            Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).EmptyAnim)
                        End If
                    End If
                End If
            End If
            'Check for "IDLE"
            If Player.bPlayerShooting = False And Player.bPlayerDrawing = False And Player.bPlayerReloading = False Then
                ' While no action runs, a finished idle or empty clip is chosen again.
                ' Weapon_SetAnimation leaves a clip that is already current untouched.
                If Weapon_IsAniFinished() Then
                    If Player.Weapon(Player.iSelWeapon).CurrentAmmo > 0 Then
                        Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).IdleAnim)
                    Else
                        Weapon_SetAnimation(Player.Weapon(Player.iSelWeapon).EmptyAnim)
                    End If
                End If
            End If
            ' Bullets are updated only while a weapon is selected, so with iSelWeapon = -1 bullets
            ' freeze in place.
            Weapon_UpdateBullets()
        End If
    End Sub

    ''' <summary>
    ''' Maps the current animation ID to that weapon's configured speed. The speed is tested in the
    ''' order aim, draw, empty, idle, reload, shoot, so if two IDs are equal, the earlier one wins.
    ''' </summary>
    Private Sub Weapon_PlayAnimation()
        Dim intAnimA As Integer
        Dim sngAnimSpeed As Single
        If Player.iSelWeapon <> -1 Then
            intAnimA = PlayerWeapons(Player.iSelWeapon).GetAnimationID()
            If intAnimA = Player.Weapon(Player.iSelWeapon).AimAnim Then
                sngAnimSpeed = Player.Weapon(Player.iSelWeapon).AimAnimSpeed
            ElseIf intAnimA = Player.Weapon(Player.iSelWeapon).DrawAnim Then
                sngAnimSpeed = Player.Weapon(Player.iSelWeapon).DrawAnimSpeed
            ElseIf intAnimA = Player.Weapon(Player.iSelWeapon).EmptyAnim Then
                sngAnimSpeed = Player.Weapon(Player.iSelWeapon).EmptyAnimSpeed
            ElseIf intAnimA = Player.Weapon(Player.iSelWeapon).IdleAnim Then
                sngAnimSpeed = Player.Weapon(Player.iSelWeapon).IdleAnimSpeed
            ElseIf intAnimA = Player.Weapon(Player.iSelWeapon).ReloadAnim Then
                sngAnimSpeed = Player.Weapon(Player.iSelWeapon).ReloadAnimSpeed
            ElseIf intAnimA = Player.Weapon(Player.iSelWeapon).ShootAnim Then
                sngAnimSpeed = Player.Weapon(Player.iSelWeapon).ShootAnimSpeed
            End If

            ' If no ID matches or the configured speed is 0, the default speed is 0.7.
            If sngAnimSpeed <> 0 Then
                PlayerWeapons(Player.iSelWeapon).PlayAnimation(sngAnimSpeed)
            Else
                PlayerWeapons(Player.iSelWeapon).PlayAnimation(0.7)
            End If
        End If
    End Sub

    ''' <summary>
    ''' True once the key frame has reached the last frame (length − 1). Otherwise the function
    ''' falls through to the Boolean default False.
    ''' </summary>
    Private Function Weapon_IsAniFinished() As Boolean
        With PlayerWeapons(Player.iSelWeapon)
            If ((.GetAnimationLength(.GetCurrentAnimation()) - 1) <= .GetKeyFrame()) Then
                Weapon_IsAniFinished = True
            End If
        End With
    End Function

    ''' <summary>
    ''' Takes the first disabled bullet in slots 1 to 200. If none is free, intBulletIndex stays 0
    ''' and slot 0 is used.
    ''' </summary>
    Private Sub Weapon_CreateBullet()
        Dim i As Short
        Dim intBulletIndex As Short
        'Find new BulletID
        For i = 1 To 200
            If Bullet(i).IsEnabled = False Then
                intBulletIndex = i
                Exit For
            End If
        Next i

        'Set Bullet position & rotation & enabled = true
        Dim vRot As TV_3DVECTOR
        ' The bullet's X rotation gets the view's vAngle.y and its Y rotation gets vAngle.x, so
        ' the bullet points along the player's view.
        vRot = UpgradeSupport.TV3D65TVGlobals_definst.Vector(vAngle.x, vAngle.y, 0)

        With Bullet(intBulletIndex)
            .SetRotation(vRot.y, vRot.x, 0)
            .SetPosition(vPos.x, vPos.y, vPos.z)
            .Enable(True)
        End With
    End Sub

    ''' <summary>
    ''' Returns False when it has just switched the weapon to intAnimation, and True when that
    ''' animation was already current. Callers use False to detect a fresh start.
    ''' </summary>
    Private Function Weapon_SetAnimation(ByRef intAnimation As Short) As Boolean
        With PlayerWeapons(Player.iSelWeapon)
            If .GetCurrentAnimation <> intAnimation Then
                .SetAnimationID(intAnimation)
                Return False
            Else
                Return True
            End If
        End With
    End Function
    ''' <summary>
    ''' Moves every live bullet, retires far ones, and ray-tests the path each bullet covered this
    ''' frame.
    ''' </summary>
    Private Sub Weapon_UpdateBullets()
        Dim i As Short
        Dim bLineColl As Boolean
        Dim objCollisions As TV_COLLISIONRESULT
        Dim iNumOfColl As Integer
        Dim vBPos As TV_3DVECTOR

        For i = 1 To 200
            With Bullet(i)
                If .IsEnabled Then
                    vBPos = .GetPosition()
                    ' Bullets more than 250 world units (scaled) from the player are disabled.
                    If Math.GetDistance3D(vPos.x, vPos.y, vPos.z, vBPos.x, vBPos.y, vBPos.z) > 250 * iWorldScale Then
                        .Enable(False)
                    End If
                    If .IsEnabled Then
                        ' Bullets travel along their local X axis at 15 units per tick unit.
                        .MoveRelative(sngTick * 15, 0, 0)
                    End If
                    'Check Collision
                    PlayerDummy(Player.intCPDummy).SetCollisionEnable(False)
                    ' The segment runs from the position before the move to the position after it,
                    ' so fast bullets cannot skip thin objects. The player dummy's collision is
                    ' turned off around the test so the ray cannot hit the shooter.
                    bLineColl = Scene.AdvancedCollision(vBPos, .GetPosition, objCollisions, CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Or CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE Or CONST_TV_OBJECT_TYPE.TV_OBJECT_ACTOR, CONST_TV_TESTTYPE.TV_TESTTYPE_ACCURATETESTING, iNumOfColl)
                    PlayerDummy(Player.intCPDummy).SetCollisionEnable(True)
                    If bLineColl Then
                        Weapon_CheckHit(i, objCollisions.iEntityID, objCollisions.iGroupIndex, objCollisions.iBoneID, objCollisions.eCollidedObjectType, objCollisions.vCollisionImpact, objCollisions.vCollisionNormal)
                    End If
                End If
            End With
        Next i
    End Sub

#End Region

#Region "AI ACTOR FUNCTIONS"
    ''' <summary>
    ''' Per-frame AI pass over all actors. Distance data is refreshed every frame, while the heavier
    ''' checks run only on a timer.
    ''' </summary>
    Private Sub AI_Actor_Update()
        Dim i As Short
        For i = 0 To intNumActors - 1
            With Actor(i)
                If .bUpdateAI = True And Player.bDead = False Then
                    AI_Actor_Update_ValuesPriority(i)
                    ' The timer gains 0.05 × sngTick, so it reaches 25 after the ticks add up to
                    ' 500. Then ValuesOthers runs and the timer restarts at 0.
                    .sngAITimer = .sngAITimer + 0.05 * sngTick
                    If .sngAITimer >= 25 Then
                        AI_Actor_Update_ValuesOthers(i)
                        .sngAITimer = 0
                    End If
                    ' Actors with bInternalAIScript run only the internal script. All others run
                    ' the built-in state machine, state transitions and bullets.
                    If .bInternalAIScript = False Then
                        AI_Actor_Update_States_MAIN(i)
                        AI_Actor_Update_StateTransition(i)
                        AI_Actor_Update_Bullets(i)
                    Else
                        AI_Actor_Update_Internal_Script(i, False)
                    End If
                ElseIf Player.bDead = True And .bUpdateAI = True Then
                    ' While the player is dead, every AI-driven actor is forced each frame into
                    ' the idle state with the alert action.
                    AI_Actor_Func_ChangeState(i, ENUM_AI_Actor_State.AI_Actor_State_IDLE)
                    AI_Actor_Func_ChangeAction(i, ENUM_AI_Actor_Action.AI_Actor_Action_IDLE_Alert)

                    AI_Actor_Update_States_IDLE(i)
                End If
            End With
        Next i
    End Sub
    ''' <summary>
    ''' Caches position and rotation from the actor mesh, then sorts the 2D distance to the player
    ''' into bands scaled by iWorldScale and the actor's weapon MaxDistance.
    ''' </summary>
    Private Sub AI_Actor_Update_ValuesPriority(ByRef intActorNo As Short)
        With Actor(intActorNo)
            .vAPos = ActorMeshes(intActorNo).GetPosition
            .vARot = ActorMeshes(intActorNo).GetRotation

            .intDistance = AI_Func_Dist2DActor(intActorNo)
            ' The checks run in rising order, and each later one overwrites the result. With scale
            ' 1 and MaxDistance 10, the limits are 22, 50, 180 and 260, so a distance of 60 ends
            ' as Near. A distance of 0 or less leaves the previous band unchanged.
            If .intDistance > 0 Then
                .Params.Actor_PlyrDist = ENUM_Player_Distance.InHisFace
            End If
            If .intDistance > 2.2 * iWorldScale * .Weapon.MaxDistance Then
                .Params.Actor_PlyrDist = ENUM_Player_Distance.VeryNear
            End If
            If .intDistance > 5 * iWorldScale * .Weapon.MaxDistance Then
                .Params.Actor_PlyrDist = ENUM_Player_Distance.Near
            End If
            If .intDistance > 18 * iWorldScale * .Weapon.MaxDistance Then
                .Params.Actor_PlyrDist = ENUM_Player_Distance.Far
            End If
            If .intDistance > 26 * iWorldScale * .Weapon.MaxDistance Then
                .Params.Actor_PlyrDist = ENUM_Player_Distance.VeryFar
            End If
        End With
    End Sub
    ''' <summary>
    ''' Slower refresh of the health and ammo categories, blood texture, line of sight, FOV and the
    ''' time the player has gone unseen.
    ''' </summary>
    Private Sub AI_Actor_Update_ValuesOthers(ByRef intActorNo As Short)
        With Actor(intActorNo)

            'if actor no health return enemy actor type dead

            If .intActorHealth <= 0 Then
                .Params.Actor_Health = ENUM_Actor_Health.Dead
            End If


            ' Health cascades as well. For example, 50 gives Dying at > 0, then Weak at ≥ 30, and
            ' stays Weak because it is below 70. A value of 0 or less stays Dead.
            If .intActorHealth > 0 Then
                .Params.Actor_Health = ENUM_Actor_Health.Dying
            End If
            If .intActorHealth >= 30 Then
                .Params.Actor_Health = ENUM_Actor_Health.Weak
            End If
            If .intActorHealth >= 70 Then
                .Params.Actor_Health = ENUM_Actor_Health.Strong
            End If
            ' The blood texture is applied once, when the actor is Dying or Dead, has a blood
            ' texture set, and that group does not already use it.
            If (.Params.Actor_Health = ENUM_Actor_Health.Dying Or .Params.Actor_Health = ENUM_Actor_Health.Dead) And .BloodTexture.lTexture <> 0 And .BloodTexture.lTexture <> Actors(intActorNo).GetTexture(.BloodTexture.lGroup) Then
                Actors(intActorNo).SetTexture(.BloodTexture.lTexture, .BloodTexture.lGroup)
            End If
            ' Ammo of 0 or less maps to NoAmmo, 1 to 100 to LowOnAmmo, and above 100 to
            ' FullOnAmmo.
            If .intActorAmmo <= 0 Then
                .Params.Actor_Ammo = ENUM_Actor_Ammo.NoAmmo
            End If
            If .intActorAmmo > 0 Then
                .Params.Actor_Ammo = ENUM_Actor_Ammo.LowOnAmmo
            End If
            If .intActorAmmo > 100 Then
                .Params.Actor_Ammo = ENUM_Actor_Ammo.FullOnAmmo
            End If
            ' Line of sight is recomputed only for living actors within 180 units. It runs from
            ' slightly above the player's position to 0.8 units above the actor's position, both
            ' scaled. Otherwise bPlayerVisible keeps its last value.
            If .intDistance < 180 And .AIDoing.bDead = False Then
                .bPlayerVisible = Not (AI_Actor_Func_WallInTheWay(UpgradeSupport.TV3D65TVGlobals_definst.Vector(vPos.x, vPos.y + iWorldScale * 0.35, vPos.z), UpgradeSupport.TV3D65TVGlobals_definst.Vector(.vAPos.x, .vAPos.y + iWorldScale * 0.8, .vAPos.z), intActorNo))
            End If

            .bPlayerInFov = AI_Actor_Func_IsInFOV(intActorNo)

            ' sngNotFoundTimer resets only when the player is both in the FOV and visible.
            ' Otherwise it gains sngTick on each refresh.
            If .bPlayerInFov = True And .bPlayerVisible = True Then
                .sngNotFoundTimer = 0
            ElseIf .bPlayerInFov = False Or .bPlayerVisible = False Then
                .sngNotFoundTimer = .sngNotFoundTimer + sngTick
            End If
        End With
    End Sub
#End Region
End Module
