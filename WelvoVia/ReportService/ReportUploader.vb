' Implements a SOAP-over-HTTP client for a remote report and account service, built on
' SoapHttpClientProtocol. Each operation comes in three forms. A blocking function calls Invoke
' with the operation name and an ordered argument array, then casts the first result. A pair of
' Async subs calls InvokeAsync with a callback delegate that is created on first use and then
' cached. A private handler turns the base class's InvokeCompletedEventArgs into typed event args
' and raises the matching Completed event. The constructor loads the endpoint from application
' settings. The shadowing Url and UseDefaultCredentials properties share one flag, which decides
' whether Windows default credentials that were switched on automatically for a localhost endpoint
' are switched off again when Url moves elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ReportService
    
    ''' <summary>
    ''' The binding name ties every operation below to the service's SOAP binding. Transport, XML
    ''' serialization of arguments, fault handling and cancellation all come from the inherited
    ''' Invoke, InvokeAsync and CancelAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ReportUploaderSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ReportUploader
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields starts as Nothing and is filled by its Async overload on
        ''' the first call. Later calls reuse the same SendOrPostCallback instead of building a new
        ''' delegate every time.
        ''' </summary>
        Private ValidateUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSNExpirationDateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadHTMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetAccountUsersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetNumberOfLicensesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCategoriesByAccountIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AccountExistsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UserExistsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsUserActiveOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateAccountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateUserOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The flag is False only when the constructor itself turned default credentials on because
        ''' the configured URL was a localhost service. It becomes True when the constructor finds a
        ''' non-local URL, or whenever a caller assigns UseDefaultCredentials through this class.
        ''' The Url setter reads it before revoking credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowing Url setter below, not straight to the base
            ' property, so the credential check there runs while the flag still holds its default
            ' of False.
            Me.Url = My.MySettings.Default.Dashboard_ReportService_ReportUploader
            ' For a localhost endpoint such as host localhost on port 8080, default credentials
            ' are enabled here and recorded as implicit. That lets a later move to another host
            ' undo them automatically.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the flag is set to True, so the Url setter never changes
                ' credentials on its own for this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can also drop credentials that were
        ''' enabled only because the old endpoint was local. A caller holding this object through a
        ''' base-class reference reaches the base property and skips that check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, the credentials were
                ' set implicitly, and the new URL is not local. For example, moving from localhost
                ' on port 8080 to a remote host on port 80 turns default credentials off before
                ' the new URL is stored. Writing MyBase.UseDefaultCredentials directly leaves the
                ' flag False.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is stored last, so the check above compares the old endpoint with
                ' the new value.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property counts as an explicit choice, even one that repeats
        ''' the current value. After that, Url changes leave credentials alone. Assigning through a
        ''' SoapHttpClientProtocol-typed reference calls the base property and does not set the
        ''' flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' The flag is set after the base property, and it stays True for the life of the
                ' instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event ValidateUserCompleted As ValidateUserCompletedEventHandler
        
        '''<remarks/>
        Public Event GetSNExpirationDateCompleted As GetSNExpirationDateCompletedEventHandler
        
        '''<remarks/>
        Public Event UploadHTMLCompleted As UploadHTMLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetAccountUsersCompleted As GetAccountUsersCompletedEventHandler
        
        '''<remarks/>
        Public Event GetNumberOfLicensesCompleted As GetNumberOfLicensesCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCategoriesByAccountIdCompleted As GetCategoriesByAccountIdCompletedEventHandler
        
        '''<remarks/>
        Public Event AccountExistsCompleted As AccountExistsCompletedEventHandler
        
        '''<remarks/>
        Public Event UserExistsCompleted As UserExistsCompletedEventHandler
        
        '''<remarks/>
        Public Event IsUserActiveCompleted As IsUserActiveCompletedEventHandler
        
        '''<remarks/>
        Public Event CreateAccountCompleted As CreateAccountCompletedEventHandler
        
        '''<remarks/>
        Public Event CreateUserCompleted As CreateUserCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ValidateUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidateUser(ByVal SerialNumber As String) As String
            ' Invoke serializes the array as the wrapped request's child elements in array order,
            ' sends it synchronously and blocks until the reply arrives. A SOAP fault is raised as
            ' a SoapException.
            Dim results() As Object = Me.Invoke("ValidateUser", New Object() {SerialNumber})
            ' The first element of the results array is the operation's return value. It is cast
            ' to String here, and with Option Strict Off the cast is checked only at run time.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ValidateUserAsync(ByVal SerialNumber As String)
            ' The short overload passes Nothing as userState. The completion event then carries no
            ' caller token, and CancelAsync has nothing to match this call against.
            Me.ValidateUserAsync(SerialNumber, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ValidateUserAsync(ByVal SerialNumber As String, ByVal userState As Object)
            ' The delegate is created only on the first asynchronous ValidateUser call and then
            ' kept in the field.
            If (Me.ValidateUserOperationCompleted Is Nothing) Then
                Me.ValidateUserOperationCompleted = AddressOf Me.OnValidateUserOperationCompleted
            End If
            ' InvokeAsync returns at once. When the reply, a fault or a cancellation arrives, the
            ' base class posts the cached callback with an InvokeCompletedEventArgs, and userState
            ' travels unchanged into that argument.
            Me.InvokeAsync("ValidateUser", New Object() {SerialNumber}, Me.ValidateUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnValidateUserOperationCompleted(ByVal arg As Object)
            ' The ValidateUserCompletedEvent field holds the attached handlers. With none
            ' attached, the finished call's results and any error are discarded without notice.
            If (Not (Me.ValidateUserCompletedEvent) Is Nothing) Then
                ' arg is the InvokeCompletedEventArgs the base class passes to the callback, so
                ' the cast matches what InvokeAsync delivers.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the raw Results array together with Error, Cancelled and
                ' UserState, so handlers can tell a failed or cancelled call from a successful
                ' one.
                RaiseEvent ValidateUserCompleted(Me, New ValidateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSNExpirationDate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSNExpirationDate(ByVal SerialNumber As String) As String
            ' This is the same synchronous pattern with one argument. The expiration value comes
            ' back as a String, not a Date, so any parsing is left to callers.
            Dim results() As Object = Me.Invoke("GetSNExpirationDate", New Object() {SerialNumber})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetSNExpirationDateAsync(ByVal SerialNumber As String)
            ' This forwards with a Nothing userState, as the other short Async overloads do.
            Me.GetSNExpirationDateAsync(SerialNumber, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetSNExpirationDateAsync(ByVal SerialNumber As String, ByVal userState As Object)
            If (Me.GetSNExpirationDateOperationCompleted Is Nothing) Then
                Me.GetSNExpirationDateOperationCompleted = AddressOf Me.OnGetSNExpirationDateOperationCompleted
            End If
            ' The argument array must hold the same single serial number as the synchronous call,
            ' or the request will not match the service signature.
            Me.InvokeAsync("GetSNExpirationDate", New Object() {SerialNumber}, Me.GetSNExpirationDateOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSNExpirationDateOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the completed result is dropped.
            If (Not (Me.GetSNExpirationDateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSNExpirationDateCompleted(Me, New GetSNExpirationDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UploadHTML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UploadHTML(ByVal AccountId As String, ByVal UserId As String, ByVal Page As WebPage) As ReturnValue
            ' UploadHTML sends three arguments in a fixed order: account id, user id, then the
            ' WebPage object. Swapping the first two strings would still compile but would send
            ' the wrong values.
            Dim results() As Object = Me.Invoke("UploadHTML", New Object() {AccountId, UserId, Page})
            ' The service's answer is returned as a ReturnValue object, cast from the first result
            ' element.
            Return CType(results(0),ReturnValue)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UploadHTMLAsync(ByVal AccountId As String, ByVal UserId As String, ByVal Page As WebPage)
            Me.UploadHTMLAsync(AccountId, UserId, Page, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UploadHTMLAsync(ByVal AccountId As String, ByVal UserId As String, ByVal Page As WebPage, ByVal userState As Object)
            If (Me.UploadHTMLOperationCompleted Is Nothing) Then
                Me.UploadHTMLOperationCompleted = AddressOf Me.OnUploadHTMLOperationCompleted
            End If
            ' The asynchronous request uses the same three-argument order as the synchronous
            ' UploadHTML.
            Me.InvokeAsync("UploadHTML", New Object() {AccountId, UserId, Page}, Me.UploadHTMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadHTMLOperationCompleted(ByVal arg As Object)
            ' With no UploadHTMLCompleted handler, the outcome of the upload, including any error,
            ' is discarded.
            If (Not (Me.UploadHTMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UploadHTMLCompleted(Me, New UploadHTMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetAccountUsers", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetAccountUsers(ByVal AccountIdString As String) As User()
            ' The account id goes out as a string parameter named for the service. The reply is
            ' cast to an array of User.
            Dim results() As Object = Me.Invoke("GetAccountUsers", New Object() {AccountIdString})
            ' If the reply has no element for the array, the cast passes Nothing through, so
            ' callers should check for Nothing as well as for an empty array.
            Return CType(results(0),User())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetAccountUsersAsync(ByVal AccountIdString As String)
            Me.GetAccountUsersAsync(AccountIdString, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetAccountUsersAsync(ByVal AccountIdString As String, ByVal userState As Object)
            If (Me.GetAccountUsersOperationCompleted Is Nothing) Then
                Me.GetAccountUsersOperationCompleted = AddressOf Me.OnGetAccountUsersOperationCompleted
            End If
            ' This follows the same lazy-callback pattern as the other operations, with the
            ' account id string as the only argument.
            Me.InvokeAsync("GetAccountUsers", New Object() {AccountIdString}, Me.GetAccountUsersOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetAccountUsersOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetAccountUsersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetAccountUsersCompleted(Me, New GetAccountUsersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetNumberOfLicenses", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetNumberOfLicenses(ByVal AccountId As String) As Integer
            ' The license count comes back as a boxed Integer from the reply.
            Dim results() As Object = Me.Invoke("GetNumberOfLicenses", New Object() {AccountId})
            ' CType of Nothing to Integer gives 0 in Visual Basic, so a missing value cannot be
            ' told apart from a real count of zero at this level.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetNumberOfLicensesAsync(ByVal AccountId As String)
            Me.GetNumberOfLicensesAsync(AccountId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetNumberOfLicensesAsync(ByVal AccountId As String, ByVal userState As Object)
            If (Me.GetNumberOfLicensesOperationCompleted Is Nothing) Then
                Me.GetNumberOfLicensesOperationCompleted = AddressOf Me.OnGetNumberOfLicensesOperationCompleted
            End If
            ' The asynchronous license query shares its completion handler and cached delegate
            ' with no other operation.
            Me.InvokeAsync("GetNumberOfLicenses", New Object() {AccountId}, Me.GetNumberOfLicensesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetNumberOfLicensesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetNumberOfLicensesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the same raw results array, so any Integer conversion
                ' happens in GetNumberOfLicensesCompletedEventArgs, not here.
                RaiseEvent GetNumberOfLicensesCompleted(Me, New GetNumberOfLicensesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCategoriesByAccountId", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCategoriesByAccountId(ByVal AccountId As String) As String()
            ' Category names come back as a String array cast from the first result.
            Dim results() As Object = Me.Invoke("GetCategoriesByAccountId", New Object() {AccountId})
            Return CType(results(0),String())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCategoriesByAccountIdAsync(ByVal AccountId As String)
            Me.GetCategoriesByAccountIdAsync(AccountId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCategoriesByAccountIdAsync(ByVal AccountId As String, ByVal userState As Object)
            If (Me.GetCategoriesByAccountIdOperationCompleted Is Nothing) Then
                Me.GetCategoriesByAccountIdOperationCompleted = AddressOf Me.OnGetCategoriesByAccountIdOperationCompleted
            End If
            ' The account id is the single argument, in the same position as in the synchronous
            ' call.
            Me.InvokeAsync("GetCategoriesByAccountId", New Object() {AccountId}, Me.GetCategoriesByAccountIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCategoriesByAccountIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCategoriesByAccountIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCategoriesByAccountIdCompleted(Me, New GetCategoriesByAccountIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AccountExists", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AccountExists(ByVal SerialNumber As String) As String
            ' The answer is a String rather than a Boolean, and this proxy does no interpretation
            ' of its content.
            Dim results() As Object = Me.Invoke("AccountExists", New Object() {SerialNumber})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AccountExistsAsync(ByVal SerialNumber As String)
            Me.AccountExistsAsync(SerialNumber, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AccountExistsAsync(ByVal SerialNumber As String, ByVal userState As Object)
            If (Me.AccountExistsOperationCompleted Is Nothing) Then
                Me.AccountExistsOperationCompleted = AddressOf Me.OnAccountExistsOperationCompleted
            End If
            ' The asynchronous existence check sends only the serial number.
            Me.InvokeAsync("AccountExists", New Object() {SerialNumber}, Me.AccountExistsOperationCompleted, userState)
        End Sub
        
        Private Sub OnAccountExistsOperationCompleted(ByVal arg As Object)
            If (Not (Me.AccountExistsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AccountExistsCompleted(Me, New AccountExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UserExists", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UserExists(ByVal SerialNumber As String, ByVal Name As String) As String
            ' UserExists sends the serial number first and the name second. That order must match
            ' the service's parameter order, because both are strings and a swap would not be
            ' caught at compile time.
            Dim results() As Object = Me.Invoke("UserExists", New Object() {SerialNumber, Name})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UserExistsAsync(ByVal SerialNumber As String, ByVal Name As String)
            Me.UserExistsAsync(SerialNumber, Name, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UserExistsAsync(ByVal SerialNumber As String, ByVal Name As String, ByVal userState As Object)
            If (Me.UserExistsOperationCompleted Is Nothing) Then
                Me.UserExistsOperationCompleted = AddressOf Me.OnUserExistsOperationCompleted
            End If
            ' This uses the same two-argument order as the synchronous UserExists.
            Me.InvokeAsync("UserExists", New Object() {SerialNumber, Name}, Me.UserExistsOperationCompleted, userState)
        End Sub
        
        Private Sub OnUserExistsOperationCompleted(ByVal arg As Object)
            If (Not (Me.UserExistsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UserExistsCompleted(Me, New UserExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IsUserActive", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsUserActive(ByVal SerialNumber As String, ByVal Name As String) As Boolean
            ' IsUserActive sends the same argument pair as UserExists but expects a Boolean reply.
            Dim results() As Object = Me.Invoke("IsUserActive", New Object() {SerialNumber, Name})
            ' CType of Nothing to Boolean gives False, so a missing reply value reads as an
            ' inactive user.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub IsUserActiveAsync(ByVal SerialNumber As String, ByVal Name As String)
            Me.IsUserActiveAsync(SerialNumber, Name, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub IsUserActiveAsync(ByVal SerialNumber As String, ByVal Name As String, ByVal userState As Object)
            If (Me.IsUserActiveOperationCompleted Is Nothing) Then
                Me.IsUserActiveOperationCompleted = AddressOf Me.OnIsUserActiveOperationCompleted
            End If
            ' This passes the serial number and name in the same order as the synchronous call.
            Me.InvokeAsync("IsUserActive", New Object() {SerialNumber, Name}, Me.IsUserActiveOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsUserActiveOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsUserActiveCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsUserActiveCompleted(Me, New IsUserActiveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateAccount", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateAccount(ByVal Account As Account) As Account
            ' The whole Account object is serialized into the request.
            Dim results() As Object = Me.Invoke("CreateAccount", New Object() {Account})
            ' The method returns whatever Account the reply contains, deserialized from the
            ' response, not the argument object that was passed in.
            Return CType(results(0),Account)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateAccountAsync(ByVal Account As Account)
            Me.CreateAccountAsync(Account, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateAccountAsync(ByVal Account As Account, ByVal userState As Object)
            If (Me.CreateAccountOperationCompleted Is Nothing) Then
                Me.CreateAccountOperationCompleted = AddressOf Me.OnCreateAccountOperationCompleted
            End If
            ' The asynchronous account creation sends the single Account argument and reports
            ' through CreateAccountCompleted.
            Me.InvokeAsync("CreateAccount", New Object() {Account}, Me.CreateAccountOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateAccountOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateAccountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateAccountCompleted(Me, New CreateAccountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateUser(ByVal User As User) As User
            ' The User object is serialized as the single request element. The method returns the
            ' User deserialized from the reply.
            Dim results() As Object = Me.Invoke("CreateUser", New Object() {User})
            Return CType(results(0),User)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CreateUserAsync(ByVal User As User)
            Me.CreateUserAsync(User, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CreateUserAsync(ByVal User As User, ByVal userState As Object)
            If (Me.CreateUserOperationCompleted Is Nothing) Then
                Me.CreateUserOperationCompleted = AddressOf Me.OnCreateUserOperationCompleted
            End If
            ' The asynchronous user creation follows the same lazy-callback pattern and reports
            ' through CreateUserCompleted.
            Me.InvokeAsync("CreateUser", New Object() {User}, Me.CreateUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args wrap the results array together with Error, Cancelled and
                ' UserState, as the other handlers do.
                RaiseEvent CreateUserCompleted(Me, New CreateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This forwards to the base class, which aborts the pending asynchronous call
            ' registered with this userState. The call's Completed event then reports it as
            ' cancelled. Calls started through the short overloads have a Nothing userState to
            ' match against.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the empty string return False before any parsing, so clearing Url never
            ' counts as a local endpoint.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' When the URL omits a port, Uri reports the scheme's default, such as 80 for http. A
            ' localhost URL without an explicit port therefore fails the 1024 test and counts as
            ' non-local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
