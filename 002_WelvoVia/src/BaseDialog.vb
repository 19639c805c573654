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

    ''' <summary>Adds a label and a control on one line of pnlMain; returns the next free line.</summary>
    Protected Function AddRow(ByVal Caption As String, ByVal Ctl As Control, ByVal Top As Integer, Optional ByVal Width As Integer = 220) As Integer
        Dim lbl As New Label
        lbl.Text = Caption
        lbl.Location = New Point(12, Top + 3)
        lbl.AutoSize = True
        pnlMain.Controls.Add(lbl)
        Ctl.Location = New Point(150, Top)
        Ctl.Width = Width
        pnlMain.Controls.Add(Ctl)
        Return Top + Math.Max(Ctl.Height, 23) + 6
    End Function

    ''' <summary>Fits pnlMain between the title band and the button bar.</summary>
    Protected Sub FitMain(ByVal Width As Integer, ByVal Height As Integer)
        Me.ClientSize = New Size(Width, 56 + Height + 32)
        pnlMain.Location = New Point(0, 56)
        pnlMain.Size = New Size(Width, Height)
        btnOK.Location = New Point(Width - 164, 5)
        btnCancel.Location = New Point(Width - 84, 5)
    End Sub
End Class
