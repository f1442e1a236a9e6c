' Stand-in for the Windows Media Player ActiveX control, which can't be had here. Nothing is
' decoded: the player keeps its URL, position and play state, and a medium's length is a fixed
' placeholder.
Namespace WMPLib

    Public Enum WMPPlayState
        wmppsUndefined = 0
        wmppsStopped = 1
        wmppsPaused = 2
        wmppsPlaying = 3
    End Enum

    Public Class WMPMedia
        Public ReadOnly duration As Double = 60
    End Class

    Public Class WMPControls
        Friend playState As WMPPlayState = WMPPlayState.wmppsUndefined
        Public currentPosition As Double

        Public Sub play()
            playState = WMPPlayState.wmppsPlaying
        End Sub

        Public Sub pause()
            playState = WMPPlayState.wmppsPaused
        End Sub

        Public Sub [stop]()
            playState = WMPPlayState.wmppsStopped
        End Sub
    End Class

End Namespace

Namespace AxWMPLib

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private mURL As String = String.Empty

        Public stretchToFit As Boolean
        Public ReadOnly Ctlcontrols As New WMPLib.WMPControls
        Public currentMedia As WMPLib.WMPMedia

        ''' <summary>Setting a URL opens it and starts playing, as the control does by default.</summary>
        Public Property URL() As String
            Get
                Return mURL
            End Get
            Set(ByVal value As String)
                mURL = value
                currentMedia = New WMPLib.WMPMedia
                Ctlcontrols.play()
            End Set
        End Property

        Public ReadOnly Property playState() As WMPLib.WMPPlayState
            Get
                Return Ctlcontrols.playState
            End Get
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
