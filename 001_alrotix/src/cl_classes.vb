Imports System.Web
Imports System.Data.oledb
Imports System.Web.HttpContext
Imports fb

''' <summary>
''' Each Shared function builds one SQL command over Motivo joined to TIPO. It returns either a
''' DataTable from Acesso_Dados.ExecuteReader or the Int32 from Acesso_Dados.ExecuteNoneQuery. The
''' class has no fields, so calls share no state.
''' </summary>
Public Class cl_motivo_ocorrencia
    ''' <summary>
    ''' This is the inner query shared by the list and count methods, which append their own WHERE,
    ''' so the text must end after the join with no WHERE of its own. ROW_NUMBER is evaluated after
    ''' that appended WHERE, so Row runs 1..n over the filtered rows in MotivoDS order. A NULL
    ''' RegAtivo falls to the ELSE branch and shows as INATIVO.
    ''' </summary>
    Public Shared Function strSQL()
        ' RegAtivo is qualified with MOTIVO so the reference stays on Motivo once TIPO is joined.
        ' The inner join drops any motivo whose TipoID has no TIPO row, from the list and the
        ' count alike.
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY MotivoDS ASC) AS Row, MotivoID, MotivoDS, " &
               " CASE MOTIVO.RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , " &
               " TIPODS FROM Motivo (nolock)  " &
               "INNER JOIN TIPO (NOLOCK) ON TIPO.TIPOID=MOTIVO.TIPOID"
    End Function

    ''' <summary>
    ''' Returns one page. The outer query keeps rows whose Row is at least nlinha, and TOP caps them
    ''' at the VALOR of the first row from cl_geral.intNumeroRegistroPagina(), which must return at
    ''' least one row. Example: a page size of 10 with nlinha 21 yields rows 21 to 30, and nlinha 1
    ''' gives the first page.
    ''' </summary>
    Public Shared Function busca_motivo_ocorrencia(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        ' The filter is wrapped in % on both sides, so an empty filtro matches every non-NULL
        ' MotivoDS, and any % or _ in the filter acts as a wildcard. MotivoID 96 is excluded here
        ' and in intBuscaTotalRegistros, so the total and the pages agree.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " + strSQL.ToString + " WHERE MotivoDS LIKE '%' + @filtro + '%' AND MOTIVOID<>96) AS tb" &
                             " WHERE tb.row >= " & nlinha & " order by MotivoDS asc"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' Counts the rows behind the same WHERE as busca_motivo_ocorrencia and returns a one-row table
    ''' with column valor. Both WHERE clauses must stay identical, or the pager's total drifts from
    ''' the rows it shows.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " + strSQL.ToString + " WHERE MotivoDS LIKE '%' + @filtro + '%' AND MOTIVOID<>96) AS tb"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' x is appended without quotes, so it must be numeric text. An empty x leaves "MotivoID ="
    ''' with no value and the statement fails. The result is all Motivo columns, in one row or none.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT *  FROM  Motivo (nolock) WHERE MotivoID =" & x

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' ativacaoDT and inativacaoDT are spliced into the SQL as written, so the caller must pass a
    ''' complete SQL expression, such as a quoted date literal or NULL. The remaining values travel
    ''' as parameters.
    ''' </summary>
    Public Shared Function atualizaregistro(x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String, codtipo As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "UPDATE Motivo SET MotivoDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=" & ativacaoDT & ",InativacaoDT = " & inativacaoDT & ", TipoID = @codtipo  WHERE MotivoID =@x"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@x", x)
        ' @codtipo is built with the command's own CreateParameter instead of
        ' ro.AdicionaParametro. Its Value is codtipo exactly as received, with no DbType set.
        Dim objparam As Data.Common.DbParameter = objcmd.CreateParameter()
        objparam.ParameterName = "@codtipo" : objparam.Value = codtipo : objcmd.Parameters.Add(objparam)

        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function
    ''' <summary>
    ''' MotivoID is not supplied, so the table has to produce it. AtivacaoDT is the web server's
    ''' local Now written as a quoted literal. In .NET custom formats, / and : are the current
    ''' culture's separators, so the literal follows the thread culture.
    ''' </summary>
    Public Shared Function insereregistro(descricao As String, regativo As String, codtipo As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "INSERT INTO Motivo (MotivoDS, RegAtivo, AtivacaoDT, TipoID) VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', @codtipo)"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regativo", regativo)
        ro.AdicionaParametro(objcmd, "@codtipo", codtipo)
        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function

    ''' <summary>
    ''' Returns every TIPO row with no ORDER BY, so row order is whatever the server yields. Its
    ''' TipoID is the value that codtipo carries into atualizaregistro and insereregistro.
    ''' </summary>
    Public Shared Function selecionatipo() As Data.DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT *  FROM  Tipo"

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function


End Class

''' <summary>
''' Follows the same list, count, select, update and insert pattern over TBS_Municipios_IBGE. Here
''' the list and count are narrowed to one UF, and the key Cod_Municipio is quoted text that the
''' caller supplies on insert.
''' </summary>
Public Class cl_municipio
    ''' <summary>
    ''' The WHERE that callers append filters on UF, which is not in this select list. UF can
    ''' therefore narrow the rows but never appears in the page results.
    ''' </summary>
    Public Shared Function strSQL(ByVal strUF As String)
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY Municipio ASC) AS Row, Cod_Municipio, Municipio, " &
               " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , " &
               " AtivacaoDT, InativacaoDT FROM TBS_Municipios_IBGE (nolock)"
    End Function

    ''' <summary>
    ''' Paging works as in cl_motivo_ocorrencia, but rows of other UFs are filtered out before
    ''' ROW_NUMBER runs. As a result, nlinha counts only municipalities of the requested UF.
    ''' </summary>
    Public Shared Function busca_municipio(ByVal filtro As String, ByVal nlinha As Int32, ByVal strUF As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " + strSQL(strUF).ToString + " where UF = @uf and  Municipio LIKE '%' + @filtro + '%') AS tb" &
                             " WHERE tb.row >= " & nlinha & " order by Municipio asc"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        ro.AdicionaParametro(objcmd, "@uf", strUF)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function
    ''' <summary>
    ''' Returns the count for the same UF and filter in column valor. A strUF that no row carries
    ''' yields 0.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Int32, ByVal strUF As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " + strSQL(strUF).ToString + " where UF = @uf and  Municipio LIKE '%' + @filtro + '%') AS tb"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        ro.AdicionaParametro(objcmd, "@uf", strUF)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' Returns the first two characters of the MUNICIPIO-PADRAO value as column valor. The key
    ''' column is trimmed on both sides, so padded keys still match, and no match gives an empty
    ''' table. With no declared return type, the caller receives Object.
    ''' </summary>
    Public Shared Function busca_UF()

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "Select LEFT(valor,2) as valor from ParametrosSistema where Rtrim(Ltrim(chave))='MUNICIPIO-PADRAO'"
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' Unlike the other classes, x is wrapped in quotes here, so Cod_Municipio is compared as text
    ''' and an empty x matches only an empty code.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT *  FROM  TBS_Municipios_IBGE (nolock) WHERE Cod_Municipio ='" & x & "'"

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' The two date arguments follow the same raw-SQL rule as
    ''' cl_motivo_ocorrencia.atualizaregistro. UF is not part of the SET list, so a municipality
    ''' keeps the UF it was inserted with.
    ''' </summary>
    Public Shared Function atualizaregistro(x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "UPDATE TBS_Municipios_IBGE SET Municipio = @descricao,RegAtivo=@regAtivo, AtivacaoDT=" & ativacaoDT & ",InativacaoDT = " & inativacaoDT & "  WHERE Cod_Municipio =@x"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@x", x)

        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function

    ''' <summary>
    ''' Cod_Municipio comes from codigo_municipio, so a duplicate code is refused only if the table
    ''' enforces uniqueness. AtivacaoDT is the Now literal described for
    ''' cl_motivo_ocorrencia.insereregistro.
    ''' </summary>
    Public Shared Function insereregistro(descricao As String, regativo As String, codigo_municipio As String, ByVal strUF As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo, AtivacaoDT) VALUES (@codigo_municipio, @descricao, @strUF,@regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        ro.AdicionaParametro(objcmd, "@codigo_municipio", codigo_municipio)
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@strUF", strUF)
        ro.AdicionaParametro(objcmd, "@regativo", regativo)
        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function
End Class

''' <summary>
''' Handles NOTICIA rows with the same pattern. The list additionally returns RegSistema, and both
''' writes stamp DTHR with the database clock.
''' </summary>
Public Class cl_noticia
    Public Shared Function strSQL()
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY NOTICIADS ASC) AS Row, NOTICIACOD, NOTICIADS, " &
               " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , RegSistema," &
               " AtivacaoDT, InativacaoDT FROM NOTICIA (nolock) "
    End Function

    Public Shared Function busca_registro(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        ' Only NOTICIADS is searched and ordered. TITULODS and FONTEDS are neither listed nor
        ' searched, so text that appears only in a title finds nothing.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " + strSQL.ToString + " WHERE NOTICIADS LIKE '%' + @filtro + '%') AS tb" &
                             " WHERE tb.row >= " & nlinha & " order by NOTICIADS asc"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' This is the count counterpart of busca_registro, using the identical WHERE and returning one
    ''' row with valor.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " + strSQL.ToString + " WHERE NOTICIADS LIKE '%' + @filtro + '%') AS tb"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' x must be numeric text, because it is appended unquoted to the comparison with NOTICIACOD.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT *  FROM  NOTICIA (nolock) WHERE NOTICIACOD =" & x

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String, titulo As String, fonte As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        ' DTHR is reset to GETDATE() on every update, so it reflects the last write by the
        ' database server's clock. ativacaoDT and inativacaoDT still arrive as raw SQL text.
        objcmd.CommandText = "UPDATE NOTICIA SET NOTICIADS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=" & ativacaoDT & ",InativacaoDT = " & inativacaoDT & ", TITULODS = @titulo, FONTEDS=@fonte, DTHR = GETDATE()  WHERE NOTICIACOD =@x"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@titulo", titulo)
        ro.AdicionaParametro(objcmd, "@fonte", fonte)
        ro.AdicionaParametro(objcmd, "@x", x)

        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function
    Public Shared Function insereregistro(descricao As String, regativo As String, titulo As String, fonte As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        ' Two clocks are used here. AtivacaoDT is the web server's Now, while DTHR is GETDATE()
        ' from the database server, so the two differ whenever those clocks do. NOTICIATP is fixed
        ' at 0 for every row created here.
        objcmd.CommandText = "INSERT INTO NOTICIA (TITULODS, FONTEDS, NOTICIADS, RegAtivo, AtivacaoDT, DTHR, NOTICIATP) VALUES (@titulo, @fonte,@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', GETDATE(), 0)"
        ro.AdicionaParametro(objcmd, "@titulo", titulo)
        ro.AdicionaParametro(objcmd, "@fonte", fonte)
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regativo", regativo)
        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function

End Class

''' <summary>
''' Covers OperadoresDados with the usual list and count. It also provides perfil and
''' professional-type lookups, a nickname check, insert, update and a single-row read.
''' </summary>
Public Class cl_operador_sistema
    Public Shared Function strSQL()
        ' The join pairs ProfissionalTP.PROFISSIONALTP with OperadoresDados.ProfisionalTP, spelled
        ' as the insert and update also spell it. An operator without a matching ProfissionalTP
        ' row is absent from both the list and the count.
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY OperadorNM ASC) AS Row, OperadorID, OperadorNM, " &
               " CASE OperadoresDados.RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO, OperadorApelido,ProfissionalTP.PROFISSIONALTP  " &
               " FROM OperadoresDados (nolock)  " &
               "INNER JOIN ProfissionalTP (NOLOCK) ON ProfissionalTP.PROFISSIONALTP = OperadoresDados.ProfisionalTP "

    End Function

    Public Shared Function busca_operador(ByVal filtro As String, ByVal nlinha As Int32) As DataTable
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()
        ' OperadorIDs 91, 93, 94, 98 and 99 are left out here and in intBuscaTotalRegistros, so
        ' any change to this list must be made in both places.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " + strSQL.ToString + " WHERE OperadorNM LIKE '%' + @filtro + '%' AND OPERADORID NOT IN(91,93,94,98,99)) AS tb" &
                             " WHERE tb.row >= " & nlinha & " order by OperadorNM asc"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " + strSQL.ToString + " WHERE OperadorNM LIKE '%' + @filtro + '%' AND OPERADORID NOT IN(91,93,94,98,99)) AS tb"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function ro_Cadastro_Lista_Perfil() As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT * From CA_Perfil order by PerfilNM"

        Return (Acesso_Dados.ExecuteReader(objcmd))
    End Function

    Public Shared Function ro_Cadastro_Lista_Tipo_Profissional() As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        ' Keeps only types with regativo '1' whose ProfissionalExibe is O or D. Here RegAtivo is
        ' compared as text, whereas the CASE expressions compare it with the number 1.
        objcmd.CommandText = "SELECT ProfissionalDS,ProfissionalTP From ProfissionalTP where regativo='1' AND (ProfissionalExibe='O' or ProfissionalExibe='D') order by ProfissionalDS"

        Return (Acesso_Dados.ExecuteReader(objcmd))
    End Function

    ''' <summary>
    ''' Every listed column is overwritten, so the caller must pass the current values for anything
    ''' it does not mean to change. Senha and Logado are not in the SET list and stay as they are.
    ''' </summary>
    Public Shared Function ro_Atualiza_Operador(ByVal operadorID As String, ByVal operadorNM As String, ByVal operadorApelido As String, ByVal profissionalTP As String, ByVal registroDT As String, ByVal perfilID As String, ByVal acessoTP As String, ByVal regAtivo As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()
        objcmd.CommandText = "Update OperadoresDados Set OperadorNM= @operadorNM, OperadorApelido=@operadorApelido, ProfisionalTP=@profissionalTP, RegistroDT=@registroDT, RegAtivo=@regAtivo, PerfilCod=@perfilID, AcessoTP=@acessoTP where OperadorID=@operadorID"
        ro.AdicionaParametro(objcmd, "@operadorNM", operadorNM)
        ro.AdicionaParametro(objcmd, "@operadorApelido", operadorApelido)
        ro.AdicionaParametro(objcmd, "@profissionalTP", profissionalTP)
        ro.AdicionaParametro(objcmd, "@registroDT", registroDT)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@perfilID", perfilID)
        ro.AdicionaParametro(objcmd, "@acessoTP", acessoTP)
        ro.AdicionaParametro(objcmd, "@operadorID", operadorID)
        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function

    ''' <summary>
    ''' A new operator starts with Logado 0, and OperadorID is not supplied, so the table provides
    ''' it. Nicknames are not checked here, so Verifica_Existe can be called first to see whether
    ''' operadorApelido is already taken.
    ''' </summary>
    Public Shared Function ro_Insere_Operador(ByVal operadorNM As String, ByVal operadorApelido As String, ByVal profissionalTP As String, ByVal registroDT As String, ByVal perfilID As String, ByVal acessoTP As String, ByVal strSenha As String, ByVal regAtivo As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()
        objcmd.CommandText = "Insert into OperadoresDados(OperadorNM,OperadorApelido,ProfisionalTP,Senha,Logado,RegistroDT,RegAtivo,PerfilCod,AcessoTP) values(@operadorNM,@operadorApelido,@profissionalTP,@strSenha,0,@registroDT,@regAtivo,@perfilID,@acessoTP)"
        ro.AdicionaParametro(objcmd, "@operadorNM", operadorNM)
        ro.AdicionaParametro(objcmd, "@operadorApelido", operadorApelido)
        ro.AdicionaParametro(objcmd, "@profissionalTP", profissionalTP)
        ro.AdicionaParametro(objcmd, "@strSenha", strSenha)
        ro.AdicionaParametro(objcmd, "@registroDT", registroDT)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@perfilID", perfilID)
        ro.AdicionaParametro(objcmd, "@acessoTP", acessoTP)

        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function

    ''' <summary>
    ''' Looks for an exact match on operadorapelido and returns every matching row, so an empty
    ''' table means the nickname is unused. No OperadorID is excluded, so when an operator is being
    ''' edited, that operator's own row counts as a match.
    ''' </summary>
    Public Shared Function Verifica_Existe(ByVal apelidoNM As String) As DataTable
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()
        objcmd.CommandText = "SELECT * From operadoresdados where  operadorapelido = @apelidoNM"
        ro.AdicionaParametro(objcmd, "@apelidoNM", apelidoNM)

        Return (Acesso_Dados.ExecuteReader(objcmd))
    End Function

    ''' <summary>
    ''' operadorID is appended unquoted, so it must be numeric text. This read has no NOT IN, so it
    ''' also returns the IDs the list hides.
    ''' </summary>
    Public Shared Function ro_Info_Operador(ByVal operadorID As String) As DataTable
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()
        objcmd.CommandText = "SELECT * From OperadoresDados where OperadorID=" & operadorID
        Return (Acesso_Dados.ExecuteReader(objcmd))
    End Function

End Class

''' <summary>
''' Handles OrigemOco with the same pattern as cl_motivo_ocorrencia, but without a join or excluded
''' IDs.
''' </summary>
Public Class cl_origem_ligacao
    Public Shared Function strSQL()
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY OrigemOcoDS ASC) AS Row, OrigemOcoCOD, OrigemOcoDS, " &
               " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," &
               " AtivacaoDT, InativacaoDT FROM OrigemOco (nolock) "
    End Function

    Public Shared Function busca_origem_ligacao(ByVal filtro As String, ByVal nlinha As Int32) As DataTable
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        ' The page keeps rows with Row at least nlinha, capped at the page-size VALOR. An empty
        ' filtro matches every non-NULL OrigemOcoDS.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " + strSQL.ToString + " WHERE OrigemOcoDS LIKE '%' + @filtro + '%') AS tb" &
                             " WHERE tb.row >= " & nlinha & " order by OrigemOcoDS asc"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' Count for the same WHERE as busca_origem_ligacao, returned as one row with column valor.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " + strSQL.ToString + " WHERE OrigemOcoDS LIKE '%' + @filtro + '%') AS tb"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' x is compared unquoted with OrigemOcoCOD, so it must be numeric text.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT *  FROM  OrigemOco (nolock) WHERE OrigemOcoCOD =" & x

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' ativacaoDT and inativacaoDT must be complete SQL expressions, such as a quoted literal or
    ''' NULL, because they are inserted verbatim.
    ''' </summary>
    Public Shared Function atualizaregistro(x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "UPDATE OrigemOco SET OrigemOcoDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=" & ativacaoDT & ",InativacaoDT = " & inativacaoDT & "  WHERE OrigemOcoCOD =@x"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@x", x)

        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function
    ''' <summary>
    ''' OrigemOcoCOD is not supplied, so the table produces it. AtivacaoDT is the culture-dependent
    ''' Now literal.
    ''' </summary>
    Public Shared Function insereregistro(descricao As String, regativo As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "INSERT INTO OrigemOco (OrigemOcoDS, RegAtivo, AtivacaoDT) VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regativo", regativo)
        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function
End Class

''' <summary>
''' Handles CA_Perfil records with the same pattern, and the list also exposes RegSistema. This is
''' the table that ro_Cadastro_Lista_Perfil lists for operators.
''' </summary>
Public Class cl_perfil
    Public Shared Function strSQL()
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY PERFILNM ASC) AS Row, PERFILCOD, PERFILNM, " &
               " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , RegSistema," &
               " AtivacaoDT, InativacaoDT FROM CA_Perfil (nolock) "
    End Function

    ''' <summary>
    ''' Paging is numbered after the PERFILNM filter, so a page size of 10 with nlinha 11 returns
    ''' the second ten matching profiles.
    ''' </summary>
    Public Shared Function busca_registro(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " + strSQL.ToString + " WHERE PERFILNM LIKE '%' + @filtro + '%') AS tb" &
                             " WHERE tb.row >= " & nlinha & " order by PERFILNM asc"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' The count uses the same PERFILNM filter, so the total matches the paged rows.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Int32) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " + strSQL.ToString + " WHERE PERFILNM LIKE '%' + @filtro + '%') AS tb"
        ro.AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' x must be numeric text, because it is compared unquoted with PERFILCOD.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable

        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "SELECT *  FROM  CA_Perfil (nolock) WHERE PERFILCOD =" & x

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    ''' <summary>
    ''' The date arguments are raw SQL text, as in the other atualizaregistro methods. RegSistema is
    ''' not in the SET list, so updates leave it unchanged.
    ''' </summary>
    Public Shared Function atualizaregistro(x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "UPDATE CA_Perfil SET PERFILNM = @descricao,RegAtivo=@regAtivo, AtivacaoDT=" & ativacaoDT & ",InativacaoDT = " & inativacaoDT & "  WHERE PERFILCOD =@x"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        ro.AdicionaParametro(objcmd, "@x", x)

        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function
    ''' <summary>
    ''' PERFILCOD and RegSistema are not supplied, so the table provides them. AtivacaoDT is the
    ''' culture-dependent Now literal.
    ''' </summary>
    Public Shared Function insereregistro(descricao As String, regativo As String) As Int32
        Dim objcmd As Data.common.DbCommand = Acesso_Dados.CreateCommand()

        objcmd.CommandText = "INSERT INTO CA_Perfil (PERFILNM, RegAtivo, AtivacaoDT) VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        ro.AdicionaParametro(objcmd, "@descricao", descricao)
        ro.AdicionaParametro(objcmd, "@regativo", regativo)
        Return (Acesso_Dados.ExecuteNoneQuery(objcmd))
    End Function

End Class
