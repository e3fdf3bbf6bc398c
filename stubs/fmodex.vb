' A plain stand-in for the sound library's VB wrapper (fmodex): a sound device that plays nothing aloud.
' Calls give FMOD_OK (an unknown sound or channel handle gives an error); handles are distinct; sounds keep
' their mode, distances and defaults; channels keep their sound, paused state and 3D attributes. A looping
' sound plays until it is paused; a one-shot sound has no length here, so it has ended at once.
Imports System.Collections.Generic

Public Module fmodex

#Region "Types"
    Public Enum FMOD_RESULT
        FMOD_OK = 0
        FMOD_ERR_INVALID_HANDLE = 1
    End Enum

    <Flags()> Public Enum FMOD_MODE As UInteger
        FMOD_LOOP_OFF = &H1UI
        FMOD_LOOP_NORMAL = &H2UI
        FMOD_2D = &H4UI
        FMOD_3D = &H8UI
        FMOD_HARDWARE = &H10UI
        FMOD_3D_LOGROLLOFF = &H20UI
    End Enum

    Public Enum FMOD_INITFLAGS
        FMOD_INIT_NORMAL = 0
    End Enum

    Public Enum FMOD_CHANNELINDEX
        FMOD_CHANNEL_FREE = -1
    End Enum

    Public Structure FMOD_VECTOR
        Public x, y, z As Single
    End Structure

    Private Class SoundType
        Public eMode As FMOD_MODE
        Public sngMinDist As Single = 1, sngMaxDist As Single = 10000
        ''' <summary>
        ''' Every sound starts at 44100 Hz here, whereas FMOD takes the default frequency from the
        ''' file.
        ''' </summary>
        Public sngFrequency As Single = 44100, sngVolume As Single = 1, sngPan As Single = 0
        Public iPriority As Integer = 128
    End Class

    Private Class ChannelType
        Public iSound As Integer
        Public bPaused As Boolean
        Public vPos, vVel As FMOD_VECTOR
    End Class

    Private iLastHandle As Integer
    Private colSounds As New Dictionary(Of Integer, SoundType)
    Private colChannels As New Dictionary(Of Integer, ChannelType)

    Private Function NewHandle() As Integer
        iLastHandle += 1
        Return iLastHandle
    End Function
#End Region

#Region "System"
    Public Function FMOD_System_Create(ByRef iSystem As Integer) As FMOD_RESULT
        iSystem = NewHandle()
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>
    ''' The stub ignores every argument and succeeds; the same holds for Set3DSettings,
    ''' ChannelGroup_SetVolume, Set3DListenerAttributes and Update below. FMOD itself applies these
    ''' settings and can fail on bad arguments.
    ''' </summary>
    Public Function FMOD_System_Init(ByVal iSystem As Integer, ByVal iMaxChannels As Integer, ByVal eFlags As FMOD_INITFLAGS, ByVal iExtraDriverData As Integer) As FMOD_RESULT
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Set3DSettings(ByVal iSystem As Integer, ByVal sngDopplerScale As Single, ByVal sngDistanceFactor As Single, ByVal sngRolloffScale As Single) As FMOD_RESULT
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_GetMasterChannelGroup(ByVal iSystem As Integer, ByRef iGroup As Integer) As FMOD_RESULT
        iGroup = NewHandle()
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_ChannelGroup_SetVolume(ByVal iGroup As Integer, ByVal sngVolume As Single) As FMOD_RESULT
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Set3DListenerAttributes(ByVal iSystem As Integer, ByVal iListener As Integer, ByRef vPos As FMOD_VECTOR, ByRef vVel As FMOD_VECTOR, ByRef vForward As FMOD_VECTOR, ByRef vUp As FMOD_VECTOR) As FMOD_RESULT
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Update(ByVal iSystem As Integer) As FMOD_RESULT
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Close(ByVal iSystem As Integer) As FMOD_RESULT
        colChannels.Clear()
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_Release(ByVal iSystem As Integer) As FMOD_RESULT
        colSounds.Clear()
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_System_CreateSound(ByVal iSystem As Integer, ByVal szFile As String, ByVal eMode As FMOD_MODE, ByRef iSound As Integer) As FMOD_RESULT
        ' The stub never opens szFile, so a missing or unreadable file still gives FMOD_OK and a
        ' new sound, where FMOD returns an error and no sound.
        iSound = NewHandle()
        colSounds(iSound) = New SoundType With {.eMode = eMode}
        Return FMOD_RESULT.FMOD_OK
    End Function

    ''' <summary>Gives a new channel for the sound; it starts paused or not as asked.</summary>
    Public Function FMOD_System_PlaySound(ByVal iSystem As Integer, ByVal eChannelId As FMOD_CHANNELINDEX, ByVal iSound As Integer, ByVal iPaused As Integer, ByRef iChannel As Integer) As FMOD_RESULT
        ' The stub ignores eChannelId and the incoming iChannel, so each call makes a fresh
        ' channel, even where FMOD would reuse the channel passed in.
        iChannel = NewHandle()
        colChannels(iChannel) = New ChannelType With {.iSound = iSound, .bPaused = (iPaused <> 0)}
        Return FMOD_RESULT.FMOD_OK
    End Function
#End Region

#Region "Sound"
    Public Function FMOD_Sound_Release(ByVal iSound As Integer) As FMOD_RESULT
        If colSounds.Remove(iSound) = False Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Sound_SetMode(ByVal iSound As Integer, ByVal eMode As FMOD_MODE) As FMOD_RESULT
        colSounds(iSound).eMode = eMode
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Sound_Get3DMinMaxDistance(ByVal iSound As Integer, ByRef sngMin As Single, ByRef sngMax As Single) As FMOD_RESULT
        sngMin = colSounds(iSound).sngMinDist
        sngMax = colSounds(iSound).sngMaxDist
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Sound_Set3DMinMaxDistance(ByVal iSound As Integer, ByVal sngMin As Single, ByVal sngMax As Single) As FMOD_RESULT
        colSounds(iSound).sngMinDist = sngMin
        colSounds(iSound).sngMaxDist = sngMax
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Sound_GetDefaults(ByVal iSound As Integer, ByRef sngFrequency As Single, ByRef sngVolume As Single, ByRef sngPan As Single, ByRef iPriority As Integer) As FMOD_RESULT
        With colSounds(iSound)
            sngFrequency = .sngFrequency : sngVolume = .sngVolume : sngPan = .sngPan : iPriority = .iPriority
        End With
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Sound_SetDefaults(ByVal iSound As Integer, ByVal sngFrequency As Single, ByVal sngVolume As Single, ByVal sngPan As Single, ByVal iPriority As Integer) As FMOD_RESULT
        With colSounds(iSound)
            .sngFrequency = sngFrequency : .sngVolume = sngVolume : .sngPan = sngPan : .iPriority = iPriority
        End With
        Return FMOD_RESULT.FMOD_OK
    End Function
#End Region

#Region "Channel"
    ''' <summary>1 while the channel's sound loops and the channel is not paused; a one-shot has already ended.</summary>
    Public Function FMOD_Channel_IsPlaying(ByVal iChannel As Integer, ByRef iPlaying As Integer) As FMOD_RESULT
        Dim chCurrent As ChannelType = Nothing
        Dim sndCurrent As SoundType = Nothing
        iPlaying = 0
        If colChannels.TryGetValue(iChannel, chCurrent) = False Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        If colSounds.TryGetValue(chCurrent.iSound, sndCurrent) AndAlso chCurrent.bPaused = False AndAlso (sndCurrent.eMode And FMOD_MODE.FMOD_LOOP_NORMAL) <> 0 Then iPlaying = 1
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Channel_SetPaused(ByVal iChannel As Integer, ByVal iPaused As Integer) As FMOD_RESULT
        Dim chCurrent As ChannelType = Nothing
        If colChannels.TryGetValue(iChannel, chCurrent) = False Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        chCurrent.bPaused = (iPaused <> 0)
        Return FMOD_RESULT.FMOD_OK
    End Function

    Public Function FMOD_Channel_Set3DAttributes(ByVal iChannel As Integer, ByRef vPos As FMOD_VECTOR, ByRef vVel As FMOD_VECTOR) As FMOD_RESULT
        Dim chCurrent As ChannelType = Nothing
        If colChannels.TryGetValue(iChannel, chCurrent) = False Then Return FMOD_RESULT.FMOD_ERR_INVALID_HANDLE
        chCurrent.vPos = vPos
        chCurrent.vVel = vVel
        Return FMOD_RESULT.FMOD_OK
    End Function
#End Region

End Module
