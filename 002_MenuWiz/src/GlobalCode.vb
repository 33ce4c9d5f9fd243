Module GlobalCode
    ''' <summary>
    ''' Opens a window that shows the recipe recipeid; -1 shows the current item, the recipe last
    ''' picked in the ribbon. Each window stays in displayedrecipes until it is closed.
    ''' </summary>
    Public Sub DisplayRecipe(ByVal recipeid As Integer)
        If recipeid = -1 Then recipeid = CInt(currentitemid)
        dr = New DispRecipe(recipeid)
        displayedrecipes.Add(dr)
        dr.Show()
    End Sub
End Module
