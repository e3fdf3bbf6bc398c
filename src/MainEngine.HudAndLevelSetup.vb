' Draws the 2D overlays and reads the level XML head during level setup. The overlays are the
' editor pick readout, the AI actor debug panel and the in-game HUD. The drawing subs read shared
' module state such as the picked mesh, the actor array, the player and the game timer. Render_HUD
' wraps everything in one Action_Begin2D/Action_End2D pair, and each of its early exits closes
' that pair itself. The loading subs query LevelLoader with XPath to fill blackout points, switch
' visgroups on or off, and build or load the AI node graph.
#Region "Imports"
Imports System.Math
Imports MTV3D65
Imports MSXML2
#End Region

Partial Module MainEngine

#Region "Variables definition"

#Region "Private variables (only in this module)"

#Region "AI Variables"
    ''' <summary>
    ''' Read and then reset to an empty string by Create_Visgroup_Visibility, so a value set before
    ''' that call forces its visgroup visible once.
    ''' </summary>
    Private strOtherPlayerStartVisGroup As String   'Visgroup for other player start position (deathmatch/teamplay)

#End Region

#End Region

#Region "Public variables (every form and module)"

    'XML Loader

#Region "Level info"

#Region "Debug"
#End Region

#End Region

#End Region

#Region "MTV3D65 Classes"
#End Region

#Region "Temporary variables"
#End Region

#End Region

#Region "2D"

    ''' <summary>
    ''' Shows the picked mesh's transform. Nothing is drawn when there are no meshes or when
    ''' iPickedMesh is -1. The transform comes from the engine objects in Meshes, while the file
    ''' name and ID come from the parallel Mesh array at the same index.
    ''' </summary>
    Private Sub Render_2D_PickMode()
        Dim tempVect1 As TV_3DVECTOR
        Dim tempVect2 As TV_3DVECTOR
        Dim tempVect3 As TV_3DVECTOR

        If intNumMeshes <= 0 Then Exit Sub
        If MeshPick.iPickedMesh <= -1 Then Exit Sub

        tempVect1 = Meshes(MeshPick.iPickedMesh).GetPosition
        tempVect2 = Meshes(MeshPick.iPickedMesh).GetRotation
        tempVect3 = Meshes(MeshPick.iPickedMesh).GetScale

        With ScreenText
            .NormalFont_DrawText("Editor movement speed: " & sngEditorMoveSpeed, 10, 40, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Picked model: " & Mesh(MeshPick.iPickedMesh).szFileName & " ID: " & Mesh(MeshPick.iPickedMesh).intId, 10, 50, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Position X: " & Round(tempVect1.x, 2) & " Y: " & Round(tempVect1.y, 2) & " Z: " & Round(tempVect1.z, 2), 10, 60, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            ' Rotation is kept in radians and shown in degrees, so a stored 1.5708 displays as 90.
            .NormalFont_DrawText("Rotation X: " & Round(Math.Rad2Deg(tempVect2.x), 2) & " Y: " & Round(Math.Rad2Deg(tempVect2.y), 2) & " Z: " & Round(Math.Rad2Deg(tempVect2.z), 2), 10, 70, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Scale X: " & Round(tempVect3.x, 4) & " Y: " & Round(tempVect3.y, 4) & " Z: " & Round(tempVect3.z, 4), 10, 80, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Groupd ID:" & CStr(MeshPick.iPickedGroup), 10, 95, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
        End With
    End Sub

    ''' <summary>
    ''' Labels are drawn at x=10 and their values at x=150 on the same row height, so a new field
    ''' needs a matching pair of y values.
    ''' </summary>
    Private Sub Render_2D_ActorDebug()
        Dim i As Single

        If intNumActors <= 0 Then Exit Sub
        With ScreenText
            .NormalFont_DrawText("Actor No.:", 10, 50, TV3D65TVGlobals_definst.RGBA(1, 0, 0, 1), 0)

            .NormalFont_DrawText("Position:", 10, 65, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("State:", 10, 80, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Action:", 10, 95, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Actor doing:", 10, 110, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Player distance:", 10, 125, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Player visible:", 10, 140, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Is player in FOV:", 10, 155, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Found path:", 10, 170, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Path node count:", 10, 185, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Not found timer:", 10, 200, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Search timer:", 10, 215, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Animation:", 10, 230, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
            .NormalFont_DrawText("Health:", 10, 245, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
            .NormalFont_DrawText("Ammo:", 10, 260, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
            .NormalFont_DrawText("Target Pos.:", 10, 275, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
            .NormalFont_DrawText("Y Rot.:", 10, 290, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
            .NormalFont_DrawText("Filename:", 10, 310, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)

            ' Floats each actor's index one unit above its position, which lets the number on
            ' screen be matched with the selected actor shown in the panel.
            For i = 0 To intNumActors - 1
                .TextureFont_DrawBillboardText(CStr(i), Actor(i).vAPos.x, Actor(i).vAPos.y + 1, Actor(i).vAPos.z, TV3D65TVGlobals_definst.RGBA(0.5, 1, 0, 0.9), 0, 0.2, 0.2)
            Next
            ' Only the actor count is checked above, so intSelectedActor must already hold a valid
            ' index into Actor.
            With Actor(intSelectedActor)
                ScreenText.NormalFont_DrawText(CStr(intSelectedActor), 150, 50, TV3D65TVGlobals_definst.RGBA(1, 0, 0, 1), 0)
                ScreenText.NormalFont_DrawText("X: " & Round(.vAPos.x, 1) & " Y: " & Round(.vAPos.y, 1) & " Z: " & Round(.vAPos.z, 1), 150, 65, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText(AI_Actor_Debug_GetStateName(intSelectedActor), 150, 80, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText(AI_Actor_Debug_GetActionName(intSelectedActor), 150, 95, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText(AI_Actor_Debug_GetDoingString(intSelectedActor), 150, 110, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText("" & .intDistance, 150, 125, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText("" & .bPlayerVisible, 150, 140, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText("" & .bPlayerInFov, 150, 155, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText("" & .AIPath.bHasPath, 150, 170, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ' The "Not found timer" row also carries the general AI timer, which is why it is
                ' wider than the other rows.
                ScreenText.NormalFont_DrawText("" & .sngNotFoundTimer & " AI Timer: " & .sngAITimer, 150, 200, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText("" & .sngSearchPathElapsed, 150, 215, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText(AI_Actor_Debug_GetAnimName(intSelectedActor), 150, 230, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)

                ' Shows the current health followed by the configured starting health from the
                ' actor's parameters.
                ScreenText.NormalFont_DrawText(.intActorHealth & " " & .Params.Actor_Health, 150, 245, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
                ScreenText.NormalFont_DrawText("" & .intActorAmmo, 150, 260, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
                ScreenText.NormalFont_DrawText("X: " & Round(.AIPath.vTargetPos.x, 1) & " Y: " & Round(.AIPath.vTargetPos.y, 1) & " Z: " & Round(.AIPath.vTargetPos.z, 1), 150, 275, TV3D65TVGlobals_definst.RGBA(0, 1, 0, 1), 0)
                ScreenText.NormalFont_DrawText("" & Math.Rad2Deg(.vARot.y), 150, 290, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
                ScreenText.NormalFont_DrawText(.szFileName, 150, 310, TV3D65TVGlobals_definst.RGBA(0, 0, 1, 1), 0)
            End With
        End With
    End Sub

    ''' <summary>
    ''' Order matters here. The pause tint, scope overlay, timer and blood are drawn first. Death or
    ''' end-game then ends the 2D pass early. Only after that come the weapon panel, health icon,
    ''' crosshair and bars. Sizes are multiplied by sWidthScale and sHeightScale so the HUD keeps
    ''' its layout at other resolutions.
    ''' </summary>
    Private Sub Render_HUD()
        '2D Draw Start
        Screen2D.Action_Begin2D()
        With Screen2D
            If bPause Then
                .Draw_FilledBox(0, 0, iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(0.4, 0.4, 0.4, 0.5))
            End If

            'Scope overlay
            If Player.bScopeMode Then
                .Draw_Texture(Player.Weapon(Player.iSelWeapon).lScopeTex, 0, 0, iScreenWidth, iScreenHeight)
            End If

            '2D Timer
            If GameTimer.bEnabled And GameTimer.iShowTimer > 0 Then
                ' The stopwatch image is picked by iShowTimer and placed in the bottom-right
                ' corner. It runs from 176 scaled pixels in from the edges to 20 pixels in.
                .Draw_Texture(GameTimer.lStopwatchTex(GameTimer.iShowTimer), iScreenWidth - 176 * sWidthScale, iScreenHeight - 176 * sHeightScale, iScreenWidth - 20, iScreenHeight - 20, TV3D65TVGlobals_definst.RGBA(1, 1, 1, 0.7))
            End If

            '2D HUD
            If Player.bHitDisplay Then .Draw_Texture(lBloodTex, 0, 0, iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(1, 1, 1, Player.sngBloodAlpha))
            ' The dead screen shows a dark red tint plus the death texture, whose alpha follows
            ' sngBlackOutDeadAlpha. The closing Action_End2D below is skipped, so the pass is
            ' ended here.
            If Player.bDead Then
                .Draw_FilledBox(0, 0, iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(0.3, 0, 0, 0.5))
                .Draw_Texture(lDieTex, 0, 0, iScreenWidth, iScreenHeight, TV3D65TVGlobals_definst.RGBA(1, 1, 1, sngBlackOutDeadAlpha))
                '2D Draw End
                .Action_End2D()
                Exit Sub
            End If
            ' At game end, the overlays drawn so far stay on screen, but the weapon and health
            ' panels are left out.
            If bEndGame Then
                .Action_End2D()
                Exit Sub
            End If

            'Weapon/Ammo/Health/Cross
            If Player.iSelWeapon <> -1 Then
                ' Draws the weapon panel in the bottom-left. An iSelWeapon of -1 means no weapon,
                ' and an empty placeholder is drawn instead.
                .Draw_Texture(Player.Weapon(Player.iSelWeapon).lWeaponTexture, 8 * sWidthScale, iScreenHeight - 84.5 * sHeightScale, 246.5 * sWidthScale, iScreenHeight - 8 * sHeightScale, TV3D65TVGlobals_definst.RGBA(1, 1, 1, 0.5))
            Else
                .Draw_Texture(lEmptyWeaponTexture, 8 * sWidthScale, iScreenHeight - 84.5 * sHeightScale, 246.5 * sWidthScale, iScreenHeight - 8 * sHeightScale, TV3D65TVGlobals_definst.RGBA(1, 1, 1, 0.5))
            End If
            .Draw_Texture(TV3D65TVGlobals_definst.GetTex("health"), 251.5 * sWidthScale, iScreenHeight - 84.5 * sHeightScale, 329.5 * sWidthScale, iScreenHeight - 8 * sHeightScale, TV3D65TVGlobals_definst.RGBA(1, 1, 1, 0.5))
            ' The crosshair is a 40x40 scaled square centred on the screen. It is hidden in scope
            ' mode, where the full-screen scope texture takes its place.
            If Player.iSelWeapon <> -1 And Not Player.bScopeMode Then
                .Draw_Texture(TV3D65TVGlobals_definst.GetTex("cross"), iScreenWidth * 0.5 - 20 * sWidthScale, iScreenHeight * 0.5 - 20 * sHeightScale, iScreenWidth * 0.5 + 20 * sWidthScale, iScreenHeight * 0.5 + 20 * sHeightScale, TV3D65TVGlobals_definst.RGBA(1, 1, 1, 0.7))
            End If

            If Player.iSelWeapon <> -1 Then
                ' The bar width is 230 scaled pixels times CurrentAmmo/MaxAmmo. For example, 15 of
                ' 30 rounds gives a right edge of (12+115)*sWidthScale.
                .Draw_FilledBox(12 * sWidthScale, iScreenHeight - 22 * sHeightScale, (12 + (230 * (Player.Weapon(Player.iSelWeapon).CurrentAmmo / Player.Weapon(Player.iSelWeapon).MaxAmmo))) * sWidthScale, iScreenHeight - 14 * sHeightScale, TV3D65TVGlobals_definst.RGBA(0.2, 0.2, 0.2, 0.6))
            End If
            ' Health is treated as a percentage of a 69-pixel bar. A health of 50 gives a right
            ' edge of (256+34.5)*sWidthScale, and 100 fills the bar to 325.
            .Draw_FilledBox(255.5 * sWidthScale, iScreenHeight - 23 * sHeightScale, (256 + (69 * (Player.iHealth * 0.01))) * sWidthScale, iScreenHeight - 14 * sHeightScale, TV3D65TVGlobals_definst.RGBA(0.2, 0.2, 0.2, 0.6))

            '2D Draw End
        End With
        ' Closes the 2D pass on the normal path through the HUD.
        Screen2D.Action_End2D()
    End Sub

#End Region

#Region "Level Loading"

    ''' <summary>
    ''' Each bopoint becomes a vector with y fixed at 0 and x/z converted through CConv. bBlackOut
    ''' is true only when at least one point exists. With no points, vBOPoints is left untouched.
    ''' </summary>
    Private Sub Create_Blackout()
        Dim iBO As Short
        Dim elem As IXMLDOMNode
        Dim boNodes As IXMLDOMNodeList

        boNodes = LevelLoader.selectNodes("//level/head/blackout/bopoint")
        bBlackOut = False
        If boNodes.length > 0 Then
            bBlackOut = True
            ' ReDim without Preserve drops the previous level's points and sizes the array to
            ' exactly the node count.
            ReDim vBOPoints(boNodes.length - 1)
            iBO = 0

            For Each elem In boNodes
                vBOPoints(iBO) = TV3D65TVGlobals_definst.Vector(
                    CConv(elem.selectSingleNode("x").text), 0, CConv(elem.selectSingleNode("z").text)
                )
                iBO = iBO + 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' The element text is the visgroup name. An enabled attribute of 1 shows the group and any
    ''' other number hides it, while non-numeric text makes CShort throw.
    ''' </summary>
    Private Sub Create_Visgroup_Visibility()
        Dim elem As IXMLDOMNode
        Dim vgNodes As IXMLDOMNodeList

        vgNodes = LevelLoader.selectNodes("//level/head/visgroups/visgroup")
        For Each elem In vgNodes
            'Hide or show visgroup
            If CShort(elem.attributes.getNamedItem("enabled").text) = 1 Then
                Engine_VisGroup_Enable(elem.text)
            Else
                Engine_VisGroup_Disable(elem.text)
            End If
        Next

        'Make player start visible
        If strOtherPlayerStartVisGroup <> "" Then
            ' Runs after the loop, so the other player's start group becomes visible even if the
            ' XML disabled it. Clearing the field makes this happen only once.
            Engine_VisGroup_Enable(strOtherPlayerStartVisGroup)
            strOtherPlayerStartVisGroup = ""
        End If
    End Sub

    ''' <summary>
    ''' For each aigraph element, recreate=true builds a fresh graph and recreate=false loads one
    ''' from the named file. A fresh graph gets a regular grid of nodes placed 0.6*iWorldScale above
    ''' the landscape, then the extra nodes from the XML. The graph is then linked, with optional
    ''' collision checks.
    ''' </summary>
    Private Sub Create_Actor_AINodesForLevel()
        AIObjActor = New TVAI()
        Dim fX, fZ As Single
        Dim iStepsX, iStepsZ As Short
        Dim iXMin, iXMax, iZMin, iZMax As Short
        Dim bCreateState, bSave As Boolean
        Dim szFile As String
        Dim elem As IXMLDOMNode
        Dim node As IXMLDOMNode
        Dim additionalNodes As IXMLDOMNodeList
        Dim intDefaultWeight As Short

        For Each elem In LevelLoader.selectNodes("//level/head/aigraph") 'Nodes loading
            bCreateState = CBool(elem.attributes.getNamedItem("recreate").text)
            bSave = CBool(elem.attributes.getNamedItem("save").text)
            szFile = elem.selectSingleNode("file").text

            ' This path starts from the document root rather than from elem, so every aigraph
            ' element picks up all additional nodes in the level.
            additionalNodes = LevelLoader.selectNodes("//level/head/aigraph/additionalnodes/node")
            If bCreateState Then
                AIObjActor.InitNodeSystem()
                AIObjActor.SetNodeSystemParameters(CSng(elem.selectSingleNode("parameters/sradius").text), CSng(elem.selectSingleNode("parameters/altchange").text))
                iXMin = CShort(elem.selectSingleNode("parameters/xmin").text)
                iXMax = CShort(elem.selectSingleNode("parameters/xmax").text)
                iZMin = CShort(elem.selectSingleNode("parameters/zmin").text)
                iZMax = CShort(elem.selectSingleNode("parameters/zmax").text)
                ' The grid is built only when both X bounds are nonzero; the Z bounds are not
                ' checked. Additional nodes are added in either case.
                If iXMin <> 0 And iXMax <> 0 Then
                    iStepsX = CShort((iXMax - iXMin) / CDbl(elem.selectSingleNode("parameters/step").text))
                    iStepsZ = CShort((iZMax - iZMin) / CDbl(elem.selectSingleNode("parameters/step").text))
                    ' The step is read as an integer. Bounds of -100 to 100 on both axes with a
                    ' step of 50 give five columns by five rows, which makes 25 nodes.
                    For fX = iXMin To iXMax Step CInt(elem.selectSingleNode("parameters/step").text)
                        For fZ = iZMin To iZMax Step CInt(elem.selectSingleNode("parameters/step").text)
                            intDefaultWeight = 1
                            AIObjActor.AddNode(fX, Landscapes(0).GetHeight(fX, fZ) + 0.6 * iWorldScale, fZ, intDefaultWeight)

                            ' Places a marker mesh at every grid node and advances intFreeMesh.
                            ' TempMesh therefore needs a free slot for each grid node.
                            TempMesh(intFreeMesh).SetPosition(fX, Landscapes(0).GetHeight(fX, fZ) + 0.6 * iWorldScale, fZ)
                            intFreeMesh = intFreeMesh + 1
                        Next
                    Next
                End If
                For Each node In additionalNodes
                    AIObjActor.AddNode(CConv(node.selectSingleNode("x").text), CConv(node.selectSingleNode("y").text) + 0.6 * iWorldScale, CConv(node.selectSingleNode("z").text), 1)
                Next
                Dim bCollisionsEnabled As Boolean = CBool(elem.selectSingleNode("parameters/collision").text)
                ' Meshes flagged bNoBulletColl have collision switched on only while the graph is
                ' linked, so that CreateNodeGraph can test against them. They are switched back
                ' off afterwards.
                For i As Short = 0 To intNumMeshes - 1
                    If Mesh(i).bNoBulletColl Then Meshes(i).SetCollisionEnable(True)
                Next
                AIObjActor.CreateNodeGraph(bCollisionsEnabled)
                For i As Short = 0 To intNumMeshes - 1
                    If Mesh(i).bNoBulletColl Then Meshes(i).SetCollisionEnable(False)
                Next

                ' The freshly built graph is saved only when the save attribute is true. Otherwise
                ' it is rebuilt on every load.
                If bSave Then AIObjActor.Save(szFile)
            Else
                ' Loading from file skips the grid, the additional nodes and the grid markers.
                AIObjActor.Load(szFile)
            End If

            ' Markers for the additional nodes appear in both the build and load paths, but only
            ' in pick mode with the node display flag set. They use the raw y value, without the
            ' 0.6*iWorldScale offset given to the nodes themselves.
            If bShowAINodeas And EngineSettings.bPickMode Then
                For Each node In additionalNodes
                    TempMesh(intFreeMesh).SetPosition(CConv(node.selectSingleNode("x").text), CConv(node.selectSingleNode("y").text), CConv(node.selectSingleNode("z").text))
                    intFreeMesh = intFreeMesh + 1
                Next
            End If
        Next
    End Sub

#End Region

End Module
