''' <summary>
''' The registration service's contract. AddUser sends the unwrapped AddUser body with SOAP 1.1
''' action http://processing.dorsabex.org/AddUser; an application config names it as
''' ServiceReference1.processSoap in its client endpoint.
''' </summary>
<System.ServiceModel.ServiceContractAttribute(Namespace:="http://processing.dorsabex.org/", ConfigurationName:="ServiceReference1.processSoap")>  _
Public Interface processSoap

    <System.ServiceModel.OperationContractAttribute(Action:="http://processing.dorsabex.org/AddUser", ReplyAction:="*")>  _
    Function AddUser(ByVal request As CProf.ServiceReference1.AddUserRequest) As CProf.ServiceReference1.AddUserResponse
End Interface
