Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' The data-access rules the jobs rest on, through the project's own classes, on a table the test
''' creates.
''' </summary>
Public Class AcessoDadosTests
    Implements IDisposable

    ''' <summary>
    ''' A random eight-character suffix, so each test instance, and so each test, works on a table
    ''' that no other run shares.
    ''' </summary>
    Private ReadOnly tabela As String = "TesteAcesso" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        Banco.Executa("CREATE TABLE [dbo].[" & tabela & "] ([Id] int IDENTITY(1,1) NOT NULL, [Nome] nvarchar(50) NULL, [Quando] datetime NULL)")
        ' Ana (Id 1) gets a date and Bruno (Id 2) a NULL Quando; the tests below count on these
        ' two rows and their ids.
        Banco.Executa("INSERT INTO " & tabela & " (Nome, Quando) VALUES ('Ana', GETDATE()) INSERT INTO " & tabela & " (Nome) VALUES ('Bruno')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The table lives only as long as one test.
        Banco.Executa("DROP TABLE " & tabela)
    End Sub

    Private Function Comando(sql As String) As Common.DbCommand
        Dim cmd = alrotix.Acesso_Dados.CreateCommand()
        cmd.CommandText = sql
        Return cmd
    End Function

    <Fact>
    Public Sub ExecuteReader_da_as_linhas_e_Nothing_quando_o_comando_falha()
        ' 'ANA' is expected to find 'Ana', which holds only under a case-insensitive collation.
        Dim dt = alrotix.Acesso_Dados.ExecuteReader(Comando("SELECT TOP 1 Id, Nome FROM " & tabela & " (nolock) WHERE nome = 'ANA'"))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Ana", dt.Rows(0)("Nome"))
        Assert.IsType(Of Integer)(dt.Rows(0)("Id"))
        ' The unknown column makes the command fail, and ExecuteReader returns Nothing instead of
        ' throwing.
        Assert.Null(alrotix.Acesso_Dados.ExecuteReader(Comando("SELECT Sobrenome FROM " & tabela)))
    End Sub

    <Fact>
    Public Sub ExecuteNoneQuery_da_o_total_de_linhas_e_menos_um_na_falha()
        ' The UPDATE touches 2 rows and the DELETE 1, and the result is their sum, 3; a failing
        ' command gives -1.
        Assert.Equal(3, alrotix.Acesso_Dados.ExecuteNoneQuery(Comando("UPDATE " & tabela & " SET Nome = Nome + '!' DELETE FROM " & tabela & " WHERE Nome = 'Bruno!'")))
        Assert.Equal(-1, alrotix.Acesso_Dados.ExecuteNoneQuery(Comando("UPDATE " & tabela & " SET Sobrenome = 'x'")))
    End Sub

    <Fact>
    Public Sub ExecuteScalar_da_o_primeiro_valor_e_levanta_a_falha()
        ' The count comes back as the string "2", and unlike the two helpers above, ExecuteScalar
        ' lets the SqlException through.
        Assert.Equal("2", alrotix.Acesso_Dados.ExecuteScalar(Comando("SELECT COUNT(*) FROM " & tabela)))
        Assert.Throws(Of SqlException)(Sub() alrotix.Acesso_Dados.ExecuteScalar(Comando("SELECT COUNT(*) FROM " & tabela & "_nao_existe")))
    End Sub

    <Fact>
    Public Sub AbreConexao_da_uma_conexao_aberta_e_SqlException_no_erro()
        Using cn = alrotix.Conexao.AbreConexao()
            Assert.Equal(ConnectionState.Open, cn.State)
            Dim cmd As New SqlCommand("INSERT INTO " & tabela & " (Nome) VALUES (@nome) SELECT SCOPE_IDENTITY()", cn)
            cmd.Parameters.AddWithValue("@nome", "Carla")
            ' The third identity value, after Ana's 1 and Bruno's 2.
            Assert.Equal(3, CInt(cmd.ExecuteScalar()))
            Assert.Throws(Of SqlException)(Sub() Call New SqlCommand("SELEC Nome FROM " & tabela, cn).ExecuteNonQuery())
        End Using
    End Sub

End Class
