Imports System.ServiceModel
Imports CProf.ServiceReference1

Public Class RegistrationTests
    ''' <summary>
    ''' Binding port 0 and then releasing it yields a port with nothing listening on it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function Client(port As Integer) As processSoapClient
        Return New processSoapClient(New BasicHttpBinding(), New EndpointAddress($"http://127.0.0.1:{port}/process.asmx"))
    End Function

    <Fact>
    Public Sub AddUserSendsTheFieldsInOrderAndReturnsTheServiceResult()
        ' Walks up from the assembly's location until it reaches a directory containing the stub
        ' script.
        Dim root = GetType(RegistrationTests).Assembly.Location
        Do Until File.Exists(IO.Path.Combine(root, "stubs/registration/service.py"))
            root = IO.Path.GetDirectoryName(root)
        Loop
        Dim port = FreePort()
        ' The stub takes the port as an argument, and its standard output is redirected so the
        ' test can read what it logs.
        Dim service = Process.Start(New ProcessStartInfo("python3", $"stubs/registration/service.py {port}") With {
            .WorkingDirectory = root, .UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' The first line is read only to wait until the stub is ready before the call is made.
            service.StandardOutput.ReadLine()
            Dim result = Client(port).AddUser("Ana", Nothing, Nothing, "ana@example.com", 0, "1 Bean Street", Nothing, 0, "ana", "secret", "CERT", "PAY-1", "Ana's Coffee")
            Assert.False(result)
            ' Arguments passed as Nothing are missing from the logged fields, and the integer
            ' zeros arrive as the string "0".
            Assert.Equal("AddUser {""Contact"": ""Ana"", ""Email"": ""ana@example.com"", ""Country"": ""0"", ""MainAddress"": ""1 Bean Street"", ""PostCode"": ""0"", " &
                         """Username"": ""ana"", ""Password"": ""secret"", ""cert"": ""CERT"", ""PayID"": ""PAY-1"", ""Company"": ""Ana's Coffee""}", service.StandardOutput.ReadLine())
        Finally
            ' Killing the stub in Finally stops it even when an assertion fails.
            service.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AnEndpointThatDoesNotAnswerIsAnException()
        ' Nothing listens on the fresh port, so the call fails. ThrowsAny also accepts exception
        ' types derived from CommunicationException.
        Assert.ThrowsAny(Of CommunicationException)(Function() Client(FreePort()).AddUser("Ana", Nothing, Nothing, Nothing, 0, Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing))
    End Sub
End Class
