Imports WelvoVia.ReportService

''' <summary>
''' A dialog that links the current installation to a remote report service and uploads a printed
''' report there. On load it finds or creates the account for the serial number and the user for the
''' print provider's user name, checking the license count and whether the user is active. It then
''' opens the portal login in the embedded browser and fills the category list asynchronously.
''' AccountId and UserId are the shared state: Load sets them, and the upload button refuses to run
''' unless both are non-empty. SetStatus reports each step in the status label.
''' </summary>
Public Class ReportServicesOptions

    Public Property PrintProvider As HTMLPrintProvider
    Public Property AccountId As String
    Public Property UserId As String
  
    Private Delegate Sub PrintIt()
    ''' <summary>
    ''' PrintProvider_PrintComplete ends an asynchronous invocation through this same delegate
    ''' instance.
    ''' </summary>
    Dim p As PrintIt = Sub() PrintProvider.Print()

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' Reads and writes the combo box text directly with no backing field, so once categories are
    ''' bound it reflects whatever item or text the combo shows.
    ''' </summary>
    Public Property Category As String
        Get
            Return cboCategory.Text
        End Get
        Set(ByVal value As String)
            cboCategory.Text = value

        End Set
    End Property

    Public Property ReportTitle As String
        Get
            Return txtTitle.Text
        End Get
        Set(ByVal value As String)
            txtTitle.Text = value
        End Set
    End Property


    Private Sub ReportServiceUserName_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim rs As New ReportUploader()
        SetStatus("Checking for Account")

        Try
            ' If the check throws, AccountId keeps its previous value (Nothing on a first load),
            ' so the next step goes on to create a new account.
            AccountId = rs.AccountExists(Globals.SerialNumber)


        Catch ex As Exception
            MsgBox("There was an error checking for your account.  Please try again later.  " & ex.ToString)

        End Try

        If String.IsNullOrEmpty(AccountId) Then
            SetStatus("Your account does not yet exist.")
            Dim account As Account = rs.CreateAccount(New Account With {.CompanyName = PrintProvider.Company, .SerialNumber = Globals.SerialNumber})
            AccountId = account.AccountId
        End If


        SetStatus("Getting the number of WelvoVia Dash licenses you have.")
        Dim NumberOfLicenses As Integer = rs.GetNumberOfLicenses(AccountId)

        SetStatus("Getting all account users")
        Dim Users = rs.GetAccountUsers(AccountId)

        SetStatus("Checking for User")
        UserId = rs.UserExists(Globals.SerialNumber, PrintProvider.UserName)

        If String.IsNullOrEmpty(UserId) Then
            SetStatus("User record not found.")

            ' With 5 licenses and 5 existing users, 5 <= 5 stops here; UserId stays empty, so
            ' uploads are refused.
            If NumberOfLicenses <= Users.Length Then
                SetStatus("You do not have enough licenses of WelvoVia Dash.  Please inactivate some i1 users before continuing.")
                Exit Sub
            End If


            Dim u As User = rs.CreateUser(New User With { _
                                                  .Name = PrintProvider.UserName, _
                                                  .AccountId = AccountId.ToString})

            UserId = u.UserId

        End If
        SetStatus("Verifying Status")
        ' Clearing UserId for an inactive user is what makes the upload button reject this
        ' session.
        If Not rs.IsUserActive(Globals.SerialNumber, PrintProvider.UserName) Then
            SetStatus("You are currently inactive")
            UserId = ""


        Else
            WebBrowser1.Url = New Uri("http://reports.example/portal/login.aspx?AccountId=" & AccountId & "&UserId=" & UserId)


            SetStatus("Getting Categories")



            ' The handler is attached before the asynchronous call starts so the completion event
            ' cannot be missed; each load uses a new uploader, so handlers do not pile up.
            AddHandler rs.GetCategoriesByAccountIdCompleted, AddressOf RU_GetCategoriesByAccountIdAsync


            rs.GetCategoriesByAccountIdAsync(AccountId)

        End If
    End Sub


    Private Sub RU_GetCategoriesByAccountIdAsync(ByVal sender As Object, ByVal e As ReportService.GetCategoriesByAccountIdCompletedEventArgs)
        ' e.Result is read only after these checks; on failure the combo keeps its earlier
        ' contents.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            SetStatus("Unable to get categories")
            Exit Sub
        End If
        Dim s = e.Result
        cboCategory.DataSource = s

        SetStatus("Complete")

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        If String.IsNullOrEmpty(ReportTitle) Then
            ' Setting None cancels any close the button would otherwise cause, so the form stays
            ' open until a title is entered.
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            MsgBox("You must enter a value for the report title.")


        End If

    End Sub

    Public Sub SetStatus(ByVal Message As String)
        lblStatus.Text = "Status: " & Message
        ' DoEvents lets the label repaint while the synchronous service calls in Load block the UI
        ' thread.
        Application.DoEvents()
    End Sub


    Private Sub btnUpload_Click(sender As System.Object, e As System.EventArgs) Handles btnUpload.Click

        If String.IsNullOrEmpty(AccountId) OrElse String.IsNullOrEmpty(UserId) Then
            MsgBox("You are not fully authenticated and cannot use this service.")
            Exit Sub
        End If

        ' Removing before adding means repeated uploads attach only one status handler; removing
        ' one that was never attached does nothing.
        RemoveHandler PrintProvider.StatusUpdate, AddressOf Me.PrintProvider_StatusUpdate
        AddHandler PrintProvider.StatusUpdate, AddressOf Me.PrintProvider_StatusUpdate
        PrintProvider.AccountId = AccountId
        PrintProvider.UserId = UserId
        PrintProvider.PrintOptions.ReportTitle = ReportTitle
        PrintProvider.Category = Category

        ' Print runs to completion here, and PrintProvider.Id is read afterwards to build the
        ' report link.
        PrintProvider.Print()
        Dim url As String = "http://reports.example/portal/showhtml.aspx?WebPageId=" & PrintProvider.Id & "&AccountId=" & AccountId & "&UserId=" & UserId
        MsgBox("The report was saved.  You can access the report from the following URL: " & url & ".  The URL has been saved to your clipboard.")
        Clipboard.SetText(url)

        WebBrowser1.Url = New Uri("http://reports.example/portal/login.aspx?AccountId=" & AccountId & "&UserId=" & UserId)
        ' Reloads the portal page so the newly saved report can appear there.
        WebBrowser1.Refresh()


    End Sub

    Private Sub PrintProvider_StatusUpdate(sender As Object, e As HTMLPrintProvider.StatusUpdateEventArgs)
        SetStatus(e.Message)
    End Sub

    Private Sub PrintProvider_PrintComplete(result As IAsyncResult)

        p.EndInvoke(result)

    End Sub


    Private Sub btnPublicURL_Click(sender As System.Object, e As System.EventArgs) Handles btnPublicURL.Click
        Clipboard.SetText("http://reports.example/portal/login.aspx?AccountId=" & AccountId & "&UserId=" & UserId)
        MsgBox("The URL has been copied to the clipboard")
    End Sub
End Class
