' Builds the level's meshes from the loaded level XML, turning each enabled mesh entry into one
' engine mesh plus a duplicate for every extra position. Four module arrays share one slot index:
' Meshes holds the engine objects, Mesh holds per-instance records such as script, visibility
' groups and material, and lPhyMeshes and lPhyMeshesHinge hold physics handles. intNumMeshes is
' the next free slot and advances past each entry and its copies. The routine indexes into
' LevelLoader, Landscapes, Scripts, Sprites, the physics material groups and WaterPlane, so these
' must be ready before it runs. After the entries, it fills a pool of 5000 marker spheres and
' clears the picked mesh.
Imports MTV3D65

Partial Module MainEngine
#Region "Game Functions"

    Private Sub Create_Meshes()
        Dim xmlNode As MSXML2.IXMLDOMNode 'Node in XML.
        Dim xmlNodes As MSXML2.IXMLDOMNodeList 'List of XML-Nodes.
        Dim xmlAttrNode As MSXML2.IXMLDOMNode 'Optional attribute or child node.

        Dim lS As Short 'Counter for For-Loops.
        Dim iTexID As Integer

        Dim iPhysicsType As Short
        Dim sngMass As Single
        Dim sngLimitUp, sngLimitDown As Single
        Dim dblScaleXZ, dblScaleY As Double
        Dim iNumCopies As Short
        Dim sngLiqDensity, sngLinFriction, sngAngFriction As Single
        Dim sngLinThreshold, sngAngThreshold, sngFreezeStep As Single

        Dim iBuoyancy, iTmp7, iYOffset, iLandHeight As Short

        Dim lCount As Object
        Dim iTmp9 As Short
        Dim iModelCenter As Short

        Dim iMeshID As Short
        Dim bPhysicsMesh As Boolean
        Dim bMerge As Boolean
        Dim bRndRot As Boolean
        Dim bAlpha As Boolean
        Dim bAlphaTest As Boolean
        Dim bNoBulletColl As Boolean
        Dim bBodyMovable As Boolean
        Dim iScriptID As Short
        Dim lAlphaTest As Short
        Dim bPrerender As Boolean
        Dim sMMaterial As String
        Dim sPhysMaterial As String
        Dim sMeshFile As String
        Dim iLayer As Integer

        ' Every mesh entry is counted, including ones with load other than "1", so the arrays may
        ' end with unused slots. Example: three entries with one disabled leave one spare slot.
        xmlNodes = LevelLoader.selectNodes("//level/leveldata/meshes/mesh")
        intNumMeshes = 0

        iTmp9 = xmlNodes.length

        ' With no mesh entries the four arrays are not resized and keep their previous size and
        ' contents.
        If xmlNodes.length > 0 Then
            ReDim lPhyMeshes(iTmp9 - 1)
            ReDim lPhyMeshesHinge(iTmp9 - 1)
            ReDim Meshes(iTmp9 - 1)
            ReDim Mesh(iTmp9 - 1)
        End If

        ' These defaults matter only before the first entry; each flag is set again inside the
        ' loop for every loaded entry.
        bMerge = False
        bAlpha = False
        bAlphaTest = True

        bNoBulletColl = False
        bPrerender = False

        ' One slot to start with: the prerender list always keeps one unused trailing slot (see
        ' the append below).
        ReDim iMeshPrerender(0)

        ' For Each reads xmlNodes once when the loop starts, so reassigning xmlNodes inside the
        ' body does not change which entries are visited.
        For Each xmlNode In xmlNodes
            If xmlNode.attributes.getNamedItem("load").text = "1" Then

                ' script, id and rndrot must be present and numeric or boolean; a missing
                ' attribute or bad text throws.
                iScriptID = CShort(xmlNode.attributes.getNamedItem("script").text)
                iMeshID = CShort(xmlNode.attributes.getNamedItem("id").text)

                bRndRot = CBool(xmlNode.attributes.getNamedItem("rndrot").text)
                ' Keeps the counter above the ids read so far. Example: counter 5 and id 7 give 8,
                ' and counter 5 and id 5 give 6.
                If iMeshID >= intNewMeshCounter Then
                    intNewMeshCounter = iMeshID + 1
                End If

                xmlNodes = xmlNode.selectNodes("positions/position")

                ' One position means no copies. Example: four position entries give iNumCopies =
                ' 3. With no positions the value is -1, the per-copy loops run zero times and
                ' intNumMeshes does not advance, so the next entry takes the same slot.
                iNumCopies = CShort(xmlNodes.length - 1)

                ' -1 means Y comes from each position's own y value; any other value indexes
                ' Landscapes and Y is taken from that terrain's height.
                iLandHeight = CShort(xmlNode.attributes.getNamedItem("landheight").text)

                xmlAttrNode = xmlNode.attributes.getNamedItem("merge")
                If Not xmlAttrNode Is Nothing Then
                    If (xmlAttrNode.text = "1") Then
                        bMerge = True
                    Else
                        bMerge = False
                    End If
                Else
                    bMerge = False
                End If

                xmlAttrNode = xmlNode.attributes.getNamedItem("alpha")
                If Not xmlAttrNode Is Nothing Then
                    If (xmlAttrNode.text = "1") Then
                        bAlpha = True
                    Else : bAlpha = False
                    End If
                Else : bAlpha = False
                End If

                xmlAttrNode = xmlNode.attributes.getNamedItem("prerender")
                If Not xmlAttrNode Is Nothing Then
                    ' The text is compared numerically, so "0.5" enables prerendering and "0" does
                    ' not; non-numeric text throws.
                    If (xmlAttrNode.text > 0.0) Then
                        bPrerender = True
                    Else
                        bPrerender = False
                    End If
                Else : bPrerender = False
                End If

                iYOffset = CShort(xmlNode.attributes.getNamedItem("y").text)

                dblScaleY = CDbl(xmlNode.attributes.getNamedItem("scaley").text)
                dblScaleXZ = CDbl(xmlNode.attributes.getNamedItem("scalexz").text)

                ' The element's number is the alpha-test reference value, and -1 turns alpha
                ' testing off (see the blending setup below).
                lAlphaTest = CShort(xmlNode.selectSingleNode("alphatest").text)
                ' A missing enable attribute leaves alpha testing on.
                xmlAttrNode = xmlNode.selectSingleNode("alphatest").attributes.getNamedItem("enable")
                If Not xmlAttrNode Is Nothing Then
                    If xmlAttrNode.text = "1" Then
                        bAlphaTest = True
                    Else
                        bAlphaTest = False
                    End If
                Else : bAlphaTest = True
                End If


                sMMaterial = xmlNode.selectSingleNode("mmaterial").text

                ' Set before the mesh and its textures load. A value of 0 selects a fixed engine
                ' colour key; any other number is used directly as the colour.
                If CInt(xmlNode.selectSingleNode("colorkey").text) = 0 Then
                    Scene.SetAutoTransColor(UpgradeSupport.TV3D65TVGlobals_definst.Colorkey(CType(-327764, CONST_TV_COLORKEY)))
                Else : Scene.SetAutoTransColor(CInt(xmlNode.selectSingleNode("colorkey").text))
                End If

                Meshes(intNumMeshes) = Scene.CreateMeshBuilder
                sMeshFile = xmlNode.selectSingleNode("filename").text

                ' "DUMMY" skips file loading and uses a yellow unit box instead. Any type other
                ' than "x" or "tvm" loads nothing, which leaves the builder empty.
                If sMeshFile = "DUMMY" Then
                    Meshes(intNumMeshes).CreateBox(1.0!, 1.0!, 1.0!)
                    Meshes(intNumMeshes).SetColor(UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1.0!, 1.0!, 0.0!, 1.0!))
                Else
                    ' For alpha meshes the texture mode is 1 only while the file loads, then it is
                    ' set back to 2, so later loads use mode 2.
                    If bAlpha = True Then
                        Textures.SetTextureMode(CType(1, CONST_TV_TEXTUREMODE))
                    End If

                    If xmlNode.selectSingleNode("filename").attributes.getNamedItem("type").text = "x" Then
                        Meshes(intNumMeshes).LoadXFile(sMeshFile, True)
                    ElseIf xmlNode.selectSingleNode("filename").attributes.getNamedItem("type").text = "tvm" Then
                        Meshes(intNumMeshes).LoadTVM(sMeshFile, True)
                    End If

                    If bAlpha = True Then
                        Textures.SetTextureMode(CType(2, CONST_TV_TEXTUREMODE))
                    End If
                End If

                ' Appends the slot index into the spare last element, then grows the array.
                ' Example: prerender meshes in slots 3 and 7 give {3, 7, 0}, and UBound 2 equals
                ' the count.
                If bPrerender = True Then
                    iMeshPrerender(UBound(iMeshPrerender)) = intNumMeshes
                    ReDim Preserve iMeshPrerender(UBound(iMeshPrerender) + 1)
                End If

                ' Shadows are cast only when the entry asks for them and shadows are on globally.
                ' And does not short-circuit, so the hasshadow attribute must exist even when
                ' shadows are off.
                If xmlNode.selectSingleNode("shadow").attributes.getNamedItem("hasshadow").text = "1" And EngineSettings.bShadows Then
                    Meshes(intNumMeshes).SetShadowCast(True, False)
                End If

                ' The base light material covers the whole mesh; each group entry that follows
                ' overrides it for its own group index.
                Meshes(intNumMeshes).SetMaterial(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(xmlNode.selectSingleNode("lightmaterial").text))

                xmlNodes = xmlNode.selectNodes("lightmaterials_group/lightmaterial_group")
                For Each xmlNode2 As MSXML2.IXMLDOMNode In xmlNodes
                    Meshes(intNumMeshes).SetMaterial(UpgradeSupport.TV3D65TVGlobals_definst.GetMat(xmlNode2.text), CInt(xmlNode2.attributes.getNamedItem("group").text))
                Next xmlNode2

                ' Lighting mode 2 is the default here; the texture loop can switch it to 4.
                Meshes(intNumMeshes).SetLightingMode(CType(2, CONST_TV_LIGHTINGMODE))
                ' A reference of -1 gives blending mode 0 with no alpha test; any other value
                ' enables blending mode 1 and alpha testing against that reference.
                If lAlphaTest > -1 Then
                    Meshes(intNumMeshes).SetBlendingMode(CType(1, CONST_TV_BLENDINGMODE))
                    Meshes(intNumMeshes).SetAlphaTest(bAlphaTest, lAlphaTest)
                Else : Meshes(intNumMeshes).SetBlendingMode(0)
                End If


                xmlNodes = xmlNode.selectNodes("textures/texture")
                If bAlpha = True Then
                    Textures.SetTextureMode(CType(1, CONST_TV_TEXTUREMODE))
                End If
                For Each xmlNode2 As MSXML2.IXMLDOMNode In xmlNodes
                    ' Layer -1 loads a plain texture with SetTexture. Any other layer loads
                    ' through LoadBumpTexture and binds to that layer with SetTextureEx. The layer
                    ' text is converted to a number implicitly.
                    iLayer = xmlNode2.attributes.getNamedItem("layer").text
                    If iLayer <> -1 Then
                        iTexID = Textures.LoadBumpTexture((xmlNode2.selectSingleNode("filename").text))
                    Else : iTexID = Textures.LoadTexture((xmlNode2.selectSingleNode("filename").text))
                    End If
                    If iLayer <> -1 Then
                        ' A group of -1 applies the texture to the whole mesh; any other value
                        ' restricts it to that group.
                        If xmlNode2.attributes.getNamedItem("group").text <> -1 Then
                            Meshes(intNumMeshes).SetTextureEx(iLayer, iTexID, CInt(xmlNode2.attributes.getNamedItem("group").text))
                        Else : Meshes(intNumMeshes).SetTextureEx(iLayer, iTexID)
                        End If
                    Else
                        If xmlNode2.attributes.getNamedItem("group").text <> -1 Then
                            Meshes(intNumMeshes).SetTexture(iTexID, CInt(xmlNode2.attributes.getNamedItem("group").text))
                        Else : Meshes(intNumMeshes).SetTexture(iTexID)
                        End If
                    End If
                    ' Any texture on layer 131, 132 or 133 switches the mesh to lighting mode 4.
                    If iLayer = 131 Or iLayer = 132 Or iLayer = 133 Then
                        Meshes(intNumMeshes).SetLightingMode(CType(4, CONST_TV_LIGHTINGMODE))
                    End If
                Next xmlNode2

                If bAlpha = True Then
                    Textures.SetTextureMode(CType(2, CONST_TV_TEXTUREMODE))
                End If

                Meshes(intNumMeshes).SetCullMode(CShort(xmlNode.selectSingleNode("cullmode").text))

                ' Boundings, normals and compaction are done before duplication, so every copy is
                ' made from the finished mesh.
                Meshes(intNumMeshes).ComputeBoundings()
                Meshes(intNumMeshes).ComputeNormals()

                Meshes(intNumMeshes).CompactMesh()

                ' An empty sambient element means no ambient sound. Otherwise min, max, loop, ox,
                ' oy and oz must all be present.
                If xmlNode.selectSingleNode("sambient").text <> "" Then
                    With Mesh(intNumMeshes)
                        .sAmbient = Sound_Create((xmlNode.selectSingleNode("sambient").text), _
                                                            CSng(xmlNode.selectSingleNode("sambient").attributes.getNamedItem("min").text), _
                                                            CSng(xmlNode.selectSingleNode("sambient").attributes.getNamedItem("max").text), _
                                                            CBool(xmlNode.selectSingleNode("sambient").attributes.getNamedItem("loop").text), _
                                                            False, 128, False)

                        Mesh(intNumMeshes).sAmbient.vSOffset.x = CSng(xmlNode.selectSingleNode("sambient").attributes.getNamedItem("ox").text)
                        Mesh(intNumMeshes).sAmbient.vSOffset.y = CSng(xmlNode.selectSingleNode("sambient").attributes.getNamedItem("oy").text)
                        Mesh(intNumMeshes).sAmbient.vSOffset.z = CSng(xmlNode.selectSingleNode("sambient").attributes.getNamedItem("oz").text)
                    End With
                End If

                Mesh(intNumMeshes).szFileName = sMeshFile
                ' The engine's own index is stored for the base slot here; each copy stores its
                ' own index when it is duplicated.
                Mesh(intNumMeshes).intMeshIndex = Meshes(intNumMeshes).GetIndex

                Dim sRefl As String = xmlNode.selectSingleNode("waterreflection").text

                ' This sets the flag on the base slot only; copies get it in the physics loop
                ' further down.
                If sRefl = "1" Then
                    Mesh(intNumMeshes).bWaterReflection = True
                End If

                ' Only the base mesh is disabled here.
                If xmlNode.attributes.getNamedItem("visible").text = 0 Then
                    Meshes(intNumMeshes).Enable(False)
                End If

                xmlNodes = xmlNode.selectNodes("visgroups/visgroup")

                ' An entry with no visgroups joins a single "DEFAULT" group with collision
                ' toggling off.
                If xmlNodes.length = 0 Then
                    Mesh(intNumMeshes).szVisGroup = New String() {"DEFAULT"}
                    Mesh(intNumMeshes).bVisGroupToggleColl = New String() {False}
                Else
                    Dim iTempCount As Integer = 0
                    ReDim Mesh(intNumMeshes).szVisGroup(xmlNodes.length - 1)
                    ReDim Mesh(intNumMeshes).bVisGroupToggleColl(xmlNodes.length - 1)
                    For Each xmlNode_2 As MSXML2.IXMLDOMNode In xmlNodes
                        Mesh(intNumMeshes).szVisGroup(iTempCount) = xmlNode_2.text
                        If xmlNode_2.attributes.getNamedItem("togglecoll").text = 1 Then
                            Mesh(intNumMeshes).bVisGroupToggleColl(iTempCount) = True
                        Else
                            Mesh(intNumMeshes).bVisGroupToggleColl(iTempCount) = False
                        End If
                        iTempCount += 1
                    Next xmlNode_2
                End If

                If iNumCopies > 0 Then
                    ' Grows the shared arrays by the copy count. Example: three entries sized the
                    ' arrays 0..2; if the first entry has four positions, they grow to 0..5,
                    ' copies fill slots 1–3 and the next entry starts at slot 4.
                    ReDim Preserve lPhyMeshes(UBound(lPhyMeshes) + iNumCopies)
                    ReDim Preserve lPhyMeshesHinge(UBound(lPhyMeshes) + iNumCopies)
                    ReDim Preserve Meshes(UBound(Meshes) + iNumCopies)
                    ReDim Preserve Mesh(UBound(Mesh) + iNumCopies)

                    For lS = 1 To iNumCopies
                        ' Copies are made after materials, textures and culling are set, so they
                        ' inherit that setup.
                        Meshes(intNumMeshes + lS) = Meshes(intNumMeshes).Duplicate(-1, True)
                        Mesh(intNumMeshes + lS).intMeshIndex = Meshes(intNumMeshes + lS).GetIndex
                        ' Arrays are reference types, so every copy shares the base slot's
                        ' visgroup arrays; changing one element changes it for all of them.
                        Mesh(intNumMeshes + lS).szVisGroup = Mesh(intNumMeshes).szVisGroup
                        Mesh(intNumMeshes + lS).bVisGroupToggleColl = Mesh(intNumMeshes).bVisGroupToggleColl
                    Next lS
                End If

                xmlNodes = xmlNode.selectNodes("positions/position")
                lCount = 0
                ' Position entries map in order onto the base slot and then its copies. The Y
                ' offset is added in both branches. Example: y = 2 and offset 1 place the mesh at
                ' 3.
                For Each xmlNode2 As MSXML2.IXMLDOMNode In xmlNodes
                    If iLandHeight > -1 Then
                        Meshes(intNumMeshes + lCount).SetPosition( _
                            CConv(xmlNode2.selectSingleNode("x").text), _
                            Landscapes(iLandHeight).GetHeight(CConv(xmlNode2.selectSingleNode("x").text), CConv(xmlNode2.selectSingleNode("z").text)) + iYOffset, _
                            CConv(xmlNode2.selectSingleNode("z").text))
                    Else
                        Meshes(intNumMeshes + lCount).SetPosition( _
                            CConv(xmlNode2.selectSingleNode("x").text), _
                            CConv(xmlNode2.selectSingleNode("y").text) + iYOffset, _
                            CConv(xmlNode2.selectSingleNode("z").text))
                    End If
                    ' Only Y is randomised, using a value from AI_Actor_Func_Rnd3(0, 360) as
                    ' degrees; a rotations entry applied later replaces it.
                    If bRndRot = True Then
                        Meshes(intNumMeshes + lCount).SetRotation(Math.Deg2Rad(0.0!), Math.Deg2Rad(AI_Actor_Func_Rnd3(0, 360)), Math.Deg2Rad(0.0!))
                    End If
                    ' Blending and alpha test are applied to every instance, duplicates included,
                    ' with the same values as the base mesh.
                    If lAlphaTest > -1 Then
                        Meshes(intNumMeshes + lCount).SetBlendingMode(CType(1, CONST_TV_BLENDINGMODE))
                        Meshes(intNumMeshes + lCount).SetAlphaTest(bAlphaTest, lAlphaTest)
                    Else : Meshes(intNumMeshes + lCount).SetBlendingMode(0)
                    End If
                    lCount += 1
                Next xmlNode2

                ' iTmp7 briefly holds the instance count for the scale fill below; it is reused
                ' afterwards as the auto-freeze flag.
                iTmp7 = CShort(lCount)

                xmlNodes = xmlNode.selectNodes("scales/scale")
                lCount = 0

                For Each xmlNode2 As MSXML2.IXMLDOMNode In xmlNodes
                    ' X and Z are multiplied by scalexz and Y by scaley. Example: x = 2 with
                    ' scalexz = 1.5 gives 3.
                    Meshes(intNumMeshes + lCount).SetScale(CConv(xmlNode2.selectSingleNode("x").text) * dblScaleXZ, CConv(xmlNode2.selectSingleNode("y").text) * dblScaleY, CConv(xmlNode2.selectSingleNode("z").text) * dblScaleXZ)
                    lCount += 1
                Next xmlNode2

                ' When there is exactly one scale entry, its result is copied to every other
                ' instance. With several entries each instance uses its own, and instances without
                ' an entry keep their duplicated scale.
                If lCount = 1 Then
                    For lS = 1 To iTmp7 - 1
                        Meshes(intNumMeshes + lS).SetScale(Meshes(intNumMeshes).GetScale.x, Meshes(intNumMeshes).GetScale.y, Meshes(intNumMeshes).GetScale.z)
                    Next lS
                End If

                xmlNodes = xmlNode.selectNodes("rotations/rotation")
                lCount = 0

                For Each xmlNode2 As MSXML2.IXMLDOMNode In xmlNodes
                    ' Rotation values in the XML are in degrees and are converted to radians. They
                    ' run after the random rotation, so they take precedence.
                    Meshes(intNumMeshes + lCount).SetRotation(Math.Deg2Rad(CConv(xmlNode2.selectSingleNode("x").text)), _
                                                                Math.Deg2Rad(CConv(xmlNode2.selectSingleNode("y").text)),
                                                                Math.Deg2Rad(CConv(xmlNode2.selectSingleNode("z").text)))
                    lCount += 1
                Next xmlNode2

                bPhysicsMesh = CBool(xmlNode.selectSingleNode("physics/staticbody").text)
                sngMass = CSng(xmlNode.selectSingleNode("physics/mass").text)

                sPhysMaterial = xmlNode.selectSingleNode("physics/physicmaterial").text

                ' iTmp9 is reused here: it stops being the entry count and becomes the door flag,
                ' where any value except 0 makes a hinged door.
                iTmp9 = CShort(xmlNode.selectSingleNode("physics/door").text)
                sngLimitUp = CSng(xmlNode.selectSingleNode("physics/door").attributes.getNamedItem("l1").text)
                sngLimitDown = CSng(xmlNode.selectSingleNode("physics/door").attributes.getNamedItem("l2").text)

                iBuoyancy = CShort(xmlNode.selectSingleNode("physics/buoyancy").text)
                sngLiqDensity = CSng(xmlNode.selectSingleNode("physics/buoyancy").attributes.getNamedItem("liqdest").text)
                sngLinFriction = CSng(xmlNode.selectSingleNode("physics/buoyancy").attributes.getNamedItem("lfrict").text)
                sngAngFriction = CSng(xmlNode.selectSingleNode("physics/buoyancy").attributes.getNamedItem("africt").text)

                ' Auto-freeze is applied only when this value is 1.
                iTmp7 = CShort(xmlNode.selectSingleNode("physics/autofreeze").text)
                sngLinThreshold = CSng(xmlNode.selectSingleNode("physics/autofreeze").attributes.getNamedItem("lthr").text)
                sngAngThreshold = CSng(xmlNode.selectSingleNode("physics/autofreeze").attributes.getNamedItem("athr").text)
                sngFreezeStep = CSng(xmlNode.selectSingleNode("physics/autofreeze").attributes.getNamedItem("step").text)

                iModelCenter = CShort(xmlNode.selectSingleNode("physics/modelcenter").text)
                Dim vCenter As TV_3DVECTOR
                vCenter.x = CSng(xmlNode.selectSingleNode("physics/modelcenter").attributes.getNamedItem("x").text)
                vCenter.y = CSng(xmlNode.selectSingleNode("physics/modelcenter").attributes.getNamedItem("y").text)
                vCenter.z = CSng(xmlNode.selectSingleNode("physics/modelcenter").attributes.getNamedItem("z").text)

                iPhysicsType = CShort(xmlNode.selectSingleNode("physics/type").text)

                xmlAttrNode = xmlNode.selectSingleNode("physics/nobulletcoll")
                If Not xmlAttrNode Is Nothing Then
                    If xmlAttrNode.text = "1" Then
                        bNoBulletColl = True
                    Else
                        bNoBulletColl = False
                    End If
                Else
                    bNoBulletColl = False
                End If

                bBodyMovable = CBool(xmlNode.selectSingleNode("physics/moveable").text)

                ' Physics settings apply to the base slot and every copy, and only when applies is
                ' "1"; otherwise no bodies are created for this entry.
                If xmlNode.selectSingleNode("physics").attributes.getNamedItem("applies").text = "1" Then
                    For lS = 0 To iNumCopies
                        If sRefl = "1" Then
                            Mesh(intNumMeshes + lS).bWaterReflection = True
                        End If

                        If bPhysicsMesh = True Then
                            ' Static bodies get body type 2 and dynamic bodies get body type 1.
                            lPhyMeshes(intNumMeshes + lS) = Physics.CreateStaticMeshBody(Meshes(intNumMeshes + lS), True, False)
                            Mesh(intNumMeshes + lS).iBodyType = 2
                        Else
                            Mesh(intNumMeshes + lS).iBodyType = 1
                            If iTmp9 = 0 Then
                                lPhyMeshes(intNumMeshes + lS) = Physics.CreateMeshBody(sngMass, Meshes(intNumMeshes + lS), iPhysicsType)
                            Else
                                Dim Scale As TV_3DVECTOR = Meshes(intNumMeshes + lS).GetScale
                                lPhyMeshes(intNumMeshes + lS) = Physics.CreateMeshBody(sngMass, Meshes(intNumMeshes + lS), iPhysicsType, False)
                                ' The hinge pivot is the mesh position plus the model-center
                                ' offset, turning about the vertical axis. The l1 and l2 limits
                                ' are in degrees and are converted to radians.
                                lPhyMeshesHinge(intNumMeshes + lS) = Physics.CreateHingeJoint(lPhyMeshes(intNumMeshes + lS), -1, Math.VAdd(Meshes(intNumMeshes + lS).GetPosition, vCenter), UpgradeSupport.TV3D65TVGlobals_definst.Vector(0.0!, 1.0!, 0.0!))
                                Physics.SetHingeJointLimits(lPhyMeshesHinge(intNumMeshes + lS), True, Math.Deg2Rad(sngLimitUp), Math.Deg2Rad(sngLimitDown))
                            End If
                        End If

                        ' "-1" selects the default material group; any other text is looked up by
                        ' name.
                        If sPhysMaterial = "-1" Then
                            Physics.SetBodyMaterialGroup(lPhyMeshes(intNumMeshes + lS), Physics.GetDefaultMaterialGroup)
                        Else
                            Physics.SetBodyMaterialGroup(lPhyMeshes(intNumMeshes + lS), Physics.GetMaterialGroupByName(sPhysMaterial))
                        End If

                        Physics.SetBodyMovable(lPhyMeshes(intNumMeshes + lS), bBodyMovable)
                        If iTmp7 = 1 Then
                            Physics.SetAutoFreeze(lPhyMeshes(intNumMeshes + lS), True, sngLinThreshold, sngAngThreshold, CInt(sngFreezeStep))
                        End If
                        If iModelCenter = 1 Then
                            Physics.SetBodyCenterOfMass(lPhyMeshes(intNumMeshes + lS), vCenter)
                        End If
                        ' Buoyancy is set only when the level has water and the entry enables it,
                        ' and it is tied to WaterPlane.
                        If bLevelHasWater = True And iBuoyancy = 1 Then
                            Physics.SetBodyBuoyancy(lPhyMeshes(intNumMeshes + lS), True, sngLiqDensity, sngLinFriction, sngAngFriction, WaterPlane)
                        End If
                        Physics.EnableDebugInfo(lPhyMeshes(intNumMeshes + lS), True)
                    Next lS
                End If

                If bCheckDuplicate = True Then
                    ' Logs the id when Helper_CheckDuplicateMesh returns true, and only while
                    ' bCheckDuplicate is on; loading continues either way.
                    If Helper_CheckDuplicateMesh(iMeshID) = True Then
                        Engine.AddToLog("Duplicate mesh: " & iMeshID)
                    End If
                End If

                ' The record fields are filled for the base slot and each copy alike, so all
                ' instances share id, script and material.
                For lS = 0 To iNumCopies
                    If bNoBulletColl = True Then
                        Mesh(intNumMeshes + lS).bNoBulletColl = True
                        Meshes(intNumMeshes + lS).SetCollisionEnable(False)
                    Else
                        Mesh(intNumMeshes + lS).bNoBulletColl = False
                    End If

                    Mesh(intNumMeshes + lS).intScriptID = iScriptID
                    Mesh(intNumMeshes + lS).intId = iMeshID
                    Mesh(intNumMeshes + lS).szFileName = sMeshFile

                    If iScriptID > -1 Then
                        ' The script id is turned into an index into Scripts through
                        ' Script_Get_ScriptID.
                        Mesh(intNumMeshes + lS).Mesh_Script = Scripts(Script_Get_ScriptID(iScriptID))
                        With Mesh(intNumMeshes + lS)
                            ' A sprite id above 0 replaces SpriteMesh with a duplicate of the
                            ' sprite's mesh, tagged "-11", billboarded by the sprite's rotation
                            ' setting and hidden. Otherwise SpriteMesh is cleared.
                            If .Mesh_Script.intSpriteID > 0 Then
                                .Mesh_Script.ScriptSprite = Sprites(Sprite_Get_SpriteID(.Mesh_Script.intSpriteID))
                                .Mesh_Script.ScriptSprite.SpriteMesh = Sprites(Sprite_Get_SpriteID(.Mesh_Script.intSpriteID)).SpriteMesh.Duplicate
                                .Mesh_Script.ScriptSprite.SpriteMesh.SetTag("-11")
                                .Mesh_Script.ScriptSprite.SpriteMesh.SetBillboardType(.Mesh_Script.ScriptSprite.Sprite_Rotation)
                                .Mesh_Script.ScriptSprite.SpriteMesh.Enable(False)
                            Else
                                .Mesh_Script.ScriptSprite.SpriteMesh = Nothing
                            End If
                        End With
                    End If

                    ' The tag holds the mesh's slot number as text, so the Meshes and Mesh slot
                    ' can be found again from the engine mesh.
                    Meshes(intNumMeshes + lS).SetTag(CStr(intNumMeshes + lS))
                    ' Records where the instance starts, after all positioning above.
                    Mesh(intNumMeshes + lS).Mesh_Script.voldpos = Meshes(intNumMeshes + lS).GetPosition

                    ' Without a named material, only the force damping is set, to 1.
                    If Not sMMaterial = "" Then
                        Mesh(intNumMeshes + lS).MMaterial = Engine_GetMMaterial(sMMaterial)
                    Else : Mesh(intNumMeshes + lS).MMaterial.sngForceDamp = 1.0!
                    End If
                Next lS

                ' Moves past the base slot and its copies. Example: slot 0 with three copies moves
                ' the counter to 4.
                intNumMeshes = CShort(intNumMeshes + 1 + iNumCopies)
            End If
        Next xmlNode

        ' Indices 1 to 5000 are filled, so slot 0 of TempMesh is not set here. Each sphere is
        ' small, half-transparent green, parked far away at -10000 with collisions off.
        For lS = 1 To 5000
            TempMesh(lS) = Scene.CreateMeshBuilder
            TempMesh(lS).SetPosition(-10000.0!, -10000.0!, -10000.0!)
            TempMesh(lS).CreateSphere(0.2!, 12)
            TempMesh(lS).SetColor(UpgradeSupport.TV3D65TVGlobals_definst.RGBA(0.0!, 1.0!, 0.0!, 0.5!), True)
            TempMesh(lS).SetCollisionEnable(False)
            TempMesh(lS).SetLightingMode(CType(2, CONST_TV_LIGHTINGMODE))
            TempMesh(lS).SetBlendingMode(CType(1, CONST_TV_BLENDINGMODE))
            TempMesh(lS).SetAlphaTest(True, 0, True)
        Next lS

        ' The pool counter starts at 1, the first sphere created above.
        intFreeMesh = 1

        ' Resets the picked-mesh index to -1 once the mesh arrays have been rebuilt.
        MeshPick.iPickedMesh = -1

    End Sub

#End Region

End Module
