' Reads the player setup for a level and builds the player's weapon set. Create_PlayerWeapons
' reads data\playerweapons.xml into the Player.Weapon records and the PlayerWeapons actors,
' counting them in intNumWeapons. It also loads the HUD textures and creates a pool of 200 hidden
' bullet meshes copied from one template. Create_Player reads the level's player nodes for start
' position, angle, far plane and field of view, then grants starting weapons or restores a save.
' It then builds two collision dummies with physics bodies. Create_Player loops to intNumWeapons
' and indexes Player.Weapon, so the weapons pass has to run first.
Option Strict Off
Option Explicit On

Imports System.Math
Imports MTV3D65
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.Drawing.Icon

Partial Module MainEngine

#Region " Disposables and Pointers "

#Region " Sets Declaration "

    ''' <summary>
    ''' Set to 1 each time Create_Player runs.
    ''' </summary>
    Private sngPlayerHeight As Single

    ''' <summary>
    ''' One-shot start override: when bOtherPlayerStart is True, Create_Player uses this position
    ''' and sngOtherPlayerStartRot (in degrees) instead of the level XML, then clears the flag.
    ''' </summary>
    Dim vOtherPlayerStart As TV_3DVECTOR
    Dim bOtherPlayerStart As Boolean
    Dim sngOtherPlayerStartRot As Single
    ''' <summary>
    ''' Passed to the buoyancy setup of both player bodies, and only when bLevelHasWater is True.
    ''' </summary>
    Dim WaterPlane As TV_PLANE

#End Region
#Region " Temp Values "

    ''' <summary>
    ''' HUD icon for the no-weapon state, loaded once after the weapon loop in Create_PlayerWeapons.
    ''' </summary>
    Dim lEmptyWeaponTexture As Integer
#End Region

    ''' <summary>
    ''' Disabled, zeroed and re-initialised on every Create_Player call, so no timer state carries
    ''' into a new level.
    ''' </summary>
    Dim GameTimer As TimerType

    'Engine items declarations

#End Region

#Region " Player Engine "

    ''' <summary>
    ''' Places the player from the level XML or the one-shot override and sets up the camera
    ''' frustum, then sets health and weapons for a new or continued game. Last it builds the two
    ''' dummies and their physics bodies and starts a vehicle if the level asks for one.
    ''' </summary>
    Private Sub Create_Player()


        Dim ListPlayer As MSXML2.IXMLDOMNodeList
        Dim NodePlayer As Object
        Dim ListWeapons As MSXML2.IXMLDOMNodeList
        Dim strArm As String
        Dim F As StreamReader
        Dim i As Short
        Dim c As Object
        Dim iMatGroup As Integer
        Dim G As MSXML2.IXMLDOMNode

        ' Each player node overwrites vPos, vAngle, far plane and FOV, so with several nodes the
        ' last one's values stay; weapon grants from each node add up.
        ListPlayer = LevelLoader.selectNodes("//level/head/player")

        For Each NodePlayer In ListPlayer

            'set player
            If bOtherPlayerStart = False Then
                ' Position text goes through CConv before it is stored in the vector.
                vPos.x = CConv(NodePlayer.selectSingleNode("position/x").Text)
                vPos.y = CConv(NodePlayer.selectSingleNode("position/y").Text)
                vPos.z = CConv(NodePlayer.selectSingleNode("position/z").Text)
                ' The angle is written in degrees in the XML and stored in radians in vAngle.x; y
                ' and z are zeroed just after.
                vAngle.x = Math.Deg2Rad(CConv(NodePlayer.selectSingleNode("angle").Text))
            Else
                vPos = vOtherPlayerStart
                ' Clearing the flag here makes the override apply to a single spawn; the next call
                ' reads the XML again.
                bOtherPlayerStart = False
                vAngle.x = Math.Deg2Rad(sngOtherPlayerStartRot)
            End If

            vAngle.y = 0
            vAngle.z = 0
            'player's preparation
            Player.sngFarPlane = NodePlayer.selectSingleNode("farplane").Text
            ' FOV is not its own element but the fov attribute of the farplane element.
            Player.sngFOV = NodePlayer.selectSingleNode("farplane").Attributes.getNamedItem("fov").Text
            Scene.SetViewFrustum(Player.sngFOV, Player.sngFarPlane)

            Player.bDead = False
            'Prepare Weapons
            ListWeapons = NodePlayer.selectNodes("weapons/weapon")

            ' Starting weapons come from the level only on a fresh new game; a continued game
            ' takes them from the save below.
            If EngineSettings.bNewGame = True And EngineSettings.bContinueGame = False Then


                ' -1 means no weapon is selected until a weapon marked default calls
                ' Weapon_Change.
                Player.iSelWeapon = -1
                c = 0

                For Each G In ListWeapons


                    ' Weapon_GetWeapon turns the weapon name in the node text into an index into
                    ' Player.Weapon, and it is called again for each field.
                    Player.Weapon(Weapon_GetWeapon(G.text)).bHasIt = True
                    Player.Weapon(Weapon_GetWeapon(G.text)).CurrentAmmo = G.attributes.getNamedItem("ammo").text

                    ' Caps starting ammo at the weapon's maximum: ammo="250" with MaxAmmo 200
                    ' stores 200.
                    If Player.Weapon(Weapon_GetWeapon(G.text)).CurrentAmmo > Player.Weapon(Weapon_GetWeapon(G.text)).MaxAmmo Then Player.Weapon(Weapon_GetWeapon(G.text)).CurrentAmmo = Player.Weapon(Weapon_GetWeapon(G.text)).MaxAmmo


                    ' A weapon whose default attribute is "1" is switched to once its ammo is set.
                    If G.attributes.getNamedItem("default").text = "1" Then Weapon_Change(G.text)

                    c += 1


                Next

            End If


        Next

        sngPlayerHeight = 1
        bEngineModePlayer = True : bEngineModeInVehicle = False
        ' Health and armor are reset only for a new game; otherwise they carry over from the run
        ' in play.
        If EngineSettings.bNewGame = True Then Player.iHealth = 100 : Player.iArmor = 100

        ' The save is read line by line in fixed order: two lines read and discarded, health,
        ' selected weapon, then an owned flag and an ammo count for each of intNumWeapons weapons.
        ' The file has to match that count.
        If EngineSettings.bContinueGame = True Then

            F = New StreamReader(Application.StartupPath & "\data\data.dat")

            strArm = F.ReadLine
            strArm = F.ReadLine
            Player.iHealth = F.ReadLine
            Player.iSelWeapon = F.ReadLine
            For i = 0 To intNumWeapons - 1
                Player.Weapon(i).bHasIt = F.ReadLine
                Player.Weapon(i).CurrentAmmo = CInt(F.ReadLine)
            Next i
            F.Close()
            ' The save is read once; later levels and deaths go on from the game in play.
            EngineSettings.bContinueGame = False

        End If

        ' Heights scale with iWorldScale: at scale 1, crouch is 0.32 and stand is 0.64.
        Player.sngHeightCrouch = 0.32 * iWorldScale
        Player.sngHeightStand = 0.64 * iWorldScale
        Player.bTorch = False
        Player.sngSpeed = 1.4 * sngSpeedUp
        Player.sngMass = 60
        Player.bPlayerShooting = False
        Player.bPlayerDrawing = False
        Player.bPlayerReloading = False
        Player.bPlayerIdle = True
        Player.bHitDisplay = False
        Player.bShaking = False
        Player.iShakeForce = 0
        Player.iShakeInternal = 0
        GameTimer.bEnabled = False
        GameTimer.iShowTimer = 0
        GameTimer.sngTimer = 0
        GameTimer.Initialize()
        GUI_Clear()

        ' Index 1 is the taller of the two dummies built below.
        Player.intCPDummy = 1
        ' Dummy 1 is a sphere of radius 0.35 × iWorldScale stretched by 2 on Y. Dummy 2 uses 1.1
        ' on Y, so dummy 1 stands taller with the same footprint.
        PlayerDummy(1) = Scene.CreateMeshBuilder
        If bPlayerModel = False Then
            PlayerDummy(1).CreateSphere(CConv(0.35) * iWorldScale, CConv(12), CConv(12))
            PlayerDummy(1).SetScale(CConv(0.8), CConv(2), CConv(0.8))
        Else
            PlayerDummy(1).LoadXFile("models\player1.x")
            PlayerDummy(1).SetScale(0.03, 0.04, 0.03)
        End If

        PlayerDummy(1).SetPosition(vPos.x, vPos.y, vPos.z)
        PlayerDummy(1).SetTag("playerdummy")
        PlayerDummy(1).SetCullMode(CONST_TV_CULLING.TV_BACK_CULL)
        PlayerDummy(1).SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
        PlayerDummy(1).SetBlendingMode(CONST_TV_BLENDINGMODE.TV_BLEND_ALPHA)
        ' The half-alpha green colour is set and then the Invisible material is applied over it.
        PlayerDummy(1).SetColor(TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1 / 2))
        PlayerDummy(1).SetMaterial(TV3D65TVGlobals_definst.GetMat("Invisible"))
        PlayerDummy(1).SetAlphaTest(True)
        PlayerDummy(1).Enable(True)
        PlayerDummy(1).SetCollisionEnable(True)
        lPlayerEntityID(1) = PlayerDummy(1).GetEntityIndex()

        ' A 60-unit mass body is wrapped around the dummy mesh, and its handle is kept in
        ' lPhyPlayer(1) for later physics calls.
        lPhyPlayer(1) = Physics.CreateMeshBody(Player.sngMass, PlayerDummy(1), CType(4, CONST_TV_PHYSICSBODY_BOUNDING), True)

        ' Both bodies share the player material group, looked up once by name and reused for dummy
        ' 2.
        iMatGroup = Physics.GetMaterialGroupByName("player")
        ' The up joint holds the body's up axis to world Y, so the capsule-like dummy does not tip
        ' over.
        Physics.CreateUpJoint(lPhyPlayer(1), TV3D65TVGlobals_definst.Vector(0, 1, 0))
        Physics.SetBodyMaterialGroup(lPhyPlayer(1), iMatGroup)

        ' Built the same way as dummy 1 but shorter and with no colour call; the mesh-file scales
        ' also differ.
        PlayerDummy(2) = Scene.CreateMeshBuilder
        If bPlayerModel = False Then
            PlayerDummy(2).CreateSphere(CConv(0.35) * iWorldScale, CConv(12), CConv(12))
            PlayerDummy(2).SetScale(CConv(0.8), CConv(1.1), CConv(0.8))
        Else
            PlayerDummy(2).LoadXFile("models\player1.x")
            PlayerDummy(2).SetScale(0.02, 0.015, 0.02)
        End If

        PlayerDummy(2).SetPosition(vPos.x, vPos.y, vPos.z)
        PlayerDummy(2).SetTag("playerdummy")
        PlayerDummy(2).SetCullMode(CONST_TV_CULLING.TV_BACK_CULL)
        PlayerDummy(2).SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
        PlayerDummy(2).SetBlendingMode(CONST_TV_BLENDINGMODE.TV_BLEND_ALPHA)
        PlayerDummy(2).SetMaterial(TV3D65TVGlobals_definst.GetMat("Invisible"))
        PlayerDummy(2).SetAlphaTest(True)
        PlayerDummy(2).Enable(True)
        PlayerDummy(2).SetCollisionEnable(True)
        lPlayerEntityID(2) = PlayerDummy(2).GetEntityIndex()

        lPhyPlayer(2) = Physics.CreateMeshBody(Player.sngMass, PlayerDummy(2), CType(4, CONST_TV_PHYSICSBODY_BOUNDING), True)
        Physics.CreateUpJoint(lPhyPlayer(2), TV3D65TVGlobals_definst.Vector(0, 1, 0))
        Physics.SetBodyMaterialGroup(lPhyPlayer(2), iMatGroup)

        If bLevelHasWater = True Then
            ' Both bodies float on WaterPlane with the same buoyancy settings, only in levels
            ' flagged as having water.
            Physics.SetBodyBuoyancy(lPhyPlayer(1), True, 0.0035, 0.5, 0.5, WaterPlane)
            Physics.SetBodyBuoyancy(lPhyPlayer(2), True, 0.0035, 0.5, 0.5, WaterPlane)
        End If

        ' Runs after both bodies exist and after player mode is set on, so a level can start the
        ' player in a vehicle.
        If intStartVehicle > -1 Then Vehicle_ChangeTo(intStartVehicle)

        ' The camera frustum gets the same FOV and far plane with a near plane of 0.01.
        Scene.GetCamera.SetViewFrustum(Player.sngFOV, Player.sngFarPlane, 0.01)

        Physics.EnableDebugInfo(lPhyPlayer(1), True)
        Physics.EnableDebugInfo(lPhyPlayer(2), True)

    End Sub

    ''' <summary>
    ''' Reads every weapon node into one Player.Weapon slot and one actor, with intNumWeapons as the
    ''' running index. Damage is scaled by difficulty, and the HUD textures and the bullet pool are
    ''' loaded after the loop.
    ''' </summary>
    Private Sub Create_PlayerWeapons()
        Dim strAux As String
        Dim bHalfScale As Boolean
        Dim lBlueTex As Integer, lHealthTex As Integer, lArmorTex As Integer, lCrossTex As Integer
        Dim i As Short


        Dim xmlDoc As New MSXML2.DOMDocument

        xmlDoc.async = False
        ' With async off, load returns only after parsing ends, so selectNodes below sees the
        ' whole file.
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\playerweapons.xml")

        Dim ListWeapons As MSXML2.IXMLDOMNodeList
        Dim NodeWeapon As MSXML2.IXMLDOMNode

        ListWeapons = xmlDoc.selectNodes("//weapons/weapon")

        ' Reset and used as the slot index in the loop; it ends equal to the number of weapon
        ' nodes.
        intNumWeapons = 0
        ' With no weapon nodes nothing else here runs, including the HUD textures and the bullet
        ' pool.
        If ListWeapons.length > 0 Then

            ReDim PlayerWeapons(ListWeapons.length - 1)
            ' ReDim without Preserve clears the records, so it is done only for a new game. A
            ' continued game keeps ownership and ammo while damage, assets and animations are
            ' reloaded below.
            If EngineSettings.bNewGame = True Then ReDim Player.Weapon(ListWeapons.length - 1)

            For Each NodeWeapon In ListWeapons

                With Player.Weapon(intNumWeapons)
                    If EngineSettings.bNewGame = True Then
                        .name = NodeWeapon.selectSingleNode("name").text
                        .ShortName = NodeWeapon.selectSingleNode("shortname").text
                        .MaxAmmo = NodeWeapon.selectSingleNode("maxammo").text
                        .ReloadAfter = NodeWeapon.selectSingleNode("reloadafter").text
                        .BarCounter = 0
                        .MuzzGroup = NodeWeapon.selectSingleNode("muzzgroup").text
                    End If
                    ' Damage is rebuilt from the raw XML value each time, so repeated calls never
                    ' compound. With normalshot 10, Easy gives 20, Medium 12 and Hard 9; other
                    ' hardness values leave the fields as they were.
                    Select Case EngineSettings.GameHardness
                        Case ENUM_AI_Hardness.AI_Hardness_Easy
                            .NormalShot = CShort(NodeWeapon.selectSingleNode("normalshot").text) * 2
                            .HeadShot = CShort(NodeWeapon.selectSingleNode("headshot").text) * 2

                        Case ENUM_AI_Hardness.AI_Hardness_Medium
                            .NormalShot = CShort(NodeWeapon.selectSingleNode("normalshot").text) * 1.2
                            .HeadShot = CShort(NodeWeapon.selectSingleNode("headshot").text) * 1.2

                        Case ENUM_AI_Hardness.AI_Hardness_Hard
                            .NormalShot = CShort(NodeWeapon.selectSingleNode("normalshot").text) * 0.9
                            .HeadShot = CShort(NodeWeapon.selectSingleNode("headshot").text) * 0.9
                            ' Nothing compares as zero here, so a Hard damage that comes out 0 is
                            ' raised to 1.
                            If .NormalShot = Nothing Then .NormalShot = 1

                    End Select

                    ' On a new game every weapon starts unowned but full, so a later grant only
                    ' has to set bHasIt and its starting ammo.
                    If EngineSettings.bNewGame = True Then
                        .bHasIt = False
                        .CurrentAmmo = .MaxAmmo
                    End If
                End With 'Player.Weapon(intNumWeapons)

                PlayerWeapons(intNumWeapons) = Scene.CreateActor
                With PlayerWeapons(intNumWeapons)

                    ' Non-empty scope text names the scope overlay image. The texture mode is
                    ' switched for that one load and set back afterwards, and the fov attribute
                    ' gives the zoomed view angle.
                    strAux = NodeWeapon.selectSingleNode("scope").text
                    If strAux <> "" Then
                        Player.Weapon(intNumWeapons).bScoped = True
                        Textures.SetTextureMode(CType(1, CONST_TV_TEXTUREMODE))
                        Player.Weapon(intNumWeapons).lScopeTex = Textures.LoadTexture("models\weapons\" & Player.Weapon(intNumWeapons).ShortName & "\" & strAux, Player.Weapon(intNumWeapons).ShortName & "_scope", , , CType(-327764, CONST_TV_COLORKEY))
                        Textures.SetTextureMode(CType(2, CONST_TV_TEXTUREMODE))
                        Player.Weapon(intNumWeapons).iScopeFOV = NodeWeapon.selectSingleNode("scope").attributes.getNamedItem("fov").text
                    End If

                    ' The flare texture is stored under ShortName_flare so GetTex can find it by
                    ' name for the muzzle group.
                    Textures.LoadTexture("models\weapons\" & Player.Weapon(intNumWeapons).ShortName & "\gunflare.bmp", Player.Weapon(intNumWeapons).ShortName & "_flare", , , CONST_TV_COLORKEY.TV_COLORKEY_BLUE)
                    .SetAlphaTest(True,, True)
                    .SetActorMode(CType(3, CONST_TV_ACTORMODE))
                    .LoadTVA("models\weapons\" & Player.Weapon(intNumWeapons).ShortName & "\v_" & Player.Weapon(intNumWeapons).ShortName & ".tva")
                    .SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                    If bHalfScale = True Then
                        .SetScale(0.0178 * iWorldScale, 0.0178 * iWorldScale, 0.0178 * iWorldScale)
                    Else
                        ' The negative Z factor mirrors the model, which reverses its triangle
                        ' winding; front culling is set just after.
                        .SetScale(0.0278 * iWorldScale, 0.0278 * iWorldScale, -0.0278 * iWorldScale)
                    End If
                    .SetCullMode(CONST_TV_CULLING.TV_FRONT_CULL)
                    .SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04"))
                    ' When MuzzGroup is -1 the weapon has no muzzle group and gets no flare.
                    ' Otherwise the group gets the flare texture and is then hidden until a shot
                    ' shows it.
                    If Player.Weapon(intNumWeapons).MuzzGroup > -1 Then .SetTexture(TV3D65TVGlobals_definst.GetTex(Player.Weapon(intNumWeapons).ShortName & "_flare"), Player.Weapon(intNumWeapons).MuzzGroup)
                    ' Actors stay disabled and parked at vOutPosition until the weapon is drawn.
                    .Enable(False)
                    .SetPosition(vOutPosition.x, vOutPosition.y, vOutPosition.z)
                    .SetAnimationLoop(False)
                    .SetName("weapon")
                    .SetCollisionEnable(False)

                    'Disable gunflare
                    If Player.Weapon(intNumWeapons).MuzzGroup > -1 Then .SetGroupEnable(Player.Weapon(intNumWeapons).MuzzGroup, False)

                End With 'PlayerWeapons(intNumWeapons)

                With Player.Weapon(intNumWeapons)
                    ' Animation IDs are looked up by name in the TVA just loaded, so LoadTVA has
                    ' to come before these calls; each speed comes from that element's speed
                    ' attribute.
                    .DrawAnim = PlayerWeapons(intNumWeapons).GetAnimationIDByName(NodeWeapon.selectSingleNode("drawanim").text)
                    .ShootAnim = PlayerWeapons(intNumWeapons).GetAnimationIDByName(NodeWeapon.selectSingleNode("shootanim").text)
                    .ReloadAnim = PlayerWeapons(intNumWeapons).GetAnimationIDByName(NodeWeapon.selectSingleNode("reloadanim").text)
                    .IdleAnim = PlayerWeapons(intNumWeapons).GetAnimationIDByName(NodeWeapon.selectSingleNode("idleanim").text)
                    .EmptyAnim = PlayerWeapons(intNumWeapons).GetAnimationIDByName(NodeWeapon.selectSingleNode("emptyanim").text)
                    .DrawAnimSpeed = NodeWeapon.selectSingleNode("drawanim").attributes.getNamedItem("speed").text
                    .ShootAnimSpeed = NodeWeapon.selectSingleNode("shootanim").attributes.getNamedItem("speed").text
                    .ReloadAnimSpeed = NodeWeapon.selectSingleNode("reloadanim").attributes.getNamedItem("speed").text
                    .IdleAnimSpeed = NodeWeapon.selectSingleNode("idleanim").attributes.getNamedItem("speed").text
                    .EmptyAnimSpeed = NodeWeapon.selectSingleNode("emptyanim").attributes.getNamedItem("speed").text

                    ' The HUD icon path and texture name both come from ShortName.
                    .lWeaponTexture = Textures.LoadTexture("textures\hud\hud_weapon_" & Player.Weapon(intNumWeapons).ShortName & ".bmp", "hud_" & Player.Weapon(intNumWeapons).ShortName, , , CONST_TV_COLORKEY.TV_COLORKEY_BLUE, True) 'Load Weapon's texture
                    .sShoot = Sound_Create(NodeWeapon.selectSingleNode("sshoot").text)
                    .sReload = Sound_Create(NodeWeapon.selectSingleNode("sreload").text)

                End With

                ' Advanced after all three blocks so each one writes the same slot.
                intNumWeapons += 1

            Next 'For Each NodeWeapon
            ' HUD textures are loaded once after the loop and registered under fixed names; the
            ' crosshair is loaded at 24×24 with black as its colour key.
            lEmptyWeaponTexture = Textures.LoadTexture("textures\hud\hud_weapon_no.bmp", "noweap", , , CONST_TV_COLORKEY.TV_COLORKEY_BLUE, True) 'Load Weapon's texture

            lHealthTex = Textures.LoadTexture("textures\hud\hud_health.bmp", "health", , , CONST_TV_COLORKEY.TV_COLORKEY_BLUE, True)
            lArmorTex = Textures.LoadTexture("textures\hud\hud_armor.bmp", "armor", , , CONST_TV_COLORKEY.TV_COLORKEY_BLUE, True)
            lCrossTex = Textures.LoadTexture("textures\hud\hud_cross.bmp", "cross", 24, 24, CONST_TV_COLORKEY.TV_COLORKEY_BLACK, True)
            lBlueTex = Textures.LoadTexture("textures\object\blue.png", "tblue", , , CONST_TV_COLORKEY.TV_COLORKEY_BLUE)

            ' Bullet(0) is the template, with tag 9999; it stays disabled and is copied below.
            Bullet(0) = Scene.CreateMeshBuilder()

            With Bullet(0)
                .LoadXFile("models\misc\bullet.x")
                .Enable(False)
                .SetPosition(vOutPosition.x, vOutPosition.y, vOutPosition.z)
                .SetScale(0.0015 * iWorldScale * 1, 0.0015 * iWorldScale * 1, 0.0015 * iWorldScale * 1)
                .SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                .SetMaterial(TV3D65TVGlobals_definst.GetMat("Bullet"))
                .SetTag("9999")
                .SetCollisionEnable(False)
            End With

            ' Fills Bullet(1) to Bullet(200), so the array has to reach index 200.
            For i = 1 To 200 '200 bullet

                ' Each copy is set on its own to disabled, tag -111, parked at vOutPosition and no
                ' collision.
                Bullet(i) = Bullet(0).Duplicate
                Bullet(i).Enable(False)
                Bullet(i).SetTag("-111")
                Bullet(i).SetPosition(vOutPosition.x, vOutPosition.y, vOutPosition.z)
                Bullet(i).SetCollisionEnable(False)

            Next

        End If

    End Sub

#End Region

End Module
