''' <summary>
''' Carries one chart ID per dashboard object of a chat answer, so the hosting application can
''' display each chart by setting it as AIChatChartID. Only Cancel can change after construction.
''' </summary>
Public Class AIChatShowChartEventArgs
    Inherits EventArgs

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "B40F0C1C-2054-432B-AC22-52B13548456D"
    Public Const InterfaceId As String = "1815669C-B12A-42E1-8B51-FAE363384764"
    Public Const EventsId As String = "F4AFD9BD-7056-4BE0-B4E9-1B73B51DB957"
#End Region

#Region " Private Parameters "
    Private p_Cancel As Boolean
    Private p_Subject As String
    Private p_Question As String
    Private p_AIChatChartIDs As Collection
#End Region

#Region " Constructors "

    <System.ComponentModel.Description("Creates and returns a new AIChatShowChartEventArgs object.")>
    Public Sub New()
        p_Cancel = False
    End Sub

    <System.ComponentModel.Description("Creates and returns a new AIChatShowChartEventArgs object.")>
    Public Sub New(Subject As String, Question As String, ChatSessionId As String, Sequence As Integer, DashboardObjectIDs As List(Of String))
        p_Cancel = False

        p_Subject = Subject
        p_Question = Question
        p_AIChatChartIDs = New Collection
        Dim serializer As New Web.Script.Serialization.JavaScriptSerializer()
        For Each DashboardObjectID In DashboardObjectIDs
            Dim Params As New Dictionary(Of String, String)
            Params.Add("ChatSessionID", ChatSessionId)
            Params.Add("Sequence", Sequence.ToString)
            Params.Add("DashboardObjectID", DashboardObjectID)
            ' Each chart ID is a JSON object, UTF-8 encoded, then Base64, as LoadView reads it.
            p_AIChatChartIDs.Add(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(serializer.Serialize(Params))))
        Next
    End Sub

#End Region

#Region " Public Properties "

    <System.ComponentModel.Description("Gets the Subject that this event is related to.")>
    Public ReadOnly Property Subject As String
        Get
            Return p_Subject
        End Get
    End Property

    <System.ComponentModel.Description("Gets the AI chat question that this event is related to.")>
    Public ReadOnly Property Question As String
        Get
            Return p_Question
        End Get
    End Property

    <System.ComponentModel.Description("Gets the chart IDs, one for each dashboard object, to set as AIChatChartID.")>
    Public ReadOnly Property AIChatChartIDs As Collection
        Get
            Return p_AIChatChartIDs
        End Get
    End Property

    ''' <summary>
    ''' Starts False; a handler sets it to True to ask that the charts not be processed.
    ''' </summary>
    <System.ComponentModel.Description("Gets or sets a value that indicates if the AI Chat Show Charts event should be processed.")>
    Public Property Cancel As Boolean
        Get
            Return p_Cancel
        End Get
        Set(value As Boolean)
            p_Cancel = value
        End Set
    End Property

#End Region
End Class
