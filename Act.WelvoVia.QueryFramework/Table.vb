' Holds the metadata for one entity: its display name, description, provider view name, primary
' key, fields and associations. GetField looks a field up by name within the Fields list, which
' other code fills by adding to that list directly.
Imports System.Xml.Serialization

Public Class Table

#Region "Declarations"

    Private _DisplayName As String
    Private _Description As String
    Private _ProviderViewName As String
    Private _PrimaryKey As String

    Private _Fields As List(Of Field)
    Private _Associations As List(Of Association) = New List(Of Association)

#End Region

#Region "Properties"

    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Public Property ProviderViewName() As String
        Get
            Return _ProviderViewName
        End Get
        Set(ByVal value As String)
            _ProviderViewName = value
        End Set
    End Property

    Public Property PrimaryKey() As String
        Get
            Return _PrimaryKey
        End Get
        Set(ByVal value As String)
            _PrimaryKey = value
        End Set
    End Property

    ''' <summary>
    ''' Compares case-insensitively against both DisplayName and FunctionColumn, and the first match
    ''' wins. A "KeyID" match is returned only when its ViewName equals this table's
    ''' ProviderViewName; otherwise the scan moves on to later fields. The function returns Nothing
    ''' when nothing qualifies.
    ''' </summary>
    Public Function GetField(ByVal DisplayName As String) As Field
        For Each f As Field In Fields
            If (f.DisplayName.ToUpper = DisplayName.ToUpper OrElse f.FunctionColumn.ToUpper = DisplayName.ToUpper) Then
                If f.ActDataType = "KeyID" AndAlso f.ViewName.ToUpper = Me.ProviderViewName.ToUpper Then
                    Return f
                ElseIf f.ActDataType <> "KeyID" Then
                    Return f
                End If
            End If
        Next
        Return Nothing
    End Function

    <XmlIgnore()> _
    Public Property Associations() As List(Of Association)
        Get
            Return _Associations
        End Get
        Set(ByVal value As List(Of Association))
            _Associations = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps Fields, like Associations, out of XML serialization, and the property is
    ''' read-only, so it is filled only by adding to the returned list.
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property Fields() As List(Of Field)
        Get
            ' Creating the list on first access means Fields never returns Nothing, so callers can
            ' add to it without a null check.
            If _Fields Is Nothing Then _Fields = New List(Of Field)
            Return _Fields
        End Get
    End Property

#End Region

End Class
