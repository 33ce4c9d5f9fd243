' Builds a list of recipe list records by adding each record of the given list, keeping the same
' order.
Imports cyreTia

Public Class RecipeListSource(Of GenericList)
#Disable Warning BC40000
    Inherits List(Of IMenuWizRecipeListRecord)
#Enable Warning BC40000


#Disable Warning BC40000
    Public Sub New(slist As List(Of IMenuWizRecipeListRecord))
#Enable Warning BC40000
        For Each rec In slist
            Me.Add(rec)
        Next
    End Sub


End Class
