''' <summary>
''' What the control does, run the way a host and the page's script run it. The tests of this class
''' run one after another, since MessagesShown closes every open form.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' The same session GUID goes into the chat event and the expected address, proving it survives
    ''' the trip through a chart ID.
    ''' </summary>
    Private Const Session As String = "0f8fad5b-d9cb-469f-a165-70867728950e"

    ''' <summary>
    ''' Assumes the browser is always the control's first child.
    ''' </summary>
    Private Shared Function Browser(view As InteropAnalyticsControl) As WebView2
        Return DirectCast(view.Controls(0), WebView2)
    End Function

    Private Shared Function Address(view As InteropAnalyticsControl) As String
        ' Blocks until LoadView finishes; Source stays Nothing whenever LoadView declines to
        ' navigate.
        view.LoadView().Wait()
        Return Browser(view).Source?.ToString
    End Function

    ''' <summary>
    ''' Closes each message box that the action shows, and counts them.
    ''' </summary>
    Private Shared Function MessagesShown(action As Action) As Integer
        ' Lambdas can change count, and the timer is disposed when the action returns.
        Dim count = 0
        ' A WinForms timer ticks only through a message loop; the modal loop of a message box
        ' supplies one, so ticks fire while the action is blocked.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        ' Every open form is closed and counted, not only message
                                        ' boxes, so a form left open by another test would add to
                                        ' the count.
                                        For Each box In Application.OpenForms.OfType(Of Form).ToList()
                                            count += 1
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return count
    End Function

    <Fact>
    Public Sub LoadView_SendsTheBrowserToTheDashboardWithTheControlAsDotnet()
        Dim view As New InteropAnalyticsControl With {.Server = "localhost:8080", .ContentType = InteropAnalyticsControl.ContentTypeEnum.Dashboard, .ID = "42"}
        ' Dashboard with ID 42 gives the path /dashboard/42, and a localhost server is reached
        ' over http.
        Assert.Equal("http://localhost:8080/dashboard/42", Address(view))
        ' Page script reaches the control under the host object name "dotnet".
        Assert.Same(view, Browser(view).CoreWebView2.HostObjects("dotnet"))
    End Sub

    <Theory>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.Full, "zalteza.com", Nothing, Nothing, "https://acme.zalteza.com/")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.Dashboard, "localhost:8080", Nothing, Nothing, "http://localhost:8080/")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.AIChat, "localhost:8080", Nothing, "Sales", "http://localhost:8080/copilot?Subject=Sales&Question=Why")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.AIChat, "localhost:8080", Nothing, "R&D #2", "http://localhost:8080/copilot?Subject=R%26D+%232&Question=Why")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.Visualisation, "localhost:8080", "3", Nothing, "http://localhost:8080/vis?ID=3&ReadOnly=True&ShowToolbar=False&ShowTools=False&ShowToolToggle=False")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.Visualisation, "localhost:8080", Nothing, "Sales", "http://localhost:8080/vis?Subject=Sales&ReadOnly=True&ShowToolbar=False&ShowTools=False&ShowToolToggle=False")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.Visualisation, "localhost:8080", Nothing, Nothing, "http://localhost:8080/vis?ReadOnly=True&ShowToolbar=False&ShowTools=False&ShowToolToggle=False")>
    <InlineData(InteropAnalyticsControl.ContentTypeEnum.Insights, "localhost:8080", Nothing, "Sales", "http://localhost:8080/insights?Subject=Sales")>
    Public Sub LoadView_BuildsTheAddressForEachContentType(contentType As InteropAnalyticsControl.ContentTypeEnum, server As String, id As String, subject As String, expected As String)
        ' Question is set only with a subject, so the rows with a subject carry Question=Why, and
        ' VisReadOnly shows as ReadOnly=True in Visualisation addresses. In the expected values,
        ' only the server without localhost gets https with the tenant as subdomain. "R&D #2" is
        ' form-encoded as R%26D+%232: space to '+', '&' to %26, '#' to %23. A Visualisation uses
        ' ID when given, otherwise Subject, otherwise neither.
        Dim view As New InteropAnalyticsControl With {.Tenant = "acme", .Server = server, .ContentType = contentType, .ID = id, .Subject = subject, .Question = If(subject Is Nothing, Nothing, "Why"), .VisReadOnly = True}
        Assert.Equal(expected, Address(view))
    End Sub

    <Fact>
    Public Sub LoadView_WithoutServerTenantOrSubjectShowsAMessageAndDoesNotNavigate()
        ' Each view lacks one thing: a server, a tenant for the non-localhost server, or a subject
        ' for AIChat.
        Dim noServer As New InteropAnalyticsControl With {.Server = Nothing}
        Dim noTenant As New InteropAnalyticsControl With {.Server = "zalteza.com"}
        Dim noSubject As New InteropAnalyticsControl With {.Server = "localhost", .ContentType = InteropAnalyticsControl.ContentTypeEnum.AIChat, .Question = "Why"}
        For Each view In {noServer, noTenant, noSubject}
            ' Exactly one message per case, and Source stays Nothing.
            Assert.Equal(1, MessagesShown(Sub() Address(view)))
            Assert.Null(Browser(view).Source)
        Next
    End Sub

    <Fact>
    Public Sub Load_CreatesTheBrowserDataFolderAndShowDevToolsOpensTheDevToolsWindow()
        ' Deleting the folder first makes the assertion below prove that this run created it.
        Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "zalteza", GetType(InteropAnalyticsControl).Assembly.GetName.Name)
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        Dim view As New InteropAnalyticsControl With {.Server = "localhost:8080"}
        Using host As New Form
            host.Controls.Add(view)
            host.Show()
            ' Checked before LoadView, so showing the control on a form is enough to create the
            ' folder.
            Assert.True(IO.Directory.Exists(folder))
            view.LoadView().Wait()
            view.ShowDevTools()
            ' Single fails unless exactly one DevTools window opened; closing it keeps it from
            ' being counted by MessagesShown in later tests.
            Application.OpenForms.OfType(Of Form).Single(Function(f) f.Text = "DevTools").Close()
        End Using
    End Sub

    <Fact>
    Public Sub DrilldownHandler_RaisesDrilldownWithItsDataValuesAndReturnsCancel()
        Dim view As New InteropAnalyticsControl
        Dim raised As DrillDownEventArgs = Nothing
        AddHandler view.Drilldown, Sub(sender, e)
                                       raised = e
                                       e.Cancel = True
                                   End Sub
        ' The data values list pairs in either key/value order, and a pair without a value yields
        ' an empty value, as "Note=" shows.
        Dim result = view.DrilldownHandler("{""Subject"":""Sales"",""Name"":""Grid"",""User"":""ann"",""DataValues"":[{""key"":""Region"",""value"":""West""},{""value"":""2025"",""key"":""Year""},{""key"":""Note""}]}")
        ' The handler returns Cancel as a lowercase string, "true" here because the event handler
        ' set it.
        Assert.Equal("true", result)
        Assert.Equal({"Sales", "Grid", "ann"}, {raised.Subject, raised.Name, raised.User})
        Assert.Equal({"Region=West", "Year=2025", "Note="}, raised.DataValues.Cast(Of DrillDownDataValues).Select(Function(v) v.Name & "=" & v.COMValue))
    End Sub

    <Fact>
    Public Sub CopilotHandler_RaisesAIChatMessageForAnAnswerAndNothingForAnotherEvent()
        Dim view As New InteropAnalyticsControl With {.Subject = "Sales", .Question = "Why"}
        Dim raised As New List(Of EventArgs)
        AddHandler view.AIChatMessage, Sub(sender, e)
                                           raised.Add(e)
                                           e.Cancel = True
                                       End Sub
        AddHandler view.AIChatShowCharts, Sub(sender, e) raised.Add(e)
        ' An "Answer" event raises AIChatMessage and returns its Cancel as a Boolean; Subject and
        ' Question come from the control's properties, not from the JSON.
        Assert.Equal(True, view.CopilotHandler("{""EventName"":""Answer"",""AIChatMessage"":{""Sequence"":3}}"))
        Dim answer = DirectCast(raised.Single(), AIChatMessageEventArgs)
        Assert.Equal({"Sales", "Why", "3"}, {answer.Subject, answer.Question, answer.AIChatMessage.Sequence.ToString})
        ' Any other event name raises nothing here and returns False.
        Assert.Equal(False, view.CopilotHandler("{""EventName"":""typing"",""AIChatMessage"":{""Sequence"":4}}"))
        Assert.Single(raised)
    End Sub

    <Fact>
    Public Sub CopilotHandler_ShowChartsGivesAChartIDThatLoadViewShows()
        Dim view As New InteropAnalyticsControl With {.Server = "localhost:8080"}
        Dim charts As AIChatShowChartEventArgs = Nothing
        AddHandler view.AIChatShowCharts, Sub(sender, e) charts = e
        ' Returns False because no handler set Cancel; the two dashboard object IDs yield two
        ' chart IDs.
        Assert.Equal(False, view.CopilotHandler("{""EventName"":""showcharts"",""ChatSessionId"":""" & Session & """,""AIChatMessage"":{""Sequence"":3},""DashboardObjectIDs"":[""7"",""9""]}"))
        Assert.Equal(2, charts.AIChatChartIDs.Count)
        ' Collection indexes are one-based, so this is the chart for object "9"; LoadView unpacks
        ' its session and sequence into CopilotSession, ID and CopilotSequence, with
        ' ReadOnly=False since VisReadOnly was never set.
        view.AIChatChartID = charts.AIChatChartIDs(2)
        view.ContentType = InteropAnalyticsControl.ContentTypeEnum.AIChatVisualisation
        Assert.Equal("http://localhost:8080/vis?CopilotSession=" & Session & "&ID=9&CopilotSequence=3&ReadOnly=False&ShowToolbar=False&ShowTools=False&ShowToolToggle=False", Address(view))
    End Sub

    <Fact>
    Public Sub InsightsHandler_RaisesInsightOpenedWithAChartIDThatLoadViewShows()
        Dim view As New InteropAnalyticsControl With {.Server = "localhost:8080"}
        Dim insight As InsightsEventArgs = Nothing
        AddHandler view.InsightOpened, Sub(sender, e) insight = e
        ' InsightsHandler returns its Cancel as the string "false", and the chart ID it raises
        ' carries ID, Signature, Subject and Question, which the address later form-encodes as
        ' "Why+%26+how".
        Assert.Equal("false", view.InsightsHandler("{""Subject"":""Sales"",""ID"":""5"",""Signature"":""abc"",""Question"":""Why & how""}"))
        view.InsightChartID = insight.InsightChartID
        view.ContentType = InteropAnalyticsControl.ContentTypeEnum.InsightVisualisation
        Assert.Equal("http://localhost:8080/vis?InsightID=5&InsightSignature=abc&Subject=Sales&Question=Why+%26+how&ReadOnly=False&ShowToolbar=False&ShowTools=False&ShowToolToggle=False", Address(view))
    End Sub

    ''' <summary>
    ''' Calls the control's function marked with the attribute, through reflection as RegAsm does.
    ''' </summary>
    Private Shared Sub CallComFunction(marker As Type, argument As Type)
        ' The marked functions are non-public and Shared; Single requires exactly one method per
        ' attribute.
        GetType(InteropAnalyticsControl).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Single(Function(m) m.IsDefined(marker, False)).Invoke(Nothing, {argument})
    End Sub

    <Fact>
    Public Sub ComRegisterFunction_WritesTheActiveXEntriesAndComUnregisterFunctionRemovesThem()
        ' ClassId is already upper case, so this matches the key name that registration builds.
        Dim name = "CLSID\{" & InteropAnalyticsControl.ClassId & "}"
        CallComFunction(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), GetType(InteropAnalyticsControl))
        Dim classKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(name)
        ' Names are lower-cased and sorted, so neither case nor enumeration order affects the
        ' comparison.
        Assert.Equal({"control", "miscstatus", "typelib", "version"}, classKey.GetSubKeyNames.Select(Function(k) k.ToLowerInvariant).OrderBy(Function(k) k))
        Assert.Equal({"0", "131457"}, {classKey.OpenSubKey("MiscStatus").GetValue(""), classKey.OpenSubKey("MiscStatus\1").GetValue("")})
        Assert.Equal("{85218ABD-D2E2-4006-B64E-8035BD429656}", classKey.OpenSubKey("TypeLib").GetValue(""))
        Assert.Equal("1.0", classKey.OpenSubKey("Version").GetValue(""))
        CallComFunction(GetType(Runtime.InteropServices.ComUnregisterFunctionAttribute), GetType(InteropAnalyticsControl))
        ' The CLSID key survives unregistration, but with no subkeys left.
        Assert.Empty(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(name).GetSubKeyNames)
    End Sub

    <Fact>
    Public Sub ComRegisterFunction_FailureSurfacesAsComRegistrationException()
        ' A Nothing type makes the key name throw NullReferenceException; the control wraps it in
        ' ComRegistrationException, and reflection wraps that in TargetInvocationException.
        Dim failure = Assert.Throws(Of Reflection.TargetInvocationException)(Sub() CallComFunction(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), Nothing))
        Assert.IsType(Of NullReferenceException)(Assert.IsType(Of ComRegistrationException)(failure.InnerException).InnerException)
    End Sub

    <Fact>
    Public Sub ActiveXProperties_ConvertOleColoursAndRefuseABackgroundImage()
        ' OLE colours are ordered 0x00BBGGRR, so &HFF is red and &HFF0000 is blue, and both read
        ' back unchanged.
        Dim view As New InteropAnalyticsControl With {.ForegroundColor = &HFF, .BackgroundColor = &HFF0000}
        Assert.Equal({Color.Red.ToArgb, Color.Blue.ToArgb}, {view.ForeColor.ToArgb, view.BackColor.ToArgb})
        Assert.Equal({&HFF, &HFF0000}, {view.ForegroundColor, view.BackgroundColor})
        ' Setting a background image shows one message and keeps no image.
        Assert.Equal(1, MessagesShown(Sub() view.BackgroundImage = New Bitmap(1, 1)))
        Assert.Null(view.BackgroundImage)
    End Sub

    ''' <summary>
    ''' Focus goes to another window, as it does from an ActiveX control to its host, so WinForms
    ''' itself raises none of these events.
    ''' </summary>
    <Fact>
    Public Sub FocusLeavingAChildControl_RaisesLeaveValidatingAndValidated()
        Dim child As New TextBox, elsewhere As New TextBox
        Dim view As New InteropAnalyticsControl
        view.Controls.Add(child)
        Dim raised As New List(Of String)
        AddHandler view.Leave, Sub() raised.Add("Leave")
        AddHandler view.Validating, Sub() raised.Add("Validating")
        AddHandler view.Validated, Sub() raised.Add("Validated")
        Using host As New Form, other As New Form
            host.Controls.Add(view)
            other.Controls.Add(elsewhere)
            host.Show()
            other.Show()
            host.Activate()
            child.Focus()
            ' DoEvents lets the focus messages be handled before the events are recorded.
            Application.DoEvents()
            ' Drops whatever the initial focusing raised, so only events from focus leaving are
            ' checked.
            raised.Clear()
            other.Activate()
            elsewhere.Focus()
            Application.DoEvents()
            ' Leave, Validating and Validated arrive in that order after focus goes to the other
            ' form.
            Assert.Equal({"Leave", "Validating", "Validated"}, raised)
        End Using
    End Sub

End Class
