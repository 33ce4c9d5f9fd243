''' <summary>
''' Plain data holder for one place an ingredient can be found: an ingredient id, a store id and
''' name, and an optional section id and name, where a section id of 0 with no section name stands
''' for a location without a section, as read and written by the location methods of Ingredient.
''' </summary>
Public Class IngredientLocation
    Private _ingredientid As Integer
    Private _storesectionid As Integer
    Private _storeid As Integer
    Private _storename As String
    Private _sectionname As String

    Public Property ingredientid() As Integer
        Get
            Return _ingredientid
        End Get
        Set(ByVal Value As Integer)
            _ingredientid = Value
        End Set
    End Property
    Public Property storesectionid() As Integer
        Get
            Return _storesectionid
        End Get
        Set(ByVal Value As Integer)
            _storesectionid = Value
        End Set
    End Property
    Public Property storeid() As Integer
        Get
            Return _storeid
        End Get
        Set(ByVal Value As Integer)
            _storeid = Value
        End Set
    End Property
    Public Property storename() As String
        Get
            Return _storename
        End Get
        Set(ByVal Value As String)
            _storename = Value
        End Set
    End Property
    Public Property sectionname() As String
        Get
            Return _sectionname
        End Get
        Set(ByVal Value As String)
            _sectionname = Value
        End Set
    End Property
End Class
