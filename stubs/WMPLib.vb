' Stand-in for Windows Media Player's COM library (WMPLib), which can't be had here. Nothing is heard:
' play and stop each write one line with the URL to standard output.
Namespace WMPLib
    Public Class WindowsMediaPlayer
        Private url_value As String
        Public ReadOnly settings As New IWMPSettings
        Public ReadOnly controls As IWMPControls
        Public Sub New()
            controls = New IWMPControls(Me)
        End Sub
        Public Property URL As String
            Get
                Return url_value
            End Get
            Set(value As String)
                url_value = value
                If settings.autoStart Then controls.play()
            End Set
        End Property
    End Class

    Public Class IWMPSettings
        Public autoStart As Boolean = True
        Friend looping As Boolean
        Public Sub setMode(mode As String, value As Boolean)
            If mode = "Loop" Then looping = value
        End Sub
    End Class

    Public Class IWMPControls
        Private player As WindowsMediaPlayer
        Friend Sub New(player As WindowsMediaPlayer)
            Me.player = player
        End Sub
        Public Sub play()
            Console.WriteLine("play " & player.URL & If(player.settings.looping, " (loop)", ""))
        End Sub
        Public Sub [stop]()
            Console.WriteLine("stop " & player.URL)
        End Sub
    End Class
End Namespace
