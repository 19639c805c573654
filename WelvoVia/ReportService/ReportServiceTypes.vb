' Data and event-argument types of the ReportUploaderSoap proxy (ReportUploader.vb) that Reference.vb lacks,
' in the shape the SOAP service (namespace http://tempuri.org/) sends and expects.

Namespace ReportService

    ''' <summary>
    ''' XmlSerializer writes each public read-write property as a child element named after the
    ''' property, in the service's namespace. Renaming a property therefore changes what is sent and
    ''' received. The class relies on its implicit parameterless constructor so the serializer can
    ''' create it.
    ''' </summary>
    <Serializable(), XmlType([Namespace]:="http://tempuri.org/")>
    Public Class Account
        Public Property AccountId As String
        Public Property CompanyName As String
        Public Property SerialNumber As String
    End Class

    <Serializable(), XmlType([Namespace]:="http://tempuri.org/")>
    Public Class User
        Public Property UserId As String
        Public Property Name As String
        Public Property AccountId As String
    End Class

    <Serializable(), XmlType([Namespace]:="http://tempuri.org/")>
    Public Class WebImage
        ''' <summary>
        ''' The image bytes are written into the element as base64 text rather than as binary.
        ''' </summary>
        <XmlElement(DataType:="base64Binary")>
        Public Property Data As Byte()
    End Class

    <Serializable(), XmlType([Namespace]:="http://tempuri.org/")>
    Public Class WebPage
        Public Property Id As String
        Public Property Title As String
        Public Property Category As String
        Public Property Styles As String
        Public Property HTML As String
        ''' <summary>
        ''' By default XmlSerializer wraps the array in an Images element, with one WebImage child
        ''' element per item.
        ''' </summary>
        Public Property Images As WebImage()
        ''' <summary>
        ''' Size is a value type and has no matching Specified property, so it is serialized even
        ''' when left at 0.
        ''' </summary>
        Public Property Size As Long
        Public Property RemoteComputerName As String
        Public Property DatabaseName As String
        Public Property UserName As String
    End Class

    <Serializable(), XmlType([Namespace]:="http://tempuri.org/")>
    Public Class ReturnValue
        Public Property ExceptionMessage As String
        Public Property Status As ReturnStatus
    End Class

    ''' <summary>
    ''' These delegates are for the proxy's completion events. The e argument carries the outcome of
    ''' the call and, through its Result property, the service's answer.
    ''' </summary>
    Public Delegate Sub AccountExistsCompletedEventHandler(ByVal sender As Object, ByVal e As AccountExistsCompletedEventArgs)
    Public Delegate Sub CreateAccountCompletedEventHandler(ByVal sender As Object, ByVal e As CreateAccountCompletedEventArgs)
    Public Delegate Sub CreateUserCompletedEventHandler(ByVal sender As Object, ByVal e As CreateUserCompletedEventArgs)

    ''' <summary>
    ''' The proxy fills results with the deserialized reply, and element 0 holds the method's return
    ''' value. Every args class below follows the same shape and differs only in the type that
    ''' Result casts to.
    ''' </summary>
    Public Class ValidateUserCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        ''' <summary>
        ''' Because the constructor is Friend, only this assembly can build these args. The base
        ''' class keeps the error, the cancelled flag and the user-state token that was passed to
        ''' the asynchronous call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As String
            Get
                ' If the call was cancelled, this throws InvalidOperationException. If the call
                ' failed, it throws TargetInvocationException with Error as the inner exception. A
                ' handler should therefore check e.Error and e.Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary()
                ' An empty reply element leaves results(0) as Nothing, and the cast then returns
                ' Nothing.
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    Public Class GetSNExpirationDateCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    Public Class UploadHTMLCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Transport and SOAP failures surface through RaiseExceptionIfNecessary. ExceptionMessage
        ''' and Status carry only what the service itself put into a successful reply.
        ''' </summary>
        Public ReadOnly Property Result() As ReturnValue
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), ReturnValue)
            End Get
        End Property
    End Class

    Public Class GetAccountUsersCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As User()
            Get
                Me.RaiseExceptionIfNecessary()
                ' CType on an array does not convert the elements. results(0) must already be a
                ' User array or Nothing; anything else throws InvalidCastException.
                Return CType(Me.results(0), User())
            End Get
        End Property
    End Class

    Public Class GetNumberOfLicensesCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary()
                ' VB's CType turns a Nothing result into 0 instead of throwing.
                Return CType(Me.results(0), Integer)
            End Get
        End Property
    End Class

    Public Class GetCategoriesByAccountIdCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String())
            End Get
        End Property
    End Class

    Public Class AccountExistsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' This answer arrives as text, not as a Boolean, so whoever reads it has to interpret the
        ''' string.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    Public Class UserExistsCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    Public Class IsUserActiveCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary()
                ' A Nothing result converts to False, which cannot be told apart from an explicit
                ' False answer.
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    Public Class CreateAccountCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As Account
            Get
                Me.RaiseExceptionIfNecessary()
                ' This is the Account object returned by the service, deserialized from the reply.
                Return CType(Me.results(0), Account)
            End Get
        End Property
    End Class

    Public Class CreateUserCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As User
            Get
                Me.RaiseExceptionIfNecessary()
                ' This is the User object returned by the service, deserialized from the reply.
                Return CType(Me.results(0), User)
            End Get
        End Property
    End Class

End Namespace
