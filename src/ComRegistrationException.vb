''' <summary>
''' Serializable exception that wraps a message together with the exception that caused it.
''' </summary>
<Serializable()> _
Public Class ComRegistrationException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class
