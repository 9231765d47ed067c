' Client-side SOAP plumbing for one remote operation that registers a user account and answers
' with a success flag. The caller either gives processSoapClient thirteen field values or builds
' an AddUserRequest itself. The flat overload copies the values into an AddUserRequestBody, wraps
' it in an AddUserRequest, and sends it over the WCF channel that the client base class owns. The
' reply comes back as an AddUserResponse whose AddUserResponseBody holds the Boolean result, and
' the flat overload unwraps it. The element names, namespaces and Order values on these types fix
' the XML layout the service expects, so they must change only together with the service contract.
Imports System.Runtime.Serialization


''' <summary>
''' Unwrapped message contract: no extra wrapper element is added, so the Body member below becomes
''' the SOAP body element itself.
''' </summary>
<System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(IsWrapped:=false),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class AddUserRequest
    
    ''' <summary>
    ''' Serialized as the AddUser element, which is the name the service uses to match the request
    ''' to its operation.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Name:="AddUser", Namespace:="http://processing.dorsabex.org/", Order:=0)>  _
    Public Body As CProf.ServiceReference1.AddUserRequestBody
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal Body As CProf.ServiceReference1.AddUserRequestBody)
        MyBase.New
        Me.Body = Body
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.Runtime.Serialization.DataContractAttribute(Namespace:="http://processing.dorsabex.org/"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class AddUserRequestBody
    
    ''' <summary>
    ''' With EmitDefaultValue false, a string member left as Nothing is omitted from the XML instead
    ''' of being sent as an empty or nil element. Order fixes the element sequence from 0 through
    ''' 12.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
    Public Contact As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=1)>  _
    Public Phone As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
    Public Fax As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
    Public Email As String
    
    ''' <summary>
    ''' This member lacks EmitDefaultValue false, so the integer is always written: a zero Country
    ''' is sent as 0 rather than omitted.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
    Public Country As Integer
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
    Public MainAddress As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
    Public Province As String
    
    ''' <summary>
    ''' The postcode is numeric, so leading zeros are lost before sending: "01234" converted to
    ''' Integer travels as 1234.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
    Public PostCode As Integer
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=8)>  _
    Public Username As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=9)>  _
    Public Password As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=10)>  _
    Public cert As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=11)>  _
    Public PayID As String
    
    <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=12)>  _
    Public Company As String
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal Contact As String, ByVal Phone As String, ByVal Fax As String, ByVal Email As String, ByVal Country As Integer, ByVal MainAddress As String, ByVal Province As String, ByVal PostCode As Integer, ByVal Username As String, ByVal Password As String, ByVal cert As String, ByVal PayID As String, ByVal Company As String)
        MyBase.New
        Me.Contact = Contact
        Me.Phone = Phone
        Me.Fax = Fax
        Me.Email = Email
        Me.Country = Country
        Me.MainAddress = MainAddress
        Me.Province = Province
        Me.PostCode = PostCode
        Me.Username = Username
        Me.Password = Password
        Me.cert = cert
        Me.PayID = PayID
        Me.Company = Company
    End Sub
End Class

<System.ServiceModel.MessageContractAttribute(IsWrapped:=false),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
Public Class AddUserResponse
    
    ''' <summary>
    ''' Deserialized from the AddUserResponse element in the reply body.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Name:="AddUserResponse", Namespace:="http://processing.dorsabex.org/", Order:=0)>  _
    Public Body As CProf.ServiceReference1.AddUserResponseBody
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal Body As CProf.ServiceReference1.AddUserResponseBody)
        MyBase.New
        Me.Body = Body
    End Sub
End Class

<System.Runtime.Serialization.DataContractAttribute(Namespace:="http://processing.dorsabex.org/"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class AddUserResponseBody
    
    ''' <summary>
    ''' If the reply lacks this element, the field keeps the Boolean default of False, so a missing
    ''' value looks the same as a rejected request.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=0)>  _
    Public AddUserResult As Boolean
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal AddUserResult As Boolean)
        MyBase.New
        Me.AddUserResult = AddUserResult
    End Sub
End Class

''' <summary>
''' Typed proxy: ClientBase creates, opens and closes the channel, and this class adds the operation
''' methods on top of it.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class processSoapClient
    Inherits System.ServiceModel.ClientBase(Of CProf.ServiceReference1.processSoap)
    Implements CProf.ServiceReference1.processSoap
    
    ''' <summary>
    ''' Takes the binding and address from the application's configuration for the processSoap
    ''' contract. ClientBase throws if that configuration has no matching endpoint or has more than
    ''' one.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Selects a named endpoint section from configuration when several exist.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Keeps the configured binding but sends to the given address instead of the configured one.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Needs no configuration file, because the binding and the address are supplied in code.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function AddUser(ByVal request As CProf.ServiceReference1.AddUserRequest) As CProf.ServiceReference1.AddUserResponse Implements CProf.ServiceReference1.processSoap.AddUser
        ' The channel is created and opened on first use. Transport failures and SOAP faults from
        ' the service arrive here as exceptions, not as a False result.
        Return MyBase.Channel.AddUser(request)
    End Function
    
    Public Function AddUser(ByVal Contact As String, ByVal Phone As String, ByVal Fax As String, ByVal Email As String, ByVal Country As Integer, ByVal MainAddress As String, ByVal Province As String, ByVal PostCode As Integer, ByVal Username As String, ByVal Password As String, ByVal cert As String, ByVal PayID As String, ByVal Company As String) As Boolean
        ' Each argument is copied unchanged, and the body's serialization rules drop any string
        ' that is Nothing from the message.
        Dim inValue As CProf.ServiceReference1.AddUserRequest = New CProf.ServiceReference1.AddUserRequest()
        inValue.Body = New CProf.ServiceReference1.AddUserRequestBody()
        inValue.Body.Contact = Contact
        inValue.Body.Phone = Phone
        inValue.Body.Fax = Fax
        inValue.Body.Email = Email
        inValue.Body.Country = Country
        inValue.Body.MainAddress = MainAddress
        inValue.Body.Province = Province
        inValue.Body.PostCode = PostCode
        inValue.Body.Username = Username
        inValue.Body.Password = Password
        inValue.Body.cert = cert
        inValue.Body.PayID = PayID
        inValue.Body.Company = Company
        ' Calling through the interface routes to the message-contract AddUser above, so both
        ' overloads share one path to the channel.
        Dim retVal As CProf.ServiceReference1.AddUserResponse = CType(Me,CProf.ServiceReference1.processSoap).AddUser(inValue)
        ' Reads the flag through retVal.Body, so a reply that deserialized without a body surfaces
        ' here as a NullReferenceException.
        Return retVal.Body.AddUserResult
    End Function
End Class
