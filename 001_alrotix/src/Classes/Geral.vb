' Two read-only lookups: the system version stored in ParametrosSistema, and an operator's most
' recent access times from OperadoresLogs.
Namespace Classes
Public Class Geral
    Public Shared Function geral_versao() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT Valor From ParametrosSistema (nolock) Where chave = 'VERSAO-SISTEMA'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Returns at most two timestamps, newest first, using LogIniDT and falling back to LogSaiDT
    ''' when it is null. A null id is bound as an empty string.
    ''' </summary>
    Public Shared Function geral_ultimo_acesso(ByVal str_OperadorID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "  SELECT top 2 ISNULL(LogIniDT,LogSaiDT) as dt_ultimoacesso from OperadoresLogs where OperadorID=@operadorID  order by ISNULL(LogIniDT,LogSaiDT) desc"
        Dim prm = cmd.CreateParameter
        prm.ParameterName = "@operadorID"
        prm.Value = If(str_OperadorID, String.Empty)
        cmd.Parameters.Add(prm)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

End Class
End Namespace
