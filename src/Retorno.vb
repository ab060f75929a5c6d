''' <summary>
''' Adds an array of T result items to the shared error fields.
''' </summary>
Public Class Retorno(Of T)
    Inherits RetornoBasico

    Public ItemRetorno() As T
End Class
