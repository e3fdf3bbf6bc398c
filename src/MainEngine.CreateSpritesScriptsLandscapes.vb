' Builds the level's sprites, scripts and landscapes from the XML already loaded into LevelLoader.
' Each routine selects its nodes by XPath under level/leveldata and fills one record per node in a
' module-level array. Textures come from Textures.LoadTexture, sounds from Sound_Create and
' billboards and terrain from Scene. Create_Sprites and Create_Scripts write at intNumSprites and
' intNumScripts, which they never reset, while Create_Landscape resets intNumLands itself. With
' Option Strict Off, node text is converted implicitly into the numeric, Boolean and enum fields
' it is assigned to.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports MTV3D65
Partial Module MainEngine

#Region "Landscapes"

#End Region

#Region "Sprites"

#End Region

#Region "Scripts"
#End Region

    'True for loaded custom scripts


    Private Sub Create_Sprites()


        Dim intStart As Short
        Dim SpriteNode As MSXML2.IXMLDOMNode
        Dim SpriteList As MSXML2.IXMLDOMNodeList
        SpriteList = LevelLoader.selectNodes("//level/leveldata/sprites/sprite")
        ' With no sprite nodes, Sprites keeps whatever it held before and the loop below does
        ' nothing.
        If SpriteList.length > 0 Then ReDim Sprites(SpriteList.length - 1)

        For Each SpriteNode In SpriteList
            ' Each record goes into slot intNumSprites, which is not reset here, so it must be 0
            ' on entry or the index passes the bound set by the ReDim above.
            With Sprites(intNumSprites)

                ' Every element and attribute read through .text must exist, because
                ' selectSingleNode and getNamedItem give Nothing for a missing node. Text that
                ' cannot convert to the field's type throws here and stops the whole load.
                .intSpriteID = SpriteNode.attributes.getNamedItem("id").text
                .bAnimated = SpriteNode.selectSingleNode("animated").text

                .intAnimRepeat = SpriteNode.selectSingleNode("animated").attributes.getNamedItem("repeat").text
                .sngAnimSpeed = SpriteNode.selectSingleNode("animated").attributes.getNamedItem("speed").text


                .Sprite_AttachType = SpriteNode.selectSingleNode("attach").attributes.getNamedItem("type").text
                .intAttachID = SpriteNode.selectSingleNode("attach").text

                .vSpritePos.x = CConv(SpriteNode.selectSingleNode("position/x").text)
                .vSpritePos.y = CConv(SpriteNode.selectSingleNode("position/y").text)
                .vSpritePos.z = CConv(SpriteNode.selectSingleNode("position/z").text)
                .vSpriteScale.x = CConv(SpriteNode.selectSingleNode("scale/x").text)
                .vSpriteScale.y = CConv(SpriteNode.selectSingleNode("scale/y").text)
                .vSpriteScale.z = CConv(SpriteNode.selectSingleNode("scale/z").text)
                .vSpriteRot.x = CConv(SpriteNode.selectSingleNode("rotation/x").text)
                .vSpriteRot.y = CConv(SpriteNode.selectSingleNode("rotation/y").text)
                .vSpriteRot.z = CConv(SpriteNode.selectSingleNode("rotation/z").text)

                .Sprite_Rotation = SpriteNode.selectSingleNode("rotation").attributes.getNamedItem("type").text

                .lColorkey = SpriteNode.selectSingleNode("colorkey").text
                .lAlphaTest = SpriteNode.selectSingleNode("alphatest").text


                ' The ambient sound is optional: an empty sambient element skips it. When present,
                ' its min, max, loop, ox, oy and oz attributes are all required.
                If SpriteNode.selectSingleNode("sambient").text <> "" Then
                    .sAmbient = Sound_Create(SpriteNode.selectSingleNode("sambient").text, CSng(SpriteNode.selectSingleNode("sambient").attributes.getNamedItem("min").text), CSng(SpriteNode.selectSingleNode("sambient").attributes.getNamedItem("max").text), CBool(SpriteNode.selectSingleNode("sambient").attributes.getNamedItem("loop").text), False, 128, False)
                    Sprites(intNumSprites).sAmbient.vSOffset.x = CSng(SpriteNode.selectSingleNode("sambient").attributes.getNamedItem("ox").text)
                    Sprites(intNumSprites).sAmbient.vSOffset.y = CSng(SpriteNode.selectSingleNode("sambient").attributes.getNamedItem("oy").text)
                    Sprites(intNumSprites).sAmbient.vSOffset.z = CSng(SpriteNode.selectSingleNode("sambient").attributes.getNamedItem("oz").text)
                End If

                Dim szStart As String
                Dim szEnd As String
                Dim szFileStart As String
                Dim szFileEnd As String
                Dim sCount As Short
                ' All five sequence attributes on images are read in both modes, so they must be
                ' present even when an explicit image list is used.
                szStart = SpriteNode.selectSingleNode("images").attributes.getNamedItem("seqstart").text
                szEnd = SpriteNode.selectSingleNode("images").attributes.getNamedItem("seqend").text
                szFileStart = SpriteNode.selectSingleNode("images").attributes.getNamedItem("seqfilestart").text
                szFileEnd = SpriteNode.selectSingleNode("images").attributes.getNamedItem("seqfileend").text
                sCount = SpriteNode.selectSingleNode("images").attributes.getNamedItem("seqnumlen").text
                Dim ImagesList As MSXML2.IXMLDOMNodeList
                ImagesList = SpriteNode.selectNodes("images/image")
                Dim ImageNode As MSXML2.IXMLDOMNode
                Dim Count As Short : Count = 0
                ' A seqend above zero selects numbered-sequence loading. Zero or less falls back
                ' to the listed image elements.
                If CShort(szEnd) > 0 Then 'sequence loading
                    ' Subtracting the two strings converts them to numbers. For seqstart "1" and
                    ' seqend "4", the upper bound is 4 (five slots) and the stored count is 4.
                    ReDim .lSpriteImages(szEnd - szStart + 1)
                    .intNumSpriteImages = CShort(szEnd - szStart + 1)

                    For intStart = CInt(szStart) To CInt(szEnd)
                        ' The number is appended without padding. A prefix "frame", suffix ".dds"
                        ' and intStart 3 give "frame3.dds". Frames fill slots from 0 by Count, not
                        ' by intStart.
                        .lSpriteImages(Count) = Textures.LoadTexture(szFileStart & intStart & szFileEnd, -1, -1, -1, .lColorkey)
                        Count = Count + 1

                    Next
                Else
                    ' In list mode there is one slot per image element, in document order. The
                    ' stored count is length minus one, so three images store 2.
                    ReDim .lSpriteImages(ImagesList.length - 1)
                    .intNumSpriteImages = ImagesList.length - 1
                    For Each ImageNode In ImagesList
                        .lSpriteImages(Count) = Textures.LoadTexture(ImageNode.selectSingleNode("filename").text, -1, -1, -1, .lColorkey)
                        Count = Count + 1
                    Next
                End If
                ' The billboard is created on the first frame, so at least one image must have
                ' loaded. Only the x and y scale components are passed.
                .SpriteMesh = Scene.CreateBillboard(.lSpriteImages(0), .vSpritePos.x, .vSpritePos.y, .vSpritePos.z, .vSpriteScale.x, .vSpriteScale.y, "billboard")
                .SpriteMesh.SetBillboardType(.Sprite_Rotation)
                .SpriteMesh.SetTag("-11")
                .SpriteMesh.SetCollisionEnable(False)
                ' Alpha testing is always on, with lAlphaTest as its value. Any value above zero
                ' also switches the billboard to additive alpha blending.
                .SpriteMesh.SetAlphaTest(True, .lAlphaTest)
                If .lAlphaTest > 0 Then .SpriteMesh.SetBlendingMode(CONST_TV_BLENDINGMODE.TV_BLEND_ADDALPHA)

                ' Rotations are stored in degrees in the XML and converted to radians for the
                ' mesh.
                .SpriteMesh.SetRotation(Math.Deg2Rad(.vSpriteRot.x), Math.Deg2Rad(.vSpriteRot.y), Math.Deg2Rad(.vSpriteRot.z))
                ' The sprite is created disabled, so it does not render until other code enables
                ' it.
                .SpriteMesh.Enable(False)
                ' The counter advances last, so afterwards it equals the number of sprites read.
                intNumSprites = intNumSprites + 1
            End With
        Next
    End Sub

    Private Sub Create_Scripts()
        Dim Count As Short
        Dim Count2 As Short
        Dim ActionList As MSXML2.IXMLDOMNodeList
        Dim ActionNode As MSXML2.IXMLDOMNode
        Dim TargetList As MSXML2.IXMLDOMNodeList
        Dim SpecialNode As MSXML2.IXMLDOMNode
        Dim TargetNode As MSXML2.IXMLDOMNode
        Dim PointList As MSXML2.IXMLDOMNodeList
        Dim PointNode As MSXML2.IXMLDOMNode
        Dim TextureList As MSXML2.IXMLDOMNodeList
        Dim TextureNode As MSXML2.IXMLDOMNode
        Dim ScriptList As MSXML2.IXMLDOMNodeList

        ScriptList = LevelLoader.selectNodes("//level/leveldata/scripts/script")

        If ScriptList.length > 0 Then ReDim Scripts(ScriptList.length - 1)

        Dim lPos As Integer
        Dim ScriptNode As MSXML2.IXMLDOMNode
        For Each ScriptNode In ScriptList



            ' Same slot rule as the sprites: intNumScripts is not reset here and must be 0 on
            ' entry.
            With Scripts(intNumScripts)
                .intScriptID = ScriptNode.attributes.getNamedItem("id").text
                ' Every script starts inactive, whatever its trigger.
                .bActive = False
                .Script_Trigger = ScriptNode.selectSingleNode("trigger").attributes.getNamedItem("type").text
                .intTriggerValue = ScriptNode.selectSingleNode("trigger").text
                ActionList = ScriptNode.selectNodes("actions/action")
                ' Both action arrays are sized to the action count. A script with no actions gets
                ' empty arrays.
                ReDim .Script_Action(ActionList.length - 1)
                ReDim .Script_ActionMoveType(ActionList.length - 1)
                Count = 0
                For Each ActionNode In ActionList

                    .Script_Action(Count) = CShort(ActionNode.text)
                    ' The movetype attribute is required on every action.
                    .Script_ActionMoveType(Count) = ActionNode.attributes.getNamedItem("movetype").text
                    Count = Count + 1
                Next
                .vCoordinate.x = CConv(ScriptNode.selectSingleNode("coordinate/x").text)
                .vCoordinate.y = CConv(ScriptNode.selectSingleNode("coordinate/y").text)
                .vCoordinate.z = CConv(ScriptNode.selectSingleNode("coordinate/z").text)
                TargetList = ScriptNode.selectNodes("targets/target")
                ReDim .Script_Target(TargetList.length - 1)
                ReDim .szTargetValue(TargetList.length - 1)
                ReDim .szSpecial(TargetList.length - 1)
                Count = 0
                ' Targets pair with actions by position: target i checks Script_Action(i). A
                ' script therefore needs at least as many actions as targets.
                For Each TargetNode In TargetList
                    .Script_Target(Count) = TargetNode.attributes.getNamedItem("type").text
                    .szTargetValue(Count) = TargetNode.text

                    ' The special attribute is optional. When getNamedItem returns Nothing, that
                    ' szSpecial entry keeps its default.
                    SpecialNode = TargetNode.attributes.getNamedItem("special")
                    If Not SpecialNode Is Nothing Then
                        .szSpecial(Count) = SpecialNode.text
                    End If

                    ' For a custom-script action, a target value of 1 to 10 marks that slot of
                    ' bCustomScriptLoaded. The string is compared numerically, so "3" marks slot
                    ' 3, while "11" or "0" marks nothing.
                    If .Script_Action(Count) = ENUM_Script_Action.ACustomScript Then
                        If .szTargetValue(Count) = 1 Then bCustomScriptLoaded(1) = True
                        If .szTargetValue(Count) = 2 Then bCustomScriptLoaded(2) = True
                        If .szTargetValue(Count) = 3 Then bCustomScriptLoaded(3) = True
                        If .szTargetValue(Count) = 4 Then bCustomScriptLoaded(4) = True
                        If .szTargetValue(Count) = 5 Then bCustomScriptLoaded(5) = True
                        If .szTargetValue(Count) = 6 Then bCustomScriptLoaded(6) = True
                        If .szTargetValue(Count) = 7 Then bCustomScriptLoaded(7) = True
                        If .szTargetValue(Count) = 8 Then bCustomScriptLoaded(8) = True
                        If .szTargetValue(Count) = 9 Then bCustomScriptLoaded(9) = True
                        If .szTargetValue(Count) = 10 Then bCustomScriptLoaded(10) = True


                    End If
                    Count = Count + 1
                Next
                .Script_Limit = ScriptNode.selectSingleNode("limit").attributes.getNamedItem("type").text
                ' Limit, repeat, delay, speed and force go through CConv, while the condition and
                ' cascade fields below convert implicitly from their text.
                .intLimitValue = CConv(ScriptNode.selectSingleNode("limit").text)
                .intRepeat = CConv(ScriptNode.selectSingleNode("repeat").text)
                .sngDelay = CConv(ScriptNode.selectSingleNode("delay").text)
                .intSpeed = CConv(ScriptNode.selectSingleNode("speed").text)
                .intForce = CConv(ScriptNode.selectSingleNode("force").text)
                .intCondValue = ScriptNode.selectSingleNode("condition").text
                .Script_ConditionType = ScriptNode.selectSingleNode("condition").attributes.getNamedItem("type").text
                ' The cascade element needs type, trigger, target and delay attributes in addition
                ' to its own text value.
                .Script_Cascade = ScriptNode.selectSingleNode("cascade").attributes.getNamedItem("type").text
                .Script_CascadeTrigger = ScriptNode.selectSingleNode("cascade").attributes.getNamedItem("trigger").text
                .Script_CascadeTarget = ScriptNode.selectSingleNode("cascade").attributes.getNamedItem("target").text
                .intCascadeDelay = ScriptNode.selectSingleNode("cascade").attributes.getNamedItem("delay").text
                .intCascadeValue = ScriptNode.selectSingleNode("cascade").text
                .intSpriteID = ScriptNode.selectSingleNode("sprite").text
                .szText1 = ScriptNode.selectSingleNode("text1").text
                .szText2 = ScriptNode.selectSingleNode("text2").text
                If ScriptNode.selectSingleNode("sambient").text <> "" Then
                    Dim bCamera As Boolean
                    bCamera = False
                    ' And binds tighter than Or, so a first target value of "-1" sets bCamera for
                    ' any target type, while "0" sets it only with a TaPlayer target. This reads
                    ' index 0, so the script needs at least one target.
                    If Scripts(intNumScripts).szTargetValue(0) = "-1" Or Scripts(intNumScripts).szTargetValue(0) = "0" And Scripts(intNumScripts).Script_Target(0) = ENUM_Script_Target.TaPlayer Then bCamera = True
                    Dim lMin As Single
                    lMin = CSng(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("min").text)
                    ' In this single-line If, both assignments run only when min is -1. For
                    ' example, min "-1" becomes 500 with bCamera forced True, and min "200" stays
                    ' 200.
                    If lMin = -1 Then lMin = 500 : bCamera = True
                    .sAmbient = Sound_Create(ScriptNode.selectSingleNode("sambient").text, lMin, CSng(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("max").text), CBool(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("loop").text), bCamera, 128, False)
                    Scripts(intNumScripts).sAmbient.vSOffset.x = CSng(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("ox").text)
                    Scripts(intNumScripts).sAmbient.vSOffset.y = CSng(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("oy").text)
                    Scripts(intNumScripts).sAmbient.vSOffset.z = CSng(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("oz").text)

                    ' The start attribute is required whenever an ambient sound is given.
                    Scripts(intNumScripts).Script_SoundStart = CShort(ScriptNode.selectSingleNode("sambient").attributes.getNamedItem("start").text)

                End If
                PointList = ScriptNode.selectNodes("cruisepoints/position")
                ' Without cruise points, intCruisePointNum keeps the 0 from the ReDim of Scripts
                ' and vCruisePoints stays unallocated.
                If PointList.length > 0 Then
                    .intCruisePointNum = PointList.length
                    ReDim .vCruisePoints(PointList.length - 1)
                    Count2 = 0
                    For Each PointNode In PointList
                        .vCruisePoints(Count2).x = CConv(PointNode.selectSingleNode("x").text)
                        .vCruisePoints(Count2).y = CConv(PointNode.selectSingleNode("y").text)
                        .vCruisePoints(Count2).z = CConv(PointNode.selectSingleNode("z").text)

                        Count2 = Count2 + 1
                    Next
                End If

                TextureList = ScriptNode.selectNodes("texturechange/texture")
                Count2 = 0
                For Each TextureNode In TextureList
                    ' bChangeTextures is set only inside the loop, so it stays False for a script
                    ' without texture elements.
                    .bChangeTextures = True
                    ' The array is resized to the full texture count on every pass. Preserve keeps
                    ' the entries already loaded, so the size stays the same after the first pass.
                    ReDim Preserve .lTextures(TextureList.length - 1)

                    ReDim Preserve .lTexturesGroup(TextureList.length - 1)

                    .lTextures(Count2) = Textures.LoadTexture(TextureNode.text)
                    ' Each texture element needs a group attribute holding an integer.
                    .lTexturesGroup(Count2) = CInt(TextureNode.attributes.getNamedItem("group").text)

                    Count2 = Count2 + 1
                Next

                intNumScripts = intNumScripts + 1

            End With
        Next
    End Sub

    Private Sub Create_Landscape()

        Dim LandscapeList As MSXML2.IXMLDOMNodeList
        LandscapeList = LevelLoader.selectNodes("//level/leveldata/landscapes/landscape")

        Dim n As Integer
        Dim HeightMap As Integer
        Dim Expand As Integer
        Dim Detail As Integer
        Dim LandscapeNode As MSXML2.IXMLDOMNode

        ' Unlike the sprite and script counters, this one is reset here, so repeated calls refill
        ' from slot 0.
        intNumLands = 0
        Dim sTemp As String
        Dim PagingNode As MSXML2.IXMLDOMNode
        Dim PassableList As MSXML2.IXMLDOMNodeList
        Dim PassableNode As MSXML2.IXMLDOMNode
        Dim x As Integer
        Dim Z As Integer
        Dim phyID As Integer

        Dim LandscapeNo As Short
        Dim LandscapeNo2 As Short

        If LandscapeList.length > 0 Then

            ' All three arrays are sized to every landscape node, but only nodes with load="1"
            ' fill slots, packed in order. Flags 1, 0, 1 fill slots 0 and 1 and leave slot 2 at
            ' its default.
            ReDim lPhyLandscapes(LandscapeList.length - 1)
            ReDim Landscapes(LandscapeList.length - 1)
            ReDim Landscape(LandscapeList.length - 1)

            For Each LandscapeNode In LandscapeList
                If LandscapeNode.attributes.getNamedItem("load").text = "1" Then
                    Landscapes(intNumLands) = Scene.CreateLandscape(intNumLands)
                    HeightMap = Textures.LoadTexture(LandscapeNode.selectSingleNode("landtextures/heightmap").text)
                    Detail = Textures.LoadTexture(LandscapeNode.selectSingleNode("landtextures/detail").text)
                    Expand = Textures.LoadTexture(LandscapeNode.selectSingleNode("landtextures/expand").text)
                    Landscapes(intNumLands).SetAffineLevel(CONST_TV_LANDSCAPE_AFFINE.TV_AFFINE_LOW)
                    ' Terrain is generated from the heightmap path text rather than from a loaded
                    ' texture handle. Precision is passed as a Short, and width and height convert
                    ' implicitly.
                    Landscapes(intNumLands).GenerateTerrain(LandscapeNode.selectSingleNode("landtextures/heightmap").text, CShort(LandscapeNode.selectSingleNode("precision").text), LandscapeNode.selectSingleNode("dimensions/width").text, LandscapeNode.selectSingleNode("dimensions/height").text, CConv(LandscapeNode.selectSingleNode("position/x").text), CConv(LandscapeNode.selectSingleNode("position/y").text), CConv(LandscapeNode.selectSingleNode("position/z").text), True)
                    ' The expand texture is spread over the terrain range given by minx, minz,
                    ' maxx and maxz.
                    Landscapes(intNumLands).ExpandTexture(Expand, CInt(LandscapeNode.selectSingleNode("terrain/minx").text), LandscapeNode.selectSingleNode("terrain/minz").text, CInt(LandscapeNode.selectSingleNode("terrain/maxx").text), LandscapeNode.selectSingleNode("terrain/maxz").text, True)
                    Landscapes(intNumLands).SetDetailTexture(Detail)
                    Landscapes(intNumLands).SetDetailTextureScale(LandscapeNode.selectSingleNode("landtextures/detail").attributes.getNamedItem("tu").text, LandscapeNode.selectSingleNode("landtextures/detail").attributes.getNamedItem("tv").text)
                    Landscapes(intNumLands).SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                    ' The light material is looked up by the name given in lightmaterial.
                    Landscapes(intNumLands).SetMaterial(TV3D65TVGlobals_definst.GetMat(LandscapeNode.selectSingleNode("lightmaterial").text))
                    Landscapes(intNumLands).SetScale(CConv(LandscapeNode.selectSingleNode("scale/x").text), CConv(LandscapeNode.selectSingleNode("scale/y").text), CConv(LandscapeNode.selectSingleNode("scale/z").text))

                    PagingNode = LandscapeNode.attributes.getNamedItem("paging")

                    With Landscapes(intNumLands)
                        PassableList = LandscapeNode.selectNodes("holes/hole")

                        ' Holes are enabled even when no hole elements exist. Each hole at integer
                        ' x and z is made passable.
                        .EnableTerrainHoles(True)
                        For Each PassableNode In PassableList
                            x = CInt(PassableNode.attributes.getNamedItem("x").text)
                            Z = CInt(PassableNode.attributes.getNamedItem("z").text)
                            .SetTerrainHole(x, Z, CONST_TV_LANDSCAPE_HOLETYPE.TV_HOLE_PASSABLE)
                        Next
                    End With

                    ' A static physics body is built only when applies is "1". Otherwise that slot
                    ' of lPhyLandscapes keeps its default.
                    If LandscapeNode.selectSingleNode("physics").attributes.getNamedItem("applies").text = "1" Then
                        lPhyLandscapes(intNumLands) = Physics.CreateStaticTerrainBody(Landscapes(intNumLands))
                    End If


                    sTemp = LandscapeNode.selectSingleNode("waterreflection").text
                    ' The flag is only ever set to True. Any other text leaves the False from the
                    ' ReDim.
                    If sTemp = "1" Then Landscape(intNumLands).bWaterReflection = True

                    ' The material group goes only to a body created above for this landscape.
                    sTemp = LandscapeNode.selectSingleNode("physics/physicmaterial").text
                    ' The name lookup runs for every loaded landscape, so physics/physicmaterial
                    ' must exist even when applies is not "1".
                    phyID = Physics.GetMaterialGroupByName(sTemp)
                    If LandscapeNode.selectSingleNode("physics").attributes.getNamedItem("applies").text = "1" Then
                        Physics.SetBodyMaterialGroup(lPhyLandscapes(intNumLands), phyID)
                        phyID = Physics.GetBodyMaterialGroup(lPhyLandscapes(intNumLands))
                    End If


                    ' The counter advances only for loaded nodes, so it ends as the number of
                    ' landscapes actually created.
                    intNumLands = intNumLands + 1

                End If
            Next
        End If

        For LandscapeNo = 0 To intNumLands - 1
            For LandscapeNo2 = 0 To intNumLands - 1
                If LandscapeNo <> LandscapeNo2 Then

                End If
            Next
        Next

    End Sub

End Module
