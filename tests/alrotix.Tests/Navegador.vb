Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A browser on the running site (http://127.0.0.1:8080): keeps its cookies, follows redirects and
''' posts a page back with the form's fields, as WebForms expects.
''' </summary>
Public Class Navegador

    ''' <summary>
    ''' Abre appends relative paths to this root; a path that already starts with "http" is used as
    ''' it stands.
    ''' </summary>
    Public Const Raiz As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Every request of this instance shares this container, so the session cookie set at sign-in
    ''' goes with the later pages. Two Navegador objects are two separate sessions.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' Url, Html, Status and Cabecalhos are overwritten by each Envia call and describe the last
    ''' response. Clica and Muda post to Url and read the form from Html, so they act on the page
    ''' loaded last.
    ''' </summary>
    Public Property Url As String
    Public Property Html As String
    Public Property Status As Integer

    ''' <summary>The page as a reader sees it: entities such as &amp;#199; decoded.</summary>
    Public ReadOnly Property Texto As String
        Get
            ' Html keeps the raw markup for the regex lookups of names and attributes. Texto is
            ' for assertions on the text a reader sees.
            Return WebUtility.HtmlDecode(Html)
        End Get
    End Property
    Public Property Cabecalhos As WebHeaderCollection

    ''' <summary>Form fields by control id, given as id, value pairs.</summary>
    Public Shared Function Campos(ParamArray pares() As String) As Dictionary(Of String, String)
        ' A trailing unpaired item is ignored because the loop stops at Length - 2; with three
        ' items only i = 0 runs. When a key repeats, the later value wins.
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pares.Length - 2 Step 2
            d(pares(i)) = pares(i + 1)
        Next
        Return d
    End Function

    Public Function Abre(caminho As String) As String
        ' Passing Nothing as the form makes Envia send a GET.
        Return Envia(If(caminho.StartsWith("http"), caminho, Raiz & caminho), Nothing)
    End Function

    ''' <summary>
    ''' Posts the form back as a click on the control whose ID ends the given id (a submit button,
    ''' or a link that calls __doPostBack), with the given fields (by control id) changed.
    ''' </summary>
    Public Function Clica(id As String, Optional campos As Dictionary(Of String, String) = Nothing, Optional argumento As String = "") As String
        ' The post starts from the values already on the page, so hidden fields such as the
        ' WebForms view state go back unchanged.
        Dim form = CamposDoFormulario()
        If campos IsNot Nothing Then
            For Each kv In campos
                ' Keys are control ids, and Nome maps each to its posted name; for example,
                ' "txtUsuario" becomes whatever name ends in "$txtUsuario".
                form(Nome(kv.Key)) = kv.Value
            Next
        End If
        ' This matches a submit or image input whose name is the id itself or ends in "$" plus the
        ' id. The type attribute must come before the name in the tag.
        Dim botao = Regex.Match(Html, "<input[^>]*type=""(submit|image)""[^>]*name=""([^""]*\$)?" & Regex.Escape(id) & """[^>]*>", RegexOptions.IgnoreCase)
        If botao.Success Then
            Dim nomeBotao = Atributo(botao.Value, "name")
            ' Only the clicked button's name and value are posted, because CamposDoFormulario
            ' leaves out every submit and image input. This is how WebForms tells which button
            ' fired.
            form(nomeBotao) = WebUtility.HtmlDecode(Atributo(botao.Value, "value"))
        ElseIf id <> "" Then
            ' With no matching button, the click is taken as a link postback naming the control as
            ' event target. An empty id sets neither field and makes a plain post.
            form("__EVENTTARGET") = Nome(id)
            form("__EVENTARGUMENT") = argumento
        End If
        Return Envia(Url, form)
    End Function

    ''' <summary>Posts the form back as the control named would on a change (AutoPostBack).</summary>
    Public Function Muda(id As String, valor As String) As String
        Dim form = CamposDoFormulario()
        form(Nome(id)) = valor
        form("__EVENTTARGET") = Nome(id)
        form("__EVENTARGUMENT") = ""
        Return Envia(Url, form)
    End Function

    ''' <summary>The form name of a control of this page, found by the end of its id.</summary>
    Public Function Nome(id As String) As String
        ' The first alternative accepts a prefixed name such as "a$b$id" with no quote or
        ' ampersand in it; the second accepts the bare id. Regex.Match returns the earliest
        ' occurrence in the page.
        Dim alvo = "([^""'&]*\$" & Regex.Escape(id) & "|" & Regex.Escape(id) & ")"
        Dim m = Regex.Match(Html, "name=""" & alvo & """")
        ' Link-style controls may have no name attribute, so their target is taken from the
        ' __doPostBack call. That call may quote the target with ', &#39; or \'.
        If Not m.Success Then m = Regex.Match(Html, "__doPostBack\((?:'|&#39;|\\')" & alvo & "(?:'|&#39;|\\')")
        ' When nothing is found, the id is returned as given and posted under that name.
        Return If(m.Success, m.Groups(1).Value, id)
    End Function

    Private Function CamposDoFormulario() As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>", RegexOptions.IgnoreCase)
            Dim tipo = Atributo(m.Value, "type").ToLower
            Dim nome = Atributo(m.Value, "name")
            If nome = "" OrElse tipo = "submit" OrElse tipo = "image" OrElse tipo = "button" Then Continue For
            ' A checkbox or radio button is posted only when "checked" appears in its tag. This is
            ' a case-sensitive substring test on the whole tag.
            If (tipo = "checkbox" OrElse tipo = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            form(nome) = WebUtility.HtmlDecode(Atributo(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The posted option is the first one marked selected, or else the first option, as a
            ' browser would send. A select with no options posts nothing.
            Dim opcao = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            If Not opcao.Success Then opcao = Regex.Match(m.Groups(2).Value, "<option[^>]*>", RegexOptions.IgnoreCase)
            If opcao.Success Then form(m.Groups(1).Value) = WebUtility.HtmlDecode(Atributo(opcao.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' A leading newline after the opening tag is not part of a textarea's value. TrimStart
            ' removes every leading CR and LF.
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
        Next
        Return form
    End Function

    Private Shared Function Atributo(tag As String, nome As String) As String
        ' The attribute must follow whitespace and be double-quoted; a single-quoted or unquoted
        ' attribute yields "".
        Dim m = Regex.Match(tag, "\s" & nome & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Function Envia(endereco As String, form As Dictionary(Of String, String)) As String
        Dim req = CType(WebRequest.Create(endereco), HttpWebRequest)
        req.CookieContainer = cookies
        req.AllowAutoRedirect = True
        req.Timeout = 60000
        If form IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            ' A Nothing value is sent as an empty field. Keys and values are URL-encoded, so "$"
            ' in a control name travels as %24.
            Dim corpo = String.Join("&", form.Select(Function(kv) WebUtility.UrlEncode(kv.Key) & "=" & WebUtility.UrlEncode(If(kv.Value, ""))))
            Dim bytes = Encoding.UTF8.GetBytes(corpo)
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            ' For error statuses, GetResponse throws a WebException that carries the response. The
            ' catch reads that response, so Status records codes such as 500. A timeout or refused
            ' connection has no response and still throws.
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Status = CInt(resp.StatusCode)
            ' ResponseUri is the address after redirects, so Url becomes, for example, login.aspx
            ' when the site sends the browser there.
            Url = resp.ResponseUri.ToString
            Cabecalhos = resp.Headers
            Using r As New IO.StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                ' The body is always decoded as UTF-8, whatever charset the headers name.
                Html = r.ReadToEnd()
            End Using
        End Using
        Return Html
    End Function

End Class
