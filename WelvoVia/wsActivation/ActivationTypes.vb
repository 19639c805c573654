' Event-argument types named by the activation service proxy's delegates in Reference.vb (a licence-check
' client). Only what Reference.vb needs to compile: there is no client or server behind them.

Namespace wsActivation

    Public Class RegisterCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    Public Class Register1CompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    Public Class ActivateCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Private ReadOnly results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

End Namespace
