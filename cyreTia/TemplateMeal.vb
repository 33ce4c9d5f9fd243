''' <summary>
''' TemplateMeal is one entry in a flattened menu template, holding a type code, an item id and a
''' display name; CompareMenuMeal supplies an IComparer over such entries.
''' </summary>
Public Class TemplateMeal


    ''' <summary>
    ''' Holds an mwTemplates.templatetype value: 0 day, 1 meal, 2 recipe, 3 category. itemid is then
    ''' a day number, meal type id, recipe id or category id.
    ''' </summary>
    Private _templatetype As Integer
    Public Property templatetype As Integer
        Get
            Return _templatetype
        End Get
        Set(value As Integer)
            _templatetype = value
        End Set
    End Property

    Private _itemid As Integer
    Public Property itemid As Integer
        Get
            Return _itemid
        End Get
        Set(value As Integer)
            _itemid = value
        End Set
    End Property

    Private _itemname As String
    Public Property itemname As String
        Get
            Return _itemname
        End Get
        Set(value As String)
            _itemname = value
        End Set
    End Property

End Class

Public Class CompareMenuMeal
    Implements IComparer(Of TemplateMeal)
    Public Function Compare(mm1 As TemplateMeal, mm2 As TemplateMeal) As Integer _
        Implements IComparer(Of TemplateMeal).Compare

        If mm1 Is Nothing Then Return 1
        Dim day1 As String = 1
        Dim day2 As String = 2
        Return String.Compare(day1, day2)
    End Function
End Class
