''' <summary>
''' Holds one medication dose record for an admitted patient: who and where (patient, admission,
''' name, bed), which drug and how it is given, and two times kept as text. All fields are public
''' and writable, and nothing checks them.
''' </summary>
Public Class AplicacaoMedicamento

    Public Paciente As Long
    Public Internamento As Long
    Public Nome As String
    Public Leito As String
    Public MedicamentoAssociado As Long
    Public CodigoMedicamento As String
    Public NomeMedicamento As String
    Public Dose As String
    Public Unidade As String
    Public Via As String
    Public Frequencia As String
    ''' <summary>
    ''' Both times are plain strings, so their format is whatever the caller supplies; no date
    ''' parsing or validation happens here.
    ''' </summary>
    Public dataHoraAprazamento As String
    Public dataHoraAplicacao As String

    ''' <summary>
    ''' Copies each argument into the field of the same name; Me. is needed because VB names ignore
    ''' case, so the parameters shadow the fields.
    ''' </summary>
    Public Sub New(ByVal paciente As Long, _
                    ByVal internamento As Long, _
                    ByVal nome As String, _
                    ByVal leito As String, _
                    ByVal medicamentoAssociado As Long, _
                    ByVal codigoMedicamento As String, _
                    ByVal nomeMedicamento As String, _
                    ByVal dose As String, _
                    ByVal unidade As String, _
                    ByVal via As String, _
                    ByVal frequencia As String, _
                    ByVal dataHoraAprazamento As String, _
                    ByVal dataHoraAplicacao As String)

        Me.Paciente = paciente
        Me.Internamento = internamento
        Me.Nome = nome
        Me.Leito = leito
        Me.MedicamentoAssociado = medicamentoAssociado
        Me.CodigoMedicamento = codigoMedicamento
        Me.NomeMedicamento = nomeMedicamento
        Me.Dose = dose
        Me.Unidade = unidade
        Me.Via = via
        Me.Frequencia = frequencia
        Me.dataHoraAprazamento = dataHoraAprazamento
        Me.dataHoraAplicacao = dataHoraAplicacao
    End Sub

End Class
