''' <summary>
''' An example host: puts the control on a form, sets its properties from Name=Value arguments,
''' shows the view and prints on standard output what the control tells it.
''' </summary>
Module Program

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this instance, and DockStyle.Fill makes
    ''' it fill the form.
    ''' </summary>
    Private WithEvents View As New InteropAnalyticsControl With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Kept so Host_Shown can go over the same arguments again after the form appears.
    ''' </summary>
    Private Arguments As String()

    Sub Main(args As String())
        Arguments = args
        For Each argument In args
            ' Splitting into at most two parts keeps any further '=' in the value, so
            ' "Question=a=b" sets Question to "a=b".
            Dim parts = argument.Split({"="c}, 2)
            ' GetProperty does a case-sensitive public lookup; names that are not writable
            ' properties, such as the handler names and ShowDevTools, are skipped here and acted
            ' on in Host_Shown.
            Dim prop = GetType(InteropAnalyticsControl).GetProperty(parts(0))
            If prop IsNot Nothing AndAlso prop.CanWrite Then
                ' Enum values are parsed by member name, as in "ContentType=Dashboard"; any other
                ' value must convert to the property's type through Convert.ChangeType.
                prop.SetValue(View, If(prop.PropertyType.IsEnum, [Enum].Parse(prop.PropertyType, parts(1)), Convert.ChangeType(parts(1), prop.PropertyType)))
            End If
        Next
        Dim host As New Form With {.Text = "Analytics", .Width = 800, .Height = 450}
        host.Controls.Add(View)
        ' LoadView waits for Shown, so the control is already on a visible form when it loads.
        AddHandler host.Shown, AddressOf Host_Shown
        Application.Run(host)
    End Sub

    Private Async Sub Host_Shown(sender As Object, e As EventArgs)
        Await View.LoadView()
        ' The browser is the control's first child, read late-bound; Source?. prints nothing when
        ' LoadView did not navigate.
        Console.WriteLine("Source: " & CObj(View.Controls(0)).Source?.ToString)
        ' The page's script calls these handlers by name through the "dotnet" host object.
        For Each argument In Arguments
            Dim parts = argument.Split({"="c}, 2)
            If parts(0).EndsWith("Handler") Then
                ' CallByName passes the value as the handler's single string argument, as page
                ' script would, so any events it raises print before its result.
                Console.WriteLine(parts(0) & " returned " & CallByName(View, parts(0), CallType.Method, parts(1)).ToString)
            ElseIf parts(0) = "ShowDevTools" Then
                View.ShowDevTools()
            End If
        Next
    End Sub

    Private Sub View_Drilldown(sender As Object, e As DrillDownEventArgs) Handles View.Drilldown
        Console.WriteLine("Drilldown: Subject=" & e.Subject & " Name=" & e.Name & " User=" & e.User)
        For Each value As DrillDownDataValues In e.DataValues
            Console.WriteLine("  " & value.Name & "=" & value.COMValue)
        Next
    End Sub

    Private Sub View_AIChatMessage(sender As Object, e As AIChatMessageEventArgs) Handles View.AIChatMessage
        Console.WriteLine("AIChatMessage: Subject=" & e.Subject & " Question=" & e.Question & " Sequence=" & e.AIChatMessage.Sequence)
    End Sub

    Private Sub View_AIChatShowCharts(sender As Object, e As AIChatShowChartEventArgs) Handles View.AIChatShowCharts
        For Each chartID In e.AIChatChartIDs
            Console.WriteLine("AIChatChartID=" & chartID)
        Next
    End Sub

    Private Sub View_InsightOpened(sender As Object, e As InsightsEventArgs) Handles View.InsightOpened
        Console.WriteLine("InsightChartID=" & e.InsightChartID)
    End Sub

End Module
