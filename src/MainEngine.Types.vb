Option Strict Off
Option Explicit On

Imports MTV3D65
Imports VB = Microsoft.VisualBasic
Partial Module MainEngine
    ''' <summary>
    ''' Going by the names, IDLE actions use 10 to 11, SEARCH uses 12 to 13, and ATTACK uses 14 to
    ''' 17 and 19. No member has the value 18. A field of this type starts at 0, which names no
    ''' action.
    ''' </summary>
    Public Enum ENUM_AI_Vehicle_Action
        AI_Vehicle_Action_IDLE_Alert = 10
        AI_Vehicle_Action_IDLE_Unobserving = 11
        AI_Vehicle_Action_SEARCH_Search = 12
        AI_Vehicle_Action_SEARCH_Wait = 13
        AI_Vehicle_Action_ATTACK_Aim = 14
        AI_Vehicle_Action_ATTACK_Shoot = 15
        AI_Vehicle_Action_ATTACK_Motion = 16
        AI_Vehicle_Action_ATTACK_Pause = 17
        AI_Vehicle_Action_ATTACK_Reload = 19 ' Interrupt action
    End Enum
    ''' <summary>
    ''' The values are 1, 2 and 4, each a separate bit, and there is no 0 member. A new VehicleType
    ''' therefore holds 0 here, which matches none of the three states until one is assigned.
    ''' </summary>
    Public Enum ENUM_AI_Vehicle_State
        AI_Vehicle_State_IDLE = 1
        AI_Vehicle_State_SEARCH = 2
        AI_Vehicle_State_ATTACK = 4
    End Enum
    ''' <summary>
    ''' A higher value means more ammo, so a test such as "&gt;= LowOnAmmo" covers both low and
    ''' full.
    ''' </summary>
    Public Enum ENUM_Actor_Ammo
        FullOnAmmo = 2
        LowOnAmmo = 1
        NoAmmo = 0
    End Enum

    Public Enum ENUM_Actor_Class
        Shooter = 1
        Sniper = 2
        NPC = 3
    End Enum

    ''' <summary>
    ''' Ranks run from Strong (2) down to Dead (-1). Because a new field holds 0, an unassigned
    ''' health value reads as Dying, not Dead.
    ''' </summary>
    Public Enum ENUM_Actor_Health
        Strong = 2
        Weak = 1
        Dying = 0
        Dead = -1
    End Enum

    ''' <summary>
    ''' Run is 0, so an unassigned speed field reads as Run.
    ''' </summary>
    Public Enum ENUM_Actor_Speed
        Run = 0
        Walk = 1
        Sneak = 2
    End Enum
    ''' <summary>
    ''' A lower value means closer. An unassigned field reads as InHisFace (0).
    ''' </summary>
    Public Enum ENUM_Player_Distance
        VeryFar = 4
        Far = 3
        Near = 2
        VeryNear = 1
        InHisFace = 0
    End Enum
    ''' <summary>
    ''' ANull is 0, the value every element of a freshly sized Script_Action array starts with.
    ''' Values jump from 21 to 25, 30 to 32, and 99, so compare against the named members rather
    ''' than stepping through a continuous range.
    ''' </summary>
    Public Enum ENUM_Script_Action
        AMove = 1
        ARotate = 2
        AGoto = 3
        ACruise = 4
        ASpawn = 5
        AHide = 6
        AShow = 7
        ALevel = 8
        AKill = 9
        AExplode = 10
        AVehicle = 11
        AAlertEnemy = 12
        APlayerAmmo = 13
        APlayerHealth = 14
        APlayerArmor = 15
        APlayerWeapon = 16
        APlayerItem = 17
        ADoor = 18
        ALadder = 19
        AEndGameBlackout = 20
        AEndGameToBeC = 21
        ASwitchModel = 25
        AToggleCollision = 30
        ADisableVisGroup = 31
        AEnableVisGroup = 32
        ACustomScript = 99
        ANull = 0
    End Enum
    Public Enum ENUM_Script_ActionMoveType
        ATNormalTrans = 0
        ATPhysicsTrans = 1
    End Enum
    Public Enum ENUM_Script_Cascade
        CAtOnce = 0
        CWhenFinished = 1
    End Enum
    Public Enum ENUM_Script_CascadeTarget
        CTaScript = 0
        CTaAll = 1
    End Enum
    Public Enum ENUM_Script_CascadeTrigger
        CTrAuto = 0
        CTrDistance = 1
    End Enum
    Public Enum ENUM_Script_CondType
        CnNull = 0
        CnItem = 1
        CnWeapon = 2
    End Enum
    Public Enum ENUM_Script_Limit
        LNoLimit = 0
        LTimeAll = 1
        LTimeIn = 2
        LDistanceX = 3
        LDistanceY = 4
        LDistanceZ = 5
        LDistance2D = 6
        LDistance3D = 7
    End Enum
    Public Enum ENUM_Script_SoundStart
        SSAtScriptStart = 0
        SSAtScriptEnd = 1
        SSAfterDelay = 2
    End Enum
    Public Enum ENUM_Script_Target
        TaSelf = 0
        TaPlayer = 1
        TaActor = 2
        TaMesh = 3
        TaParticleFx = 4
        TaPlayerItem = 5
        TaLandscape = 6
        TaVisGroup = 7
    End Enum
    ''' <summary>
    ''' TrAuto is 0 even though it is listed last, so a script whose trigger is never set acts as
    ''' TrAuto.
    ''' </summary>
    Public Enum ENUM_Script_Trigger
        TrCollide = 1
        TrDistance = 2
        TrBullet = 3
        TrUseKey = 4
        TrAuto = 0
    End Enum
    ''' <summary>
    ''' ThePlayer is 0, so an unassigned search type targets the player.
    ''' </summary>
    Public Enum ENUM_Search_Type
        RandomAroundPlayer = 6
        Flee = 5
        WeaponItem = 4
        Cover = 3
        Mate = 2
        point = 1
        ThePlayer = 0
    End Enum
    ''' <summary>
    ''' No member has the value 2; ATMesh is 3.
    ''' </summary>
    Public Enum ENUM_Sprite_Attach
        ATSelf = 0
        ATParent = 1
        ATMesh = 3
    End Enum
    Public Enum ENUM_Sprite_Rotation
        RFree = 0
        RYAxis = 1
        RNoRot = 2
    End Enum
    ''' <summary>
    ''' Every field starts as zero, False or Nothing. szLevel stays Nothing until set, so string
    ''' methods called on it throw until a path is assigned.
    ''' </summary>
    Public Structure EngineSettingsType
        Public bRealGameMode As Boolean
        ''' <summary>
        ''' Short limits this to 32767. With Option Strict Off a larger Integer converts implicitly,
        ''' and Visual Basic's default overflow check raises OverflowException at run time.
        ''' </summary>
        Public iResW As Short 'display resolution horizontal
        Public GameHardness As ENUM_AI_Hardness
        Public iResH As Short 'display resolution vertial
        Public iResBPP As Short 'display bits per pixel
        Public iTextFilter As Short '0=normal,1=bi,2=tri,3=anisotropic
        Public bFPS As Boolean 'show FPS
        Public bTNL As Boolean '(not used yet)
        Public bVSync As Boolean 'synch. screen refresh rate to monitor
        Public bAntialias As Boolean 'stair effect killer
        Public bFullscreen As Boolean 'fullscreen mode
        Public bWindowed As Boolean 'windowed mode (this is better suited for modern video cards)
        Public bShadows As Boolean
        Public iShademode As Short
        Public bWaterShader As Boolean
        Public iDepthBuffer As Short 'bits depth buffer
        Public sGamma As Single 'gamma correction - brightness value
        Public szLevel As String 'current level file (lvl extension)
        Public bGodMode As Boolean 'invincible
        Public bAllWeapons As Boolean 'if the player has all weapons since the start
        Public bLeftHanded As Boolean 'if the player is left handed... whatever
        Public bSoundEnable As Boolean
        Public bMusicEnable As Boolean
        Public lSoundVolume As Integer
        Public bViewerMode As Boolean 'dev tool, if immenent in the editor
        Public sngFrustum As Single 'max view distance
        Public bDrawActorDebug As Boolean 'debug info on actors
        Public bRender2D As Boolean 'render all 2D graphics (like HUD)
        Public bRenderHUD As Boolean
        Public bProfilerTV As Boolean 'TV profiler
        Public bProfilerOwn As Boolean 'our own profiler
        Public bRenderWeapons As Boolean 'if drawing weapons
        Public bDrawPhyDebug As Boolean 'draw debug info on TVPhysics objects
        Public bPhyBalanceStartup As Boolean 'if we will start the level with all the physics objects perfectly balanced, or should we give them a tiny rotation
        Public bLicenseFile As Boolean 'if demo, show a message on the screen
        Public bTVDebug As Boolean 'triplevision special debug info
        Public bPickMode As Boolean
        Public bDOF As Boolean
        Public bGlow As Boolean
        Public bCompressedTextures As Boolean
        Public bNewGame As Boolean
        Public bPerf_NoTrees As Boolean
        Public bPerf_NoActors As Boolean
        Public bContinueGame As Boolean
        Public bNoStartUpVideo As Boolean
        Public bStartedByMenu As Boolean
    End Structure
    Private Structure FogType
        Public Color As TV_COLOR
        Public Start As Single
        ''' <summary>
        ''' End is a reserved word in Visual Basic, hence the suffix. A field named End would need
        ''' square brackets everywhere it is used.
        ''' </summary>
        Public End_Renamed As Single
        Public Density As Single
        Public Algo As CONST_TV_FOG
        Public type As CONST_TV_FOGTYPE
        Public Enabled As Boolean
    End Structure
    Private Structure GUITextType
        Dim szText As String
        Dim sGTimer As Integer
    End Structure
    Private Structure GlobalSoundsType
        Dim sLoading As soundtype
        Dim sCredits As soundtype
        Dim sLevelAmbient As soundtype
        Dim sLevelMusic As soundtype 'backmusic
        Dim sBulletHit As soundtype
        Dim sGetWeapon As soundtype
        Dim sGetHealth As soundtype
        Dim sWaterSplash As soundtype
        Dim sLadderStep1 As soundtype
        Dim sLadderStep2 As soundtype
        Dim sLadderStep3 As soundtype
        Dim sLadderStep4 As soundtype
        Dim sDrowning As soundtype
        Dim sFireBurn As soundtype
        Dim sWater1 As soundtype
        Dim sWater2 As soundtype
        Dim sStep1 As soundtype
        Dim sStep2 As soundtype
        Dim sStep3 As soundtype
        Dim sStep4 As soundtype
        Dim sAStep1 As soundtype
        Dim sAStep2 As soundtype
        Dim sAStep3 As soundtype
        Dim sAStep4 As soundtype
        Dim sJump As soundtype
        Dim sFallPain As soundtype
        Dim sDie As soundtype
        Dim sCustLoad As soundtype
    End Structure
    Private Structure LandscapeType
        Public bWaterReflection As Boolean
        Public MMaterial As MMaterialType
    End Structure
    Private Structure MMaterialType
        Dim szName As String
        Dim sSound As soundtype
        Dim lDecal As Integer
        Dim sngDecalH As Single
        Dim sngDecalW As Single
        Dim sngForceDamp As Single
    End Structure
    ''' <summary>
    ''' vPos, vScale and vRot are Nothing until ReDim. Copying this structure shares those arrays
    ''' rather than duplicating them.
    ''' </summary>
    Private Structure MeshPickObjectType
        Dim iObjectID As Short
        Dim ObjecType As CONST_TV_OBJECT_TYPE
        Dim vPos() As TV_3DVECTOR
        Dim vScale() As TV_3DVECTOR
        Dim vRot() As TV_3DVECTOR
        Dim bPicked As Boolean
        Dim szFileName As String
        Dim bNew As Boolean
    End Structure
    Private Structure MeshPickType
        Dim iPickedMesh As Short
        Dim iPickedLand As Short
        Dim iPickedGroup As Short
        Dim iPickedBodyType As Short
        Dim PickObject() As MeshPickObjectType
    End Structure
    ''' <summary>
    ''' MeshType holds a whole ScriptType by value, and that holds a SpriteType. Copying a MeshType
    ''' copies their plain fields, but the copies still share the arrays, the ArrayList and the
    ''' TVMesh object.
    ''' </summary>
    Private Structure MeshType
        Dim intScriptID As Short 'link to script ID
        Dim Mesh_Script As ScriptType
        Dim intId As Short 'mesh unique id
        Dim intMeshIndex As Integer 'mesh index
        Dim bCollided As Boolean 'dev info knows if the mesh is colliding
        Dim sAmbient As soundtype 'ambient sound
        Dim bWaterReflection As Boolean 'if mesh uses a water reflection shader
        Dim iBodyType As Short 'physics body shape
        Dim MMaterial As MMaterialType 'mesh material type
        Dim bTouched As Boolean
        Dim bNewlyCreated As Boolean
        ''' <summary>
        ''' This is Nothing until created with New, so adding to it before then throws
        ''' NullReferenceException.
        ''' </summary>
        Dim iNoBullColl As ArrayList
        Dim szFileName As String
        Dim bPicked As Boolean
        Dim bStatic As Boolean
        Dim szVisGroup() As String 'vis groups
        Dim bVisGroupToggleColl() As String ' disable when vis groups are disabled?
        Dim bNoBulletColl As Boolean
    End Structure
    Private Structure MiniMeshType
        Dim bWaterReflection As Boolean 'if mesh uses a water reflection shader
    End Structure
    Private Structure PlayerItemType
        Dim bHasIt As Boolean
    End Structure
    ''' <summary>
    ''' PlayerType is not Private and has a WeaponType field, so WeaponType, and soundtype inside
    ''' it, must stay at least as accessible as PlayerType. Making either Private stops the module
    ''' from compiling.
    ''' </summary>
    Structure PlayerType
        Dim iSelWeapon As Short 'current weapon unique id
        Dim iHealth As Short 'current health level
        Dim iArmor As Short 'current armor level
        Dim bPlayerIdle As Boolean
        Dim bPlayerShooting As Boolean
        Dim bPlayerDrawing As Boolean
        Dim bPlayerReloading As Boolean
        Dim bScopeMode As Boolean 'weapon uses scopemode?
        ''' <summary>
        ''' This stays Nothing until ReDim. A copied PlayerType shares the same array, so a change
        ''' to one copy's weapons shows in the other.
        ''' </summary>
        Dim Weapon() As WeaponType
        Dim sngSpeed As Single 'current speed
        Dim bJumping As Boolean 'players jumping
        Dim bCrouching As Boolean
        Dim sngCrouch As Single 'crouch height
        Dim sngHeightScale As Single
        Dim bRunning As Boolean
        Dim bDead As Boolean
        Dim lStanding As Integer
        Dim lCrouch As Integer
        Dim sngHeightStand As Single
        Dim sngHeightCrouch As Single
        Dim intCPDummy As Short
        Dim sngFarPlane As Single
        Dim sngFOV As Single
        Dim sngMass As Single
        Dim bTorch As Boolean
        Dim bShaking As Boolean
        Dim iShakeInternal As Short
        Dim iShakeForce As Single
        Dim sngWaterInterval As Single
        Dim sngFireInterval As Single
        Dim bInWater As Boolean
        Dim sngBloodAlpha As Single
        Dim bHitDisplay As Boolean
        Dim sngStepSound As Single
        Dim bFallMode As Boolean
        Dim sngFallHitMultiplier As Single
        Dim sngNoLadderTime As Integer 'stops the player from walking on a ladder
        Dim sngFallStartHeight As Single
        Dim bNoShootAllowed As Boolean
        Dim bNoMoveAllowed As Boolean
        Dim sngDieDelay As Single
    End Structure
    ''' <summary>
    ''' All array fields here are Nothing in a new ScriptType and must be sized with ReDim before
    ''' any element is read or written.
    ''' </summary>
    Private Structure ScriptType
        Dim intScriptID As Short 'link to script ID
        Dim bActive As Boolean 'if script is active and should be computed
        Dim bPlaying As Boolean 'checks if is doing a loop task
        Dim Script_Trigger As ENUM_Script_Trigger
        Dim intTriggerValue As Single 'distance in meters
        Dim intTriggerCounter As Short
        Dim Script_Action() As ENUM_Script_Action
        Dim vCoordinate As TV_3DVECTOR 'old/new coordinates and rotation
        Dim Script_Target() As ENUM_Script_Target
        Dim szTargetValue() As String 'target ID
        Dim szSpecial() As String 'used im custom scripts for now
        Dim sngDelay As Short 'milliseconds to start the task
        Dim intSpeed As Short 'speed of a mesh
        Dim intForce As Short 'physics force of a mesh
        Dim intRepeat As Short 'how many times do it a task
        Dim intCondValue As Short
        Dim Script_ConditionType As ENUM_Script_CondType
        Dim Script_Cascade As ENUM_Script_Cascade 'type of CasTarget to be linked
        Dim Script_CascadeTrigger As ENUM_Script_CascadeTrigger
        Dim Script_CascadeTarget As ENUM_Script_CascadeTarget
        Dim Script_ActionMoveType() As ENUM_Script_ActionMoveType
        Dim intCascadeDelay As Short 'delay to start the LinkTarget
        Dim intCascadeValue As Short 'which script ID to cascade to
        Dim sngDelayTimer As Single 'counter for start delay
        Dim sngCascadeDelayTimer As Single
        Dim intRepeatCounter As Short
        Dim Script_Limit As ENUM_Script_Limit
        Dim intLimitValue As Short 'actual limit value
        Dim sngTimerAll As Single
        Dim sngTimerIn As Single
        'scripted objects data
        Dim voldpos As TV_3DVECTOR
        Dim vOldRot As TV_3DVECTOR
        Dim intSpriteID As Short 'sprite ID if is an onscreen sprite
        Dim bNoPlay As Boolean 'boolean for script debugging... if its value is true it will not be played, only visuals for debug!
        Dim ScriptSprite As SpriteType 'data for sprites
        Dim vCruisePoints() As TV_3DVECTOR 'coordinates of cruise target
        Dim intCruisePointNum As Short
        Dim lTextures() As Integer
        Dim lTexturesGroup() As Integer
        Dim bChangeTextures As Boolean
        Dim sAmbient As soundtype
        Dim Script_SoundStart As ENUM_Script_SoundStart
        Dim szText1 As String
        Dim szText2 As String
    End Structure
    Private Structure SpriteType
        Dim bSpriteActive As Boolean 'if the Sprite is active, we determined this for blinking sprites
        Dim intSpriteID As Short 'sprite unique ID
        Dim bAnimated As Boolean 'if the sprite is animated
        Dim sngAnimSpeed As Short 'milliseconds between frames
        Dim intAnimRepeat As Short
        Dim intAttachID As Short 'if is attached to something, what object ID?
        Dim Sprite_AttachType As ENUM_Sprite_Attach 'to what the sprite is attached
        Dim vSpritePos As TV_3DVECTOR 'sprite position
        Dim vSpriteScale As TV_3DVECTOR 'sprite scale
        Dim vSpriteRot As TV_3DVECTOR
        Dim lColorkey As Integer
        Dim lAlphaTest As Integer
        Dim lSpriteImages() As Integer 'sprite graphic of the sprite
        Dim bSpritePlaying As Boolean 'if the Sprite is playing (stop/play)
        Dim sngSpriteTimer As Single 'counter for unreferenced animation timing
        Dim intCounter As Short
        Dim intRepeatCounter As Short
        Dim SpriteMesh As TVMesh 'mesh to place textures on
        Dim intNumSpriteImages As Short
        Dim Sprite_Rotation As ENUM_Sprite_Rotation 'if mesh rotates with billboard or not
        Dim sAmbient As soundtype
    End Structure
    Private Structure TexType
        Dim lTexture As Integer
        Dim lLayer As Integer
        Dim lMode As Integer
        Dim lGroup As Integer
    End Structure
    Private Structure VPType
        Dim szName As String
        Dim sAccSound As soundtype
        Dim sRevSound As soundtype
    End Structure
    ''' <summary>
    ''' Assigning a VehicleType to another variable copies its numbers. The TVActor, TVMesh,
    ''' AI_Pathfinding and every array stay shared between both copies.
    ''' </summary>
    Private Structure VehicleType
        Dim intVehicleID As Short 'vehicle ID
        Dim Vehicle_ChassisA As TVActor 'vehicle chassis object (actor)
        Dim Vehicle_ChassisS As TVMesh 'vehicle static mesh 
        Dim Vehicle_Wheels() As TVMesh 'vehicle wheels (static meshes)
        Dim iAttachmentCount As Short
        Dim szAttachmentName() As String
        Dim iAttachmentId() As Short
        ''' <summary>
        ''' This is two-dimensional, so ReDim must give both bounds. ReDim Preserve can only change
        ''' the last dimension.
        ''' </summary>
        Dim lngAttachmentBone(,) As Integer
        Dim vAttachmentAxis() As TV_3DVECTOR
        Dim vAttachmentRot() As TV_3DVECTOR 'Attachment direction
        Dim sngAttSpeed() As Single
        Dim sngAttachmentLimit1() As Single
        Dim sngAttachmentLimit2() As Single
        Dim bHasAttachment As Boolean
        Dim lPhyWheels() As Integer
        Dim lPhyChassis As Integer
        Dim lPhyVehicle As Integer
        Dim lPhyAttachment As Integer
        Dim sngAccForce As Single
        Dim sngRevAccForce As Single
        Dim sngBreakForce As Single
        Dim sngMaxAcc As Single
        Dim Wheels() As WheelType
        Dim intWheelCount As Short
        Dim sngWheelSpeed As Single
        Dim sngTurnSpeed As Single
        Dim sngTurn As Single
        Dim sngSpeed As Single
        Dim sngLon As Single
        Dim sngLat As Single
        Dim bWaterReflection As Boolean
        Dim sSoundStart As soundtype
        Dim sSoundStop As soundtype
        Dim sSoundEngineDrive As soundtype
        Dim sSoundEngineIdle As soundtype
        Dim AIPath As AI_Pathfinding
        Dim bHasWheels As Boolean
        Dim VehiclePreset As VPType
        Dim bUpdateAI As Boolean
        Dim Vehicle_State As ENUM_AI_Vehicle_State 'can be vsIDLE 1,vsSEARCH 2 or vsATTACK 4
        Dim Vehicle_Action As ENUM_AI_Vehicle_Action 'can be action= any number more then 10, every state has '10 possible actions
        Dim vVPos As TV_3DVECTOR 'vehicle target
    End Structure
    Structure WeaponType
        Dim name As String
        Dim ShortName As String
        Dim MuzzGroup As Short 'expande muzzleflash in muzzleflash.x group
        Dim MaxAmmo As Short
        Dim ReloadAfter As Short
        Dim BarCounter As Short
        Dim NormalShot As Short
        Dim HeadShot As Short 'damage around head
        Dim IdleAnim As Short 'animation 0 to 100 in 3dsmax. has name and speed
        Dim IdleAnimName As String
        Dim IdleAnimSpeed As Short
        Dim IdleAnimY As Single
        Dim DrawAnim As Short
        Dim DrawAnimName As String
        Dim DrawAnimSpeed As Short
        Dim DrawAnimY As Single
        Dim ShootAnim As Short
        Dim ShootAnimName As String
        Dim ShootAnimSpeed As Short
        Dim ShootAnimY As Single
        Dim ReloadAnim As Short
        Dim ReloadAnimName As String
        Dim ReloadAnimSpeed As Short
        Dim ReloadAnimY As Single
        Dim WalkAnim As Short
        Dim WalkAnimName As String
        Dim WalkAnimSpeed As Short
        Dim WalkAnimY As Single
        Dim EmptyAnim As Short
        Dim EmptyAnimName As String
        Dim EmptyAnimSpeed As Short
        Dim EmptyAnimY As Single
        Dim AimAnim As Short
        Dim AimAnimName As String
        Dim AimAnimSpeed As Short
        Dim AimAnimY As Single
        Dim CurrentAmmo As Short
        Dim lWeaponTexture As Integer
        Dim Offset As TV_3DVECTOR
        Dim Rotation As TV_3DVECTOR
        Dim MaxDistance As Short
        Dim WScale As TV_3DVECTOR
        Dim sShoot As soundtype
        Dim sReload As soundtype
        Dim sDraw As soundtype
        Dim sEmpty As soundtype
        Dim bHasIt As Boolean
        Dim bScoped As Boolean
        Dim iScopeFOV As Short
        ''' <summary>
        ''' Long is 64-bit in VB.NET, unlike the Integer used for the other texture fields. Passing
        ''' it where an Integer is expected depends on the implicit narrowing that Option Strict Off
        ''' allows, and overflows past the Integer range.
        ''' </summary>
        Dim lScopeTex As Long
    End Structure
    Private Structure WheelType
        Dim bDriven As Boolean
        Dim bSteered As Boolean
        Dim sngMaxSteer As Single
    End Structure
    Structure soundtype
        Public lSound As Integer
        Public lChannel As Integer
        Public bLoop As Boolean
        Public vSOffset As TV_3DVECTOR
        Public lMaxDistance As Integer
    End Structure
End Module
