' Example: Example.exe FILE [NAME=VALUE | NAME]...
' Opens FILE with XmlConfig, stores each NAME=VALUE and prints each bare NAME's value.
Imports mjXmlConfig

Module Program

    Sub Main(ByVal args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: Example.exe FILE [NAME=VALUE | NAME]...")
            Environment.Exit(2)
        End If

        Dim config As New XmlConfig(args(0))
        For Each arg As String In args.Skip(1)
            Dim pos As Integer = arg.IndexOf("="c)
            If pos >= 0 Then
                config.SetData(arg.Substring(0, pos), arg.Substring(pos + 1))
            Else
                Console.WriteLine(arg & "=" & config.GetData(arg, "(not set)"))
            End If
        Next
    End Sub

End Module
