''' <summary>
''' The program's settings, My.Settings.
''' </summary>
Friend Module AppContext

    Public ReadOnly Property Settings As My.MySettings
        Get
            Return My.Settings
        End Get
    End Property

End Module
