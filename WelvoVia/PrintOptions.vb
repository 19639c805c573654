Imports Infragistics.Win.UltraWinGrid.DocumentExport
Imports System.Xml

''' <summary>
''' Holds a report's print settings. Fonts, print items, graph size and styles are filled with
''' defaults when first read. The settings are written to and read back from a single PrintSettings
''' XML element, so a saved layout can be restored later.
''' </summary>
Public Class PrintOptions


    Private _ReportTitle As String
    Private _PrintFont As Font
    Private _IsLandscape As Boolean
    Private _ListItemSeparator As String
    Private _PrintItems As ArrayList
    Private _GraphSize As String
    Private _TextFont As Font
    Private _IsFirstPanelOnPage As Boolean
    Private _FooterText As String
    ''' <summary>
    ''' Starts as an empty list, but the Styles getter treats an empty list like Nothing and fills
    ''' in the eight defaults, so the first read always sees them.
    ''' </summary>
    Private _Styles As New ComponentModel.BindingList(Of StyleOption)

    Public Property ReportTitle() As String
        Get
            Return _ReportTitle
        End Get
        Set(ByVal value As String)
            _ReportTitle = value
        End Set
    End Property

    Public Property PrintFont() As Font
        Get
            ' Lazily creates Arial 12 pt. Because setting Nothing just clears the field, the next
            ' read rebuilds this default, which Deserialize relies on when a stored font cannot be
            ' read.
            If _PrintFont Is Nothing Then
                _PrintFont = New Font(New FontFamily("Arial"), 12, FontStyle.Regular, GraphicsUnit.Point)
            End If
            Return _PrintFont
        End Get
        Set(ByVal value As Font)
            _PrintFont = value
        End Set
    End Property

    Public Property TextFont() As Font
        Get
            ' Same lazy default as PrintFont, but at 8.25 pt.
            If _TextFont Is Nothing Then
                _TextFont = New Font(New FontFamily("Arial"), 8.25, FontStyle.Regular, GraphicsUnit.Point)
            End If
            Return _TextFont
        End Get
        Set(ByVal value As Font)
            _TextFont = value
        End Set
    End Property

    Public Property IsLandscape() As Boolean
        Get
            Return _IsLandscape
        End Get
        Set(ByVal value As Boolean)
            _IsLandscape = value
        End Set
    End Property

    Public Property ListItemSeparator() As String
        Get
            Return _ListItemSeparator
        End Get
        Set(ByVal value As String)
            _ListItemSeparator = value
        End Set
    End Property

    Public Property PrintItems() As ArrayList
        Get
            ' Never returns Nothing: a missing list is created on read, so callers and Serialize
            ' can use Count and Add directly.
            If _PrintItems Is Nothing Then
                _PrintItems = New ArrayList
            End If
            Return _PrintItems
        End Get
        Set(ByVal value As ArrayList)
            _PrintItems = value
        End Set
    End Property

    Public Property GraphSize() As String
        Get
            ' Nothing or an empty string both fall back to "One Half Page". The default is stored
            ' in the field, so later reads return it without this check.
            If _GraphSize Is Nothing OrElse _GraphSize = "" Then _GraphSize = "One Half Page"
            Return _GraphSize
        End Get
        Set(ByVal value As String)
            _GraphSize = value
        End Set
    End Property

    Public Property IsFirstPanelOnPage() As Boolean
        Get
            Return _IsFirstPanelOnPage
        End Get
        Set(ByVal value As Boolean)
            _IsFirstPanelOnPage = value
        End Set
    End Property

    Public Property FooterText() As String
        Get
            Return _FooterText
        End Get
        Set(ByVal value As String)
            _FooterText = value
        End Set
    End Property

    Public Property Styles() As ComponentModel.BindingList(Of StyleOption)
        Get
            ' Checking Count = 0 as well as Nothing means a caller that empties the list gets all
            ' eight defaults back on the next read. Each default is keyed by a CSS selector, is
            ' white on black, and leaves Font unset.
            If _Styles Is Nothing OrElse _Styles.Count = 0 Then
                _Styles = New ComponentModel.BindingList(Of StyleOption)
                _Styles.Add(New StyleOption With {.CSSName = "span.reporttitle", .Description = "The Report Title", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "span.title", .Description = "The Panel Name", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "tr.header", .Description = "The Column Header Row", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "tr.grandsummaryheader", .Description = "The Grand Total Summary Row", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "tr.summaryrow", .Description = "The Summary Row", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "tr.groupheader", .Description = "The Group Header Row", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "tr.alt", .Description = "Line Item Row 1", .BackColor = Color.White, .TextColor = Color.Black})
                _Styles.Add(New StyleOption With {.CSSName = "tr.alt2", .Description = "Line Item Row 2", .BackColor = Color.White, .TextColor = Color.Black})
            End If
            Return _Styles
        End Get
        Set(ByVal value As ComponentModel.BindingList(Of StyleOption))
            _Styles = value
        End Set
    End Property

    ''' <summary>
    ''' Reads every value through its property, so unset fonts, graph size and styles are written as
    ''' their defaults. Colours are stored as signed ARGB integers: Color.White gives -1 and
    ''' Color.Black gives -16777216, which Deserialize turns back with Color.FromArgb.
    ''' </summary>
    Public Sub Serialize(ByVal xw As XmlWriter)
        xw.WriteStartElement("PrintSettings")
        xw.WriteAttributeString("ReportTitle", ReportTitle)
        xw.WriteAttributeString("Landscape", IsLandscape.ToString)
        xw.WriteAttributeString("ReportFont", Globals.SerializeObject(PrintFont))
        xw.WriteAttributeString("TextFont", Globals.SerializeObject(TextFont))
        xw.WriteAttributeString("ListItemSeparator", ListItemSeparator)
        xw.WriteAttributeString("GraphSize", GraphSize)
        xw.WriteAttributeString("FooterText", FooterText)

        xw.WriteStartElement("Styles")
        For Each style As StyleOption In Styles
            xw.WriteStartElement("Style")
            xw.WriteAttributeString("CSSName", style.CSSName)
            xw.WriteAttributeString("Description", style.Description)
            xw.WriteAttributeString("BackColor", CStr(style.BackColor.ToArgb))
            xw.WriteAttributeString("TextColor", CStr(style.TextColor.ToArgb))
            xw.WriteAttributeString("Font", Globals.SerializeObject(style.Font))
            xw.WriteEndElement()
        Next
        xw.WriteEndElement()

        ' The PrintItems element is left out when the list is empty. Deserialize has already
        ' cleared the list, so reading this back yields an empty list.
        If PrintItems.Count > 0 Then
            xw.WriteStartElement("PrintItems")
            Dim alreadyAdded As New ArrayList
            For Each item As String In PrintItems
                ' Skips empty IDs and repeated IDs, except the "-PageBreak-" marker, which may
                ' appear any number of times. The count test is checked before each add, so at
                ' most 101 items are written: once 101 are in alreadyAdded, Count <= 100 fails.
                If alreadyAdded.Count <= 100 AndAlso item <> "" AndAlso (Not alreadyAdded.Contains(item) OrElse item = "-PageBreak-") Then
                    ' Each PrintItem has only an attribute and no content, so XmlWriter closes it
                    ' in short form with no separate end tag.
                    xw.WriteStartElement("PrintItem")
                    alreadyAdded.Add(item)
                    xw.WriteAttributeString("ID", item)
                    xw.WriteEndElement()
                End If
            Next
            xw.WriteEndElement()
        End If
        xw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Does nothing unless the reader sits on a PrintSettings start element. Attributes are read
    ''' while still on that element, then the reader is advanced through the child elements. It is
    ''' passed ByRef and is left at the PrintSettings end tag or at end of input.
    ''' </summary>
    Public Sub Deserialize(ByRef reader As XmlReader)
        If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "PrintSettings" Then
            Try
                ' The stored list replaces the current one rather than adding to it. Styles, by
                ' contrast, are merged by CSSName below.
                PrintItems.Clear()
                ReportTitle = reader("ReportTitle")
                IsLandscape = CBool(reader("Landscape"))
                ListItemSeparator = reader("ListItemSeparator")
                GraphSize = reader("GraphSize")
                FooterText = reader("FooterText")
                ' A font that fails to load is set to Nothing, so the PrintFont getter falls back
                ' to its Arial default instead of the whole load failing.
                Try
                    PrintFont = CType(Globals.DeserializeObject(reader("ReportFont")), Font)
                Catch
                    PrintFont = Nothing
                End Try

                Try
                    TextFont = CType(Globals.DeserializeObject(reader("TextFont")), Font)
                Catch
                    TextFont = Nothing
                End Try

                Do
                    reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Select Case reader.LocalName
                            Case "PrintItems"
                                ' An empty <PrintItems/> has no end tag or children. Without this
                                ' check the inner loop would keep reading into the following
                                ' elements.
                                If reader.IsEmptyElement Then Exit Select
                                Do
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "PrintItem" Then
                                        PrintItems.Add(reader("ID"))
                                    End If
                                Loop Until (reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "PrintItem") OrElse reader.LocalName = "PrintItems"
                            ' There is no empty-element check here. Serialize always writes at
                            ' least the default styles, because the Styles getter never returns an
                            ' empty list.
                            Case "Styles"
                                Do
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "Style" Then
                                        Dim CSSName As String = reader("CSSName")
                                        Dim Description As String = reader("Description")
                                        Dim BackColor As Color = Color.FromArgb(CInt(reader("BackColor")))
                                        Dim TextColor As Color = Color.FromArgb(CInt(reader("TextColor")))
                                        ' Unlike the report fonts, a style font that fails to load
                                        ' is not caught here. The outer Catch logs it and the rest
                                        ' of the settings are not read.
                                        Dim Font As Font = CType(Globals.DeserializeObject(reader("Font")), Font)
                                        ' StyleExists goes through the Styles getter, which fills
                                        ' the defaults if needed. That is why _Styles can be used
                                        ' directly on the next lines without a Nothing check.
                                        Dim existingStyle As StyleOption = StyleExists(CSSName)
                                        If Not existingStyle Is Nothing Then
                                            ' A matching style is removed and a new one appended,
                                            ' so a loaded style replaces the default of the same
                                            ' CSSName but moves to the end of the list.
                                            _Styles.Remove(existingStyle)
                                        End If
                                        _Styles.Add(New StyleOption With {.CSSName = CSSName, .Description = Description, .BackColor = BackColor, .TextColor = TextColor, .Font = Font})
                                    End If
                                Loop Until (reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "Styles") OrElse reader.LocalName = "Styles"
                        End Select
                    End If
                Loop Until reader.NodeType = XmlNodeType.None OrElse (reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "PrintSettings")
            Catch ex As Exception
                ' Values already assigned before the failure are kept; only the remaining elements
                ' are skipped.
                Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Linear search returning the first style whose CSSName equals the argument, or Nothing when
    ''' there is none.
    ''' </summary>
    Private Function StyleExists(ByVal CSSName As String) As StyleOption
        For Each style As StyleOption In Styles
            If style.CSSName = CSSName Then
                Return style
            End If
        Next
        Return Nothing
    End Function

End Class
