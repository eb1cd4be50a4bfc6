' Fetches operator records from OperadoresDados, by login nickname or by numeric ID. Both return
' DataTables whose OperadorApelido column exists even when no operator matches. Both queries are
' parameterised and read with the NOLOCK table hint.
Imports System.Data.SqlClient
Imports System.Data.Common
Namespace Classes
Public Class UsuarioSeleciona
    Public Shared Function UsuarioSelecionar(ByVal usuario As String) As DataTable
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As DataTable

        ' Returns ID, profession, logged-in flag, password, access type, profile code and nickname
        ' of the operator with this exact nickname whose regativo is '1'.
        sSQL = "SELECT OperadoresDados.OperadorID, OperadoresDados.ProfisionalTP, OperadoresDados.Logado, OperadoresDados.Senha, OperadoresDados.AcessoTP," & _
                " OperadoresDados.PerfilCod, OperadoresDados.OperadorApelido" & _
                " FROM OperadoresDados (nolock) WHERE OperadoresDados.OperadorApelido= @usuario and regativo='1'"
        CnDados = Conexao.AbreConexao
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text
        cmdPesquisa.Parameters.Add("@usuario", SqlDbType.NVarChar)
        cmdPesquisa.Parameters("@usuario").Value = usuario
        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)
        aDados = New DataTable
        ' Pre-adding OperadorApelido lets callers read that column on an empty result; Load merges
        ' the query's other columns in alongside it.
        aDados.Columns.Add("OperadorApelido")
        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()
        Return aDados
    End Function


    Public Shared Function UsuarioSelecionaID(ByVal usuarioID As String) As DataTable
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As DataTable

        sSQL = "SELECT OperadoresDados.OperadorApelido" & _
                " FROM OperadoresDados (nolock) WHERE OperadoresDados.OperadorID= @usuarioId"
        CnDados = Conexao.AbreConexao
        Try
            cmdPesquisa = New SqlCommand(sSQL, CnDados)
            cmdPesquisa.CommandType = CommandType.Text
            cmdPesquisa.Parameters.Add("@usuarioId", SqlDbType.Int)
            ' A non-numeric ID makes Convert.ToInt32 throw before the query runs, and the Finally
            ' still closes the connection.
            cmdPesquisa.Parameters("@usuarioId").Value = Convert.ToInt32(usuarioID)
            cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)
            aDados = New DataTable
            aDados.Columns.Add("OperadorApelido")
            If cDados.HasRows = True Then
                aDados.Load(cDados)
            End If
            Return aDados
        Finally
            CnDados.Close()
        End Try
    End Function
End Class
End Namespace
