' Example host: does installutil's part where Mono's can't (its installutil takes no /Name=value
' parameters, and its InstallContext keeps the "/" in names and lowercases values). Loads the
' assembly named last on the command line and runs each of its classes marked
' <RunInstaller(True)>, with the /Name=value arguments before it as the context's parameters.
Module InstallHost
    Function Main(ByVal args As String()) As Integer
        For Each type In Assembly.LoadFrom(args.Last()).GetTypes()
            Dim marked = CType(Attribute.GetCustomAttribute(type, GetType(RunInstallerAttribute)), RunInstallerAttribute)
            If marked IsNot Nothing AndAlso marked.RunInstaller Then
                Dim installer = CType(Activator.CreateInstance(type), Installer)
                installer.Context = New InstallContext()
                For Each parameter In args.Take(args.Length - 1)
                    Dim pair = parameter.TrimStart("/"c, "-"c).Split({"="c}, 2)
                    installer.Context.Parameters(pair(0)) = pair(1)
                Next
                Dim state As New Hashtable
                Try
                    installer.Install(state)
                    installer.Commit(state)
                Catch ex As Exception
                    Console.Error.WriteLine("The install failed: " & ex.Message)
                    Return 1
                End Try
            End If
        Next
        Console.WriteLine("The install has completed.")
        Return 0
    End Function
End Module
