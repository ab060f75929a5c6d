''' <summary>
''' Wraps a single diagnosis code string passed to the constructor.
''' </summary>
Public Class DiagnosticoPaciente
    Public Cid As String

    Public Sub New(ByVal cid As String)
        Me.Cid = cid
    End Sub
End Class
