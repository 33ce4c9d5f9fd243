' A window that moves recipes from one ingredient to another. Picking the from-ingredient stores
' its id in sqlids(0) and empties the grid. Reading recipes then fills rbi.recipelist for that id
' and ticks every row. Replace rewrites the ingredient of each ticked recipe to the to-ingredient.
' If the delete box is checked, it also repoints shopping list items and import translations,
' deletes the from-ingredient's locations and record, and removes it from the shared
' Ingredient.ingredientlist. One click handler dispatches the buttons by control name.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports cyreTia.DbCommon
Imports cyreTia


'''<summary>
'''Replace Ingredient handling
'''</summary>
Partial Public Class RepIng

    Private irdfrom As IngredientRD
    Private irdto As IngredientRD
    ''' <summary>
    ''' Only element 0 is set here, to the from-ingredient id or -1, and the whole array is passed
    ''' to ReadRecipes.
    ''' </summary>
    Private sqlids(3) As Integer

    ''' <summary>
    ''' Holds the list bound to the grid and performs the database updates; loops below declare a
    ''' local rbi that shadows this field, so Me.rbi is needed to reach it.
    ''' </summary>
    Private rbi As New RecipeByIngredient
    ''' <summary>
    ''' The value the next toggle assigns to every row: True means the next click ticks all.
    ''' </summary>
    Private currtick As Boolean = True  'use to toggle tick all/untick all

    Public Sub New()
        InitializeComponent()

        MyBase.Left = My.Settings.repingposx
        MyBase.Top = My.Settings.repingposy

        repingmsg.Text = ""
        MyBase.Owner = GlobalData.mw

    End Sub

    Private Sub ToggleSelectAll()
        For Each rbi As RecipeByIngredient In Me.rbi.recipelist
            rbi.isselected = Me.currtick
        Next

        ' The delete-after option is shown only while all rows are ticked, and is hidden and
        ' unchecked otherwise.
        If currtick Then
            checktoggle.Content = "Untick All"
            Me.currtick = False

            deleteafterlb.Visibility = System.Windows.Visibility.Visible
            deleteaftercb.Visibility = System.Windows.Visibility.Visible
        Else
            checktoggle.Content = "Tick All"
            Me.currtick = True

            deleteafterlb.Visibility = System.Windows.Visibility.Collapsed
            deleteaftercb.Visibility = System.Windows.Visibility.Collapsed
            deleteaftercb.IsChecked = False

        End If

        ' Clearing ItemsSource first forces the grid to rebind, since assigning the same list
        ' again would not refresh the changed isselected values.
        recipeitemgrid.ItemsSource = Nothing
        recipeitemgrid.ItemsSource = rbi.recipelist
    End Sub

    Private Function PopulateRecipeList() As Boolean

        ' -1 means no usable from-ingredient is picked, so the function returns its default False.
        If sqlids(0) = -1 Then
            Exit Function
        End If

        If Not rbi.ReadRecipes(1, sqlids) Then
            repingmsg.Text = dberrormsg
            Beep()
            Exit Function
        End If

        ' Forcing currtick to True before toggling ticks every row and leaves currtick False, so
        ' the next button click unticks.
        Me.currtick = True
        ToggleSelectAll()
        checktoggle.Content = "Untick All"

        recipeitemgrid.ItemsSource = Nothing
        recipeitemgrid.ItemsSource = rbi.recipelist

        deleteafterlb.Visibility = System.Windows.Visibility.Visible
        deleteaftercb.Visibility = System.Windows.Visibility.Visible

        Return True

    End Function

    Private Sub RepIClear()

        ingredientfrom.Clear()
        ingredientto.Clear()

        rbi.recipelist = New List(Of RecipeByIngredient)

        recipeitemgrid.ItemsSource = Nothing
        recipeitemgrid.ItemsSource = rbi.recipelist

    End Sub

    Private Sub ReplaceIngredient()

        If irdfrom.ingr Is Nothing OrElse irdto.ingr Is Nothing OrElse irdfrom.ingr.ingredientid = -1 OrElse irdto.ingr.ingredientid = -1 Then
            repingmsg.Text = "You have to select both the from and to ingredient.  No changes made"
            Beep()
            Exit Sub
        End If

        ' Stops at the first failed update, and recipes updated before it stay changed.
        For Each rbi As RecipeByIngredient In Me.rbi.recipelist
            If rbi.isselected Then
                If Not Me.rbi.UpdateRecipeIngredient(irdto.ingr.ingredientid, rbi.recipeid, irdfrom.ingr.ingredientid) Then
                    repingmsg.Text = "Error updating recipe ingredient " + DbCommon.dberrormsg
                    Beep()
                    Exit Sub
                End If
            End If
        Next

        'NOw delete the from ingredient from shoppingitems, translations, ingredlocation and ingredients
        If deleteaftercb.IsChecked = True Then

            ' References to the from-ingredient are repointed before its row is deleted.
            Me.rbi.UpdateShoppingListItem(irdto.ingr.ingredientid, irdfrom.ingr.ingredientid)

            Me.rbi.UpdateImportTranslationId(irdto.ingr.ingredientid, irdfrom.ingr.ingredientid)

            irdfrom.ingr.DeleteIngredientLocations()

            If Not irdfrom.ingr.DeleteIngredientOnly Then
                repingmsg.Text = "Error deleting ingredient  " + DbCommon.dberrormsg
                Beep()
                Exit Sub
            End If


            ' An index is tracked by hand for RemoveAt, and the loop exits right after removing,
            ' before the enumerator would move over the changed list.
            Dim i As Integer = 0
            For Each oi In Ingredient.ingredientlist
                If oi.ingredientid = irdfrom.ingr.ingredientid Then
                    Ingredient.ingredientlist.RemoveAt(i)
                    Exit For
                End If
                i += 1

            Next
        End If

        repingmsg.Text = "Ingredient changes successful."
        ' Empties both pickers and the grid so the finished replacement cannot be run again on the
        ' same rows.
        RepIClear()

    End Sub

    Private Sub buttons_Click(sender As Object, e As RoutedEventArgs) Handles readrecipes.Click, repingcancel.Click, repingclear.Click, repingreplace.Click, checktoggle.Click

        repingmsg.Text = ""

        ' Dispatch depends on each button's Name matching a Case string below, so renaming a
        ' button in XAML needs a matching change here.
        Dim buttonname As String = CType(sender, Button).Name

        Select Case buttonname


            Case "readrecipes"
                PopulateRecipeList()

            Case "repingcancel"
                Me.Close()

            Case "repingclear"
                RepIClear()

            Case "repingreplace"
                ReplaceIngredient()

            Case "checktoggle"
                ToggleSelectAll()

        End Select

    End Sub

    Private Sub FromIngredientPicked(ByVal sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.IngredientRD))

        ' A new from-ingredient empties the grid so that recipes read for an earlier one cannot be
        ' replaced.
        irdfrom = e.NewValue

        rbi.recipelist = New List(Of RecipeByIngredient)

        recipeitemgrid.ItemsSource = Nothing
        recipeitemgrid.ItemsSource = rbi.recipelist
        sqlids(0) = -1

        If irdfrom.ingr.ingredientid <> -1 Then
            sqlids(0) = irdfrom.ingr.ingredientid
        End If

    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click

        DbCommon.ShowHelp("replaceingredient")

    End Sub

    Private Sub selcheckbox_Checked(sender As Object, e As RoutedEventArgs)

        ' With an empty list the loop never exits early, so the delete option is shown.
        For Each rbi As RecipeByIngredient In Me.rbi.recipelist
            If Not rbi.isselected Then
                Exit Sub
            End If
        Next

        deleteafterlb.Visibility = System.Windows.Visibility.Visible
        deleteaftercb.Visibility = System.Windows.Visibility.Visible

    End Sub

    Private Sub selcheckbox_UnChecked(sender As Object, e As RoutedEventArgs)

        ' Unticking any row withdraws the delete option and clears its tick.
        deleteafterlb.Visibility = System.Windows.Visibility.Collapsed
        deleteaftercb.Visibility = System.Windows.Visibility.Collapsed
        deleteaftercb.IsChecked = False

    End Sub

    Private Sub ToIngredientPicked(ByVal sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.IngredientRD))

        irdto = e.NewValue

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' These are the positions read back in the constructor the next time the window opens.
        My.Settings.repingposx = MyBase.Left
        My.Settings.repingposy = MyBase.Top

        My.Settings.Save()

    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ingredientfrom.SetFocus()
    End Sub

End Class
