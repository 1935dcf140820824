''' <summary>
''' Asks the server for its licences and active licences.
''' </summary>
Friend Class CLicenseStatusRequest
    Private m_strGUID As String = ""

    Public Property GUID() As String
        Get
            Return m_strGUID
        End Get
        Set(ByVal Value As String)
            m_strGUID = Value
        End Set
    End Property

End Class
