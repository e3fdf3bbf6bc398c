' Loads a level and brings the game up to its running state. Create_All runs the creation steps in
' a fixed order, writing the time taken by groups of them to the engine log and pumping window
' messages between steps, then either plays a start cutscene or enters Engine_GameLoop.
' Create_Level loads the level XML into LevelLoader, which Create_Sounds queries again.
' Create_Level also sets module fields such as the custom death texture, custom loading image and
' audio, and cutscene video, which Render_LoadProgress and Create_All read afterwards.
Option Strict On

Imports MSXML2
Imports MTV3D65

Imports System.Threading


Partial Module MainEngine

  ''' <summary>
  ''' Set by Create_Level from the startwith node. They are -1 and False when the level does not
  ''' start in a vehicle.
  ''' </summary>
  Dim bEngineVehicleOnly As Boolean
  Dim intStartVehicle As Short

  ''' <summary>
  ''' Set to 1.0 by Render_LoadProgress when it draws the death screen.
  ''' </summary>
  Dim sngBlackOutDeadAlpha As Single

  ''' <summary>
  ''' strDieLevel holds the text of the level's die_level node, or is empty when there is none.
  ''' strCustDieTex holds the path of that node's image.
  ''' </summary>
  Dim strDieLevel As String
  Dim strCustDieTex As String

  ' Specifies the current level to be loaded.

  Dim Landscape As LandscapeType()

  Dim szLevelFileName As String
  Dim szLevelName As String


  ''' <summary>
  ''' Create_Values sets this to (50000, 50000, 50000).
  ''' </summary>
  Dim vOutPosition As TV_3DVECTOR

  ''' <summary>
  ''' lTmpDieTex is the default death image. lDieTex is the one drawn, and it is the custom image
  ''' when strCustDieTex is set. lCustomLoadTex is -1 when the level gives no load_image.
  ''' </summary>
  Dim lTmpDieTex As Integer
  Dim lDieTex As Integer
  Dim lCustomLoadTex As Integer

  Dim lEndGameTex As Integer
  Dim strCutsceneVideo As String
  Dim bCutsceneVideoAtStart As Boolean
  ''' <summary>
  ''' Set when Create_All returns right after a start video that follows the intro, instead of
  ''' entering the game loop.
  ''' </summary>
  Dim bSkipGameLoopStartVideoEnd As Boolean
  Dim lFontStartUp As Integer

  Dim sngEditorMoveSpeed As Single

  ''' <summary>
  ''' Start time of the load group currently being timed in Create_All.
  ''' </summary>
  Dim ttime As Date

  ''' <summary>
  ''' Create_Level must run first: it loads LevelLoader and sets the custom load texture, load audio
  ''' and death texture that Render_LoadProgress uses right after it, so the loading screen is up
  ''' before the slower steps run.
  ''' </summary>
  Private Sub Create_All(ByVal bAfterIntro As Boolean)

    If EngineSettings.bFullscreen = True Then
      Engine.ShowWinCursor(False)
    End If

    ' Kept False while loading and set True again near the end, before input is initialised.
    bDoLoop = False


    ' Each timed group resets ttime and logs elapsed seconds with two decimals; for example 1.234
    ' s is logged as "1.23 seconds".
    ttime = Now
    Create_Level()
    Render_LoadProgress()
    Application.DoEvents()

    Engine.AddToLog("LOAD: Create Level: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")

    Create_Sounds()

    ' The standard loading sound plays only when the custom load audio was not started by
    ' Render_LoadProgress, which would have set bStartSoundPlaying.
    If Sounds.sLoading.lSound <> 0 And EngineSettings.bMusicEnable = True And bStartSoundPlaying = False Then
      Sound_Play(Sounds.sLoading, vPos)
    End If

    Create_LightMaterials()
    ' Sounds and light materials fall between timed groups and are not included in any logged
    ' time.
    ttime = Now


    Create_Physics()
    Application.DoEvents()
    Create_PhysicsMaterials()

    Engine.AddToLog("LOAD: Physics: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")


    Create_MMaterials()

    Create_PlayerWeapons()

    Create_Values()


    ttime = Now
    Create_Textures()
    Application.DoEvents()
    Engine.AddToLog("LOAD: Create Mat. & Textures: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")


    ttime = Now
    Create_Landscape()
    Application.DoEvents()
    Engine.AddToLog("LOAD: Create Landscape: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")

    ttime = Now
    Create_Atmosphere()
    Application.DoEvents()
    Engine.AddToLog("LOAD: Create Atmosphere: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")

    ttime = Now
    Create_Sprites()
    Create_Scripts()
    Engine.AddToLog("LOAD: Create Scripts & Sprites: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")

    ttime = Now
    Application.DoEvents()

    Create_MiniMeshes()
    Application.DoEvents()

    Create_Meshes()
    Application.DoEvents()

    Engine.AddToLog("LOAD: Create Meshes: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")


    ttime = Now
    Create_AIPresets()

    ' With bPerf_NoActors set, actor creation is skipped, but actor weapons and actor AI nodes are
    ' still created.
    If EngineSettings.bPerf_NoActors = False Then
      Create_Actors()
    End If

    Application.DoEvents()

    Create_ActorWeapons()


    Create_Actor_AINodesForLevel()

    Engine.AddToLog("LOAD: Create Actors and AI: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")


    ttime = Now
    Application.DoEvents()

    Create_Vehicles()
    Create_Vehicle_AINodesForLevel()

    Application.DoEvents()
    Engine.AddToLog("LOAD: Create Vehicles: " & Now.Subtract(ttime).TotalSeconds.ToString("0.00") & " seconds")


    Create_Blackout()


    If EngineSettings.bPhyBalanceStartup = False Then Create_Balance()

    Application.DoEvents()

    Create_Player()
    Create_PhysicsMaterialsInteraction()

    Create_Visgroup_Visibility()


    Script_Custom_Init()
    Application.DoEvents()

    bDoLoop = True
    Inp.Initialize(True, True)

    bEnableEngine = True

    Engine_Init_Profiler()


    ' The loading sound is stopped only if it was the one started, that is, when no custom load
    ' audio is playing.
    If Sounds.sLoading.lSound <> 0 And bStartSoundPlaying = False Then
      Sound_Stop(Sounds.sLoading.lChannel)
    End If

    ' Ambient sound ignores bMusicEnable; level music requires it.
    If Sounds.sLevelAmbient.lSound <> 0 Then Sound_Play(Sounds.sLevelAmbient, vPos)

    If Sounds.sLevelMusic.lSound <> 0 And EngineSettings.bMusicEnable = True Then Sound_Play(Sounds.sLevelMusic, vPos)

    GFXEffects.FadeIn(400)

    ' Waits until the custom load audio finishes, pumping window messages meanwhile, then pauses
    ' 300 ms. If there is no such audio, sound is disabled, or it never started, the loop exits on
    ' its first pass.
    Dim bLoadSoundDone As Boolean
    bLoadSoundDone = False
    Do While bLoadSoundDone <> True
      If Sounds.sCustLoad.lSound <> 0 And EngineSettings.bSoundEnable = True And bStartSoundPlaying = True Then
        If Sound_IsPlaying(Sounds.sCustLoad) = False Then
          bStartSoundPlaying = False
          bLoadSoundDone = True
          Thread.Sleep(300)
        Else
          Application.DoEvents()
        End If
      Else
        bLoadSoundDone = True
      End If
    Loop

    ' The video fields are cleared after playing so the video does not play again. Engine_GameLoop
    ' is called here only when no start video is played.
    If strCutsceneVideo <> "" And bCutsceneVideoAtStart = True Then
      Engine.Clear()
      Engine.RenderToScreen()
      Cutscene_PlayVideo(strCutsceneVideo, False)
      strCutsceneVideo = ""
      bCutsceneVideoAtStart = False
      If bAfterIntro = True Then
        bSkipGameLoopStartVideoEnd = True
        Exit Sub
      End If
    Else

      Engine_GameLoop()

    End If


  End Sub

  Public Sub RenderShadowCasters()

  End Sub

  ''' <summary>
  ''' Draws one loading frame. In game mode it also starts the custom load audio, picks a random tip
  ''' line and loads the death and end images. In viewer mode it draws only the viewer background.
  ''' </summary>
  Private Sub Render_LoadProgress()
    Dim tmpTex As Integer
    Dim tmpLines As Collection
    Dim tmpFHandle As Integer
    Dim linetext As String

    Dim strToDraw As String

    Dim sngTmpHeight As Single
    Dim sngTmpWidth As Single

    strToDraw = ""

    If bEngineModeViewer = False Then

      If Sounds.sCustLoad.lSound <> 0 And EngineSettings.bSoundEnable = True Then
        Sound_Play(Sounds.sCustLoad, vPos)
        bStartSoundPlaying = True
      End If


      ' Every line of data\lines.xml is read as plain text through file number 1; the file is not
      ' parsed as XML.
      tmpFHandle = 1
      tmpLines = New Collection()
      FileOpen(tmpFHandle, My.Application.Info.DirectoryPath & "\data\lines.xml", OpenMode.Input)
      Do While EOF(tmpFHandle) = False
        linetext = LineInput(tmpFHandle)
        tmpLines.Add(linetext)
      Loop

      FileClose(tmpFHandle)

      Randomize()
      ' Rnd() is in [0,1), so the index lies in [1, Count) before CInt rounds it, which gives
      ' 1..Count for the 1-based Collection. With 5 lines and Rnd 0.9, 0.9*4+1 = 4.6 rounds to 5.
      ' An empty file gives an index of 0 or 1 on an empty collection.
      strToDraw = CStr(tmpLines.Item(CInt(Rnd() * (tmpLines.Count - 1) + 1)))
      tmpLines = Nothing

      lFontStartUp = ScreenText.TextureFont_Load("textures\loadfont.dat")
      ScreenText.TextureFont_GetTextSize(strToDraw, lFontStartUp, sngTmpWidth, sngTmpHeight)
    End If

    If bEngineModeViewer = False Then
      If lCustomLoadTex > -1 Then
        tmpTex = lCustomLoadTex
      Else
        tmpTex = Textures.LoadTexture("textures\hud\loadback.png", "loading")
      End If

      ' The default death image is always loaded. When Create_Level found a die_level image,
      ' lDieTex is loaded again from strCustDieTex here.
      lTmpDieTex = Textures.LoadTexture("textures\hud\dead.png")
      If strCustDieTex <> "" Then
        lDieTex = Textures.LoadTexture(strCustDieTex)
      Else
        lDieTex = lTmpDieTex
      End If

      lEndGameTex = Textures.LoadTexture("textures\hud\end_image.png")
    Else
      tmpTex = Textures.LoadTexture("textures\hud\loadback_viewer.jpg", "loading")
    End If

    Engine.Clear()
    Screen2D.Action_Begin2D()


    ' The death screen draws a half-transparent dark red box over the whole screen, then the death
    ' image over it at full alpha.
    If Player.bDead = True Then

      sngBlackOutDeadAlpha = 1.0
      Screen2D.Draw_FilledBox(0, 0, iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(0.3F, 0, 0, 0.5F))
      Screen2D.Draw_Texture(lDieTex, 0, 0, iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(1, 1, 1, sngBlackOutDeadAlpha))
      ' Cleared after the death screen has used it. Create_Level sets it again for a level with a
      ' die_level node, and clears it for one without.
      strCustDieTex = ""
    Else

      Screen2D.Draw_Texture(tmpTex, 0, 0, iScreenWidth, iScreenHeight)

    End If

    Screen2D.Action_End2D()

    ' The tip is drawn only in game mode, when the player is alive and no custom load image is
    ' used. It is centred horizontally; for a 1024-wide screen and a 300-wide text, x = 512 - 150
    ' = 362. It sits 60 scaled pixels from the top.
    If bEngineModeViewer = False And Player.bDead = False And lCustomLoadTex = -1 Then

      ScreenText.Action_BeginText()
      ScreenText.TextureFont_DrawText(strToDraw, CSng((iScreenWidth / 2) - (sngTmpWidth / 2)), 60 * sHeightScale, TV3D65TVGlobals_definst.RGBA(1, 1, 1, 1.0), lFontStartUp)

      ScreenText.Action_EndText()

    End If

    Engine.RenderToScreen()

  End Sub


  Private Sub Create_Values()

    vOutPosition.x = 50000
    vOutPosition.y = 50000
    vOutPosition.z = 50000

    sngEditorMoveSpeed = 0.03

  End Sub


  ''' <summary>
  ''' Loads the level named by szCHANGELEVEL synchronously, so the nodes can be queried at once,
  ''' then reads the head nodes. When startwith is "vehicle", its vehicle and vehicleonly attributes
  ''' are converted with CShort and CBool.
  ''' </summary>
  Private Sub Create_Level()
    LevelLoader.async = False
    LevelLoader.load(My.Application.Info.DirectoryPath & "\levels\" & szCHANGELEVEL)

    szLevelFileName = "\levels\" & EngineSettings.szLevel
    szLevelName = LevelLoader.selectSingleNode("//level/head/name").text

    If LevelLoader.selectSingleNode("//level/head/startwith").text = "vehicle" Then
      intStartVehicle = CShort(LevelLoader.selectSingleNode("//level/head/startwith").attributes.getNamedItem("vehicle").text)
      bEngineVehicleOnly = CBool(LevelLoader.selectSingleNode("//level/head/startwith").attributes.getNamedItem("vehicleonly").text)
    Else
      intStartVehicle = -1
      bEngineVehicleOnly = False
    End If


    ' worldscale is converted with CShort.
    iWorldScale = CShort(LevelLoader.selectSingleNode("//level/head/worldscale").text)

    Dim tmpDieNode As MSXML2.IXMLDOMNode
    tmpDieNode = LevelLoader.selectSingleNode("//level/head/die_level")

    If tmpDieNode Is Nothing = False Then

      strDieLevel = tmpDieNode.text

      ' The death image path is taken relative to levels\, while the load_image text below is passed
      ' as written.
      strCustDieTex = "levels\" & tmpDieNode.attributes.getNamedItem("image").text
      lDieTex = Textures.LoadTexture(strCustDieTex)

    Else

      strDieLevel = ""
      strCustDieTex = ""

    End If

    ' tmpDieNode is reused for the load_image, audio and cutscene_video nodes.
    tmpDieNode = LevelLoader.selectSingleNode("//level/head/load_image")

    If tmpDieNode Is Nothing = False Then

      lCustomLoadTex = Textures.LoadTexture(tmpDieNode.text)

      ' A missing or empty audio attribute gives a new soundtype, which replaces any custom load
      ' audio from a previous level.
      tmpDieNode = tmpDieNode.attributes.getNamedItem("audio")

      If tmpDieNode Is Nothing = False Then
        If tmpDieNode.text <> "" Then
          Sounds.sCustLoad = Sound_Create(tmpDieNode.text, 500, 500)
        Else
          Sounds.sCustLoad = New soundtype
        End If
      Else
        Sounds.sCustLoad = New soundtype
      End If


    Else

      ' -1 is the "no custom load image" value tested in Render_LoadProgress. The custom load
      ' audio of a previous level is dropped too.
      lCustomLoadTex = -1
      Sounds.sCustLoad = New soundtype

    End If

    ' When the node is absent, only strCutsceneVideo is cleared; Create_All tests both fields, so
    ' the empty string alone prevents a start video.
    tmpDieNode = LevelLoader.selectSingleNode("//level/head/cutscene_video")

    If tmpDieNode Is Nothing = False Then
      strCutsceneVideo = tmpDieNode.text
      bCutsceneVideoAtStart = CBool(tmpDieNode.attributes.getNamedItem("atstart").text)
    Else
      strCutsceneVideo = ""
    End If


    ' Cleared once the requested level has been read.
    szCHANGELEVEL = ""

  End Sub

  ''' <summary>
  ''' Level music is created with ranges 500/500 and ambient with 10000/10000 plus an extra True
  ''' argument. Nodes with empty text or any other name are ignored.
  ''' </summary>
  Private Sub Create_Sounds()
    Dim tmpNodes As MSXML2.IXMLDOMNodeList

    tmpNodes = LevelLoader.selectNodes("//level/head/levelsounds/sound")

    For Each pp As MSXML2.IXMLDOMNode In tmpNodes
      If pp.text <> "" Then
        Select Case pp.attributes.getNamedItem("name").text
          Case "music"

            Sounds.sLevelMusic = Sound_Create(pp.text, 500, 500, CBool(pp.attributes.getNamedItem("loop").text))
          Case "ambient"

            Sounds.sLevelAmbient = Sound_Create(pp.text, 10000, 10000, CBool(pp.attributes.getNamedItem("loop").text), True)
        End Select
      End If

    Next


    ' Sound_Create is called for every node of data\sounds.xml before the empty-text check. Sounds
    ' with empty text or an unlisted name are created but assigned to no field.
    Dim tmpSoundLoader As MSXML2.DOMDocument
    tmpSoundLoader = New DOMDocumentClass

    tmpSoundLoader.async = False
    tmpSoundLoader.load(My.Application.Info.DirectoryPath & "\data\sounds.xml")

    Dim tmpSounds As MSXML2.IXMLDOMNodeList
    tmpSounds = tmpSoundLoader.selectNodes("//sounds/sound")

    For Each tmpSound As MSXML2.IXMLDOMNode In tmpSounds

      Dim tmpSound2 As soundtype
      ' twodee passes through CSng before CBool, so numeric text works: "1" gives True and "0"
      ' gives False.
      tmpSound2 = Sound_Create(tmpSound.text, CSng(tmpSound.attributes.getNamedItem("min").text), CSng(tmpSound.attributes.getNamedItem("max").text), CBool(tmpSound.attributes.getNamedItem("loop").text), CBool(CSng(tmpSound.attributes.getNamedItem("twodee").text)))
      tmpSound2.vSOffset.x = CSng(tmpSound.attributes.getNamedItem("ox").text)
      tmpSound2.vSOffset.y = CSng(tmpSound.attributes.getNamedItem("oy").text)
      tmpSound2.vSOffset.z = CSng(tmpSound.attributes.getNamedItem("oz").text)
      If tmpSound.text <> "" Then
        Select Case tmpSound.attributes.getNamedItem("name").text

          ' If a name appears more than once, the later node overwrites the earlier one.
          Case "loading" : Sounds.sLoading = tmpSound2
          Case "credits" : Sounds.sCredits = tmpSound2

          Case "watersplash" : Sounds.sWaterSplash = tmpSound2
          Case "bullethit" : Sounds.sBulletHit = tmpSound2

          Case "step1" : Sounds.sStep1 = tmpSound2
          Case "step2" : Sounds.sStep2 = tmpSound2
          Case "step3" : Sounds.sStep3 = tmpSound2
          Case "step4" : Sounds.sStep4 = tmpSound2

          Case "astep1" : Sounds.sAStep1 = tmpSound2
          Case "astep2" : Sounds.sAStep2 = tmpSound2
          Case "astep3" : Sounds.sAStep3 = tmpSound2
          Case "astep4" : Sounds.sAStep4 = tmpSound2

          Case "ladder_step1" : Sounds.sLadderStep1 = tmpSound2
          Case "ladder_step2" : Sounds.sLadderStep2 = tmpSound2
          Case "ladder_step3" : Sounds.sLadderStep3 = tmpSound2
          Case "ladder_step4" : Sounds.sLadderStep4 = tmpSound2

          Case "drowning" : Sounds.sDrowning = tmpSound2
          Case "fireburn" : Sounds.sFireBurn = tmpSound2

          Case "die" : Sounds.sDie = tmpSound2

          Case "getweapon" : Sounds.sGetWeapon = tmpSound2
          Case "gethealth" : Sounds.sGetHealth = tmpSound2

          Case "jump" : Sounds.sJump = tmpSound2

          Case "fall_pain1" : Sounds.sFallPain = tmpSound2

        End Select
      End If
    Next

  End Sub


End Module
