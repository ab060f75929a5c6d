''' <summary>
''' Pairs a code with a description; the constructor just stores both.
''' </summary>
Public Class ItemCtl
    Public Codigo As String
    Public Descricao As String

    Public Sub New(ByVal codigo As String, ByVal descricao As String)
        Me.Codigo = codigo
        Me.Descricao = descricao
    End Sub
End Class
