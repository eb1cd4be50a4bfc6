''' <summary>
''' Exposes the connection string and provider name of the "SQLConnectionString" configuration entry
''' as read-only shared values, read once when the class is first used.
''' </summary>
Public Class conf_Conexao
    ' String de conexão default
    Private Shared m_dbConnectionString As String = _
      System.Configuration.ConfigurationManager.ConnectionStrings( _
         "SQLConnectionString").ConnectionString
    ' Provedor default
    Private Shared m_dbProviderName As String = _
      System.Configuration.ConfigurationManager.ConnectionStrings( _
         "SQLConnectionString").ProviderName

    ''' <summary>
    ''' Private, so code outside the class cannot create instances and only the shared members are
    ''' used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property DbConnectionString() As String
        Get
            DbConnectionString = m_dbConnectionString
        End Get
    End Property

    Public Shared ReadOnly Property DbProviderName() As String
        Get
            DbProviderName = m_dbProviderName
        End Get
    End Property
End Class
