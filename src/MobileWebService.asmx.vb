Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Web.Script.Services

''' <summary>
''' ScriptService lets browser script call these methods with JSON as well as SOAP. Each method
''' already returns a JSON string, so a script caller gets that text as a string inside the
''' framework's own JSON reply and has to parse it a second time.
''' </summary>
<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
<ScriptService()> _
Public Class MobileWebService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' JavaScriptSerializer throws InvalidOperationException when the output is longer than
    ''' MaxJsonLength, which defaults to 2,097,152 characters. Large lists, or the image bytes in
    ''' DetalhesPaciente, are the likeliest to reach it.
    ''' </summary>
    Private Function PassarJson(entrada As Object) As String
        ' A new serializer is created on every call, so no serializer state carries over between
        ' requests. The whole object graph is turned into one JSON text, including every
        ' ItemRetorno array and any null fields.
        Dim Serializador As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer
        Return Serializador.Serialize(entrada)
    End Function

    ''' <summary>
    ''' Credentials are checked only here. The session is built from login and senha, and the third
    ''' argument is a fixed literal that is the same for every caller.
    ''' </summary>
    <WebMethod(Description:="Login por nome de usuário e senha.")> _
    Public Function Autenticar(login As String, senha As String) As String

        ' The session is built from the credentials instead of a token, so this is the only method
        ' that does not take Identificacao.
        Dim AutenticacaoSessao As Sessao = New Sessao(login, senha, "0.0.0.0")

        ' RetornoAutenticacao carries the status trio (erro, mensagem, codigoErro) that every
        ' other reply has, plus nome, login and sessao for the authenticated user.
        Dim Retorno As New RetornoAutenticacao

        ' erro is the inverse of the session's bReturn flag. So a successful login serializes erro
        ' as false, and the three status fields are filled on both paths.
        Retorno.erro = Not AutenticacaoSessao.bReturn
        Retorno.mensagem = AutenticacaoSessao.sMsg
        Retorno.codigoErro = AutenticacaoSessao.nError

        ' nome, login and sessao are filled only when authentication succeeds. On failure the JSON
        ' carries only erro, mensagem and codigoErro.
        If Not Retorno.erro Then
            Retorno.nome = AutenticacaoSessao.sNome
            Retorno.login = AutenticacaoSessao.sLogin
            ' The session string placed in sessao is the only credential the reply hands back. The
            ' other web methods take a string argument named Identificacao and build their Sessao
            ' from it.
            Retorno.sessao = AutenticacaoSessao.sEncryptSessao
        End If

        ' Both the failure reply and the success reply pass through the same serializer. Fields
        ' that were never assigned go out with their default values, not omitted.
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Single balance entry for one patient, admission, liquid code and registration time. It
    ''' returns a Retorno of BalancoHidrico, usually with one item, but it parses the reply the same
    ''' way as the list methods.
    ''' </summary>
    <WebMethod(Description:="Detalhes de balanço hídrico do paciente.")> _
    Public Function DetalhesBalancoHidrico(Identificacao As String, Paciente As Int64, Internamento As Int64, Liquido As String, DataHoraRegistro As String) As String

        ' Untyped list of Parametros name/value pairs. The whole list is handed to uofInvoke in
        ' one call after all entries are added.
        Dim InstrucoesSql As New ArrayList

        ' Retorno(Of T) carries erro, mensagem and codigoErro plus an ItemRetorno array of T. The
        ' array stays Nothing unless it is filled below.
        Dim Retorno As New Retorno(Of BalancoHidrico)
        Dim conteudo As String
        ' Declared As Object, so every Get on it is resolved late, at run time. A misspelled key
        ' or method is not caught when the project is built.
        Dim construtor As Object

        ' Every method checks the session before it builds any parameters. An invalid session
        ' returns at once, so the backend operation is never invoked.
        Dim Sessao As Sessao = New Sessao(Identificacao)

        ' This is the first of two writes to erro. On the success path it is overwritten later
        ' from the backend's falha value.
        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The "operacao" value selects the backend operation, and the other names are the keys
        ' that operation reads. They must match exactly; renaming one here changes what is sent,
        ' not what is expected.
        InstrucoesSql.Add(New Parametros("operacao", "bhd_detalhes"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))
        InstrucoesSql.Add(New Parametros("hsp_num", Internamento))
        InstrucoesSql.Add(New Parametros("liq_cod", Liquido))
        InstrucoesSql.Add(New Parametros("dthrReg", DataHoraRegistro))

        ' One backend round trip. The returned object is read only through Get with string keys:
        ' retorno, mensagem, falha and erroCod.
        construtor = Sessao.uofInvoke(InstrucoesSql)
        ' The payload is read before the status keys, and it is parsed even when the backend
        ' reports a failure.
        conteudo = construtor.Get("retorno")

        ' Backend rows are separated by "§" and fields by "|". For example, "1|a§2|b" gives two
        ' records of two fields each. A record with fewer fields than the constructor reads throws
        ' IndexOutOfRangeException.
        If Not String.IsNullOrEmpty(conteudo) Then
            ' A trailing "§" adds an empty last record. For example, "1|a§" splits into "1|a" and
            ' "", and the empty record splits into one field, so reading its second field throws.
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ' The array is sized to the record count before filling, so it holds no empty slots.
            ' When retorno is empty or Nothing, ItemRetorno is left unset.
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)
            For i = 0 To STR_FIELDS.Length - 1
                ' Fields are positional. A "|" inside a value shifts every later field one place
                ' to the right without any error, as long as enough fields remain.
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' BalancoHidrico takes fields 0 to 8, so each record needs at least nine fields.
                ' Extra trailing fields are ignored.
                Retorno.ItemRetorno(i) = New BalancoHidrico(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8))
            Next
        End If


        ' The status fields are read after the rows are parsed. Any rows received are still
        ' returned when falha is "S", together with erro True.
        Retorno.mensagem = construtor.Get("mensagem")
        ' Only the exact value "S" marks a failure. Any other value leaves erro False.
        Retorno.erro = construtor.Get("falha") = "S"
        ' Assigned from a late-bound Get, so the value is converted to codigoErro's declared type
        ' at run time, not at build time.
        Retorno.codigoErro = construtor.Get("erroCod")

        ' The reply always has the status trio. ItemRetorno holds items only when retorno was
        ' non-empty.
        Return PassarJson(Retorno)

    End Function


    ''' <summary>
    ''' Looks up one medication by the string code in Medicamento and returns at most one item.
    ''' </summary>
    <WebMethod(Description:="Detalhes do medicamento.")> _
    Public Function DetalhesMedicamento(Identificacao As String, Medicamento As String) As String

        Dim InstrucoesSql As New ArrayList

        ' The generic argument Medicamento is the item class, while the parameter of the same name
        ' is the lookup key. Inside the method the parameter name shadows the class only in
        ' expressions.
        Dim Retorno As New Retorno(Of Medicamento)
        Dim conteudo As String
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        InstrucoesSql.Add(New Parametros("operacao", "bul_detalhes"))
        ' The key is sent under "bul_med", paired with operacao "bul_detalhes".
        InstrucoesSql.Add(New Parametros("bul_med", Medicamento))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        ' Only one record is expected here. The content is split on "|" alone, so a "§" in it
        ' would stay inside a field.
        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELD() As String
            ' An array with upper bound 0 has exactly one slot, which the next lines fill.
            Retorno.ItemRetorno = New Medicamento(0) {}
            STR_FIELD = conteudo.Split("|")
            ' A medication record needs at least three "|" fields. With "A|B", index 2 throws
            ' IndexOutOfRangeException.
            Retorno.ItemRetorno(0) = New Medicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2))
        End If


        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        ' Status is read from falha the same way as in the list methods, after the single item is
        ' built.
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Patient header lookup. It returns one Paciente item with an optional photo read from disk,
    ''' or no item when mensagem is not "1".
    ''' </summary>
    <WebMethod(Description:="Detalhes do paciente.")> _
    Public Function DetalhesPaciente(Identificacao As String, paciente As Int64) As String

        ' No conteudo variable is used here. The payload is read directly from Get("retorno")
        ' inside the success branch.
        Dim Retorno As New Retorno(Of Paciente)
        Dim construtor As Object

        Dim InstrucoesSql As New ArrayList
        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        InstrucoesSql.Add(New Parametros("operacao", "pac_detalhes"))
        InstrucoesSql.Add(New Parametros("pac_reg", paciente))


        construtor = Sessao.uofInvoke(InstrucoesSql)

        ' mensagem is stored first, because it doubles as the success flag tested next and as the
        ' text the client receives.
        Retorno.mensagem = construtor.Get("mensagem")

        ' Success is judged by mensagem being "1", not by falha. erro keeps the False set by the
        ' session check, and codigoErro is never taken from the backend.
        If Retorno.mensagem = "1" Then
            ' The VB Split function is used here, not String.Split. A Nothing or empty retorno
            ' yields a one-element array, and indexing campos(10) then throws.
            Dim campos() As String = Split(construtor.Get("retorno"), "|")
            ' cImg stays Nothing when no file is found, and the serializer writes it as null in
            ' the JSON.
            Dim cImg() As Byte
            ' Field 10 is a file name under a fixed local folder. When it is empty or the file is
            ' absent, the patient goes out without a picture.
            Dim sFoto As String = "C:\Smart\Temp\" & campos(10)
            If IO.File.Exists(sFoto) Then cImg = IO.File.ReadAllBytes(sFoto)
            ' The reply is built only after all twelve fields, indexes 0 to 11, are available.
            ' Fields past index 11 are ignored.
            Retorno.ItemRetorno = New Paciente(0) {}
            ' The image goes out as raw bytes inside the JSON, so the response size grows with the
            ' picture. See the MaxJsonLength limit in PassarJson.
            Retorno.ItemRetorno(0) = New Paciente(campos(0), campos(1), campos(2), campos(3), campos(4), campos(5), campos(6), campos(7), campos(8), campos(9), cImg, campos(11))
        End If

        ' The falha and erroCod keys are not read here, so a backend failure shows up only as a
        ' mensagem other than "1" with no item.
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Fetches the nursing protocol rows for one diagnosis number, using the same six-field
    ''' ProblemasDiagnosticosEnfermagem layout as ListarProblemasDiagnosticosEnfermagem.
    ''' </summary>
    <WebMethod(Description:="Detalhes do protocolo de enfermagem do paciente.")> _
    Public Function DetalhesProblemasDiagnosticosEnfermagem(Identificacao As String, CodigoDiagnostico As Int64) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of ProblemasDiagnosticosEnfermagem)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The diagnosis code is sent as "pde_num" under the same operation that
        ' ListarProblemasDiagnosticosEnfermagem uses with "pac_reg". The backend tells the two
        ' apart by which key is present.
        InstrucoesSql.Add(New Parametros("operacao", "pde_lista"))
        InstrucoesSql.Add(New Parametros("pde_num", CodigoDiagnostico))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)
            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Six fields, indexes 0 to 5, are read per record. Changing the backend's column
                ' order changes which property each value lands in.
                Retorno.ItemRetorno(i) = New ProblemasDiagnosticosEnfermagem(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5))
            Next
        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Vital-signs entry for a patient, admission and registration time. The time string is passed
    ''' as received, with no parsing.
    ''' </summary>
    <WebMethod(Description:="Detalhes de sinais vitais do paciente.")> _
    Public Function DetalhesSinaisVitais(identificacao As String, paciente As Int64, internamento As Int64, datahora As String) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of SinaisVitais)
        Dim conteudo As String
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' "ctl_detalhes" receives the same dthrReg key that InserirSinaisVitais writes, so a
        ' client can re-read an entry with the time string it stored.
        InstrucoesSql.Add(New Parametros("operacao", "ctl_detalhes"))
        InstrucoesSql.Add(New Parametros("pac_reg", paciente))
        InstrucoesSql.Add(New Parametros("hsp_num", internamento))
        InstrucoesSql.Add(New Parametros("dthrReg", datahora))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")


        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Each vital-signs record must carry at least fifteen "|" fields, indexes 0 to 14.
                ' The same layout is parsed in ListarSinaisVitais.
                Retorno.ItemRetorno(i) = New SinaisVitais(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8), STR_FIELD(9), STR_FIELD(10), STR_FIELD(11), STR_FIELD(12), STR_FIELD(13), STR_FIELD(14))
            Next
        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Diagnosis code lookup for one patient. It returns at most one DiagnosticoPaciente built from
    ''' a single value.
    ''' </summary>
    <WebMethod(Description:="Diagnóstico do paciente.")> _
    Public Function DiagnosticoPaciente(Identificacao As String, Paciente As Int64) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of DiagnosticoPaciente)
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        InstrucoesSql.Add(New Parametros("operacao", "pac_cid"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))

        construtor = Sessao.uofInvoke(InstrucoesSql)

        ' As in DetalhesPaciente, mensagem is both the reply text and the success test. falha and
        ' erroCod are not consulted.
        Retorno.mensagem = construtor.Get("mensagem")

        ' Success is judged by mensagem being "1", as in DetalhesPaciente. At most one item is
        ' returned, built from the separate "cid" key rather than from "retorno".
        If Retorno.mensagem = "1" Then
            ' Upper bound 0 gives one slot. When mensagem is not "1", ItemRetorno stays Nothing
            ' and erro stays False from the session check.
            ReDim Retorno.ItemRetorno(0)
            ' The item comes from Get("cid") as a whole value, with no "§" or "|" splitting, so a
            ' multi-part value reaches the constructor unchanged.
            Retorno.ItemRetorno(0) = New DiagnosticoPaciente(construtor.Get("cid"))
        End If

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Lists the doses already given to one patient, in the thirteen-field AplicacaoMedicamento
    ''' layout shared by the three other application list methods.
    ''' </summary>
    <WebMethod(Description:="Medicações já aplicadas no paciente.")> _
   Public Function ListarAplicacoesOkPaciente(Identificacao As String, Paciente As Int64) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of AplicacaoMedicamento)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The "_ok_" operation differs from ListarAplicacoesPaciente's "apl_pac_lista" and takes
        ' no minutos key.
        InstrucoesSql.Add(New Parametros("operacao", "apl_ok_pac_lista"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))

        ' The same parameter list is passed to uofInvoke on both lines. Only the second result is
        ' read.
        construtor = Sessao.uofInvoke(InstrucoesSql)
        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)
            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' The thirteen fields, indexes 0 to 12, must be present in each record, in the
                ' same order as in the other AplicacaoMedicamento parsers in this class.
                Retorno.ItemRetorno(i) = New AplicacaoMedicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8), STR_FIELD(9), STR_FIELD(10), STR_FIELD(11), STR_FIELD(12))
            Next
        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Lists doses due for one patient within a window given by Minutos.
    ''' </summary>
    <WebMethod(Description:="Medicações a aplicar no paciente.")> _
    Public Function ListarAplicacoesPaciente(Identificacao As String, Paciente As Int64, Minutos As Int64) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of AplicacaoMedicamento)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' Same parameter shape as ListarAplicacoesSetor except that pac_reg replaces str_cod.
        InstrucoesSql.Add(New Parametros("operacao", "apl_pac_lista"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))
        ' Minutos sets the look-ahead window for due doses, in minutes.
        InstrucoesSql.Add(New Parametros("minutos", Minutos))

        ' A single call here, unlike ListarAplicacoesOkPaciente.
        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Each record needs at least thirteen fields. A short record aborts the whole
                ' reply with an exception, not just that row.
                Retorno.ItemRetorno(i) = New AplicacaoMedicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8), STR_FIELD(9), STR_FIELD(10), STR_FIELD(11), STR_FIELD(12))
            Next

        End If



        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Minutos sets how far ahead scheduled doses are included. According to the description,
    ''' overdue doses are listed whatever its value.
    ''' </summary>
    <WebMethod(Description:="Listagem de pacientes com aplicações com aprazamento nos próximos x minutos ou com aplicações em atraso.")> _
    Public Function ListarAplicacoesSetor(Identificacao As String, Setor As String, Minutos As Int64) As String

        ' The parsed rows are AplicacaoMedicamento records, so the reply is one row per
        ' application, not one row per patient.
        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of AplicacaoMedicamento)
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The sector is sent as a string code under "str_cod". The same key is used by
        ' ListarAplicacoesNaoAprazadasSetor and ListarPacientesInternados.
        InstrucoesSql.Add(New Parametros("operacao", "apl_str_lista"))
        InstrucoesSql.Add(New Parametros("str_cod", Setor))
        InstrucoesSql.Add(New Parametros("minutos", Minutos))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        ' Declared here rather than at the top of the method. The behavior is the same as the
        ' other methods.
        Dim conteudo As String = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                Retorno.ItemRetorno(i) = New AplicacaoMedicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8), STR_FIELD(9), STR_FIELD(10), STR_FIELD(11), STR_FIELD(12))
            Next

        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)
    End Function

    ''' <summary>
    ''' Lists the applications in a sector that have no scheduled time. It takes no time window.
    ''' </summary>
    <WebMethod(Description:="Listagem de pacientes com aplicações não aprazadas.")> _
    Public Function ListarAplicacoesNaoAprazadasSetor(Identificacao As String, Setor As String) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of AplicacaoMedicamento)
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' Only the sector code accompanies the operation name.
        InstrucoesSql.Add(New Parametros("operacao", "apl_n_apraz_str"))
        InstrucoesSql.Add(New Parametros("str_cod", Setor))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        Dim conteudo As String = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' The same thirteen-field layout as the other application lists, so the client can
                ' reuse one parser for all four methods.
                Retorno.ItemRetorno(i) = New AplicacaoMedicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8), STR_FIELD(9), STR_FIELD(10), STR_FIELD(11), STR_FIELD(12))
            Next

        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)
    End Function

    ''' <summary>
    ''' Full fluid-balance history for one patient. The rows use the nine-field BalancoHidrico
    ''' layout also used by DetalhesBalancoHidrico.
    ''' </summary>
    <WebMethod(Description:="Histórico de balanços hídricos do paciente.")> _
    Public Function ListarBalancosHidricos(Identificacao As String, Paciente As Int64) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of BalancoHidrico)
        Dim conteudo As String
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' Only the patient key is sent. No admission or time filter is sent with "bhd_lista".
        InstrucoesSql.Add(New Parametros("operacao", "bhd_lista"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                Retorno.ItemRetorno(i) = New BalancoHidrico(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8))
            Next

        End If



        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Reference list of liquids. Apart from the session, it needs no input.
    ''' </summary>
    <WebMethod(Description:="Listagem de líquidos.")> _
    Public Function ListarLiquidos(Identificacao As String) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of Liquido)
        Dim construtor As Object
        Dim conteudo As String


        Dim Sessao As Sessao = New Sessao(Identificacao)


        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The operation name is the only parameter.
        InstrucoesSql.Add(New Parametros("operacao", "liq_lista"))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Five fields per liquid, indexes 0 to 4.
                Retorno.ItemRetorno(i) = New Liquido(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4))
            Next

        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Full medication catalogue in the same three-field Medicamento shape returned by
    ''' DetalhesMedicamento and SelecionarMedicamento.
    ''' </summary>
    <WebMethod(Description:="Listagem de medicamentos.")> _
    Public Function ListarMedicamentos(Identificacao As String) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of Medicamento)
        Dim construtor As Object
        Dim conteudo As String


        Dim Sessao As Sessao = New Sessao(Identificacao)


        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The operation name is the only parameter, so the whole catalogue comes back in one
        ' retorno string. Its size counts against the serializer length limit.
        InstrucoesSql.Add(New Parametros("operacao", "bul_lista"))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Three fields per medication. Extra fields in a record are ignored.
                Retorno.ItemRetorno(i) = New Medicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2))
            Next

        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Admitted patients in one sector, four fields each.
    ''' </summary>
    <WebMethod(Description:="Listagem de pacientes.")> _
    Public Function ListarPacientesInternados(Identificacao As String, Setor As String) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New Retorno(Of Internacao)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' Operation "pac_lista_internados", filtered by the sector code under "str_cod".
        InstrucoesSql.Add(New Parametros("operacao", "pac_lista_internados"))
        InstrucoesSql.Add(New Parametros("str_cod", Setor))


        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Internacao takes exactly fields 0 to 3.
                Retorno.ItemRetorno(i) = New Internacao(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3))
            Next

        End If


        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Protocol history for a patient. It shares the "pde_lista" operation and the six-field layout
    ''' with DetalhesProblemasDiagnosticosEnfermagem.
    ''' </summary>
    <WebMethod(Description:="Histórico de protocolos de enfermagem do paciente.")> _
    Public Function ListarProblemasDiagnosticosEnfermagem(Identificacao As String, Paciente As Int64) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of ProblemasDiagnosticosEnfermagem)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' Sending "pac_reg" rather than "pde_num" is what makes this call return the patient's
        ' history instead of one diagnosis.
        InstrucoesSql.Add(New Parametros("operacao", "pde_lista"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)
            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                Retorno.ItemRetorno(i) = New ProblemasDiagnosticosEnfermagem(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5))
            Next
        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Sector list of code and name pairs. Its reply order differs from the other lists: status
    ''' first, rows after.
    ''' </summary>
    <WebMethod(Description:="Listagem de setores do hospital.")> _
   Public Function ListarSetores(Identificacao As String) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of Setor)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If


        InstrucoesSql.Add(New Parametros("operacao", "str_lista"))


        ' The backend is called once. Both the status and the payload come from this single
        ' result.
        construtor = Sessao.uofInvoke(InstrucoesSql)

        ' Unlike the other list methods, this one checks falha before parsing. A failed call
        ' therefore never returns rows.
        Retorno.erro = construtor.Get("falha") = "S"

        If Retorno.erro Then
            Retorno.mensagem = construtor.Get("mensagem")
            Retorno.codigoErro = construtor.Get("erroCod")
            Return PassarJson(Retorno)
        End If

        ' Reached only when falha was not "S", so erro is already False here.
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)
            For i = 0 To STR_FIELDS.Length - 1
                ' Each record needs at least two "|" fields. Any field after the second is
                ' ignored.
                Retorno.ItemRetorno(i) = New Setor(STR_FIELDS(i).Split("|")(0), STR_FIELDS(i).Split("|")(1))
            Next
        End If


        ' On success mensagem and codigoErro are not copied from the backend, so they go out with
        ' their default values.
        Return PassarJson(Retorno)

    End Function

    <WebMethod(Description:="Histórico de sinais vitais do paciente.")> _
    Public Function ListarSinaisVitais(Identificacao As String, Paciente As Int64) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of SinaisVitais)
        ' Same fifteen-field SinaisVitais parsing as DetalhesSinaisVitais, over every entry for
        ' the patient.
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)

        End If


        ' "ctl_lista" takes only the patient key. No admission filter is applied.
        InstrucoesSql.Add(New Parametros("operacao", "ctl_lista"))
        InstrucoesSql.Add(New Parametros("pac_reg", Paciente))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Each history row needs at least fifteen fields. One short row throws and no list
                ' is returned.
                Retorno.ItemRetorno(i) = New SinaisVitais(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2), STR_FIELD(3), STR_FIELD(4), STR_FIELD(5), STR_FIELD(6), STR_FIELD(7), STR_FIELD(8), STR_FIELD(9), STR_FIELD(10), STR_FIELD(11), STR_FIELD(12), STR_FIELD(13), STR_FIELD(14))
            Next

        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Fixed list of bed positions. No backend call is made; the session check only gates the
    ''' reply.
    ''' </summary>
    <WebMethod(Description:="Listagem de decúbitos.")> _
    Public Function ListarDecubitos(Identificacao As String) As String

        ' ItemCtl pairs a short code with its label. These codes are the ones a client can send as
        ' sDecubito to InserirSinaisVitais.
        Dim Retorno As New Retorno(Of ItemCtl)

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        ' An If/Else replaces the early return, but the outcome is the same: an invalid session
        ' gets the status fields and no items.
        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
        Else
            ' ReDim takes the upper bound, so 4 means five entries. Adding a code means raising
            ' the bound, or the new index throws.
            ReDim Retorno.ItemRetorno(4)
            Retorno.ItemRetorno(0) = New ItemCtl("AL", "Ativo no leito")
            Retorno.ItemRetorno(1) = New ItemCtl("DD", "Decúbito Dorsal")
            Retorno.ItemRetorno(2) = New ItemCtl("DLD", "Decúbito Lateral Direito")
            Retorno.ItemRetorno(3) = New ItemCtl("DLE", "Decúbito Lateral Esquerdo")
            Retorno.ItemRetorno(4) = New ItemCtl("S", "Sentado")

        End If

        ' Both branches reach the same serialization, so the reply shape does not depend on the
        ' session result.
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Fixed list of consciousness levels, gated by the session like ListarDecubitos.
    ''' </summary>
    <WebMethod(Description:="Listagem de níveis de consciência.")> _
    Public Function ListarNiveisConsciencia(Identificacao As String) As String

        Dim Retorno As New Retorno(Of ItemCtl)

        Dim Sessao As Sessao = New Sessao(Identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
        Else
            ' The upper bound of 5 gives six entries, indexes 0 to 5.
            ReDim Retorno.ItemRetorno(5)
            ' Codes are single letters. A client sends one of these as sNivelConsciencia when
            ' inserting vital signs.
            Retorno.ItemRetorno(0) = New ItemCtl("A", "Alerta")
            Retorno.ItemRetorno(1) = New ItemCtl("C", "Confuso")
            Retorno.ItemRetorno(2) = New ItemCtl("D", "Sedado")
            Retorno.ItemRetorno(3) = New ItemCtl("M", "Comatoso")
            Retorno.ItemRetorno(4) = New ItemCtl("S", "Sonolento")
            Retorno.ItemRetorno(5) = New ItemCtl("T", "Toporoso")
        End If

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' List of Fugulin protocol fields from the backend, each a two-field ItemPgt.
    ''' </summary>
    <WebMethod(Description:="Listagem de campos do protocolo de enfermagem do paciente (Fugulin).")> _
    Public Function ListarFugulin(identificacao As String) As String

        Dim InstrucoesSql As New ArrayList


        Dim Retorno As New Retorno(Of ItemPgt)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The operation name is the only parameter.
        InstrucoesSql.Add(New Parametros("operacao", "pgt_lista"))

        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        If Not String.IsNullOrEmpty(conteudo) Then
            Dim STR_FIELDS() As String = conteudo.Split("§")
            Dim STR_FIELD() As String
            ReDim Retorno.ItemRetorno(STR_FIELDS.Length - 1)

            For i = 0 To STR_FIELDS.Length - 1
                STR_FIELD = STR_FIELDS(i).Split("|")
                ' Only fields 0 and 1 are read. Records with more fields are accepted and the rest
                ' is dropped.
                Retorno.ItemRetorno(i) = New ItemPgt(STR_FIELD(0), STR_FIELD(1))
            Next

        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Records an application of a medication to a patient and returns only the status trio.
    ''' </summary>
    <WebMethod(Description:="Aplicar medicamentos em paciente.")> _
    Public Function AplicarMedicamento(Identificacao As String, Paciente As Int64, Medicamento As Int64) As String

        Dim InstrucoesSql As New ArrayList

        ' RetornoBasico is serialized with erro, mensagem and codigoErro only.
        Dim Retorno As New RetornoBasico
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(Identificacao)

        ' Write methods return RetornoBasico, which has no item array. The client learns the
        ' outcome only from erro, mensagem and codigoErro.
        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
        Else

            ' The backend performs the write. This method only forwards the patient and medication
            ' numbers and relays the status.
            InstrucoesSql.Add(New Parametros("operacao", "aplic_medicamento"))
            InstrucoesSql.Add(New Parametros("pac_reg", Paciente))
            ' The medication value is sent under "nMedicAssoc", the key the backend operation
            ' reads for it.
            InstrucoesSql.Add(New Parametros("nMedicAssoc", Medicamento))

            ' The write happens inside this single call. Whether it succeeded is read from falha
            ' right after.
            construtor = Sessao.uofInvoke(InstrucoesSql)

            Retorno.mensagem = construtor.Get("mensagem")
            Retorno.erro = construtor.Get("falha") = "S"
            Retorno.codigoErro = construtor.Get("erroCod")

        End If

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Adds a fluid-balance entry. Most inputs are nullable so that a client can leave any of them
    ''' out.
    ''' </summary>
    <WebMethod(Description:="Adição de balanço hídrico do paciente.")> _
    Public Function InserirBalancoHirico(identificacao As String, paciente As Int64, internacao As Int64, tipoLiquido As String, codLiquido As String, qtdInLiquido As Nullable(Of Double), qtdOutLiquido As Nullable(Of Double), dtRegistro As Nullable(Of DateTime), obs As String, dtRegLancamento As Nullable(Of DateTime)) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New RetornoBasico
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
        Else

            ' Both an inflow and an outflow quantity are sent on every call, either of which may
            ' be empty.
            InstrucoesSql.Add(New Parametros("operacao", "ctl_add_bhd"))
            ' The admission number goes out as "nInternacao", while the query methods send it as
            ' "hsp_num".
            InstrucoesSql.Add(New Parametros("pac_reg", paciente))
            InstrucoesSql.Add(New Parametros("nInternacao", internacao))
            InstrucoesSql.Add(New Parametros("sTipoLiq", tipoLiquido))
            InstrucoesSql.Add(New Parametros("sCodLiq", codLiquido))
            ' A Nullable without a value becomes Nothing when boxed into the parameter, so an
            ' omitted quantity reaches the backend as Nothing, not as zero.
            InstrucoesSql.Add(New Parametros("nQtdInLiq", qtdInLiquido))
            InstrucoesSql.Add(New Parametros("nQtdOutLiq", qtdOutLiquido))
            ' The registration date and the posting date go under separate keys, "dthrReg" and
            ' "dtRegLancamento", and both may be empty.
            InstrucoesSql.Add(New Parametros("dthrReg", dtRegistro))
            ' The observation text is passed as given, including Nothing when the client omits it.
            InstrucoesSql.Add(New Parametros("sObs", obs))
            InstrucoesSql.Add(New Parametros("dtRegLancamento", dtRegLancamento))


            ' Called only on the Else branch, so an invalid session never reaches the backend
            ' write.
            construtor = Sessao.uofInvoke(InstrucoesSql)

            Retorno.mensagem = construtor.Get("mensagem")
            Retorno.erro = construtor.Get("falha") = "S"
            Retorno.codigoErro = construtor.Get("erroCod")


        End If
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' No As clause is given, so the declared return type is Object, although the value returned is
    ''' the JSON string from PassarJson like the others.
    ''' </summary>
    <WebMethod(Description:="Adição de novo protocolo de enfermagem do paciente.")> _
    Public Function InserirProtocoloEnfermagem(identificacao As String, nPaciente As Int64, nInternacao As Int64, codNanda As Int64, obs As String, status As String, prioridade As String, tipo As String, tipoCID As String, codCID As String, pdeRealcionado As Nullable(Of Int64), descricao As String, evolucao As String)

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New RetornoBasico
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
        Else

            ' Twelve keys follow the operation name. They are positional only by name, so their
            ' order in the list does not change which value each key carries.
            InstrucoesSql.Add(New Parametros("operacao", "ctl_add_pde"))
            InstrucoesSql.Add(New Parametros("pac_reg", nPaciente))
            InstrucoesSql.Add(New Parametros("nInternacao", nInternacao))
            ' The codNanda argument goes out under "nNanCod".
            InstrucoesSql.Add(New Parametros("nNanCod", codNanda))
            InstrucoesSql.Add(New Parametros("sObsPde", obs))
            InstrucoesSql.Add(New Parametros("sStatus", status))
            InstrucoesSql.Add(New Parametros("sPri", prioridade))
            InstrucoesSql.Add(New Parametros("sTipo", tipo))
            InstrucoesSql.Add(New Parametros("sCidTip", tipoCID))
            ' The CID type and CID code go under separate keys, "sCidTip" and "sCidCod".
            InstrucoesSql.Add(New Parametros("sCidCod", codCID))
            ' The related protocol number is optional and is passed on even when it has no value.
            InstrucoesSql.Add(New Parametros("nPdeRelac", pdeRealcionado))
            InstrucoesSql.Add(New Parametros("sDescr", descricao))
            InstrucoesSql.Add(New Parametros("sEvol", evolucao))


            ' As in the other write methods, the backend reply supplies all three status fields.
            construtor = Sessao.uofInvoke(InstrucoesSql)

            Retorno.mensagem = construtor.Get("mensagem")
            Retorno.erro = construtor.Get("falha") = "S"
            Retorno.codigoErro = construtor.Get("erroCod")


        End If
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Adds one vital-signs entry. Each measurement is nullable and goes out under its own key, so
    ''' a client sends only what was measured.
    ''' </summary>
    <WebMethod(Description:="Adição de sinais vitais do paciente.")> _
    Public Function InserirSinaisVitais(identificacao As String, nPaciente As Int64, nInternamento As Int64, nTemperatura As Nullable(Of Int64), nPulsoRadial As Nullable(Of Int64), nTensaoArterialSistolica As Nullable(Of Int64), nTensaoArterialDiastolica As Nullable(Of Int64), nPressaoArterialMedia As Nullable(Of Int64), nFrequenciaRespiratoria As Nullable(Of Int64), nPressaoVenosaCentral As Nullable(Of Int64), nPressaoCapilarPulmonar As Nullable(Of Int64), nDebitoCardiaco As Nullable(Of Int64), nGlicosuria As Nullable(Of Int64), nGlicemiaDigital As Nullable(Of Int64), dtControle As Nullable(Of DateTime), nPressaoIntraCraniana As Nullable(Of Double), nSaturacaoO2 As Nullable(Of Int64), nFrequenciaCardiaca As Nullable(Of Int64), nRitmoCardiaco As Nullable(Of Int64), nEscalaDor As Nullable(Of Int64), nPesoPaciente As Nullable(Of Double), sDecubito As String, sNivelConsciencia As String, nPressaoNaoInvasiva As Nullable(Of Int64), nDensidadeUrinaria As Nullable(Of Int64), nPhUrinario As Nullable(Of Double), DtRegistro As String, nPAE As Nullable(Of Int64), nAltura As Nullable(Of Double)) As String

        Dim InstrucoesSql As New ArrayList

        Dim Retorno As New RetornoBasico
        Dim construtor As Object

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
        Else

            ' The parameters mix Int64 and Double measurements. Temperature is taken as a whole
            ' number, while intracranial pressure, weight, urinary pH and height accept fractions.
            InstrucoesSql.Add(New Parametros("operacao", "ctl_add_sinaisVitais"))
            InstrucoesSql.Add(New Parametros("pac_reg", nPaciente))
            InstrucoesSql.Add(New Parametros("nInternacao", nInternamento))
            ' An Int64 parameter means a fractional temperature sent by a client must already be a
            ' whole number to bind.
            InstrucoesSql.Add(New Parametros("nTemp", nTemperatura))
            InstrucoesSql.Add(New Parametros("nPlsRadial", nPulsoRadial))
            InstrucoesSql.Add(New Parametros("nTenArtSist", nTensaoArterialSistolica))
            InstrucoesSql.Add(New Parametros("nTenArtDias", nTensaoArterialDiastolica))
            InstrucoesSql.Add(New Parametros("nPresArtMedia", nPressaoArterialMedia))
            InstrucoesSql.Add(New Parametros("nFrqResp", nFrequenciaRespiratoria))
            InstrucoesSql.Add(New Parametros("nPresVenCentral", nPressaoVenosaCentral))
            InstrucoesSql.Add(New Parametros("nPresCapPulm", nPressaoCapilarPulmonar))
            InstrucoesSql.Add(New Parametros("nDebCard", nDebitoCardiaco))
            InstrucoesSql.Add(New Parametros("nGlicosuria", nGlicosuria))
            InstrucoesSql.Add(New Parametros("nGlicDig", nGlicemiaDigital))
            ' dtControle is a typed DateTime, while DtRegistro below is passed as the raw string
            ' the client sent. The two reach the backend in different forms.
            InstrucoesSql.Add(New Parametros("dtControle", dtControle))
            ' Declared Nullable(Of Double), unlike the neighbouring pressures, so decimal values
            ' pass through unchanged.
            InstrucoesSql.Add(New Parametros("nPresIntraCran", nPressaoIntraCraniana))
            InstrucoesSql.Add(New Parametros("nSatO2", nSaturacaoO2))
            InstrucoesSql.Add(New Parametros("nFrqCard", nFrequenciaCardiaca))
            InstrucoesSql.Add(New Parametros("nRitmoCard", nRitmoCardiaco))
            InstrucoesSql.Add(New Parametros("nDor", nEscalaDor))
            InstrucoesSql.Add(New Parametros("nPesoPac", nPesoPaciente))
            ' sDecubito and sNivelConsciencia are passed as plain strings. Nothing here checks
            ' them against the codes listed by ListarDecubitos and ListarNiveisConsciencia.
            InstrucoesSql.Add(New Parametros("sDec", sDecubito))
            InstrucoesSql.Add(New Parametros("sNvlConsc", sNivelConsciencia))
            ' An unset Nullable reaches the backend as Nothing, the same as the other optional
            ' measurements.
            InstrucoesSql.Add(New Parametros("nPresNInvas", nPressaoNaoInvasiva))
            InstrucoesSql.Add(New Parametros("nDensUri", nDensidadeUrinaria))
            InstrucoesSql.Add(New Parametros("nPhUri", nPhUrinario))
            ' The registration time is passed on unparsed, under the same "dthrReg" key the detail
            ' queries use.
            InstrucoesSql.Add(New Parametros("dthrReg", DtRegistro))
            ' Height and the PAE value are the last two keys. Adding a new measurement means a new
            ' parameter and a new Add line.
            InstrucoesSql.Add(New Parametros("nPAE", nPAE))
            InstrucoesSql.Add(New Parametros("nAltura", nAltura))

            ' One call performs the insert, and the status is then read from the same result.
            construtor = Sessao.uofInvoke(InstrucoesSql)

            Retorno.mensagem = construtor.Get("mensagem")
            Retorno.erro = construtor.Get("falha") = "S"
            Retorno.codigoErro = construtor.Get("erroCod")


        End If
        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Anamnesis for one patient, returned as a single name-to-value dictionary rather than a typed
    ''' class.
    ''' </summary>
    <WebMethod(Description:="Anamnese do paciente.")> _
    Public Function SelecionarAnamnese(identificacao As String, paciente As Int64) As String

        Dim InstrucoesSql As New ArrayList

        ' Using Dictionary(Of String, String) as T lets each backend field name become a JSON
        ' property name.
        Dim Retorno As New Retorno(Of Dictionary(Of String, String))
        Dim construtor As Object

        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        InstrucoesSql.Add(New Parametros("operacao", "pac_anamnese"))
        InstrucoesSql.Add(New Parametros("pac_reg", paciente))


        construtor = Sessao.uofInvoke(InstrucoesSql)
        ' Unlike the other methods, the next test reads Length directly instead of using
        ' String.IsNullOrEmpty.
        conteudo = construtor.Get("retorno")

        ' Only Length is checked here, so retorno must not be Nothing. An empty string skips
        ' parsing and leaves ItemRetorno unset.
        If conteudo.Length > 0 Then
            ' Here each "§" piece is one key/value pair, not one record. For example,
            ' "peso|70§altura|@" yields peso = 70, and altura is skipped.
            Dim fields() As String = conteudo.Split("§")
            ' In VB.NET this declares all three variables As String.
            Dim Field, key, value As String
            ' All anamnesis fields go into one dictionary inside a single-item array, so the JSON
            ' carries one object keyed by field name.
            ReDim Retorno.ItemRetorno(0)
            Retorno.ItemRetorno(0) = New Dictionary(Of String, String)
            For Each Field In fields
                ' Each "§" field must contain a "|". Otherwise index 1 of the split throws. Text
                ' after a second "|" is dropped.
                key = Field.Split("|")(0)
                value = Field.Split("|")(1)
                ' Pairs with an empty key or an empty value are skipped. Both sides of And are
                ' always evaluated, which is harmless here because neither side has effects.
                If Not String.IsNullOrEmpty(key) And Not String.IsNullOrEmpty(value) Then
                    ' A value of "@" is skipped like an empty one, so that key is absent from the
                    ' result.
                    If value = "@" Then
                        Continue For
                    End If
                    ' Dictionary.Add throws ArgumentException on a repeated key. Two fields with
                    ' the same name from the backend end the call with an exception.
                    Retorno.ItemRetorno(0).Add(key, value)
                End If
            Next
        End If

        ' The status is read after the dictionary is built, so a failed call can still carry the
        ' pairs that were parsed.
        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        Return PassarJson(Retorno)

    End Function

    ''' <summary>
    ''' Barcode lookup. It returns at most one item in the same three-field Medicamento shape as the
    ''' catalogue.
    ''' </summary>
    <WebMethod(Description:="Busca de medicamentos por código de barras.")> _
    Public Function SelecionarMedicamento(identificacao As String, codBarra As String) As String

        Dim InstrucoesSql As New ArrayList
        Dim Retorno As New Retorno(Of Medicamento)
        Dim construtor As Object
        Dim conteudo As String

        Dim Sessao As Sessao = New Sessao(identificacao)

        Retorno.erro = Not Sessao.bReturn

        If Retorno.erro Then
            Retorno.mensagem = Sessao.sMsg
            Retorno.codigoErro = Sessao.nError
            Return PassarJson(Retorno)
        End If

        ' The barcode string is forwarded under "sCodBarra" as received, with no trimming or
        ' validation.
        InstrucoesSql.Add(New Parametros("operacao", "mat_codBarra"))
        InstrucoesSql.Add(New Parametros("sCodBarra", codBarra))


        construtor = Sessao.uofInvoke(InstrucoesSql)
        conteudo = construtor.Get("retorno")

        ' As in SelecionarAnamnese, retorno must not be Nothing. An empty string returns no
        ' medication, with the status taken from falha.
        If conteudo.Length > 0 Then
            Dim STR_FIELD() As String
            ' Upper bound 0 gives exactly one slot.
            ReDim Retorno.ItemRetorno(0)
            ' A barcode lookup yields one record only. The first three "|" fields map to
            ' Medicamento, and any further fields are ignored.
            STR_FIELD = conteudo.Split("|")
            ' At least three fields are required, so a barcode reply of "X|Y" throws at index 2.
            Retorno.ItemRetorno(0) = New Medicamento(STR_FIELD(0), STR_FIELD(1), STR_FIELD(2))
        End If

        Retorno.mensagem = construtor.Get("mensagem")
        Retorno.erro = construtor.Get("falha") = "S"
        Retorno.codigoErro = construtor.Get("erroCod")

        ' The reply shape matches DetalhesMedicamento, so a client can handle both with the same
        ' code.
        Return PassarJson(Retorno)

    End Function


End Class
