''' <summary>
''' Holds a name, an optional image and a handler delegate for one action, all set only by the
''' constructors and exposed read-only. The nested event-args type pairs a name with a collection of
''' selected objects, and the nested delegate type takes a sender and those args.
''' </summary>
Public Class RightClickAction

#Region "Properties"

    Private _Name As String
    Private _handler As RightClickActionEventHandler
    Private _image As System.Drawing.Image
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Leaves _image as Nothing, so Image returns Nothing for actions built with this overload.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Handler As RightClickActionEventHandler)
        _Name = Name
        _handler = Handler
    End Sub

    Public Sub New(ByVal Name As String, ByVal image As System.Drawing.Image, ByVal Handler As RightClickActionEventHandler)
        _Name = Name
        _handler = Handler
        _image = image
    End Sub

#End Region

#Region "Accessors"

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Handler() As RightClickActionEventHandler
        Get
            Return _handler
        End Get
    End Property

    Public ReadOnly Property Image() As System.Drawing.Image
        Get
            Return _image
        End Get
    End Property


#End Region

#Region "Event Args"

    Public Class RightClickActionEventArgs
        Inherits EventArgs

        Private _Name As String
        ''' <summary>
        ''' Stored as passed with no null check, so SelectedObjects may return Nothing.
        ''' </summary>
        Private _SelectedObjects As System.Collections.ICollection

        Public Sub New(ByVal Name As String, ByVal SelectedObjects As System.Collections.ICollection)
            _Name = Name
            _SelectedObjects = SelectedObjects
        End Sub

        Public ReadOnly Property SelectedObjects() As System.Collections.ICollection
            Get
                Return _SelectedObjects
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Follows the usual .NET event pattern of a sender plus an EventArgs-derived argument.
    ''' </summary>
    Public Delegate Sub RightClickActionEventHandler(ByVal sender As Object, ByVal e As RightClickActionEventArgs)
#End Region
End Class
