' A plain stand-in for the video player (Microsoft.DirectX.AudioVideoPlayback): it shows nothing. A video has
' no length here (Duration 0), so it has ended at the first check.
Namespace Microsoft.DirectX.AudioVideoPlayback

    Public Class Audio
        Public Property Volume As Integer
    End Class

    Public Class Video
        Public Property Owner As System.Windows.Forms.Control
        Public ReadOnly Property Audio As New Audio
        Public ReadOnly Property Disposed As Boolean
        ''' <summary>Seconds played and seconds in all; nothing plays, so both stay 0.</summary>
        Public ReadOnly Property CurrentPosition As Double
        Public ReadOnly Property Duration As Double

        Public Sub New(ByVal szFile As String)
        End Sub

        ''' <summary>Nothing is shown over the owner, so the cursor stays as it is.</summary>
        Public Sub HideCursor()
        End Sub

        Public Sub Play()
        End Sub

        Public Sub [Stop]()
        End Sub

        Public Sub Dispose()
            _Disposed = True
        End Sub
    End Class

End Namespace
