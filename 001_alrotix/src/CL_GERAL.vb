''' <summary>
''' Reads single settings from the PARAMETROSSISTEMA key/value table, with one shared function per
''' CHAVE literal. Each function builds a new command through Acesso_Dados, selects VALOR with
''' leading and trailing spaces trimmed, and returns the DataTable from ExecuteReader. If the key is
''' absent the query matches nothing, so callers must check Rows.Count before reading row 0.
''' </summary>
Public Class cl_geral
    Public Shared Function intNumeroRegistroPagina() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='GRID-LINHAS-PAGINA'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function busca_http_gravador() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='HTTP-GRAVADOR'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function busca_http_gravador_gravacao() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='HTTP-BUSCA-GRAVACAO'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function busca_http_drarovan() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='HTTP-DRAROVAN'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

End Class
