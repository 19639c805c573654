' Hosts the shared contact details view inside a display style panel and keeps its layout name and
' splitter position, writing both to XML and reading them back. Setting LayoutName applies the
' layout at once. RefreshDisplay reloads the view: it reapplies the layout, removes the activities
' tab, restores the splitter, and adds the view if this control has no children yet. Splitter
' moves are caught by Splitter_Moved and stored, so the next serialize records where the user left
' the splitter. Pending edits in the view are saved before another contact is shown, when the
' header Save button is clicked, and on Close.
Imports Act.UI
Imports System.Windows.Forms
Public Class ContactDetails
    Inherits BaseDisplayStyle
    ''' <summary>
    ''' Last known splitter position. Zero means nothing is stored, and LoadContactDetailsControl
    ''' then falls back to 300.
    ''' </summary>
    Private _SplitterLocation As Integer
    Private _LayoutName As String


    Sub New()
        MyBase.new()
        InitializeComponent()
    End Sub
    Sub New(ByVal LoadDetailsControl As Boolean)
        MyBase.new()
        InitializeComponent()
       
    End Sub

    Public Property LayoutName As String
        Get
            Return _LayoutName
        End Get
        Set(ByVal value As String)
            ' The layout is applied only when the name differs, so assigning the same name again
            ' does nothing. VB string comparison treats Nothing and an empty string as equal, so
            ' an empty name set on a fresh instance applies no layout.
            If _LayoutName <> value Then
                _LayoutName = value
                ChangeLayout(LayoutName)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the value and also pushes it to the live splitter named "Split". If the
    ''' view or the splitter is missing, the error is logged and the stored value is kept.
    ''' </summary>
    Private Property SplitterLocation As Integer
        Get
            Return _SplitterLocation
        End Get
        Set(ByVal value As Integer)
            _SplitterLocation = value
            Try

                ' Find searches child controls recursively. Indexing an empty result throws, which
                ' the Catch logs.
                Dim split As Splitter = CType(CType(ACTViews.GetContactDetailsView(False), Control).Controls.Find("Split", True)(0), Splitter)
                split.SplitPosition = value
            Catch ex As Exception
                Logging.WriteToLog("There was an error setting the splitter location for the contact details view.", Logging.DiagnosticLevel.Standard, ex)

            End Try
        End Set
    End Property
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "Contact Details"
        End Get
    End Property
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "Contact Details"
        End Get
    End Property
    Public Shared ReadOnly Property DisplayGroup() As String
        Get
            Return "Contact"
        End Get
    End Property
    ''' <summary>
    ''' Each read builds a new properties control bound to this instance, with no data component.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesControl() As System.Windows.Forms.Control
        Get
            Return New ContactDetailsPropertiesControl(Me, Nothing)
        End Get
    End Property
    Public Overloads Overrides Sub RefreshDisplay(ByVal Component As System.Collections.ICollection)
        ' Does nothing when the view is absent. Otherwise the view is reloaded and then refreshed,
        ' and any error is logged.
        If Not ACTViews.GetContactDetailsView(False) Is Nothing Then
            Try
                Me.LoadContactDetailsControl(False)
                ACTViews.GetContactDetailsView(False).RefreshView()
            Catch ex As Exception
                Logging.WriteToLog("There was an error refreshing the contact details view.", Logging.DiagnosticLevel.Standard, ex)
            End Try
        End If
    End Sub
	Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
		If Globals.IsVersionAllowed Then
			' The panel is refused when the ACT UI is missing or when its component is not exactly
			' ContactDetailsInfo. A subclass also fails, because the check compares types
			' directly. A panel with no component is accepted.
			If Globals.ACTUI Is Nothing OrElse (Not Panel.Component Is Nothing AndAlso Not Panel.Component.GetType() Is GetType(ContactDetailsInfo)) Then
				Return False
			Else
				Return True
               
            End If
		Else
			Return False
		End If
	End Function
    ''' <summary>
    ''' The base content is written first, then a ContactDetails element whose Layout and
    ''' SplitterLocation attributes InnerDeserialize reads back by the same names.
    ''' </summary>
    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        MyBase.InnerSerialize(xw)
        xw.WriteStartElement("ContactDetails")
        xw.WriteAttributeString("Layout", Me.LayoutName)
        xw.WriteAttributeString("SplitterLocation", SplitterLocation)
        xw.WriteEndElement()
    End Sub
    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)
        Try
            ' Acts only when the reader sits on a ContactDetails element after the base class has
            ' read. Otherwise nothing changes.
            If reader.NodeType = System.Xml.XmlNodeType.Element AndAlso reader.LocalName = "ContactDetails" Then
                Me.LayoutName = reader.Item("Layout")
                ' The attribute text is converted to Integer, and the setter moves the live
                ' splitter. Non-numeric text throws and goes to ErrorController after the layout
                ' has already been applied.
                Me.SplitterLocation = reader.Item("SplitterLocation")
            End If
        Catch ex As Exception
            ErrorController.HandleError(ex)
        End Try
    End Sub

    Private Sub LoadContactDetailsControl(ByVal RefreshLayout As Boolean)
        Try
            ' The layout is reapplied first, so the tab and splitter lookups run against the
            ' layout's controls. Each later part has its own Try, so a missing tab does not stop
            ' the splitter from being restored.
            Me.ChangeLayout(Me.LayoutName)
            Dim Tabs As TabControl, split As Splitter
			Try
				Tabs = CType(CType(ACTViews.GetContactDetailsView(False), Control).Controls.Find("Tabs", True)(0), Windows.Forms.TabControl)
				Tabs.TabPages.RemoveByKey("activitiesTab")
            Catch
                'do nothing
            End Try
			Try

				split = CType(CType(ACTViews.GetContactDetailsView(False), Control).Controls.Find("Split", True)(0), Splitter)
                ' Example: a stored 0 gives a position of 300, while a stored 250 restores 250.
                If SplitterLocation <> 0 Then
                    split.SplitPosition = SplitterLocation
                Else
                    split.SplitPosition = 300
                End If
                ' Removing before adding keeps one subscription across repeated refreshes.
                ' Removing a handler that is not attached does nothing.
                RemoveHandler split.LocationChanged, AddressOf Me.Splitter_Moved
                AddHandler split.LocationChanged, AddressOf Me.Splitter_Moved

                ' The view is added only while this control has no children, so repeated refreshes
                ' do not add it twice.
                If Me.Controls.Count = 0 Then
					Me.Controls.Add(CType(ACTViews.GetContactDetailsView(False), Control))
                End If
            Catch ex As Exception
                Logging.WriteToLog("There was an error loading the contact details view.", Logging.DiagnosticLevel.Standard, ex)
            End Try

        Catch ex As Exception

        End Try

    End Sub
    Public Sub ChangeLayout(ByVal LayoutName As String)
		ACTViews.ChangeLayout(Me, LayoutName)
	End Sub
    Private Sub Splitter_Moved(ByVal sender As Object, ByVal e As EventArgs)
        ' Stores the splitter's Top as its location. Going through the property setter also writes
        ' that value back to SplitPosition.
        Me.SplitterLocation = CType(sender, Control).Top

    End Sub
    Public Sub SetContact(ByVal Contact As Act.Framework.Contacts.Contact)

		' Does nothing for a Nothing contact or when the view is absent.
		If Not Contact Is Nothing AndAlso Not ACTViews.GetContactDetailsView(False) Is Nothing Then

            Try
				' Pending edits are saved before another contact replaces them. When the save fails,
				' the current contact stays shown with its edits.
				ACTViews.GetContactDetailsView(False).Save()
			Catch ex As Exception
				Logging.WriteToLog("There was an error saving the contact details view.", Logging.DiagnosticLevel.Standard, ex, True)
				Return
            End Try

			' Errors while showing the contact are ignored.
			Try
				ACTViews.GetContactDetailsView(False).ShowContact(Contact)
			Catch
				'do nothing

			End Try


		End If
	End Sub

    Private Sub ContactDetails_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        If Not ParentPanel Is Nothing Then
            ' A Save header button is added each time a parent panel is present. Close removes all
            ' header buttons.
            ParentPanel.AddButtonToHeader("Save", "Save the current contact", My.Resources.Save, AddressOf Me.picSave_Click)
        End If

    End Sub
    ''' <summary>
    ''' The steps run in order: save edits, take the shared view off this control, then clear the
    ''' header buttons. Each step has its own Try, so a failure does not skip the later ones.
    ''' </summary>
    Public Overrides Sub Close()
        Try
            ACTViews.GetContactDetailsView(False).Save()
        Catch ex As Exception
            Logging.WriteToLog("There was an error saving the contact details view.", Logging.DiagnosticLevel.Standard, ex)
        End Try
        Try
            ' The view is only removed from this control and is not disposed here.
            Me.Controls.Remove(CType(ACTViews.GetContactDetailsView(False), Control))
        Catch ex As Exception
        End Try
        Try

            ParentPanel.RemoveAllHeaderButtons()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Also wired to the header Save button in ContactDetails_ParentChanged. Does nothing when the
    ''' view is absent.
    ''' </summary>
    Private Sub picSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picSave.Click
        If ACTViews.GetContactDetailsView(False) Is Nothing Then Return
        ACTViews.GetContactDetailsView(False).Save()
    End Sub
End Class
