''' <summary>
''' Plain data holder for an insights request: subject, identifier, signature and question.
''' </summary>
Public Class InsightsEvent
    Public Property Subject As String
    Public Property ID As String
    Public Property Signature As String
    Public Property Question As String
End Class
