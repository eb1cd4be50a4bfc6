Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' All members are Shared. Most steps first check for what they would add (a parameter key, a
''' table, a column, a version string) and write only when it is missing, so a second run skips
''' those writes.
''' </summary>
Public Class Estrutura


    ''' <summary>
    ''' Runs two fixed data updates as one batch, then moves the 'CENTRAL-CNES' parameter to the
    ''' 'CODIGO-CNES' key. Any exception gives False, and if the first batch fails the CNES step is
    ''' skipped.
    ''' </summary>
    Public Shared Function AtualizaVariaveisVersao(ConString As ConnectionStringSettings) As Boolean
        ConString.ToString()
        Dim sqlCon As SqlConnection

        Dim s As New Text.StringBuilder

        ' Deactivates every OrigemOco row whose description starts with 'COPA/' and sets operator
        ' 99 to 'ADM'. Running both statements again gives the same result.
        s.AppendLine(" UPDATE OrigemOco SET RegAtivo = 0 WHERE OrigemOcoDS LIKE 'COPA/%' ")
        s.AppendLine(" UPDATE OperadoresDados SET ProfisionalTP = 'ADM' Where OperadorID = 99 ")
        ' The rename runs only when no 'CODIGO-CNES' row exists yet. Example: with only
        ' 'CENTRAL-CNES' present, it becomes 'CODIGO-CNES'; with both present nothing changes, so
        ' the key is never duplicated.
        Dim chkQuery As String = "SELECT Chave FROM ParametrosSistema WHERE Chave = 'CODIGO-CNES'"
        Dim atualizarQuery As String = "UPDATE ParametrosSistema SET [Chave] = 'CODIGO-CNES' WHERE Chave = 'CENTRAL-CNES'"


        sqlCon = Conexao.AbreConexao

        Dim cmd As New SqlClient.SqlCommand(s.ToString(), sqlCon)
        cmd.CommandType = CommandType.Text

        Try
            cmd.ExecuteNonQuery()

            cmd.CommandText = chkQuery
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            Dim hasRows = dr.HasRows
            ' The reader must be closed before the same command and connection run the UPDATE,
            ' because SqlClient allows one open reader per connection by default.
            dr.Close()
            If hasRows = False Then
                cmd.CommandText = atualizarQuery
                cmd.ExecuteNonQuery()
            End If


            Return True
        Catch ex As Exception

            Return False
        Finally
            sqlCon.Close()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates the two response-time tables and then the EXPIRADO column, in that order;
    ''' CriarNovosCampos runs only when CriarNovasTabelas reports True. The result of
    ''' CriarNovosCampos is not used, so this returns True unless one of the two throws, and any
    ''' exception becomes False.
    ''' </summary>
    Public Shared Function AtualizaEstruturaBanco(ConString As ConnectionStringSettings) As Boolean
        Dim conex As String = ConString.ToString()

        Dim sqlCon As New SqlConnection(conex)


        Dim s As New Text.StringBuilder

        Dim cmd As New SqlClient.SqlCommand(s.ToString(), sqlCon)

        Try
            If CriarNovasTabelas(ConString) Then
                CriarNovosCampos(ConString)
            End If
            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Makes sure the 'CODIGO-CNES' parameter exists and that the stored version contains 1.4.5.
    ''' Nothing here is caught, so database errors reach the caller.
    ''' </summary>
    Public Shared Sub AtualizaParametrosSistema()

        Dim conString = ConfigurationManager.ConnectionStrings("SQLConnectionString").ToString()

        ' Wraps the configured 'SQLConnectionString' in a ConnectionStringSettings so it can be
        ' passed to ExecutarComando, which takes that type.
        Dim ConString_ As New ConnectionStringSettings
        ConString_.ConnectionString = conString


        Dim s As New Text.StringBuilder
        Dim odr As SqlDataReader
        Dim sqlCon As SqlConnection = Conexao.AbreConexao()


        s.AppendLine("SELECT Chave FROM ParametrosSistema")
        s.AppendLine("WHERE Chave = 'CODIGO-CNES'")
        Dim cmd As New SqlClient.SqlCommand(s.ToString(), sqlCon)
        cmd.CommandType = CommandType.Text
        odr = cmd.ExecuteReader()
        ' HasRows must be read while the connection is still open, before the Close below.
        Dim exist = odr.HasRows
        s.Clear()
        sqlCon.Close()

        ' A missing key is inserted with the default value '999999'; an existing key keeps its
        ' current value.
        If Not exist Then
            s.AppendLine("INSERT INTO ParametrosSistema ([Chave] ,[Valor])")
            s.AppendLine("VALUES ('CODIGO-CNES' ,'999999')")

            ExecutarComando(ConString_, s)
            s.Clear()

        End If

        s.AppendLine("SELECT VersaoSistema FROM ParametrosGerais")
        ' The same command object is reused and gets a new connection below, because its first
        ' connection was closed.
        cmd.CommandText = s.ToString()
        s.Clear()

        Dim dt As New DataTable

        sqlCon = Conexao.AbreConexao()
        cmd.Connection = sqlCon

        odr = cmd.ExecuteReader()
        If odr.HasRows Then
            dt.Load(odr)
        End If
        sqlCon.Close()


        ' ParametrosGerais needs at least one row; with none, Rows(0) throws. This is a substring
        ' test, so "1.4.5", "DRAROVAN-GARVEZO 1.4.5" and "1.4.50" all count as current.
        If Not dt.Rows(0).Item("VersaoSistema").ToString().Contains("1.4.5") Then
            ' Both values are written in one batch. The UPDATE on ParametrosGerais has no WHERE,
            ' so it sets VersaoSistema on every row.
            s.AppendLine(" UPDATE ParametrosSistema SET Valor = 'DRAROVAN-GARVEZO 1.4.5' WHERE Chave = 'VERSAO-SISTEMA' ")
            s.AppendLine(" UPDATE ParametrosGerais SET VersaoSistema = '1.4.5' ")

            ExecutarComando(ConString_, s)
        End If

        sqlCon.Dispose()
    End Sub

    ''' <summary>
    ''' Returns True only when the first ParametrosGerais row's VersaoSistema contains "1.4.5". This
    ''' is the same substring test AtualizaParametrosSistema uses, so after that method writes
    ''' '1.4.5' this returns True. An empty table gives False, and errors from Fill propagate.
    ''' </summary>
    Public Shared Function VerificaVersao() As Boolean
        Dim resultado As Boolean = False
        Dim ds As DataSet = New DataSet

        Dim strSql As String = "SELECT VersaoSistema FROM ParametrosGerais"
        Dim dbAdapter As SqlDataAdapter

        Dim sqlCon As SqlConnection = Conexao.AbreConexao()

        dbAdapter = New SqlClient.SqlDataAdapter(strSql, sqlCon)
        dbAdapter.Fill(ds)
        sqlCon.Close()

        strSql = ""

        If ds.Tables(0).Rows.Count > 0 Then
            If ds.Tables(0).Rows(0).Item("VersaoSistema").ToString().Contains("1.4.5") Then
                resultado = True
            Else
                resultado = False
            End If
        End If


        Return resultado
    End Function


    ''' <summary>
    ''' Creates TEMPO_RESPOSTA and TEMPO_RESP_ITENS, then the foreign key between them. Returns True
    ''' when the tables were created or were already there. Failures are rethrown rather than
    ''' returned.
    ''' </summary>
    Public Shared Function CriarNovasTabelas(ConString As ConnectionStringSettings) As Boolean

        ConString.ToString()

        Dim sqlCon As SqlConnection

        Dim s As New Text.StringBuilder
        sqlCon = Conexao.AbreConexao()

        s.AppendLine(" SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES ")
        ' HasRows is True if either table exists. A database with only one of the two is therefore
        ' treated as done, and nothing is created.
        s.AppendLine(" WHERE TABLE_NAME = 'TEMPO_RESPOSTA' OR TABLE_NAME = 'TEMPO_RESP_ITENS' ")

        Dim cmd As New SqlClient.SqlCommand(s.ToString(), sqlCon)
        cmd.CommandType = CommandType.Text

        Dim hasData As Boolean = cmd.ExecuteReader().HasRows
        sqlCon.Close()


        If hasData = True Then
            sqlCon.Dispose()
            Return True
        Else

            sqlCon.Close()

            s.Clear()
            s.AppendLine(" SET ANSI_NULLS ON")
            s.AppendLine(" SET QUOTED_IDENTIFIER ON ")
            s.AppendLine(" CREATE TABLE [dbo].[TEMPO_RESPOSTA]( ")
            s.AppendLine(" [COD_TEMPO_RESP] [int] IDENTITY(1,1) NOT NULL, ")
            s.AppendLine(" [DT_INICIO] [datetime] NULL, ")
            s.AppendLine(" [DT_FIM] [datetime] NULL, ")
            s.AppendLine(" [FINALIZADO] [int] NULL, ")
            s.AppendLine(" [OCORRENCIA_ID] [int] NULL, ")
            s.AppendLine(" [GUID] [uniqueidentifier] ROWGUIDCOL  NULL, ")
            s.AppendLine(" [ATIVO] [int] NULL, ")
            s.AppendLine(" CONSTRAINT [PK_TEMPO_RESPOSTA_] PRIMARY KEY CLUSTERED ")
            s.AppendLine(" ( ")
            s.AppendLine(" [COD_TEMPO_RESP] Asc ")
            s.AppendLine(" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ")
            s.AppendLine(" ) ON [PRIMARY] ")
            ' GUID defaults to newid(), so rows inserted without a GUID still get a unique one.
            s.AppendLine(" ALTER TABLE [dbo].[TEMPO_RESPOSTA] ADD  CONSTRAINT [DF_TEMPO_RESPOSTA__GUID]  DEFAULT (newid()) FOR [GUID] ")


            s.AppendLine(" SET ANSI_NULLS ON ")
            s.AppendLine(" SET QUOTED_IDENTIFIER ON ")
            s.AppendLine(" CREATE TABLE [dbo].[TEMPO_RESP_ITENS]( ")
            s.AppendLine(" [COD_TEMP_RESP_ITEM] [int] IDENTITY(1,1) NOT NULL, ")
            s.AppendLine(" [COD_EVENTO_INICIO] [int] NULL, ")
            s.AppendLine(" [COD_EVENTO_FIM] [int] NULL, ")
            s.AppendLine(" [COD_USUARIO_INICIO] [int] NULL, ")
            s.AppendLine(" [COD_USUARIO_FIM] [int] NULL, ")
            s.AppendLine(" [DT_INICIO_EVENTO] [datetime] NULL, ")
            s.AppendLine(" [DT_FINAL_EVENTO] [datetime] NULL, ")
            ' COD_TEMPO_RESP is the column that the foreign key added later points at
            ' TEMPO_RESPOSTA.
            s.AppendLine(" [COD_TEMPO_RESP] [int] NULL, ")
            s.AppendLine(" [COD_EQUIPE] [int] NULL, ")
            s.AppendLine(" [ATIVO] [int] NULL, ")
            s.AppendLine(" CONSTRAINT [PK_TEMPO_RESP_ITENS] PRIMARY KEY CLUSTERED ")
            s.AppendLine(" ( ")
            s.AppendLine(" [COD_TEMP_RESP_ITEM] Asc ")
            s.AppendLine(" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ")
            s.AppendLine(" ) ON [PRIMARY] ")

            ' The foreign key is sent as a second batch only after both tables exist, since it
            ' references TEMPO_RESPOSTA. WITH CHECK validates existing rows, and the new table has
            ' none. CHECK CONSTRAINT leaves the constraint enabled.
            If ExecutarComando(ConString, s) Then
                s.Clear()
                s.AppendLine(" ALTER TABLE [dbo].[TEMPO_RESP_ITENS]  WITH CHECK ADD  CONSTRAINT [FK_TEMPO_RESP_ITENS_TEMPO_RESPOSTA_] FOREIGN KEY([COD_TEMPO_RESP]) ")
                s.AppendLine(" REFERENCES [dbo].[TEMPO_RESPOSTA]([COD_TEMPO_RESP]) ")

                s.AppendLine(" ALTER TABLE [dbo].[TEMPO_RESP_ITENS] CHECK CONSTRAINT [FK_TEMPO_RESP_ITENS_TEMPO_RESPOSTA_] ")

                ' The command is built on the closed connection and switched to a fresh one inside
                ' the Try, so the Finally closes that fresh connection.
                Dim cmd_ As New SqlClient.SqlCommand(s.ToString(), sqlCon)
                cmd_.CommandType = CommandType.Text
                Try
                    sqlCon = Conexao.AbreConexao()
                    cmd_.Connection = sqlCon
                    Dim d = cmd_.ExecuteReader()
                    Return True
                Catch ex As Exception
                    Throw ex
                Finally
                    sqlCon.Close()
                    sqlCon.Dispose()
                End Try
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds the EXPIRADO column to OCORRENCIA and seeds the data that goes with it. Returns True
    ''' when the column already exists or when every step succeeds.
    ''' </summary>
    Public Shared Function CriarNovosCampos(ConString As ConnectionStringSettings) As Boolean
        ConString.ToString()

        Dim sqlCon As SqlConnection

        Dim s As New Text.StringBuilder
        sqlCon = Conexao.AbreConexao()
        s.AppendLine("SELECT * FROM sys.columns")
        ' sys.columns is not filtered by table, so an EXPIRADO column on any table counts as
        ' present and skips this whole step.
        s.AppendLine("WHERE Name = 'EXPIRADO'")

        Dim cmd As New SqlClient.SqlCommand(s.ToString(), sqlCon)
        s.Clear()
        cmd.CommandType = CommandType.Text

        Dim hasData As Boolean = cmd.ExecuteReader().HasRows
        sqlCon.Close()
        sqlCon.Dispose()

        If hasData = True Then
            Return True
        Else
            ' The ALTER runs in its own batch because SQL Server compiles a batch before running
            ' it. An UPDATE of EXPIRADO in the same batch as the ALTER that adds it would fail to
            ' compile.
            s.AppendLine(" ALTER TABLE [dbo].[OCORRENCIA] ADD EXPIRADO INT ")

            If ExecutarComando(ConString, s) Then
                s.Clear()

                ' The two Intercorrencias rows are inserted only on the run that adds the column.
                ' Later runs find the column and do not insert them again.
                s.AppendLine("INSERT INTO Intercorrencias ([IntercorrenciaDS] ,[RegAtivo] ,[AtivacaoDT],[InativacaoDT])")
                s.AppendLine("VALUES ('PACIENTE RECUSOU ATENDIMENTO' ,1 ,NULL ,NULL)")

                s.AppendLine("INSERT INTO Intercorrencias ([IntercorrenciaDS] ,[RegAtivo] ,[AtivacaoDT],[InativacaoDT])")
                s.AppendLine("VALUES ('PACIENTE APRESENTA INSTABILIDADE CLÍNICA IMPOSSIBILITANDO TRANSPORTE ENTRE UNIDADES DE SAÚDE' ,1 ,NULL ,NULL)")

                ' Every existing occurrence starts with EXPIRADO = 0 instead of NULL.
                s.AppendLine("UPDATE Ocorrencia SET EXPIRADO = 0")

                If ExecutarComando(ConString, s) Then
                    Return True
                Else
                    Return False
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Creates four nonclustered indexes in one batch. If that batch throws, for example because an
    ''' index name already exists, it retries with DROP_EXISTING = ON to rebuild them. Returns False
    ''' only when the retry also fails.
    ''' </summary>
    Public Shared Function AtualizaIndices(ConString As ConnectionStringSettings) As Boolean

        Dim sqlCon As SqlConnection

        Dim s As New Text.StringBuilder

        s.AppendLine(" CREATE  INDEX idx_TBS_Municipios ")
        s.AppendLine(" ON TBS_Municipios_IBGE(Municipio) ")


        s.AppendLine(" CREATE INDEX index_municipio ")
        s.AppendLine(" ON ocorrencia (MunicipioID) ")

        s.AppendLine(" CREATE INDEX index_tp_ligacao ")
        s.AppendLine(" ON ocorrencia (LigacaoTPID) ")

        s.AppendLine(" CREATE INDEX index_OcorrenciaFinalDT ")
        s.AppendLine(" ON ocorrencia (OcorrenciaFinalDT) ")


        sqlCon = Conexao.AbreConexao()

        Dim cmd As New SqlClient.SqlCommand(s.ToString(), sqlCon)
        cmd.CommandType = CommandType.Text

        Try
            ' CloseConnection makes closing the reader also close the connection.
            cmd.ExecuteReader(CommandBehavior.CloseConnection).Close()

            Return True
        Catch ex As Exception
            s.Clear()

            s.AppendLine(" CREATE  INDEX idx_TBS_Municipios ")
            s.AppendLine(" ON TBS_Municipios_IBGE(Municipio) ")
            ' DROP_EXISTING = ON requires each named index to exist already. If one is missing,
            ' the retry batch fails and the method returns False.
            s.AppendLine(" with (drop_existing = on); ")


            s.AppendLine(" CREATE INDEX index_municipio ")
            s.AppendLine(" ON ocorrencia (MunicipioID) ")
            s.AppendLine(" with (drop_existing = on); ")


            s.AppendLine(" CREATE INDEX index_tp_ligacao ")
            s.AppendLine(" ON ocorrencia (LigacaoTPID) ")
            s.AppendLine(" with (drop_existing = on); ")

            s.AppendLine(" CREATE INDEX index_OcorrenciaFinalDT ")
            s.AppendLine(" ON ocorrencia (OcorrenciaFinalDT) ")
            s.AppendLine(" with (drop_existing = on); ")


            ' The first connection is closed and disposed before a new one is taken for the retry.
            sqlCon.Close()
            sqlCon.Dispose()
            sqlCon = Conexao.AbreConexao()
            Dim cmd_ As New SqlClient.SqlCommand(s.ToString(), sqlCon)
            cmd_.CommandType = CommandType.Text

            Try
                cmd_.ExecuteReader(CommandBehavior.CloseConnection)

                Return True
            Catch exc As Exception

                Return False
            Finally
                sqlCon.Close()
                sqlCon.Dispose()
            End Try

        End Try

    End Function

    ''' <summary>
    ''' Runs the text in query as one batch on a connection from Conexao.AbreConexao and closes that
    ''' connection in every case. It returns True on success and rethrows any exception, so callers
    ''' that check its result only ever see True.
    ''' </summary>
    Public Shared Function ExecutarComando(ConString As ConnectionStringSettings, query As Text.StringBuilder) As Boolean
        ConString.ToString()

        Dim sqlCon As SqlConnection


        sqlCon = Conexao.AbreConexao()


        Dim cmd As New SqlClient.SqlCommand(query.ToString(), sqlCon)
        cmd.CommandType = CommandType.Text

        Try
            cmd.ExecuteReader()

            Return True
        Catch ex As Exception
            Throw ex
        Finally
            sqlCon.Close()
            sqlCon.Dispose()
        End Try

    End Function

    Public Shared Function IsAppConectado() As Boolean

        Dim query = "SELECT Chave FROM ParametrosSistema;"

        ' Uses its own connection, built from 'SQLConnectionString' and opened here, so a failure
        ' to connect is caught and returned as False.
        Using sqlCon As New SqlConnection(ConfigurationManager.ConnectionStrings("SQLConnectionString").ConnectionString)

            Dim cmd As New SqlClient.SqlCommand(query, sqlCon)

            Try
                sqlCon.Open()
                Try
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        ' True means the connection opened and ParametrosSistema has at least one
                        ' row. An empty table leaves the Using without a Return, so the function
                        ' ends with the Boolean default False.
                        If dr.HasRows Then
                            Return True
                        End If
                    End Using
                Catch ex As Exception
                    Return False
                End Try
            Catch ex As Exception
                Return False
            Finally
                sqlCon.Close()
                sqlCon.Dispose()
            End Try
        End Using
    End Function

End Class
