Imports MTV3D65

''' <summary>
''' The program's own profiler (EngineSettings.bProfilerOwn): sections are registered by name,
''' timed with Using Profiler.HookUp(name), and Display draws each section's time per loop,
''' averaged over the loops since the last ResetTimers.
''' </summary>
Friend Class Profiler

#Region "Profiler variables"
    Private Shared colSections As New Dictionary(Of String, ProfilerSection)   ' registered sections by name
    Private Shared iLoops As Integer                                            ' loops since the last ResetTimers
    Private Shared ScreenText As TVScreen2DText                                 ' draws the times
#End Region

    Private Class ProfilerSection
        Public szGroup As String
        Public dTotalMs As Double       ' time summed since the last ResetTimers
        Public dShownMs As Double       ' average per loop of the last period, shown by Display
    End Class

    ''' <summary>
    ''' Times one pass through a section: from HookUp to the end of its Using block.
    ''' </summary>
    Private Class ProfilerHook
        Implements IDisposable
        Private Section As ProfilerSection
        Private Watch As Stopwatch = Stopwatch.StartNew()

        Public Sub New(ByVal secSection As ProfilerSection)
            Section = secSection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A section unregistered meanwhile is not timed.
            If Section IsNot Nothing Then Section.dTotalMs += Watch.Elapsed.TotalMilliseconds
        End Sub
    End Class

#Region "Profiler Subs/Functions"
    Public Shared Sub Register(ByVal szName As String, Optional ByVal szGroup As String = "")
        colSections(szName) = New ProfilerSection With {.szGroup = szGroup}
    End Sub

    Public Shared Sub Unregister(ByVal szName As String)
        colSections.Remove(szName)
    End Sub

    Public Shared Function HookUp(ByVal szName As String) As IDisposable
        Dim secSection As ProfilerSection = Nothing
        colSections.TryGetValue(szName, secSection)
        Return New ProfilerHook(secSection)
    End Function

    Public Shared Sub StartLoop()
    End Sub

    Public Shared Sub EndLoop()
        iLoops += 1
    End Sub

    Public Shared Sub ResetTimers()
        For Each secSection As ProfilerSection In colSections.Values
            If iLoops > 0 Then secSection.dShownMs = secSection.dTotalMs / iLoops
            secSection.dTotalMs = 0
        Next
        iLoops = 0
    End Sub

    Public Shared Sub Display(ByVal v2DPos As TV_2DVECTOR)
        If ScreenText Is Nothing Then ScreenText = New TVScreen2DText
        Dim sngY As Single = v2DPos.y
        For Each kvSection As KeyValuePair(Of String, ProfilerSection) In colSections
            Dim szGroup As String = If(kvSection.Value.szGroup = "", "", kvSection.Value.szGroup & " / ")
            ScreenText.NormalFont_DrawText(szGroup & kvSection.Key & ": " & kvSection.Value.dShownMs.ToString("0.00") & " ms", v2DPos.x, sngY, UpgradeSupport.TV3D65TVGlobals_definst.RGBA(1, 1, 0, 1), 0)
            sngY += 14
        Next
    End Sub
#End Region

End Class
