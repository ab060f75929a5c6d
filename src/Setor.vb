''' <summary>
''' Holds a sector's code and name, both set once by the constructor.
''' </summary>
Public Class Setor
    Public Nome As String
    Public Codigo As String

    Public Sub New(ByVal codigo As String, ByVal nome As String)
        Me.Codigo = codigo
        Me.Nome = nome
    End Sub
End Class
