' Builds a level's sky, fog, lights, sun and water, and its instanced mini-meshes, from the XML
' document already held in LevelLoader. Create_Atmosphere walks every atmosphere node and writes
' its results into module fields such as AtmosFog, WaterFog, the sun flags, the water corners and
' the underwater shader and surface, so that other code can read them later. Create_MiniMeshes
' reads the minimesh nodes and fills the MiniMeshes and MiniMesh arrays side by side, using
' intNumMiniMeshes as the shared index and count. When a mini-mesh is placed on terrain, the
' matching Landscapes entry must already exist before Create_MiniMeshes runs.
Imports System.Math, System.IO
Imports VB = Microsoft.VisualBasic
Imports MSXML2.DOMDocument
Imports MTV3D65
Imports MTV3D65.TVEngine

Partial Module MainEngine


    ''' <summary>
    ''' The underwater shader and its render surface are created only when the level has water. The
    ''' surface's engine index is kept in WaterRSUWID so it can be looked up without the object.
    ''' </summary>
    Private WaterShaderUW As TVShader
    Private WaterRSUW As TVRenderSurface
    Private WaterRSUWID As Integer

    ''' <summary>
    ''' Runs in parallel with MiniMeshes and shares the same index. Create_MiniMeshes sets only
    ''' bWaterReflection here, and only to True, so every other entry keeps the default False it got
    ''' from ReDim.
    ''' </summary>
    Private MiniMesh() As MiniMeshType


    ''' <summary>
    ''' A scratch builder used only as the load source for one mini-mesh at a time. It is destroyed
    ''' right after CreateFromMesh.
    ''' </summary>
    Private MiniMeshTemp As TVMesh

    ''' <summary>
    ''' bLevelHasFog and AtmosFog.Enabled are set together from the fog node's hasfog attribute.
    ''' Only the exact text "1" counts as fog.
    ''' </summary>
    Private bLevelHasFog As Boolean
    Private bLevelHasWaterFog As Boolean
    ''' <summary>
    ''' Both flags are parsed with CBool from attribute text, so "1"/"0" and "True"/"False" are all
    ''' accepted. The blinder flag is read only when the level has a sun, so otherwise it keeps its
    ''' earlier value.
    ''' </summary>
    Private bLevelHasSun, bLevelHasSunBlinder As Boolean

    ''' <summary>
    ''' The water altitude is stored as a Short, so any fraction is rounded away here. AddFloor, by
    ''' contrast, reads the altitude straight from the XML.
    ''' </summary>
    Private intWaterLevel As Short
    ''' <summary>
    ''' Corners of the water floor. The x field holds the XML x value and the y field holds the XML
    ''' z value, for example x1=0, z1=-50 gives vWater1 = (0, -50).
    ''' </summary>
    Private vWater1, vWater2 As TV_2DVECTOR

    Private radius As Single

    ''' <summary>
    ''' Receives a copy of the sun's XML position whenever the level has a sun.
    ''' </summary>
    Private vTempPos As TV_3DVECTOR 'dummy for deleting transparent spehre colissions

    ''' <summary>
    ''' Both records are filled from XML. AtmosFog.Enabled reflects the hasfog flag.
    ''' WaterFog.Enabled is left False on both branches, so only bLevelHasWaterFog shows whether
    ''' WaterFog holds real level values.
    ''' </summary>
    Private AtmosFog, WaterFog As FogType

    Private dtLastTime As Date


    Private Sub Create_Atmosphere()
        Dim xnSky As MSXML2.IXMLDOMNodeList
        Dim xnLights As MSXML2.IXMLDOMNodeList
        Dim xnSingleLight As MSXML2.IXMLDOMNode
        Dim xnSingleSky As MSXML2.IXMLDOMNode

        ' The "//" path matches every atmosphere element. Each match runs the whole setup again,
        ' so later nodes overwrite the skybox, fog, sun and water, while lights keep piling up.
        xnSky = LevelLoader.selectNodes("//level/leveldata/atmosphere")


        '.....weather.....
        'via xml file

        Dim intLightCount As Integer
        ' intLightCount is not reset between atmosphere nodes. intLightIndex is reset before each
        ' light.
        Dim intLightIndex As Integer
        Dim intFrontTex, intBackTex, intLeftTex, intRightTex, intUpTex, intDownTex As Object
        Dim intSunTex As Integer
        Dim intSpecular As Single


        For Each xnSingleSky In xnSky

            '.....skybox.....
            'via xml file
            intFrontTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("skybox/texture/front").text)
            intBackTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("skybox/texture/back").text)
            intLeftTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("skybox/texture/left").text)
            intRightTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("skybox/texture/right").text)
            intUpTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("skybox/texture/top").text)
            intDownTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("skybox/texture/bottom").text)

            ' The argument order is front, back, left, right, top, bottom, matching the XML
            ' element names loaded just above.
            Atmosphere.SkyBox_SetTexture(intFrontTex, intBackTex, intLeftTex, intRightTex, intUpTex, intDownTex)
            Atmosphere.SkyBox_SetScale(CConv(xnSingleSky.selectSingleNode("skybox/scale/x").text), CConv(xnSingleSky.selectSingleNode("skybox/scale/y").text), CConv(xnSingleSky.selectSingleNode("skybox/scale/z").text))
            Atmosphere.SkyBox_Enable(True)


            '.....fog......
            If xnSingleSky.selectSingleNode("fog").attributes.getNamedItem("hasfog").text = "1" Then
                bLevelHasFog = True
                AtmosFog.Algo = CShort(xnSingleSky.selectSingleNode("fog/fogtype/algorithm").text)
                AtmosFog.type = CShort(xnSingleSky.selectSingleNode("fog/fogtype/type").text)
                AtmosFog.Color.r = CConv(xnSingleSky.selectSingleNode("fog/colour/r").text)
                AtmosFog.Color.g = CConv(xnSingleSky.selectSingleNode("fog/colour/g").text)
                AtmosFog.Color.b = CConv(xnSingleSky.selectSingleNode("fog/colour/b").text)
                ' Start and End get the raw node text and rely on implicit conversion to the field
                ' type, whereas the other values go through CConv.
                AtmosFog.Start = xnSingleSky.selectSingleNode("fog/fogparameters/start").text
                AtmosFog.End_Renamed = xnSingleSky.selectSingleNode("fog/fogparameters/end").text
                AtmosFog.Density = CConv(xnSingleSky.selectSingleNode("fog/fogparameters/density").text)
                AtmosFog.Enabled = True
            Else 'Do NOT set DEFAULT FOG!!!!!!!!!! "enabled" variable will solve this....
                bLevelHasFog = False
                AtmosFog.Enabled = False
                ' Only this branch touches the engine's fog directly. The other branch just
                ' records the values in AtmosFog for later use.
                Atmosphere.Fog_Enable(False)
            End If

            '.....lights.....
            'via xml file

            '!!!!ALWAYS DO ONLY ONE DIRECTIONAL LIGHT WITH SPECULAR MID: specular is MID!!!!!

            xnLights = xnSingleSky.selectNodes("lights/light")
            For Each xnSingleLight In xnLights
                intSpecular = CConv(xnSingleLight.selectSingleNode("specular").text)
                ' The global specular switch is reset for every light, so the last light decides
                ' it. For example, specular 0.5 followed by 0 leaves specular lighting off.
                If intSpecular > 0 Then Lights.SetSpecularLighting(True) Else Lights.SetSpecularLighting(False)
                ' An unrecognised type attribute matches no Case, so the index stays -1 and the
                ' light is neither counted nor enabled.
                intLightIndex = -1

                Select Case xnSingleLight.attributes.getNamedItem("type").text
                    Case "directional"
                        ' The optional argument before the specular value is left blank, so the
                        ' engine default is used for it.
                        intLightIndex = Lights.CreateDirectionalLight(TV3D65TVGlobals_definst.Vector(CConv(xnSingleLight.selectSingleNode("direction/x").text), CConv(xnSingleLight.selectSingleNode("direction/y").text), CConv(xnSingleLight.selectSingleNode("direction/z").text)), CConv(xnSingleLight.selectSingleNode("colour/r").text), CConv(xnSingleLight.selectSingleNode("colour/g").text), CConv(xnSingleLight.selectSingleNode("colour/b").text), , intSpecular)
                    Case "point"
                        intLightIndex = Lights.CreatePointLight(TV3D65TVGlobals_definst.Vector(CConv(xnSingleLight.selectSingleNode("direction/x").text), CConv(xnSingleLight.selectSingleNode("direction/y").text), CConv(xnSingleLight.selectSingleNode("direction/z").text)), CConv(xnSingleLight.selectSingleNode("colour/r").text), CConv(xnSingleLight.selectSingleNode("colour/g").text), CConv(xnSingleLight.selectSingleNode("colour/b").text), CConv(xnSingleLight.selectSingleNode("radius").text), , intSpecular)
                    Case "spot"
                        ' A spot light reads both position and direction vectors, then radius, phi
                        ' and theta, in that order.
                        intLightIndex = Lights.CreateSpotLight(TV3D65TVGlobals_definst.Vector(CConv(xnSingleLight.selectSingleNode("position/x").text), CConv(xnSingleLight.selectSingleNode("position/y").text), CConv(xnSingleLight.selectSingleNode("position/z").text)), TV3D65TVGlobals_definst.Vector(CConv(xnSingleLight.selectSingleNode("direction/x").text), CConv(xnSingleLight.selectSingleNode("direction/y").text), CConv(xnSingleLight.selectSingleNode("direction/z").text)), CConv(xnSingleLight.selectSingleNode("colour/r").text), CConv(xnSingleLight.selectSingleNode("colour/g").text), CConv(xnSingleLight.selectSingleNode("colour/b").text), CConv(xnSingleLight.selectSingleNode("radius").text), CConv(xnSingleLight.selectSingleNode("phi").text), CConv(xnSingleLight.selectSingleNode("theta").text), , intSpecular)
                End Select

                ' Only lights that received a valid engine index are counted and switched on.
                If intLightIndex >= 0 Then
                    intLightCount += 1

                    ' Each created light gets a white specular colour, whatever colour the XML
                    ' gives.
                    Lights.SetLightSpecularColor(intLightIndex, 1, 1, 1)

                    Lights.EnableLight(intLightIndex, True)
                    Lights.SetLightProperties(intLightIndex, True, True, False)
                End If
            Next xnSingleLight

            '....checking if all lights have been set off....
            Lights.SetGlobalAmbient(0, 0, 0)
            ' Ambient is forced to black, then raised to full white only when no light has been
            ' created yet. Zero light nodes therefore still give a lit scene instead of a black
            ' one.
            If intLightCount = 0 Then Lights.SetGlobalAmbient(1, 1, 1)

            '###earth 'sun'#####

            '.....sun.....(spot)
            'via xml file (hasSun-bool NEEDED, as not ALL levels will have a sun)
            bLevelHasSun = CBool(xnSingleSky.selectSingleNode("sun").attributes.getNamedItem("hassun").text)

            If bLevelHasSun = True Then

                bLevelHasSunBlinder = CBool(xnSingleSky.selectSingleNode("sun").attributes.getNamedItem("blinder").text)

                intSunTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("sun/texture").text, , , , CType(-327764, CONST_TV_COLORKEY))
                Atmosphere.Sun_SetTexture(intSunTex)
                Atmosphere.Sun_SetBillboardSize(CConv(xnSingleSky.selectSingleNode("sun/size").text))
                ' The blending mode comes from the XML as a number and is passed through CConv,
                ' not as a named engine constant.
                Atmosphere.Sun_SetBlendingMode(CConv(xnSingleSky.selectSingleNode("sun/blending").text))
                Atmosphere.Sun_SetPosition(CConv(xnSingleSky.selectSingleNode("sun/position/x").text), CConv(xnSingleSky.selectSingleNode("sun/position/y").text), CConv(xnSingleSky.selectSingleNode("sun/position/z").text))
                Atmosphere.Sun_SetColor(CConv(xnSingleSky.selectSingleNode("sun/colour/r").text), CConv(xnSingleSky.selectSingleNode("sun/colour/g").text), CConv(xnSingleSky.selectSingleNode("sun/colour/b").text), CConv(xnSingleSky.selectSingleNode("sun/colour/a").text))

                Atmosphere.Sun_Enable(True)

                ' The same XML position given to Sun_SetPosition is copied into vTempPos component
                ' by component.
                vTempPos.x = CConv(xnSingleSky.selectSingleNode("sun/position/x").text)
                vTempPos.y = CConv(xnSingleSky.selectSingleNode("sun/position/y").text)
                vTempPos.z = CConv(xnSingleSky.selectSingleNode("sun/position/z").text)
            End If

            '.....water......
            'via xml file

            bLevelHasWater = CBool(xnSingleSky.selectSingleNode("water").attributes.getNamedItem("haswater").text)
            If bLevelHasWater = True Then


                Dim intWaterTex, intWaterMeshTex As Integer

                intWaterMeshTex = Textures.LoadTexture(xnSingleSky.selectSingleNode("water/watertextures/meshtexture").text)
                ' The DUDV texture feeds the shader path further down. The mesh texture is used by
                ' the fixed-function path.
                intWaterTex = Textures.LoadDUDVTexture(xnSingleSky.selectSingleNode("water/watertextures/dudtexture").text, , , , 256)
                intWaterLevel = CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/altitude").text)

                vWater1.x = CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/x1").text)
                vWater1.y = CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/z1").text)
                vWater2.x = CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/x2").text)
                vWater2.y = CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/z2").text)

                WaterMesh = Scene.CreateMeshBuilder()
                ' The floor spans the two corner points at the given altitude, with tiling factors
                ' 1 and 1.
                WaterMesh.AddFloor(intWaterMeshTex, CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/x1").text), CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/z1").text), CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/x2").text), CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/z2").text), CConv(xnSingleSky.selectSingleNode("water/watermesh/dimensions/altitude").text), 1, 1, False)
                WaterMesh.SetTag("-133")

                ' Collision is enabled on the water floor, so collision queries against the scene
                ' can hit it.
                WaterMesh.SetCollisionEnable(True)


                'water fog
                'via xml!!!!
                bLevelHasWaterFog = CBool(xnSingleSky.selectSingleNode("water/waterfog").attributes.getNamedItem("haswaterfog").text)
                If bLevelHasWaterFog = True Then
                    WaterFog.Algo = CShort(xnSingleSky.selectSingleNode("water/waterfog/fogtype/algorithm").text)
                    WaterFog.type = CShort(xnSingleSky.selectSingleNode("water/waterfog/fogtype/type").text)
                    WaterFog.Color.r = CConv(xnSingleSky.selectSingleNode("water/waterfog/colour/r").text)
                    WaterFog.Color.g = CConv(xnSingleSky.selectSingleNode("water/waterfog/colour/g").text)
                    WaterFog.Color.b = CConv(xnSingleSky.selectSingleNode("water/waterfog/colour/b").text)

                    WaterFog.Start = xnSingleSky.selectSingleNode("water/waterfog/fogparameters/start").text
                    WaterFog.End_Renamed = xnSingleSky.selectSingleNode("water/waterfog/fogparameters/end").text

                    WaterFog.Density = CConv(xnSingleSky.selectSingleNode("water/waterfog/fogparameters/density").text)

                    ' Even with haswaterfog set, the values are stored with Enabled left False.
                    WaterFog.Enabled = False

                    'creating under water fog....
                    '...applied in game while camera jumps under water
                Else
                    WaterFog.Enabled = False
                End If

                ' The reflection plane is read from its own XML elements and is not derived from
                ' the floor altitude, so the data must keep the two consistent.
                WaterPlane.Dist = CConv(xnSingleSky.selectSingleNode("water/waterplane/dist").text)
                WaterPlane.Normal = TV3D65TVGlobals_definst.Vector(CConv(xnSingleSky.selectSingleNode("water/waterplane/normal/x").text), CConv(xnSingleSky.selectSingleNode("water/waterplane/normal/y").text), CConv(xnSingleSky.selectSingleNode("water/waterplane/normal/z").text))


                ' Without the water shader, the water is drawn with an alpha test at reference 50,
                ' the mesh texture, back-face culling and the material named "watermat". GetMat
                ' finds that material by name.
                If EngineSettings.bWaterShader = False Then

                    WaterMesh.SetLightingMode(CType(2, CONST_TV_LIGHTINGMODE))
                    WaterMesh.SetAlphaTest(True, 50, True)
                    WaterMesh.SetBlendingMode(CType(1, CONST_TV_BLENDINGMODE))
                    WaterMesh.SetTexture(intWaterMeshTex)
                    WaterMesh.SetCullMode(CONST_TV_CULLING.TV_BACK_CULL)
                    WaterMesh.SetMaterial(TV3D65TVGlobals_definst.GetMat("watermat"))

                Else

                    ' The shader path textures the mesh with the DUDV map loaded above.
                    WaterMesh.SetTexture(intWaterTex)


                    ' The width node is used for both dimensions, so the reflection surfaces are
                    ' square. For example, width 512 gives 512x512.
                    WaterRSurface1 = Scene.CreateRenderSurface(CConv(xnSingleSky.selectSingleNode("water/rendersurface/width").text), CConv(xnSingleSky.selectSingleNode("water/rendersurface/width").text), True, CType(-1, CONST_TV_RENDERSURFACEFORMAT))
                    WaterRSurface2 = Scene.CreateRenderSurface(CConv(xnSingleSky.selectSingleNode("water/rendersurface/width").text), CConv(xnSingleSky.selectSingleNode("water/rendersurface/width").text), True, CType(-1, CONST_TV_RENDERSURFACEFORMAT))

                    GFXEffects.SetWaterReflection(WaterMesh, WaterRSurface1, WaterRSurface2, 0, WaterPlane)

                    ' The same reflcolour node feeds both colour arguments. The last argument is
                    ' read from the element spelled "frensel".
                    GFXEffects.SetWaterReflectionColor(WaterMesh, TV3D65TVGlobals_definst.TVColor(CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/r").text), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/g").text), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/b").text), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/a").text)), TV3D65TVGlobals_definst.TVColor(CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/r").text), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/g").text), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/b").text), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/reflcolour/a").text)), CConv(xnSingleSky.selectSingleNode("water/reflectioncolour/frensel").text))

                End If


                ' Created whenever the level has water, whatever the bWaterShader setting. Width
                ' and height are left at the engine defaults.
                WaterRSUW = Scene.CreateRenderSurfaceEx(, , CONST_TV_RENDERSURFACEFORMAT.TV_FMT_A8R8G8B8, True, True, 1)
                WaterRSUWID = WaterRSUW.GetIndex()

                WaterShaderUW = Scene.CreateShader()
                ' The effect path is relative, so it resolves against the process working
                ' directory.
                WaterShaderUW.CreateFromEffectFile("shaders\underwater.fx")


            End If


        Next xnSingleSky


        EngineSettings.bDOF = False
        If EngineSettings.bDOF = True Then
            DOFSurface1 = Scene.CreateRenderSurface(512, 512, True, CType(-1, CONST_TV_RENDERSURFACEFORMAT))
            GFXEffects.InitDepthOfField(4, DOFSurface1)
            GFXEffects.SetDepthOfFieldParameters(100, 100, 0.4)
        End If


        EngineSettings.bGlow = False
        If EngineSettings.bGlow = True Then
            GlowRSurface1 = Scene.CreateRenderSurface(512, 512, True, CType(-1, CONST_TV_RENDERSURFACEFORMAT))
            GFXEffects.InitGlowEffect(GlowRSurface1)
            GFXEffects.SetGlowParameters(New TV_COLOR(0.3, 0.3, 0.3, 0.6), 2, 0.5)
            'reducing threshold color says nothing, only strength of lighting creates a glow, else no...
            'added light source like sun, will lead to a natural glow....
            'colored glow is less performant....
        End If

    End Sub


    '.....minimeshes.....
    Private Sub Create_MiniMeshes()
        ' Creates one instanced mini-mesh for each minimesh node whose load attribute is "1". Each
        ' instance gets its position, optionally snapped onto a landscape, and then its scale and
        ' rotation, matched by order.
        Dim xnMeshes As MSXML2.IXMLDOMNodeList
        Dim xnSingleMesh As MSXML2.IXMLDOMNode

        Dim XMLMeshBonePositions As MSXML2.IXMLDOMNodeList
        Dim xnSinglePosition As MSXML2.IXMLDOMNode

        Dim XMLMeshBoneRotations As MSXML2.IXMLDOMNodeList
        Dim xnSingleRotation As MSXML2.IXMLDOMNode

        Dim XMLMeshBoneScales As MSXML2.IXMLDOMNodeList
        Dim xnSingleScale As MSXML2.IXMLDOMNode

        Dim shorNumPositions As Short
        Dim shorLandHeight As Short
        Dim shorLandClearance As Short
        Dim shorMiniMeshTransparency As Short
        Dim shorPositionCounter, shorNumOfMiniMeshes As Short

        xnMeshes = LevelLoader.selectNodes("//level/leveldata/minimeshes/minimesh")


        ' intNumMiniMeshes counts only meshes that are actually loaded, and it is the slot index
        ' for both arrays.
        intNumMiniMeshes = 0

        shorNumOfMiniMeshes = xnMeshes.length

        If shorNumOfMiniMeshes > 0 Then
            ' ReDim to the node count gives count+1 slots. For example, three nodes with one set
            ' to load="0" gives slots 0 to 3, with slots 0 and 1 filled and intNumMiniMeshes
            ' ending at 2.
            ReDim MiniMeshes(shorNumOfMiniMeshes), MiniMesh(shorNumOfMiniMeshes)

            For Each xnSingleMesh In xnMeshes

                XMLMeshBonePositions = xnSingleMesh.selectNodes("positions/position")
                ' Holds the last position index. Adding one back gives the instance count, so five
                ' positions means CreateMiniMesh(5).
                shorNumPositions = XMLMeshBonePositions.length - 1
                ' landheight is an index into Landscapes. A value of -1 or lower keeps each
                ' position's XML y unchanged.
                shorLandHeight = xnSingleMesh.attributes.getNamedItem("landheight").text
                shorMiniMeshTransparency = xnSingleMesh.selectSingleNode("alphatest").text
                ' The y attribute is a clearance added on top of the terrain height. It is used
                ' only when landheight selects a landscape.
                shorLandClearance = CShort(xnSingleMesh.attributes.getNamedItem("y").text)

                ' Skipped nodes do not advance intNumMiniMeshes, so later meshes move down into
                ' the free slot.
                If xnSingleMesh.attributes.getNamedItem("load").text = "1" Then

                    Scene.SetAutoTransColor(CInt(xnSingleMesh.selectSingleNode("colorkey").text), False)

                    MiniMeshTemp = Scene.CreateMeshBuilder()


                    ' Only the types "x" and "tvm" load a file. Any other type leaves the builder
                    ' empty before CreateFromMesh.
                    If xnSingleMesh.selectSingleNode("filename").attributes.getNamedItem("type").text = "x" Then
                        MiniMeshTemp.LoadXFile(xnSingleMesh.selectSingleNode("filename").text)
                    ElseIf xnSingleMesh.selectSingleNode("filename").attributes.getNamedItem("type").text = "tvm" Then
                        MiniMeshTemp.LoadTVM(xnSingleMesh.selectSingleNode("filename").text)
                    End If


                    If xnSingleMesh.selectSingleNode("waterreflection").text = "1" Then MiniMesh(intNumMiniMeshes).bWaterReflection = True
                    ' Engine names follow the slot index, for example "mm0", "mm1".
                    MiniMeshes(intNumMiniMeshes) = Scene.CreateMiniMesh(shorNumPositions + 1, "mm" & CStr(intNumMiniMeshes))

                    MiniMeshes(intNumMiniMeshes).CreateFromMesh(MiniMeshTemp)

                    ' Destroyed right after CreateFromMesh, before the positions and other
                    ' settings are applied.
                    MiniMeshTemp.Destroy()

                    XMLMeshBonePositions = xnSingleMesh.selectNodes("positions/position")
                    shorPositionCounter = 0

                    ' Position node i sets instance i and enables it, so each listed position
                    ' becomes a visible instance.
                    For Each xnSinglePosition In XMLMeshBonePositions
                        '.....setting positions
                        MiniMeshes(intNumMiniMeshes).SetPosition(CConv(xnSinglePosition.selectSingleNode("x").text), CConv(xnSinglePosition.selectSingleNode("y").text), CConv(xnSinglePosition.selectSingleNode("z").text), shorPositionCounter)
                        'account for vegetation, etc
                        If shorLandHeight > -1 Then 'putting it on the floor... - positioning it on the floor
                            ' Overwrites the first SetPosition with y equal to terrain height plus
                            ' clearance. For example, GetHeight 12.5 with y=2 places the instance
                            ' at 14.5.
                            MiniMeshes(intNumMiniMeshes).SetPosition(CConv(xnSinglePosition.selectSingleNode("x").text), Landscapes(shorLandHeight).GetHeight(CConv(xnSinglePosition.selectSingleNode("x").text), CConv(xnSinglePosition.selectSingleNode("z").text)) + shorLandClearance, CConv(xnSinglePosition.selectSingleNode("z").text), shorPositionCounter)
                        End If
                        MiniMeshes(intNumMiniMeshes).EnableMiniMesh(shorPositionCounter, True)

                        shorPositionCounter = shorPositionCounter + 1
                    Next xnSinglePosition

                    ' Scales pair with instances by order. Instances after the last scale node
                    ' keep their default scale.
                    XMLMeshBoneScales = xnSingleMesh.selectNodes("scales/scale")
                    shorPositionCounter = 0
                    For Each xnSingleScale In XMLMeshBoneScales
                        '.....setting scales
                        MiniMeshes(intNumMiniMeshes).SetScale(CConv(xnSingleScale.selectSingleNode("x").text), CConv(xnSingleScale.selectSingleNode("y").text), CConv(xnSingleScale.selectSingleNode("z").text), shorPositionCounter)
                        shorPositionCounter = shorPositionCounter + 1
                    Next xnSingleScale

                    XMLMeshBoneRotations = xnSingleMesh.selectNodes("rotations/rotation")
                    shorPositionCounter = 0
                    For Each xnSingleRotation In XMLMeshBoneRotations
                        '.....setting rotations
                        MiniMeshes(intNumMiniMeshes).SetRotation(Math.Deg2Rad(CConv(xnSingleRotation.selectSingleNode("x").text)), Math.Deg2Rad(CConv(xnSingleRotation.selectSingleNode("y").text)), Math.Deg2Rad(CConv(xnSingleRotation.selectSingleNode("z").text)), shorPositionCounter)
                        shorPositionCounter = shorPositionCounter + 1
                    Next xnSingleRotation

                    ' The material is looked up by the name in lightmaterial. The alpha-test
                    ' reference comes from the alphatest element, and the cull mode is a number
                    ' from the XML.
                    MiniMeshes(intNumMiniMeshes).SetMaterial(TV3D65TVGlobals_definst.GetMat(xnSingleMesh.selectSingleNode("lightmaterial").text))
                    MiniMeshes(intNumMiniMeshes).SetAlphaTest(True, shorMiniMeshTransparency, True)
                    MiniMeshes(intNumMiniMeshes).SetCullMode(CShort(xnSingleMesh.selectSingleNode("cullmode").text))

                    ' The index advances only after the mesh is fully set up, so it ends as the
                    ' count of loaded mini-meshes.
                    intNumMiniMeshes = intNumMiniMeshes + 1

                End If

            Next xnSingleMesh
        End If

    End Sub
End Module
