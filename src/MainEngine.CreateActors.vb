' Builds the level's actors from the parsed XML level description in LevelLoader. Each actor
' element with load="1" is loaded from an X or TVA model, then given textures, placement, AI
' settings and a physics body. An element may list several positions: the first fills the template
' slot at intNumActors, and each further position gets a duplicate in the slots that follow.
' Actors (engine actors), Actor (game and AI records), ActorMeshes (sphere proxies), lPhyActors
' (physics handles) and Path are parallel arrays indexed by that slot number. The routine reads
' Scene, Textures, Physics, EngineSettings and the water state, so these must be ready before it
' is called.
Imports MTV3D65
Imports MSXML2

Partial Module MainEngine

#Region "Globals"

    ''' <summary>
    ''' One TVPath per actor slot, sized and grown together with the other per-actor arrays; the
    ''' shown code only resizes it.
    ''' </summary>
    Dim Path() As TVPath

#Region "Actors"


#End Region

#End Region

#Region "Actors"

    ''' <summary>
    ''' Reads the child nodes and attributes with .text directly, so each element must contain every
    ''' one of them; only ai_weapon_index is checked for absence and gets a default.
    ''' </summary>
    Private Sub Create_Actors()

        'Load actors from maploader

        Dim pActors As IXMLDOMNodeList
        Dim pActor As IXMLDOMNode
        Dim colVertices As IXMLDOMNode
        Dim pVertex As IXMLDOMNodeList
        Dim pScale As IXMLDOMNodeList
        Dim pScaling As IXMLDOMNode
        Dim pRotation As IXMLDOMNode
        Dim pRotations As IXMLDOMNodeList
        Dim pTextures As IXMLDOMNodeList
        Dim pTexture As IXMLDOMNode
        Dim cNode As IXMLDOMNode
        Dim szModelName As String
        Dim szType As String
        Dim szPreset As String
        Dim szClass As String
        Dim layer As Integer
        Dim group As Integer
        Dim bRandomTexture As Boolean
        Dim lTexture As Integer
        Dim iCount As Object
        Dim iCount2 As Short
        Dim iVertCnt As Short
        Dim bHasNode As Boolean
        Dim bStaticBody As Boolean
        Dim pOwnNodes As IXMLDOMNodeList
        Dim stationary As Boolean
        Dim pVisGroups As IXMLDOMNodeList
        Dim pVisGroup As IXMLDOMNode
        Dim c As Integer
        Dim sngBoundRadius As Single
        Dim vecBoundCenter As TV_3DVECTOR
        Dim bBodyMovable As Boolean
        Dim szPhyMaterial As String
        Dim intBuoyancy As Short
        Dim sngLiqDensity As Single
        Dim sngFrictLin As Single
        Dim sngFrictAng As Single
        Dim intAutoFreeze As Short
        Dim sngThLin As Single
        Dim sngThAng As Single
        Dim sngStepFreeze As Single
        Dim iModelCenter As Short
        Dim vecMCenter As TV_3DVECTOR
        Dim iPhysicsType As Short
        Dim iCullMode As Short
        Dim sngMass As Single
        Dim pWeaponIndex As IXMLDOMNode

        ' Absolute XPath, so every actor element in the document is matched, in document order.
        pActors = LevelLoader.selectNodes("//level/leveldata/actors/actor")
        Dim iAllActors As Short
        iAllActors = pActors.length

        ' The arrays are sized only when at least one actor element exists; with none they are
        ' left as they were and the loop below does nothing.
        If pActors.length > 0 Then
            ReDim Actor(iAllActors - 1)
            ReDim lPhyActors(iAllActors - 1)
            ReDim Actors(iAllActors - 1)
            ReDim ActorMeshes(iAllActors - 1)
            ReDim Path(iAllActors - 1)
        End If
        ' From here on, intNumActors is the next free slot and, at the end, the count of filled
        ' slots.
        intNumActors = 0

        ' Reused scratch list of .bmp paths, cleared for each random-texture entry.
        Dim col As New ArrayList()
        ' Texture ids loaded from a random-texture folder; each instance of the actor picks from
        ' it further down.
        Dim filelist() As Integer

            For Each pActor In pActors

                'Load Position & Scale of Entity
                pVertex = pActor.selectNodes("positions/position")
                ' Number of extra copies: 3 positions give 2, 1 position gives 0. With no
                ' positions it is -1, so the per-instance loop runs zero times and the slot is
                ' reused by the next actor.
                iVertCnt = pVertex.length - 1

                ' Any value other than "1" skips the element without using a slot, so the arrays
                ' can end up longer than intNumActors.
                If pActor.attributes.getNamedItem("load").text = "1" Then

                    Actors(intNumActors) = Scene.CreateActor()
                    Actors(intNumActors).SetActorMode(CType(3, CONST_TV_ACTORMODE))
                    ' The type attribute picks the loader; a type other than "x" or "tva" leaves
                    ' the actor without a model.
                    If pActor.selectSingleNode("filename").attributes.getNamedItem("type").text = "x" Then
                        Actors(intNumActors).LoadXFile(pActor.selectSingleNode("filename").text)
                    ElseIf pActor.selectSingleNode("filename").attributes.getNamedItem("type").text = "tva" Then
                        Actors(intNumActors).LoadTVA(pActor.selectSingleNode("filename").text)
                    End If

                    szModelName = pActor.selectSingleNode("filename").text

                    ' The tag carries the template's slot number, for example "actor0".
                    Actors(intNumActors).SetTag("actor" & intNumActors)

                    ' Sphere proxy of radius 0.35*iWorldScale, stretched to 0.8, 1.7, 0.8. With
                    ' iWorldScale 1 it reaches 0.595 above and below its center. Enemy physics
                    ' bodies are built from it below.
                    ActorMeshes(intNumActors) = Scene.CreateMeshBuilder
                    ActorMeshes(intNumActors).CreateSphere(0.35 * iWorldScale, 12, 12)
                    ActorMeshes(intNumActors).SetScale(0.8, 1.7, 0.8)

                    ActorMeshes(intNumActors).Enable(False)
                    ActorMeshes(intNumActors).SetCollisionEnable(False)

                        ' A shadow needs both the element's hasshadow="1" and the global shadow
                        ' setting.
                        If pActor.selectSingleNode("shadow").attributes.getNamedItem("hasshadow").text = "1" And EngineSettings.bShadows Then
                            Actors(intNumActors).SetShadowCast(True, False)
                        End If

                        ' The material is looked up by the name text in the lightmaterial node.
                        Actors(intNumActors).SetMaterial(TV3D65TVGlobals_definst.GetMat(pActor.selectSingleNode("lightmaterial").text))

                        pTextures = pActor.selectNodes("textures/texture")

                Actor(intNumActors).szFileName = szModelName

                For Each pTexture In pTextures
                    ' Layer codes: -999 marks the blood texture, -900 a random-texture folder, -1
                    ' the default layer; any other value is passed on as a layer number.
                    layer = pTexture.attributes.getNamedItem("layer").text
                    ' In a -900 entry the filename is a folder, so no single texture is loaded for
                    ' it.
                    If layer <> "-900" Then
                    lTexture = Textures.LoadTexture(pTexture.selectSingleNode("filename").text)
                    End If
                    ' Cleared for each texture entry and set again only by the -900 branch.
                    bRandomTexture = False

                    ' The blood texture is only recorded in the actor record and is not applied to
                    ' the model.
                    If layer = "-999" Then

                        'actor blood texture
                        Actor(intNumActors).BloodTexture.lTexture = lTexture
                        Actor(intNumActors).BloodTexture.lLayer = 999
                        Actor(intNumActors).BloodTexture.lGroup = pTexture.attributes.getNamedItem("group").text

                    ElseIf layer = "-900" Then

                        col.Clear()
                        ' The filename node names a folder here; every .bmp file in it is loaded
                        ' as a candidate texture.
                        For Each fil As String In System.IO.Directory.GetFiles(pTexture.selectSingleNode("filename").text, "*.bmp")
                            col.Add(fil)
                        Next

                        bRandomTexture = True

                        ' ReDim without Preserve replaces any list left by an earlier actor; the
                        ' size matches the file count.
                        ReDim filelist(col.Count - 1)

                        For iCount2 = 0 To col.Count - 1

                            filelist(iCount2) = Textures.LoadTexture(CStr(col.Item(iCount2)))

                        Next iCount2

                        ' The group attribute is kept and used when the random texture is applied
                        ' per instance.
                        group = pTexture.attributes.getNamedItem("group").text

                    ElseIf layer <> -1 Then
                        ' A group of -1 means the whole layer is textured, without naming a group.
                        If pTexture.attributes.getNamedItem("group").text <> -1 Then
                            Actors(intNumActors).SetTextureEx(layer, lTexture, pTexture.attributes.getNamedItem("group").text)
                        Else
                            Actors(intNumActors).SetTextureEx(layer, lTexture)
                        End If
                    Else
                        If pTexture.attributes.getNamedItem("group").text <> -1 Then
                            Actors(intNumActors).SetTexture(lTexture, pTexture.attributes.getNamedItem("group").text)
                        Else
                            Actors(intNumActors).SetTexture(lTexture)
                        End If
                    End If

                    ' Layers 131, 132 and 133 also switch the actor to lighting mode 4.
                    If layer = 131 Or layer = 132 Or layer = 133 Then
                        Actors(intNumActors).SetLightingMode(CType(4, CONST_TV_LIGHTINGMODE))
                    End If
                Next

                pVisGroups = pActor.selectNodes("visgroups/visgroup")

                    ' An actor with no visgroup entries belongs to the single group "DEFAULT";
                    ' otherwise the groups are copied in document order.
                    If pVisGroups.length = 0 Then

                        ReDim Actor(intNumActors).szVisGroup(0)

                        Actor(intNumActors).szVisGroup(0) = "DEFAULT"

                    Else

                        c = 0

                        ReDim Actor(intNumActors).szVisGroup(pVisGroups.length - 1)

                        For Each pVisGroup In pVisGroups

                            Actor(intNumActors).szVisGroup(c) = pVisGroup.text

                            c += 1

                        Next

                    End If

                    ' Kept in iCullMode so the same mode can be applied again to each duplicate.
                    iCullMode = pActor.selectSingleNode("cullmode").text

                    Actors(intNumActors).SetCullMode(iCullMode)


                    'visible
                    If pActor.attributes.getNamedItem("visible").text = 0 Then

                        Actors(intNumActors).Enable(False)


                    End If

                    'Load Duplicates in Cache
                    If iVertCnt > 0 Then
                        ' The arrays grow by the number of copies and keep their contents.
                        ' Example: two elements, the first with 3 positions: the upper bound goes
                        ' from 1 to 3, slots 0 to 2 hold the first actor and slot 3 the second.
                        ReDim Preserve lPhyActors(UBound(lPhyActors) + iVertCnt)
                        ReDim Preserve Actors(UBound(Actors) + iVertCnt)
                        ReDim Preserve ActorMeshes(UBound(ActorMeshes) + iVertCnt)
                        ReDim Preserve Path(UBound(Actors) + iVertCnt)
                        ReDim Preserve Actor(UBound(Actor) + iVertCnt)

                        ' Copies are made from the fully textured template; the cull mode is set
                        ' again on each copy explicitly.
                        For iCount2 = 1 To iVertCnt
                            Actors(intNumActors + iCount2) = Actors(intNumActors).Duplicate
                            Actors(intNumActors + iCount2).SetCullMode(iCullMode)
                            ActorMeshes(intNumActors + iCount2) = ActorMeshes(intNumActors).Duplicate
                            Actor(intNumActors + iCount2).BloodTexture = Actor(intNumActors).BloodTexture
                            Actor(intNumActors + iCount2).szFileName = szModelName
                            ' Array assignment copies the reference, so the template and its
                            ' copies share one visgroup array.
                            Actor(intNumActors + iCount2).szVisGroup = Actor(intNumActors).szVisGroup
                        Next iCount2
                    End If


                    ' Position entries map by order onto the template (index 0) and its copies (1
                    ' to iVertCnt).
                    pVertex = pActor.selectNodes("positions/position")
                    iCount = 0

                    'Set Position
                    For Each colVertices In pVertex

                        ' The id attribute from the position entry is stored per instance.
                        Actor(intNumActors + iCount).intId = colVertices.attributes.getNamedItem("id").text
                        Actors(intNumActors + iCount).SetPosition(CConv(colVertices.selectSingleNode("x").text), CConv(colVertices.selectSingleNode("y").text), CConv(colVertices.selectSingleNode("z").text))
                        iCount += 1

                    Next colVertices

                    pScale = pActor.selectNodes("scales/scale")
                    iCount = 0

                    'Set Scale
                    For Each pScaling In pScale

                        ' The Z scale is negated, so a scale of 1, 1, 1 in the file is applied as
                        ' 1, 1, -1.
                        Actors(intNumActors + iCount).SetScale(CConv(pScaling.selectSingleNode("x").text), CConv(pScaling.selectSingleNode("y").text), -CConv(pScaling.selectSingleNode("z").text))
                        iCount += 1

                    Next pScaling

                    'Duplicates
                    'Set Scale
                    For iCount2 = 1 To iVertCnt
                        ' Every copy is then given the template's final scale, so scale entries
                        ' after the first do not last.
                        Actors(intNumActors + iCount2).SetScale(Actors(intNumActors).GetScale.x, Actors(intNumActors).GetScale.y, Actors(intNumActors).GetScale.z)
                    Next iCount2

                    pRotations = pActor.selectNodes("rotations/rotation")

                    iCount = 0

                    For Each pRotation In pRotations

                        ' The rotation values are passed through Math.Deg2Rad before being
                        ' applied, in the same per-index order as positions.
                        Actors(intNumActors + iCount).SetRotation(Math.Deg2Rad(CConv(pRotation.selectSingleNode("x").text)), Math.Deg2Rad(CConv(pRotation.selectSingleNode("y").text)), Math.Deg2Rad(CConv(pRotation.selectSingleNode("z").text)))
                        iCount += 1

                    Next pRotation

                    ' Runs once for the template (0) and once for each copy. The AI, physics and
                    ' stats settings are read again on each pass, so all instances share them.
                    For iCount2 = 0 To iVertCnt
                        szType = pActor.selectSingleNode("aisettings/ai_type").text
                        szPreset = pActor.selectSingleNode("aisettings/ai_preset").text
                        szClass = pActor.selectSingleNode("aisettings/ai_class").text
                        stationary = CBool(pActor.selectSingleNode("aisettings/ai_stationery").text)

                        'faction texture

                        If bRandomTexture Then
                            ' Each instance draws its own texture from the folder list, so copies
                            ' of one actor can look different.
                            Actors(intNumActors + iCount2).SetTexture(filelist(AI_Actor_Func_Rnd3(0, filelist.Length - 1)), group)
                        End If


                        'own nodes
                        pOwnNodes = pActor.selectNodes("own_nodes/node")

                        ' The per-instance AI graph object is created only when there are own
                        ' nodes or the actor is stationary; otherwise AIObjOwn is not set here.
                        If pOwnNodes.length > 0 Or stationary Then
                            bHasNode = True

                            Actor(intNumActors + iCount2).AIObjOwn = New TVAI
                        Else
                            bHasNode = False
                        End If

                        ' Moving actors use the listed nodes. A stationary actor ignores them and
                        ' gets a single node at its own position, which was set above.
                        If stationary = False Then
                            For Each cNode In pOwnNodes

                                ' Each node is raised by 0.6*iWorldScale above the coordinates
                                ' given in the file.
                                Actor(intNumActors + iCount2).AIObjOwn.AddNode(CConv(cNode.selectSingleNode("x").text), CConv(cNode.selectSingleNode("y").text) + 0.6 * iWorldScale, CConv(cNode.selectSingleNode("z").text), 1)

                            Next cNode
                        Else

                            Actor(intNumActors + iCount2).AIObjOwn.AddNode(Actors(intNumActors + iCount2).GetPosition.x, Actors(intNumActors + iCount2).GetPosition.y + 0.6 * iWorldScale, Actors(intNumActors + iCount2).GetPosition.z)
                            bHasNode = True
                        End If

                        ' The node graph is built only after all nodes have been added.
                        If bHasNode Then
                            Actor(intNumActors + iCount2).AIObjOwn.CreateNodeGraph(True)
                            Actor(intNumActors + iCount2).bHasOwnNodes = True
                        End If

                        'own preset
                        If szPreset <> "" Then Actor(intNumActors + iCount2).AIPreset = Engine_GetAIPreset(szPreset)

                        'actor computenormals
                        Actors(intNumActors + iCount2).ComputeNormals()

                        If szType = "enemy" Then
                            ' Moves the enemy's sphere proxy to the actor's position, so the
                            ' physics body built from it starts where the actor stands.
                            Actors(intNumActors + iCount2).GetBoundingSphere(vecBoundCenter, sngBoundRadius)
                            ActorMeshes(intNumActors + iCount2).SetPosition(Actors(intNumActors + iCount2).GetPosition.x, Actors(intNumActors + iCount2).GetPosition.y, Actors(intNumActors + iCount2).GetPosition.z)
                        End If


                        bStaticBody = True

                        'get physics data
                        bStaticBody = CBool(pActor.selectSingleNode("physics/staticbody").text)
                        ' Every physics node and attribute read here must be present; the values
                        ' are converted with CSng, CShort and CBool.
                        sngMass = CSng(pActor.selectSingleNode("physics/mass").text)
                        szPhyMaterial = pActor.selectSingleNode("physics/physicmaterial").text
                        intBuoyancy = CShort(pActor.selectSingleNode("physics/buoyancy").text)
                        sngLiqDensity = CSng(pActor.selectSingleNode("physics/buoyancy").attributes.getNamedItem("liqdest").text)
                        sngFrictLin = CSng(pActor.selectSingleNode("physics/buoyancy").attributes.getNamedItem("lfrict").text)
                        sngFrictAng = CSng(pActor.selectSingleNode("physics/buoyancy").attributes.getNamedItem("africt").text)
                        intAutoFreeze = CShort(pActor.selectSingleNode("physics/autofreeze").text)
                        sngThLin = CSng(pActor.selectSingleNode("physics/autofreeze").attributes.getNamedItem("lthr").text)
                        sngThAng = CSng(pActor.selectSingleNode("physics/autofreeze").attributes.getNamedItem("athr").text)
                        sngStepFreeze = CSng(pActor.selectSingleNode("physics/autofreeze").attributes.getNamedItem("step").text)
                        iModelCenter = CShort(pActor.selectSingleNode("physics/modelcenter").text)
                        vecMCenter.x = CSng(pActor.selectSingleNode("physics/modelcenter").attributes.getNamedItem("x").text)
                        vecMCenter.y = CSng(pActor.selectSingleNode("physics/modelcenter").attributes.getNamedItem("y").text)
                        vecMCenter.z = CSng(pActor.selectSingleNode("physics/modelcenter").attributes.getNamedItem("z").text)
                        iPhysicsType = CShort(pActor.selectSingleNode("physics/type").text)
                        bBodyMovable = CBool(pActor.selectSingleNode("physics/moveable").text)

                        'load actor physics
                        If szType = "enemy" Then
                            ' Enemies get a body from the sphere proxy, static or with mass and
                            ' type. Other actors get a body from the actor model itself.
                            If bStaticBody Then
                                lPhyActors(intNumActors + iCount2) = Physics.CreateStaticMeshBody(ActorMeshes(intNumActors + iCount2))
                            Else
                                lPhyActors(intNumActors + iCount2) = Physics.CreateMeshBody(sngMass, ActorMeshes(intNumActors + iCount2), iPhysicsType)
                            End If

                            Physics.EnableDebugInfo(lPhyActors(intNumActors + iCount2), True)

                        Else
                            lPhyActors(intNumActors + iCount2) = Physics.CreateActorBody(sngMass, Actors(intNumActors + iCount2), iPhysicsType)
                        End If

                        'create up joint for enemies only
                        If szType = "enemy" Then Physics.CreateUpJoint(lPhyActors(intNumActors + iCount2), TV3D65TVGlobals_definst.Vector(0, 1, 0))

                        ' The material group is found by the name given in physicmaterial.
                        Physics.SetBodyMaterialGroup(lPhyActors(intNumActors + iCount2), Physics.GetMaterialGroupByName(szPhyMaterial))
                        Physics.SetBodyMovable(lPhyActors(intNumActors + iCount2), bBodyMovable)
                        'physics autofreeze
                        If intAutoFreeze = 1 Then Physics.SetAutoFreeze(lPhyActors(intNumActors + iCount2), True, sngThLin, sngThAng, CInt(sngStepFreeze))
                        'physics MCenter
                        If iModelCenter = 1 Then Physics.SetBodyCenterOfMass(lPhyActors(intNumActors + iCount2), vecMCenter)
                        'physics buoyancy
                        If bLevelHasWater And intBuoyancy = 1 Then Physics.SetBodyBuoyancy(lPhyActors(intNumActors + iCount2), True, sngLiqDensity, sngFrictLin, sngFrictAng, WaterPlane)

                        ActorMeshes(intNumActors + iCount2).SetCollisionEnable(False)

                        'Init Actor
                        Actor(intNumActors + iCount2).Initialize()

                        'init actor stats
                        Actor(intNumActors + iCount2).intActorAmmo = CShort(pActor.selectSingleNode("aisettings/ai_ammo").text)

                        ' Health is scaled by difficulty: 100 in the file becomes 50 on easy, 90
                        ' on medium and 120 on hard. Any other hardness value leaves health as
                        ' Initialize set it.
                        Select Case EngineSettings.GameHardness
                            Case ENUM_AI_Hardness.AI_Hardness_Easy
                                Actor(intNumActors + iCount2).intActorHealth = CShort(pActor.selectSingleNode("aisettings/ai_health").text) * 0.5
                            Case ENUM_AI_Hardness.AI_Hardness_Medium
                                Actor(intNumActors + iCount2).intActorHealth = CShort(pActor.selectSingleNode("aisettings/ai_health").text) * 0.9
                            Case ENUM_AI_Hardness.AI_Hardness_Hard
                                Actor(intNumActors + iCount2).intActorHealth = CShort(pActor.selectSingleNode("aisettings/ai_health").text) * 1.2
                        End Select

                        pWeaponIndex = pActor.selectSingleNode("aisettings/ai_weapon_index")

                        If Not pWeaponIndex Is Nothing Then
                            Actor(intNumActors + iCount2).iWeaponIndex = CInt(pWeaponIndex.text)
                        Else
                            ' Weapon index 33 is the default when the element has no
                            ' ai_weapon_index node.
                            Actor(intNumActors + iCount2).iWeaponIndex = 33
                        End If

                        Actor(intNumActors + iCount2).sngNotFoundTimer = 5000

                        'internal ai script
                        If CShort(pActor.selectSingleNode("aisettings/ai_internal_script").text) > 0 Then
                            ' The script number, state and action are stored before
                            ' AI_Actor_Update_Internal_Script is called for this slot, so it sees
                            ' them set.
                            Actor(intNumActors + iCount2).bInternalAIScript = True
                            Actor(intNumActors + iCount2).iInternalAIScript = CShort(pActor.selectSingleNode("aisettings/ai_internal_script").text)
                            Actor(intNumActors + iCount2).Actor_Internal_State = ENUM_AI_Actor_Internal_State.AI_Actor_Internal_State_Search_Path
                            Actor(intNumActors + iCount2).Actor_Internal_Action = ENUM_AI_Actor_Internal_Action.AI_Actor_Internal_Action_Mover

                            AI_Actor_Update_Internal_Script(intNumActors + iCount2, True)
                        Else
                            Actor(intNumActors + iCount2).bInternalAIScript = False
                        End If

                        ' The timers start at zero for each instance.
                        Actor(intNumActors + iCount2).sngSearchPathElapsed = 0
                        Actor(intNumActors + iCount2).sngShootElapsed = 0
                        Actor(intNumActors + iCount2).szAWeapon = pActor.selectSingleNode("aisettings/ai_weapon").text
                        Actor(intNumActors + iCount2).bNotMovingCharacter = False
                        ' The start state and action come from the file as plain numbers.
                        Actor(intNumActors + iCount2).Actor_State = CShort(pActor.selectSingleNode("aisettings/ai_startstate").text)
                        Actor(intNumActors + iCount2).Actor_Action = CShort(pActor.selectSingleNode("aisettings/ai_startaction").text)

                        If szType = "dead_enemy" Then

                            'only reset type for calling AI_Actor_Update_States_DIE
                            Actor(intNumActors + iCount2).szAiType = szType

                            ' Called after the physics and stats are set, so the death update acts
                            ' on a fully built slot.
                            AI_Actor_Update_States_DIE(intNumActors + iCount2)
                        End If

                        'physics calc requires true values
                        If pActor.selectSingleNode("aisettings/ai_type").text = "enemy" Then
                            ' The enemy's name is its slot number as text, for example slot 4
                            ' gives "4".
                            Actors(intNumActors + iCount2).SetName(CStr(intNumActors + iCount2))
                            Actor(intNumActors + iCount2).bUpdateAI = True
                        Else
                            ' Living non-enemy actors loop their "play" animation; dead enemies
                            ' are left to the death update above.
                            If szType <> "dead_enemy" Then
                                Actors(intNumActors + iCount2).SetName("actornotenemy")
                                Actors(intNumActors + iCount2).SetAnimationByName("play")
                                Actors(intNumActors + iCount2).PlayAnimation()
                            End If
                            Actor(intNumActors + iCount2).bUpdateAI = False
                        End If


                        ' An actor with no ammo has its Bullet cleared.
                        If Actor(intNumActors + iCount2).intActorAmmo = 0 Then Actor(intNumActors + iCount2).Bullet = Nothing
                    Next iCount2


                    ' Debug info is switched on here for the template's body only; enemy bodies
                    ' had it switched on per instance above.
                    Physics.EnableDebugInfo(lPhyActors(intNumActors), True)
                    ' Skips past the template and its copies: 3 positions advance the counter by
                    ' 3.
                    intNumActors += 1 + iVertCnt

                End If

            Next pActor

    End Sub

#End Region




End Module
