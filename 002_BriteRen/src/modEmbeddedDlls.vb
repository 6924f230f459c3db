Imports System.IO
Imports System.Reflection

Module modEmbeddedDLLs
    Public Resources As ArrayList
    Public Sub InitEmbeddedDllHandler()
        ' Filled before the handler is attached, so the handler never sees Resources as Nothing.
        Resources = New ArrayList(Assembly.GetExecutingAssembly.GetManifestResourceNames())

        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
    End Sub

    Public Function CurrentDomain_AssemblyResolve(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        Try
            Dim arr() As String = e.Name.Split(","c)
            Dim file As String = Assembly.GetExecutingAssembly.GetName.Name & "." & arr(0) & ".dll"

            If Resources.Contains(file) Then
                Using s As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(file)
                    Dim data() As Byte = New [Byte](CInt(s.Length) - 1) {}
                    s.Read(data, 0, CInt(s.Length))

                    Return Assembly.Load(data)
                End Using
            End If
        Catch ex As Exception
            Logevent("Dynamic DLL Load error: " & ex.Message)
        End Try

        ' Returned when no matching resource exists or loading failed.
        Return Nothing
    End Function
End Module
