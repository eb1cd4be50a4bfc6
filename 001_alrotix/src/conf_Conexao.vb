' Reads the provider name and connection string of the SQLConnectionString entry once, on first
' use, for Acesso_Dados.CreateCommand. The private constructor prevents instances.
Imports Microsoft.VisualBasic
Imports System.Configuration

Public Class conf_Conexao
    'Instance de configuração
    Private Shared ReadOnly m_dbConnectionString As String = ConfigurationManager.ConnectionStrings("SQLConnectionString").ConnectionString
    Private Shared ReadOnly m_dbProviderName As String = ConfigurationManager.ConnectionStrings("SQLConnectionString").ProviderName

    Public Shared ReadOnly Property DbConnectionString() As String
        Get
            Return m_dbConnectionString
        End Get
    End Property
    Public Shared ReadOnly Property DbProviderName() As String
        Get
            Return m_dbProviderName
        End Get
    End Property
    'Nunca é invocado
    Private Sub New()
    End Sub
End Class
