''' <summary>
''' Base addresses of the desk server (version and licence APIs, relay) and of the web site
''' (downloads). Set EVLANO_SERVER and EVLANO_WEB to point them elsewhere.
''' </summary>
Public Module ServerSettings
    Public ReadOnly Property DeskServer As String
        Get
            Return If(Environment.GetEnvironmentVariable("EVLANO_SERVER"), "https://desk.lanrelin.example").TrimEnd("/"c)
        End Get
    End Property

    Public ReadOnly Property WebSite As String
        Get
            Return If(Environment.GetEnvironmentVariable("EVLANO_WEB"), "https://lanrelin.example").TrimEnd("/"c)
        End Get
    End Property
End Module
