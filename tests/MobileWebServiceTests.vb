' Each test calls MobileWebService as the ASP.NET host does; the backend is the smart11 stand-in.
Public Class MobileWebServiceTests
    ''' <summary>
    ''' xUnit creates a fresh instance of this class for every test, so each test calls its own
    ''' service object.
    ''' </summary>
    Private ReadOnly Servico As New MobileWebService

    ''' <summary>
    ''' For a JSON object DeserializeObject returns a dictionary keyed by field name, which is
    ''' returned here typed as such.
    ''' </summary>
    Private Shared Function Json(ByVal texto As String) As Dictionary(Of String, Object)
        Return New JavaScriptSerializer().DeserializeObject(texto)
    End Function

    Private Shared Function Itens(ByVal texto As String) As Object()
        ' Error replies may carry a null ItemRetorno; this turns it into an empty array so callers
        ' can count or assert Empty without a null check.
        Return If(Json(texto)("ItemRetorno"), New Object() {})
    End Function

    ''' <summary>
    ''' Logs in with the account the tests treat as valid and returns only the session token.
    ''' </summary>
    Private Function Entrar() As String
        Return Json(Servico.Autenticar("enf.ana", "1234"))("sessao")
    End Function

    <Fact>
    Public Sub Autenticar_DaSessaoQueOsMetodosAceitam()
        Dim r = Json(Servico.Autenticar("enf.ana", "1234"))
        Assert.False(r("erro"))
        Assert.Equal("Ana Souza", r("nome"))
        ' The token is checked by using it: listing sectors under it must succeed and return two
        ' items.
        Dim s = Json(Servico.ListarSetores(r("sessao")))
        Assert.False(s("erro"))
        Assert.Equal(2, s("ItemRetorno").Length)
    End Sub

    <Fact>
    Public Sub Autenticar_SenhaErradaOuVazia_Falha()
        ' Both a wrong and an empty password must give an error with a nonzero code and no
        ' session.
        For Each senha In {"errada", ""}
            Dim r = Json(Servico.Autenticar("enf.ana", senha))
            Assert.True(r("erro"))
            Assert.NotEqual(0, r("codigoErro"))
            Assert.Null(r("sessao"))
        Next
    End Sub

    <Fact>
    Public Sub TokenNaoEmitido_ErroSemLinhas()
        Dim adulterado = Entrar().ToCharArray()
        ' Setting the third character to A, or to B when it already is A, yields a token differing
        ' from the issued one in exactly one place.
        adulterado(2) = If(adulterado(2) = "A"c, "B"c, "A"c)
        ' Neither a made-up string nor a near copy of a real token may list patients; the reply
        ' must be an error with no items.
        For Each token In {"token-invalido", New String(adulterado)}
            Dim texto = Servico.ListarPacientesInternados(token, "UTI")
            Assert.True(Json(texto)("erro"))
            Assert.Empty(Itens(texto))
        Next
    End Sub

    <Fact>
    Public Sub SetoresEPacientesInternados()
        Dim s = Entrar()
        Assert.Equal({"UTI", "CLM"}, Itens(Servico.ListarSetores(s)).Select(Function(i) CStr(i("Codigo"))))
        Dim p = Itens(Servico.ListarPacientesInternados(s, "UTI"))
        ' Assert.Equal on sequences also checks order, so the UTI patients must come back as 1001
        ' then 1002.
        Assert.Equal({1001L, 1002L}, p.Select(Function(i) CLng(i("Paciente"))))
        Assert.Equal(5001, p(0)("Internamento"))
    End Sub

    <Fact>
    Public Sub PacienteDetalhesDiagnosticoEAnamnese()
        Dim s = Entrar()
        Dim p = Itens(Servico.DetalhesPaciente(s, 1001))(0)
        Assert.Equal("Maria das Graças Lima", p("Nome"))
        ' The serializer gives the photo bytes as an array of numbers; the first four are compared
        ' to show the image bytes came through.
        Assert.Equal({137, 80, 78, 71}, CType(p("Foto"), Object()).Take(4).Select(Function(b) CInt(b)))
        Assert.Empty(Itens(Servico.DetalhesPaciente(s, 9999)))
        ' paciente sem foto: os dados vêm sem ela
        Assert.Null(Itens(Servico.DetalhesPaciente(s, 1003))(0)("Foto"))
        Assert.Equal("I21.0", Itens(Servico.DiagnosticoPaciente(s, 1001))(0)("Cid"))
        ' "@" e valor vazio ficam de fora
        Dim a As Dictionary(Of String, Object) = Itens(Servico.SelecionarAnamnese(s, 1001))(0)
        Assert.Equal({"Queixa principal", "Alergias"}, a.Keys)
        Assert.Equal("Dipirona", a("Alergias"))
    End Sub

    <Fact>
    Public Sub SinaisVitais_InserirListarDetalhar()
        Dim s = Entrar()
        ' Unmeasured readings are passed as Nothing; reading back systolic pressure, temperature
        ' and digital glycemia shows the positional arguments landed in the right fields.
        Dim r = Json(Servico.InserirSinaisVitais(s, 1002, 5002, 37, 88, 120, 80, 93, 18, Nothing, Nothing, Nothing, Nothing, 110, Nothing, Nothing, 97, 88, Nothing, 2, 70.5, "DD", "A", Nothing, Nothing, Nothing, "2026-12-15 10:00", Nothing, Nothing))
        Assert.False(r("erro"))
        ' Single fails if patient 1002 has any other vital-sign record, so no other test inserts
        ' for this patient.
        Dim v = Itens(Servico.ListarSinaisVitais(s, 1002)).Single()
        Assert.Equal(120, v("TensaoArterialSistolica"))
        ' The registration time from the list is sent back unchanged, so the detail lookup must
        ' match the form the list returned.
        Dim d = Itens(Servico.DetalhesSinaisVitais(s, 1002, 5002, v("dataHoraRegistro"))).Single()
        Assert.Equal(37, d("Temperatura"))
        Assert.Equal(110, d("GlicemiaDigital"))
        Assert.Equal(5, Itens(Servico.ListarDecubitos(s)).Length)
        Assert.Equal(6, Itens(Servico.ListarNiveisConsciencia(s)).Length)
    End Sub

    <Fact>
    Public Sub BalancoHidrico_InserirListarDetalhar()
        Dim s = Entrar()
        Assert.Contains(Itens(Servico.ListarLiquidos(s)), Function(l) l("Codigo") = "SF09" AndAlso l("Tipo") = "E")
        ' The registration time is given as a DateTime object rather than text, and the output
        ' quantity as Nothing.
        Dim r = Json(Servico.InserirBalancoHirico(s, 1003, 5003, "E", "SF09", 500, Nothing, New DateTime(2026, 12, 15, 8, 0, 0), "infusão", Nothing))
        Assert.False(r("erro"))
        Dim b = Itens(Servico.ListarBalancosHidricos(s, 1003)).Single()
        Assert.Equal(500, b("QuantidadeEntrada"))
        ' Details need patient, admission, liquid code and registration time together; the time
        ' again comes straight from the list reply.
        Dim d = Itens(Servico.DetalhesBalancoHidrico(s, 1003, 5003, "SF09", b("dataHoraRegistro"))).Single()
        Assert.Equal("infusão", d("Observacao"))
    End Sub

    <Fact>
    Public Sub ProtocoloEnfermagem_InserirListarDetalhar()
        Dim s = Entrar()
        Dim r = Json(Servico.InserirProtocoloEnfermagem(s, 1001, 5001, 42, "obs", "A", "1", "D", "10", "I21.0", Nothing, "Dor aguda", "estável"))
        Assert.False(r("erro"))
        Dim p = Itens(Servico.ListarProblemasDiagnosticosEnfermagem(s, 1001)).Single()
        Assert.Equal(42, p("CodigoNanda"))
        Assert.Empty(Itens(Servico.ListarProblemasDiagnosticosEnfermagem(s, 1002)))
        ' The Numero read from the list is the key for the detail call.
        Assert.Equal("Dor aguda", Itens(Servico.DetalhesProblemasDiagnosticosEnfermagem(s, p("Numero"))).Single()("Descricao"))
        Assert.Equal(9, Itens(Servico.ListarFugulin(s)).Length)
    End Sub

    <Fact>
    Public Sub Medicamentos_ListarDetalharCodigoDeBarras()
        Dim s = Entrar()
        Assert.Equal(4, Itens(Servico.ListarMedicamentos(s)).Length)
        Assert.Equal("Ceftriaxona 1 g", Itens(Servico.DetalhesMedicamento(s, "CEF1G")).Single()("Nome"))
        Assert.Equal("INS100", Itens(Servico.SelecionarMedicamento(s, "7891234560036")).Single()("Codigo"))
        Assert.Empty(Itens(Servico.SelecionarMedicamento(s, "000")))
    End Sub

    <Fact>
    Public Sub Aplicacoes_ListarEAplicar()
        Dim s = Entrar()
        ' Reduces a reply to its MedicamentoAssociado values so dose lists compare as plain Long
        ' arrays.
        Dim Doses = Function(texto As String) Itens(texto).Select(Function(i) CLng(i("MedicamentoAssociado"))).ToArray()
        Assert.Equal({1L, 2L}, Doses(Servico.ListarAplicacoesPaciente(s, 1001, 60)))
        Assert.Equal({1L, 5L}, Doses(Servico.ListarAplicacoesSetor(s, "UTI", 0)))
        Assert.Equal({4L}, Doses(Servico.ListarAplicacoesNaoAprazadasSetor(s, "UTI")))
        ' Applying dose 2 must move it out of the pending list and into the applied list, as the
        ' next two asserts check.
        Assert.False(Json(Servico.AplicarMedicamento(s, 1001, 2))("erro"))
        Assert.Equal({2L}, Doses(Servico.ListarAplicacoesOkPaciente(s, 1001)))
        Assert.Equal({1L}, Doses(Servico.ListarAplicacoesPaciente(s, 1001, 60)))
    End Sub

    <Fact>
    Public Sub PacienteOuDoseDesconhecidos_Falham()
        Dim s = Entrar()
        ' Each of these must fail: a dose the patient lacks, a patient that does not exist, and a
        ' fluid balance for that unknown patient.
        For Each resposta In {Servico.AplicarMedicamento(s, 1001, 999), Servico.AplicarMedicamento(s, 9999, 1),
                              Servico.InserirBalancoHirico(s, 9999, 1, "E", "SF09", 1, Nothing, Nothing, "", Nothing)}
            Assert.True(Json(resposta)("erro"))
        Next
    End Sub
End Class
