''' A plain stand-in for the MTV3D65 engine's structures and enumerations, holding only the members the program uses.
''' Enum values are free except CONST_TV_OBJECT_TYPE, a bit mask (mesh 1, landscape 2, actor 8) as the code tests it.
''' Enums the code only fills with numbers hold one placeholder member.
Namespace MTV3D65

#Region "Structures"
    Public Structure TV_3DVECTOR
        Public x As Single
        Public y As Single
        Public z As Single
        Public Sub New(ByVal sngX As Single, ByVal sngY As Single, ByVal sngZ As Single)
            x = sngX : y = sngY : z = sngZ
        End Sub
    End Structure

    Public Structure TV_2DVECTOR
        Public x As Single
        Public y As Single
    End Structure

    ''' <summary>Row-vector matrix: rows 1-3 are the right, up and forward axes, row 4 the translation.</summary>
    Public Structure TV_3DMATRIX
        Public m11, m12, m13, m14 As Single
        Public m21, m22, m23, m24 As Single
        Public m31, m32, m33, m34 As Single
        Public m41, m42, m43, m44 As Single
    End Structure

    Public Structure TV_COLOR
        Public r As Single
        Public g As Single
        Public b As Single
        Public a As Single
        Public Sub New(ByVal sngR As Single, ByVal sngG As Single, ByVal sngB As Single, ByVal sngA As Single)
            r = sngR : g = sngG : b = sngB : a = sngA
        End Sub
    End Structure

    Public Structure TV_PLANE
        Public Normal As TV_3DVECTOR
        Public Dist As Single
    End Structure

    ''' <summary>Texture information; the program reads no field of it.</summary>
    Public Structure TV_TEXTURE
        Public Width As Integer
    End Structure

    Public Structure TV_COLLISIONRESULT
        Public bHasCollided As Boolean
        Public eCollidedObjectType As CONST_TV_OBJECT_TYPE
        Public fDistance As Single
        Public iBoneID As Integer
        Public iEntityID As Integer
        Public iGroupIndex As Integer
        Public vCollisionImpact As TV_3DVECTOR
        Public vCollisionNormal As TV_3DVECTOR
    End Structure
#End Region

#Region "Enumerations"
    Public Enum CONST_TV_OBJECT_TYPE
        TV_OBJECT_MESH = 1
        TV_OBJECT_LANDSCAPE = 2
        TV_OBJECT_ACTOR = 8
    End Enum

    ''' <summary>Keys by name; the input stand-in maps each name to a keyboard key.</summary>
    Public Enum CONST_TV_KEY
        TV_KEY_1 = 1
        TV_KEY_2
        TV_KEY_3
        TV_KEY_A
        TV_KEY_B
        TV_KEY_D
        TV_KEY_E
        TV_KEY_I
        TV_KEY_J
        TV_KEY_K
        TV_KEY_L
        TV_KEY_M
        TV_KEY_N
        TV_KEY_P
        TV_KEY_Q
        TV_KEY_R
        TV_KEY_S
        TV_KEY_W
        TV_KEY_X
        TV_KEY_Z
        TV_KEY_F11
        TV_KEY_F12
        TV_KEY_ESCAPE
        TV_KEY_DELETE
        TV_KEY_PAUSE
        TV_KEY_ALT_RIGHT
        TV_KEY_LEFTCONTROL
        TV_KEY_RIGHTCONTROL
        TV_KEY_LEFTSHIFT
        TV_KEY_RIGHTSHIFT
        TV_KEY_NUMPAD1
        TV_KEY_NUMPAD2
        TV_KEY_NUMPAD3
        TV_KEY_NUMPAD4
        TV_KEY_NUMPAD6
        TV_KEY_NUMPAD7
        TV_KEY_NUMPAD8
        TV_KEY_NUMPAD9
        TV_KEY_NUMPADMINUS
        TV_KEY_NUMPADPLUS
        TV_KEY_NUMPADPERIOD
        TV_KEY_NUMPADSLASH
        TV_KEY_NUMPADSTAR
    End Enum

    Public Enum CONST_TV_BLENDINGMODE
        TV_BLEND_ADDALPHA = 1
        TV_BLEND_ALPHA
    End Enum

    ''' <summary>A colour key is the key colour itself, packed as TVGlobals.RGBA packs it (the code also casts such colours into this type).</summary>
    Public Enum CONST_TV_COLORKEY
        TV_COLORKEY_BLACK = &HFF000000
        TV_COLORKEY_BLUE = &HFF0000FF
    End Enum

    Public Enum CONST_TV_CULLING
        TV_BACK_CULL = 1
        TV_FRONT_CULL
    End Enum

    Public Enum CONST_TV_DEPTHBUFFER
        TV_ZBUFFER = 1
    End Enum

    Public Enum CONST_TV_IMAGEFORMAT
        TV_IMAGE_PNG = 1
    End Enum

    Public Enum CONST_TV_LANDSCAPE_AFFINE
        TV_AFFINE_LOW = 1
    End Enum

    Public Enum CONST_TV_LANDSCAPE_HOLETYPE
        TV_HOLE_ON = 1
        TV_HOLE_PASSABLE
    End Enum

    Public Enum CONST_TV_LIGHTINGMODE
        TV_LIGHTING_MANAGED = 1
    End Enum

    Public Enum CONST_TV_MULTISAMPLE_TYPE
        TV_MULTISAMPLE_8_SAMPLES = 1
    End Enum

    Public Enum CONST_TV_NODETYPE
        TV_NODETYPE_ACTOR = 1
    End Enum

    Public Enum CONST_TV_PHYSICSBODY_BOUNDING
        TV_BODY_BOX = 1
        TV_BOUND_TRIANGLESET
    End Enum

    Public Enum CONST_TV_RENDERSURFACEFORMAT
        TV_FMT_A8R8G8B8 = 1
    End Enum

    Public Enum CONST_TV_TESTTYPE
        TV_TESTTYPE_ACCURATETESTING = 1
        TV_TEST_TRIANGLE
    End Enum

    Public Enum CONST_TV_TEXTUREMODE
        TV_TEXTUREMODE_16BITS = 1
        TV_TEXTUREMODE_32BITS
    End Enum

    Public Enum CONST_TV_ACTORMODE
        Unset
    End Enum

    Public Enum CONST_TV_ANGLE
        Unset
    End Enum

    Public Enum CONST_TV_FOG
        Unset
    End Enum

    Public Enum CONST_TV_FOGTYPE
        Unset
    End Enum

    Public Enum CONST_TV_PHYSICS_FRICTION
        Unset
    End Enum

    Public Enum CONST_TV_PHYSICS_SOLVER
        Unset
    End Enum
#End Region

End Namespace
