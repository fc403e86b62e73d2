Namespace ServiceReference1

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class MainRequest
        
        ''' <summary>
        ''' With IsWrapped false this member is placed straight into the SOAP body as an element
        ''' named Main in the service's namespace. The Name and Namespace given here, not the class
        ''' or field names, decide what goes on the wire, so renaming Body or the class changes
        ''' nothing the service sees.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="Main", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.MainRequestBody
        
        ''' <summary>
        ''' The serializer builds the object through this constructor when it reads a message, then
        ''' fills Body; used directly, it leaves Body as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Wraps a filled body for sending. Body refers to the same object that was passed in, so
        ''' changes made to it before the call still go out.
        ''' </summary>
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.MainRequestBody)
            MyBase.New
            ' Me is needed because the parameter has the same name as the field. A bare Body here
            ' would mean the parameter, so it would be assigned to itself and the field would stay
            ' Nothing.
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class MainRequestBody
        
        ''' <summary>
        ''' A DataMember with no Name takes the field name, so the element is sKey, with exactly
        ''' that case. EmitDefaultValue false leaves the element out when sKey is Nothing, while an
        ''' empty string is still sent as an empty element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public sKey As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class MainResponse
        
        ''' <summary>
        ''' The reply is read by matching its body element, MainResponse in the service's namespace,
        ''' to this member. That element name has to agree with what the service sends, whatever the
        ''' class is called.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="MainResponse", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.MainResponseBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Builds a response around a given body; Body keeps that same object.
        ''' </summary>
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.MainResponseBody)
            MyBase.New
            ' As in the request types, Me selects the field over the same-named parameter.
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class MainResponseBody
        
        ''' <summary>
        ''' MainResult is typed Object, so the serializer writes and reads the runtime type of the
        ''' value through a type attribute on the element. A type the serializer does not recognise
        ''' cannot be written or read here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public MainResult As Object
        
        ''' <summary>
        ''' Used when the reply is read: MainResult stays Nothing unless the message carries a
        ''' MainResult element.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class GetRegKeyRequest
        
        ''' <summary>
        ''' The body element is GetRegKey, and the three fields of GetRegKeyRequestBody become its
        ''' child elements in the sequence their Order numbers give.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetRegKey", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.GetRegKeyRequestBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.GetRegKeyRequestBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class GetRegKeyRequestBody
        
        ''' <summary>
        ''' Order fixes the element sequence as sKey, iTip, spib. Without it the serializer sorts by
        ''' name and would send iTip first, ahead of sKey and then spib. The receiving side reads
        ''' the elements in sequence, so these numbers must stay as they are.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public sKey As String
        
        ''' <summary>
        ''' iTip is an Integer with EmitDefaultValue true, so it is always sent, 0 included. With
        ''' false, a 0 would vanish from the message and the service would get no iTip element at
        ''' all.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=true, Order:=1)>  _
        Public iTip As Integer
        
        ''' <summary>
        ''' spib is left out of the message when it is Nothing. Its element name is spib in lower
        ''' case, which is a different element from the sPIB that ToVSDConeRequestBody sends.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public spib As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class GetRegKeyResponse
        
        ''' <summary>
        ''' Filled from the GetRegKeyResponse element of the reply.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetRegKeyResponse", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.GetRegKeyResponseBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.GetRegKeyResponseBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class GetRegKeyResponseBody
        
        ''' <summary>
        ''' A reply without this element leaves GetRegKeyResult as Nothing, so callers get Nothing
        ''' rather than an empty string.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public GetRegKeyResult As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class ePrijava_GetVrstePrekrsajaRequest
        
        ''' <summary>
        ''' The body element takes the operation's name, ePrijava_GetVrstePrekrsaja, and holds the
        ''' fields of the body class as children.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="ePrijava_GetVrstePrekrsaja", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequestBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaRequestBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class ePrijava_GetVrstePrekrsajaRequestBody
        
        ''' <summary>
        ''' sIMEI is the only value of this request. Left as Nothing, it makes the body element go
        ''' out with no child at all.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public sIMEI As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class ePrijava_GetVrstePrekrsajaResponse
        
        ''' <summary>
        ''' Read from the ePrijava_GetVrstePrekrsajaResponse element of the reply.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="ePrijava_GetVrstePrekrsajaResponse", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaResponseBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.ePrijava_GetVrstePrekrsajaResponseBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class ePrijava_GetVrstePrekrsajaResponseBody
        
        ''' <summary>
        ''' A string result. It is Nothing when the reply omits it and empty when the element is
        ''' present but empty.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public ePrijava_GetVrstePrekrsajaResult As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class ToVSDConeRequest
        
        ''' <summary>
        ''' The body element is ToVSDCone, carrying the three fields of ToVSDConeRequestBody.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="ToVSDCone", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.ToVSDConeRequestBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.ToVSDConeRequestBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class ToVSDConeRequestBody
        
        ''' <summary>
        ''' sJID comes first, then sPIB, then sREgID, as Order 0 to 2 sets. Both strings are dropped
        ''' from the message when they are Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public sJID As String
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=1)>  _
        Public sPIB As String
        
        ''' <summary>
        ''' This field is an Integer and is always sent, so an unset value goes out as 0. The
        ''' element keeps the field's exact spelling, sREgID, so renaming or recasing the field
        ''' changes what the service receives.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=true, Order:=2)>  _
        Public sREgID As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class ToVSDConeResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="ToVSDConeResponse", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.ToVSDConeResponseBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.ToVSDConeResponseBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class ToVSDConeResponseBody
        
        ''' <summary>
        ''' Nothing when the reply carries no ToVSDConeResult element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public ToVSDConeResult As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class GetPosetioceRequest
        
        ''' <summary>
        ''' The body element is GetPosetioce, with sPublicKey as its only child.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetPosetioce", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.GetPosetioceRequestBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.GetPosetioceRequestBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class GetPosetioceRequestBody
        
        ''' <summary>
        ''' sPublicKey is sent as XML text, with any markup characters in it escaped by the
        ''' serializer; Nothing drops the element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public sPublicKey As String
        
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Partial Public Class GetPosetioceResponse
        
        ''' <summary>
        ''' Filled from the GetPosetioceResponse element of the reply.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetPosetioceResponse", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Body As WinLPFR.ServiceReference1.GetPosetioceResponseBody
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Body As WinLPFR.ServiceReference1.GetPosetioceResponseBody)
            MyBase.New
            Me.Body = Body
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class GetPosetioceResponseBody
        
        ''' <summary>
        ''' As with the other results, a missing element leaves GetPosetioceResult as Nothing rather
        ''' than an empty string.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=0)>  _
        Public GetPosetioceResult As String
        
        ''' <summary>
        ''' The serializer creates the object this way before filling the field from the reply.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class
    
End Namespace
