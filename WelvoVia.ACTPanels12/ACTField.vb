' Wraps a framework field descriptor, together with the component type and optional table name it
' belongs to, and exposes it through IField for query code. Name and DisplayName build the field's
' identity from the descriptor, prefixed or suffixed by DisplayCategory or else the table name.
' Value finds the sub-component that holds the field through ACTComponentController, reads it,
' flattens RTF text and strips the time from dates. Compare orders two values by DataType unless a
' delegate set with SetCompareDelegate takes over. Serialize writes one ACTFieldDescriptor
' element, and the shared Deserialize reads it back by finding the matching existing field in a
' data component's Fields list rather than building a new instance.
Imports System.ComponentModel
Imports Act.WelvoVia.QueryFramework

Public Class ACTField
    Implements IField

#Region " Enumerations "

    ''' <summary>
    ''' Kind of field; Serialize writes it by name into the Type attribute, and Deserialize maps any
    ''' unrecognised text back to Field.
    ''' </summary>
    Public Enum Type
        Field
        Dynamic
    End Enum

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' May be Nothing; most members check it and return "", 0 or False, but DataType (while still
    ''' Unknown) and GetNullValue read it directly and need it set.
    ''' </summary>
    Private _FD As Act.Framework.ComponentModel.DBFieldDescriptor
    Protected _Table As Globals.ComponentTypes
    ''' <summary>
    ''' Empty means Table falls back to the component enum's name.
    ''' </summary>
    Private _TableName As String
    ''' <summary>
    ''' When non-empty it replaces _TableName in the Name prefix and the DisplayName suffix, and
    ''' Deserialize uses it as part of the match key.
    ''' </summary>
    Private _DisplayCategory As String
    Private _Type As Type
    ''' <summary>
    ''' Unknown is the sentinel that makes DataType derive the type from the descriptor; SetDataType
    ''' replaces it.
    ''' </summary>
    Private _DataType As IField.DataTypes = IField.DataTypes.Unknown
    ''' <summary>
    ''' When set, Compare hands the whole comparison to this delegate and skips the built-in rules.
    ''' </summary>
    Private _CompareMethod As IField.dCompare
    ''' <summary>
    ''' Serialize casts a non-Nothing value to Relationship, so anything stored here must be a
    ''' Relationship for serialization to work.
    ''' </summary>
    Private _Tag As Object

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Chains with Type.Field and an empty table name, so Table reports the component enum's name.
    ''' </summary>
    Public Sub New(ByVal FieldDescriptor As Act.Framework.ComponentModel.DBFieldDescriptor, ByVal Table As Globals.ComponentTypes)
        Me.New(FieldDescriptor, Table, Type.Field, "")
    End Sub

    Public Sub New(ByVal FieldDescriptor As Act.Framework.ComponentModel.DBFieldDescriptor, ByVal Table As Globals.ComponentTypes, ByVal TableName As String)
        Me.New(FieldDescriptor, Table, Type.Field, TableName)
    End Sub

    ''' <summary>
    ''' Only stores the arguments; nothing is validated, so the descriptor may be Nothing.
    ''' </summary>
    Public Sub New(ByVal FieldDescriptor As Act.Framework.ComponentModel.DBFieldDescriptor, ByVal Table As Globals.ComponentTypes, ByVal Type As Type, ByVal TableName As String)
        _FD = FieldDescriptor
        _Table = Table
        _Type = Type
        _TableName = TableName
    End Sub

#End Region
    Private ReadOnly Property CompareMethod() As IField.dCompare
        Get
            Return _CompareMethod
        End Get
    End Property

    Public Overridable ReadOnly Property DisplayName() As String Implements IField.DisplayName
        Get
            ' Example: descriptor display name "City", DisplayCategory empty, _TableName "Home"
            ' gives "City (Home)"; with both empty it gives just "City".
            If FieldDescriptor IsNot Nothing Then
                Dim TableN As String
                If String.IsNullOrEmpty(DisplayCategory) Then TableN = _TableName Else TableN = DisplayCategory
                Return FieldDescriptor.DisplayName & IIf(Not String.IsNullOrEmpty(TableN), " (" & TableN & ")", "")
            Else
                Return ""
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property Name() As String Implements IField.Name
        Get
            ' Example: descriptor name "CITY" with table name "Home" gives "Home$CITY", and
            ' "$CITY" when both prefixes are empty; Serialize and Deserialize drop everything up
            ' to the first "$", so the prefix is not part of the stored name.
            If FieldDescriptor IsNot Nothing Then
                Dim TableN As String
                If String.IsNullOrEmpty(DisplayCategory) Then TableN = _TableName Else TableN = DisplayCategory
                Return TableN & "$" & FieldDescriptor.Name
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Table() As String Implements IField.Table
        Get
            If _TableName = "" Then
                Return _Table.ToString()
            Else
                Return _TableName
            End If
        End Get
    End Property

    Public ReadOnly Property FieldType() As Type
        Get
            Return _Type
        End Get
    End Property

    Public ReadOnly Property TableID() As String
        Get
            ' CType on an enum yields its numeric value as text, unlike Table, which yields the
            ' name; Serialize stores this number and Deserialize converts it back to the enum.
            Return CType(_Table, String)
        End Get
    End Property

    Public ReadOnly Property FieldDescriptor() As Act.Framework.ComponentModel.DBFieldDescriptor
        Get
            Return _FD
        End Get
    End Property


    Public Property DisplayCategory() As String Implements IField.DisplayCategory
        Get
            Return _DisplayCategory
        End Get
        Set(ByVal value As String)
            _DisplayCategory = value
        End Set
    End Property

    'this is a holder for whatever data a controller might need
    Public Property Tag() As Object Implements IField.Tag
        Get
            Return _Tag
        End Get
        Set(ByVal value As Object)
            _Tag = value
        End Set
    End Property


    ''' <summary>
    ''' Used by dynamic queries to retreive the value for a field from an object.  Since ACT
    ''' fields are attached to DataComponents there had to be a direct object to call this from
    ''' </summary>
    Public Overridable ReadOnly Property Value(ByVal Obj As Object) As Object Implements IField.Value
        Get
            ' Returns Nothing without a descriptor; when the holding sub-component is missing or
            ' the descriptor throws ArgumentException it returns the type-specific blank from
            ' GetNullValue instead.
            If FieldDescriptor IsNot Nothing Then
                ' Resolves the object that actually carries this field from the passed object, the
                ' component type and the table; the descriptor reads its value from that object.
                Dim s As Object = ACTComponentController.GetSubComponent(Me, Obj, _Table, Me.Table, FieldDescriptor)

                If s IsNot Nothing Then
                    Try
                        Dim v As Object = FieldDescriptor.GetValue(s)

                        'if the field is a rtf string, we need to 
                        'convert the text to plain text so that
                        'it can be correctly compred with other text
                        If v IsNot Nothing AndAlso Not String.IsNullOrEmpty(v.ToString) Then
                            Try
                                ' Math.Min keeps Substring in range for values shorter than five
                                ' characters, such as "abc"; the empty Catch keeps the original
                                ' text if the RTF cannot be loaded.
                                If v.ToString().Substring(0, Math.Min(v.ToString().Length, 5)) = "{\rtf" Then
                                    ' The control is used only to convert RTF to plain text and is
                                    ' disposed by Using.
                                    Using r As New RichTextBox
                                        r.Rtf = v.ToString
                                        v = r.Text
                                    End Using
                                End If
                            Catch
                            End Try
                        End If


                        'ACT is storing all date fields with a time
                        'stamp, so we need to ensure that the time is
                        'stripped before returning it for use in queries
                        If v IsNot Nothing AndAlso FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Date Then
                            ' A stored date carrying an afternoon time becomes the same day at
                            ' midnight, so equal days compare as equal in queries.
                            Dim d As Date = v
                            Dim temp = New Date(d.Year, d.Month, d.Day)
                            v = temp
                        End If

                        s = Nothing

                        Return v

                    Catch ex As ArgumentException
                        ' An ArgumentException from the descriptor read is treated as a missing
                        ' value.
                        Return GetNullValue(FieldDescriptor)
                    End Try
                End If
            Else
                Return Nothing
            End If

            ' Reached when no holding sub-component was found.
            Return GetNullValue(FieldDescriptor)
        End Get
    End Property

    'gets the number of whole number digits allowed in a decimal field
    Public ReadOnly Property PrecisionLeft() As Integer Implements IField.PrecisionLeft
        Get
            If FieldDescriptor IsNot Nothing Then
                ' Returns 0 when there is no descriptor or the field has no
                ' DecimalPrecisionAttribute.
                Dim ImplAttrib As Attribute = FieldDescriptor.Attributes(GetType(Act.Framework.MutableEntities.DecimalPrecisionAttribute))
                If Not ImplAttrib Is Nothing Then
                    Return (CType(ImplAttrib, Act.Framework.MutableEntities.DecimalPrecisionAttribute)).Left
                End If
            End If
            Return 0
        End Get
    End Property

    'gets the number of decimal places allowed in a decimal field
    Public ReadOnly Property PrecisionRight() As Integer Implements IField.PrecisionRight
        Get
            If FieldDescriptor IsNot Nothing Then
                Dim ImplAttrib As Attribute = FieldDescriptor.Attributes(GetType(Act.Framework.MutableEntities.DecimalPrecisionAttribute))
                If Not ImplAttrib Is Nothing Then
                    Return (CType(ImplAttrib, Act.Framework.MutableEntities.DecimalPrecisionAttribute)).Right
                End If
            End If

            ' Defaults to two decimal places when the attribute is absent, unlike PrecisionLeft's
            ' 0.
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Date, time and boolean types give Nothing; Double and Decimal give a boxed Decimal zero;
    ''' Integer gives 0; String and any other type give "". The descriptor must not be Nothing.
    ''' </summary>
    Private Function GetNullValue(ByVal FD As Act.Framework.ComponentModel.DBFieldDescriptor) As Object
        Select Case FD.ACTFieldType
            Case Act.Framework.Database.FieldDataType.DateTime, Act.Framework.Database.FieldDataType.Time, Act.Framework.Database.FieldDataType.Date, Act.Framework.Database.FieldDataType.Boolean
                Return Nothing

            Case Act.Framework.Database.FieldDataType.Double, Act.Framework.Database.FieldDataType.Decimal
                Dim d As New Decimal(0)
                Return d

            Case Act.Framework.Database.FieldDataType.Integer
                Return 0

            Case Act.Framework.Database.FieldDataType.String
                Return ""

            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Writes a single element; Name is written without the "$" prefix, DisplayCategory only when
    ''' non-empty and RelationshipName only when Tag is set.
    ''' </summary>
    Public Overridable Sub Serialize(ByVal xw As System.Xml.XmlWriter) Implements IField.Serialize
        xw.WriteStartElement("ACTFieldDescriptor")
        xw.WriteAttributeString("ComponentType", TableID)
        xw.WriteAttributeString("Name", Name.Substring(Name.IndexOf("$") + 1))
        xw.WriteAttributeString("Type", FieldType.ToString())
        xw.WriteAttributeString("TableName", _TableName)
        If Not String.IsNullOrEmpty(DisplayCategory) Then xw.WriteAttributeString("DisplayCategory", DisplayCategory)
        If Tag IsNot Nothing Then
            xw.WriteAttributeString("RelationshipName", CType(Tag, WelvoVia.Designer.Relationship).RelationshipName)
        End If
        xw.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Shared by every instance and never reset, so the out-of-date warning is shown at most once
    ''' per process.
    ''' </summary>
    Private Shared mmeExceptionShown As Boolean

    ''' <summary>
    ''' Ignores this instance's own state and delegates to the shared overload with -1 and no data
    ''' component.
    ''' </summary>
    Public Overridable Function Deserialize(ByVal reader As System.Xml.XmlReader) As WelvoVia.IField Implements WelvoVia.IField.Deserialize
        Return Deserialize(reader, -1, Nothing)
    End Function

    Public Shared Function Deserialize(ByVal reader As System.Xml.XmlReader, ByVal ComponentType As Globals.ComponentTypes, ByVal DataComponent As IDataComponent) As WelvoVia.IField
        Dim ftype As ACTField.Type

        ' Advances until the reader sits on an ACTFieldDescriptor node or any end element, so it
        ' does not read past the enclosing element's end.
        Do While reader.LocalName <> "ACTFieldDescriptor" AndAlso reader.NodeType <> Xml.XmlNodeType.EndElement
            reader.Read()
        Loop

        ' Only a start element is parsed; stopping on an end element falls through to Return
        ' Nothing.
        If reader.NodeType = Xml.XmlNodeType.Element AndAlso reader.LocalName = "ACTFieldDescriptor" Then
            If reader("Type") = "Field" Then
                ftype = ACTField.Type.Field
            ElseIf reader("Type") = "Dynamic" Then
                ftype = ACTField.Type.Dynamic
            Else
                ftype = Type.Field
            End If


            Dim DataC As IDataComponent = Nothing
            Dim name As String = reader("Name")
            If True Or ComponentType = -1 Then ComponentType = reader("ComponentType")
            Dim TableName As String = ""
            If reader("TableName") <> "" Then TableName = reader("TableName")
            Dim DisplayCategory As String = ""
            If reader("DisplayCategory") <> "" Then DisplayCategory = reader("DisplayCategory")

            ' Picks a fresh info object whose Fields list is searched. Types not listed leave
            ' DataC as Nothing, and a CustomSubEntity without a table name uses the caller's
            ' DataComponent.
            Select Case ComponentType
                Case Globals.ComponentTypes.Activity
                    DataC = New ActivityInfo
                Case Globals.ComponentTypes.Company
                    DataC = New CompanyInfo
                Case Globals.ComponentTypes.CompanySelection
                    DataC = New CompanyQueryInfo
                Case Globals.ComponentTypes.ContactSelection, Globals.ComponentTypes.Contact
                    DataC = New ContactQueryInfo
                Case Globals.ComponentTypes.GroupSelection, Globals.ComponentTypes.Group
                    DataC = New GroupQueryInfo
                Case Globals.ComponentTypes.History
                    DataC = New HistoryInfo
                Case Globals.ComponentTypes.Note
                    DataC = New NoteInfo
                Case Globals.ComponentTypes.Opportunity
                    DataC = New OpportunityInfo
                Case Globals.ComponentTypes.Product
                    DataC = New ProductInfo
                Case Globals.ComponentTypes.User
                    DataC = New UserInfo()
                Case Globals.ComponentTypes.Sync
                    DataC = New SyncInfo()
                Case Globals.ComponentTypes.CustomSubEntity
                    If TableName <> "" Then
                        DataC = New CustomSubEntityInfo
                        CType(DataC, CustomSubEntityInfo).SubEntityName = TableName
                    Else
                        DataC = DataComponent
                    End If
            End Select

            ' The reader's indexer returns Nothing for a missing attribute, which the following
            ' check allows for.
            Dim RelationshipName As String = reader("RelationshipName")

            Dim r As WelvoVia.Designer.Relationship = Nothing
            If RelationshipName IsNot Nothing AndAlso RelationshipName.Length > 0 Then
                ' On a name match the caller's DataComponent replaces the freshly built one; the
                ' loop does not exit, so the last matching relationship wins.
                For Each temp As WelvoVia.Designer.Relationship In Globals.Designer.Relationships
                    If temp.RelationshipName = RelationshipName Then
                        r = temp
                        DataC = DataComponent
                    End If
                Next
            End If

            'temp - to account for change in field names for display
            If DataC IsNot Nothing AndAlso CType(DataC, Object).GetType Is GetType(OpportunityInfo) Then
                ' Maps the listed short opportunity names to the qualified names that the
                ' opportunity fields carry, so the match below succeeds.
                If name = "EstimatedCloseDate" Then
                    name = "TBL_OPPORTUNITY.ESTIMATEDCLOSEDATE"
                ElseIf name = "Stage" Then
                    name = "VWT_OPPORTUNITY_STAGE_PROCESS.STAGE"
                ElseIf name = "ProductTotal" Then
                    name = "TBL_OPPORTUNITY.TOTALEXTENDEDAMT"
                ElseIf name = "Company" Then
                    name = "VWT_OPPORTUNITY_ASSOCIATED_DATA.COMPANY"
                ElseIf name = "Contact" Then
                    name = "VWT_OPPORTUNITY_ASSOCIATED_DATA.CONTACT"
                End If
            End If

            If DataC IsNot Nothing Then

                Try
                    For Each fld As ACTField In DataC.Fields
                        ' Example: stored Name "CITY" matches a field named "Home$CITY" after the
                        ' "$"; the category must also be equal, and VB treats an empty string and
                        ' Nothing as equal here. The existing field object from DataC.Fields is
                        ' returned with its Tag set, so that instance is shared with the list.
                        If (fld.Name.Substring(fld.Name.IndexOf("$") + 1) = name OrElse fld.DisplayName = name) AndAlso fld.DisplayCategory = DisplayCategory Then
                            fld.Tag = r
                            Return fld
                        End If
                    Next
                Catch mme As MissingMethodException
                    ' Only a MissingMethodException whose message contains the marker text
                    ' triggers the one-time warning; the method then returns Nothing, and other
                    ' exceptions propagate.
                    If mme.Message.Contains("DNA.") Then
                        If Not mmeExceptionShown Then
                            MsgBox("Your version of WelvoVia Designer is out of date.  You must upgrade to the latest version for this to work.  http://www.vendor.example/products/downloads.htm", MsgBoxStyle.Information)
                            mmeExceptionShown = True
                        End If
                    End If
                End Try
            End If
        End If

        Return Nothing

    End Function

    Public Overrides Function ToString() As String
        ' Example: "Contact - City (Home)"; returns "" when there is no descriptor, because
        ' DisplayName is then empty.
        If DisplayName <> "" Then
            Return Table & " - " & DisplayName
        Else
            Return ""
        End If
    End Function

    Public Overridable ReadOnly Property IsDate() As Boolean Implements IField.IsDate
        Get
            If FieldDescriptor IsNot Nothing Then
                ' False without a descriptor; Date, DateTime and Time count as dates.
                If FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Date OrElse FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.DateTime OrElse FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Time Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property IsNumeric() As Boolean Implements IField.IsNumeric
        Get
            If FieldDescriptor IsNot Nothing Then
                ' Decimal, Double and Integer count as numeric; Boolean does not.
                If FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Decimal OrElse FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Double OrElse FieldDescriptor.ACTFieldType = Act.Framework.Database.FieldDataType.Integer Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Setting Unknown again makes DataType derive from the descriptor.
    ''' </summary>
    Friend Sub SetDataType(ByVal DataType As IField.DataTypes)
        _DataType = DataType
    End Sub

    Public Overridable ReadOnly Property DataType() As IField.DataTypes Implements IField.DataType, IField.FieldType
        Get
            ' Serves both the DataType and FieldType interface members; Unknown and unlisted
            ' framework types become StringData.
            If _DataType = IField.DataTypes.Unknown Then
                Select Case FieldDescriptor.ACTFieldType
                    Case Act.Framework.Database.FieldDataType.Boolean
                        Return IField.DataTypes.Logic
                    Case Act.Framework.Database.FieldDataType.Date
                        Return IField.DataTypes.DateOnly
                    Case Act.Framework.Database.FieldDataType.DateTime
                        Return IField.DataTypes.DateTime
                    Case Act.Framework.Database.FieldDataType.Decimal
                        Return IField.DataTypes.BigNumber
                    Case Act.Framework.Database.FieldDataType.Double
                        Return IField.DataTypes.Number
                    Case Act.Framework.Database.FieldDataType.Integer
                        Return IField.DataTypes.Whole
                    Case Act.Framework.Database.FieldDataType.String, Act.Framework.Database.FieldDataType.Unknown
                        Return IField.DataTypes.StringData
                    Case Act.Framework.Database.FieldDataType.Time
                        Return IField.DataTypes.TimeOnly
                    Case Else
                        Return IField.DataTypes.StringData
                End Select
            Else
                Return _DataType
            End If
        End Get
    End Property

    Public Function Compare(ByVal Component As IDataComponent, ByVal First As Object, ByVal Second As Object) As Integer Implements IField.Compare
        ' The delegate receives the component, this field and both values, and its result is
        ' returned unchanged.
        If CompareMethod IsNot Nothing Then
            Return CompareMethod(Component, Me, First, Second)
        Else
            Try
                Select Case DataType
                    Case IField.DataTypes.Logic, IField.DataTypes.DateTime, IField.DataTypes.DateOnly, IField.DataTypes.TimeOnly
                        'with the introduction of customer groups, the Second value is now a string.
                        'For dates, you can not compare a string value with a datetime
                        'so if a string is passed in, we must convert both sides back to a
                        'datetime before we can compare them.
                        If TypeOf (First) Is String Then
                            Dim sd As Date
                            ' Only First's type is checked, and Second goes through TryParse as
                            ' well; unparsable text becomes Date.MinValue, so an empty string
                            ' compared with a valid date returns -1.
                            If Not Date.TryParse(First, sd) Then : sd = Date.MinValue : End If
                            Dim dd As Date
                            If Not Date.TryParse(Second, dd) Then : dd = Date.MinValue : End If

                            If Date.Compare(sd, dd) > 0 Then
                                Return 1
                            ElseIf Date.Compare(sd, dd) < 0 Then
                                Return -1
                            Else
                                Return 0
                            End If
                        Else
                            ' Non-string values are compared late-bound with the language's own
                            ' operators.
                            If First > Second Then
                                Return 1
                            ElseIf First < Second Then
                                Return -1
                            Else
                                Return 0
                            End If
                        End If

                    Case IField.DataTypes.BigNumber, IField.DataTypes.Number, IField.DataTypes.Whole
                        ' Late-bound numeric comparison; for example, 10 against 9.5 returns 1.
                        If First > Second Then
                            Return 1
                        ElseIf First < Second Then
                            Return -1
                        Else
                            Return 0
                        End If

                    Case Else
                        'CR doesn't support the conversion function to numeric so
                        'we must compare as text still
                        Dim valone As String = If(First Is Nothing, "", First.ToString)
                        Dim valtwo As String = If(Second Is Nothing, "", Second.ToString)
                        If valone > valtwo Then
                            Return 1
                        ElseIf valone < valtwo Then
                            Return -1
                        Else
                            Return 0
                        End If
                End Select

            Catch ex As Exception
                ' The failure is logged at Minimal level and not rethrown.
                Logging.WriteToLog("Unable to compare two value: " & First & ", " & Second & "Field Name: " & DisplayName & ". DataType = " & DataType & ".", Logging.DiagnosticLevel.Minimal, ex, False)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Passing Nothing restores the built-in comparison.
    ''' </summary>
    Public Sub SetCompareDelegate(ByVal CompareMethod As IField.dCompare) Implements IField.SetCompareDelegate
        _CompareMethod = CompareMethod
    End Sub

#Region " Property based "

    Public ReadOnly Property PropertyType() As System.Type Implements IField.PropertyType
        Get
            ' With a descriptor the type is the descriptor's own. Without one the mapping below
            ' needs a DataType set by SetDataType, because deriving it reads the descriptor;
            ' Number maps to Decimal, as BigNumber does.
            If FieldDescriptor IsNot Nothing Then
                Return FieldDescriptor.PropertyType
            Else
                Select Case DataType
                    Case IField.DataTypes.DateOnly, IField.DataTypes.DateTime, IField.DataTypes.TimeOnly
                        Return GetType(System.DateTime)

                    Case IField.DataTypes.Logic
                        Return GetType(System.Boolean)

                    Case IField.DataTypes.BigNumber
                        Return GetType(System.Decimal)

                    Case IField.DataTypes.Number
                        Return GetType(System.Decimal)

                    Case IField.DataTypes.Whole
                        Return GetType(System.Int32)

                    Case Else
                        Return GetType(System.String)
                End Select
            End If
        End Get
    End Property

#End Region

End Class
