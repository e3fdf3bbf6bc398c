' Builds the level's vehicles from the vehicle entries in the loaded level XML and stores each one
' in the shared Vehicles array. For each entry marked for loading it creates the chassis as an
' animated actor when the entry has attachments and as a static mesh otherwise. It then reads
' sounds, render settings, textures and a physics body, and adds a physics vehicle with one
' duplicated wheel mesh per wheel element. intNumVehicles serves as both the write index and the
' running count, and it is finally copied to intVehNum. Vehicle presets are created first so that
' each entry can look up its preset by name at the end.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.PowerPacks
Imports MTV3D65
Imports Microsoft.DirectX
Imports Microsoft.DirectX.AudioVideoPlayback
Imports System
Imports System.IO.File
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Partial Module MainEngine


''' <summary>
''' Runs once per level load, after LevelLoader holds the level document and Scene, Physics,
''' Textures and Landscapes are ready. Every vehicle field is filled by index intNumVehicles, which
''' only moves on once an entry has been fully built.
''' </summary>
Private Sub Create_Vehicles()

    ' With Resume Next, a missing node or attribute (selectSingleNode returning Nothing) or a
    ' failed conversion skips only that statement. The entry keeps loading, and the affected field
    ' stays at its default, such as False, 0 or Nothing.
    On Error Resume Next

    ' Presets are built before the loop because each vehicle resolves its preset through
    ' Engine_GetVPreset as its last step.
    Create_VehiclePresets()

    Dim xele As MSXML2.IXMLDOMNode
    Dim xelelist As MSXML2.IXMLDOMNodeList

    ' The absolute path matches every vehicle element under level/leveldata/vehicles, whatever its
    ' load flag.
    xelelist = LevelLoader.selectNodes("//level/leveldata/vehicles/vehicle")

    If xelelist.length > 0 Then

        ' The array is sized from all vehicle elements, including those skipped because load is
        ' not "1". It can therefore hold more slots than vehicles actually built, and
        ' intNumVehicles, not the array length, gives the real count.
        ReDim Vehicles(xelelist.length - 1)

        'temp vars
        Dim inti As Integer
        Dim x As Short
        Dim z As Integer
        ' sngAngleSpeed is never assigned in this procedure, so it keeps its default of 0 for the
        ' attachment setup below.
        Dim sngAngleSpeed As Single

        Dim intHasShadow As Short
        Dim strTemp As String

        Dim strWaterR As String
        Dim intLandHeight As Short

        Dim intY As Short
        Dim intAlphaTestRef As Short

        'suspension
        Dim suspLeng As Single
        Dim suspShock As Single
        Dim suspSpring As Single
        'wheels
        Dim gWheelMass As Single
        Dim gWheelWidth As Single
        Dim gWheelRadius As Single
        Dim tempWheel As TVMesh


        ' inti3 counts wheels within one vehicle and is reset to 0 for each entry.
        Dim inti2 As Short, inti3 As Short

        Dim aniT2 As Integer
        Dim aniTex() As Integer

        For Each xele In xelelist ' begin

            ' Only entries whose load attribute is exactly "1" are built and counted. Any other
            ' value, or no load attribute, skips the whole entry.
            If xele.attributes.getNamedItem("load")?.text = "1" Then
                'basics
                Vehicles(intNumVehicles).intVehicleID = xele.attributes.getNamedItem("id").text
                'attachments (an entry with no attachments element has none)
                If xele.selectSingleNode("attachments")?.attributes.getNamedItem("hasit").text = 1 Then
                    ' hasit is compared with the number 1 under Option Strict Off, so the
                    ' attribute text is converted to a number first. For example, "1" and "1.0"
                    ' both set the flag.
                    Vehicles(intNumVehicles).bHasAttachment = True
                End If
                'mesh
                If Vehicles(intNumVehicles).bHasAttachment Then
                    ' Only one of the two chassis objects is created per vehicle, and every later
                    ' call picks ChassisA or ChassisS from bHasAttachment. A "tva" model therefore
                    ' needs attachments and a "tvm" model needs none, because each loads into the
                    ' object of the matching kind.
                    Vehicles(intNumVehicles).Vehicle_ChassisA = Scene.CreateActor()
                Else
                    Vehicles(intNumVehicles).Vehicle_ChassisS = Scene.CreateMeshBuilder()
                End If
                Select Case xele.selectSingleNode("chassismodel").attributes.getNamedItem("type").text
                    Case "x"
                        If Vehicles(intNumVehicles).bHasAttachment Then
                            'load x-file as actor
                            Vehicles(intNumVehicles).Vehicle_ChassisA.LoadXFile((xele.selectSingleNode("chassismodel").text))
                            'attachments
                            Dim ptVehAtts As MSXML2.IXMLDOMNodeList
                            ptVehAtts = xele.selectNodes("attachments/attachment")
                            ' All per-attachment arrays get one slot per attachment element. Zero
                            ' elements give length - 1 = -1, which makes empty arrays.
                            ReDim Vehicles(intNumVehicles).szAttachmentName(ptVehAtts.length - 1)
                            ReDim Vehicles(intNumVehicles).iAttachmentId(ptVehAtts.length - 1)
                            ReDim Vehicles(intNumVehicles).vAttachmentAxis(ptVehAtts.length - 1)
                            ReDim Vehicles(intNumVehicles).vAttachmentRot(ptVehAtts.length - 1)
                            ReDim Vehicles(intNumVehicles).sngAttSpeed(ptVehAtts.length - 1)
                            ReDim Vehicles(intNumVehicles).sngAttachmentLimit1(ptVehAtts.length - 1)
                            ReDim Vehicles(intNumVehicles).sngAttachmentLimit2(ptVehAtts.length - 1)
                            ' The second dimension holds bone IDs 0 to 30, so an attachment can
                            ' list at most 31 comma-separated bone names.
                            ReDim Vehicles(intNumVehicles).lngAttachmentBone(ptVehAtts.length - 1, 30)

                            Dim attstr() As String

                            Dim ptVehAtt As MSXML2.IXMLDOMNode
                            x = 0
                            For Each ptVehAtt In ptVehAtts
                                Vehicles(intNumVehicles).szAttachmentName(x) = ptVehAtt.attributes.getNamedItem("id").text
                                ' The element text is a comma-separated list of bone names. For
                                ' example, "turret,barrel" gives lngAttachmentBone(x, 0) and (x,
                                ' 1) from GetBoneID on each name.
                                attstr = ptVehAtt.text.Split(","c)
                                For z = 0 To UBound(attstr)
                                    Vehicles(intNumVehicles).lngAttachmentBone(x, z) = Vehicles(intNumVehicles).Vehicle_ChassisA.GetBoneID(attstr(z))
                                Next z

                                Vehicles(intNumVehicles).iAttachmentId(x) = ptVehAtt.attributes.getNamedItem("id").text

                                strTemp = ptVehAtt.attributes.getNamedItem("axis").text
                                Select Case strTemp
                                    Case "x"
                                        ' Only the named axis component is set to 1, giving a unit
                                        ' axis. An unknown axis value leaves the vector all zero,
                                        ' so that attachment never rotates.
                                        Vehicles(intNumVehicles).vAttachmentAxis(x).x = 1
                                    Case "y"
                                        Vehicles(intNumVehicles).vAttachmentAxis(x).y = 1
                                    Case "z"
                                        Vehicles(intNumVehicles).vAttachmentAxis(x).z = 1
                                End Select
                                'angle limits
                                Vehicles(intNumVehicles).sngAttachmentLimit1(x) = ptVehAtt.attributes.getNamedItem("limit1").text
                                Vehicles(intNumVehicles).sngAttachmentLimit2(x) = ptVehAtt.attributes.getNamedItem("limit2").text
                                'speed
                                Vehicles(intNumVehicles).sngAttSpeed(x) = CSng(ptVehAtt.attributes.getNamedItem("speed").text)
                                'first render
                                Vehicles(intNumVehicles).vAttachmentRot(x).x = Math.Deg2Rad(sngAngleSpeed * Vehicles(intNumVehicles).vAttachmentAxis(x).x)
                                ' Each component is Deg2Rad(sngAngleSpeed times the axis
                                ' component). With sngAngleSpeed at 0, all three come out as 0.
                                Vehicles(intNumVehicles).vAttachmentRot(x).y = Math.Deg2Rad(sngAngleSpeed * Vehicles(intNumVehicles).vAttachmentAxis(x).y)
                                Vehicles(intNumVehicles).vAttachmentRot(x).z = Math.Deg2Rad(sngAngleSpeed * Vehicles(intNumVehicles).vAttachmentAxis(x).z)

                                ' The initial rotation is applied only to the first bone listed
                                ' for the attachment, lngAttachmentBone(x, 0).
                                Vehicles(intNumVehicles).Vehicle_ChassisA.SetBoneRotation(Vehicles(intNumVehicles).lngAttachmentBone(x, 0), _
                                 Vehicles(intNumVehicles).vAttachmentRot(x).x, Vehicles(intNumVehicles).vAttachmentRot(x).y, Vehicles(intNumVehicles).vAttachmentRot(x).z, True)

                                x = x + 1
                            Next
                            ' The count comes from the loop counter, so it equals the number of
                            ' attachment elements processed.
                            Vehicles(intNumVehicles).iAttachmentCount = x
                        Else
                            Vehicles(intNumVehicles).Vehicle_ChassisS.LoadXFile((xele.selectSingleNode("chassismodel").text))
                        End If

                    Case "tva"
                        Vehicles(intNumVehicles).Vehicle_ChassisA.LoadTVA((xele.selectSingleNode("chassismodel").text))
                    Case "tvm"
                        Vehicles(intNumVehicles).Vehicle_ChassisS.LoadTVM((xele.selectSingleNode("chassismodel").text))

                End Select
                'extra stuff
                intHasShadow = xele.selectSingleNode("shadow").attributes.getNamedItem("hasshadow").text
                strWaterR = xele.selectSingleNode("waterreflection").text
                ' Only the exact text "1" turns the reflection flag on. Any other text leaves it
                ' False.
                If strWaterR = "1" Then Vehicles(intNumVehicles).bWaterReflection = True
                'vehicle variables
                Vehicles(intNumVehicles).sngAccForce = CConv((xele.selectSingleNode("accforce").text))
                Vehicles(intNumVehicles).sngRevAccForce = CConv((xele.selectSingleNode("revaccforce").text))
                Vehicles(intNumVehicles).sngBreakForce = CConv((xele.selectSingleNode("breakforce").text))
                Vehicles(intNumVehicles).sngMaxAcc = CConv((xele.selectSingleNode("maxacc").text))

                'position
                intLandHeight = xele.attributes.getNamedItem("landheight").text
                ' landheight chooses how the chassis is placed below, and y is a whole-number
                ' height offset because intY is a Short.
                intY = xele.attributes.getNamedItem("y").text

                Dim xeleinner As MSXML2.IXMLDOMNode
                Dim xelelistinner As MSXML2.IXMLDOMNodeList

                xelelistinner = xele.selectNodes("sounds/sound")

                For Each xeleinner In xelelistinner
                    ' Sound elements with empty text are skipped. Names other than the four
                    ' handled here are ignored, so their sound fields stay unset.
                    If xeleinner.text <> "" Then
                        Select Case xeleinner.attributes.getNamedItem("name").text
                            Case "start"
                                Vehicles(intNumVehicles).sSoundStart = Sound_Create(CStr(xeleinner.text), 500, 500, CBool(xeleinner.attributes.getNamedItem("loop").text), True, 128, False)
                            Case "stop"
                                Vehicles(intNumVehicles).sSoundStop = Sound_Create(CStr(xeleinner.text), 500, 500, CBool(xeleinner.attributes.getNamedItem("loop").text), True, 128, False)
                            Case "enginedrive"
                                Vehicles(intNumVehicles).sSoundEngineDrive = Sound_Create(CStr(xeleinner.text), 500, 500, CBool(xeleinner.attributes.getNamedItem("loop").text), True, 128, False)
                            Case "engineidle"
                                Vehicles(intNumVehicles).sSoundEngineIdle = Sound_Create(CStr(xeleinner.text), 500, 500, CBool(xeleinner.attributes.getNamedItem("loop").text), True, 128, False)
                        End Select
                    End If
                Next xeleinner
                ' The alpha-test reference must be read here because intAlphaTestRef is reused
                ' later as the frame count for animated textures. By then SetAlphaTest has already
                ' used this value.
                intAlphaTestRef = xele.selectSingleNode("alphatest").text
                'different procedures for static and actor
                If Vehicles(intNumVehicles).bHasAttachment = False Then
                    'chassis
                    If intHasShadow = "1" And EngineSettings.bShadows = True Then
                        Vehicles(intNumVehicles).Vehicle_ChassisS.SetShadowCast(True, False)
                    End If
                    'hinzugefügt
                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetMaterial(UpgradeSupport.TV3D65TVGlobals_definst.GetMat((xele.selectSingleNode("lightmaterial").text)))
                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetCullMode(CShort(xele.selectSingleNode("cullmode").text))

                    ' Bounds are computed before the box physics body is created at the end of
                    ' this branch, since the body is fitted to the mesh.
                    Vehicles(intNumVehicles).Vehicle_ChassisS.ComputeBoundings()
                    Vehicles(intNumVehicles).Vehicle_ChassisS.ComputeNormals()
                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetCollisionEnable(False)

                    ' A landheight of -1 or below places the chassis at position/y plus y.
                    ' Otherwise it is the height of that landscape at the entry's x and z, plus y.
                    ' For example, a ground height of 12.5 at that point with y = 2 puts the
                    ' chassis at 14.5.
                    If intLandHeight > -1 Then
                        Vehicles(intNumVehicles).Vehicle_ChassisS.SetPosition(CConv((xele.selectSingleNode("position/x").text)), Landscapes(intLandHeight).GetHeight(CConv((xele.selectSingleNode("position/x").text)), CConv((xele.selectSingleNode("position/z").text))) + intY, CConv((xele.selectSingleNode("position/z").text)))
                    Else
                        Vehicles(intNumVehicles).Vehicle_ChassisS.SetPosition(CConv((xele.selectSingleNode("position/x").text)), CConv((xele.selectSingleNode("position/y").text)) + intY, CConv((xele.selectSingleNode("position/z").text)))
                    End If

                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetScale(CConv((xele.selectSingleNode("scale/x").text)), CConv((xele.selectSingleNode("scale/y").text)), CConv((xele.selectSingleNode("scale/z").text)))
                    ' Rotation is given in degrees in the XML and converted to radians for the
                    ' engine.
                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetRotation(Math.Deg2Rad(CConv((xele.selectSingleNode("rotation/x").text))), Math.Deg2Rad(CConv((xele.selectSingleNode("rotation/y").text))), Math.Deg2Rad(CConv((xele.selectSingleNode("rotation/z").text))))

                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetBlendingMode(CONST_TV_BLENDINGMODE.TV_BLEND_ALPHA)
                    Vehicles(intNumVehicles).Vehicle_ChassisS.SetAlphaTest(True, intAlphaTestRef, True)
                    'physics
                    Vehicles(intNumVehicles).lPhyChassis = Physics.CreateMeshBody(CSng(xele.selectSingleNode("mass").text), Vehicles(intNumVehicles).Vehicle_ChassisS, CONST_TV_PHYSICSBODY_BOUNDING.TV_BODY_BOX, True)

                Else
                    'chassis
                    If intHasShadow = "1" And EngineSettings.bShadows = True Then
                        Vehicles(intNumVehicles).Vehicle_ChassisA.SetShadowCast(True, False)
                    End If
                    'hinzugefügt
                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetMaterial(UpgradeSupport.TV3D65TVGlobals_definst.GetMat((xele.selectSingleNode("lightmaterial").text)))
                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetLightingMode(CONST_TV_LIGHTINGMODE.TV_LIGHTING_MANAGED)
                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetCullMode(CShort(xele.selectSingleNode("cullmode").text))

                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetCollisionEnable(False)

                    If intLandHeight > -1 Then
                        Vehicles(intNumVehicles).Vehicle_ChassisA.SetPosition(CConv((xele.selectSingleNode("position/x").text)), Landscapes(intLandHeight).GetHeight(CConv((xele.selectSingleNode("position/x").text)), CConv((xele.selectSingleNode("position/z").text))) + intY, CConv((xele.selectSingleNode("position/z").text)))
                    Else
                        Vehicles(intNumVehicles).Vehicle_ChassisA.SetPosition(CConv((xele.selectSingleNode("position/x").text)), CConv((xele.selectSingleNode("position/y").text)) + intY, CConv((xele.selectSingleNode("position/z").text)))
                    End If
                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetScale(CConv((xele.selectSingleNode("scale/x").text)), CConv((xele.selectSingleNode("scale/y").text)), CConv((xele.selectSingleNode("scale/z").text)))
                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetRotation(Math.Deg2Rad(CConv((xele.selectSingleNode("rotation/x").text))), Math.Deg2Rad(CConv((xele.selectSingleNode("rotation/y").text))), Math.Deg2Rad(CConv((xele.selectSingleNode("rotation/z").text))))

                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetBlendingMode(CONST_TV_BLENDINGMODE.TV_BLEND_ALPHA)
                    Vehicles(intNumVehicles).Vehicle_ChassisA.SetAlphaTest(True, intAlphaTestRef, True)
                    'physics
                    Vehicles(intNumVehicles).lPhyChassis = Physics.CreateActorBody(CSng(xele.selectSingleNode("mass").text), Vehicles(intNumVehicles).Vehicle_ChassisA, CONST_TV_PHYSICSBODY_BOUNDING.TV_BODY_BOX)

                End If
                'textures
                xelelistinner = xele.selectNodes("textures/texture")
                For Each xeleinner In xelelistinner
                    inti = Textures.LoadTexture(xeleinner.selectSingleNode("filename").text)
                    ' A group of -1 applies the texture to the whole model. Any other value
                    ' targets that mesh group. The string is compared with -1 numerically under
                    ' Option Strict Off.
                    If xeleinner.attributes.getNamedItem("group").text <> -1 Then
                        If Vehicles(intNumVehicles).bHasAttachment = False Then
                            Vehicles(intNumVehicles).Vehicle_ChassisS.SetTexture(inti, xeleinner.attributes.getNamedItem("group").text)
                        Else
                            Vehicles(intNumVehicles).Vehicle_ChassisA.SetTexture(inti, xeleinner.attributes.getNamedItem("group").text)
                        End If
                    Else
                        If Vehicles(intNumVehicles).bHasAttachment = False Then
                            Vehicles(intNumVehicles).Vehicle_ChassisS.SetTexture(inti)
                        Else
                            Vehicles(intNumVehicles).Vehicle_ChassisA.SetTexture(inti)
                        End If
                    End If
                Next xeleinner

                'aniTexts
                xelelistinner = xele.selectNodes("anitexts/anitext")
                For Each xeleinner In xelelistinner

                    ' intAlphaTestRef is reused here as the frame count, and each anitext element
                    ' resets it.
                    intAlphaTestRef = CShort(xeleinner.attributes.getNamedItem("num").text)
                    ReDim aniTex(intAlphaTestRef)
                    For inti2 = 0 To intAlphaTestRef - 1
                        ' Frame files are named by the element text, the 1-based frame number and
                        ' the extension. For example, text "fx/light", num 3 and ext "png" load
                        ' fx/light1.png, fx/light2.png and fx/light3.png into aniTex(0) to
                        ' aniTex(2).
                        aniTex(inti2) = Textures.LoadTexture(xeleinner.text & (inti2 + 1) & "." & xeleinner.attributes.getNamedItem("ext").text)
                    Next inti2
                    ' The cycle is built from the first num entries of aniTex at the given speed.
                    ' Its ID is then bound to one mesh group, because anitext has no whole-model
                    ' case.
                    aniT2 = Textures.CreateTextureCycle(intAlphaTestRef, aniTex, CSng(xeleinner.attributes.getNamedItem("speed").text))
                    If Vehicles(intNumVehicles).bHasAttachment = False Then
                        Vehicles(intNumVehicles).Vehicle_ChassisS.SetTexture(aniT2, CInt(xeleinner.attributes.getNamedItem("group").text))
                    Else
                        Vehicles(intNumVehicles).Vehicle_ChassisA.SetTexture(aniT2, CInt(xeleinner.attributes.getNamedItem("group").text))
                    End If
                Next xeleinner
                'physics
                Physics.EnableDebugInfo(Vehicles(intNumVehicles).lPhyChassis, True)
                ' Every chassis goes into the "vehicle2" material group, and every wheel below
                ' goes into "wheel1". This lets the physics material settings treat the two
                ' differently.
                Physics.SetBodyMaterialGroup(Vehicles(intNumVehicles).lPhyChassis, Physics.GetMaterialGroupByName("vehicle2"))

                'vehicle
                If xele.selectNodes("wheels/wheel").length > 0 Then Vehicles(intNumVehicles).bHasWheels = True
                If Vehicles(intNumVehicles).bHasWheels = True Then
                    Vehicles(intNumVehicles).lPhyVehicle = Physics.CreateVehicle(Vehicles(intNumVehicles).lPhyChassis)
                    ' The same auto-freeze values are applied to the vehicle, the chassis and each
                    ' wheel.
                    Physics.SetAutoFreeze(Vehicles(intNumVehicles).lPhyVehicle, True, 0.1, 0.5, 10)
                End If

                Physics.SetAutoFreeze(Vehicles(intNumVehicles).lPhyChassis, True, 0.1, 0.5, 10)
                'gravity-hack
                Physics.SetBodyCenterOfMass(Vehicles(intNumVehicles).lPhyChassis, UpgradeSupport.TV3D65TVGlobals_definst.Vector(CSng(xele.selectSingleNode("chassismasscenter/x").text), CSng(xele.selectSingleNode("chassismasscenter/y").text), CSng(xele.selectSingleNode("chassismasscenter/z").text)))
                'suspension
                suspLeng = CSng(xele.selectSingleNode("gsusplength").text)
                suspShock = CSng(xele.selectSingleNode("gsuspshock").text)
                suspSpring = CSng(xele.selectSingleNode("gsuspspring").text)
                'wheel props
                gWheelMass = CSng(xele.selectSingleNode("gwheelmass").text)
                gWheelWidth = CSng(xele.selectSingleNode("gwheelwidth").text)
                gWheelRadius = CSng(xele.selectSingleNode("gwheelradius").text)
                'mesh
                tempWheel = Scene.CreateMeshBuilder()
                Select Case xele.selectSingleNode("wheelmodel").attributes.getNamedItem("type").text
                    Case "x"
                        tempWheel.LoadXFile((xele.selectSingleNode("wheelmodel").text))
                    Case "tvm"
                        tempWheel.LoadTVM((xele.selectSingleNode("wheelmodel").text))
                End Select
                tempWheel.SetCollisionEnable(False)
                tempWheel.SetScale(CConv((xele.selectSingleNode("wheelmodel").attributes.getNamedItem("scalex").text)), CConv((xele.selectSingleNode("wheelmodel").attributes.getNamedItem("scaley").text)), CConv((xele.selectSingleNode("wheelmodel").attributes.getNamedItem("scalez").text)))
                Dim xelelistinner2 As MSXML2.IXMLDOMNodeList

                xelelistinner2 = xele.selectNodes("wheels/wheel")
                ' All three wheel arrays get one slot per wheel element, and inti3 indexes them
                ' together.
                ReDim Vehicles(intNumVehicles).Vehicle_Wheels(xelelistinner2.length - 1)
                ReDim Vehicles(intNumVehicles).lPhyWheels(xelelistinner2.length - 1)
                ReDim Vehicles(intNumVehicles).Wheels(xelelistinner2.length - 1)

                inti3 = 0
                For Each xeleinner In xelelistinner2
                    'mesh
                    Vehicles(intNumVehicles).Vehicle_Wheels(inti3) = tempWheel.Duplicate()
                    If intHasShadow = "1" And EngineSettings.bShadows = True Then
                        Vehicles(intNumVehicles).Vehicle_Wheels(inti3).SetShadowCast(True, False)
                    End If
                    ' Each wheel combines the shared mass, width, radius and suspension values
                    ' with its own axis, local position and local rotation in degrees. The
                    ' duplicated mesh is passed so the physics wheel drives it.
                    Vehicles(intNumVehicles).lPhyWheels(inti3) = Physics.AddVehicleWheelEx(Vehicles(intNumVehicles).lPhyVehicle, gWheelMass, gWheelWidth, gWheelRadius, UpgradeSupport.TV3D65TVGlobals_definst.Vector(CConv((xeleinner.selectSingleNode("rotation/x").text)), CConv((xeleinner.selectSingleNode("rotation/y").text)), CConv((xeleinner.selectSingleNode("rotation/z").text))), CConv((xeleinner.selectSingleNode("localpos/x").text)), CConv((xeleinner.selectSingleNode("localpos/y").text)), CConv((xeleinner.selectSingleNode("localpos/z").text)), Math.Deg2Rad(CConv((xeleinner.selectSingleNode("localrot/x").text))), Math.Deg2Rad(CConv((xeleinner.selectSingleNode("localrot/y").text))), Math.Deg2Rad(CConv((xeleinner.selectSingleNode("localrot/z").text))), suspLeng, suspShock, suspSpring, Vehicles(intNumVehicles).Vehicle_Wheels(inti3))
                    'physics
                    Physics.SetVehicleWheelParameters(Vehicles(intNumVehicles).lPhyVehicle, Vehicles(intNumVehicles).lPhyWheels(inti3), CSng(xeleinner.selectSingleNode("sideslipcoeff").text), CSng(xeleinner.selectSingleNode("maxsideslip").text), CSng(xeleinner.selectSingleNode("maxlongslide").text), CSng(xeleinner.selectSingleNode("longslidecoeff").text))
                    Physics.SetBodyMaterialGroup(Vehicles(intNumVehicles).lPhyWheels(inti3), Physics.GetMaterialGroupByName("wheel1"))
                    ' The driven and steered flags and the steering limit are only stored on the
                    ' Wheels entry. This procedure does not pass them to the physics wheel.
                    Vehicles(intNumVehicles).Wheels(inti3).bDriven = CBool(xeleinner.attributes.getNamedItem("driven").text)
                    Vehicles(intNumVehicles).Wheels(inti3).bSteered = CBool(xeleinner.attributes.getNamedItem("steered").text)
                    Vehicles(intNumVehicles).Wheels(inti3).sngMaxSteer = CConv((xeleinner.attributes.getNamedItem("steermax").text))
                    Physics.SetAutoFreeze(Vehicles(intNumVehicles).lPhyWheels(inti3), True, 0.1, 0.5, 10)

                    ' A width other than 1 rescales the duplicate, multiplying only the x scale.
                    ' For example, scalex 2 with width 1.5 gives 3, while y and z keep the model
                    ' scale. A width of exactly 1 leaves the duplicate as is.
                    If CDbl(xeleinner.attributes.getNamedItem("width").text) <> 1 Then
                        Vehicles(intNumVehicles).Vehicle_Wheels(inti3).SetScale(CConv((xele.selectSingleNode("wheelmodel").attributes.getNamedItem("scalex").text)) * xeleinner.attributes.getNamedItem("width").text, CConv((xele.selectSingleNode("wheelmodel").attributes.getNamedItem("scaley").text)), CConv((xele.selectSingleNode("wheelmodel").attributes.getNamedItem("scalez").text)))
                    End If

                    inti3 = inti3 + 1
                Next xeleinner
                ' The template is destroyed only after every wheel has been duplicated from it.
                tempWheel.Destroy()
                ' The wheel count is the number of wheel elements processed, which matches the
                ' wheel array length.
                Vehicles(intNumVehicles).intWheelCount = inti3

                Vehicles(intNumVehicles).VehiclePreset = Engine_GetVPreset(xele.selectSingleNode("preset").text)


                ' The reset runs after all wheels have been added, so the physics vehicle starts
                ' from its full setup.
                Physics.VehicleReset(Vehicles(intNumVehicles).lPhyVehicle)

                ' The index moves on only after all of the entry's steps, so the next loaded entry
                ' writes to the next slot.
                intNumVehicles += 1



            End If 'end load? if

        Next xele 'ganzes

        ' intVehNum receives the number of vehicles built in this pass, counted from wherever
        ' intNumVehicles stood before the loop.
        intVehNum = intNumVehicles 'off by +1




    End If

End Sub
End Module
