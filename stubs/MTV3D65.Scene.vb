''' A plain stand-in for the MTV3D65 engine's scene side: globals, maths, scene, meshes, actors, camera, landscape,
''' node paths, materials, textures, lights and atmosphere. It keeps the state the program reads back and draws nothing.
''' Angles are radians: rotation (x pitch, y yaw, z roll); yaw θ faces (sin θ, 0, cos θ); row 3 of a rotation matrix is forward.
''' Hits: each mesh stands for a box (CreateBox's size, CreateSphere's diameter, AddFloor's floor, else a unit box) scaled and
''' centred on its position, each actor for a person-sized box on its position, each landscape for a flat rectangle at its
''' height; segment tests and picks report the nearest enabled one whose collision is on.
Imports System.Math

Namespace MTV3D65

#Region "Rotation helpers"
    ''' <summary>Rotation maths shared by meshes, actors, the camera (and the physics stand-in).</summary>
    Friend Module TVRotation
        ''' <summary>Rotation matrix of (pitch, yaw, roll), roll applied first, with vPos in row 4.</summary>
        Friend Function Matrix(ByVal vRot As TV_3DVECTOR, ByVal vPos As TV_3DVECTOR) As TV_3DMATRIX
            Dim sp As Single = Sin(vRot.x), cp As Single = Cos(vRot.x), sy As Single = Sin(vRot.y), cy As Single = Cos(vRot.y)
            Dim sr As Single = Sin(vRot.z), cr As Single = Cos(vRot.z)
            Dim m As TV_3DMATRIX
            m.m11 = cr * cy + sr * sp * sy : m.m12 = sr * cp : m.m13 = sr * sp * cy - cr * sy
            m.m21 = cr * sp * sy - sr * cy : m.m22 = cr * cp : m.m23 = sr * sy + cr * sp * cy
            m.m31 = cp * sy : m.m32 = -sp : m.m33 = cp * cy
            m.m41 = vPos.x : m.m42 = vPos.y : m.m43 = vPos.z : m.m44 = 1
            Return m
        End Function

        ''' <summary>The (pitch, yaw, roll) of a rotation matrix.</summary>
        Friend Function Angles(ByVal m As TV_3DMATRIX) As TV_3DVECTOR
            Return New TV_3DVECTOR(Asin(Max(-1, Min(1, -m.m32))), Atan2(m.m31, m.m33), Atan2(m.m12, m.m22))
        End Function

        ''' <summary>The (pitch, yaw, 0) that points the forward axis from vFrom at vTo.</summary>
        Friend Function Facing(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR) As TV_3DVECTOR
            Dim dx As Single = vTo.x - vFrom.x, dy As Single = vTo.y - vFrom.y, dz As Single = vTo.z - vFrom.z
            Return New TV_3DVECTOR(Atan2(-dy, Sqrt(dx * dx + dz * dz)), Atan2(dx, dz), 0)
        End Function
    End Module
#End Region

#Region "Hit tests"
    ''' <summary>Segment tests shared by the scene, meshes, picks and the physics stand-in.</summary>
    Friend Module TVHits
        Friend lLandscapes As New List(Of TVLandscape)        ' the generated landscapes
        Friend sngFOV As Single = 60, sngFar As Single = 1000  ' the view frustum last set (degrees, units)

        ''' <summary>True when the segment meets the box; sngAt is where it enters, as a share of the way (0 when it starts inside).</summary>
        Friend Function SegmentBox(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByVal vMin As TV_3DVECTOR, ByVal vMax As TV_3DVECTOR, ByRef sngAt As Single) As Boolean
            Dim aFrom() As Single = {vFrom.x, vFrom.y, vFrom.z}, aTo() As Single = {vTo.x, vTo.y, vTo.z}
            Dim aMin() As Single = {vMin.x, vMin.y, vMin.z}, aMax() As Single = {vMax.x, vMax.y, vMax.z}
            Dim sngIn As Single = 0, sngOut As Single = 1
            For i As Integer = 0 To 2
                Dim sngLow As Single = Min(aMin(i), aMax(i)), sngHigh As Single = Max(aMin(i), aMax(i))
                If aTo(i) = aFrom(i) Then
                    If aFrom(i) < sngLow Or aFrom(i) > sngHigh Then Return False
                Else
                    Dim t1 As Single = (sngLow - aFrom(i)) / (aTo(i) - aFrom(i)), t2 As Single = (sngHigh - aFrom(i)) / (aTo(i) - aFrom(i))
                    sngIn = Max(sngIn, Min(t1, t2)) : sngOut = Min(sngOut, Max(t1, t2))
                    If sngIn > sngOut Then Return False
                End If
            Next
            sngAt = sngIn
            Return True
        End Function

        ''' <summary>
        ''' The nearest hit on the segment among the object types asked for (a CONST_TV_OBJECT_TYPE mask, 0 for all): its
        ''' type, entity id (0 for a landscape), impact point and distance. fnTake, when given, leaves out the entities it refuses.
        ''' </summary>
        Friend Function Nearest(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByVal iTypes As Integer, ByRef tResult As TV_COLLISIONRESULT, Optional ByVal fnTake As Func(Of TVEntity, Boolean) = Nothing) As Boolean
            Dim sngBest As Single = 2, sngAt As Single
            tResult = New TV_COLLISIONRESULT
            If iTypes = 0 Then iTypes = CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Or CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE Or CONST_TV_OBJECT_TYPE.TV_OBJECT_ACTOR
            For Each e As TVEntity In TVEntity.dEntities.Values
                Dim eType As CONST_TV_OBJECT_TYPE = If(TypeOf e Is TVActor, CONST_TV_OBJECT_TYPE.TV_OBJECT_ACTOR, CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH)
                If (iTypes And eType) <> 0 AndAlso (fnTake Is Nothing OrElse fnTake(e)) AndAlso e.HitBy(vFrom, vTo, sngAt) AndAlso sngAt < sngBest Then
                    sngBest = sngAt : tResult.eCollidedObjectType = eType : tResult.iEntityID = e.GetIndex()
                End If
            Next
            If (iTypes And CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE) <> 0 Then
                For Each lLand As TVLandscape In lLandscapes
                    If lLand.HitBy(vFrom, vTo, sngAt) AndAlso sngAt < sngBest Then
                        sngBest = sngAt : tResult.eCollidedObjectType = CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE : tResult.iEntityID = 0
                    End If
                Next
            End If
            If sngBest > 1 Then Return False
            tResult.bHasCollided = True
            tResult.vCollisionImpact = New TV_3DVECTOR(vFrom.x + (vTo.x - vFrom.x) * sngBest, vFrom.y + (vTo.y - vFrom.y) * sngBest, vFrom.z + (vTo.z - vFrom.z) * sngBest)
            tResult.fDistance = sngBest * Sqrt((vTo.x - vFrom.x) ^ 2 + (vTo.y - vFrom.y) ^ 2 + (vTo.z - vFrom.z) ^ 2)
            Return True
        End Function
    End Module
#End Region

#Region "TVEntity"
    ''' <summary>
    ''' What meshes and actors share: transform, tag, enabled state and one id, which is both GetIndex and the entity id
    ''' of collision results. Live entities are registered by id (TVGlobals.GetMeshFromEntityID/GetActorFromEntityID).
    ''' The physics stand-in reads and writes them through SetPosition/GetPosition/SetRotation/GetRotation.
    ''' </summary>
    Public MustInherit Class TVEntity
        Friend Shared dEntities As New Dictionary(Of Integer, TVEntity)
        Private Shared iLastID As Integer
        Protected iID As Integer
        Protected vPos, vRot As TV_3DVECTOR
        Protected vScale As New TV_3DVECTOR(1, 1, 1)
        Protected szTag As String = ""
        Protected bEnabled As Boolean = True
        Protected bCollision As Boolean = True
        Protected vBoxMin As New TV_3DVECTOR(-0.5, -0.5, -0.5), vBoxMax As New TV_3DVECTOR(0.5, 0.5, 0.5)   ' the shape's box, unscaled

        Protected Sub New()
            Register()
        End Sub

        Protected Sub Register()
            iLastID += 1
            iID = iLastID
            dEntities(iID) = Me
        End Sub

        Friend Shared Function Find(ByVal iEntity As Integer) As TVEntity
            Dim e As TVEntity = Nothing
            dEntities.TryGetValue(iEntity, e)
            Return e
        End Function

        Public Sub SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vPos = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Function GetPosition() As TV_3DVECTOR
            Return vPos
        End Function
        Public Sub SetRotation(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vRot = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Function GetRotation() As TV_3DVECTOR
            Return vRot
        End Function
        Public Sub SetScale(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vScale = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Function GetScale() As TV_3DVECTOR
            Return vScale
        End Function
        Public Function GetRotationMatrix() As TV_3DMATRIX
            Return TVRotation.Matrix(vRot, New TV_3DVECTOR(0, 0, 0))
        End Function
        ''' <summary>Rotation and position; rows 1-3 stay unit axes (the code takes row 3 as the facing direction).</summary>
        Public Function GetMatrix() As TV_3DMATRIX
            Return TVRotation.Matrix(vRot, vPos)
        End Function
        Public Sub LookAtPoint(ByVal vTarget As TV_3DVECTOR, ByVal bFlag As Boolean)
            vRot = TVRotation.Facing(vPos, vTarget)
        End Sub
        Public Function GetIndex() As Integer
            Return iID
        End Function
        Public Sub Enable(ByVal bEnable As Boolean)
            bEnabled = bEnable
        End Sub
        Public Sub SetTag(ByVal szNewTag As String)
            szTag = szNewTag
        End Sub
        Public Sub Destroy()
            dEntities.Remove(iID)
        End Sub
        Public Sub SetCollisionEnable(ByVal bEnable As Boolean)
            bCollision = bEnable
        End Sub

        ''' <summary>The box that stands for the entity in hit tests: its shape's box, scaled, around its position.</summary>
        Friend Overridable Sub GetBox(ByRef vMin As TV_3DVECTOR, ByRef vMax As TV_3DVECTOR)
            vMin = New TV_3DVECTOR(vPos.x + vBoxMin.x * vScale.x, vPos.y + vBoxMin.y * vScale.y, vPos.z + vBoxMin.z * vScale.z)
            vMax = New TV_3DVECTOR(vPos.x + vBoxMax.x * vScale.x, vPos.y + vBoxMax.y * vScale.y, vPos.z + vBoxMax.z * vScale.z)
        End Sub
        ''' <summary>Whether the segment meets the box of this entity, enabled and with its collision on; sngAt as TVHits.SegmentBox.</summary>
        Friend Function HitBy(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByRef sngAt As Single) As Boolean
            Dim vMin, vMax As TV_3DVECTOR
            If Not (bEnabled And bCollision) Then Return False
            GetBox(vMin, vMax)
            Return TVHits.SegmentBox(vFrom, vTo, vMin, vMax, sngAt)
        End Function

        ''' <summary>A copy with its own id and registration.</summary>
        Protected Function Copy() As TVEntity
            Dim e As TVEntity = CType(MemberwiseClone(), TVEntity)
            e.Register()
            Return e
        End Function

        ' Drawing state: nothing is drawn.
        Public Sub LoadXFile(ByVal szFile As String, Optional ByVal bFlag As Boolean = False)
        End Sub
        Public Sub Render(Optional ByVal bUpdate As Boolean = True)
        End Sub
        Public Sub ComputeNormals()
        End Sub
        Public Sub SetAlphaTest(ByVal bEnable As Boolean, Optional ByVal iRef As Integer = 0, Optional ByVal bFlag As Boolean = False)
        End Sub
        Public Sub SetBlendingMode(ByVal eMode As CONST_TV_BLENDINGMODE)
        End Sub
        Public Sub SetCullMode(ByVal eMode As CONST_TV_CULLING)
        End Sub
        Public Sub SetLightingMode(ByVal eMode As CONST_TV_LIGHTINGMODE)
        End Sub
        Public Sub SetMaterial(ByVal iMaterial As Integer, Optional ByVal iGroup As Integer = 0)
        End Sub
        Public Sub SetShadowCast(ByVal bCast As Boolean, ByVal bFlag As Boolean)
        End Sub
        Public Sub SetTextureEx(ByVal iLayer As Integer, ByVal iTexture As Integer, Optional ByVal iGroup As Integer = 0)
        End Sub
    End Class
#End Region

#Region "TVMesh"
    Public Class TVMesh
        Inherits TVEntity

        Public Function Duplicate(Optional ByVal a As Integer = 0, Optional ByVal b As Boolean = False) As TVMesh
            Return CType(Copy(), TVMesh)
        End Function
        Public Function GetEntityIndex() As Integer
            Return iID
        End Function
        Public Function GetTag() As String
            Return szTag
        End Function
        Public Function IsEnabled() As Boolean
            Return bEnabled
        End Function
        Public Sub SetRotationMatrix(ByVal m As TV_3DMATRIX)
            vRot = TVRotation.Angles(m)
        End Sub
        ''' <summary>Moves along the forward axis (the code passes 0 for the other two).</summary>
        Public Sub MoveRelative(ByVal sngForward As Single, ByVal a1 As Single, ByVal a2 As Single)
            Dim m As TV_3DMATRIX = GetRotationMatrix()
            SetPosition(vPos.x + m.m31 * sngForward, vPos.y + m.m32 * sngForward, vPos.z + m.m33 * sngForward)
        End Sub
        Public Function Collision(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, Optional ByVal eTest As CONST_TV_TESTTYPE = 0) As Boolean
            Return HitBy(vFrom, vTo, 0)
        End Function
        Public Function AdvancedCollision(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByRef tResult As TV_COLLISIONRESULT) As Boolean
            Return TVHits.Nearest(vFrom, vTo, CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH, tResult, Function(e) e Is Me)
        End Function

        ' The shape's box stands for its geometry in hit tests.
        Public Sub CreateBox(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vBoxMin = New TV_3DVECTOR(-x / 2, -y / 2, -z / 2) : vBoxMax = New TV_3DVECTOR(x / 2, y / 2, z / 2)
        End Sub
        Public Sub CreateSphere(ByVal sngRadius As Single, ByVal iSlices As Integer, Optional ByVal iStacks As Integer = 0)
            CreateBox(2 * sngRadius, 2 * sngRadius, 2 * sngRadius)
        End Sub
        Public Sub AddFloor(ByVal iTexture As Integer, ByVal x1 As Single, ByVal z1 As Single, ByVal x2 As Single, ByVal z2 As Single, ByVal y As Single, ByVal sngTileU As Single, ByVal sngTileV As Single, ByVal bFlag As Boolean)
            vBoxMin = New TV_3DVECTOR(x1, y, z1) : vBoxMax = New TV_3DVECTOR(x2, y, z2)
        End Sub

        ' Geometry and drawing state: nothing is drawn.
        Public Sub LoadTVM(ByVal szFile As String, Optional ByVal bFlag As Boolean = False)
        End Sub
        Public Sub CompactMesh()
        End Sub
        Public Sub ComputeBoundings()
        End Sub
        Public Sub SetBillboardType(ByVal iType As Integer)
        End Sub
        Public Sub SetColor(ByVal iColor As Integer, Optional ByVal bFlag As Boolean = False)
        End Sub
        Public Sub SetTexture(ByVal iTexture As Integer, Optional ByVal iGroup As Integer = 0)
        End Sub
        Public Sub SetTextureModEnable(ByVal bEnable As Boolean)
        End Sub
        Public Sub SetTextureModTranslationScale(ByVal sngTU As Single, ByVal sngTV As Single, ByVal sngSU As Single, ByVal sngSV As Single)
        End Sub
    End Class
#End Region

#Region "TVActor"
    ''' <summary>
    ''' An animated model. Animation ids are given per name on first request. The current animation plays from key frame 0
    ''' at ANIM_FPS frames a second times the play speed, over ANIM_FRAMES frames; it wraps when looping, else stops on the last frame.
    ''' </summary>
    Public Class TVActor
        Inherits TVEntity
        Private Const ANIM_FPS As Single = 30, ANIM_FRAMES As Single = 15
        Private Shared swClock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Private lAnimations As New List(Of String), lBones As New List(Of String)
        Private dTextures As New Dictionary(Of Integer, Integer)
        Private szName As String = ""
        Private iAnimation As Integer = -1
        Private sngKeyFrame, sngSpeed As Single
        Private bLoop As Boolean = True, bPlaying As Boolean = True
        Private dblLastMs As Double

        Public Function Duplicate() As TVActor
            Dim a As TVActor = CType(Copy(), TVActor)
            a.lAnimations = New List(Of String)(lAnimations)
            a.lBones = New List(Of String)(lBones)
            a.dTextures = New Dictionary(Of Integer, Integer)(dTextures)
            Return a
        End Function
        Public Sub SetName(ByVal szNewName As String)
            szName = szNewName
        End Sub
        Public Function GetName() As String
            Return szName
        End Function
        Public Sub RotateY(ByVal sngAngle As Single, ByVal bRelative As Boolean)
            vRot.y += sngAngle
        End Sub
        Public Sub SetTexture(ByVal iTexture As Integer, Optional ByVal iGroup As Integer = 0)
            dTextures(iGroup) = iTexture
        End Sub
        Public Function GetTexture(ByVal iGroup As Integer) As Integer
            Dim iTexture As Integer
            dTextures.TryGetValue(iGroup, iTexture)
            Return iTexture
        End Function
        Public Function GetBoneID(ByVal szBone As String) As Integer
            Return NameID(lBones, szBone)
        End Function
        ''' <summary>Follows the parent actor: its position plus the offset, its rotation plus the given rotation (bones are not modelled).</summary>
        Public Sub SetParentEx(ByVal eType As CONST_TV_NODETYPE, ByVal iParent As Integer, ByVal iBone As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal rx As Single, ByVal ry As Single, ByVal rz As Single, ByVal bFlag As Boolean)
            Dim p As TVEntity = Find(iParent)
            If p Is Nothing Then Exit Sub
            ' Position and rotation are copied once from the parent's current values, so a later
            ' move of the parent is not passed on here, unlike the engine, where an attached child
            ' keeps moving with its parent.
            SetPosition(p.GetPosition.x + x, p.GetPosition.y + y, p.GetPosition.z + z)
            SetRotation(p.GetRotation.x + rx, p.GetRotation.y + ry, p.GetRotation.z + rz)
        End Sub
        Public Sub GetBoundingSphere(ByRef vCenter As TV_3DVECTOR, ByRef sngRadius As Single)
            ' The radius is always 0 in this stub and the centre is just the actor's position,
            ' unlike the engine, which gives the bounding sphere of the actor's loaded geometry.
            vCenter = vPos
            sngRadius = 0
        End Sub
        ''' <summary>A person-sized box, 1 x 2 x 1, on the actor's position, whatever its scale.</summary>
        Friend Overrides Sub GetBox(ByRef vMin As TV_3DVECTOR, ByRef vMax As TV_3DVECTOR)
            vMin = New TV_3DVECTOR(vPos.x - 0.5!, vPos.y - 1, vPos.z - 0.5!)
            vMax = New TV_3DVECTOR(vPos.x + 0.5!, vPos.y + 1, vPos.z + 0.5!)
        End Sub

        ' Animations
        Private Shared Function NameID(ByVal lNames As List(Of String), ByVal szName As String) As Integer
            If Not lNames.Contains(szName) Then lNames.Add(szName)
            Return lNames.IndexOf(szName)
        End Function
        ''' <summary>Moves the key frame on by the real time since the last look.</summary>
        Private Sub Advance()
            Dim dblNow As Double = swClock.Elapsed.TotalMilliseconds
            If bPlaying AndAlso iAnimation >= 0 Then
                sngKeyFrame += CSng((dblNow - dblLastMs) / 1000 * ANIM_FPS * sngSpeed)
                If sngKeyFrame >= ANIM_FRAMES - 1 Then sngKeyFrame = If(bLoop, sngKeyFrame Mod (ANIM_FRAMES - 1), ANIM_FRAMES - 1)
            End If
            dblLastMs = dblNow
        End Sub
        Public Function GetAnimationIDByName(ByVal szAnimation As String) As Integer
            Return NameID(lAnimations, szAnimation)
        End Function
        Public Function GetAnimationName(ByVal iID As Integer) As String
            Return If(iID >= 0 AndAlso iID < lAnimations.Count, lAnimations(iID), "")
        End Function
        Public Sub SetAnimationID(ByVal iID As Integer)
            Advance()
            iAnimation = iID
            sngKeyFrame = 0
            sngSpeed = 1
            bPlaying = True
        End Sub
        Public Sub BlendAnimationTo(ByVal iID As Integer, ByVal sngTime As Single)
            ' The new animation starts at once from key frame 0 and sngTime is ignored in this
            ' stub, unlike the engine, which blends from the current animation into the new one
            ' over that time.
            SetAnimationID(iID)
        End Sub
        Public Sub SetAnimationByName(ByVal szAnimation As String)
            SetAnimationID(GetAnimationIDByName(szAnimation))
        End Sub
        Public Function GetCurrentAnimation() As Integer
            Return iAnimation
        End Function
        Public Function GetAnimationID() As Integer
            Return iAnimation
        End Function
        Public Function GetAnimationLength(ByVal iID As Integer) As Single
            ' Every animation is reported as ANIM_FRAMES frames long here, whatever iID is, unlike
            ' the engine, which gives each animation's own length from the loaded model.
            Return ANIM_FRAMES
        End Function
        Public Function GetKeyFrame() As Single
            Advance()
            Return sngKeyFrame
        End Function
        Public Sub SetAnimationLoop(ByVal bLooping As Boolean)
            Advance()
            bLoop = bLooping
        End Sub
        Public Sub PlayAnimation(Optional ByVal sngPlaySpeed As Single = 1)
            Advance()
            sngSpeed = sngPlaySpeed
            bPlaying = True
        End Sub
        Public Sub StopAnimation()
            Advance()
            bPlaying = False
        End Sub
        Public Sub Update()
            Advance()
        End Sub

        ' Drawing state: nothing is drawn.
        Public Sub LoadTVA(ByVal szFile As String)
        End Sub
        Public Sub SetActorMode(ByVal eMode As CONST_TV_ACTORMODE)
        End Sub
        Public Sub SetBoneRotation(ByVal iBone As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal bFlag As Boolean)
        End Sub
        Public Sub SetGroupEnable(ByVal iGroup As Integer, ByVal bEnable As Boolean)
        End Sub
    End Class
#End Region

#Region "TVCamera"
    Public Class TVCamera
        Friend vPos, vRot As TV_3DVECTOR

        Public Sub SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vPos = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Function GetPosition() As TV_3DVECTOR
            Return vPos
        End Function
        Public Sub SetRotation(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vRot = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Sub SetRotationMatrix(ByVal m As TV_3DMATRIX)
            vRot = TVRotation.Angles(m)
        End Sub
        ''' <summary>The point one unit ahead along the forward axis.</summary>
        Public Function GetLookAt() As TV_3DVECTOR
            Dim m As TV_3DMATRIX = TVRotation.Matrix(vRot, vPos)
            Return New TV_3DVECTOR(vPos.x + m.m31, vPos.y + m.m32, vPos.z + m.m33)
        End Function
        ''' <summary>Sits at the offset in the matrix's own axes and turns with it.</summary>
        Public Sub ChaseCameraMatrix(ByVal m As TV_3DMATRIX, ByVal vOffset As TV_3DVECTOR, ByVal vLookAt As TV_3DVECTOR, ByVal sngSpeed As Single, ByVal bFlag As Boolean)
            vRot = TVRotation.Angles(m)
            SetPosition(m.m41 + vOffset.x * m.m11 + vOffset.y * m.m21 + vOffset.z * m.m31, m.m42 + vOffset.x * m.m12 + vOffset.y * m.m22 + vOffset.z * m.m32, m.m43 + vOffset.x * m.m13 + vOffset.y * m.m23 + vOffset.z * m.m33)
        End Sub
        ''' <summary>Sits sngDistance from the mesh at yaw sngAngle, sngHeight above it, looking at it.</summary>
        Public Sub RotateAroundMesh(ByVal pMesh As TVMesh, ByVal bFlag As Boolean, ByVal sngAngle As Single, ByVal sngDistance As Single, ByVal sngHeight As Single)
            Dim vTarget As TV_3DVECTOR = pMesh.GetPosition()
            SetPosition(vTarget.x - Sin(sngAngle) * sngDistance, vTarget.y + sngHeight, vTarget.z - Cos(sngAngle) * sngDistance)
            vRot = TVRotation.Facing(vPos, vTarget)
        End Sub
        Public Sub SetViewFrustum(ByVal sngFOV As Single, ByVal sngFar As Single, ByVal sngNear As Single)
            TVHits.sngFOV = sngFOV : TVHits.sngFar = sngFar
        End Sub
    End Class
#End Region

#Region "TVCameraFactory"
    ''' <summary>Only named in a declaration the program never uses.</summary>
    Public Class TVCameraFactory
    End Class
#End Region

#Region "TVCollisionResult"
    ''' <summary>A pick result (nothing hit: type 0, no mesh, impact at the origin).</summary>
    Public Class TVCollisionResult
        Friend tResult As TV_COLLISIONRESULT

        Public Function GetCollisionObjectType() As CONST_TV_OBJECT_TYPE
            Return tResult.eCollidedObjectType
        End Function
        Public Function GetCollisionMesh() As TVMesh
            Return TryCast(TVEntity.Find(tResult.iEntityID), TVMesh)
        End Function
        Public Function GetCollisionImpact() As TV_3DVECTOR
            Return tResult.vCollisionImpact
        End Function
        Public Function GetCollisionGroup() As Integer
            Return tResult.iGroupIndex
        End Function
    End Class
#End Region

#Region "TVScene"
    Public Class TVScene
        Private cCamera As New TVCamera

        Public Function GetCamera() As TVCamera
            Return cCamera
        End Function
        Public Function CreateMeshBuilder() As TVMesh
            Return New TVMesh
        End Function
        Public Function CreateBillboard(ByVal iTexture As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal sngWidth As Single, ByVal sngHeight As Single, ByVal szName As String) As TVMesh
            ' The texture, width, height and name are ignored here, so the billboard stands as a
            ' unit box at that position in hit tests, unlike the engine, which builds a textured
            ' quad of the given size.
            CreateBillboard = New TVMesh
            CreateBillboard.SetPosition(x, y, z)
        End Function
        Public Function CreateActor() As TVActor
            Return New TVActor
        End Function
        Public Function CreateLandscape(ByVal iID As Integer) As TVLandscape
            Return New TVLandscape
        End Function
        Public Function CreateMiniMesh(ByVal iCount As Integer, ByVal szName As String) As TVMiniMesh
            Return New TVMiniMesh
        End Function
        Public Function CreateShader() As TVShader
            Return New TVShader
        End Function
        Public Function CreateRenderSurface(ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal bFlag As Boolean, ByVal eFormat As CONST_TV_RENDERSURFACEFORMAT) As TVRenderSurface
            Return New TVRenderSurface
        End Function
        Public Function CreateRenderSurfaceEx(Optional ByVal iWidth As Integer = 0, Optional ByVal iHeight As Integer = 0, Optional ByVal eFormat As CONST_TV_RENDERSURFACEFORMAT = 0, Optional ByVal a As Boolean = False, Optional ByVal b As Boolean = False, Optional ByVal c As Integer = 0) As TVRenderSurface
            Return New TVRenderSurface
        End Function
        ''' <summary>The nearest hit on the ray from the camera through the cursor (x, y in the game window), out to the far plane.</summary>
        Public Function MousePick(ByVal x As Single, ByVal y As Single, Optional ByVal iObjectTypes As Integer = 0, Optional ByVal eTest As CONST_TV_TESTTYPE = 0) As TVCollisionResult
            Dim sizeWindow As Drawing.Size = If(TVEngine.ctlWindow Is Nothing, New Drawing.Size(640, 480), TVEngine.ctlWindow.ClientSize)
            Dim sngTan As Single = Tan(TVHits.sngFOV * PI / 360)           ' the field of view is vertical
            Dim sngRight As Single = (2 * x / sizeWindow.Width - 1) * sngTan * sizeWindow.Width / sizeWindow.Height
            Dim sngUp As Single = (1 - 2 * y / sizeWindow.Height) * sngTan
            Dim m As TV_3DMATRIX = TVRotation.Matrix(cCamera.vRot, cCamera.vPos)
            Dim vTo As New TV_3DVECTOR(m.m41 + (sngRight * m.m11 + sngUp * m.m21 + m.m31) * TVHits.sngFar, m.m42 + (sngRight * m.m12 + sngUp * m.m22 + m.m32) * TVHits.sngFar, m.m43 + (sngRight * m.m13 + sngUp * m.m23 + m.m33) * TVHits.sngFar)
            MousePick = New TVCollisionResult
            TVHits.Nearest(cCamera.vPos, vTo, iObjectTypes, MousePick.tResult, Function(e) Not e.HitBy(cCamera.vPos, cCamera.vPos, 0))   ' not what holds the camera
        End Function
        ''' <summary>The nearest hit on the segment (see TVHits.Nearest); iNumCollisions is 1 or 0.</summary>
        Public Function AdvancedCollision(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByRef tResult As TV_COLLISIONRESULT, ByVal iObjectTypes As Integer, ByVal iTestType As Integer, Optional ByRef iNumCollisions As Integer = 0) As Boolean
            AdvancedCollision = TVHits.Nearest(vFrom, vTo, iObjectTypes, tResult)
            iNumCollisions = If(AdvancedCollision, 1, 0)
        End Function
        Public Sub DestroyAllMeshes()
            DestroyAll(GetType(TVMesh))
        End Sub
        Public Sub DestroyAllActors()
            DestroyAll(GetType(TVActor))
        End Sub
        Private Sub DestroyAll(ByVal tKind As Type)
            For Each e As TVEntity In New List(Of TVEntity)(TVEntity.dEntities.Values)
                If e.GetType() Is tKind Then e.Destroy()
            Next
        End Sub

        Public Sub DestroyAllLandscapes()
            TVHits.lLandscapes.Clear()
        End Sub

        ' Scene settings and drawing: nothing is drawn.
        Public Sub DestroyAllMinimeshes()
        End Sub
        Public Sub FinalizeShadows()
        End Sub
        Public Sub RenderAllMeshes(ByVal bFlag As Boolean)
        End Sub
        Public Sub SetAutoTransColor(ByVal iColor As Integer, Optional ByVal bFlag As Boolean = False)
        End Sub
        Public Sub SetDepthBuffer(ByVal eBuffer As CONST_TV_DEPTHBUFFER)
        End Sub
        Public Sub SetShadeMode(ByVal iMode As Integer)
        End Sub
        Public Sub SetShadowParameters(ByVal iColor As Integer, ByVal bFlag As Boolean)
        End Sub
        Public Sub SetTextureFilter(ByVal iFilter As Integer)
        End Sub
        Public Sub SetViewFrustum(ByVal sngFOV As Single, ByVal sngFar As Single)
            TVHits.sngFOV = sngFOV : TVHits.sngFar = sngFar
        End Sub
    End Class
#End Region

#Region "TVMiniMesh"
    ''' <summary>Many copies of one mesh, drawn only; nothing is read back.</summary>
    Public Class TVMiniMesh
        Public Sub CreateFromMesh(ByVal pMesh As TVMesh)
        End Sub
        Public Sub EnableMiniMesh(ByVal iIndex As Integer, ByVal bEnable As Boolean)
        End Sub
        Public Sub SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal iIndex As Integer)
        End Sub
        Public Sub SetRotation(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal iIndex As Integer)
        End Sub
        Public Sub SetScale(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal iIndex As Integer)
        End Sub
        Public Sub SetAlphaTest(ByVal bEnable As Boolean, ByVal iRef As Integer, ByVal bFlag As Boolean)
        End Sub
        Public Sub SetCullMode(ByVal eMode As CONST_TV_CULLING)
        End Sub
        Public Sub SetMaterial(ByVal iMaterial As Integer)
        End Sub
        Public Sub Render()
        End Sub
        Public Sub Destroy()
        End Sub
    End Class
#End Region

#Region "TVLandscape"
    ''' <summary>A flat terrain at its position's height (no height map is read), of width x height chunks of 256 units.</summary>
    Public Class TVLandscape
        Private vPos As TV_3DVECTOR
        Private vScale As New TV_3DVECTOR(1, 1, 1)
        Private iPrecision, iWidth, iHeight As Integer

        Public Sub GenerateTerrain(ByVal szHeightmap As String, ByVal iPrec As Integer, ByVal iChunksX As Integer, ByVal iChunksZ As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal bFlag As Boolean)
            iPrecision = iPrec : iWidth = iChunksX : iHeight = iChunksZ
            SetPosition(x, y, z)
            TVHits.lLandscapes.Add(Me)
        End Sub
        ''' <summary>The flat rectangle that stands for the terrain: from its position, width x height chunks of 256 units, scaled.</summary>
        Friend Sub GetBox(ByRef vMin As TV_3DVECTOR, ByRef vMax As TV_3DVECTOR)
            vMin = vPos
            vMax = New TV_3DVECTOR(vPos.x + iWidth * 256 * vScale.x, vPos.y, vPos.z + iHeight * 256 * vScale.z)
        End Sub
        Friend Function HitBy(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByRef sngAt As Single) As Boolean
            Dim vMin, vMax As TV_3DVECTOR
            GetBox(vMin, vMax)
            Return TVHits.SegmentBox(vFrom, vTo, vMin, vMax, sngAt)
        End Function
        Public Sub SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vPos = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Function GetPosition() As TV_3DVECTOR
            Return vPos
        End Function
        Public Sub SetScale(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            vScale = New TV_3DVECTOR(x, y, z)
        End Sub
        Public Function GetHeight(ByVal x As Single, ByVal z As Single) As Single
            Return vPos.y
        End Function
        Public Function GetPrecision() As Integer
            Return iPrecision
        End Function
        Public Function GetChunkCount() As Integer
            Return iWidth * iHeight
        End Function
        Public Function GetLandRealWidth() As Single
            Return iWidth * 256 * vScale.x
        End Function

        ' Texturing and drawing: nothing is drawn.
        Public Sub SetAffineLevel(ByVal eLevel As CONST_TV_LANDSCAPE_AFFINE)
        End Sub
        Public Sub ExpandTexture(ByVal iTexture As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer, ByVal bFlag As Boolean)
        End Sub
        Public Sub SetDetailTexture(ByVal iTexture As Integer)
        End Sub
        Public Sub SetDetailTextureScale(ByVal sngU As Single, ByVal sngV As Single)
        End Sub
        Public Sub SetLightingMode(ByVal eMode As CONST_TV_LIGHTINGMODE)
        End Sub
        Public Sub SetMaterial(ByVal iMaterial As Integer)
        End Sub
        Public Sub EnableTerrainHoles(ByVal bEnable As Boolean)
        End Sub
        Public Sub SetTerrainHole(ByVal x As Integer, ByVal z As Integer, ByVal eType As CONST_TV_LANDSCAPE_HOLETYPE)
        End Sub
        Public Sub Render()
        End Sub
        Public Sub DeleteAll()
            TVHits.lLandscapes.Remove(Me)
        End Sub
    End Class
#End Region

#Region "TVPath"
    ''' <summary>A list of node positions; an index past either end gives the nearest end (or the origin for no nodes).</summary>
    Public Class TVPath
        Friend lNodes As New List(Of TV_3DVECTOR)

        Public Function GetNodeCount() As Integer
            Return lNodes.Count
        End Function
        Public Function GetNode(ByVal iIndex As Integer) As TV_3DVECTOR
            If lNodes.Count = 0 Then Return New TV_3DVECTOR
            Return lNodes(Max(0, Min(iIndex, lNodes.Count - 1)))
        End Function
    End Class
#End Region

#Region "TVAI"
    ''' <summary>
    ''' A node graph: nodes are linked when within the search radius and the height change allowed. A path runs from the
    ''' start, through the shortest chain of linked nodes from the node nearest the start to the node nearest the goal, to the goal.
    ''' </summary>
    Public Class TVAI
        Private lNodes As New List(Of TV_3DVECTOR)
        Private lLinks As New List(Of List(Of Integer))
        Private sngRadius, sngAltChange As Single

        Public Sub InitNodeSystem()
            lNodes.Clear()
            lLinks.Clear()
        End Sub
        Public Sub SetNodeSystemParameters(ByVal sngSearchRadius As Single, ByVal sngMaxAltChange As Single)
            sngRadius = sngSearchRadius : sngAltChange = sngMaxAltChange
        End Sub
        Public Sub AddNode(ByVal x As Single, ByVal y As Single, ByVal z As Single, Optional ByVal iWeight As Integer = 0)
            lNodes.Add(New TV_3DVECTOR(x, y, z))
        End Sub
        ''' <summary>Links the nodes by distance and height alone (bCollisions is not applied).</summary>
        Public Sub CreateNodeGraph(ByVal bCollisions As Boolean)
            lLinks.Clear()
            For i As Integer = 0 To lNodes.Count - 1
                lLinks.Add(New List(Of Integer))
                For j As Integer = 0 To lNodes.Count - 1
                    If j <> i AndAlso Distance(i, j) <= sngRadius AndAlso Abs(lNodes(i).y - lNodes(j).y) <= sngAltChange Then lLinks(i).Add(j)
                Next
            Next
        End Sub
        Public Function GetNodeCount() As Integer
            Return lNodes.Count
        End Function
        Public Function GetNodePosition(ByVal iIndex As Integer) As TV_3DVECTOR
            Return lNodes(iIndex)
        End Function
        Public Sub Destroy()
            InitNodeSystem()
        End Sub

        ''' <summary>Writes the parameters, then one node a line.</summary>
        Public Sub Save(ByVal szFile As String)
            Dim lLines As New List(Of String) From {Invariant(sngRadius) & " " & Invariant(sngAltChange)}
            For Each v As TV_3DVECTOR In lNodes
                lLines.Add(Invariant(v.x) & " " & Invariant(v.y) & " " & Invariant(v.z))
            Next
            IO.File.WriteAllLines(szFile, lLines)
        End Sub
        ''' <summary>Reads what Save wrote and links the nodes; a missing file leaves the graph empty.</summary>
        Public Sub Load(ByVal szFile As String)
            InitNodeSystem()
            If Not IO.File.Exists(szFile) Then Exit Sub
            Dim aLines() As String = IO.File.ReadAllLines(szFile)
            Dim a() As String = aLines(0).Split(" "c)
            SetNodeSystemParameters(Val(a(0)), Val(a(1)))
            For i As Integer = 1 To aLines.Length - 1
                a = aLines(i).Split(" "c)
                AddNode(Val(a(0)), Val(a(1)), Val(a(2)))
            Next
            CreateNodeGraph(False)
        End Sub
        Private Shared Function Invariant(ByVal sng As Single) As String
            Return sng.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function Distance(ByVal i As Integer, ByVal j As Integer) As Single
            Return DistanceTo(lNodes(i), lNodes(j))
        End Function
        Private Shared Function DistanceTo(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As Single
            Return Sqrt((a.x - b.x) ^ 2 + (a.y - b.y) ^ 2 + (a.z - b.z) ^ 2)
        End Function
        Private Function Nearest(ByVal v As TV_3DVECTOR) As Integer
            Nearest = -1
            For i As Integer = 0 To lNodes.Count - 1
                If Nearest < 0 OrElse DistanceTo(lNodes(i), v) < DistanceTo(lNodes(Nearest), v) Then Nearest = i
            Next
        End Function

        ''' <summary>Sets iFound to 1 and returns the path when the nodes connect start and goal, else 0 and an empty path.</summary>
        Public Function FindNodePath(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByRef iFound As Integer) As TVPath
            Dim pPath As New TVPath
            iFound = 0
            Dim iStart As Integer = Nearest(vFrom), iGoal As Integer = Nearest(vTo)
            If iStart < 0 OrElse lLinks.Count <> lNodes.Count Then Return pPath
            ' Shortest route over the links (Dijkstra).
            Dim n As Integer = lNodes.Count
            Dim sngDist(n - 1) As Single, iPrev(n - 1) As Integer, bDone(n - 1) As Boolean
            For i As Integer = 0 To n - 1
                sngDist(i) = Single.MaxValue : iPrev(i) = -1
            Next
            sngDist(iStart) = 0
            Do
                Dim iCur As Integer = -1
                For i As Integer = 0 To n - 1
                    If Not bDone(i) AndAlso sngDist(i) < Single.MaxValue AndAlso (iCur < 0 OrElse sngDist(i) < sngDist(iCur)) Then iCur = i
                Next
                If iCur < 0 OrElse iCur = iGoal Then Exit Do
                bDone(iCur) = True
                For Each j As Integer In lLinks(iCur)
                    If sngDist(iCur) + Distance(iCur, j) < sngDist(j) Then sngDist(j) = sngDist(iCur) + Distance(iCur, j) : iPrev(j) = iCur
                Next
            Loop
            If sngDist(iGoal) = Single.MaxValue Then Return pPath
            pPath.lNodes.Add(vTo)
            Dim k As Integer = iGoal
            Do While k >= 0
                pPath.lNodes.Insert(0, lNodes(k))
                k = iPrev(k)
            Loop
            pPath.lNodes.Insert(0, vFrom)
            iFound = 1
            Return pPath
        End Function
    End Class
#End Region

#Region "TVGlobals"
    Public Class TVGlobals
        ''' <summary>Packs a colour (components 0 to 1) as a 32-bit ARGB integer, as System.Drawing.Color.ToArgb does.</summary>
        Public Function RGBA(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single) As Integer
            Return (Byte255(a) << 24) Or (Byte255(r) << 16) Or (Byte255(g) << 8) Or Byte255(b)
        End Function
        Private Shared Function Byte255(ByVal sng As Single) As Integer
            Return CInt(Max(0, Min(1, sng)) * 255)
        End Function
        ''' <summary>A colour key is its colour.</summary>
        Public Function Colorkey(ByVal eKey As CONST_TV_COLORKEY) As Integer
            Return eKey
        End Function
        Public Function TVColor(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single) As TV_COLOR
            Return New TV_COLOR(r, g, b, a)
        End Function
        Public Function Vector(ByVal x As Single, ByVal y As Single, ByVal z As Single) As TV_3DVECTOR
            Return New TV_3DVECTOR(x, y, z)
        End Function
        Public Function Vector3(ByVal x As Single, ByVal y As Single, ByVal z As Single) As TV_3DVECTOR
            Return New TV_3DVECTOR(x, y, z)
        End Function
        ''' <summary>The material of that name, or 0.</summary>
        Public Function GetMat(ByVal szName As String) As Integer
            Dim iID As Integer
            TVMaterialFactory.dMaterials.TryGetValue(szName, iID)
            Return iID
        End Function
        ''' <summary>The texture loaded under that name, or 0.</summary>
        Public Function GetTex(ByVal szName As String) As Integer
            Dim iID As Integer
            TVTextureFactory.dTextures.TryGetValue(szName, iID)
            Return iID
        End Function
        Public Function GetMeshFromEntityID(ByVal iEntity As Integer) As TVMesh
            Return TryCast(TVEntity.Find(iEntity), TVMesh)
        End Function
        Public Function GetActorFromEntityID(ByVal iEntity As Integer) As TVActor
            Return TryCast(TVEntity.Find(iEntity), TVActor)
        End Function
    End Class
#End Region

#Region "TVMathLibrary"
    Public Class TVMathLibrary
        Public Function Deg2Rad(ByVal sngDeg As Single) As Single
            Return sngDeg * PI / 180
        End Function
        Public Function Rad2Deg(ByVal sngRad As Single) As Single
            Return sngRad * 180 / PI
        End Function
        ''' <summary>Arc cosine, the argument clamped to [-1, 1].</summary>
        Public Function ACos(ByVal sng As Single) As Single
            Return System.Math.Acos(Max(-1, Min(1, sng)))
        End Function
        Public Function GetDistance2D(ByVal x1 As Single, ByVal z1 As Single, ByVal x2 As Single, ByVal z2 As Single) As Single
            Return Sqrt((x2 - x1) ^ 2 + (z2 - z1) ^ 2)
        End Function
        Public Function GetDistance3D(ByVal x1 As Single, ByVal y1 As Single, ByVal z1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal z2 As Single) As Single
            Return Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2 + (z2 - z1) ^ 2)
        End Function
        Public Function GetDistanceVec3D(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As Single
            Return GetDistance3D(a.x, a.y, a.z, b.x, b.y, b.z)
        End Function
        Public Function TVVec3Distance(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As Single
            Return GetDistance3D(a.x, a.y, a.z, b.x, b.y, b.z)
        End Function
        Public Function VAdd(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As TV_3DVECTOR
            Return New TV_3DVECTOR(a.x + b.x, a.y + b.y, a.z + b.z)
        End Function
        Public Function VSubtract(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As TV_3DVECTOR
            Return New TV_3DVECTOR(a.x - b.x, a.y - b.y, a.z - b.z)
        End Function
        Public Function VScale(ByVal v As TV_3DVECTOR, ByVal s As Single) As TV_3DVECTOR
            Return New TV_3DVECTOR(v.x * s, v.y * s, v.z * s)
        End Function
        Public Function VDotProduct(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As Single
            Return a.x * b.x + a.y * b.y + a.z * b.z
        End Function
        Public Function VCrossProduct(ByVal a As TV_3DVECTOR, ByVal b As TV_3DVECTOR) As TV_3DVECTOR
            Return New TV_3DVECTOR(a.y * b.z - a.z * b.y, a.z * b.x - a.x * b.z, a.x * b.y - a.y * b.x)
        End Function
        ''' <summary>The unit vector; a zero vector stays zero.</summary>
        Public Function VNormalize(ByVal v As TV_3DVECTOR) As TV_3DVECTOR
            Dim sngLen As Single = Sqrt(VDotProduct(v, v))
            Return If(sngLen = 0, v, VScale(v, 1 / sngLen))
        End Function
        ''' <summary>vResult = v transformed by m as a point (row vector, translation in row 4); vResult may be v itself.</summary>
        Public Sub TVVec3TransformCoord(ByRef vResult As TV_3DVECTOR, ByVal v As TV_3DVECTOR, ByVal m As TV_3DMATRIX)
            vResult = New TV_3DVECTOR(v.x * m.m11 + v.y * m.m21 + v.z * m.m31 + m.m41, v.x * m.m12 + v.y * m.m22 + v.z * m.m32 + m.m42, v.x * m.m13 + v.y * m.m23 + v.z * m.m33 + m.m43)
        End Sub
    End Class
#End Region

#Region "TVMaterialFactory"
    ''' <summary>Materials are ids by name (TVGlobals.GetMat); their colours are not used, nothing being drawn.</summary>
    Public Class TVMaterialFactory
        Friend Shared dMaterials As New Dictionary(Of String, Integer)
        Private Shared iLastID As Integer

        Public Sub CreateMaterial(ByVal szName As String)
            iLastID += 1
            dMaterials(szName) = iLastID
        End Sub
        Public Sub CreateMaterialQuick(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single, ByVal szName As String)
            CreateMaterial(szName)
        End Sub
        Public Sub SetAmbient(ByVal iMaterial As Integer, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        End Sub
        Public Sub SetDiffuse(ByVal iMaterial As Integer, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        End Sub
        Public Sub SetEmissive(ByVal iMaterial As Integer, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        End Sub
        Public Sub SetSpecular(ByVal iMaterial As Integer, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        End Sub
        Public Sub SetOpacity(ByVal iMaterial As Integer, ByVal sngOpacity As Single)
        End Sub
        Public Sub SetPower(ByVal iMaterial As Integer, ByVal sngPower As Single)
        End Sub
    End Class
#End Region

#Region "TVTextureFactory"
    ''' <summary>Textures are distinct ids, named ones found again by TVGlobals.GetTex; no image is read.</summary>
    Public Class TVTextureFactory
        Friend Shared dTextures As New Dictionary(Of String, Integer)
        Private Shared iLastID As Integer

        Public Function LoadTexture(ByVal szFile As String, Optional ByVal szName As String = "", Optional ByVal iWidth As Integer = 0, Optional ByVal iHeight As Integer = 0, Optional ByVal eColorKey As CONST_TV_COLORKEY = 0, Optional ByVal bFlag As Boolean = False) As Integer
            iLastID += 1
            If szName <> "" Then dTextures(szName) = iLastID
            Return iLastID
        End Function
        Public Function LoadBumpTexture(ByVal szFile As String) As Integer
            Return LoadTexture(szFile)
        End Function
        Public Function LoadDUDVTexture(ByVal szFile As String, Optional ByVal szName As String = "", Optional ByVal iWidth As Integer = 0, Optional ByVal iHeight As Integer = 0, Optional ByVal sngScale As Single = 0) As Integer
            Return LoadTexture(szFile, szName)
        End Function
        Public Function CreateTextureCycle(ByVal a As Integer, ByVal aTextures() As Integer, ByVal sngSpeed As Single) As Integer
            Return LoadTexture("")
        End Function
        Public Function GetTextureInfo(ByVal iTexture As Integer) As TV_TEXTURE
            ' Gives an empty TV_TEXTURE for any id in this stub, unlike the engine, which fills it
            ' with the details of the loaded texture.
            Return New TV_TEXTURE
        End Function
        Public Sub DeleteTexture(ByVal iTexture As Integer)
            For Each szName As String In New List(Of String)(dTextures.Keys)
                If dTextures(szName) = iTexture Then dTextures.Remove(szName)
            Next
        End Sub
        Public Sub DeleteAllTextures()
            dTextures.Clear()
        End Sub
        Public Sub SetTextureMode(ByVal eMode As CONST_TV_TEXTUREMODE)
        End Sub
    End Class
#End Region

#Region "TVLightEngine"
    ''' <summary>Lights are distinct ids; nothing is lit.</summary>
    Public Class TVLightEngine
        Private iLastID As Integer

        Public Function CreateDirectionalLight(ByVal vDirection As TV_3DVECTOR, ByVal r As Single, ByVal g As Single, ByVal b As Single, Optional ByVal szName As String = "", Optional ByVal sngSpecular As Single = 0) As Integer
            iLastID += 1
            Return iLastID
        End Function
        Public Function CreatePointLight(ByVal vPosition As TV_3DVECTOR, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal sngRadius As Single, Optional ByVal szName As String = "", Optional ByVal sngSpecular As Single = 0) As Integer
            Return CreateDirectionalLight(vPosition, r, g, b)
        End Function
        Public Function CreateSpotLight(ByVal vPosition As TV_3DVECTOR, ByVal vDirection As TV_3DVECTOR, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal sngRadius As Single, ByVal sngPhi As Single, ByVal sngTheta As Single, Optional ByVal szName As String = "", Optional ByVal sngSpecular As Single = 0) As Integer
            Return CreateDirectionalLight(vDirection, r, g, b)
        End Function
        Public Sub EnableLight(ByVal iLight As Integer, ByVal bEnable As Boolean)
        End Sub
        Public Sub SetLightProperties(ByVal iLight As Integer, ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean)
        End Sub
        Public Sub SetLightSpecularColor(ByVal iLight As Integer, ByVal r As Single, ByVal g As Single, ByVal b As Single)
        End Sub
        Public Sub SetGlobalAmbient(ByVal r As Single, ByVal g As Single, ByVal b As Single)
        End Sub
        Public Sub SetSpecularLighting(ByVal bEnable As Boolean)
        End Sub
        Public Sub DeleteAllLights()
        End Sub
    End Class
#End Region

#Region "TVAtmosphere"
    ''' <summary>Sky, sun and fog: drawn only, so nothing is kept.</summary>
    Public Class TVAtmosphere
        Public Sub SkyBox_SetTexture(ByVal iFront As Integer, ByVal iBack As Integer, ByVal iLeft As Integer, ByVal iRight As Integer, ByVal iUp As Integer, ByVal iDown As Integer)
        End Sub
        Public Sub SkyBox_SetScale(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        End Sub
        Public Sub SkyBox_Enable(ByVal bEnable As Boolean)
        End Sub
        Public Sub SkyBox_Render()
        End Sub
        Public Sub Sun_SetTexture(ByVal iTexture As Integer)
        End Sub
        Public Sub Sun_SetBillboardSize(ByVal sngSize As Single)
        End Sub
        Public Sub Sun_SetBlendingMode(ByVal eMode As CONST_TV_BLENDINGMODE)
        End Sub
        Public Sub Sun_SetPosition(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        End Sub
        Public Sub Sun_SetColor(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        End Sub
        Public Sub Sun_Enable(ByVal bEnable As Boolean)
        End Sub
        Public Sub Fog_Enable(ByVal bEnable As Boolean)
        End Sub
        Public Sub Fog_SetType(ByVal eFog As CONST_TV_FOG, ByVal eType As CONST_TV_FOGTYPE)
        End Sub
        Public Sub Fog_SetParameters(ByVal sngStart As Single, ByVal sngEnd As Single, ByVal sngDensity As Single)
        End Sub
        Public Sub Fog_SetColor(ByVal r As Single, ByVal g As Single, ByVal b As Single)
        End Sub
        Public Sub Atmosphere_Render()
        End Sub
    End Class
#End Region

#Region "TVShader"
    Public Class TVShader
        Public Sub CreateFromEffectFile(ByVal szFile As String)
        End Sub
    End Class
#End Region

End Namespace
