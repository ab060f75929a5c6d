''' <summary>
''' Holds one fluid-balance entry for a patient admission: the fluid and its type, intake and output
''' amounts as Double, a note, and two timestamps stored as text.
''' </summary>
Public Class BalancoHidrico

    Public Paciente As Long
    Public Internamento As Long
    Public TipoLiquido As String
    Public Liquido As String
    ''' <summary>
    ''' Intake and output are separate fields, so an entry can record either or both; nothing here
    ''' computes a net balance.
    ''' </summary>
    Public QuantidadeEntrada As Double
    Public QuantidadeSaida As Double
    Public dataHoraRegistro As String
    Public Observacao As String
    Public dataHoraLancamento As String

    Public Sub New(ByVal paciente As Long, _
                    ByVal internamento As Long, _
                    ByVal tipoLiquido As String, _
                    ByVal liquido As String, _
                    ByVal quantidadeEntrada As Double, _
                    ByVal quantidadeSaida As Double, _
                    ByVal dataHoraRegistro As String, _
                    ByVal observacao As String, _
                    ByVal dataHoraLancamento As String)

        Me.Paciente = paciente
        Me.Internamento = internamento
        Me.TipoLiquido = tipoLiquido
        Me.Liquido = liquido
        Me.QuantidadeEntrada = quantidadeEntrada
        Me.QuantidadeSaida = quantidadeSaida
        Me.dataHoraRegistro = dataHoraRegistro
        Me.Observacao = observacao
        Me.dataHoraLancamento = dataHoraLancamento
    End Sub

End Class
