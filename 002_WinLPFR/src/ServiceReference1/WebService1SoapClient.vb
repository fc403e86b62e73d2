' Wraps a SOAP web service behind a WCF client built on ClientBase, so callers can use plain
' strings and integers instead of message objects. Each operation comes in two forms: an advanced
' overload that takes the full request message and passes it to the channel, and a simple overload
' that builds the request and body, calls through the contract interface, and returns the single
' result field. The constructors only choose how the endpoint is configured; the channel opens on
' the first call.
Namespace ServiceReference1
'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class WebService1SoapClient
    Inherits System.ServiceModel.ClientBase(Of WinLPFR.ServiceReference1.WebService1Soap)
    Implements WinLPFR.ServiceReference1.WebService1Soap
    
    ''' <summary>
    ''' Takes the endpoint for this contract from the application configuration file.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Picks one named endpoint element from configuration, for when several endpoints exist for
    ''' the contract.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Uses the named configuration but replaces its address with the one given, so the same
    ''' binding settings can target another server.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Needs no configuration file: the binding and address are both supplied in code.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Hidden from IntelliSense. It implements the contract member under a prefixed name so the
    ''' public name Main stays free for the simple overload below.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function ServiceReference1_WebService1Soap_Main(ByVal request As WinLPFR.ServiceReference1.MainRequest) As WinLPFR.ServiceReference1.MainResponse Implements WinLPFR.ServiceReference1.WebService1Soap.Main
        Return MyBase.Channel.Main(request)
    End Function
    
    ''' <summary>
    ''' Returns Object, while the other simple overloads return String, so callers must cast the
    ''' result.
    ''' </summary>
    Public Function Main(ByVal sKey As String) As Object
        Dim inValue As WinLPFR.ServiceReference1.MainRequest = New WinLPFR.ServiceReference1.MainRequest()
        inValue.Body = New WinLPFR.ServiceReference1.MainRequestBody()
        inValue.Body.sKey = sKey
        ' The cast makes the call go through the contract interface and reach the prefixed
        ' implementation above. Calling Me.Main here would select this String overload, which
        ' cannot take a MainRequest.
        Dim retVal As WinLPFR.ServiceReference1.MainResponse = CType(Me,WinLPFR.ServiceReference1.WebService1Soap).Main(inValue)
        ' A response whose Body is Nothing throws a NullReferenceException here instead of
        ' returning Nothing.
        Return retVal.Body.MainResult
    End Function
    
    ''' <summary>
    ''' Unlike Main, this implementation keeps the public name, so both GetRegKey overloads are
    ''' visible and are told apart only by their parameters.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function GetRegKey(ByVal request As WinLPFR.ServiceReference1.GetRegKeyRequest) As WinLPFR.ServiceReference1.GetRegKeyResponse Implements WinLPFR.ServiceReference1.WebService1Soap.GetRegKey
        Return MyBase.Channel.GetRegKey(request)
    End Function
    
    ''' <summary>
    ''' The three arguments go unchanged into the body fields with the same names, for example iTip
    ''' 2 is sent as 2.
    ''' </summary>
    Public Function GetRegKey(ByVal sKey As String, ByVal iTip As Integer, ByVal spib As String) As String
        Dim inValue As WinLPFR.ServiceReference1.GetRegKeyRequest = New WinLPFR.ServiceReference1.GetRegKeyRequest()
        inValue.Body = New WinLPFR.ServiceReference1.GetRegKeyRequestBody()
        inValue.Body.sKey = sKey
        inValue.Body.iTip = iTip
        inValue.Body.spib = spib
        Dim retVal As WinLPFR.ServiceReference1.GetRegKeyResponse = CType(Me,WinLPFR.ServiceReference1.WebService1Soap).GetRegKey(inValue)
        Return retVal.Body.GetRegKeyResult
    End Function
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function ServiceReference1_WebService1Soap_ePrijava_GetVrstePrekrsaja(ByVal request As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequest) As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaResponse Implements WinLPFR.ServiceReference1.WebService1Soap.ePrijava_GetVrstePrekrsaja
        Return MyBase.Channel.ePrijava_GetVrstePrekrsaja(request)
    End Function
    
    ''' <summary>
    ''' Sends only sIMEI and returns the service's string result unchanged.
    ''' </summary>
    Public Function ePrijava_GetVrstePrekrsaja(ByVal sIMEI As String) As String
        Dim inValue As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequest = New WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequest()
        inValue.Body = New WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequestBody()
        inValue.Body.sIMEI = sIMEI
        Dim retVal As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaResponse = CType(Me,WinLPFR.ServiceReference1.WebService1Soap).ePrijava_GetVrstePrekrsaja(inValue)
        Return retVal.Body.ePrijava_GetVrstePrekrsajaResult
    End Function
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function ToVSDCone(ByVal request As WinLPFR.ServiceReference1.ToVSDConeRequest) As WinLPFR.ServiceReference1.ToVSDConeResponse Implements WinLPFR.ServiceReference1.WebService1Soap.ToVSDCone
        Return MyBase.Channel.ToVSDCone(request)
    End Function
    
    ''' <summary>
    ''' sREgID is an Integer despite its prefix and is sent as a number in the body.
    ''' </summary>
    Public Function ToVSDCone(ByVal sJID As String, ByVal sPIB As String, ByVal sREgID As Integer) As String
        Dim inValue As WinLPFR.ServiceReference1.ToVSDConeRequest = New WinLPFR.ServiceReference1.ToVSDConeRequest()
        inValue.Body = New WinLPFR.ServiceReference1.ToVSDConeRequestBody()
        inValue.Body.sJID = sJID
        inValue.Body.sPIB = sPIB
        inValue.Body.sREgID = sREgID
        Dim retVal As WinLPFR.ServiceReference1.ToVSDConeResponse = CType(Me,WinLPFR.ServiceReference1.WebService1Soap).ToVSDCone(inValue)
        Return retVal.Body.ToVSDConeResult
    End Function
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function ServiceReference1_WebService1Soap_GetPosetioce(ByVal request As WinLPFR.ServiceReference1.GetPosetioceRequest) As WinLPFR.ServiceReference1.GetPosetioceResponse Implements WinLPFR.ServiceReference1.WebService1Soap.GetPosetioce
        Return MyBase.Channel.GetPosetioce(request)
    End Function
    
    ''' <summary>
    ''' Follows the same build, call and unwrap steps as the other simple overloads, with sPublicKey
    ''' as the only input.
    ''' </summary>
    Public Function GetPosetioce(ByVal sPublicKey As String) As String
        Dim inValue As WinLPFR.ServiceReference1.GetPosetioceRequest = New WinLPFR.ServiceReference1.GetPosetioceRequest()
        inValue.Body = New WinLPFR.ServiceReference1.GetPosetioceRequestBody()
        inValue.Body.sPublicKey = sPublicKey
        Dim retVal As WinLPFR.ServiceReference1.GetPosetioceResponse = CType(Me,WinLPFR.ServiceReference1.WebService1Soap).GetPosetioce(inValue)
        Return retVal.Body.GetPosetioceResult
    End Function
End Class
End Namespace
