''' <summary>
''' Holds a patient's identity and current admission details, from birth date and mother's name to
''' insurer, sector, bed and doctor, plus a photo as raw bytes. Dates are kept as text.
''' </summary>
Public Class Paciente

    Public Registro As Long
    Public Nome As String
    Public DataNascimento As String
    Public Sexo As String
    Public NomeMae As String
    Public Convenio As String
    Public Setor As String
    Public Leito As String
    Public Internamento As Long
    Public DataInternacao As String
    ''' <summary>
    ''' The constructor stores the caller's array itself, so later changes to that array show here;
    ''' it may also be Nothing.
    ''' </summary>
    Public Foto As Byte()
    Public Medico As String

    ''' <summary>
    ''' Takes the twelve values in field order and assigns each one unchanged.
    ''' </summary>
    Public Sub New(ByVal registro As Long, _
                    ByVal nome As String, _
                    ByVal dataNascimento As String, _
                    ByVal sexo As String, _
                    ByVal nomeMae As String, _
                    ByVal convenio As String, _
                    ByVal setor As String, _
                    ByVal leito As String, _
                    ByVal internamento As Long, _
                    ByVal dataInternacao As String, _
                    ByVal foto As Byte(), _
                    ByVal medico As String)

        Me.Registro = registro
        Me.Nome = nome
        Me.DataNascimento = dataNascimento
        Me.Sexo = sexo
        Me.NomeMae = nomeMae
        Me.Convenio = convenio
        Me.Setor = setor
        Me.Leito = leito
        Me.Internamento = internamento
        Me.DataInternacao = dataInternacao
        Me.Foto = foto
        Me.Medico = medico
    End Sub

End Class
