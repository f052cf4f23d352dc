''' <summary>
''' Name/value pair stored by CustCollection. AddItem sets Index to the item's list position when it
''' is appended or replaces an item. The defaults are an empty name, a Nothing value and 0.
''' </summary>
Public Class CustomItem

    Private _Name As String = String.Empty
    Private _Value As Object = Nothing
    Private _Index As Integer = 0

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal Item As Object)
            _Value = Item
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal Value As Integer)
            _Index = Value
        End Set
    End Property

End Class
