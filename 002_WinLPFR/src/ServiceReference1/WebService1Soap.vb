Namespace ServiceReference1
    
    ''' <summary>
    ''' WCF service contract. A client finds its endpoint configuration by ConfigurationName, so
    ''' that string must match the contract name in the config file. Each operation takes one
    ''' request wrapper object and returns one response wrapper object that carry the SOAP body.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServiceReference1.WebService1Soap")>  _
    Public Interface WebService1Soap
        
        ''' <summary>
        ''' Action is sent as the SOAP action header and must equal what the server dispatches on.
        ''' ReplyAction "*" accepts a reply with any action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/Main", ReplyAction:="*")>  _
        Function Main(ByVal request As WinLPFR.ServiceReference1.MainRequest) As WinLPFR.ServiceReference1.MainResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetRegKey", ReplyAction:="*")>  _
        Function GetRegKey(ByVal request As WinLPFR.ServiceReference1.GetRegKeyRequest) As WinLPFR.ServiceReference1.GetRegKeyResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ePrijava_GetVrstePrekrsaja", ReplyAction:="*")>  _
        Function ePrijava_GetVrstePrekrsaja(ByVal request As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequest) As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaResponse
        
        ''' <summary>
        ''' Same pattern as the other operations: one request type in, one matching response type
        ''' out, with the call blocking until the reply arrives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ToVSDCone", ReplyAction:="*")>  _
        Function ToVSDCone(ByVal request As WinLPFR.ServiceReference1.ToVSDConeRequest) As WinLPFR.ServiceReference1.ToVSDConeResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetPosetioce", ReplyAction:="*")>  _
        Function GetPosetioce(ByVal request As WinLPFR.ServiceReference1.GetPosetioceRequest) As WinLPFR.ServiceReference1.GetPosetioceResponse
    End Interface
    
End Namespace
