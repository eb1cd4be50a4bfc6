' Appends a plain-text error entry, with time, operator, source, description, stack and nickname,
' to a log file kept per day and per session operator.
Imports System.IO
Imports System.Web

Public Class Erro

    Public Shared Sub LogarErro(ByVal Source As String, ByVal DescErro As String, ByVal Pilha As String, ByVal Operador As String, ByVal Apelido As String, ByVal PathLog As String)
        Dim FileName As String = Format(Now, "ddMMyyyy")

        Dim DtErro As String = Format(Now, "dd/MM/yyyy HH:mm:ss")
        ' Joins PathLog, the day and the session's OperadorID1 reduced by Path.GetFileName to its
        ' last segment. PathLog needs a trailing separator, a current HttpContext with session is
        ' required, and True makes the writer append.
        Dim CurrentWriter As StreamWriter = New StreamWriter(PathLog & "LOG_ERRO_" & FileName & Path.GetFileName(Convert.ToString(HttpContext.Current.Session("OperadorID1"))) & ".txt", True)

        CurrentWriter.Write("Data/Hora    : ")
        CurrentWriter.Write(DtErro & vbNewLine)
        CurrentWriter.Write("Operador ID  : ")
        CurrentWriter.Write(Operador & vbNewLine)
        CurrentWriter.Write("Objeto       : ")
        CurrentWriter.Write(Source & vbNewLine)
        CurrentWriter.Write("Descricao    : ")
        CurrentWriter.Write(DescErro & vbNewLine)
        CurrentWriter.Write("Linha        : ")
        CurrentWriter.Write(vbNewLine & Pilha & vbNewLine)
        CurrentWriter.Write("APELIDO ERRO : ")
        CurrentWriter.Write(Apelido & vbNewLine)
        ' The dashed line and blank line separate entries that accumulate in the same daily file.
        CurrentWriter.Write("---------------------------------------------------------------------------------" & vbNewLine & vbNewLine)
        CurrentWriter.Close()

    End Sub
End Class
