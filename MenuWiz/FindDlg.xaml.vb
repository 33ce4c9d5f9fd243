' Window for finding recipes that contain up to three chosen ingredients. Each picker's change
' handler stores the picked id in its own slot. The find button packs the positive ids into sqlids
' and asks a RecipeByIngredient reader for matching recipes. The result list is bound to
' recipeslb, and clicking an entry there opens that recipe. The "and" button reveals the second
' picker row, then the third. The window position is restored from settings when the window is
' built and saved when it closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class FindDlg
    Private ingr As New cyreTia.Ingredient
    ''' <summary>
    ''' There is one slot per picker (indices 0 to 2); a slot is 0 until picked and -1 when the pick
    ''' was invalid.
    ''' </summary>
    Private ingredientids(3) As Integer
    ''' <summary>
    ''' These are the packed ids for the query; only the first count entries belong to the current
    ''' search.
    ''' </summary>
    Private sqlids(3) As Integer
    Private rbi As New cyreTia.RecipeByIngredient

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Left = My.Settings.fnposx
        Top = My.Settings.fnposy
        ' The window shows itself modelessly, so creating it is enough to open it.
        Show()

    End Sub

    Public Sub FindIngredient1(Sender As Object, e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.IngredientRD))
        Dim ird As cyreTia.DbCommon.IngredientRD = e.NewValue
        ingr = ird.ingr
        ' An invalid id is still stored, but the find step drops it because it keeps only ids
        ' above 0.
        If ingr.ingredientid = -1 Then
            fmsg.Text = "Invalid Ingredient"
            Beep()
        End If
        ingredientids(0) = ingr.ingredientid
    End Sub

    Public Sub FindIngredient2(Sender As Object, e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.IngredientRD))
        Dim ird As cyreTia.DbCommon.IngredientRD = e.NewValue
        ingr = ird.ingr
        If ingr.ingredientid = -1 Then
            fmsg.Text = "Invalid Ingredient"
            Beep()
        End If
        ingredientids(1) = ingr.ingredientid
    End Sub

    Public Sub FindIngredient3(Sender As Object, e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.IngredientRD))
        Dim ird As cyreTia.DbCommon.IngredientRD = e.NewValue
        ingr = ird.ingr
        If ingr.ingredientid = -1 Then
            fmsg.Text = "Invalid Ingredient"
            Beep()
        End If
        ingredientids(2) = ingr.ingredientid
    End Sub

    Private Sub recipebuttons_Click(sender As Object, e As RoutedEventArgs) Handles findrecipes1.Click, and1.Click
        Dim btn As String = CType(sender, Button).Name
        Dim i, count As Integer

        Select Case btn
            Case "findrecipes1"
                count = 0
                ' For example, slots 0, 12 and -1 give sqlids(0) = 12 and count = 1.
                For i = 0 To 2
                    If ingredientids(i) > 0 Then
                        sqlids(count) = ingredientids(i)
                        count += 1
                    End If
                Next
                If count = 0 Then
                    fmsg.Text = "Please select an ingredient"
                    Beep()
                    Exit Sub
                End If
                ' On failure the DbCommon error message is shown, and the list keeps its previous
                ' contents.
                If Not rbi.ReadRecipes(CStr(count), sqlids) Then
                    fmsg.Text = cyreTia.DbCommon.dberrormsg
                    Beep()
                    Exit Sub
                End If
                If rbi.recipelist.Count > 0 Then
                    recipeslb.Visibility = Visibility.Visible
                    recipeslb.ItemsSource = rbi.recipelist
                Else
                    recipeslb.Visibility = Visibility.Collapsed
                    recipeslb.ItemsSource = Nothing
                End If

            Case "and1"
                ' The first click reveals row 2; the second click reveals row 3 and hides this
                ' button.
                If sp2.Visibility = Visibility.Visible Then
                    lbl3.Visibility = Visibility.Visible
                    sp3.Visibility = Visibility.Visible
                    and1.Visibility = Visibility.Collapsed
                    ipick3.SetFocus()
                Else
                    lbl2.Visibility = Visibility.Visible
                    sp2.Visibility = Visibility.Visible
                    ipick2.SetFocus()
                End If
        End Select
    End Sub

    Private Sub recipeslb_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles recipeslb.MouseUp
        Dim rec As cyreTia.RecipeByIngredient = CType(recipeslb.SelectedItem, cyreTia.RecipeByIngredient)
        ' SelectedItem is Nothing when the click lands off any item.
        If rec IsNot Nothing Then
            GlobalCode.DisplayRecipe(rec.recipeid)
        End If
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.fnposx = CInt(Left)
        My.Settings.fnposy = CInt(Top)
        My.Settings.Save()

    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        cyreTia.DbCommon.ShowHelp("findrecipe")
    End Sub

End Class
