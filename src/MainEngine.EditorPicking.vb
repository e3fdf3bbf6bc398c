' Mouse picks in the TV3D scene drive editor actions here: selecting a mesh, placing copies of the
' selected mesh, loading new meshes at the cursor, punching terrain holes, dropping spot lights
' and placing temporary boxes. Meshes live in three parallel arrays: Mesh holds the records,
' Meshes the engine objects and lPhyMeshes the physics bodies. Each creation path grows all three
' together, fills slot intNumMeshes and then increments it. The selected mesh gets material
' Material04r and the previous selection gets Material04 back. Selecting, copying or creating a
' mesh marks every slot sharing its id as touched, and Helper_CopyPickObjects later groups the
' touched, enabled meshes by id and puts their transforms on the clipboard as text.
Imports MTV3D65

Partial Module MainEngine

    ''' <summary>
    ''' Holds the current selection as a slot index into Mesh and Meshes, where -1 means nothing is
    ''' selected, along with its body type and collision group and the PickObject list that the
    ''' clipboard export rebuilds.
    ''' </summary>
    Private MeshPick As MeshPickType

    Private intFreeMesh As Short 'Index to the first node with invalid data

    ' Temp mesh for the manipulation functions
    ' Counter for IDs for the new meshes

    Private Sub Helper_PickObject(ByVal bShift As Boolean, ByVal bCtrl As Boolean, ByVal bAlt As Boolean)
        Dim structMousePick As TVCollisionResult
        Dim tmpV As TV_3DVECTOR

        Dim MouseX As Single, MouseY As Single

        Dim bInst As Boolean
        Dim lSpotLight As Long

        structMousePick = New TVCollisionResult()
        Inp.GetMousePosition(MouseX, MouseY)
        ' The two player dummies are taken out of collision for the pick so the ray passes through
        ' them to the world, and they are restored right after.
        PlayerDummy(1).SetCollisionEnable(False)
        PlayerDummy(2).SetCollisionEnable(False)
        structMousePick = Scene.MousePick(MouseX, MouseY)
        PlayerDummy(1).SetCollisionEnable(True)
        PlayerDummy(2).SetCollisionEnable(True)
        If structMousePick.GetCollisionObjectType = CONST_TV_OBJECT_TYPE.TV_OBJECT_MESH Then
            If bShift = True And bCtrl = False And bAlt = False Then
                ' Material04 is the normal look, also written as lightmaterial in the export.
                ' Material04r marks the current pick. The previous pick gets its normal look back.
                If MeshPick.iPickedMesh > -1 Then Meshes(MeshPick.iPickedMesh).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04"))
                MeshPick.iPickedMesh = Helper_GetMeshId(structMousePick.GetCollisionMesh.GetIndex)
                ' A mesh that is not in the mesh list, such as the water, leaves nothing picked.
                If MeshPick.iPickedMesh = -1 Then Exit Sub
                MeshPick.iPickedBodyType = Mesh(MeshPick.iPickedMesh).iBodyType

                ' Stores the collision group of the hit mesh.
                MeshPick.iPickedGroup = structMousePick.GetCollisionGroup
                ' Marks every instance that shares this id, so the export lists the whole group
                ' and not just the slot that was clicked.
                Helper_TouchMeshes(Mesh(MeshPick.iPickedMesh).intId)
                structMousePick.GetCollisionMesh.SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04r"))
            ElseIf bShift = False And bCtrl = True And bAlt = False Then
                ' A copy needs an existing selection, so without one nothing changes.
                If MeshPick.iPickedMesh = -1 Then Exit Sub
                ' All three parallel arrays grow by one so that index intNumMeshes is valid in
                ' each before it is written.
                ReDim Preserve lPhyMeshes(UBound(lPhyMeshes) + 1)
                ReDim Preserve Meshes(UBound(Meshes) + 1)
                ReDim Preserve Mesh(UBound(Mesh) + 1)
                bInst = True
                ' The copy takes x and z from the hit point but keeps the source mesh's height, so
                ' clicking on top of another mesh does not stack the copy on it.
                tmpV = structMousePick.GetCollisionImpact
                If bInst = True Then
                    tmpV.y = Meshes(MeshPick.iPickedMesh).GetPosition.y
                End If
                With Mesh(intNumMeshes)
                    ' The record comes from the source, so the copy keeps its id, body type and
                    ' file name. Only the engine index is replaced, so that Helper_GetMeshId can
                    ' find the copy when it is clicked later.
                    Mesh(intNumMeshes) = Mesh(MeshPick.iPickedMesh)
                    .bNewlyCreated = True
                    Meshes(intNumMeshes) = Meshes(MeshPick.iPickedMesh).Duplicate

                    ' The source is touched too, because it shares the id with its new copy.
                    Mesh(MeshPick.iPickedMesh).bTouched = True

                    Mesh(intNumMeshes).intMeshIndex = Meshes(intNumMeshes).GetIndex
                    Mesh(intNumMeshes).intId = Mesh(MeshPick.iPickedMesh).intId
                    Mesh(intNumMeshes).iBodyType = Mesh(MeshPick.iPickedMesh).iBodyType
                    Mesh(intNumMeshes).szFileName = Mesh(MeshPick.iPickedMesh).szFileName

                    Meshes(intNumMeshes).SetPosition(tmpV.x, tmpV.y, tmpV.z)

                    ' The selection moves to the copy: the source goes back to its normal material
                    ' and the copy gets the pick material.
                    Meshes(MeshPick.iPickedMesh).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04"))

                    Meshes(intNumMeshes).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04r"))

                    ' A record body type of 0 means the copy gets no physics body.
                    If Mesh(MeshPick.iPickedMesh).iBodyType = 0 Then
                        bInst = False
                    Else
                        bInst = True
                    End If
                    MeshPick.iPickedMesh = intNumMeshes

                    If bInst = True Then
                        ' The body type from the last Shift selection decides the body kind: 2 or
                        ' 0 gives a static triangle body, and any other value gives a dynamic body
                        ' with mass 100 and triangle-set bounds.
                        If (MeshPick.iPickedBodyType = 2) Or (MeshPick.iPickedBodyType = 0) Then
                            lPhyMeshes(intNumMeshes) = Physics.CreateStaticMeshBody(Meshes(intNumMeshes), True, False)

                        Else
                            lPhyMeshes(intNumMeshes) = Physics.CreateMeshBody(100, Meshes(intNumMeshes), CONST_TV_PHYSICSBODY_BOUNDING.TV_BOUND_TRIANGLESET, True)
                        End If
                    End If
                    ' The counter moves only after every array slot has been filled, so
                    ' intNumMeshes - 1 is always the newest complete entry.
                    intNumMeshes = intNumMeshes + 1
                    Helper_TouchMeshes(Mesh(MeshPick.iPickedMesh).intId)

                End With
            ElseIf bAlt = True And bShift = False And bCtrl = False Then
                ' Places a white spot light 3 units above the hit point, pointing straight down,
                ' with range 20 and both cone angles at pi/2.
                lSpotLight = Lights.CreateSpotLight(TV3D65TVGlobals_definst.Vector(structMousePick.GetCollisionImpact.x, structMousePick.GetCollisionImpact.y + 3, structMousePick.GetCollisionImpact.z), TV3D65TVGlobals_definst.Vector(0, -1, 0), 1, 1, 1, 20, System.Math.PI / 2, System.Math.PI / 2)
            End If

        ElseIf structMousePick.GetCollisionObjectType = CONST_TV_OBJECT_TYPE.TV_OBJECT_LANDSCAPE Then

            ' Ctrl is checked before Shift here, so Ctrl wins when both are held.
            If bCtrl = True Then

                With Landscapes(0)
                    Dim x As Integer, y As Integer

                    ' Converts the hit point into a hole grid cell. The offset from the landscape
                    ' origin is scaled by 256 / precision, divided by the real width and
                    ' multiplied by the square root of the chunk count, then floored by Int. For
                    ' example, an offset of 100 with precision 64, width 1024 and 16 chunks gives
                    ' 100 * 4 / 1024 * 4 = 1.5625, which is cell 1.
                    x = Int((structMousePick.GetCollisionImpact.x - .GetPosition.x) * (256 / .GetPrecision) / .GetLandRealWidth * System.Math.Sqrt(.GetChunkCount))
                    y = Int((structMousePick.GetCollisionImpact.z - .GetPosition.z) * (256 / .GetPrecision) / .GetLandRealWidth * System.Math.Sqrt(.GetChunkCount))
                    .SetTerrainHole(x, y, CONST_TV_LANDSCAPE_HOLETYPE.TV_HOLE_ON)

                    Debug.Print(x & " " & y)
                End With

            ElseIf bShift = True Then
                ' Works like the Ctrl copy on a mesh, except the copy sits at the full hit point,
                ' including its height on the terrain.
                If MeshPick.iPickedMesh = -1 Then Exit Sub

                ReDim Preserve lPhyMeshes(UBound(lPhyMeshes) + 1)
                ReDim Preserve Meshes(UBound(Meshes) + 1)
                ReDim Preserve Mesh(UBound(Mesh) + 1)

                With Mesh(intNumMeshes)
                    Mesh(intNumMeshes) = Mesh(MeshPick.iPickedMesh)
                    .bNewlyCreated = True
                    Meshes(intNumMeshes) = Meshes(MeshPick.iPickedMesh).Duplicate

                    Mesh(MeshPick.iPickedMesh).bTouched = True

                    Mesh(intNumMeshes).intMeshIndex = Meshes(intNumMeshes).GetIndex
                    Mesh(intNumMeshes).intId = Mesh(MeshPick.iPickedMesh).intId
                    Mesh(intNumMeshes).iBodyType = Mesh(MeshPick.iPickedMesh).iBodyType
                    Mesh(intNumMeshes).szFileName = Mesh(MeshPick.iPickedMesh).szFileName
                    Meshes(intNumMeshes).SetPosition(structMousePick.GetCollisionImpact.x, structMousePick.GetCollisionImpact.y, structMousePick.GetCollisionImpact.z)

                    Meshes(MeshPick.iPickedMesh).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04"))
                    Meshes(intNumMeshes).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04r"))

                    If Mesh(MeshPick.iPickedMesh).iBodyType = 0 Then
                        bInst = False
                    Else
                        bInst = True
                    End If
                    MeshPick.iPickedMesh = intNumMeshes
                    If bInst = True Then
                        If (MeshPick.iPickedBodyType = 2) Or (MeshPick.iPickedBodyType = 0) Then
                            lPhyMeshes(intNumMeshes) = Physics.CreateStaticMeshBody(Meshes(intNumMeshes), True, False)
                        Else
                            lPhyMeshes(intNumMeshes) = Physics.CreateMeshBody(100, Meshes(intNumMeshes), CONST_TV_PHYSICSBODY_BOUNDING.TV_BOUND_TRIANGLESET, True)
                        End If
                    End If
                    intNumMeshes = intNumMeshes + 1
                    Helper_TouchMeshes(Mesh(MeshPick.iPickedMesh).intId)
                End With
            End If

        End If
    End Sub
    ''' <summary>
    ''' Loads an X file as a new mesh at the point under the mouse, using Posisition as an offset
    ''' from the hit point and Rotation in degrees. The new mesh gets a fresh id from
    ''' intNewMeshCounter and becomes the selection. A physics body is added only when CreatePhysics
    ''' is set, and it is always dynamic with mass 100.
    ''' </summary>
    Public Sub Helper_CreateNewMesh(ByVal FileName As String, ByVal Posisition As TV_3DVECTOR, ByVal Rotation As TV_3DVECTOR, ByVal Scale As TV_3DVECTOR, ByVal CreatePhysics As Boolean, ByVal CreateOnLand As Boolean, ByVal ColorKey1 As CONST_TV_COLORKEY)
        Dim structMousePick As TVCollisionResult
        structMousePick = New TVCollisionResult()
        Dim MouseX As Single, MouseY As Single
        Inp.GetMousePosition(MouseX, MouseY)
        structMousePick = Scene.MousePick(MouseX, MouseY)

        ReDim Preserve lPhyMeshes(UBound(lPhyMeshes) + 1)
        ReDim Preserve Meshes(UBound(Meshes) + 1)
        ReDim Preserve Mesh(UBound(Mesh) + 1)
        ' The scene's color key is set before the mesh is created and loaded.
        Scene.SetAutoTransColor(ColorKey1)

        With Mesh(intNumMeshes)
            .bNewlyCreated = True
            Meshes(intNumMeshes) = Scene.CreateMeshBuilder
            Meshes(intNumMeshes).LoadXFile(FileName)
            Meshes(intNumMeshes).SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
            Meshes(intNumMeshes).SetCullMode(CONST_TV_CULLING.TV_BACK_CULL)
            Mesh(intNumMeshes).intMeshIndex = Meshes(intNumMeshes).GetIndex
            ' Unlike copies, a loaded mesh starts its own id group, and the counter advances so
            ' the next load gets a different id.
            Mesh(intNumMeshes).intId = intNewMeshCounter
            intNewMeshCounter = intNewMeshCounter + 1
            Mesh(intNumMeshes).szFileName = FileName
            Mesh(intNumMeshes).bTouched = True

            Meshes(intNumMeshes).SetPosition(structMousePick.GetCollisionImpact.x + Posisition.x, structMousePick.GetCollisionImpact.y + Posisition.y, structMousePick.GetCollisionImpact.z + Posisition.z)
            ' Rotation is given in degrees and converted to the radians the engine uses.
            Meshes(intNumMeshes).SetRotation(Math.Deg2Rad(Rotation.x), Math.Deg2Rad(Rotation.y), Math.Deg2Rad(Rotation.z))
            Meshes(intNumMeshes).SetScale(Scale.x, Scale.y, Scale.z)
            If MeshPick.iPickedMesh > -1 Then Meshes(MeshPick.iPickedMesh).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04"))

            Meshes(intNumMeshes).SetMaterial(TV3D65TVGlobals_definst.GetMat("Material04r"))

            MeshPick.iPickedMesh = intNumMeshes
            Helper_TouchMeshes(Mesh(MeshPick.iPickedMesh).intId)

            If CreatePhysics Then lPhyMeshes(intNumMeshes) = Physics.CreateMeshBody(100, Meshes(intNumMeshes), CONST_TV_PHYSICSBODY_BOUNDING.TV_BOUND_TRIANGLESET, True)
            intNumMeshes = intNumMeshes + 1
        End With
    End Sub

    ''' <summary>
    ''' First groups every enabled, touched mesh by id into MeshPick.PickObject, with one position,
    ''' rotation and scale per instance. It then writes the groups as text and replaces the
    ''' clipboard contents with it.
    ''' </summary>
    Private Sub Helper_CopyPickObjects()
        ' The list restarts each call with an empty slot 0. Its id stays 0, so the output loop
        ' skips it.
        ReDim MeshPick.PickObject(0)
        ReDim MeshPick.PickObject(0).vPos(0)
        ReDim MeshPick.PickObject(0).vRot(0)
        ReDim MeshPick.PickObject(0).vScale(0)
        Dim i As Single
        Dim iPickObj As Integer
        Dim tmpV As TV_3DVECTOR
        For i = 0 To intNumMeshes - 1
            If Meshes(i).IsEnabled = True And Mesh(i).bTouched = True Then
                iPickObj = -1
                iPickObj = Helper_GetPickObjectIndex(Mesh(i).intId)

                ' A known id appends one more instance: vPos, vRot and vScale grow together, so
                ' they always have the same upper bound, and the output loops rely on that.
                If iPickObj > -1 Then
                    Dim tmpI As Integer
                    ReDim Preserve MeshPick.PickObject(iPickObj).vPos(UBound(MeshPick.PickObject(iPickObj).vPos) + 1)
                    ReDim Preserve MeshPick.PickObject(iPickObj).vRot(UBound(MeshPick.PickObject(iPickObj).vRot) + 1)
                    ReDim Preserve MeshPick.PickObject(iPickObj).vScale(UBound(MeshPick.PickObject(iPickObj).vScale) + 1)
                    tmpI = UBound(MeshPick.PickObject(iPickObj).vPos)
                    tmpV = Meshes(i).GetPosition
                    MeshPick.PickObject(iPickObj).vPos(tmpI) = tmpV

                    tmpV = Meshes(i).GetRotation
                    MeshPick.PickObject(iPickObj).vRot(tmpI) = tmpV

                    tmpV = Meshes(i).GetScale
                    MeshPick.PickObject(iPickObj).vScale(tmpI) = tmpV

                Else

                    ' A new id opens a group whose file name and new-flag come from the first
                    ' instance found, in slot order.
                    ReDim Preserve MeshPick.PickObject(UBound(MeshPick.PickObject) + 1)
                    ReDim Preserve MeshPick.PickObject(UBound(MeshPick.PickObject)).vPos(0)
                    ReDim Preserve MeshPick.PickObject(UBound(MeshPick.PickObject)).vRot(0)
                    ReDim Preserve MeshPick.PickObject(UBound(MeshPick.PickObject)).vScale(0)
                    MeshPick.PickObject(UBound(MeshPick.PickObject)).iObjectID = Mesh(i).intId

                    MeshPick.PickObject(UBound(MeshPick.PickObject)).szFileName = Mesh(i).szFileName
                    MeshPick.PickObject(UBound(MeshPick.PickObject)).bNew = Mesh(i).bNewlyCreated

                    tmpV = Meshes(i).GetPosition
                    MeshPick.PickObject(UBound(MeshPick.PickObject)).vPos(0) = tmpV
                    tmpV = Meshes(i).GetRotation
                    MeshPick.PickObject(UBound(MeshPick.PickObject)).vRot(0) = tmpV
                    tmpV = Meshes(i).GetScale
                    MeshPick.PickObject(UBound(MeshPick.PickObject)).vScale(0) = tmpV
                End If

            End If
        Next i

        Dim StrToCopy As String = " "
        Dim objI As Integer
        ' New groups are written as a full XML mesh element with fixed physics, material and
        ' render settings. Other groups get only an "id | filename" line followed by the bare
        ' scale, position and rotation lines.
        For objI = 0 To UBound(MeshPick.PickObject)
            If MeshPick.PickObject(objI).iObjectID <> 0 Then
                If MeshPick.PickObject(objI).bNew = True Then
                    StrToCopy = StrToCopy & vbTab & vbTab & "<mesh id=""" & CStr(MeshPick.PickObject(objI).iObjectID) & """ type=""file"" load=""1"" script=""-1"" visible=""1"" landheight=""-1"" y=""0"" scaley=""1"" scalexz=""1"" rndrot=""0"">" & vbCrLf
                    ' Removes the application folder prefix, so a file under that folder is
                    ' written as a relative path.
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<filename type=""x"">" & Replace(MeshPick.PickObject(objI).szFileName, My.Application.Info.DirectoryPath & "\", "") & "</filename>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<scales>" & vbCrLf
                Else
                    StrToCopy = StrToCopy & vbCrLf & CStr(MeshPick.PickObject(objI).iObjectID) & " | " & MeshPick.PickObject(objI).szFileName & vbCrLf
                End If
                Dim tmpI As Integer
                For tmpI = 0 To UBound(MeshPick.PickObject(objI).vPos)
                    tmpV = MeshPick.PickObject(objI).vScale(tmpI)
                    ' Scales are rounded to 3 decimals, while positions below are rounded to 2.
                    ' For example, an x of 12.3456 is written as 12.35.
                    tmpV.x = System.Math.Round(tmpV.x, 3)
                    tmpV.y = System.Math.Round(tmpV.y, 3)
                    tmpV.z = System.Math.Round(tmpV.z, 3)
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & vbTab & "<scale><x>" & tmpV.x & "</x><y>" & tmpV.y & "</y><z>" & tmpV.z & "</z></scale>" & vbCrLf
                Next tmpI
                If MeshPick.PickObject(objI).bNew = True Then
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "</scales>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<positions>" & vbCrLf
                End If

                For tmpI = 0 To UBound(MeshPick.PickObject(objI).vPos)
                    tmpV = MeshPick.PickObject(objI).vPos(tmpI)
                    tmpV.x = System.Math.Round(tmpV.x, 2)
                    tmpV.y = System.Math.Round(tmpV.y, 2)
                    tmpV.z = System.Math.Round(tmpV.z, 2)
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & vbTab & "<position><x>" & tmpV.x & "</x><y>" & tmpV.y & "</y><z>" & tmpV.z & "</z></position>" & vbCrLf
                Next tmpI
                If MeshPick.PickObject(objI).bNew = True Then
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "</positions>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<rotations>" & vbCrLf
                End If
                For tmpI = 0 To UBound(MeshPick.PickObject(objI).vPos)
                    tmpV = MeshPick.PickObject(objI).vRot(tmpI)
                    ' Rotations are stored in radians but written in degrees, rounded to 3
                    ' decimals. For example, 1.5708 rad gives 90.0002, which is written as 90.
                    tmpV.x = System.Math.Round(Math.Rad2Deg(tmpV.x), 3)
                    tmpV.y = System.Math.Round(Math.Rad2Deg(tmpV.y), 3)
                    tmpV.z = System.Math.Round(Math.Rad2Deg(tmpV.z), 3)
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & vbTab & "<rotation><x>" & tmpV.x & "</x><y>" & tmpV.y & "</y><z>" & tmpV.z & "</z></rotation>" & vbCrLf
                Next tmpI
                If MeshPick.PickObject(objI).bNew = True Then
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "</rotations>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<physics applies=" & Chr(34) & "1" & Chr(34) & ">" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<staticbody>1</staticbody>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<type>4</type>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<mass>10</mass>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<moveable>1</moveable>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<physicmaterial>meshesmat</physicmaterial>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<door l1=" & Chr(34) & "0" & Chr(34) & " l2=" & Chr(34) & "0" & Chr(34) & ">0</door>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<buoyancy liqdest=" & Chr(34) & "0,004" & Chr(34) & " lfrict=" & Chr(34) & "5" & Chr(34) & " africt=" & Chr(34) & "5" & Chr(34) & ">1</buoyancy>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<autofreeze lthr=" & Chr(34) & "0" & Chr(34) & " athr=" & Chr(34) & "0" & Chr(34) & " step=" & Chr(34) & "20" & Chr(34) & ">1</autofreeze>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & vbTab & "<modelcenter x=" & Chr(34) & "0" & Chr(34) & " y=" & Chr(34) & "0" & Chr(34) & " z=" & Chr(34) & "0" & Chr(34) & ">1</modelcenter>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "</physics>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<mmaterial></mmaterial>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<lightmaterial>Material04</lightmaterial>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<shadow hasshadow=" & Chr(34) & "1" & Chr(34) & "></shadow>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<waterreflection>1</waterreflection>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<cullmode>1</cullmode>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<colorkey>-16776961</colorkey>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<alphatest>200</alphatest>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<textures></textures>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & vbTab & "<sambient></sambient>" & vbCrLf
                    StrToCopy = StrToCopy & vbTab & vbTab & "</mesh>" & vbCrLf & vbCrLf
                End If

            End If
        Next objI

        Clipboard.SetText(StrToCopy)

    End Sub

    ''' <summary>
    ''' Returns the list slot whose object id matches, or -1 when the list has not been created or
    ''' holds no match. The first match wins.
    ''' </summary>
    Private Function Helper_GetPickObjectIndex(ByVal meshid As Single) As Single

        Dim I As Integer

        If MeshPick.PickObject Is Nothing Then Return -1

        For I = 0 To UBound(MeshPick.PickObject)
            If MeshPick.PickObject(I).iObjectID = meshid Then
                Return I

            End If
        Next I
        Return -1

    End Function
    ''' <summary>
    ''' Returns True when any of the first intNumMeshes records has the given id. When none does,
    ''' the function's default value of False is returned.
    ''' </summary>
    Private Function Helper_CheckDuplicateMesh(ByVal MeshID As Integer) As Boolean
        Dim i As Integer

        For i = 0 To intNumMeshes - 1
            If Mesh(i).intId = MeshID Then
                Helper_CheckDuplicateMesh = True
                Exit For

            End If
        Next i
    End Function
    ''' <summary>
    ''' Maps an engine mesh index to its slot in Mesh and Meshes. The first match wins, and with
    ''' no match the result is -1.
    ''' </summary>
    Private Function Helper_GetMeshId(ByVal MeshIndex As Integer) As Short

        Dim i As Integer

        ' Only the first intNumMeshes slots are searched, because slots past that have not been
        ' filled yet.
        For i = 0 To intNumMeshes - 1
            If Mesh(i).intMeshIndex = MeshIndex Then
                Return i
            End If
        Next i
        Return -1

    End Function
    ''' <summary>
    ''' Returns the first slot, in slot order, whose record carries the given id.
    ''' </summary>
    Private Function Helper_GetMeshIndexFromID(ByVal MeshID As Integer) As Short

        Dim i As Integer

        For i = 0 To intNumMeshes - 1
            If Mesh(i).intId = MeshID Then
                Return i
            End If
        Next i

    End Function
    ''' <summary>
    ''' Marks every filled slot carrying this id, because copies share the id of their source.
    ''' </summary>
    Private Sub Helper_TouchMeshes(ByVal MeshID As Integer)
        Dim i As Integer

        For i = 0 To intNumMeshes - 1
            If Mesh(i).intId = MeshID Then
                Mesh(i).bTouched = True
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Moves the next TempMesh slot to the point under the mouse, turned to match the selected
    ''' weapon's x and y rotation.
    ''' </summary>
    Private Sub Helper_CreateBox()
        Dim MouseX As Single, MouseY As Single
        Dim mPick As TVCollisionResult
        Dim Impact As TV_3DVECTOR
        Dim vRot As TV_3DVECTOR

        Inp.GetMousePosition(MouseX, MouseY) : mPick = New TVCollisionResult
        ' The selected weapon and the current player dummy are left out of the triangle-accurate
        ' pick, so the box lands on the world and not on the player.
        If Player.iSelWeapon <> -1 Then PlayerWeapons(Player.iSelWeapon).SetCollisionEnable(False)
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(False)
        mPick = Scene.MousePick(MouseX, MouseY, 0, CONST_TV_TESTTYPE.TV_TEST_TRIANGLE)
        If Player.iSelWeapon <> -1 Then PlayerWeapons(Player.iSelWeapon).SetCollisionEnable(True)
        PlayerDummy(Player.intCPDummy).SetCollisionEnable(True)
        Impact = mPick.GetCollisionImpact
        TempMesh(intFreeMesh).SetPosition(Impact.x, Impact.y, Impact.z)
        ' With no weapon selected, vRot keeps its initial value, so the box gets whatever rotation
        ' that holds.
        If Player.iSelWeapon <> -1 Then vRot = PlayerWeapons(Player.iSelWeapon).GetRotation
        TempMesh(intFreeMesh).SetRotation(vRot.x, vRot.y, 0)

        ' TempMesh is used as a ring of slots. After slot 4999 the index wraps to 1, so the oldest
        ' box is reused, and slot 0 is used only before the first wrap.
        intFreeMesh = intFreeMesh + 1
        If intFreeMesh = 5000 Then intFreeMesh = 1

    End Sub
End Module
