' Stand-in for the QuickTime ActiveX control, which can't be had here. Nothing is decoded: the
' movie keeps what the calls set, and its length and natural size are fixed placeholders. A URL
' that is not absolute opens no movie.
Namespace QTOControlLib

    Public Enum QTSizingModeEnum
        qtControlFitsMovie = 0
        qtMovieFitsControl = 1
    End Enum

    Public Class QTRect
        Public right As Single = 1280
        Public bottom As Single = 720
    End Class

    Public Class QTMovie
        Public Time As Integer
        Public ReadOnly TimeScale As Integer = 600
        Public ReadOnly Duration As Integer = 36000
        Public Property Rate As Single
        Public AudioVolume As Single = 1
        Public ReadOnly NaturalRect As New QTRect

        Public Sub Play()
            Rate = 1
        End Sub

        Public Sub Pause()
            Rate = 0
        End Sub

        Public Sub [Stop]()
            Rate = 0
        End Sub
    End Class

End Namespace

Namespace AxQTOControlLib

    Public Class AxQTControl
        Inherits Control

        Private mURL As String = String.Empty
        Private mMovie As QTOControlLib.QTMovie

        Public Sizing As QTOControlLib.QTSizingModeEnum

        ''' <summary>An absolute URL opens a movie at once; any other closes it.</summary>
        Public Property URL() As String
            Get
                Return mURL
            End Get
            Set(ByVal value As String)
                mURL = value
                If Not Uri.IsWellFormedUriString(value, UriKind.Absolute) Then
                    mMovie = Nothing
                Else
                    mMovie = New QTOControlLib.QTMovie
                End If
            End Set
        End Property

        Public ReadOnly Property Movie() As QTOControlLib.QTMovie
            Get
                Return mMovie
            End Get
        End Property
    End Class

End Namespace
