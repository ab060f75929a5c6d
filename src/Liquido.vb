''' <summary>
''' Describes one fluid by code and description, with its type, unit and route as text, all set by
''' the constructor.
''' </summary>
Public Class Liquido
    Public Codigo As String
    Public Descricao As String
    Public Tipo As String
    Public Unidade As String
    Public Via As String

    Public Sub New(ByVal codigo As String, ByVal descricao As String, ByVal tipo As String, ByVal unidade As String, ByVal via As String)
        Me.Codigo = codigo
        Me.Descricao = descricao
        Me.Tipo = tipo
        Me.Unidade = unidade
        Me.Via = via
    End Sub
End Class
