''' <summary>
''' One row of the recipe list window: a recipe with how often and when it was last used, the
''' people it serves and its preparation plus cooking time. BulkRecipe implements it.
''' </summary>
Public Interface IMenuWizRecipeListRecord
    Property recipename As String
    Property frequency As Integer
    Property lastused As DateTime
    Property numberofpeople As Integer
    Property prepcooktime As Single
End Interface
