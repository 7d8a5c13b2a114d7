''' <summary>
''' Writes and removes the registry entries that mark a COM class as an ActiveX control, for
''' InteropAnalyticsControl's ComRegisterFunction and ComUnregisterFunction.
''' </summary>
Friend Module ComRegistration

    ' OLEMISC_SETCLIENTSITEFIRST, ACTIVATEWHENVISIBLE, INSIDEOUT and RECOMPOSEONRESIZE.
    Private Const MiscStatus As String = "131457"

    ''' <summary>
    ''' Format "B" wraps the GUID in braces, and upper-casing gives one spelling for the key that
    ''' registration and unregistration both use.
    ''' </summary>
    Private Function ClassKeyName(ByVal t As Type) As String
        Return "CLSID\" + t.GUID.ToString("B").ToUpperInvariant
    End Function

    Public Sub RegisterControl(ByVal t As Type)
        Try
            ' CreateSubKey opens the key when it already exists, so registering again overwrites
            ' the values instead of failing.
            Using classKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ClassKeyName(t))
                classKey.CreateSubKey("Control").Close()
                Using miscKey = classKey.CreateSubKey("MiscStatus")
                    miscKey.SetValue("", "0")
                    miscKey.CreateSubKey("1").SetValue("", MiscStatus)
                End Using
                ' Without a Guid attribute on the assembly the cast yields Nothing and .Value
                ' throws, which surfaces below as ComRegistrationException.
                Dim typeLib = DirectCast(Attribute.GetCustomAttribute(t.Assembly, GetType(Runtime.InteropServices.GuidAttribute)), Runtime.InteropServices.GuidAttribute)
                classKey.CreateSubKey("TypeLib").SetValue("", "{" + typeLib.Value.ToUpperInvariant + "}")
                Dim version = t.Assembly.GetName.Version
                classKey.CreateSubKey("Version").SetValue("", version.Major.ToString + "." + version.Minor.ToString)
            End Using
        Catch ex As Exception
            ' Every failure is rethrown as one exception type, with the cause kept as
            ' InnerException.
            Throw New ComRegistrationException("Registering the control failed: " + ex.Message, ex)
        End Try
    End Sub

    Public Sub UnregisterControl(ByVal t As Type)
        Try
            Using classKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ClassKeyName(t), True)
                ' An unregistered class has nothing to remove, so this returns without error.
                If classKey Is Nothing Then Return
                For Each name In {"Control", "MiscStatus", "TypeLib", "Version"}
                    ' False tolerates a subkey that is already missing; the CLSID key itself is
                    ' kept, with only these four subkeys removed.
                    classKey.DeleteSubKeyTree(name, False)
                Next
            End Using
        Catch ex As Exception
            Throw New ComRegistrationException("Unregistering the control failed: " + ex.Message, ex)
        End Try
    End Sub

End Module
