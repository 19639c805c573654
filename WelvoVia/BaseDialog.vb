''' <summary>
''' Base of the dashboard's dialogs: a title band, the content panel pnlMain and the OK/Cancel bar Panel2.
''' OK closes the dialog with DialogResult.OK once btnOK's own Click handlers have run, unless one of them set
''' DialogResult to None to keep it open.
''' </summary>
Public Class BaseDialog

    Private _OKVetoed As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>The text of the title band and of the window.</summary>
    Public Property Title() As String
        Get
            Return lblTitle.Text
        End Get
        Set(ByVal value As String)
            lblTitle.Text = value
            Me.Text = value
        End Set
    End Property

    ''' <summary>The form's DialogResult; None set while btnOK is clicked keeps the dialog open.</summary>
    Public Shadows Property DialogResult() As System.Windows.Forms.DialogResult
        Get
            Return MyBase.DialogResult
        End Get
        Set(ByVal value As System.Windows.Forms.DialogResult)
            _OKVetoed = (value = System.Windows.Forms.DialogResult.None)
            MyBase.DialogResult = value
        End Set
    End Property

    ''' <summary>
    ''' Mono closes a modal form as soon as a button hands it its DialogResult, before the button's Click handlers
    ''' run, so btnOK has none: OKClicked, added here after every Handles btnOK.Click, gives OK after them.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        RemoveHandler btnOK.Click, AddressOf OKClicked
        AddHandler btnOK.Click, AddressOf OKClicked
        MyBase.OnLoad(e)
    End Sub

    Private Sub OKClicked(ByVal sender As Object, ByVal e As EventArgs)
        If Not _OKVetoed Then MyBase.DialogResult = System.Windows.Forms.DialogResult.OK
        _OKVetoed = False
    End Sub
End Class
