' Stands in for RegAsm, the .NET Framework's COM registration tool, which is Windows-only. It writes
' no entries of its own: as RegAsm does, it calls each public type's ComRegisterFunction (with /u,
' its ComUnregisterFunction), which writes the type's own registry entries.
Module RegAsm

    Function Main(args As String()) As Integer
        Dim unregister = args.Contains("/u", StringComparer.OrdinalIgnoreCase)
        Dim marker = If(unregister, GetType(ComUnregisterFunctionAttribute), GetType(ComRegisterFunctionAttribute))
        Try
            Dim library = Assembly.LoadFrom(args.First(AddressOf IO.File.Exists))
            For Each t In library.GetExportedTypes()
                For Each method In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                    If method.IsDefined(marker, False) Then
                        method.Invoke(Nothing, {t})
                        Console.WriteLine(If(unregister, "Unregistered ", "Registered ") & t.FullName & " " & t.GUID.ToString("B").ToUpperInvariant)
                    End If
                Next
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Return 1
        End Try
    End Function

End Module
