' A Windows Forms user control, registered for COM, that hosts a WebView2 browser showing
' analytics web pages and passes page events back to the host application. The host sets the
' connection and content properties and then awaits LoadView, which builds a URL from them,
' exposes this control to page script as the host object "dotnet" and navigates. Page script calls
' DrilldownHandler, CopilotHandler or InsightsHandler with a JSON string; each deserializes it,
' raises a .NET event and returns the handler's Cancel flag. Property changes only take effect on
' the next LoadView call.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.IO
Imports System.Web.Script.Serialization

''' <summary>
''' The fixed class, interface and events identifiers keep the COM registration the same across
''' rebuilds; the public members declared in this class form the COM class interface.
''' </summary>
<ComClass(InteropAnalyticsControl.ClassId, InteropAnalyticsControl.InterfaceId, InteropAnalyticsControl.EventsId), _
ComVisible(True)> _
Public Class InteropAnalyticsControl

    Public Const ClassId As String = "CD70CE3F-CC72-4DCA-8566-532C452E5C8B"
    Public Const InterfaceId As String = "DD1629A7-F801-409F-BF56-20EC2063BEBA"
    Public Const EventsId As String = "93A0C470-A164-4890-810C-444DE5ECC562"

    <Description("Analytics control content enumerated type")>
    Public Enum ContentTypeEnum
        Full = 0
        Dashboard = 1
        AIChat = 2
        AIChatVisualisation = 3
        Visualisation = 4
        Insights = 5
        InsightVisualisation = 6
    End Enum
    ''' <summary>
    ''' Raised by DrilldownHandler; a handler can set e.Cancel, and that value is returned to the
    ''' calling page script.
    ''' </summary>
    Event Drilldown(ByVal sender As Object, ByVal e As DrillDownEventArgs)
    ''' <summary>
    ''' Access to the output message that Copilot wants to share with the hosting application when the user interacts with the show charts button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event AIChatMessage(ByVal sender As Object, ByVal e As AIChatMessageEventArgs)
    ''' <summary>
    ''' Access to the output message and additional Chat Session information used so the hosting application can display charts
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event AIChatShowCharts(ByVal sender As Object, ByVal e As AIChatShowChartEventArgs)
    ''' <summary>
    ''' The Insight has been opened and executed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Event InsightOpened(ByVal sender As Object, ByVal e As InsightsEventArgs)
    <Description("Creates and returns a new AnalyticsControl instance.")>
    Public Sub AnalyticsControl()

    End Sub
    ''' <summary>
    ''' Runs when the assembly is registered for COM and hands the control type to ComRegistration;
    ''' Unregister below does the same on unregistration.
    ''' </summary>
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)>
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(EditorBrowsableState.Never)>
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub


#Region "ActiveX control recreation support code"
    ''' <summary>
    ''' Parameterless events for COM hosts; Click is re-raised from the base control's Click event.
    ''' </summary>
    Public Event Click()
    Public Event DblClick()
    Private Sub InteropAnalyticsControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub
    ''' <summary>
    ''' Visible and Enabled are redeclared with Shadows so they are members of this class and appear
    ''' on its COM interface, while storage stays in the base control.
    ''' </summary>
    Public Shadows Property Visible As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            MyBase.Visible = value
        End Set
    End Property
    Public Shadows Property Enabled As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' COM hosts pass colours as Integer values, so both colour properties convert through
    ''' ActiveXControlHelpers to and from the base control's Color.
    ''' </summary>
    Public Shadows Property ForegroundColor As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    Public Shadows Property BackgroundColor As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property
    ''' <summary>
    ''' The getter always returns Nothing and the setter always clears the base image, so the base
    ''' control never holds a background image; a non-null value also shows an information box.
    ''' </summary>
    Public Overrides Property BackgroundImage As Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Image)
            If Value IsNot Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information, "ZalvoLor")
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property
    Public Overrides Sub Refresh()
        ' We don't want to be refreshing either the whole control and/or form
        ' if the control is being used in an app than contains many controls, just don't use refresh.
        MyBase.Refresh()
    End Sub
    ''' <summary>
    ''' Only these three messages get extra handling; every message, including these, still reaches
    ''' the base WndProc at the end.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_SETFOCUS As Int32 = 7
        Const WM_DESTROY As Int32 = 2
        Const WM_PARENTNOTIFY As Int32 = &H210
        Const WM_RBUTTONDOWN As Int32 = &H204
        Const WM_LBUTTONDOWN As Int32 = &H201

        ' Getting window focus raises Enter directly.
        If m.Msg = WM_SETFOCUS Then
            Me.OnEnter(New System.EventArgs)
        ElseIf (m.Msg = WM_PARENTNOTIFY) AndAlso (m.WParam.ToInt32 = WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN) Then
            If Not Me.ContainsFocus Then Me.OnEnter(New System.EventArgs)
        ElseIf m.Msg = WM_DESTROY Then
            If Not Me.IsDisposed AndAlso Not Me.Disposing Then
                ' If the VB app closes without unloading the Form that contains this control, then this control
                ' won't have been disposed of at this point, so, explicitly cleanup to avoid memory leaks.
                MyBase.Dispose()
            End If
        End If

        MyBase.WndProc(m)
    End Sub
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
    End Sub
    Private Sub InteropAnalyticsControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' We need to handle the Validating event when sub controls are added/loaded/created
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Wired to the child controls as they are added; it runs the Leave and validation sequence
    ''' only once focus has left the whole control.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.ContainsFocus Then Return

        ' Fire the Leave event to mimic the ActiveX control's behaviour when it becomes invalid.
        Me.OnLeave(e)

        ' When Validating is cancelled and there is an active child, focus goes back to it and
        ' Validated is skipped; a cancelled Validating with no active child still falls through to
        ' Validated.
        If Me.CausesValidation Then
            ' Fire the validating event
            Dim cancelArgs As New CancelEventArgs()
            Me.OnValidating(cancelArgs)
            If cancelArgs.Cancel AndAlso Me.ActiveControl IsNot Nothing Then
                ' Validating event has signaled that the control does not validate.
                ' So, return the focus to the control which triggered the event
                Me.ActiveControl.Focus()
            Else
                ' Otherwise fire the Validated event
                Me.OnValidated(e)
            End If
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Access to the Dashboard input properties
    ''' </summary>
    ''' <remarks></remarks>
    Private p_Tenant As String
    Property Tenant() As String
        Get
            Return p_Tenant
        End Get
        Set(ByVal value As String)
            p_Tenant = value
        End Set
    End Property

    ''' <summary>
    ''' Has a default host name; a value starting with "localhost" (case-sensitive) is opened over
    ''' http without a tenant prefix.
    ''' </summary>
    Private p_Server As String = "zalteza.com"
    Property Server() As String
        Get
            Return p_Server
        End Get
        Set(ByVal value As String)
            p_Server = value
        End Set
    End Property

    Private p_ID As String
    ''' <summary>
    ''' Used by the Dashboard and Visualisation content types and appended to the URL without
    ''' URL-encoding.
    ''' </summary>
    Property ID() As String
        Get
            Return p_ID
        End Get
        Set(ByVal value As String)
            p_ID = value
        End Set
    End Property

    Private p_Question As String
    ''' <summary>
    ''' Only used by AIChat, where LoadView rejects a Question without a Subject; also passed into
    ''' AIChatMessage and AIChatShowCharts event arguments.
    ''' </summary>
    Property Question() As String
        Get
            Return p_Question
        End Get
        Set(ByVal value As String)
            p_Question = value
        End Set
    End Property

    Private p_Subject As String
    Property Subject() As String
        Get
            Return p_Subject
        End Get
        Set(ByVal value As String)
            p_Subject = value
        End Set
    End Property

    Private p_ContentType As ContentTypeEnum = ContentTypeEnum.Full
    Property ContentType() As ContentTypeEnum
        Get
            Return p_ContentType
        End Get
        Set(ByVal value As ContentTypeEnum)
            p_ContentType = value
        End Set
    End Property

    Private p_AIChatChartID As String
    ''' <summary>
    ''' Must be Base64 of UTF-8 JSON holding the string keys ChatSessionID, Sequence and
    ''' DashboardObjectID for AIChatVisualisation content.
    ''' </summary>
    Property AIChatChartID() As String
        Get
            Return p_AIChatChartID
        End Get
        Set(ByVal value As String)
            p_AIChatChartID = value
        End Set
    End Property

    Private p_InsightChartID As String
    ''' <summary>
    ''' Must be Base64 of UTF-8 JSON holding the string keys InsightID, Signature, Subject and
    ''' Question for InsightVisualisation content.
    ''' </summary>
    Property InsightChartID() As String
        Get
            Return p_InsightChartID
        End Get
        Set(ByVal value As String)
            p_InsightChartID = value
        End Set
    End Property

    Dim p_ShowToolbar As Boolean
    ''' <summary>
    ''' These four flags go into every visualisation URL as Boolean.ToString text, "True" or
    ''' "False".
    ''' </summary>
    Property ShowToolbar() As Boolean
        Get
            Return p_ShowToolbar
        End Get
        Set(ByVal value As Boolean)
            p_ShowToolbar = value
        End Set
    End Property
    Dim p_VisReadOnly As Boolean
    Property VisReadOnly() As Boolean
        Get
            Return p_VisReadOnly
        End Get
        Set(ByVal value As Boolean)
            p_VisReadOnly = value
        End Set
    End Property

    Dim p_ShowTools As Boolean
    Property ShowTools() As Boolean
        Get
            Return p_ShowTools
        End Get
        Set(ByVal value As Boolean)
            p_ShowTools = value
        End Set
    End Property

    Dim p_ShowToolToggle As Boolean
    Property ShowToolToggle() As Boolean
        Get
            Return p_ShowToolToggle
        End Get
        Set(ByVal value As Boolean)
            p_ShowToolToggle = value
        End Set
    End Property

    ''' <summary>
    ''' Needs CoreWebView2 to exist, that is, after Load or LoadView has finished initialising the
    ''' browser.
    ''' </summary>
    Function ShowDevTools()
        WebView21.CoreWebView2.OpenDevToolsWindow()
    End Function
    ''' <summary>
    ''' Callable from page script through the "dotnet" host object with a JSON string. Each
    ''' DataValues entry is a dictionary whose "key" and "value" entries become Name and Value, e.g.
    ''' {"key":"Region","value":"North"} gives Name "Region", Value "North"; other entries are
    ''' ignored and a missing one leaves an empty string.
    ''' </summary>
    Function DrilldownHandler(ByVal DrillDownEventArgsObject As String) As String
        Dim drilldown As zalteza.WindowsForms.Library.DrilldownEvent
        drilldown = New JavaScriptSerializer().Deserialize(Of zalteza.WindowsForms.Library.DrilldownEvent)(DrillDownEventArgsObject)

        ' A VB Collection, so host code indexes the values from 1.
        Dim dataValues As New Collection
        For Each value As Dictionary(Of String, String) In drilldown.DataValues
            Dim k As String = String.Empty
            Dim v As String = String.Empty
            For Each keyvalue In value
                If keyvalue.Key = "key" Then
                    k = keyvalue.Value
                End If
                If keyvalue.Key = "value" Then
                    v = keyvalue.Value
                End If
            Next
            Dim dataValue As New zalteza.WindowsForms.Library.DrillDownDataValues
            dataValue.Name = k
            dataValue.Value = v
            dataValues.Add(dataValue)
        Next
        Dim e = New zalteza.WindowsForms.Library.DrillDownEventArgs(drilldown.Subject, drilldown.Name, drilldown.User, dataValues)
        RaiseEvent Drilldown(Me, e)

        ' Returned as lowercase text, "true" or "false", for the script to read.
        Return e.Cancel.ToString.ToLowerInvariant
    End Function

    ''' <summary>
    ''' The event name is matched case-insensitively; any name other than "answer" or "showcharts"
    ''' raises nothing and returns False. Unlike the other two handlers, it returns a Boolean, not
    ''' text.
    ''' </summary>
    Function CopilotHandler(ByVal AIChatEventObject As String)
        Dim chatEvent As zalteza.WindowsForms.Library.AIChatEvent
        chatEvent = New JavaScriptSerializer().Deserialize(Of zalteza.WindowsForms.Library.AIChatEvent)(AIChatEventObject)
        Dim cancel As Boolean = False
        Select Case chatEvent.EventName.ToLowerInvariant
            Case "answer"
                ' Subject and Question come from this control's properties, not from the chat
                ' event.
                Dim messageArgs As New zalteza.WindowsForms.Library.AIChatMessageEventArgs(p_Subject, p_Question, chatEvent.AIChatMessage)
                RaiseEvent AIChatMessage(Me, messageArgs)
                cancel = messageArgs.Cancel
            Case "showcharts"
                Dim chartArgs As New zalteza.WindowsForms.Library.AIChatShowChartEventArgs(p_Subject, p_Question, chatEvent.ChatSessionId.ToString, chatEvent.AIChatMessage.Sequence, chatEvent.DashboardObjectIDs)
                RaiseEvent AIChatShowCharts(Me, chartArgs)
                cancel = chartArgs.Cancel
        End Select
        Return cancel
    End Function

    Function InsightsHandler(ByVal InsightsEventObject As String)
        Dim insight As zalteza.WindowsForms.Library.InsightsEvent
        insight = New JavaScriptSerializer().Deserialize(Of zalteza.WindowsForms.Library.InsightsEvent)(InsightsEventObject)

        Dim e As New InsightsEventArgs(insight.Subject, insight.ID, insight.Signature, insight.Question)
        RaiseEvent InsightOpened(Me, e)
        Return e.Cancel.ToString.ToLowerInvariant
    End Function

    ''' <summary>
    ''' Each validation failure shows a message box and returns without navigating, so the current
    ''' page stays loaded.
    ''' </summary>
    Async Function LoadView() As Task

        Dim _url As String

        If String.IsNullOrEmpty(p_Server) Then
            MessageBox.Show("No Server has been set")
            Return
        End If

        If Not p_Server.StartsWith("localhost") Then
            If String.IsNullOrEmpty(p_Tenant) Then
                MessageBox.Show("No Tenant has been set")
                Return
            Else
                _url = "https://" + Tenant + "." + Server
            End If
        Else
            _url = "http://" + Server
        End If

        ' Full, or any value not listed, leaves the URL at the base address.
        Select Case p_ContentType
            Case ContentTypeEnum.Dashboard
                If Not String.IsNullOrWhiteSpace(p_ID) Then
                    _url = _url + "/dashboard/" + p_ID
                End If
            Case ContentTypeEnum.AIChat
                _url = _url + "/copilot"
                If Not String.IsNullOrWhiteSpace(p_Subject) Then
                    _url = _url + "?Subject=" + System.Net.WebUtility.UrlEncode(p_Subject)
                End If
                If Not String.IsNullOrWhiteSpace(p_Question) Then
                    If Not String.IsNullOrWhiteSpace(p_Subject) Then
                        _url = _url + "&Question=" + System.Net.WebUtility.UrlEncode(p_Question)
                    Else
                        ' Aborts the whole load, not just the Question parameter.
                        MessageBox.Show("You can't set a question without setting a subject")
                        Return
                    End If
                End If
            Case ContentTypeEnum.AIChatVisualisation
                ' Decodes Base64, then UTF-8, then the JSON object; a missing key makes Item
                ' throw. The decoded values are inserted into the URL without URL-encoding.
                Dim _chatParams = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, String))(System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_AIChatChartID)))
                Dim _chatSessionId As String = _chatParams.Item("ChatSessionID")
                Dim _sequence As String = _chatParams.Item("Sequence")
                Dim _dashboardObjectId As String = _chatParams.Item("DashboardObjectID")
                _url = _url + "/vis?CopilotSession=" + _chatSessionId + "&ID=" + _dashboardObjectId + "&CopilotSequence=" + _sequence + "&ReadOnly=" + p_VisReadOnly.ToString + "&ShowToolbar=" + p_ShowToolbar.ToString + "&ShowTools=" + p_ShowTools.ToString + "&ShowToolToggle=" + p_ShowToolToggle.ToString

            Case ContentTypeEnum.Visualisation
                _url = _url + "/vis"
                If Not String.IsNullOrWhiteSpace(p_ID) Then
                    _url = _url + "?ID=" + p_ID
                Else
                    If Not String.IsNullOrWhiteSpace(p_Subject) Then
                        _url = _url + "?Subject=" + System.Net.WebUtility.UrlEncode(p_Subject)
                    End If
                End If
                ' Picks the separator from what came before, e.g. ID "42" gives
                ' "/vis?ID=42&ReadOnly=False...", while no ID and no Subject gives
                ' "/vis?ReadOnly=False...".
                _url = _url + If(_url.Contains("?"), "&", "?") + "ReadOnly=" + p_VisReadOnly.ToString + "&ShowToolbar=" + p_ShowToolbar.ToString + "&ShowTools=" + p_ShowTools.ToString + "&ShowToolToggle=" + p_ShowToolToggle.ToString
            Case ContentTypeEnum.Insights
                _url = _url + "/insights"
                If Not String.IsNullOrWhiteSpace(p_Subject) Then
                    _url = _url + "?Subject=" + System.Net.WebUtility.UrlEncode(p_Subject)
                End If
            Case ContentTypeEnum.InsightVisualisation
                Dim _insightParams = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, String))(System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_InsightChartID)))
                Dim _insightId As String = _insightParams.Item("InsightID")
                Dim _signature As String = _insightParams.Item("Signature")
                Dim _subject As String = _insightParams.Item("Subject")
                Dim _question As String = _insightParams.Item("Question")
                _url = _url + "/vis?InsightID=" + _insightId + "&InsightSignature=" + _signature + "&Subject=" + System.Net.WebUtility.UrlEncode(_subject) + "&Question=" + System.Net.WebUtility.UrlEncode(_question) + "&ReadOnly=" + p_VisReadOnly.ToString + "&ShowToolbar=" + p_ShowToolbar.ToString + "&ShowTools=" + p_ShowTools.ToString + "&ShowToolToggle=" + p_ShowToolToggle.ToString
        End Select

        ' Load normally has already created CoreWebView2 with its own data folder; this covers a
        ' call made before that has happened.
        If WebView21.CoreWebView2 Is Nothing Then
            Await WebView21.EnsureCoreWebView2Async()
        End If
        ' Exposes the public handler methods to page script under the name "dotnet"; it is done
        ' before setting Source so the page being opened can reach them.
        WebView21.CoreWebView2.AddHostObjectToScript("dotnet", Me)
        ' Setting Source starts navigation; a URL that Uri cannot parse throws here instead.
        WebView21.Source = New Uri(_url)
    End Function

    Private Async Sub InteropAnalyticsControl_Load(_sender As Object, _eventArgs As EventArgs) Handles MyBase.Load
        ' Browser data goes to a folder under LocalApplicationData\zalteza named after this
        ' assembly, so it does not depend on the host executable's folder.
        Dim _dataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "zalteza", System.Reflection.Assembly.GetExecutingAssembly.GetName.Name)
        ' Nothing for the browser folder and options takes the installed WebView2 runtime with
        ' default settings.
        Dim _environment = Await CoreWebView2Environment.CreateAsync(Nothing, _dataFolder, Nothing)
        ' Binds the WebView control to this environment, so its browser data uses the folder
        ' above.
        Await Me.WebView21.EnsureCoreWebView2Async(_environment)
    End Sub

End Class
