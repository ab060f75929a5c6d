''' <summary>
''' Holds a medicine's code, name and description as strings, each copied from the constructor.
''' </summary>
Public Class Medicamento
    Public Codigo As String
    Public Nome As String
    Public Descricao As String

    Public Sub New(ByVal codigo As String, ByVal nome As String, ByVal descricao As String)
        Me.Codigo = codigo
        Me.Nome = nome
        Me.Descricao = descricao
    End Sub
End Class
