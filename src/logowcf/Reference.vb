Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports System.Xml.Serialization


Namespace logowcf
    
    ''' <summary>
    ''' Marked as generated code, so edits made here are lost if the service reference is
    ''' regenerated. The Name and Namespace must match the service's contract, or incoming data will
    ''' not bind to this type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="ServiceVersionResult", [Namespace]:="http://schemas.datacontract.org/2004/07/eLogo.Core.SharedApi.Model"),  _
     System.SerializableAttribute,  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class ServiceVersionResult
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members the service sent that this class does not declare, so they survive when
        ''' the object is sent back. It is excluded from binary serialisation.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialisation accept data that lacks this field.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ApiVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReleaseVersionField As String
        
        ''' <summary>
        ''' Hidden from property grids and designers by Browsable(false). The serializer fills this
        ''' on read and writes its contents back on write, but it is not a data member itself.
        ''' Unlike the data members, its setter raises no PropertyChanged.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Assigning replaces any unknown members held so far. Setting Nothing drops them,
                ' so a later send no longer carries them back to the service.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Without an explicit Name, the wire name is the property name, matched by case. Renaming
        ''' the property breaks binding.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ApiVersion() As String
            Get
                Return Me.ApiVersionField
            End Get
            Set
                ' Compares references, not text. Assigning the same string instance raises no
                ' event, but an equal string in a different instance does.
                If (Object.ReferenceEquals(Me.ApiVersionField, value) <> true) Then
                    ' The field is stored before the event is raised, so handlers that read
                    ' ApiVersion already see the new value.
                    Me.ApiVersionField = value
                    ' The string must match the property name exactly. Listeners that bind by name
                    ' stay stale if the property is renamed and this literal is not.
                    Me.RaisePropertyChanged("ApiVersion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Like ApiVersion, the wire name is taken from the property name, here "ReleaseVersion".
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReleaseVersion() As String
            Get
                Return Me.ReleaseVersionField
            End Get
            Set
                ' Nothing to Nothing raises no event. Nothing to an empty string does, because the
                ' two references differ.
                If (Object.ReferenceEquals(Me.ReleaseVersionField, value) <> true) Then
                    Me.ReleaseVersionField = value
                    Me.RaisePropertyChanged("ReleaseVersion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from the data-member setters, after the backing field has changed. Changes
        ''' to ExtensionData never raise it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so a derived class can raise the event for properties it adds itself.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Does nothing when no handler is attached.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Diagnostic contracts nest recursively: a parameter holds results, and each result can hold
    ''' more parameters and an exception.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="DiagnosticParameter", [Namespace]:="NAF.Diagnostics"),  _
     System.SerializableAttribute,  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class DiagnosticParameter
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members of the incoming DiagnosticParameter that this class does not declare, so
        ''' they are written back unchanged if the object is sent on.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Nothing when the data omits the member, which is distinct from an empty array. Code that
        ''' walks the tree has to allow for both.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private resultsField() As DiagnosticResult
        
        ''' <summary>
        ''' Free text. No set of allowed values is enforced here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private stateField As String
        
        ''' <summary>
        ''' Same role as ExtensionData on the other contracts. It is not itself sent as a data
        ''' member.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The wire name is the lowercase "results", matched by case, so the property keeps the
        ''' service's casing rather than the usual Pascal case.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property results() As DiagnosticResult()
            Get
                Return Me.resultsField
            End Get
            Set
                ' Only a new array raises the event. Changing elements inside the current array
                ' goes unnoticed.
                If (Object.ReferenceEquals(Me.resultsField, value) <> true) Then
                    Me.resultsField = value
                    ' Raised after the field is replaced, so a handler reading results gets the
                    ' new array.
                    Me.RaisePropertyChanged("results")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The wire name "state" is reused by DiagnosticResult. Each binds separately because the
        ''' names sit in different contract types.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property state() As String
            Get
                Return Me.stateField
            End Get
            Set
                ' Equal text in a new string instance still counts as a change and raises the
                ' event.
                If (Object.ReferenceEquals(Me.stateField, value) <> true) Then
                    Me.stateField = value
                    Me.RaisePropertyChanged("state")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Only the results and state setters raise this event.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Does nothing when no handler is attached.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' One named diagnostic check with its state, optional exception and nested parameters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="DiagnosticResult", [Namespace]:="NAF.Diagnostics"),  _
     System.SerializableAttribute,  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class DiagnosticResult
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Nothing when the check reported no exception or the data omitted it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private exceptionField As DiagnosticException
        
        ''' <summary>
        ''' Left False when the incoming data omits it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private mustField As Boolean
        
        ''' <summary>
        ''' Wire name "name", matched by case like the other members of this contract.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private nameField As String
        
        ''' <summary>
        ''' Each parameter can contain further results, so the depth of the tree is bounded only by
        ''' the incoming data. Code that recurses over it must not assume a fixed depth.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private parametersField() As DiagnosticParameter
        
        ''' <summary>
        ''' Holds this result's own state, separate from the state of the parameters beneath it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private stateField As String
        
        ''' <summary>
        ''' Keeps unknown members of DiagnosticResult for the return trip. It raises no change
        ''' event.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property exception() As DiagnosticException
            Get
                Return Me.exceptionField
            End Get
            Set
                ' Replacing the exception with a different instance raises the event even when
                ' message and stack are equal.
                If (Object.ReferenceEquals(Me.exceptionField, value) <> true) Then
                    Me.exceptionField = value
                    Me.RaisePropertyChanged("exception")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' An omitted value and an explicit False both read back as False, so the two cases cannot
        ''' be told apart here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property must() As Boolean
            Get
                Return Me.mustField
            End Get
            Set
                ' A Boolean is compared by value, unlike the reference-type members, which are
                ' compared by reference.
                If (Me.mustField.Equals(value) <> true) Then
                    ' Setting True when the field is already True raises nothing. Only a real flip
                    ' stores the value and notifies.
                    Me.mustField = value
                    Me.RaisePropertyChanged("must")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                ' Assigning Nothing over a name raises the event, and so does assigning a name
                ' over Nothing.
                If (Object.ReferenceEquals(Me.nameField, value) <> true) Then
                    Me.nameField = value
                    Me.RaisePropertyChanged("name")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property parameters() As DiagnosticParameter()
            Get
                Return Me.parametersField
            End Get
            Set
                ' Editing elements of the current array raises nothing. Only assigning a different
                ' array does.
                If (Object.ReferenceEquals(Me.parametersField, value) <> true) Then
                    Me.parametersField = value
                    Me.RaisePropertyChanged("parameters")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property state() As String
            Get
                Return Me.stateField
            End Get
            Set
                ' Same reference rule as the other string members: an equal string in a new
                ' instance still raises.
                If (Object.ReferenceEquals(Me.stateField, value) <> true) Then
                    Me.stateField = value
                    Me.RaisePropertyChanged("state")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by the five data-member setters only.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Creates a new event argument on each call, even when no handler is attached.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries an error message and its stack as separate text lines.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="DiagnosticException", [Namespace]:="NAF.Diagnostics"),  _
     System.SerializableAttribute,  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class DiagnosticException
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Nothing when the data omits the member.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private messageField As String
        
        ''' <summary>
        ''' Each array element is one stack line. Null when the data omits it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private stackField() As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Wire name "message", lowercase as the contract defines it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.messageField, value) <> true) Then
                    Me.messageField = value
                    Me.RaisePropertyChanged("message")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The array is handed out as is. A caller that edits its lines changes this object without
        ''' any event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property stack() As String()
            Get
                Return Me.stackField
            End Get
            Set
                ' Compares the arrays themselves, not their lines. Replacing the stack with a copy
                ' holding the same lines still raises the event.
                If (Object.ReferenceEquals(Me.stackField, value) <> true) Then
                    Me.stackField = value
                    Me.RaisePropertyChanged("stack")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries the credentials passed to IPostBoxService.Login. The service answers with a session
    ''' ID, which later calls take in place of this object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="LoginType", [Namespace]:="http://schemas.datacontract.org/2004/07/eFaturaWebService"),  _
     System.SerializableAttribute,  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class LoginType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Nothing when not set. The value is sent exactly as stored, with no change made here.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private passWordField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private userNameField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The wire name "passWord", with a capital W, must match the contract exactly or the value
        ''' will not bind.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property passWord() As String
            Get
                Return Me.passWordField
            End Get
            Set
                If (Object.ReferenceEquals(Me.passWordField, value) <> true) Then
                    Me.passWordField = value
                    Me.RaisePropertyChanged("passWord")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The wire name "userName" is case-sensitive in the same way.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property userName() As String
            Get
                Return Me.userNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.userNameField, value) <> true) Then
                    Me.userNameField = value
                    Me.RaisePropertyChanged("userName")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Wraps the reply of GetValidateGIBUser as a plain list of strings.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="eFaturaWebServiceResultType", [Namespace]:="http://schemas.datacontract.org/2004/07/eFaturaWebService"),  _
     System.SerializableAttribute,  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class eFaturaWebServiceResultType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Nothing when the reply omits the list. Callers should check for it before reading its
        ''' elements.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private outputListField() As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property outputList() As String()
            Get
                Return Me.outputListField
            End Get
            Set
                ' Only a different array instance raises the event. Changing an element of the
                ' current list does not.
                If (Object.ReferenceEquals(Me.outputListField, value) <> true) Then
                    Me.outputListField = value
                    Me.RaisePropertyChanged("outputList")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Endpoint entries in the application configuration refer to the contract by this
    ''' ConfigurationName. PostBoxServiceClient finds its endpoint through such an entry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="logowcf.IPostBoxService")>  _
    Public Interface IPostBoxService
        
        ''' <summary>
        ''' Action and ReplyAction must equal the service's values, or the request will not be
        ''' dispatched. MessageParameter sends the first argument as "login", whatever the VB
        ''' parameter is called. The Boolean result reports the outcome of the login, and sessionID
        ''' comes back as an out parameter.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPostBoxService/Login", ReplyAction:="http://tempuri.org/IPostBoxService/LoginResponse")>  _
        Function Login(<System.ServiceModel.MessageParameterAttribute(Name:="login")> ByVal login1 As LoginType, <System.Runtime.InteropServices.OutAttribute()> ByRef sessionID As String) As Boolean
        
        ''' <summary>
        ''' Takes the session ID returned by Login as its first argument. paramList is sent as an
        ''' array of strings, and the reply arrives as the outputList of the result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IPostBoxService/GetValidateGIBUser", ReplyAction:="http://tempuri.org/IPostBoxService/GetValidateGIBUserResponse")>  _
        Function GetValidateGIBUser(ByVal sessionID As String, ByVal paramList() As String) As eFaturaWebServiceResultType
    End Interface
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class PostBoxServiceClient
        Inherits System.ServiceModel.ClientBase(Of IPostBoxService)
        Implements IPostBoxService
        
        ''' <summary>
        ''' endpointConfigurationName must name a client endpoint in the application configuration.
        ''' ClientBase throws InvalidOperationException when no such endpoint is found.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Forwards the call to the channel, which is opened on first use. sessionID is written
        ''' only when a reply arrives. A service fault or communication failure surfaces as an
        ''' exception and leaves the channel faulted, so the client instance cannot then be reused.
        ''' </summary>
        Public Function Login(ByVal login1 As LoginType, <System.Runtime.InteropServices.OutAttribute()> ByRef sessionID As String) As Boolean Implements IPostBoxService.Login
            Return MyBase.Channel.Login(login1, sessionID)
        End Function
        
        ''' <summary>
        ''' Keeps no session state of its own. The caller must supply the sessionID obtained from
        ''' Login on every call.
        ''' </summary>
        Public Function GetValidateGIBUser(ByVal sessionID As String, ByVal paramList() As String) As eFaturaWebServiceResultType Implements IPostBoxService.GetValidateGIBUser
            Return MyBase.Channel.GetValidateGIBUser(sessionID, paramList)
        End Function
    End Class
End Namespace
