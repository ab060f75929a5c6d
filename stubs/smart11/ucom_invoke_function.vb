''=============================================================
''=== STAND-IN for the hospital system's COM component
''=== smart11.ucom_invoke_function, which cannot be had here.
''=== CreateObject in WSmobile's Sessao.uofInvoke finds this class by its full name when
''=== smart11.dll lies beside WSmobile.dll. It answers each "operacao" from the small data set
''=== in dados.txt and foto.png, plus what earlier calls in the same process added.
''=============================================================
Public Class ucom_invoke_function
    Private Const FormatoData As String = "yyyy-MM-dd HH:mm:ss"

    '' tabelas carregadas uma vez por processo
    Private Shared ReadOnly Tabelas As New Dictionary(Of String, List(Of String()))
    Private Shared ReadOnly Sessoes As New Dictionary(Of String, String)
    Private Shared ReadOnly Foto() As Byte

    Private ReadOnly Entrada As New Dictionary(Of String, Object)
    Private ReadOnly Saida As New Dictionary(Of String, String)

    Shared Sub New()
        Dim oAssembly = GetType(ucom_invoke_function).Assembly
        Using oLeitor As New IO.StreamReader(oAssembly.GetManifestResourceStream("dados.txt"))
            Do While oLeitor.Peek() >= 0
                Dim sLinha = oLeitor.ReadLine()
                If sLinha = "" OrElse sLinha.StartsWith("#") Then Continue Do
                Dim aCampos = sLinha.Split("|"c)
                Linhas(aCampos(0)).Add(aCampos.Skip(1).ToArray())
            Loop
        End Using
        '' aprazamentos: minutos a partir do inicio
        For Each aDose In Linhas("dose")
            If aDose(7) <> "" Then aDose(7) = DateTime.Now.AddMinutes(CDbl(aDose(7))).ToString(FormatoData)
        Next
        Using oFoto = oAssembly.GetManifestResourceStream("foto.png"), oBytes As New IO.MemoryStream()
            oFoto.CopyTo(oBytes)
            Foto = oBytes.ToArray()
        End Using
    End Sub

    Public Sub Add(ByVal chave As String, ByVal valor As Object)
        Entrada(chave) = valor
    End Sub

    Public Function [Get](ByVal nome As String) As String
        Dim sValor As String = Nothing
        Saida.TryGetValue(nome, sValor)
        Return sValor
    End Function

    Public Sub invoke(ByVal funcao As String, ByVal biblioteca As String)
        Saida("falha") = "N"
        Saida("mensagem") = "OK"
        Saida("erroCod") = "0"
        Saida("retorno") = ""
        SyncLock Tabelas
            Executar(Texto("operacao"))
        End SyncLock
    End Sub

    Private Sub Executar(ByVal operacao As String)
        Dim aPac() As String
        Select Case operacao
            Case "login"
                Dim aUsuario = Achar("usuario", 0, Texto("login"))
                If Texto("login") = "" OrElse Texto("senha") = "" Then
                    Falhar(2, "Informe login e senha.")
                ElseIf aUsuario Is Nothing OrElse aUsuario(1) <> Texto("senha") Then
                    Falhar(3, "Login ou senha inválidos.")
                Else
                    Saida("session") = Guid.NewGuid().ToString("N")
                    Saida("nomeUsuario") = aUsuario(2)
                    Sessoes(Saida("session")) = aUsuario(0)
                End If
            Case "current_session"
                Dim sLogin As String = Nothing
                If Sessoes.TryGetValue(Texto("session"), sLogin) AndAlso sLogin = Texto("login") Then
                    Saida("session") = Texto("session")
                Else
                    Falhar(4, "Sessão inválida.")
                End If
            Case "str_lista"
                Responder(Linhas("setor"))
            Case "pac_lista_internados"
                Responder(From p In Linhas("paciente") Where p(6) = Texto("str_cod") Select {p(0), p(8), p(1), p(7)})
            Case "pac_detalhes"
                aPac = Paciente()
                If aPac IsNot Nothing Then
                    Dim sArquivo = aPac(12)
                    If sArquivo <> "" Then IO.File.WriteAllBytes("C:\Smart\Temp\" & sArquivo, Foto)
                    Saida("mensagem") = "1"
                    Saida("retorno") = String.Join("|", aPac.Take(10).Concat({sArquivo, aPac(10)}))
                End If
            Case "pac_cid"
                aPac = Paciente()
                If aPac IsNot Nothing Then
                    Saida("mensagem") = "1"
                    Saida("cid") = aPac(11)
                End If
            Case "pac_anamnese"
                Responder(From a In Linhas("anamnese") Where a(0) = Texto("pac_reg") Select a.Skip(1).ToArray())
            Case "ctl_lista"
                Responder(From s In Linhas("sinais") Where s(0) = Texto("pac_reg"))
            Case "ctl_detalhes"
                Responder(From s In Linhas("sinais") Where s(0) = Texto("pac_reg") AndAlso s(1) = Texto("hsp_num") AndAlso s(2) = DataHora(Valor("dthrReg")))
            Case "ctl_add_sinaisVitais"
                Inserir("sinais", "Sinais vitais registrados.", Texto("pac_reg"), Numero("nInternacao"), Registro(), Numero("nTemp"),
                        Numero("nPlsRadial"), Numero("nTenArtSist"), Numero("nTenArtDias"), Numero("nPresArtMedia"), Numero("nFrqResp"),
                        Numero("nPresVenCentral"), Numero("nPresCapPulm"), Numero("nDebCard"), Numero("nGlicosuria"),
                        Numero("nGlicDig"), Numero("nPresIntraCran"))
            Case "liq_lista"
                Responder(Linhas("liquido"))
            Case "bhd_lista"
                Responder(From b In Linhas("bhd") Where b(0) = Texto("pac_reg"))
            Case "bhd_detalhes"
                Responder(From b In Linhas("bhd") Where b(0) = Texto("pac_reg") AndAlso b(1) = Texto("hsp_num") AndAlso b(3) = Texto("liq_cod") AndAlso b(6) = DataHora(Valor("dthrReg")))
            Case "ctl_add_bhd"
                Inserir("bhd", "Balanço hídrico registrado.", Texto("pac_reg"), Numero("nInternacao"), Texto("sTipoLiq"), Texto("sCodLiq"),
                        Numero("nQtdInLiq"), Numero("nQtdOutLiq"), Registro(), Texto("sObs"), DataHora(Valor("dtRegLancamento")))
            Case "pde_lista"
                If Valor("pde_num") IsNot Nothing Then
                    Responder(From d In Linhas("pde") Where d(0) = Texto("pde_num"))
                Else
                    Responder(From d In Linhas("pde") Where d(1) = Texto("pac_reg"))
                End If
            Case "ctl_add_pde"
                Inserir("pde", "Protocolo de enfermagem registrado.", CStr(Linhas("pde").Count + 1), Texto("pac_reg"), Numero("nInternacao"),
                        Numero("nNanCod"), Texto("sDescr"), Texto("sStatus"))
            Case "pgt_lista"
                Responder(Linhas("pgt"))
            Case "bul_lista"
                Responder(From m In Linhas("medicamento") Select m.Take(3).ToArray())
            Case "bul_detalhes"
                Responder(From m In Linhas("medicamento") Where m(0) = Texto("bul_med") Select m.Take(3).ToArray())
            Case "mat_codBarra"
                Responder(From m In Linhas("medicamento") Where m(3) = Texto("sCodBarra") Select m.Take(3).ToArray())
            Case "apl_pac_lista"
                Responder(Aplicacoes(Function(d, p) Aprazada(d) AndAlso p(0) = Texto("pac_reg")))
            Case "apl_str_lista"
                Responder(Aplicacoes(Function(d, p) Aprazada(d) AndAlso p(6) = Texto("str_cod")))
            Case "apl_n_apraz_str"
                Responder(Aplicacoes(Function(d, p) d(7) = "" AndAlso d(8) = "" AndAlso p(6) = Texto("str_cod")))
            Case "apl_ok_pac_lista"
                Responder(Aplicacoes(Function(d, p) d(8) <> "" AndAlso p(0) = Texto("pac_reg")))
            Case "aplic_medicamento"
                Dim aDose = Linhas("dose").FirstOrDefault(Function(d) d(0) = Texto("nMedicAssoc") AndAlso d(1) = Texto("pac_reg") AndAlso d(8) = "")
                If aDose Is Nothing Then
                    Falhar(6, "Aplicação não encontrada para o paciente.")
                Else
                    aDose(8) = DateTime.Now.ToString(FormatoData)
                    Saida("mensagem") = "Aplicação registrada."
                End If
            Case Else
                Falhar(9, "Operação desconhecida: " & operacao)
        End Select
    End Sub

    Private Shared Function Linhas(ByVal tabela As String) As List(Of String())
        If Not Tabelas.ContainsKey(tabela) Then Tabelas(tabela) = New List(Of String())
        Return Tabelas(tabela)
    End Function

    Private Shared Function Achar(ByVal tabela As String, ByVal campo As Integer, ByVal valor As String) As String()
        Return Linhas(tabela).FirstOrDefault(Function(l) l(campo) = valor)
    End Function

    Private Function Paciente() As String()
        Dim aPac = Achar("paciente", 0, Texto("pac_reg"))
        If aPac Is Nothing Then Falhar(5, "Paciente não encontrado.")
        Return aPac
    End Function

    '' cada insercao confere o paciente antes de gravar
    Private Sub Inserir(ByVal tabela As String, ByVal mensagem As String, ByVal ParamArray campos() As String)
        If Paciente() IsNot Nothing Then
            Linhas(tabela).Add(campos)
            Saida("mensagem") = mensagem
        End If
    End Sub

    '' doses com paciente e medicamento: os 13 campos de AplicacaoMedicamento
    Private Function Aplicacoes(ByVal filtro As Func(Of String(), String(), Boolean)) As IEnumerable(Of String())
        Return From d In Linhas("dose"), p In Linhas("paciente"), m In Linhas("medicamento")
               Where d(1) = p(0) AndAlso d(2) = m(0) AndAlso filtro(d, p)
               Select {p(0), p(8), p(1), p(7), d(0), m(0), m(1), d(3), d(4), d(5), d(6), d(7), d(8)}
    End Function

    '' pendente e aprazada antes de agora mais "minutos" (as atrasadas tambem)
    Private Function Aprazada(ByVal dose() As String) As Boolean
        Return dose(8) = "" AndAlso dose(7) <> "" AndAlso
            DateTime.ParseExact(dose(7), FormatoData, CultureInfo.InvariantCulture) <= DateTime.Now.AddMinutes(CDbl(Numero("minutos")))
    End Function

    Private Sub Responder(ByVal linhas As IEnumerable(Of String()))
        Saida("retorno") = String.Join("§", linhas.Select(Function(l) String.Join("|", l)))
    End Sub

    Private Sub Falhar(ByVal codigo As Integer, ByVal mensagem As String)
        Saida("falha") = "S"
        Saida("erroCod") = CStr(codigo)
        Saida("mensagem") = mensagem
    End Sub

    Private Function Valor(ByVal chave As String) As Object
        Dim oValor As Object = Nothing
        Entrada.TryGetValue(chave, oValor)
        Return oValor
    End Function

    Private Function Texto(ByVal chave As String) As String
        Return If(CStr(Valor(chave)), "")
    End Function

    '' campos numericos nunca vazios
    Private Function Numero(ByVal chave As String) As String
        Return If(Texto(chave) = "", "0", Texto(chave))
    End Function

    '' data e hora de registro num so formato, para que a lista e os detalhes se encontrem
    Private Function DataHora(ByVal valor As Object) As String
        Dim dData As DateTime
        If TypeOf valor Is DateTime Then Return CDate(valor).ToString(FormatoData)
        If DateTime.TryParse(CStr(valor), CultureInfo.InvariantCulture, DateTimeStyles.None, dData) Then Return dData.ToString(FormatoData)
        Return If(CStr(valor), "")
    End Function

    Private Function Registro() As String
        If Texto("dthrReg") <> "" Then Return DataHora(Valor("dthrReg"))
        If Texto("dtControle") <> "" Then Return DataHora(Valor("dtControle"))
        Return DateTime.Now.ToString(FormatoData)
    End Function

End Class
