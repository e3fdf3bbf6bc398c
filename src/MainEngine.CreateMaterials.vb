' Reads material definitions from two XML files in the data folder beside the executable, passes
' them to the physics engine and a module-level array, and then settles the scene.
' Create_PhysicsMaterialsInteraction sets the contact behaviour for each pair of material groups.
' Create_MMaterials fills TempMMaterials with one sound, force damping value and decal texture per
' material, and keeps the count in intNumMMaterials. Create_Balance steps the simulation and then
' freezes the bodies of vehicles, meshes and actors, using their existing counts and arrays.
Imports MTV3D65
Imports MSXML2

Partial Module MainEngine
    '---------------------------------------------------
    '---------------------------------------------------
    Private TempMMaterials() As MMaterialType
    '---------------------------------------------------
    Private Sub Create_PhysicsMaterialsInteraction()
        '---------------------------------------------------------------------------------------
        Dim xmlDoc As New DOMDocument()
        ' Synchronous loading makes load return only after the whole file is parsed, so the
        ' selectNodes call below sees every node.
        xmlDoc.async = False
        xmlDoc.resolveExternals = False
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\physicsmaterials.xml")

        Dim aNodeCtrl As IXMLDOMNode
        Dim aNodesCtrl As IXMLDOMNodeList
        Dim iDefaultGroup As Integer = Physics.GetDefaultMaterialGroup()
        aNodesCtrl = xmlDoc.selectNodes("//physics/interactions/interaction")
        Dim sMaterial1 As String, sMaterial2 As String
        Dim iMaterial1 As Integer, iMaterial2 As Integer
        For Each aNodeCtrl In aNodesCtrl
            sMaterial1 = aNodeCtrl.attributes.getNamedItem("material1").text
            sMaterial2 = aNodeCtrl.attributes.getNamedItem("material2").text
            ' A material name of "-1" selects the engine's default group instead of a named group,
            ' so one interaction can apply to all unnamed bodies.
            If sMaterial1 <> "-1" Then
                iMaterial1 = Physics.GetMaterialGroupByName(sMaterial1)
            Else
                iMaterial1 = Physics.GetDefaultMaterialGroup
            End If
            If sMaterial2 <> "-1" Then
                iMaterial2 = Physics.GetMaterialGroupByName(sMaterial2)
            Else
                iMaterial2 = Physics.GetDefaultMaterialGroup
            End If
            Engine.AddToLog("Physics interaction added for: " & sMaterial1 & "(" & CStr(iMaterial1) & ") " & sMaterial2 & "(" & CStr(iMaterial2) & ")")
            Dim sngFlagCollision As Short
            ' Any nonzero value turns collision on and only 0 turns it off. If the child node is
            ' absent, selectSingleNode returns Nothing and reading its text throws.
            sngFlagCollision = CShort(aNodeCtrl.selectSingleNode("collision").text)
            If sngFlagCollision = 0 Then
                Physics.SetMaterialInteractionCollision(iMaterial1, iMaterial2, False)
            Else
                Physics.SetMaterialInteractionCollision(iMaterial1, iMaterial2, True)
            End If
            Dim sngFlagContCol As Short
            sngFlagContCol = CShort(aNodeCtrl.selectSingleNode("contcoll").text)
            If sngFlagContCol = 0 Then
                Physics.SetMaterialInteractionContinuousCollision(iMaterial1, iMaterial2, False)
            Else
                Physics.SetMaterialInteractionContinuousCollision(iMaterial1, iMaterial2, True)
            End If
            Dim sngBounciness As Single
            sngBounciness = CSng(aNodeCtrl.selectSingleNode("bounciness").text)
            ' -1 here means "keep the engine's current bounciness", so the call is skipped.
            If sngBounciness <> -1 Then
                Physics.SetMaterialInteractionBounciness(iMaterial1, iMaterial2, sngBounciness)
            End If
            Dim sngStaticFriction As Single, sngKineticFriction As Single
            sngStaticFriction = CSng(aNodeCtrl.selectSingleNode("sfriction").text)
            sngKineticFriction = CSng(aNodeCtrl.selectSingleNode("kfriction").text)
            ' Both coefficients are set in one call, so a -1 in only one is passed on as a value.
            ' For example, sfriction 0.8 and kfriction -1 leads to
            ' SetMaterialInteractionFriction(g1, g2, 0.8, -1).
            If sngStaticFriction <> -1 Or sngKineticFriction <> -1 Then
                Physics.SetMaterialInteractionFriction(iMaterial1, iMaterial2, sngStaticFriction, sngKineticFriction)
            End If
            Dim sngSoftness As Single
            sngSoftness = CSng(aNodeCtrl.selectSingleNode("softness").text)
            If sngSoftness <> -1 Then
                Physics.SetMaterialInteractionSoftness(iMaterial1, iMaterial2, sngSoftness)
            End If
            Dim sngFlagRaiseColl As Short, sngFlagOneEventPerBody As Short, sngFlagDisableColl As Short
            sngFlagRaiseColl = CShort(aNodeCtrl.selectSingleNode("events/raisecoll").text)
            sngFlagOneEventPerBody = CShort(aNodeCtrl.selectSingleNode("events/oneeventperbody").text)
            sngFlagDisableColl = CShort(aNodeCtrl.selectSingleNode("events/disablecoll").text)
            ' The call is skipped only when all three flags are -1. CBool turns any nonzero value
            ' into True, so a -1 next to real flags becomes True: raisecoll 1, oneeventperbody -1
            ' and disablecoll 0 give True, True, False.
            If sngFlagRaiseColl <> -1 Or sngFlagOneEventPerBody <> -1 Or sngFlagDisableColl <> -1 Then
                Physics.SetMaterialInteractionEvents(iMaterial1, iMaterial2, CBool(sngFlagRaiseColl), CBool(sngFlagOneEventPerBody), CBool(sngFlagDisableColl))
            End If
        Next
    End Sub
    Private Sub Create_MMaterials()
        '----------------------------
        Dim xmlDoc As New DOMDocument()
        xmlDoc.async = False
        xmlDoc.resolveExternals = False
        xmlDoc.load(My.Application.Info.DirectoryPath & "\data\materials.xml")

        Dim aNodeCtrl As IXMLDOMNode
        Dim aNodesCtrl As IXMLDOMNodeList
        aNodesCtrl = xmlDoc.selectNodes("//materials/material")
        ' The array is sized to the number of material nodes. With no nodes, ReDim to -1 leaves it
        ' empty and the loop does not run.
        ReDim TempMMaterials(aNodesCtrl.length - 1)
        ' intNumMMaterials is both the write index inside the loop and, at the end, the number of
        ' filled entries.
        intNumMMaterials = 0
        For Each aNodeCtrl In aNodesCtrl
            TempMMaterials(intNumMMaterials).szName = aNodeCtrl.attributes.getNamedItem("name").text
            With TempMMaterials(intNumMMaterials)
                ' The text of the sound node is passed as the sound source, and its min, max and
                ' loop attributes give the range and looping. The offset set below is stored on
                ' the returned sound record.
                .sSound = Sound_Create(aNodeCtrl.selectSingleNode("sound").text, CSng(aNodeCtrl.selectSingleNode("sound").attributes.getNamedItem("min").text), CSng(aNodeCtrl.selectSingleNode("sound").attributes.getNamedItem("max").text), CBool(aNodeCtrl.selectSingleNode("sound").attributes.getNamedItem("loop").text), False, 128, False)
                TempMMaterials(intNumMMaterials).sSound.vSOffset.x = CSng(aNodeCtrl.selectSingleNode("sound").attributes.getNamedItem("ox").text)
                TempMMaterials(intNumMMaterials).sSound.vSOffset.y = CSng(aNodeCtrl.selectSingleNode("sound").attributes.getNamedItem("oy").text)
                TempMMaterials(intNumMMaterials).sSound.vSOffset.z = CSng(aNodeCtrl.selectSingleNode("sound").attributes.getNamedItem("oz").text)
                .sngForceDamp = CConv(aNodeCtrl.selectSingleNode("forcedamp").text)
                '-------------------------------
                .lDecal = Textures.LoadTexture(aNodeCtrl.selectSingleNode("decal").text, "decal", -1, -1, CType(-327764, CONST_TV_COLORKEY))
                '-------------------------------
            End With
            ' CShort keeps the counter in its Short type after the Integer addition.
            intNumMMaterials = CShort(intNumMMaterials + 1)
        Next
    End Sub
    Private Sub Create_Balance()
        '--------------------------------
        Dim Tmp As Short
        ' Twenty single-unit simulation steps let bodies fall and come to rest before they are
        ' frozen.
        For Tmp = 1 To 20
            Physics.Simulate(1)
        Next
        For Tmp = 0 To intNumVehicles - 1
            ' Only vehicles with wheels are frozen. Other vehicles keep simulating.
            If Vehicles(Tmp).bHasWheels Then Physics.FreezeBody(Vehicles(Tmp).lPhyVehicle)
        Next
        For Tmp = 0 To intNumMeshes - 1
            Physics.FreezeBody(lPhyMeshes(Tmp))
        Next
        For Tmp = 0 To intNumActors - 1
            Physics.FreezeBody(lPhyActors(Tmp))
        Next
        '------------------------------------------
    End Sub
End Module
