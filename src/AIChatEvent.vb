''' <summary>
''' Plain data holder for an AI chat event from the page's script.
''' </summary>
Public Class AIChatEvent
    Public Property EventName As String
    Public Property AIChatMessage As AIChatMessage
    Public Property ChatSessionId As Guid
    Public Property DashboardObjectIDs As List(Of String)
End Class

''' <summary>
''' Plain data holder for the AI chat message an event carries.
''' </summary>
Public Class AIChatMessage
    Public Property Sequence As Integer
End Class
