''' <summary>
''' Data holder for a selectable document class with a code and description, each exposed as a
''' read-write property over its own private field with no validation.
''' </summary>
Public Class DocumentClass
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            _Selected = value
        End Set
    End Property
    Private _Selected As Boolean
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property
    Private _Code As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property
    Private _Description As String
End Class
