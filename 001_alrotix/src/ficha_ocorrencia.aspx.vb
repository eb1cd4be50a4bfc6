''' <summary>
''' Builds a printable regulation report for one occurrence as a single HTML string and assigns it
''' to a literal control; the occurrence is chosen by the ocorrenciaID query-string value. Page_Load
''' first checks the operator in the session and that operator's access type. It then calls a fixed
''' series of cl_ficha lookups (header, occurrence data, caller, victims, assessments, technical
''' decision, conduct, vehicle movement and internal movement), appending one section per lookup.
''' The fields dr, vitimaID and icount are shared between sections: dr holds each lookup's table in
''' turn, and vitimaID with icount number the victims within a section, so both are reset to zero
''' after each numbered section. The assessment and conduct sections are added only for the MEDICO
''' and ADM professional types.
''' </summary>
Public Class ficha_ocorrencia
  Inherits System.Web.UI.Page
  ''' <summary>
  ''' Reused for every lookup result in Page_Load; each section replaces it with its own table and
  ''' clears it before the next section starts.
  ''' </summary>
  Dim dr As DataTable
  ''' <summary>
  ''' Last victim ID seen while numbering the rows of a section; 0 means no victim has been seen
  ''' yet, so the first row with a nonzero ID starts number 1.
  ''' </summary>
  Dim vitimaID As Integer = 0
  ''' <summary>
  ''' Victim number displayed in the current section; it rises by one each time a row's vitimaID
  ''' differs from the previous row's.
  ''' </summary>
  Dim icount As Integer = 0
  ''' <summary>
  ''' Operator and profile values loaded in Page_Load: strAcessoTP decides whether the page may be
  ''' shown, and strProfTP decides which clinical sections are rendered.
  ''' </summary>
  Dim strOperadorID As String
  Dim strOperadorNM As String
  Dim strLogado As String
  Dim strPerfilCod As String
  Dim strProfTP As String
  Dim strAcessoTP As String

  ''' <summary>
  ''' All work happens inside the first-load branch, in the order the sections appear on the page,
  ''' and the result is written once at the end.
  ''' </summary>
  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    ' When the parameter is absent this is Nothing; it is still passed to every lookup and
    ' printed, encoded, as the occurrence number.
    Dim str_ocorrenciaID As String = Request.QueryString("ocorrenciaID")
    ' The report is built only on the first request; a postback runs none of this code.
    If Not Page.IsPostBack Then
      'VERIFICA USUÁRIO LOGADO
      If Session("operadorID1") = Nothing Then
        Session("operadorID1") = ""
        ' With its default arguments, Response.Redirect ends the response here, so no lookup below
        ' runs for a visitor without a session operator.
        Response.Redirect("~/Login.aspx")
      Else
        strOperadorID = Session("operadorID1")
        ' Two lookups are made: one by ID to get the nickname, then one by that nickname to get
        ' the access type, profile code and professional type. Each lookup needs at least one row,
        ' because Rows(0) on an empty table raises an exception.
        dr = usuario_seleciona.UsuarioSelecionaID(strOperadorID)
        strOperadorNM = dr.Rows(0).Item("OperadorApelido").ToString
        dr.Clear()
        dr = usuario_seleciona.UsuarioSeleciona(strOperadorNM)
        strAcessoTP = dr.Rows(0).Item("AcessoTP").ToString
        strPerfilCod = dr.Rows(0).Item("PerfilCod").ToString
        strProfTP = dr.Rows(0).Item("ProfisionalTP").ToString
        dr.Clear()
        ' The string is converted implicitly and compared as a number, so "0" or "1" lets the page
        ' continue and any other numeric value redirects to the login page.
        If strAcessoTP = 0 Or strAcessoTP = 1 Then
          'ok usuario possui permissão
        Else
          Response.Redirect("~/Login.aspx")
        End If
      End If

      'CENTRAL
      Dim strCentral As String = Nothing
      ' The central name comes from the first row's valor column; an empty table falls back to a
      ' fixed label so the header still renders.
      dr = cl_ficha.busca_central()
      If dr.Rows.Count > 0 Then
        strCentral = dr.Rows(0).Item("valor").ToString
      Else
        strCentral = "Não Identificada"
      End If
      dr.Clear()
      'OPERADOR
      Dim strOPERADOR As String = Nothing
      ' The header's operator name is looked up again by ID, with the same fallback label when no
      ' row comes back.
      dr = cl_ficha.busca_operador(strOperadorID)
      If dr.Rows.Count > 0 Then
        strOPERADOR = dr.Rows(0).Item("operadorapelido").ToString
      Else
        strOPERADOR = "Não Identificado"
      End If
      dr.Clear()
      Dim strCab As String
      ' The header opens strCab, and every later section appends to it. The central and operator
      ' names are HTML-encoded, and the emission date and time come from the server clock as
      ' day/month/year and 24-hour hours:minutes.
      strCab = "<div class='rows box-interno grande sty-table'>" _
            & "<table class='topo-ficha'> " _
            & "<tr>" _
            & "<td width='406'><img src='img/Logo-Garvezo.png'/></td>" _
            & "<td width='406' align='center'><h2>FICHA DE REGULAÇÃO - GARVEZO 192 - " _
            & Server.HtmlEncode(strCentral) _
            & "</h2></td><td width='406' align='right'>Data Emissão: " _
            & Format(Now, "dd/MM/yyyy") _
            & "<br/> Hora emissão: " _
            & Format(Now, "HH:mm") _
            & "<br/>Operador: " _
            & Server.HtmlEncode(strOPERADOR) _
            & "</td> </tr> </table></div>"

      Dim str_tipo_ds As String = Nothing
      Dim str_motivo_ds As String = Nothing
      Dim str_DT_HR As String = Nothing
      Dim str_ocorrenciaFinalDt As String = Nothing
      Dim str_risco_ds As String = Nothing
      Dim str_vitima_nm As String = Nothing
      dr = cl_ficha.busca_dados_ocorrencia(str_ocorrenciaID)
      ' With no row for this occurrence, all six values stay Nothing and concatenate as empty
      ' text, so the summary table still renders with blank cells.
      If dr.Rows.Count > 0 Then
        ' Values are encoded once, here, and then concatenated as they are below. Encoding them a
        ' second time would print entities such as &amp; literally.
        str_tipo_ds = Server.HtmlEncode(dr.Rows(0).Item("tipoDS").ToString)
        str_motivo_ds = Server.HtmlEncode(dr.Rows(0).Item("motivoDS").ToString)
        ' Dates are formatted rather than encoded; the pattern produces only digits, slashes, a
        ' space and a colon.
        str_DT_HR = Format(dr.Rows(0)("dthr"), "dd/MM/yyyy HH:mm")
        ' An occurrence without an end date shows an empty Término field instead of failing in
        ' Format.
        If IsDBNull(dr.Rows(0)("ocorrenciaFinalDt")) Then
          str_ocorrenciaFinalDt = ""
        Else
          str_ocorrenciaFinalDt = Format(dr.Rows(0)("ocorrenciaFinalDt"), "dd/MM/yyyy HH:mm")
        End If
        str_risco_ds = Server.HtmlEncode(dr.Rows(0).Item("riscoDS").ToString)
        str_vitima_nm = Server.HtmlEncode(dr.Rows(0).Item("vitimasNM").ToString)
      End If
      dr.Clear()
      ' Only the occurrence number is encoded at this point; the other values were encoded when
      ' they were read.
      strCab = strCab & "<div class='rows sty-table'>" _
           & "<table width='100%' border='0' class='topo-ficha'><tr> " _
           & "<td>No.da Ocorrência<h2>" _
           & Server.HtmlEncode(str_ocorrenciaID) _
           & "</h2></td>" _
           & "<td>Qtd.Vitimas<h2>" _
           & str_vitima_nm _
           & "</h2></td> " _
           & "<td>Dt/Hr Início: " _
           & str_DT_HR _
           & "<br/>Dt/Hr Término: " _
           & str_ocorrenciaFinalDt _
           & "<br/></td><td> Classificação de Risco: " _
           & str_risco_ds _
           & "<br/>Tipo Ocorr.: " _
           & str_tipo_ds _
           & "<br/>Motivo Ocorr.: " _
           & str_motivo_ds _
           & "<br/></td></tr></table></div>"

      'DADOS SOLICITANTE
      dr = cl_ficha.busca_endereco_ocorrencia(str_ocorrenciaID)
      'inicio var
      Dim str_solicitanteNM As String = Nothing
      ' Every field starts as Nothing, so a missing address row leaves blank cells in both the
      ' address section and the complementary section.
      Dim str_endereco As String = Nothing
      Dim str_bairro As String = Nothing
      Dim str_municipio As String = Nothing
      Dim str_cep As String = Nothing
      Dim str_referenciaDS As String = Nothing
      Dim str_queixaDS As String = Nothing
      Dim str_telefone As String = Nothing
      Dim str_ligacaoTPDS As String = Nothing
      Dim str_OrigemOcoDS As String = Nothing
      'fim var
      If dr.Rows.Count > 0 Then
        str_solicitanteNM = Server.HtmlEncode(dr.Rows(0).Item("solicitanteNM").ToString)
        ' Street type, street name and number are joined before encoding; for example "R",
        ' "Flores" and "12" give "R Flores, 12".
        str_endereco = Server.HtmlEncode(dr.Rows(0).Item("abreviatura").ToString & " " & dr.Rows(0).Item("logradouro").ToString & ", " & dr.Rows(0).Item("numero").ToString)
        str_bairro = Server.HtmlEncode(dr.Rows(0).Item("bairro").ToString)
        str_municipio = Server.HtmlEncode(dr.Rows(0).Item("municipio").ToString)
        str_cep = Server.HtmlEncode(dr.Rows(0).Item("cep").ToString)
        str_referenciaDS = Server.HtmlEncode(dr.Rows(0).Item("referenciaDS").ToString)
        str_queixaDS = Server.HtmlEncode(dr.Rows(0).Item("queixaDS").ToString)
        ' The phone is built as "(DDD) number", so area code 11 with number 5555-0000 gives "(11)
        ' 5555-0000"; if both parts are empty the text is "() ".
        str_telefone = Server.HtmlEncode("(" & dr.Rows(0).Item("telefoneDDD").ToString & ") " & dr.Rows(0).Item("telefoneNM").ToString)
        str_ligacaoTPDS = Server.HtmlEncode(dr.Rows(0).Item("ligacaoTPDS").ToString)
        str_OrigemOcoDS = Server.HtmlEncode(dr.Rows(0).Item("OrigemOcoDS").ToString)
      End If
      dr.Clear()
      ' The address section and the complementary section below both draw on the single
      ' busca_endereco_ocorrencia row read above.
      strCab = strCab & "  <div class='rows'> <div class='controle-acesso-box-1 sty-table'><h2>DADOS DA OCORRÊNCIA</h2>" _
          & "<table border='0'  class='largura-total'>" _
          & "<tr><td>Nome Solicitante: " _
          & str_solicitanteNM _
          & "</td></tr><tr><td>End.: " _
          & str_endereco _
          & "</td></tr><tr><td>Bairro: " _
          & str_bairro _
          & "</td></tr><tr><td>Cidade: " _
          & str_municipio _
          & "</td></tr><tr><td>CEP: " _
          & str_cep _
          & "</td></tr><tr><td>Ponto de Referência: " _
          & str_referenciaDS _
          & "</td></tr></table></div></div>"

      'DADOS COMPLEMENTARES
      strCab = strCab & "<div class='rows'><div class='controle-acesso-box-full'><h2>INFORMAÇÕES COMPLEMENTARES</h2>" _
              & "<table class='border-print' width='100%' border='0' cellspacing='0' cellpadding='0'>" _
              & "<tr><td width='50%'>Tipo de Ligação: " _
              & str_ligacaoTPDS _
              & "</td><td width='50%'>&nbsp;</td></tr>" _
              & "<tr><td>Telefone do Solicitante: " _
              & str_telefone _
              & "</td><td>Origem da Ligação: " _
              & str_OrigemOcoDS _
              & " </td></tr>" _
              & "<tr><td>Queixa: " _
              & str_queixaDS _
              & "</td><td>  </td></tr>" _
              & "</table> </div></div>"

      'DADOS VITIMA*************************
      dr = cl_ficha.busca_vitima(str_ocorrenciaID)
      ' The victims wrapper is opened here, and each row of busca_vitima adds one nested table
      ' inside it.
      strCab = strCab & "<div class='rows'>" _
        & "<div class='controle-acesso-box-full'><h2>VÍTIMAS</h2>" _
        & "<div class='sty-table scroll-full-regumelantacao'>"
      'INICIO DO LOOP 
      For a As Integer = 0 To dr.Rows.Count - 1
        ' Consecutive rows for the same victim share a number, so IDs 7, 7, 9 display 1, 1, 2.
        ' Only the previous row is compared, so IDs 7, 9, 7 display 1, 2, 3.
        If dr.Rows(a).Item("vitimaID") = vitimaID Then

        Else
          icount = icount + 1
          vitimaID = dr.Rows(a).Item("vitimaID")
        End If
        ' Each free-text column is encoded cell by cell, and the integer icount is concatenated as
        ' its digits.
        strCab = strCab & "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>" _
        & "<tr><td align='center' class='numero-vimitas'><p class='numero-vitima'>" _
        & icount _
        & "</p>" _
        & "Vitima" _
        & "</td><td style='padding:0;'><table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>" _
        & "<tr><td>Nome: " _
        & Server.HtmlEncode(dr.Rows(a).Item("VitimaNM").ToString) _
        & "</td>" _
        & "<td>Idade: " _
        & Server.HtmlEncode(dr.Rows(a).Item("Idade").ToString) _
        & " " _
        & Server.HtmlEncode(dr.Rows(a).Item("IdadeTPDS").ToString) _
        & "</td>" _
        & "<td>Sexo: " _
        & Server.HtmlEncode(dr.Rows(a).Item("sexoDS").ToString) _
        & "</td></tr>" _
        & "<tr>" _
        & "<td>Classificação: " _
        & Server.HtmlEncode(dr.Rows(a).Item("ClassifVitimaDS").ToString) _
        & "</td>" _
        & "<td>CNS: " _
        & Server.HtmlEncode(dr.Rows(a).Item("CNS").ToString) _
        & "</td>" _
        & "<td>Documento: " _
        & Server.HtmlEncode(dr.Rows(a).Item("DOCUMENTONM").ToString) _
        & "</td>" _
        & "</tr>" _
        & "<tr>" _
        & "<td colspan='3'>Endereço: " _
        & Server.HtmlEncode(dr.Rows(a).Item("endereco").ToString) _
        & "</td>" _
        & "</tr>" _
        & "</table></td></tr></table>"
      Next
      'FIM DO LOOP
      strCab = strCab & "</div></div></div>"
      '*************************************

      dr.Clear()
      ' Resetting both counters makes the next numbered section start again at victim 1.
      icount = 0
      vitimaID = 0

      '##############################
      'AVALIAÇÃO MÉDICA NÃO ESTRUTURADA
      If strProfTP = "MEDICO" Or strProfTP = "ADM" Then
        dr = cl_ficha.Busca_Avaliacao_Medica(str_ocorrenciaID)
        strCab = strCab & " <div class='rows'>" _
          & "<div class='controle-acesso-box-full'><h2>AVALIAÇÃO NÃO ESTRUTURADA</h2>" _
          & "<div class='sty-table scroll-full-regumelantacao'>"
        For a As Integer = 0 To dr.Rows.Count - 1
          ' Victims are grouped the same way as in the victims section, following the row order of
          ' the assessment lookup.
          If dr.Rows(a).Item("vitimaID") = vitimaID Then
          Else
            icount = icount + 1
            vitimaID = dr.Rows(a).Item("vitimaID")
          End If
          ' DTHR is formatted to the second, unlike the minute precision used for the other
          ' formatted dates.
          strCab = strCab & "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>" _
          & "<tr><td align='center' class='numero-vimitas'><p class='numero-vitima'>" _
          & icount _
          & " </p>" _
          & "Vítima" _
          & "</td>" _
          & "<td style='padding:0;'><table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>" _
          & "<tr><td>Profissional:" _
          & Server.HtmlEncode(dr.Rows(a).Item("OperadorNM").ToString) _
          & "</td><td>Data/Hora: " _
          & Format(dr.Rows(a).Item("DTHR"), "dd/MM/yyyy HH:mm:ss") _
          & "</td>" _
          & "</tr><tr><td colspan='2'>Avaliação: " _
          & Server.HtmlEncode(dr.Rows(a).Item("AVALICAO").ToString) _
          & "</td></tr></table></td></tr></table>"
        Next
        strCab = strCab & "</div></div></div>"
        dr.Clear()
        ' Counters are reset before the structured section, although that section numbers victims
        ' by position instead.
        icount = 0
        vitimaID = 0
        'AVALIAÇÃO MÉDICA ESTRUTURADA
        strCab = strCab & "<div class='rows'>" _
              & "<div class='controle-acesso-box-full'><h2>AVALIAÇÃO ESTRUTURADA</h2>" _
              & "<div class='sty-table scroll-full-regumelantacao'>"
        Dim dv_vitima As DataTable
        ' The structured assessment loops over the victims from seleciona_vitima and numbers each
        ' by its position (d + 1), so its numbering follows that table's row order and ignores
        ' icount.
        dv_vitima = cl_ficha.seleciona_vitima(str_ocorrenciaID)
        For d As Integer = 0 To dv_vitima.Rows.Count - 1
          Dim str_vitimaID As String = dv_vitima.Rows(d).Item("vitimaID").ToString
          ' The questionnaire lookup for this victim yields the rows that become table rows under
          ' the thirteen-column header that follows.
          dr = cl_ficha.seleciona_ficha_questionario(str_ocorrenciaID, str_vitimaID)
          strCab = strCab & " <table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>" _
          & "<tr><td align='center' class='numero-vimitas'><p class='numero-vitima'>" _
          & d + 1 _
          & "</p>" _
          & "Vítima" _
          & "</td>" _
          & "<td style='padding:0;'><table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>" _
          & "<tr><th>A</th><th>Estado Conciê.</th><th>Pulso</th><th>Col. Pele</th><th >Respiração</th><th>PA Ini</th><th>PA Fim</th><th>FC</th><th>FR</th><th>Glasgow</th><th>Temp</th><th>Glicemia</th><th>Escore Trauma</th></tr>"

          For x As Integer = 0 To dr.Rows.Count - 1
            Dim str_TPAMBIENTE As String = dr.Rows(x).Item("TPAMBIENTEID").ToString
            ' TPAMBIENTEID values 1, 2 and 3 become the letters D, L and T in column A; any other
            ' value is shown as its own text. The comparison converts the string to a number.
            If str_TPAMBIENTE = 1 Then
              str_TPAMBIENTE = "D"
            ElseIf str_TPAMBIENTE = 2 Then
              str_TPAMBIENTE = "L"
            ElseIf str_TPAMBIENTE = 3 Then
              str_TPAMBIENTE = "T"
            End If
            strCab = strCab & "<tr><td>" & Server.HtmlEncode(str_TPAMBIENTE) & " </td>"
            ' Sections 202 to 213 fill the twelve columns after A, in header order. Each call must
            ' return a row, because Rows(0) is read without a count check.
            Dim strSECAO As String = "202"
            Dim dr2 As DataTable
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            ' Sections 202 to 205 display the ALTERNATIVADS column of the answer row.
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "203"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "204"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "205"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "206"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            ' From section 206 onward, the cell shows the PERGUNTATX column of the answer row
            ' instead of ALTERNATIVADS.
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "207"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "208"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "209"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "210"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "211"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "212"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            strSECAO = "213"
            dr2 = cl_ficha.seleciona_resposta(str_ocorrenciaID, str_vitimaID, dr.Rows(x).Item("FichaNM"), strSECAO, dr.Rows(x).Item("TPAMBIENTEID").ToString)
            strCab = strCab & "<td>" & Server.HtmlEncode(dr2.Rows(0).Item("PERGUNTATX").ToString) & "</td>"
            dr2.Clear()
            ' The table row is closed after all twelve section cells, so each row holds thirteen
            ' cells, matching the header.
            strCab = strCab & "</tr>"
          Next
          strCab = strCab & "</table></td></tr></table>"
        Next
        strCab = strCab & "</div></div></div>"
        ' By this point dr holds only the questionnaire table of the last victim in the loop;
        ' clearing it gives the next section an empty starting point.
        dv_vitima.Clear()
        dr.Clear()
      End If


      '########################
      'DECISÃO TECNICA

      strCab = strCab & "<div class='rows'>" _
      & "<div class='controle-acesso-box-full'><h2>DECISÃO TÉCNICA</h2>" _
      & "<div class='sty-table scroll-full-regumelantacao'>"
      ' The technical decision section renders for every professional type, unlike the assessment
      ' and conduct sections.
      dr = cl_ficha.Busca_Decisao_Tecnica(str_ocorrenciaID)
      ' When the lookup returns no rows, only the heading and an empty wrapper appear.
      If dr.Rows.Count > 0 Then
        For a As Integer = 0 To dr.Rows.Count - 1
          If dr.Rows(a).Item("vitimaID") = vitimaID Then
          Else
            icount = icount + 1
            vitimaID = dr.Rows(a).Item("vitimaID")
          End If
          ' Each row shows three stages (decision, destination and intercurrence), each with its
          ' own operator and timestamp; the same STATUS column is printed in all three. Timestamps
          ' are converted with ToString, so their format follows the server culture rather than
          ' the fixed patterns used elsewhere.
          strCab = strCab & "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>" _
          & "<tr>" _
          & "<td align='center' class='numero-vimitas'><p class='numero-vitima'>" & icount & "</p>Vítima</td>" _
          & "<td style='padding:0;'><table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>" _
          & "<tr><td>Profissional: " _
          & Server.HtmlEncode(dr.Rows(a).Item("OPERADOR_DECISAO").ToString) _
          & "</td> " _
          & "<td>Data/Hora: " _
          & Server.HtmlEncode(dr.Rows(a).Item("DTHR_DECISAO_GESTORAID").ToString) _
          & "</td><td>Situação: " _
          & Server.HtmlEncode(dr.Rows(a).Item("STATUS").ToString) _
          & "</td></tr><tr><td colspan='3'>Decisão: " _
          & Server.HtmlEncode(dr.Rows(a).Item("TRANSPORTE").ToString) _
          & "</td></tr>" _
          & "<tr><td>Profissional: " _
          & Server.HtmlEncode(dr.Rows(a).Item("OPERADOR_DESTINO").ToString) _
          & "</td> " _
          & "<td>Data/Hora: " _
          & Server.HtmlEncode(dr.Rows(a).Item("DTHR_DESTINOID").ToString) _
          & "</td><td>Situação: " _
          & Server.HtmlEncode(dr.Rows(a).Item("STATUS").ToString) _
          & "</td></tr><tr><td colspan='3'>Destino:" _
          & Server.HtmlEncode(dr.Rows(a).Item("DESTINO").ToString) _
          & "</td></tr>" _
          & "<tr><td>Profissional: " _
          & Server.HtmlEncode(dr.Rows(a).Item("OPERADOR_INTERCORRENCIA").ToString) _
          & "</td> " _
          & "<td>Data/Hora: " _
          & Server.HtmlEncode(dr.Rows(a).Item("DTHR_INTERCORRENCIAID").ToString) _
          & "</td><td>Situação: " _
          & Server.HtmlEncode(dr.Rows(a).Item("STATUS").ToString) _
          & "</td></tr><tr><td colspan='3'>Intercor" _
          & "rência:" _
          & Server.HtmlEncode(dr.Rows(a).Item("INTERCORRENCIA").ToString) _
          & "</td>" _
          & "</tr>" _
          & "<tr><td colspan='3'>Observação: " _
          & Server.HtmlEncode(dr.Rows(a).Item("OBSERVACAO").ToString) _
          & "</td></tr></table>" _
          & "</td></tr></table>"
        Next

      End If
      ' The wrapper is closed whether or not any rows were found, keeping the markup balanced.
      strCab = strCab & "</div></div></div>"
      dr.Clear()
      ' Counters are reset so that the conduct section numbers its victims from 1.
      icount = 0
      vitimaID = 0
      'CONDUTA


      If strProfTP = "MEDICO" Or strProfTP = "ADM" Then
        ' The conduct section is shown only to MEDICO or ADM, the same gate used for the
        ' assessments.
        dr = cl_ficha.Busca_Conduta(str_ocorrenciaID)
        strCab = strCab & " <div class='rows'>" _
          & "<div class='controle-acesso-box-full'><h2>CONDUTA</h2>" _
          & "<div class='sty-table'>"
        For a As Integer = 0 To dr.Rows.Count - 1
          ' Consecutive conduct rows for the same victim share one number.
          If dr.Rows(a).Item("vitimaID") = vitimaID Then

          Else
            icount = icount + 1
            vitimaID = dr.Rows(a).Item("vitimaID")
          End If
          strCab = strCab & "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>" _
          & "<tr>" _
          & "<td align='center' class='numero-vimitas'><p class='numero-vitima'>" _
          & icount _
          & "</p>Vítima</td>" _
          & "<td style='padding:0;'><table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'><tr>" _
          & "<td>" _
          & " Veículo: " _
          & Server.HtmlEncode(dr.Rows(a).Item("VEICULODS").ToString) _
          & " " _
          & "</td><td>Data/Hora:" _
          & Server.HtmlEncode(dr.Rows(a).Item("DTHR_CONDUTA").ToString) _
          & "</td>" _
          & "</tr><tr><td colspan='2'>Observações Finais: " _
          & Server.HtmlEncode(dr.Rows(a).Item("OBS_MEDICO").ToString) _
          & "</td></tr></table>" _
          & "</td></tr></table>"
        Next
        strCab = strCab & "</div></div></div>"
        ' Clearing dr and resetting the counters here keeps the state consistent for the sections
        ' that follow.
        dr.Clear()
        icount = 0
        vitimaID = 0
      End If

      'VEICULOS 
      dr = cl_ficha.Busca_Movimentacao_Veiculo(str_ocorrenciaID)
      ' Vehicle rows are labelled with their own VEICULOSEQ value rather than a victim number, so
      ' this section neither uses nor resets icount and vitimaID.
      strCab = strCab & "  <div class='rows'>" _
        & "<div class='controle-acesso-box-full'><h2>MOVIMENTAÇÃO DE VEÍCULO</h2>" _
        & "<div class='sty-table'>"
      For a As Integer = 0 To dr.Rows.Count - 1
        ' All seven vehicle timestamps are converted with ToString and encoded, so their format
        ' follows the server culture.
        strCab = strCab & "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>" _
        & "<tr>" _
        & "<td align='center' class='numero-vimitas'><p class='numero-vitima'>" _
        & Server.HtmlEncode(dr.Rows(a).Item("VEICULOSEQ").ToString) _
        & "</P>SEQ</td>" _
        & "<td style='padding:0;'><table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>" _
        & "<tr>" _
        & "<td>Veículo:" _
        & Server.HtmlEncode(dr.Rows(a).Item("VEICULODS").ToString) _
        & "</td>" _
        & "<td>Data/Hora Envio Equipe:" _
        & Server.HtmlEncode(dr.Rows(a).Item("ENVIOEQUIPEDT").ToString) _
        & "</td></tr>" _
        & "<tr><td>Dt./Hr. Saída Base: " _
        & Server.HtmlEncode(dr.Rows(a).Item("SAIDABASEDT").ToString) _
        & "</td>" _
        & "<td>Dt./Hr. Chegada Local: " _
        & Server.HtmlEncode(dr.Rows(a).Item("CHEGADALOCALDT").ToString) _
        & "</td></tr>" _
        & "<tr><td>Dt./Hr. Saída Local: " _
        & Server.HtmlEncode(dr.Rows(a).Item("SAIDALOCALDT").ToString) _
        & "</td>" _
        & "<td>Dt./Hr. Chegada Destino: " _
        & Server.HtmlEncode(dr.Rows(a).Item("CHEGADADESTINODT").ToString) _
        & "</td></tr>" _
        & "<tr><td>Dt./Hr. Saída Destino: " _
        & Server.HtmlEncode(dr.Rows(a).Item("RETORNODESTINODT").ToString) _
        & "</td>" _
        & "<td>Dt./Hr. Chegada Base:" _
        & Server.HtmlEncode(dr.Rows(a).Item("CHEGADABASEDT").ToString) _
        & "</td>" _
        & "</tr>" _
        & "</table></td></tr></table>"
      Next
      strCab = strCab & "</div></div></div>"
      dr.Clear()

      'MOVIMENTACAO OCORRENCIA
      dr = cl_ficha.Busca_Movimentacao_Ocorrencia(str_ocorrenciaID)
      ' The internal movement section is a single table with a header row; each row of the lookup
      ' adds one row to it.
      strCab = strCab & " <div class='rows'>" _
        & "<div class='controle-acesso-box-full'> <h2>MOVIMENTAÇÃO INTERNA DA OCORRÊNCIA</h2>" _
        & "<div class='sty-table'>" _
        & "<table class='tabela-regulamentacao' border='0' cellspacing='0' cellpadding='0'><thead><tr>" _
        & "<th> </th>" _
        & "<th>Efetuado pelo Profissional</th>" _
        & "<th>Data / Hora</th>" _
        & "<th>Origem</th>" _
        & "<th>Destino</th>" _
        & "</tr></thead>"
      For a As Integer = 0 To dr.Rows.Count - 1
        ' DATA goes through Format with a minute-precision pattern, while the other columns are
        ' encoded text.
        strCab = strCab & "<tr>" _
        & "<td> </td> " _
        & "<td>" _
        & Server.HtmlEncode(dr.Rows(a).Item("EFETUADO").ToString) _
        & "</td>" _
        & "<td>" _
        & Format(dr.Rows(a).Item("DATA"), "dd/MM/yyyy HH:mm") _
        & "</td><td>" _
        & Server.HtmlEncode(dr.Rows(a).Item("ORIGEM").ToString) _
        & "</td><td>" _
        & Server.HtmlEncode(dr.Rows(a).Item("DESTINO").ToString) _
        & "</td></tr>"
      Next
      ' Closing tags for the table and its three wrapper divs end the last section of the report.
      strCab = strCab & "</table></div></div></div>"
      dr.Clear()

      ' A Literal in its default mode writes Text as it is, which is why every value was encoded
      ' when it was concatenated.
      ltl_Ficha.Text = strCab
    End If
  End Sub

End Class
