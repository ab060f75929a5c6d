''' <summary>
''' Holds the four values that identify an admitted patient: registration, admission number, name
''' and bed; the constructor copies them unchanged.
''' </summary>
Public Class Internacao

    Public Paciente As Long
    Public Internamento As Long
    Public Nome As String
    Public Leito As String

    Public Sub New(ByVal paciente As Long, _
                    ByVal internamento As Long, _
                    ByVal nome As String, _
                    ByVal leito As String)

        Me.Paciente = paciente
        Me.Internamento = internamento
        Me.Nome = nome
        Me.Leito = leito
    End Sub

End Class
