' Reads the provider name and connection string of the SQLConnectionString_crsamu entry once, on
' first use, for acesso_dados_crsamu.CreateCommand. The private constructor prevents instances.
Imports Microsoft.VisualBasic
Imports System.Configuration

Public Class conf_conexao_crsamu

    ''' <summary>
    ''' If the entry is missing from configuration, this initializer throws and the whole class
    ''' becomes unusable.
    ''' </summary>
    Private Shared ReadOnly crsamu_dbConnectionString As String = ConfigurationManager.ConnectionStrings("SQLConnectionString_crsamu").ConnectionString
    Private Shared ReadOnly crsamu_dbProviderName As String = ConfigurationManager.ConnectionStrings("SQLConnectionString_crsamu").ProviderName

    Public Shared ReadOnly Property DbConnectionString() As String
        Get
            Return crsamu_dbConnectionString
        End Get
    End Property
    Public Shared ReadOnly Property DbProviderName() As String
        Get
            Return crsamu_dbProviderName
        End Get
    End Property
    'Nunca é invocado
    Private Sub New()
    End Sub
End Class
