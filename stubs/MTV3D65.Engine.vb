''' A plain stand-in for the MTV3D65 engine's device side: engine, input, 2D text and boxes, physics, viewport, render
''' surfaces and effects. No 3D rendering: each frame is a bitmap of the game window's client area that 2D text and
''' filled boxes are drawn into, on a mid-grey where the scene would be, shown on the window by RenderToScreen. Input is
''' the game window's keyboard and mouse; keys and buttons are let go when the window loses the focus.
''' Physics: bodies move by their velocity, gravity and forces, stop falling on the top of a static body's box or a landscape
''' under them, and carry their mesh or actor along; there is no other collision response.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms

Namespace MTV3D65

#Region "TVEngine"
    Public Class TVEngine
        Friend Shared ctlWindow As Control                  ' the game window
        Private Shared bmpFrame, bmpShown As Bitmap         ' the frame being drawn, the frame last shown
        Private Shared gFrame As Graphics
        Private swTime As Stopwatch = Stopwatch.StartNew()  ' since the last AccurateTimeElapsed
        Private swFPS As Stopwatch = Stopwatch.StartNew()
        Private iFrames As Integer, sngFPS As Single
        Private szDebugFile As String
        Private vpViewport As New TVViewport

        ''' <summary>The frame's drawing surface; a frame is begun if none is open.</summary>
        Friend Shared Function Frame() As Graphics
            If gFrame Is Nothing Then
                Dim sizeClient As Size = If(ctlWindow Is Nothing, New Size(640, 480), ctlWindow.ClientSize)
                bmpFrame = New Bitmap(System.Math.Max(1, sizeClient.Width), System.Math.Max(1, sizeClient.Height))
                gFrame = Graphics.FromImage(bmpFrame)
                gFrame.Clear(Color.Gray)
            End If
            Return gFrame
        End Function

        Private Sub TakeWindow(ByVal hWnd As IntPtr)
            ctlWindow = Control.FromHandle(hWnd)
            TVInputEngine.Hook(ctlWindow)
        End Sub

        Public Sub Init3DWindowed(ByVal hWnd As Integer, ByVal bFlag As Boolean)
            TakeWindow(New IntPtr(hWnd))
        End Sub
        Public Sub Init3DFullscreen(ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iBpp As Integer, ByVal bTnL As Boolean, ByVal bVSync As Boolean, ByVal iDepth As Integer, ByVal sngGamma As Single, ByVal hWnd As IntPtr)
            TakeWindow(hWnd)
        End Sub
        Public Sub SwitchFullscreen(ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iBpp As Integer, ByVal iDepth As Integer, ByVal hWnd As IntPtr)
            TakeWindow(hWnd)
        End Sub
        Public Sub SwitchWindowed(ByVal hWnd As IntPtr)
            TakeWindow(hWnd)
        End Sub

        ''' <summary>Milliseconds since the previous call (or since the engine was made).</summary>
        Public Function AccurateTimeElapsed() As Single
            AccurateTimeElapsed = CSng(swTime.Elapsed.TotalMilliseconds)
            swTime.Restart()
        End Function

        Public Function GetFPS() As Single
            Return sngFPS
        End Function

        ''' <summary>Begins a new frame, cleared to mid-grey.</summary>
        Public Sub Clear(Optional ByVal bFlag As Boolean = False)
            If gFrame IsNot Nothing Then gFrame.Dispose() : bmpFrame.Dispose() : gFrame = Nothing
            Frame()
        End Sub

        ''' <summary>Shows the frame on the game window; it stays the shown frame until the next one.</summary>
        Public Sub RenderToScreen()
            Frame().Dispose()
            gFrame = Nothing
            If bmpShown IsNot Nothing Then bmpShown.Dispose()
            bmpShown = bmpFrame
            If ctlWindow IsNot Nothing Then
                Using g As Graphics = ctlWindow.CreateGraphics()
                    g.DrawImageUnscaled(bmpShown, 0, 0)
                End Using
            End If
            iFrames += 1
            If swFPS.ElapsedMilliseconds >= 1000 Then
                sngFPS = CSng(iFrames * 1000 / swFPS.ElapsedMilliseconds)
                iFrames = 0
                swFPS.Restart()
            End If
        End Sub

        ''' <summary>Writes the frame on screen (or, before any was shown, the frame being drawn) as a PNG file.</summary>
        Public Sub Screenshot(ByVal szFile As String, ByVal eFormat As CONST_TV_IMAGEFORMAT)
            If bmpShown IsNot Nothing Then
                bmpShown.Save(szFile, Imaging.ImageFormat.Png)
            Else
                Frame()
                bmpFrame.Save(szFile, Imaging.ImageFormat.Png)
            End If
        End Sub

        Public Sub SetDebugFile(ByVal szFile As String)
            szDebugFile = szFile
        End Sub
        Public Sub AddToLog(ByVal szText As String)
            If szDebugFile <> "" Then IO.File.AppendAllText(szDebugFile, szText & vbCrLf)
        End Sub

        Public Function GetViewport() As TVViewport
            Return vpViewport
        End Function

        ''' <summary>Grants no licence.</summary>
        Public Sub SetLicenseFile(ByVal szFile As String)
        End Sub

        ' Device settings: nothing to set.
        Public Sub AllowMultithreading(ByVal bAllow As Boolean)
        End Sub
        Public Sub ClearDepthBuffer()
        End Sub
        Public Sub DisplayFPS(ByVal bShow As Boolean)
        End Sub
        Public Sub EnableProfiler(ByVal bEnable As Boolean, ByVal bFlag As Boolean)
        End Sub
        Public Sub EnableSmoothTime(ByVal bEnable As Boolean, ByVal iFrames As Integer)
        End Sub
        Public Sub ReleaseAll()
        End Sub
        Public Sub SetAngleSystem(ByVal eAngle As CONST_TV_ANGLE)
        End Sub
        Public Sub SetAntialiasing(ByVal bEnable As Boolean, ByVal eType As CONST_TV_MULTISAMPLE_TYPE)
        End Sub
        Public Sub SetDebugMode(ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean, Optional ByVal d As Boolean = False)
        End Sub
        Public Sub SetFPUPrecision(ByVal bEnable As Boolean)
        End Sub
        Public Sub SetSearchDirectory(ByVal szPath As String)
        End Sub
        Public Sub SetVSync(ByVal bEnable As Boolean)
        End Sub
        Public Sub ShowWinCursor(ByVal bShow As Boolean)
        End Sub
    End Class

    Public Class TVViewport
        Public Sub SetAutoResize(ByVal bEnable As Boolean)
        End Sub
    End Class
#End Region

#Region "TVInputEngine"
    ''' <summary>
    ''' The game window's keyboard and mouse, kept from its events. The window is told only Shift, Ctrl or Alt;
    ''' the side is read from the X keycode that Mono puts in bits 16-23 of the key message's LParam.
    ''' </summary>
    Public Class TVInputEngine
        Private Shared ctlHooked As Control
        Private Shared bKeys(255) As Boolean
        Private Shared iMouseX, iMouseY, iMouseDX, iMouseDY As Integer
        Private Shared bMouseKnown As Boolean
        Private Shared bButtons(2) As Boolean
        Private Shared swPump As Stopwatch = Stopwatch.StartNew()    ' since a window message was last handled
        Private Shared ReadOnly dicSideKeys As New Dictionary(Of Integer, Keys) From {
            {50, Keys.LShiftKey}, {62, Keys.RShiftKey}, {37, Keys.LControlKey}, {105, Keys.RControlKey}, {64, Keys.LMenu}, {108, Keys.RMenu}}    ' X keycode: key

        ''' <summary>Notes each window message the program's message loop handles, and the side of Shift, Ctrl and Alt in the game window.</summary>
        Private Class PumpWatch
            Implements IMessageFilter
            Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
                Dim kSide As Keys
                swPump.Restart()
                Select Case m.Msg
                    Case &H100, &H104, &H101, &H105     ' WM_KEYDOWN, WM_SYSKEYDOWN, WM_KEYUP, WM_SYSKEYUP
                        If m.HWnd = ctlHooked.Handle AndAlso dicSideKeys.TryGetValue(CInt((m.LParam.ToInt64() >> 16) And 255), kSide) Then bKeys(kSide) = (m.Msg = &H100 Or m.Msg = &H104)
                End Select
                Return False
            End Function
        End Class

        Friend Shared Sub Hook(ByVal ctl As Control)
            If ctl Is Nothing Or ctl Is ctlHooked Then Exit Sub
            If ctlHooked Is Nothing Then Application.AddMessageFilter(New PumpWatch)
            ctlHooked = ctl
            AddHandler ctl.KeyDown, Sub(s, e) bKeys(e.KeyCode And 255) = True
            AddHandler ctl.KeyUp, Sub(s, e) bKeys(e.KeyCode And 255) = False
            AddHandler ctl.MouseMove, Sub(s, e) MoveTo(e.X, e.Y)
            AddHandler ctl.MouseDown, Sub(s, e) SetButton(e.Button, True)
            AddHandler ctl.MouseUp, Sub(s, e) SetButton(e.Button, False)
            AddHandler ctl.MouseLeave, Sub(s, e) bMouseKnown = False
            AddHandler ctl.MouseEnter, Sub(s, e) bMouseKnown = False      ' the way in is no turn
            AddHandler ctl.LostFocus, Sub(s, e)
                                          Array.Clear(bKeys, 0, bKeys.Length)       ' they may be let go in the other window
                                          Array.Clear(bButtons, 0, bButtons.Length)
                                      End Sub
        End Sub

        Private Shared Sub MoveTo(ByVal x As Integer, ByVal y As Integer)
            If bMouseKnown Then iMouseDX += x - iMouseX : iMouseDY += y - iMouseY
            iMouseX = x : iMouseY = y : bMouseKnown = True
        End Sub

        Private Shared Sub SetButton(ByVal eButton As MouseButtons, ByVal bDown As Boolean)
            Select Case eButton
                Case MouseButtons.Left : bButtons(0) = bDown
                Case MouseButtons.Right : bButtons(1) = bDown
                Case MouseButtons.Middle : bButtons(2) = bDown
            End Select
        End Sub

        ''' <summary>The window keys a key name stands for.</summary>
        Private Shared Function KeysOf(ByVal eKey As CONST_TV_KEY) As Keys()
            Dim szName As String = eKey.ToString().Substring(7)
            Select Case szName
                Case "LEFTCONTROL" : Return {Keys.LControlKey}
                Case "RIGHTCONTROL" : Return {Keys.RControlKey}
                Case "LEFTSHIFT" : Return {Keys.LShiftKey}
                Case "RIGHTSHIFT" : Return {Keys.RShiftKey}
                Case "ALT_RIGHT" : Return {Keys.RMenu}
                Case "NUMPADMINUS" : Return {Keys.Subtract}
                Case "NUMPADPLUS" : Return {Keys.Add}
                Case "NUMPADPERIOD" : Return {Keys.Decimal}
                Case "NUMPADSLASH" : Return {Keys.Divide}
                Case "NUMPADSTAR" : Return {Keys.Multiply}
            End Select
            If Char.IsDigit(szName(0)) Then szName = "D" & szName
            Return {CType([Enum].Parse(GetType(Keys), szName.Replace("NUMPAD", "NumPad"), True), Keys)}
        End Function

        Public Sub Initialize(ByVal bKeyboard As Boolean, ByVal bMouse As Boolean)
            Hook(TVEngine.ctlWindow)
        End Sub

        ''' <summary>True while the key is held. Window messages are handled here when the program has not done so lately.</summary>
        Public Function IsKeyPressed(ByVal eKey As CONST_TV_KEY) As Boolean
            If swPump.ElapsedMilliseconds > 50 Then
                swPump.Restart()
                Application.DoEvents()
            End If
            For Each k As Keys In KeysOf(eKey)
                If bKeys(k And 255) Then Return True
            Next
            Return False
        End Function

        ''' <summary>The mouse movement since the previous call and the left, right and middle buttons.</summary>
        Public Sub GetMouseState(ByRef iDX As Integer, ByRef iDY As Integer, ByRef b1 As Boolean, ByRef b2 As Boolean, ByRef b3 As Boolean)
            iDX = iMouseDX : iDY = iMouseDY
            iMouseDX = 0 : iMouseDY = 0
            b1 = bButtons(0) : b2 = bButtons(1) : b3 = bButtons(2)
        End Sub

        ''' <summary>The cursor position in the window's client area.</summary>
        Public Sub GetMousePosition(ByRef x As Single, ByRef y As Single)
            x = iMouseX : y = iMouseY
        End Sub
        Public Sub GetAbsMouseState(ByRef x As Integer, ByRef y As Integer)
            x = iMouseX : y = iMouseY
        End Sub
    End Class
#End Region

#Region "TVScreen2DText"
    ''' <summary>Text drawn into the engine's frame. Font id 0 is the normal font; each created or loaded font gets the next id.</summary>
    Public Class TVScreen2DText
        Private Shared lFonts As New List(Of Font) From {New Font(FontFamily.GenericSansSerif, 9)}
        Private Shared gMeasure As Graphics = Graphics.FromImage(New Bitmap(1, 1))

        Private Shared Function FontOf(ByVal iFont As Integer) As Font
            Return lFonts(If(iFont > 0 And iFont < lFonts.Count, iFont, 0))
        End Function

        Public Sub NormalFont_DrawText(ByVal szText As String, ByVal x As Single, ByVal y As Single, ByVal iColor As Integer, ByVal iFont As Integer)
            Using brText As New SolidBrush(Color.FromArgb(iColor))
                TVEngine.Frame().DrawString(szText, FontOf(iFont), brText, x, y)
            End Using
        End Sub
        Public Sub TextureFont_DrawText(ByVal szText As String, ByVal x As Single, ByVal y As Single, ByVal iColor As Integer, ByVal iFont As Integer)
            NormalFont_DrawText(szText, x, y, iColor, iFont)
        End Sub
        Public Sub TextureFont_GetTextSize(ByVal szText As String, ByVal iFont As Integer, ByRef sngWidth As Single, ByRef sngHeight As Single)
            Dim sizeText As SizeF = gMeasure.MeasureString(szText, FontOf(iFont))
            sngWidth = sizeText.Width : sngHeight = sizeText.Height
        End Sub

        Public Function TextureFont_Create(ByVal szName As String, ByVal szFamily As String, ByVal iSize As Integer, ByVal bBold As Boolean, ByVal bUnderline As Boolean, ByVal bItalic As Boolean, ByVal bFlag As Boolean) As Integer
            Dim eStyle As FontStyle = If(bBold, FontStyle.Bold, 0) Or If(bUnderline, FontStyle.Underline, 0) Or If(bItalic, FontStyle.Italic, 0)
            lFonts.Add(New Font(szFamily, iSize, eStyle))
            Return lFonts.Count - 1
        End Function
        ''' <summary>A font file of the engine's own format cannot be read here: the font gets the normal face, larger.</summary>
        Public Function TextureFont_Load(ByVal szFile As String) As Integer
            lFonts.Add(New Font(FontFamily.GenericSansSerif, 16))
            Return lFonts.Count - 1
        End Function

        ' Text placed in the 3D scene is not drawn; the begin/end brackets need nothing.
        Public Sub TextureFont_DrawBillboardText(ByVal szText As String, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal iColor As Integer, ByVal iFont As Integer, ByVal sngScaleX As Single, ByVal sngScaleY As Single)
        End Sub
        Public Sub Action_BeginText()
        End Sub
        Public Sub Action_EndText()
        End Sub
    End Class
#End Region

#Region "TVScreen2DImmediate"
    ''' <summary>Filled boxes drawn into the engine's frame; textures and shaders are not drawn.</summary>
    Public Class TVScreen2DImmediate
        ''' <summary>A box between two corners; with four colours, the top two and the bottom two, it runs from top to bottom.</summary>
        Public Sub Draw_FilledBox(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal iColor As Integer, Optional ByVal iColor2 As Integer? = Nothing, Optional ByVal iColor3 As Integer? = Nothing, Optional ByVal iColor4 As Integer? = Nothing)
            Dim rcBox As New RectangleF(x1, y1, x2 - x1, y2 - y1)
            Using brBox As Brush = If(iColor3.HasValue, New Drawing2D.LinearGradientBrush(rcBox, Color.FromArgb(iColor), Color.FromArgb(iColor3.Value), Drawing2D.LinearGradientMode.Vertical), New SolidBrush(Color.FromArgb(iColor)))
                TVEngine.Frame().FillRectangle(brBox, rcBox)
            End Using
        End Sub

        Public Sub Draw_Texture(ByVal iTexture As Integer, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, Optional ByVal iColor As Integer = 0)
        End Sub
        Public Sub Draw_FullscreenQuadWithShader(ByVal shShader As TVShader, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal iTexture As Integer)
        End Sub
        Public Sub Action_Begin2D()
        End Sub
        Public Sub Action_End2D()
        End Sub
        Public Sub Settings_SetAlphaBlending(ByVal bEnable As Boolean, ByVal eMode As CONST_TV_BLENDINGMODE)
        End Sub
        Public Sub Settings_SetAlphaTest(ByVal bEnable As Boolean, ByVal iRef As Integer)
        End Sub
    End Class
#End Region

#Region "TVRenderSurface and TVGraphicEffect"
    ''' <summary>An offscreen surface; nothing is rendered into it. Its index is a texture id of its own.</summary>
    Public Class TVRenderSurface
        Private Shared iLastIndex As Integer = 100000
        Private iIndex As Integer

        Public Sub New()
            iLastIndex += 1
            iIndex = iLastIndex
        End Sub
        Public Function GetIndex() As Integer
            Return iIndex
        End Function
        Public Sub StartRender()
        End Sub
        Public Sub EndRender()
        End Sub
        Public Sub BltFromMainBuffer()
        End Sub
        Public Sub Destroy()
        End Sub
    End Class

    ''' <summary>Screen effects. A fade is not drawn; it is finished once its time (milliseconds) has passed.</summary>
    Public Class TVGraphicEffect
        Private swFade As Stopwatch
        Private sngFadeMs As Single

        Public Sub FadeIn(Optional ByVal sngDuration As Single = 1000)
            swFade = Stopwatch.StartNew() : sngFadeMs = sngDuration
        End Sub
        Public Sub FadeOut(Optional ByVal sngDuration As Single = 1000)
            FadeIn(sngDuration)
        End Sub
        Public Function IsFadeFinished() As Boolean
            Return swFade Is Nothing OrElse swFade.ElapsedMilliseconds >= sngFadeMs
        End Function

        Public Sub ChangeGamma(ByVal sngGamma As Single)
        End Sub
        Public Sub InitDepthOfField(ByVal iFlag As Integer, ByVal rsSurface As TVRenderSurface)
        End Sub
        Public Sub SetDepthOfFieldParameters(ByVal a As Single, ByVal b As Single, ByVal c As Single)
        End Sub
        Public Sub UpdateDepthOfField()
        End Sub
        Public Sub DrawDepthOfField()
        End Sub
        Public Sub InitGlowEffect(ByVal rsSurface As TVRenderSurface)
        End Sub
        Public Sub SetGlowParameters(ByVal cColor As TV_COLOR, ByVal a As Single, ByVal b As Single)
        End Sub
        Public Sub UpdateGlow()
        End Sub
        Public Sub DrawGlow()
        End Sub
        Public Sub SetWaterReflection(ByVal mMesh As TVMesh, ByVal rs1 As TVRenderSurface, ByVal rs2 As TVRenderSurface, ByVal iMode As Integer, ByVal plPlane As TV_PLANE)
        End Sub
        Public Sub SetWaterReflectionColor(ByVal mMesh As TVMesh, ByVal c1 As TV_COLOR, ByVal c2 As TV_COLOR, ByVal sngFresnel As Single)
        End Sub
    End Class
#End Region

#Region "TVPhysics"
    ''' <summary>
    ''' Bodies by handle. A body starts at its mesh's or actor's position and rotation; Simulate moves each movable,
    ''' unfrozen body by its velocities times the step and sets its mesh or actor there. A hinge motor turns the hinge
    ''' angle by its speed times the step, within the limits. Gravity and forces pull, a floor stops the fall; no other
    ''' collision response; the rest is stored or ignored.
    ''' </summary>
    Public Class TVPhysics
        Private Class PhyBody
            Public entAttached As TVEntity
            Public lndAttached As TVLandscape
            Public vPos, vRot, vVel, vAngVel, vForce As TV_3DVECTOR
            Public sngMass As Single
            Public bStatic, bFrozen As Boolean
            Public bMovable As Boolean = True
            Public iMaterial As Integer
            Public sngDamping As Single
        End Class
        ''' <summary>A vehicle: its chassis body and each wheel's torque and steering angle.</summary>
        Private Class PhyVehicle
            Public iChassis As Integer
            Public dTorque As New Dictionary(Of Integer, Single)
            Public dSteer As New Dictionary(Of Integer, Single)
        End Class
        Private Class PhyHinge
            Public sngAngle, sngSpeed, sngLow, sngHigh As Single
            Public bMotor, bLimits As Boolean
        End Class

        Private dBodies As New Dictionary(Of Integer, PhyBody)
        Private dHinges As New Dictionary(Of Integer, PhyHinge)
        Private dVehicles As New Dictionary(Of Integer, PhyVehicle)
        Private dMaterials As New Dictionary(Of String, Integer)
        Private iLastHandle As Integer
        Private vGravity As TV_3DVECTOR

        Private Function NewHandle() As Integer
            iLastHandle += 1
            Return iLastHandle
        End Function

        ''' <summary>The body of a handle (a vehicle's is its chassis); an unknown handle gives a loose body that nothing keeps.</summary>
        Private Function Body(ByVal iBody As Integer) As PhyBody
            Dim b As PhyBody = Nothing
            If dVehicles.ContainsKey(iBody) Then iBody = dVehicles(iBody).iChassis
            If Not dBodies.TryGetValue(iBody, b) Then b = New PhyBody
            Return b
        End Function

        Private Function AddBody(ByVal entAttached As TVEntity, ByVal sngMass As Single, ByVal bStatic As Boolean) As Integer
            Dim b As New PhyBody With {.entAttached = entAttached, .sngMass = sngMass, .bStatic = bStatic}
            If entAttached IsNot Nothing Then b.vPos = entAttached.GetPosition() : b.vRot = entAttached.GetRotation()
            AddBody = NewHandle()
            dBodies(AddBody) = b
        End Function

        Public Function CreateMeshBody(ByVal sngMass As Single, ByVal mMesh As TVMesh, ByVal eBounding As CONST_TV_PHYSICSBODY_BOUNDING, Optional ByVal bFlag As Boolean = False) As Integer
            Return AddBody(mMesh, sngMass, False)
        End Function
        Public Function CreateStaticMeshBody(ByVal mMesh As TVMesh, Optional ByVal a As Boolean = False, Optional ByVal b As Boolean = False) As Integer
            Return AddBody(mMesh, 0, True)
        End Function
        Public Function CreateActorBody(ByVal sngMass As Single, ByVal aActor As TVActor, ByVal eBounding As CONST_TV_PHYSICSBODY_BOUNDING) As Integer
            Return AddBody(aActor, sngMass, False)
        End Function
        Public Function CreateStaticTerrainBody(ByVal lLand As TVLandscape) As Integer
            CreateStaticTerrainBody = AddBody(Nothing, 0, True)
            dBodies(CreateStaticTerrainBody).vPos = lLand.GetPosition()
            dBodies(CreateStaticTerrainBody).lndAttached = lLand
        End Function

        Public Sub DestroyBody(ByVal iBody As Integer)
            dBodies.Remove(iBody)
        End Sub

        ''' <summary>Puts the attached mesh or actor where the body is.</summary>
        Private Sub Carry(ByVal b As PhyBody)
            If b.entAttached Is Nothing Then Exit Sub
            b.entAttached.SetPosition(b.vPos.x, b.vPos.y, b.vPos.z)
            b.entAttached.SetRotation(b.vRot.x, b.vRot.y, b.vRot.z)
        End Sub

        Public Sub SetBodyPosition(ByVal iBody As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Dim b As PhyBody = Body(iBody)
            b.vPos = New TV_3DVECTOR(x, y, z)
            Carry(b)
        End Sub
        Public Sub SetBodyRotation(ByVal iBody As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Dim b As PhyBody = Body(iBody)
            b.vRot = New TV_3DVECTOR(x, y, z)
            Carry(b)
        End Sub
        Public Function GetBodyPosition(ByVal iBody As Integer) As TV_3DVECTOR
            Return Body(iBody).vPos
        End Function
        Public Function GetBodyRotation(ByVal iBody As Integer) As TV_3DVECTOR
            Return Body(iBody).vRot
        End Function
        Public Function GetBodyMatrix(ByVal iBody As Integer) As TV_3DMATRIX
            Return TVRotation.Matrix(Body(iBody).vRot, Body(iBody).vPos)
        End Function

        Public Sub SetBodyLinearVelocity(ByVal iBody As Integer, ByVal vVelocity As TV_3DVECTOR, Optional ByVal bLocal As Boolean = False)
            Body(iBody).vVel = vVelocity
        End Sub
        Public Function GetBodyLinearVelocity(ByVal iBody As Integer, Optional ByVal bLocal As Boolean = False) As TV_3DVECTOR
            Return Body(iBody).vVel
        End Function
        Public Sub SetBodyAngularVelocity(ByVal iBody As Integer, ByVal vVelocity As TV_3DVECTOR, ByVal bLocal As Boolean)
            Body(iBody).vAngVel = vVelocity
        End Sub
        ''' <summary>An impulse changes the velocity by impulse / mass.</summary>
        Public Sub AddImpulseToPoint(ByVal iBody As Integer, ByVal vImpulse As TV_3DVECTOR, ByVal vPoint As TV_3DVECTOR)
            Dim b As PhyBody = Body(iBody)
            If b.sngMass > 0 Then b.vVel = New TV_3DVECTOR(b.vVel.x + vImpulse.x / b.sngMass, b.vVel.y + vImpulse.y / b.sngMass, b.vVel.z + vImpulse.z / b.sngMass)
        End Sub
        Public Sub SetForce(ByVal iBody As Integer, ByVal vForce As TV_3DVECTOR)
            Body(iBody).vForce = vForce
        End Sub
        Public Sub AddForce(ByVal iBody As Integer, ByVal vForce As TV_3DVECTOR)
            Dim b As PhyBody = Body(iBody)
            b.vForce = New TV_3DVECTOR(b.vForce.x + vForce.x, b.vForce.y + vForce.y, b.vForce.z + vForce.z)
        End Sub
        Public Function GetForce(ByVal iBody As Integer) As TV_3DVECTOR
            Return Body(iBody).vForce
        End Function
        Public Sub SetBodyMass(ByVal iBody As Integer, ByVal sngMass As Single)
            Body(iBody).sngMass = sngMass
        End Sub
        Public Function GetBodyMass(ByVal iBody As Integer) As Single
            Return Body(iBody).sngMass
        End Function
        Public Sub SetGlobalGravity(ByVal vNewGravity As TV_3DVECTOR)
            vGravity = vNewGravity
        End Sub
        Public Sub SetBodyMovable(ByVal iBody As Integer, ByVal bMovable As Boolean)
            Body(iBody).bMovable = bMovable
        End Sub
        Public Sub FreezeBody(ByVal iBody As Integer)
            Body(iBody).bFrozen = True
        End Sub
        Public Sub UnfreezeBody(ByVal iBody As Integer)
            Body(iBody).bFrozen = False
        End Sub

        ''' <summary>
        ''' Gives each vehicle's chassis a speed along its facing of its wheels' torque over its mass, turning by that
        ''' speed times the mean steering angle; speeds up each movable, unfrozen body by gravity and its force over its
        ''' mass, moves it by its velocities times the step, down to no lower than its floor, then damps its velocity;
        ''' turns each hinge with its motor on.
        ''' </summary>
        Public Sub Simulate(ByVal sngStep As Single)
            For Each v As PhyVehicle In dVehicles.Values
                Dim c As PhyBody = Body(v.iChassis)
                Dim sngSpeed As Single = If(c.sngMass > 0, Linq.Enumerable.Sum(v.dTorque.Values) / c.sngMass, 0)
                Dim m As TV_3DMATRIX = TVRotation.Matrix(c.vRot, c.vPos)
                c.vVel = New TV_3DVECTOR(m.m31 * sngSpeed, m.m32 * sngSpeed, m.m33 * sngSpeed)
                c.vAngVel = New TV_3DVECTOR(0, sngSpeed * If(v.dSteer.Count > 0, Linq.Enumerable.Average(v.dSteer.Values), 0), 0)
            Next
            For Each b As PhyBody In dBodies.Values
                If b.bStatic Or b.bFrozen Or Not b.bMovable Then Continue For
                Dim sngPerMass As Single = If(b.sngMass > 0, sngStep / b.sngMass, 0)
                b.vVel = New TV_3DVECTOR(b.vVel.x + vGravity.x * sngStep + b.vForce.x * sngPerMass, b.vVel.y + vGravity.y * sngStep + b.vForce.y * sngPerMass, b.vVel.z + vGravity.z * sngStep + b.vForce.z * sngPerMass)
                Dim sngHalf As Single, sngFloor As Single = Floor(b, sngHalf)
                If b.vPos.y - sngHalf <= sngFloor + 0.001 And b.vVel.y < 0 Then b.vVel.y = 0
                If b.vVel.x = 0 And b.vVel.y = 0 And b.vVel.z = 0 And b.vAngVel.x = 0 And b.vAngVel.y = 0 And b.vAngVel.z = 0 Then Continue For
                b.vPos = New TV_3DVECTOR(b.vPos.x + b.vVel.x * sngStep, b.vPos.y + b.vVel.y * sngStep, b.vPos.z + b.vVel.z * sngStep)
                If b.vPos.y - sngHalf < sngFloor Then b.vPos.y = sngFloor + sngHalf : b.vVel.y = 0
                b.vRot = New TV_3DVECTOR(b.vRot.x + b.vAngVel.x * sngStep, b.vRot.y + b.vAngVel.y * sngStep, b.vRot.z + b.vAngVel.z * sngStep)
                Carry(b)
                If b.sngDamping > 0 Then b.vVel = New TV_3DVECTOR(b.vVel.x * System.Math.Max(0, 1 - b.sngDamping * sngStep), b.vVel.y * System.Math.Max(0, 1 - b.sngDamping * sngStep), b.vVel.z * System.Math.Max(0, 1 - b.sngDamping * sngStep))
            Next
            For Each h As PhyHinge In dHinges.Values
                If Not h.bMotor Then Continue For
                h.sngAngle += h.sngSpeed * sngStep
                If h.bLimits Then h.sngAngle = System.Math.Max(h.sngLow, System.Math.Min(h.sngHigh, h.sngAngle))
            Next
        End Sub
        ''' <summary>
        ''' Under gravity, the floor of a body: the highest top of a static body's box or landscape under the body's centre
        ''' and not above it (else no floor); sngHalf is half the height of the body's own box.
        ''' </summary>
        Private Function Floor(ByVal b As PhyBody, ByRef sngHalf As Single) As Single
            Dim vMin, vMax As TV_3DVECTOR
            Floor = Single.MinValue
            If b.entAttached IsNot Nothing Then b.entAttached.GetBox(vMin, vMax) : sngHalf = (vMax.y - vMin.y) / 2
            If vGravity.y >= 0 Then Exit Function
            For Each s As PhyBody In dBodies.Values
                If Not s.bStatic Then Continue For
                If s.entAttached IsNot Nothing Then
                    s.entAttached.GetBox(vMin, vMax)
                ElseIf s.lndAttached IsNot Nothing Then
                    s.lndAttached.GetBox(vMin, vMax)
                Else
                    Continue For
                End If
                If b.vPos.x >= vMin.x And b.vPos.x <= vMax.x And b.vPos.z >= vMin.z And b.vPos.z <= vMax.z And vMax.y <= b.vPos.y Then Floor = System.Math.Max(Floor, vMax.y)
            Next
        End Function
        Public Sub SimulateFixedStep(ByVal sngStep As Single, ByVal sngMaxStep As Single)
            Simulate(sngStep)
        End Sub

        Public Function CreateHingeJoint(ByVal iBody As Integer, ByVal iParent As Integer, ByVal vPivot As TV_3DVECTOR, ByVal vAxis As TV_3DVECTOR) As Integer
            CreateHingeJoint = NewHandle()
            dHinges(CreateHingeJoint) = New PhyHinge
        End Function
        Private Function Hinge(ByVal iJoint As Integer) As PhyHinge
            Dim h As PhyHinge = Nothing
            If Not dHinges.TryGetValue(iJoint, h) Then h = New PhyHinge
            Return h
        End Function
        ''' <summary>The hinge angle stays between the two limits (radians), in either order.</summary>
        Public Sub SetHingeJointLimits(ByVal iJoint As Integer, ByVal bEnable As Boolean, ByVal a As Single, ByVal b As Single)
            Dim h As PhyHinge = Hinge(iJoint)
            h.bLimits = bEnable : h.sngLow = System.Math.Min(a, b) : h.sngHigh = System.Math.Max(a, b)
        End Sub
        ''' <summary>With the motor on, the angle turns by sngSpeed radians per unit of simulated time.</summary>
        Public Sub SetHingeJointMotor(ByVal iJoint As Integer, ByVal bEnable As Boolean, ByVal bFlag As Boolean, ByVal sngSpeed As Single, ByVal sngTorque As Single)
            Dim h As PhyHinge = Hinge(iJoint)
            h.bMotor = bEnable : h.sngSpeed = sngSpeed
        End Sub
        Public Function GetHingeJointAngle(ByVal iJoint As Integer) As Single
            Return Hinge(iJoint).sngAngle
        End Function

        Public Function CreateMaterialGroup(ByVal szName As String) As Integer
            dMaterials(szName) = NewHandle()
            Return dMaterials(szName)
        End Function
        Public Function GetMaterialGroupByName(ByVal szName As String) As Integer
            Dim iGroup As Integer
            dMaterials.TryGetValue(szName, iGroup)
            Return iGroup
        End Function
        ''' <summary>The default group is 0.</summary>
        Public Function GetDefaultMaterialGroup() As Integer
            Return 0
        End Function
        Public Sub SetBodyMaterialGroup(ByVal iBody As Integer, ByVal iGroup As Integer)
            Body(iBody).iMaterial = iGroup
        End Sub
        Public Function GetBodyMaterialGroup(ByVal iBody As Integer) As Integer
            Return Body(iBody).iMaterial
        End Function

        ''' <summary>The nearest mesh, actor or landscape on the segment, as the scene's test finds it.</summary>
        Public Function AdvancedCollision(ByVal vFrom As TV_3DVECTOR, ByVal vTo As TV_3DVECTOR, ByRef tResult As TV_COLLISIONRESULT) As Boolean
            Return TVHits.Nearest(vFrom, vTo, 0, tResult)
        End Function

        Public Function CreateVehicle(ByVal iChassis As Integer) As Integer
            CreateVehicle = NewHandle()
            dVehicles(CreateVehicle) = New PhyVehicle With {.iChassis = iChassis}
        End Function
        Public Function AddVehicleWheelEx(ByVal iVehicle As Integer, ByVal sngMass As Single, ByVal sngWidth As Single, ByVal sngRadius As Single, ByVal vDir As TV_3DVECTOR, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal rx As Single, ByVal ry As Single, ByVal rz As Single, ByVal sngSuspLength As Single, ByVal sngSuspShock As Single, ByVal sngSuspSpring As Single, ByVal mWheel As TVMesh) As Integer
            Return NewHandle()
        End Function
        ''' <summary>Wheels do not turn here.</summary>
        Public Sub GetVehicleWheelSpeed(ByVal iVehicle As Integer, ByVal iWheel As Integer, ByRef sngLon As Single, ByRef sngLat As Single)
            sngLon = 0 : sngLat = 0
        End Sub

        ' Tuning and debug drawing: nothing to do without a solver.
        Public Sub Initialize()
        End Sub
        Public Sub EnableCPUOptimizations(ByVal bEnable As Boolean)
        End Sub
        Public Sub SetSolverModel(ByVal eModel As CONST_TV_PHYSICS_SOLVER)
        End Sub
        Public Sub SetFrictionModel(ByVal eModel As CONST_TV_PHYSICS_FRICTION)
        End Sub
        Public Sub CreateUpJoint(ByVal iBody As Integer, ByVal vUp As TV_3DVECTOR)
        End Sub
        Public Sub SetAutoFreeze(ByVal iBody As Integer, ByVal bEnable As Boolean, ByVal sngLin As Single, ByVal sngAng As Single, ByVal iFrames As Integer)
        End Sub
        Public Sub SetBodyBuoyancy(ByVal iBody As Integer, ByVal bEnable As Boolean, ByVal sngDensity As Single, ByVal sngLin As Single, ByVal sngAng As Single, ByVal plPlane As TV_PLANE)
        End Sub
        Public Sub SetBodyCenterOfMass(ByVal iBody As Integer, ByVal vCenter As TV_3DVECTOR)
        End Sub
        Public Sub SetBodyCollidable(ByVal iBody As Integer, ByVal bCollidable As Boolean)
        End Sub
        ''' <summary>Linear damping, held between 0 and 1 as the physics library holds it: each step takes damping x step of the velocity away.</summary>
        Public Sub SetDamping(ByVal iBody As Integer, ByVal sngLinear As Single, ByVal vAngular As TV_3DVECTOR)
            Body(iBody).sngDamping = System.Math.Max(0, System.Math.Min(1, sngLinear))
        End Sub
        Public Sub Explosion(ByVal vCenter As TV_3DVECTOR, ByVal sngRadius As Single, ByVal sngForce As Single, ByVal bFlag As Boolean)
        End Sub
        Public Sub SetMaterialInteractionBounciness(ByVal iGroup1 As Integer, ByVal iGroup2 As Integer, ByVal sngValue As Single)
        End Sub
        Public Sub SetMaterialInteractionCollision(ByVal iGroup1 As Integer, ByVal iGroup2 As Integer, ByVal bCollide As Boolean)
        End Sub
        Public Sub SetMaterialInteractionContinuousCollision(ByVal iGroup1 As Integer, ByVal iGroup2 As Integer, ByVal bEnable As Boolean)
        End Sub
        Public Sub SetMaterialInteractionEvents(ByVal iGroup1 As Integer, ByVal iGroup2 As Integer, ByVal a As Boolean, ByVal b As Boolean, Optional ByVal c As Boolean = False)
        End Sub
        Public Sub SetMaterialInteractionFriction(ByVal iGroup1 As Integer, ByVal iGroup2 As Integer, ByVal sngStatic As Single, ByVal sngKinetic As Single)
        End Sub
        Public Sub SetMaterialInteractionSoftness(ByVal iGroup1 As Integer, ByVal iGroup2 As Integer, ByVal sngValue As Single)
        End Sub
        Public Sub SetVehicleWheelParameters(ByVal iVehicle As Integer, ByVal iWheel As Integer, ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single)
        End Sub
        Public Sub SetVehicleWheelSteering(ByVal iVehicle As Integer, ByVal iWheel As Integer, ByVal sngSteer As Single)
            dVehicles(iVehicle).dSteer(iWheel) = sngSteer
        End Sub
        ''' <summary>A torque other than 0 wakes a frozen vehicle.</summary>
        Public Sub SetVehicleWheelTorque(ByVal iVehicle As Integer, ByVal iWheel As Integer, ByVal sngTorque As Single, ByVal sngMaxOmega As Single)
            dVehicles(iVehicle).dTorque(iWheel) = sngTorque
            If sngTorque <> 0 Then Body(iVehicle).bFrozen = False
        End Sub
        Public Sub VehicleReset(ByVal iVehicle As Integer)
        End Sub
        Public Sub EnableDebugInfo(ByVal iBody As Integer, ByVal bEnable As Boolean)
        End Sub
        Public Sub RenderDebugInfo(ByVal bEnable As Boolean)
        End Sub
    End Class
#End Region

End Namespace
