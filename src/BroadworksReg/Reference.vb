' Provides a SOAP client for a licensing web service whose single operation, GetDetailsXml, sends
' a serial and a site id and returns an XML element. Synchronous calls go through Invoke.
' Asynchronous calls go through InvokeAsync with a cached callback that wraps the outcome in
' GetDetailsXmlCompletedEventArgs and raises GetDetailsXmlCompleted. Url and UseDefaultCredentials
' shadow the base properties and share a flag that records whether credentials were chosen
' explicitly, so a localhost endpoint gets default credentials only until the Url moves away.
Namespace BroadworksReg
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="LicensingServiceSoap", [Namespace]:="http://soap.licensing.example/broadsoftlicensing/")>  _
    Public Class LicensingService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private GetDetailsXmlOperationCompleted As System.Threading.SendOrPostCallback
        
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter before the flag below is set, so
            ' that setter sees the flag's default False.
            Me.Url = Global.devMELMEFEN.My.MySettings.Default.MELMEFEN_BroadworksReg_LicensingService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment by a caller marks the choice as explicit, so later Url changes
                ' stop overriding it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetDetailsXmlCompleted As GetDetailsXmlCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://soap.licensing.example/broadsoftlicensing/GetDetailsXml", RequestNamespace:="http://soap.licensing.example/broadsoftlicensing/", ResponseNamespace:="http://soap.licensing.example/broadsoftlicensing/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDetailsXml(ByVal serial As String, ByVal siteid As String) As System.Xml.XmlElement
            ' Invoke returns the response parts, and element 0 is the operation's XML return
            ' value. CType throws if that value is not an XmlElement.
            Dim results() As Object = Me.Invoke("GetDetailsXml", New Object() {serial, siteid})
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetDetailsXmlAsync(ByVal serial As String, ByVal siteid As String)
            Me.GetDetailsXmlAsync(serial, siteid, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetDetailsXmlAsync(ByVal serial As String, ByVal siteid As String, ByVal userState As Object)
            ' The callback delegate is created on first use and reused for each later asynchronous
            ' call.
            If (Me.GetDetailsXmlOperationCompleted Is Nothing) Then
                Me.GetDetailsXmlOperationCompleted = AddressOf Me.OnGetDetailsXmlOperationCompleted
            End If
            Me.InvokeAsync("GetDetailsXml", New Object() {serial, siteid}, Me.GetDetailsXmlOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDetailsXmlOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached. arg is the
            ' InvokeCompletedEventArgs supplied by InvokeAsync.
            If (Not (Me.GetDetailsXmlCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDetailsXmlCompleted(Me, New GetDetailsXmlCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL short-circuits to False without building a Uri.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for relative or malformed strings.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDetailsXmlCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                ' Throws when the call failed or was cancelled, so results(0) is read only after
                ' success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
End Namespace

Namespace BroadworksReg
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDetailsXmlCompletedEventHandler(ByVal sender As Object, ByVal e As GetDetailsXmlCompletedEventArgs)
    
End Namespace
