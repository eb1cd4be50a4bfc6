Imports System.Data.SqlClient
Imports System.Web.UI.WebControls



''' <summary>
''' Shared reads and one update on INT_GRAVADOR, keyed either by occurrence ID or by
''' NomeArquivoGravacao, all through Acesso_Dados commands.
''' </summary>
Public Class cl_gravador

    Private Shared Sub adiciona_parametro(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, "")
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Same columns as busca_ocorrencia_gravacao, but SBV &lt;&gt; '' leaves out rows whose SBV is
    ''' empty or NULL.
    ''' </summary>
    Public Shared Function busca_info_ocorrencia(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT NomeArquivoGravacao, SBV FROM INT_GRAVADOR WHERE ocorrenciaID=@ocorrenciaID AND SBV <>''"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Writes str_status into SBV_Gerado on every row with that file name. A name that matches no
    ''' row changes nothing.
    ''' </summary>
    Public Shared Sub atualiza_status_gravacao(ByVal str_nome_arquivo_gravacao As String, ByVal str_status As String)
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "UPDATE INT_GRAVADOR SET SBV_Gerado = @status WHERE NomeArquivoGravacao = @nomeArquivo"
        adiciona_parametro(cmd, "@status", str_status)
        adiciona_parametro(cmd, "@nomeArquivo", str_nome_arquivo_gravacao)
        Acesso_Dados.ExecuteNoneQuery(cmd)
    End Sub

    Public Shared Function busca_ocorrencia_gravacao(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT NomeArquivoGravacao, SBV FROM INT_GRAVADOR WHERE ocorrenciaID=@ocorrenciaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' isnull turns a NULL SBV into '0', while an empty SBV stays ''. The result has one row per
    ''' recording of the occurrence, or none.
    ''' </summary>
    Public Shared Function verifica_existe_SBV(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT isnull(SBV,'0') as SBV FROM INT_GRAVADOR WHERE ocorrenciaID=@ocorrenciaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Returns the MP3 column of the row or rows with that file name.
    ''' </summary>
    Public Shared Function busca_gravacao(ByVal str_nome_arquivo_gravacao As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT MP3 FROM INT_GRAVADOR WHERE NomeArquivoGravacao =@nomeArquivo"
        adiciona_parametro(cmd, "@nomeArquivo", str_nome_arquivo_gravacao)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

End Class
