' Stand-in for the Windows Media Player ActiveX control (AxWMPLib): a plain black Control whose play state follows the clock.
Imports WMPLib

Namespace AxWMPLib

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize, IWMPControls, IWMPSettings

        Public Property uiMode As String = "full"
        Public Property stretchToFit As Boolean
        Public Property enableContextMenu As Boolean = True
        Private errorDialogs As Boolean = True
        Private _url As String = ""
        Private state As WMPPlayState = WMPPlayState.wmppsUndefined
        Private length As Double, basePos As Double, rate As Double, since As Date = Now

        Public Sub New()
            BackColor = Color.Black
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property settings As IWMPSettings
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Ctlcontrols As IWMPControls
            Get
                Return Me
            End Get
        End Property

        ' Setting the URL opens the file and starts it (autoStart), from the beginning.
        Public Property URL As String
            Get
                Return _url
            End Get
            Set(value As String)
                _url = If(value, "")
                length = MediaFile.Seconds(_url)
                SetState(If(_url = "", WMPPlayState.wmppsUndefined, WMPPlayState.wmppsPlaying), 0)
            End Set
        End Property

        ' Playing ends by the clock when the file's length is known; then the player reports Stopped.
        Public ReadOnly Property playState As WMPPlayState
            Get
                If rate > 0 AndAlso length > 0 AndAlso Position() >= length Then SetState(WMPPlayState.wmppsStopped, 0)
                Return state
            End Get
        End Property

        Private Function Position() As Double
            Return Math.Max(0, basePos + rate * (Now - since).TotalSeconds)
        End Function

        Private Sub SetState(newState As WMPPlayState, Optional pos As Double = -1)
            basePos = If(pos >= 0, pos, Position())
            since = Now
            state = newState
            Select Case newState
                Case WMPPlayState.wmppsPlaying : rate = 1
                Case WMPPlayState.wmppsScanForward : rate = 5
                Case WMPPlayState.wmppsScanReverse : rate = -5
                Case Else : rate = 0
            End Select
        End Sub

        Private Property currentPosition As Double Implements IWMPControls.currentPosition
            Get
                Return Position()
            End Get
            Set(value As Double)
                basePos = Math.Max(0, value)
                since = Now
            End Set
        End Property

        Private Sub play() Implements IWMPControls.play
            If _url <> "" Then SetState(WMPPlayState.wmppsPlaying)
        End Sub

        Private Sub pause() Implements IWMPControls.pause
            If _url <> "" Then SetState(WMPPlayState.wmppsPaused)
        End Sub

        Private Sub [stop]() Implements IWMPControls.stop
            SetState(WMPPlayState.wmppsStopped, 0)
        End Sub

        Private Sub fastForward() Implements IWMPControls.fastForward
            If _url <> "" Then SetState(WMPPlayState.wmppsScanForward)
        End Sub

        Private Sub fastReverse() Implements IWMPControls.fastReverse
            If _url <> "" Then SetState(WMPPlayState.wmppsScanReverse)
        End Sub

        Private Property enableErrorDialogs As Boolean Implements IWMPSettings.enableErrorDialogs
            Get
                Return errorDialogs
            End Get
            Set(value As Boolean)
                errorDialogs = value
            End Set
        End Property
    End Class

End Namespace
