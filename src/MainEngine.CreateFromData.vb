' Builds game data from XML files in the application's data folder and from fixed asset paths,
' filling the module-level arrays and counters and configuring the physics, material, texture and
' sound objects. Each Create_ procedure opens its own MSXML document with async off, selects
' elements by XPath and copies element text or attribute text into fields, relying on implicit
' string conversion for numbers and flags. Create_ActorWeapons needs the Actor array, intNumActors
' and the named materials it looks up with GetMat to exist before it runs. Create_Physics reads
' cGravity when it is called, so gravity has to be assigned first.
Imports MTV3D65
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.VisualBasic.Strings

Partial Module MainEngine
#Region "Globals"

#Region "Private Members"
    'World / Physics
    Dim cGravity As Single

    'World

    'AI / Actors / Vehicles / Physics 

    'AI / Actors / Vehicles / Physics 
    Dim AIPresets() As AIPType
    ''' <summary>
    ''' Sized to the number of vehiclepreset elements by Create_VehiclePresets; intNumVPTypes holds
    ''' how many entries were filled.
    ''' </summary>
    Dim VehiclePresets() As VPType

    'Textures
    Dim lDummyTex As Integer
    ''' <summary>
    ''' Texture handle returned by Textures.LoadTexture in Create_Textures.
    ''' </summary>
    Dim lBloodTex As Integer
    ''' <summary>
    ''' Font handles returned by ScreenText.TextureFont_Create in Create_Textures; the small variant
    ''' differs only in point size, 8 instead of 9.
    ''' </summary>
    Dim lFontVerdana As Integer
    Dim lFontVerdanaSmall As Integer
    Dim lFontLucida As Integer

    'General
    Dim LastLogicCounterTimer As DateTime

    'Other
    'Factories
#End Region


#End Region

#Region "Create Procedures"

#Region "ActorWeapons"
    ''' <summary>
    ''' Fills the ActorWeapon catalogue from actorweapons.xml, then gives each AI-updated actor its
    ''' matching weapon, a weapon actor model and a pool of bullet meshes.
    ''' </summary>
    Private Sub Create_ActorWeapons()
        Dim xmlDoc As New MSXML2.DOMDocument
        xmlDoc.async = False
        ' With async off, load returns only once the document is parsed, so selectNodes below sees
        ' the whole file.
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\actorweapons.xml")
        Dim xmlNode As MSXML2.IXMLDOMNode
        Dim xmlNodeList As MSXML2.IXMLDOMNodeList
        xmlNodeList = xmlDoc.selectNodes("//aweapons/aweapon")
        Dim i As Short
        Dim j As Object
        Dim k As Short = 0
        Dim bFound As Boolean
        ReDim ActorWeapon(0 To xmlNodeList.length - 1)

        For Each xmlNode In xmlNodeList
            ' k advances once per aweapon element, so catalogue entries keep the document order
            ' and k ends equal to the number of weapons.
            With ActorWeapon(k)
                .name = xmlNode.selectSingleNode("name").Text
                .ShortName = xmlNode.selectSingleNode("shortname").Text
                .MaxAmmo = xmlNode.selectSingleNode("maxammo").Text
                .ReloadAfter = xmlNode.selectSingleNode("reloadafter").Text
                .MaxDistance = xmlNode.selectSingleNode("maxdistance").Text
                .BarCounter = 0
                'Key Points
                Select Case (EngineSettings.GameHardness)
                    Case ENUM_AI_Hardness.AI_Hardness_Easy 'Easy
                        ' Damage is scaled by difficulty; if the field holds whole numbers, a
                        ' normalshot of 2 on Easy gives 0.4, which rounds to 0 and is lifted to 1
                        ' by the next line. HeadShot gets no such floor, and an unlisted hardness
                        ' leaves both values untouched.
                        .NormalShot = CShort(xmlNode.selectSingleNode("normalshot").Text) * 0.2
                        .HeadShot = CShort(xmlNode.selectSingleNode("headshot").Text) * 0.2
                        If .NormalShot = 0 Then .NormalShot = 1
                    Case ENUM_AI_Hardness.AI_Hardness_Medium 'Medium
                        .NormalShot = CShort(xmlNode.selectSingleNode("normalshot").Text) * 0.7
                        .HeadShot = CShort(xmlNode.selectSingleNode("headshot").Text) * 0.7
                        If .NormalShot = 0 Then .NormalShot = 1
                    Case ENUM_AI_Hardness.AI_Hardness_Hard 'Hard
                        .NormalShot = CShort(xmlNode.selectSingleNode("normalshot").Text) * 1.2
                        .HeadShot = CShort(xmlNode.selectSingleNode("headshot").Text) * 1.2
                        If .NormalShot = 0 Then .NormalShot = 1
                End Select

                'Anims
                .DrawAnimName = xmlNode.selectSingleNode("drawanim").Text
                .ShootAnimName = xmlNode.selectSingleNode("shootanim").Text
                .ReloadAnimName = xmlNode.selectSingleNode("reloadanim").Text
                .IdleAnimName = xmlNode.selectSingleNode("idleanim").Text
                .EmptyAnimName = xmlNode.selectSingleNode("emptyanim").Text
                .AimAnimName = xmlNode.selectSingleNode("aimanim").Text
                .WalkAnimName = xmlNode.selectSingleNode("walkanim").Text
                'Anims Speed    
                .DrawAnimSpeed = xmlNode.selectSingleNode("drawanim").Attributes.getNamedItem("speed").Text
                .ShootAnimSpeed = xmlNode.selectSingleNode("shootanim").Attributes.getNamedItem("speed").Text
                .ReloadAnimSpeed = xmlNode.selectSingleNode("reloadanim").Attributes.getNamedItem("speed").Text
                .IdleAnimSpeed = xmlNode.selectSingleNode("idleanim").Attributes.getNamedItem("speed").Text
                .EmptyAnimSpeed = xmlNode.selectSingleNode("emptyanim").Attributes.getNamedItem("speed").Text
                .AimAnimSpeed = xmlNode.selectSingleNode("aimanim").Attributes.getNamedItem("speed").Text
                .WalkAnimSpeed = xmlNode.selectSingleNode("walkanim").Attributes.getNamedItem("speed").Text
                'Anims Y-Offset    
                .DrawAnimY = xmlNode.selectSingleNode("drawanim").Attributes.getNamedItem("yoffset").Text
                .ShootAnimY = xmlNode.selectSingleNode("shootanim").Attributes.getNamedItem("yoffset").Text
                .ReloadAnimY = xmlNode.selectSingleNode("reloadanim").Attributes.getNamedItem("yoffset").Text
                .IdleAnimY = xmlNode.selectSingleNode("idleanim").Attributes.getNamedItem("yoffset").Text
                .EmptyAnimY = xmlNode.selectSingleNode("emptyanim").Attributes.getNamedItem("yoffset").Text
                .AimAnimY = xmlNode.selectSingleNode("aimanim").Attributes.getNamedItem("yoffset").Text
                .WalkAnimY = xmlNode.selectSingleNode("walkanim").Attributes.getNamedItem("yoffset").Text
                'Sounds
                .sShoot = Sound_Create(xmlNode.selectSingleNode("sshoot").Text, 5, 1000, False, False, 128, False)
                .sReload = Sound_Create(xmlNode.selectSingleNode("sreload").Text, 5, 1000, False, False, 128, False)
                'Position
                .Offset.x = CConv(xmlNode.selectSingleNode("position/offsetx").Text)
                .Offset.y = CConv(xmlNode.selectSingleNode("position/offsety").Text)
                .Offset.z = CConv(xmlNode.selectSingleNode("position/offsetz").Text)
                ' Rotations pass through Math.Deg2Rad, so the file holds angles in degrees; for
                ' example, 180 becomes π.
                .Rotation.x = Math.Deg2Rad(CConv(xmlNode.selectSingleNode("position/rotationx").Text))
                .Rotation.y = Math.Deg2Rad(CConv(xmlNode.selectSingleNode("position/rotationy").Text))
                .Rotation.z = Math.Deg2Rad(CConv(xmlNode.selectSingleNode("position/rotationz").Text))
                .WScale.x = CConv(xmlNode.selectSingleNode("position/scalex").Text)
                .WScale.y = CConv(xmlNode.selectSingleNode("position/scaley").Text)
                .WScale.z = CConv(xmlNode.selectSingleNode("position/scalez").Text)
            End With
            k += 1
        Next
        'Create actor weapon meshes and texture
        ReDim ActorWeapons(0 To intNumActors)
        ' Only actors with bUpdateAI set are matched to a weapon and given meshes; all others are
        ' left untouched.
        For i = 0 To intNumActors - 1
            If Actor(i).bUpdateAI Then
                'Update Actor Weapon
                bFound = False
                ' Linear search by name with no early exit. If two catalogue entries share a name,
                ' the later one is the one assigned. With no match, Actor(i).Weapon keeps whatever
                ' it held before.
                For j = 0 To k - 1
                    If ActorWeapon(j).name = Actor(i).szAWeapon Then
                        bFound = True
                        Actor(i).Weapon = ActorWeapon(j)
                        Actor(i).Weapon.bHasIt = True
                    End If
                Next j
                'Create weapon meshes
                If Actor(i).szAWeapon.Length >= 5 Then
                    If Actor(i).szAWeapon.Substring(0, 5) = "empty" Then GoTo eks
                End If
                ActorWeapons(i) = Scene.CreateActor
                With ActorWeapons(i)
                    ' The model path comes from the matched weapon's ShortName, for example
                    ' "models\weapons\actor\p_" plus the ShortName plus ".tva".
                    .LoadTVA("models\weapons\actor\p_" & Actor(i).Weapon.ShortName & ".tva")
                    .SetScale(Actor(i).Weapon.WScale.x, Actor(i).Weapon.WScale.y, Actor(i).Weapon.WScale.z)
                    .SetCullMode(CType(1, CONST_TV_CULLING))
                    .SetMaterial(UpgradeSupport.TV3D65TVGlobals_definst.GetMat("Material04"))
                    .Update()
                    .SetCollisionEnable(False)
                    .ComputeNormals()
                End With
                'Weapon Bullet
                With Scene
                    ' Bullet(0) acts as a template: it is hidden, has collision off and carries
                    ' tag "99999", and the copies below are made from it.
                    Actor(i).Bullet(0) = .CreateMeshBuilder()
                    With Actor(i).Bullet(0)
                        .LoadXFile("models\misc\bullet.x")
                        .Enable(False)
                        ' Scale follows iWorldScale; an iWorldScale of 10 gives 0.1 on each axis.
                        .SetScale(0.01 * iWorldScale, 0.01 * iWorldScale, 0.01 * iWorldScale)
                        .SetPosition(vOutPosition.x, vOutPosition.y, vOutPosition.z)
                        .SetCollisionEnable(False)
                        .SetLightingMode(CType(2, CONST_TV_LIGHTINGMODE))
                        .SetMaterial(UpgradeSupport.TV3D65TVGlobals_definst.GetMat("Bullet"))
                        .SetTag("99999")
                    End With
                    'Duplicate Bullet
                    For j = 1 To 200
                        Actor(i).Bullet(j) = Actor(i).Bullet(0).Duplicate
                        Actor(i).Bullet(j).SetTag("-14")
                        Actor(i).Bullet(j).SetCollisionEnable(False)
                    Next j
                End With
            End If
' The label sits just before Next, so the GoTo jumps to the next actor rather than leaving the
' procedure.
eks:
        Next i
    End Sub
#End Region

#Region "PhysicsMaterials"
    ''' <summary>
    ''' Registers one physics material group per physicsmaterial element, named by its name
    ''' attribute, then sets up interactions.
    ''' </summary>
    Private Sub Create_PhysicsMaterials()
        Dim i As Integer
        Dim xmlDoc As New MSXML2.DOMDocument
        xmlDoc.async = False
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\physicsmaterials.xml")
        Dim xmlNode As MSXML2.IXMLDOMNode
        Dim xmlNodeList As MSXML2.IXMLDOMNodeList
        xmlNodeList = xmlDoc.selectNodes("//physics/physicsmaterials/physicsmaterial")
        Dim sStr As String
        Dim tbuff As String = ""
        For Each xmlNode In xmlNodeList
            sStr = xmlNode.Attributes.getNamedItem("name").Text
            i = Physics.CreateMaterialGroup(sStr)
            tbuff = tbuff & sStr & vbTab & i & vbNewLine
        Next
        ' Interaction events are switched on for the default group paired with itself before the
        ' per-material interaction setup runs.
        Physics.SetMaterialInteractionEvents(Physics.GetDefaultMaterialGroup(), Physics.GetDefaultMaterialGroup(), True, True)
        ' Called last, once every group from the file has been created.
        Create_PhysicsMaterialsInteraction()
    End Sub
#End Region

#Region "Textures"
    ''' <summary>
    ''' Creates the HUD fonts and loads the fixed textures. These paths are relative, unlike the XML
    ''' loads, which are anchored to the application directory.
    ''' </summary>
    Private Sub Create_Textures()
        'Create Font
        lFontVerdana = ScreenText.TextureFont_Create("Verdana", "Verdana", 9, True, False, False, False)
        lFontVerdanaSmall = ScreenText.TextureFont_Create("Verdana", "Verdana", 8, True, False, False, False)
        lFontLucida = ScreenText.TextureFont_Create("Lucida Blackletter", "Lucida", 22, False, False, False, False)
        'Create dummy texture
        lDummyTex = Textures.LoadTexture("textures\effects\sunlight.jpg")
        lTmpDieTex = Textures.LoadTexture("textures\hud\dead.png")
        lBloodTex = Textures.LoadTexture("textures\hud\bloodframe.png")
        ' lDieTex starts with the same handle as lTmpDieTex.
        lDieTex = lTmpDieTex
    End Sub
#End Region

#Region "LightMaterials"
    ''' <summary>
    ''' Creates one named material per lightmaterial element, then sets its colour channels, opacity
    ''' and power from child elements.
    ''' </summary>
    Private Sub Create_LightMaterials()
        Dim xmlDoc As New MSXML2.DOMDocument
        xmlDoc.async = False
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\lightmaterials.xml")

        Dim xmlNode As MSXML2.IXMLDOMNode
        Dim xmlNodeList As MSXML2.IXMLDOMNodeList
        xmlNodeList = xmlDoc.selectNodes("//lightmaterials/lightmaterial")

        Dim szName As String
        For Each xmlNode In xmlNodeList
            szName = xmlNode.attributes.getNamedItem("name").Text
            ' Each setter below fetches the material again by name with GetMat, so the name must
            ' be registered here first.
            Materials.CreateMaterial(szName)
            'Emissive
            Materials.SetEmissive(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(szName), CConv(xmlNode.selectSingleNode("emissive/r").Text), CConv(xmlNode.selectSingleNode("emissive/g").Text), CConv(xmlNode.selectSingleNode("emissive/b").Text), CConv(xmlNode.selectSingleNode("emissive/a").Text))
            'Diffuse
            Materials.SetDiffuse(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(szName), CConv(xmlNode.selectSingleNode("diffuse/r").Text), CConv(xmlNode.selectSingleNode("diffuse/g").Text), CConv(xmlNode.selectSingleNode("diffuse/b").Text), CConv(xmlNode.selectSingleNode("diffuse/a").Text))
            'Ambient
            Materials.SetAmbient(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(szName), CConv(xmlNode.selectSingleNode("ambient/r").Text), CConv(xmlNode.selectSingleNode("ambient/g").Text), CConv(xmlNode.selectSingleNode("ambient/b").Text), CConv(xmlNode.selectSingleNode("ambient/a").Text))
            'Opacity
            Materials.SetOpacity(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(szName), CConv(xmlNode.selectSingleNode("opacity").Text))
            'Power
            Materials.SetPower(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(szName), CConv(xmlNode.selectSingleNode("power").Text))
            'Specular
            Materials.SetSpecular(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(szName), CConv(xmlNode.selectSingleNode("specular/r").Text), CConv(xmlNode.selectSingleNode("specular/g").Text), CConv(xmlNode.selectSingleNode("specular/b").Text), CConv(xmlNode.selectSingleNode("specular/a").Text))
            Debug.Print("Loaded: " & xmlNode.attributes.getNamedItem("name").Text)
        Next

    End Sub
#End Region

#Region "AIPresets"
    ''' <summary>
    ''' Loads AI presets from aipresets.xml, storing each preset's name and, when sound is enabled,
    ''' its six positioned alert sounds.
    ''' </summary>
    Private Sub Create_AIPresets()
        Dim xmlDoc As New MSXML2.DOMDocument
        xmlDoc.async = False
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\aipresets.xml")

        Dim xmlNode As MSXML2.IXMLDOMNode
        Dim xmlNodeList As MSXML2.IXMLDOMNodeList
        xmlNodeList = xmlDoc.selectNodes("//aipresets/aipreset")
        ' With no aipreset elements, the array is not resized and the loop body never runs,
        ' leaving intNumAIPTypes at 0.
        If xmlNodeList.length > 0 Then ReDim AIPresets(0 To xmlNodeList.length - 1)
        intNumAIPTypes = 0
        Dim i As Short
        For Each xmlNode In xmlNodeList
            With AIPresets(intNumAIPTypes)
                .szName = xmlNode.attributes.getNamedItem("name").Text
                ' Only alertsound1 is tested. If it is empty, no alert sounds are loaded for the
                ' preset; if it is not, all six alertsound elements must be present along with
                ' their min, max, loop, ox, oy and oz attributes.
                If xmlNode.selectSingleNode("alertsound1").Text = "" Then
                Else
                    If EngineSettings.bSoundEnable Then
                        ' Initialize is called on the stored preset before any sAlertSound entry
                        ' is written.
                        AIPresets(intNumAIPTypes).Initialize()
                        For i = 1 To 6
                            ' The min, max and loop attribute text is passed straight to
                            ' Sound_Create and converted implicitly.
                            .sAlertSound(i) = Sound_Create(xmlNode.selectSingleNode("alertsound" & CStr(i)).Text, xmlNode.selectSingleNode("alertsound" & CStr(i)).Attributes.getNamedItem("min").Text, xmlNode.selectSingleNode("alertsound" & CStr(i)).Attributes.getNamedItem("max").Text, xmlNode.selectSingleNode("alertsound" & CStr(i)).Attributes.getNamedItem("loop").Text, False, 128, False)
                            ' ox, oy and oz give the sound's offset, stored in vSOffset.
                            .sAlertSound(i).vSOffset.x = xmlNode.selectSingleNode("alertsound" & CStr(i)).Attributes.getNamedItem("ox").Text
                            .sAlertSound(i).vSOffset.y = xmlNode.selectSingleNode("alertsound" & CStr(i)).Attributes.getNamedItem("oy").Text
                            .sAlertSound(i).vSOffset.z = xmlNode.selectSingleNode("alertsound" & CStr(i)).Attributes.getNamedItem("oz").Text
                        Next i
                    End If
                End If
            End With
            intNumAIPTypes += 1
        Next
    End Sub
#End Region

#Region "VehiclePresets"
    ''' <summary>
    ''' Loads vehicle presets with optional acceleration and reverse sounds. Under On Error Resume
    ''' Next, any failing statement is skipped and execution continues, so a missing element or
    ''' attribute leaves the related field at its previous value instead of stopping the load.
    ''' </summary>
    Private Sub Create_VehiclePresets()
        On Error Resume Next
        Dim xmlDoc As New MSXML2.DOMDocument
        xmlDoc.async = False
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\vehiclepresets.xml")

        Dim xmlNode As MSXML2.IXMLDOMNode
        Dim xmlNodeList As MSXML2.IXMLDOMNodeList
        xmlNodeList = xmlDoc.selectNodes("//vehiclepresets/vehiclepreset")
        ' If the file is missing or has no presets, the list is empty, the array keeps its
        ' previous size and intNumVPTypes stays 0.
        If xmlNodeList.length > 0 Then ReDim VehiclePresets(0 To xmlNodeList.length - 1)
        intNumVPTypes = 0
        For Each xmlNode In xmlNodeList
            With VehiclePresets(intNumVPTypes)
                .szName = xmlNode.attributes.getNamedItem("name").Text
                'Acceleration Sound
                If xmlNode.selectSingleNode("accsound").Text = "" Then
                Else
                    Dim bb As Boolean = xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("loop").Text
                    Dim ss As String = xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("loop").Text
                    .sAccSound = Sound_Create(xmlNode.selectSingleNode("accsound").Text, xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("min").Text, xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("max").Text, xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("loop").Text, False, 128, False)
                    VehiclePresets(intNumVPTypes).sAccSound.vSOffset.x = xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("ox").Text
                    VehiclePresets(intNumVPTypes).sAccSound.vSOffset.y = xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("oy").Text
                    VehiclePresets(intNumVPTypes).sAccSound.vSOffset.z = xmlNode.selectSingleNode("accsound").Attributes.getNamedItem("oz").Text
                End If
                'Reverse Sound
                If xmlNode.selectSingleNode("revsound").Text = "" Then
                Else
                    .sRevSound = Sound_Create(xmlNode.selectSingleNode("revsound").Text, xmlNode.selectSingleNode("revsound").Attributes.getNamedItem("min").Text, xmlNode.selectSingleNode("revsound").Attributes.getNamedItem("max").Text, xmlNode.selectSingleNode("revsound").Attributes.getNamedItem("loop").Text, False, 128, False)
                    VehiclePresets(intNumVPTypes).sRevSound.vSOffset.x = xmlNode.selectSingleNode("revsound").Attributes.getNamedItem("ox").Text
                    VehiclePresets(intNumVPTypes).sRevSound.vSOffset.y = xmlNode.selectSingleNode("revsound").Attributes.getNamedItem("oy").Text
                    VehiclePresets(intNumVPTypes).sRevSound.vSOffset.z = xmlNode.selectSingleNode("revsound").Attributes.getNamedItem("oz").Text
                End If
            End With
            ' The counter also indexes the next preset, so it must advance even when a preset has
            ' no sounds.
            intNumVPTypes += 1
        Next
    End Sub
#End Region

#Region "Physics"
    ''' <summary>
    ''' Starts the physics engine and then applies the solver, friction and gravity settings, in
    ''' that order after Initialize.
    ''' </summary>
    Private Sub Create_Physics()
        Physics.Initialize()
        Physics.EnableCPUOptimizations(True)
        Physics.SetSolverModel(CType(0, CONST_TV_PHYSICS_SOLVER))
        Physics.SetFrictionModel(CType(0, CONST_TV_PHYSICS_FRICTION))
        ' Gravity acts only along Y; a cGravity of -9.8 pulls bodies down by 9.8 units per second
        ' squared.
        Physics.SetGlobalGravity(UpgradeSupport.TV3D65TVGlobals_definst.Vector(0, cGravity, 0))
    End Sub
#End Region

#End Region

End Module
