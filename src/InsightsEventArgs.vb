''' <summary>
''' Event data for an Insight event that carries an encoded chart identifier and a cancel flag. The
''' four-argument constructor puts InsightID, Subject, Signature and Question into a dictionary,
''' serializes it to a JSON object with JavaScriptSerializer, UTF-8 encodes that text and
''' Base64-encodes the bytes to form InsightChartID. Decoding InsightChartID reverses these steps
''' and yields the four fields again. The parameterless constructor leaves InsightChartID as
''' Nothing. Cancel starts False, and handlers may set it so that the raising code can read it after
''' they run.
''' </summary>
Public Class InsightsEventArgs
    Inherits EventArgs

    Public Const ClassId As String = "009ED07F-93DF-4FEF-8BA6-3828991123D6"
    Public Const InterfaceId As String = "3FE3C3C5-CC72-46F7-A3F5-0835CB800F7B"
    Public Const EventsId As String = "481B2828-F5A0-4CA2-86D5-625F10CE1B09"
    Private p_Cancel As Boolean
    Private p_InsightChartID As String

    <System.ComponentModel.Description("Creates and returns a new InsightEventArgs object.")>
    Public Sub New()
        p_Cancel = False
    End Sub

    <System.ComponentModel.Description("Creates and returns a new InsightEventArgs object.")>
    Public Sub New(ByVal Subject As String, ByVal ID As String, ByVal Signature As String, ByVal Question As String)
        p_Cancel = False
        Dim Params As New Dictionary(Of String, String)
        Params.Add("InsightID", ID)
        Params.Add("Subject", Subject)
        Params.Add("Signature", Signature)
        Params.Add("Question", Question)
        Dim serializer As Web.Script.Serialization.JavaScriptSerializer = New Web.Script.Serialization.JavaScriptSerializer()
        p_InsightChartID = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(serializer.Serialize(Params)))
    End Sub

    <System.ComponentModel.Description("Gets the insight chart ID that this event is related to.")>
    Public ReadOnly Property InsightChartID As String
        Get
            Return p_InsightChartID
        End Get
    End Property

    <System.ComponentModel.Description("Gets or sets a value that indicates if the Insight event should be processed.")>
    Public Property Cancel As Boolean
        Get
            Return p_Cancel
        End Get
        Set(value As Boolean)
            p_Cancel = value
        End Set
    End Property

End Class
