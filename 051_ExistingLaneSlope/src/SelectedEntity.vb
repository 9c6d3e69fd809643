' Holds four values about a selected object: a message text, the database object itself, the name
' of its layer, and a flag marking it for removal. Each value is a plain read-write property.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class SelectedEntity
    Private _message As String
    Private _selectedObject As DBObject
    Private _entitysLayer As String
    Private _remove As Boolean

    ''' <summary>
    ''' Leaves every field at its default, which is Nothing for the three references and False for
    ''' Remove.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Message As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property

    Public Property SelectedObject As DBObject
        Get
            Return _selectedObject
        End Get
        Set(ByVal value As DBObject)
            _selectedObject = value
        End Set
    End Property

    Public Property EntitysLayer As String
        Get
            Return _entitysLayer
        End Get
        Set(ByVal value As String)
            _entitysLayer = value
        End Set
    End Property

    Public Property Remove As Boolean
        Get
            Return _remove
        End Get
        Set(ByVal value As Boolean)
            _remove = value
        End Set
    End Property
End Class
