''' <summary>
''' Pairs a string key with a value of any type, stored as Object.
''' </summary>
Public Class Parametros
    Public chave As String
    Public valor As Object

    Public Sub New(ByVal chave As String, ByVal valor As Object)
        Me.chave = chave
        Me.valor = valor
    End Sub
End Class
