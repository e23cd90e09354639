Namespace My.Resources
    ''' <summary>
    ''' The program's resources (Resources.resx): HtmlTemplate, the page that wkhtmltopdf renders, and
    ''' StampBody, the text stamp laid out inside it.
    ''' </summary>
    Friend Module Resources
        Private m_resourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If m_resourceManager Is Nothing Then
                    m_resourceManager = New Global.System.Resources.ResourceManager("FennoTix.Resources", GetType(Resources).Assembly)
                End If
                Return m_resourceManager
            End Get
        End Property

        Friend ReadOnly Property HtmlTemplate As String
            Get
                Return ResourceManager.GetString("HtmlTemplate")
            End Get
        End Property

        Friend ReadOnly Property StampBody As String
            Get
                Return ResourceManager.GetString("StampBody")
            End Get
        End Property
    End Module
End Namespace
