' Looks up states and municipalities for a location setup screen and stores the chosen location.
' GetUf and GetMunicipio return lookup tables. Each opens a connection through Conexao.AbreConexao
' and lets the reader close it. GetUfCod turns a state abbreviation into its IBGE code.
' ConfiguraChaves first records the municipality in ParametrosSistema through
' AtualizaMunicipioSistema, and only then writes the four location keys to the running
' configuration and to web.config on disk.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration
Imports System.Web
Imports System.Web.Configuration
Imports System.Text
Namespace Classes
Public Class Configura
    ''' <summary>
    ''' Returns one column of distinct state abbreviations taken from LOGRADOUROS. With no rows,
    ''' Load is skipped and the table comes back with no columns.
    ''' </summary>
    Public Shared Function GetUf() As DataTable

        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        sSQL = " SELECT DISTINCT SIGLA_UF FROM LOGRADOUROS "

        cmdPesquisa = New SqlCommand(sSQL, Conexao.AbreConexao)
        cmdPesquisa.CommandType = CommandType.Text

        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()

        Return aDados
    End Function

    Public Shared Function GetMunicipio(ByVal uf As String) As DataTable

        Dim sSQL As New StringBuilder
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        ' Maps the IBGE municipality code and name to COD_MUNICIPIO_IBGE and NM_CIDADE, joining
        ' through TB_UF so the caller can filter by the two-letter abbreviation.
        sSQL.AppendLine(" SELECT TBS_Municipios_IBGE.Cod_Municipio AS COD_MUNICIPIO_IBGE, TBS_Municipios_IBGE.Municipio AS NM_CIDADE ")
        sSQL.AppendLine(" FROM TBS_Municipios_IBGE INNER JOIN ")
        sSQL.AppendLine(" TB_UF ON TBS_Municipios_IBGE.UF = TB_UF.co_uf_ibge ")
        sSQL.AppendLine(" WHERE (TB_UF.sg_uf = @uf) ")
        ' Drops the entries whose names start with this prefix.
        sSQL.AppendLine(" AND Municipio NOT LIKE 'MUNICIPIO IGNORADO%' ")

        cmdPesquisa = New SqlCommand(sSQL.ToString(), Conexao.AbreConexao)
        cmdPesquisa.Parameters.Add("@uf", SqlDbType.VarChar).Value = uf
        cmdPesquisa.CommandType = CommandType.Text
        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()

        Return aDados
    End Function

    ''' <summary>
    ''' Returns False on any exception. The database step runs first, so a failure there leaves the
    ''' configuration untouched. A failure after it leaves the new municipality in ParametrosSistema
    ''' while the keys may be unchanged.
    ''' </summary>
    Public Shared Function ConfiguraChaves(ByVal estadoID As String, ByVal municipioID As String, ByVal municipioNM As String, ByVal ddd As String) As Boolean
        Try
            AtualizaMunicipioSistema(municipioID)
        Catch ex As Exception
            Return False
        End Try

        Dim path As String = System.Web.HttpContext.Current.Request.ApplicationPath
        Dim webConfig As System.Configuration.Configuration = WebConfigurationManager.OpenWebConfiguration(path)
        ' Mono hands OpenWebConfiguration the configuration its runtime shares: saving it puts the
        ' new values in this process, but rewrites every section the runtime has read and drops
        ' the connection strings. A configuration mapped to the site's folder, read now, writes
        ' web.config again afterwards with only appSettings changed.
        Dim mapa As New WebConfigurationFileMap()
        mapa.VirtualDirectories.Add(path, New VirtualDirectoryMapping(HttpRuntime.AppDomainAppPath, True))
        Dim arquivo As System.Configuration.Configuration = WebConfigurationManager.OpenMappedWebConfiguration(mapa, path)
        Try
            With webConfig
                ' Each of the four keys must already exist in appSettings. An absent key yields
                ' Nothing here, and the resulting exception turns into False.
                .AppSettings.Settings("EstadoID").Value = estadoID
                .AppSettings.Settings("MunicipioID").Value = municipioID
                .AppSettings.Settings("MunicipioNM").Value = municipioNM
                .AppSettings.Settings("DDD").Value = ddd

                .Save(ConfigurationSaveMode.Modified)
                ' RefreshSection makes later ConfigurationManager.AppSettings reads in this
                ' process see the saved values.
                ConfigurationManager.RefreshSection("appSettings")
            End With
            ' Copies values from the runtime configuration rather than the parameters, so the file
            ' receives exactly what the process now holds.
            For Each chave In {"EstadoID", "MunicipioID", "MunicipioNM", "DDD"}
                arquivo.AppSettings.Settings(chave).Value = webConfig.AppSettings.Settings(chave).Value
            Next
            arquivo.Save(ConfigurationSaveMode.Modified)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function GetUfCod(ByVal uf As String) As String

        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        sSQL = " SELECT co_uf_ibge FROM TB_UF WHERE sg_uf = @uf "

        cmdPesquisa = New SqlCommand(sSQL, Conexao.AbreConexao)
        cmdPesquisa.Parameters.Add("@uf", SqlDbType.VarChar).Value = uf
        cmdPesquisa.CommandType = CommandType.Text
        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()

        ' Expects the abbreviation to match a row. With no row the table is empty and Rows(0)
        ' raises an exception to the caller.
        Return aDados.Rows(0).Item("co_uf_ibge").ToString
    End Function

    Public Shared Sub AtualizaMunicipioSistema(ByVal municipioID As String)

        Dim cmdAtualizar As DbCommand

        cmdAtualizar = Acesso_Dados.CreateCommand
        ' Single quotes in the value are doubled so it stays inside the SQL string literal.
        cmdAtualizar.CommandText = _
            " UPDATE ParametrosSistema " & _
            " SET Valor = '" & Replace(municipioID, "'", "''") & "'" & _
            " WHERE Chave = 'MUNICIPIO-PADRAO' "

        Acesso_Dados.ExecuteNoneQuery(cmdAtualizar)
    End Sub

End Class
End Namespace
