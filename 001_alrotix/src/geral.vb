''' <summary>
''' Reads system settings and small lookups, each method building one command through Acesso_Dados
''' and returning the result table unchanged. Settings come from ParametrosSistema by key. Some keys
''' are fixed in the SQL, while carrega_chave takes any key as a bound parameter and trims the
''' value. Other methods read an operator's recent log times, an occurrence's INT_FB id and the
''' active notices of one type.
''' </summary>
Public Class geral

    ''' <summary>
    ''' Nothing becomes an empty string, so a missing key or id is looked up as ''.
    ''' </summary>
    Private Shared Sub AdicionaParametro(objcmd As System.Data.Common.DbCommand, nome As String, valor As String)
        Dim objparam As System.Data.Common.DbParameter = objcmd.CreateParameter()
        objparam.ParameterName = nome
        objparam.Value = If(valor, "")
        objcmd.Parameters.Add(objparam)
    End Sub

    ''' <summary>
    ''' Returns the Valor row for the fixed version key, or an empty table when the key is absent.
    ''' </summary>
    Public Shared Function geral_versao() As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT Valor From ParametrosSistema (nolock) Where chave = 'VERSAO-SISTEMA'"

        Dim objdsMod As DataTable
        objdsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objdsMod

    End Function

    ''' <summary>
    ''' Returns up to two rows, newest first. Each row uses LogIniDT, or LogSaiDT when LogIniDT is
    ''' NULL. When present, the second row is the access before the latest one.
    ''' </summary>
    Public Shared Function geral_ultimo_acesso(str_OperadorID As String) As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "  SELECT top 2 ISNULL(LogIniDT,LogSaiDT) as dt_ultimoacesso" & _
                             " from OperadoresLogs where OperadorID=@operadorId" & _
                             "  order by ISNULL(LogIniDT,LogSaiDT) desc"
        AdicionaParametro(objcmd, "@operadorId", str_OperadorID)

        Dim objDsMod As DataTable
        objDsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objDsMod

    End Function

    ''' <summary>
    ''' Trims both sides of the stored value. An unknown key yields zero rows, and a repeated key
    ''' yields one row per entry.
    ''' </summary>
    Public Shared Function carrega_chave(str_chave As String) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "  SELECT RTRIM(LTRIM(valor)) as valor " & _
                             " from ParametrosSistema  (nolock) where chave=@chave"
        AdicionaParametro(objcmd, "@chave", str_chave)

        Dim objDsMod As DataTable
        objDsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objDsMod

    End Function

    ''' <summary>
    ''' This and the next two readers differ only in the fixed key suffix, and each returns the
    ''' trimmed value.
    ''' </summary>
    Public Shared Function busca_http_drarovan_adm() As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='HTTP-DRAROVAN-ADM'"

        Dim objdsMod As DataTable
        objdsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objdsMod

    End Function

    Public Shared Function busca_http_drarovan_rel() As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='HTTP-DRAROVAN-REL'"

        Dim objdsMod As DataTable
        objdsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objdsMod

    End Function
    Public Shared Function busca_http_drarovan_mnt() As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT RTRIM(LTRIM(VALOR)) AS VALOR FROM PARAMETROSSISTEMA WHERE CHAVE='HTTP-DRAROVAN-MNT'"

        Dim objdsMod As DataTable
        objdsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objdsMod

    End Function


    ''' <summary>
    ''' Returns every fbID recorded in INT_FB for the occurrence, or an empty table when none
    ''' exists.
    ''' </summary>
    Public Shared Function geral_busca_fbid(strOcorrenciaID As String) As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = " Select fbID from INT_FB (nolock) where ocorrenciaID = @ocorrenciaId"
        AdicionaParametro(objcmd, "@ocorrenciaId", strOcorrenciaID)

        Dim objdsMod As DataTable
        objdsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objdsMod

    End Function

    ''' <summary>
    ''' RegAtivo=1 limits the result to active notices of the given type, and all columns are
    ''' returned.
    ''' </summary>
    Public Shared Function carrega_noticia(strNoticiaTP As String) As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = " Select * from NOTICIA (nolock) where NoticiaTP = @noticiaTP and RegAtivo=1"
        AdicionaParametro(objcmd, "@noticiaTP", strNoticiaTP)

        Dim objdsMod As DataTable
        objdsMod = Acesso_Dados.ExecuteReader(objcmd)
        Return objdsMod

    End Function

End Class
