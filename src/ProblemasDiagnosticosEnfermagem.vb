''' <summary>
''' Holds one nursing problem or diagnosis entry for a patient admission: its own number, a
''' CodigoNanda code, a description and a status string.
''' </summary>
Public Class ProblemasDiagnosticosEnfermagem

    Public Numero As Long
    Public Paciente As Long
    Public Internamento As Long
    Public CodigoNanda As Long
    Public Descricao As String
    ''' <summary>
    ''' Status is free text; nothing here restricts its values.
    ''' </summary>
    Public Status As String

    Public Sub New(ByVal numero As Long, _
                    ByVal paciente As Long, _
                    ByVal internamento As Long, _
                    ByVal codigoNanda As Long, _
                    ByVal descricao As String, _
                    ByVal status As String)

        Me.Numero = numero
        Me.Paciente = paciente
        Me.Internamento = internamento
        Me.CodigoNanda = codigoNanda
        Me.Descricao = descricao
        Me.Status = status
    End Sub

End Class
