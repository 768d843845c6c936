Public NotInheritable Class AppPaths

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shared home directory. WELVOVIO_HOME wins if set (dev override); otherwise
    ''' C:\ProgramData\WelvoVio as the config + log location.
    ''' </summary>
    Public Shared ReadOnly Property HomeDirectory As String
        Get
            Dim envOverride = Environment.GetEnvironmentVariable("WELVOVIO_HOME")
            ' A blank or whitespace-only WELVOVIO_HOME is ignored, so the common application data
            ' folder is used instead.
            If Not String.IsNullOrWhiteSpace(envOverride) Then Return envOverride
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WelvoVio")
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read, so config and log paths follow the current variable value.
    ''' </summary>
    Public Shared ReadOnly Property ConfigFile As String
        Get
            Return IO.Path.Combine(HomeDirectory, "config.json")
        End Get
    End Property

    Public Shared ReadOnly Property LogDirectory As String
        Get
            Return IO.Path.Combine(HomeDirectory, "logs")
        End Get
    End Property

End Class
