' A WPF tool window for maintaining import translations, which map a name from an import source
' (coded "BO", "BR" or "WW") to a MenuWiz ingredient or measurement unit. The source combo drives
' ChangeTranslates, which reloads it.translatelist and rebinds translist. Selecting a row keeps
' the list's object in it2 and edits a clone in it1, which the pickers fill with ids and names.
' The update button then updates the row (transid > 0) or inserts it, and replaces or appends the
' list entry, while delete removes the entry at currtrans from the table and the list. Window
' position is saved to settings on closing and restored in New.
Imports system.data.sqlclient
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports cyreTia
Imports cyreTia.ImportTrans
Imports cyreTia.DbCommon

Partial Public Class MtnTrans

    ''' <summary>
    ''' Index of the selected entry in it.translatelist, or -1 when none; update and delete use it
    ''' to replace or remove the list entry, so it must match the list bound to translist.
    ''' </summary>
    Private currtrans As Integer


    ''' <summary>
    ''' it1 is the working copy that pickers and buttons change; it2 is the selected row's object in
    ''' the list, replaced only after a successful update.
    ''' </summary>
    Private it1 As New cyreTia.ImportTrans.ImportTranslations
    Private it2 As New cyreTia.ImportTrans.ImportTranslations

    ''' <summary>
    ''' Owns translatelist, the in-memory list bound to translist, and the database calls.
    ''' </summary>
    Private it As New cyreTia.ImportTrans

    ''' <summary>
    ''' Source code stamped onto new rows at insert time.
    ''' </summary>
    Private inetsrc As String = ""

    ''' <summary>
    ''' Only enables; a blank it1 has both ids 0 and leaves the button unchanged, and
    ''' DeactivateDelete does the disabling.
    ''' </summary>
    Private Sub ActivateDelete()
        If it1.ingredientid <> 0 Or it1.measurementunitid <> 0 Then
            transdelete.IsEnabled = True
        End If

        Return
    End Sub

    Private Function ChangeTranslates() As Boolean

        ' Any other index, such as -1, keeps the previous inetsrc, so the previous source is
        ' reloaded.
        Select Case srcname.SelectedIndex
            Case 0
                inetsrc = "BO"
            Case 1
                inetsrc = "BR"
            Case 2
                inetsrc = "WW"
        End Select

        ' On failure the message is shown but the list is still rebound with whatever
        ' translatelist holds.
        If it.GetImportTranslations(inetsrc, it.translatelist) = False Then
            trmsg.Text = "Cannot read translation table"
        End If

        DeactivateDelete()

        ' Assigning the same list object again would not refresh the ListBox, so ItemsSource is
        ' cleared first.
        translist.ItemsSource = Nothing
        translist.ItemsSource = it.translatelist

        ' A fresh working row for this source discards any unsaved edit.
        it1 = New cyreTia.ImportTrans.ImportTranslations
        it1.source = inetsrc


        Return True
    End Function

    Private Sub DeactivateDelete()
        ' After TranslateClear replaces it1, both ids are 0, so this always disables.
        If it1.ingredientid = 0 And it1.measurementunitid = 0 Then
            transdelete.IsEnabled = False
        End If
        Return
    End Sub

    Private Sub TranslateClear()
        ' Setting -1 fires srctype_SelectionChanged, which shows the unit panel; the Collapsed
        ' lines below hide both panels again.
        srctype.SelectedIndex = -1
        it1 = New cyreTia.ImportTrans.ImportTranslations

        ingredientname.Clear()
        measurementunitname.Clear()

        importname.Text = ""
        DeactivateDelete()
        ingsp.Visibility = System.Windows.Visibility.Collapsed
        musp.Visibility = System.Windows.Visibility.Collapsed

        Return
    End Sub

    Private Sub TranslateDelete()

        ' -1 means no row is selected, so there is nothing to delete.
        If currtrans = -1 Then
            Return
        End If

        If MsgBox("Delete " & it1.importname & "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            trmsg.Text = "Delete cancelled"
            Return
        End If

        ' Deletes by the list entry's transid, not it1's.
        If it.DeleteImportTranslation(it.translatelist(currtrans).transid) = False Then
            trmsg.Text = "Error deleteing import transaction " & dberrormsg
            Beep()
            Return
        End If
        ' The entry is removed only after the table delete succeeds, keeping list and table
        ' aligned.
        it.translatelist.RemoveAt(currtrans)
        trmsg.Text = "Import translation deleted."

        translist.ItemsSource = Nothing
        translist.ItemsSource = it.translatelist

        TranslateClear()
        DeactivateDelete()
        Return
    End Sub

    Private Function TranslateUpdate() As Boolean
        trmsg.Text = ""
        Dim cbi As ComboBoxItem
        Dim row As Integer

        ' transid > 0 means the row came from the list and is edited; a new row has transid 0.
        If it1.transid > 0 Then
            cbi = srctype.SelectedItem
            ' The kind is read from the combo, so an existing row can be switched between
            ' ingredient and unit.
            it1.mwfield = cbi.Content
            ' A row switched to the other kind needs an entry of that kind picked.
            If (it1.ingredientid = 0 And it1.mwfield = "Ingredient") Or (it1.measurementunitid = 0 And it1.mwfield = "Measurement Unit") Then
                trmsg.Text = "Invalid " & LCase(it1.mwfield) & ". It must exist in MenuWiz. Nothing saved."
                Beep()
                Return False
            End If
            it1.importname = importname.Text
            ' Returns the number of affected rows; anything but exactly 1 counts as failure.
            row = it.UpdateImportTranslation(it1)
            If row <> 1 Then
                'something went wrong on the update
                trmsg.Text = "Error updating import translation " & dberrormsg
                Beep()
                Return False
            End If

            trmsg.Text = it1.mwfield & " translation updated successfully"

            'save edit row for later compare
            it2 = it1.Clone

            ' The list gets a clone rather than it1 itself, so later edits to it1 do not touch the
            ' list entry.
            it.translatelist.RemoveAt(currtrans)
            it.translatelist.Insert(currtrans, it2)

        Else

            cbi = srctype.SelectedItem
            If cbi Is Nothing Then
                trmsg.Text = "Choose Ingredient or Measurement Unit. Nothing saved."
                Beep()
                Return False
            End If
            it1.source = inetsrc
            it1.mwfield = cbi.Content
            it1.importname = importname.Text

            ' For example, "Ingredient" chosen but no ingredient picked leaves ingredientid 0 and
            ' nothing is inserted.
            If it1.ingredientid = 0 And it1.mwfield = "Ingredient" Then
                trmsg.Text = "Invalid ingredient. It must exist in MenuWiz. Nothing saved."
                Beep()
                Return False
            End If

            If it1.measurementunitid = 0 And it1.mwfield = "Measurement Unit" Then
                trmsg.Text = "Invalid measurent unit. It must exist in MenuWiz. Nothing saved."
                Beep()
                Return False
            End If

            'insert the row
            row = it.InsertImportTranslation(it1)
            If row = 0 Then
                trmsg.Text = "Error adding import translation " & dberrormsg
                Beep()
                Return False
            End If
            ' The new id comes from a separate lookup; -1 means it was not found and the row is
            ' not added to the list.
            it1.transid = it.GetImportTranslationId(it1)
            If it1.transid = -1 Then
                Beep()
                trmsg.Text = "Error adding import translation. Not inserted. "
                Return False
            End If

            ' it1 itself is appended; TranslateClear then gives it1 a new object, so the list
            ' entry is not edited further.
            it.translatelist.Add(it1)

            trmsg.Text = it1.mwfield & " translation added successfully."

            currtrans = it.translatelist.Count - 1

            ' Setting SelectedIndex fires translist_SelectionChanged, which loads the new row into
            ' the form before the clear below.
            translist.SelectedIndex = currtrans
        End If


        TranslateClear()

        DeactivateDelete()

        translist.ItemsSource = Nothing
        translist.ItemsSource = it.translatelist

        Return True
    End Function

    Private Sub Buttons_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles transupdate.Click, transdelete.Click, transcancel.Click, transclear.Click

        trmsg.Text = ""

        ' Dispatch is by the button's Name, so the XAML names must match these strings.
        Dim bname As String = CType(sender, Button).Name

        Select Case bname
            Case "transupdate"
                TranslateUpdate()
            Case "transdelete"
                TranslateDelete()
            Case "transcancel"
                Close()
            Case "transclear"
                ' Clearing the selection fires translist_SelectionChanged, which clears the form
                ' and sets currtrans to -1.
                translist.SelectedItem = Nothing
                TranslateClear()
        End Select
    End Sub

    Private Sub help_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles help.Click
        ShowHelp("translate")
    End Sub

    Private Sub ingredientname_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ingredientname.GotFocus
        Return
    End Sub

    Private Sub mupick_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles measurementunitname.GotFocus
        Return
    End Sub
    ''' <summary>
    ''' Both closing the drop-down and leaving the combo reload, so an unsaved edit in it1 is
    ''' discarded each time.
    ''' </summary>
    Private Sub srcname_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles srcname.DropDownClosed
        ChangeTranslates()
        translist.Focus()
        trmsg.Text = ""

        Return
    End Sub

    Private Sub srcname_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles srcname.LostFocus

        ChangeTranslates()

        Return
    End Sub

    Private Sub srctype_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles srctype.SelectionChanged

        ' Index 0 is Ingredient; any other index, including -1, shows the measurement unit panel.
        If srctype.SelectedIndex = 0 Then
            ingsp.Visibility = System.Windows.Visibility.Visible
            musp.Visibility = System.Windows.Visibility.Collapsed
        Else
            musp.Visibility = System.Windows.Visibility.Visible
            ingsp.Visibility = System.Windows.Visibility.Collapsed
        End If

        importname.Focus()

        Return
    End Sub

    Private Sub TransIngredientPicked(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD))
        Dim ing As DbCommon.IngredientRD = e.NewValue

        trmsg.Text = ""
        ' An id of -1 marks an invalid pick, and it1 is left unchanged.
        If ing.ingr.ingredientid <> -1 Then
            it1.ingredientid = ing.ingr.ingredientid
            ' The ingredient pick marks plural with -1, while TransMUPicked tests for 1.
            If ing.plural = -1 Then
                it1.ingredientpluralind = 1
                it1.ingredientname = ing.ingr.plural
            Else
                it1.ingredientpluralind = 0
                it1.ingredientname = ing.ingr.ingredientname
            End If

        Else
            trmsg.Text = "Invalid Ingredient"
        End If

        Return
    End Sub

    Public Sub TransMUPicked(ByVal Sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of DbCommon.MuRD))
        Dim mu As DbCommon.MuRD = e.NewValue
        trmsg.Text = ""
        If mu.mur.measurementunitid <> -1 Then
            it1.measurementunitid = mu.mur.measurementunitid
            If mu.plural = 1 Then
                it1.measurementunitpluralind = 1
                it1.measurementunitname = mu.mur.measurementunitplural
            Else
                it1.measurementunitpluralind = 0
                it1.measurementunitname = mu.mur.measurementunitname

            End If
        Else
            trmsg.Text = "Invalid Measurement Unit"
        End If

        Return
    End Sub
    Private Sub translist_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles translist.SelectionChanged

        TranslateClear()

        ' SelectedIndex is -1 when the selection was cleared, and the form is then left blank.
        currtrans = sender.SelectedIndex
        If currtrans = -1 Then
            Return
        End If

        ' it1 is a clone, so edits reach the list only through TranslateUpdate.
        it2 = it.translatelist.Item(currtrans)

        'it1 to track current changes not made to it2 until update sub
        it1 = it2.Clone

        If it1 IsNot Nothing Then

            ' Any mwfield other than "Ingredient" is shown as a measurement unit.
            If it1.mwfield = "Ingredient" Then
                srctype.SelectedIndex = 0
            Else
                srctype.SelectedIndex = 1
            End If

            ActivateDelete()

            ' DataContext is cleared first so that binding to the new it1 refreshes the fields.
            edittrans.DataContext = Nothing
            edittrans.DataContext = it1

            Return
        End If

        Return

    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        ' Saved here and restored in New, so the window reopens where it was closed.
        My.Settings.transposx = Me.Left
        My.Settings.transposy = Me.Top
        My.Settings.Save()

    End Sub

    Public Sub New()

        InitializeComponent()

        Left = My.Settings.transposx
        Top = My.Settings.transposy

        trmsg.Text = ""

        Owner = mw
        ShowInTaskbar = False
        WindowStyle = System.Windows.WindowStyle.ToolWindow

        srcname.Focus()
        ' Index 2 selects "WW", matching the load below.
        srcname.SelectedIndex = 2

        ' ChangeTranslates reads the "WW" table again from srcname's index 2, so the table is read
        ' twice at startup.
        If it.GetImportTranslations("WW", it.translatelist) = False Then
            trmsg.Text = "Cannot read translation table"
        End If

        ChangeTranslates()
        translist.Focus()

        it1.source = "WW"

    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        translist.Focus()

    End Sub

    Private Sub importname_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles importname.LostFocus
        ' Moves input from the import name on to the ingredient picker.
        ingredientname.SetFocus()
    End Sub


End Class
