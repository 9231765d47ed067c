Imports CProf.ServiceReference1

''' <summary>
''' Registers one user through processSoapClient, whose endpoint comes from App.config, and prints
''' the service's answer.
''' </summary>
Module Register
    Sub Run()
        Using client As New processSoapClient()
            Console.WriteLine("endpoint: " & client.Endpoint.Address.ToString())
            Dim result = client.AddUser("Ana Roaster", "555-0100", Nothing, "ana@example.com", 49, "1 Bean Street", "Hesse", 60311, "ana", "secret", "CERT-1", "PAY-1", "Ana's Coffee")
            Console.WriteLine("AddUser result: " & result)
        End Using
    End Sub
End Module
