Imports System
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Linq
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports cyreTia

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''  This file contains code functions for the Categories Maintenance dialog box  
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

Public Class MtnCategories
    Inherits Window

    Public categoryindex As Integer = -1
    Public categoryrec As New cyreTia.Recipes.Categories
    Dim opencats As New List(Of String)    '' open categories
    Dim oldparentcatname As String
    Dim isnew As Boolean = True
    Dim datahaschanged As Boolean = False

#Region "Category Button Controls"


    Private Function AddNewCategory() As Integer
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Add a category to the category list
        ''' </summary>
        '''	<remarks>
        '''		To add a category:
        '''         Insert the new category in the table
        '''         Clear the dialog for the next entry
        ''' </remarks>
        '''	<returns>  Integer    '   -1 on error</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim Ndx As Integer = -1
        Dim NdxNew As Integer
        Dim rowcount As Integer ' Integer

        rowcount = InsertNewCategory()

        If rowcount = -1 Then   'error
            Beep()
            Me.camsg.Text = "Category not added."
            Return Ndx        ''   error
        End If

        If Not RefreshCategoriesList() Then
            Beep()
            Me.camsg.Text = "Category not added."
            Return Ndx 'error
        End If

        ''   clear dialog for the next entry
        ClearDialog()
        ' ClearDialog empties camsg, so the result message must be set after it.
        Me.camsg.Text = "Category added successfully."
        Return NdxNew        ''   success

    End Function

    Private Function ChangeCategory() As Integer
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Update a category in the category list
        ''' </summary>
        '''	<remarks>
        '''		To update a category:
        '''     Update the table with the new values
        '''     Clear the dialog for the next entry
        ''' </remarks>
        '''	<returns>  Integer    '   -1 on error</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim NdxExisting As Integer = -1
        Dim NdxNew As Integer
        Dim rowcount As Integer  'Integer

        ''  Save current ndx
        NdxNew = Recipes.categorieslist.Count

        rowcount = UpdateExistingCategory()
        If rowcount < 1 Then    'error
            Me.camsg.Text += " Category not updated."
            Return NdxExisting        ''   error
        End If

        If Not RefreshCategoriesList() Then
            Beep()
            Return NdxExisting 'error
        End If

        ''   clear dialog
        ClearDialog()
        Me.camsg.Text = "Category updated successfully."
        Return NdxNew    ''  success
    End Function

    Private Sub CategoryButtons_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles casave.Click,
    cadelete.Click, caclear.Click, cacancel.Click

        ' Dispatch is by the button's Name, so renaming a button in the XAML needs the matching
        ' Case changed.
        Dim btnname As String = CType(sender, Button).Name

        Select Case btnname
            Case "casave"
                SaveCategory()
            Case "cadelete"
                If DeleteCategory() Then
                    ' Menu items are removed only after the database delete has succeeded. The
                    ' parent name used is the one captured when the tree item was selected.
                    GlobalCode.DeleteMenuItem(Me.oldparentcatname, categoryrec.categoriesid)
                End If
            Case "caclear"
                ' The user is offered a save before the fields are wiped. A failed save keeps them.
                If Not CheckDataHasChanged() Then Exit Sub
                ClearDialog()
                RefreshCategoriesList()
            Case "cacancel"
                ' The save is offered before the tree is filled again, since that shows the stored
                ' name again in place of the typed one. Window_Closing then does not ask again.
                If Not CheckDataHasChanged() Then Exit Sub
                RefreshCategoriesList()
                Me.Close()
        End Select

    End Sub


    Private Function DeleteCategory() As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Delete a category from the Category table
        ''' </summary>
        '''	<remarks>
        '''     Delete and clear the dialog for the next entry
        ''' </remarks>
        '''	<returns>    True / False</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim cnt As Integer
        Dim template As mwTemplates

        ''  Is category a parent?
        cnt = 0
        ' The checks run from cheapest to dearest: child categories and recipes are counted from
        ' in-memory lists before the template count is read from the database. Any count above
        ' zero blocks the delete.
        For Each catrec In Recipes.categorieslist
            If categoryrec.categoriesid = catrec.parent Then
                cnt += 1
            End If
        Next

        If (cnt > 0) Then
            Me.camsg.Text = "Category is the parent of " + cnt.ToString + " categories.  Cannot be deleted."
            Beep()
            Return False
        End If

        ''  any recipes with this category?
        cnt = 0
        For Each recipe In RecipeNames.recipenamelist
            If recipe.categoriesid = categoryrec.categoriesid Then
                cnt += 1
            End If
        Next

        If (cnt > 0) Then
            Me.camsg.Text = cnt.ToString + " recipes with this category. Cannot be deleted."
            Beep()
            Return False
        End If

        ''  Is category used in any menu templates?
        template = New mwTemplates
        cnt = template.ReadTemplateCategoryCount(categoryrec.categoriesid)

        ' -1 signals a read failure, and DbCommon.dberrormsg carries the detail. It must be tested
        ' before the count > 0 test.
        If (cnt = -1) Then  'error
            Me.camsg.Text = "Error reading recipe count in menu templates. " + DbCommon.dberrormsg
            Beep()
            Return False
        End If

        If (cnt > 0) Then
            Me.camsg.Text = "Recipe is used in " + cnt.ToString + " menu template(s).  Cannot be deleted."
            Beep()
            Return False
        End If

        ''  Ensure delete was intentional
        Select Case (MsgBox("Delete " + categoryrec.categoriesname + " ?", MsgBoxStyle.YesNo, ""))
            Case vbNo
                Me.camsg.Text = "Delete cancelled"
                Return False
        End Select

        ''  Delete the category from the list
        If Not GlobalData.mc.DbDeleteCategory(categoryrec.categoriesid) Then
            Me.camsg.Text = "Error deleting category."         ''    error
            Return False
        End If

        '' Update the treeview
        Call RefreshCategoriesList()
        Call ClearDialog()
        Me.camsg.Text = "Category deleted successfully."
        Return True

    End Function

#End Region

#Region "Category TreeView Control"

    Private Sub cacategories_SelectedItemChanged(sender As Object, _
    e As RoutedPropertyChangedEventArgs(Of Object)) Handles cacategories.SelectedItemChanged

        Dim selitem As TreeViewItem = CType(cacategories.SelectedItem, TreeViewItem)
        Dim catid As Integer

        ' When nothing is selected, categoryrec keeps its previous record and is displayed again.
        If selitem Is Nothing = False Then
            categoryrec = New Recipes.Categories
            If selitem.Header = "<New>" Then
                categoryrec.parent = -1
                caparent.Text = ""
                isnew = True
            Else
                ''  Locate the category in the list
                catid = CInt(selitem.Name.Substring(2)) '' Remove "id"
                categoryrec = GlobalData.mc.FindCategory(catid)
                isnew = False
            End If
        End If

        ' The parent name is captured when the item is selected. A later save or delete can then
        ' remove the menu item from under the old parent, even after the parent field has been
        ' changed.
        Me.oldparentcatname = categoryrec.parentname
        DisplayFields()

    End Sub

#End Region

#Region "Category Parent Control"

    Private Sub caname_PreviewLostKeyboardFocus(sender As Object, _
e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles caname.PreviewLostKeyboardFocus

        ' Only an existing category can already have children. For a new one the parent field's
        ' visibility is left as it is.
        If Not isnew Then
            CollapseParent()
        End If
        Return
    End Sub

    Private Sub help_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles help.Click
        Call DbCommon.ShowHelp("categories")
    End Sub

#End Region

#Region "Category Parent Control"

    ''' <summary>
    ''' A category that is the parent of another cannot be given a parent itself, which keeps the
    ''' tree at two levels. The fields are made visible first, then hidden if a child is found.
    ''' </summary>
    Public Sub CollapseParent()

        ''  Check to see if parent field needs to be cleared

        ''   Reset to be viewable
        cadelete.IsEnabled = True
        Me.caparentlabel.Visibility = Visibility.Visible
        Me.caparent.Visibility = Visibility.Visible

        For Each rec In Recipes.categorieslist
            If categoryrec.categoriesid = rec.parent Then
                ''  Can't have a parent because category is a parent
                caparentlabel.Visibility = Visibility.Collapsed
                caparent.Visibility = Visibility.Collapsed
                Exit For
            End If
        Next

    End Sub

#End Region

#Region "whole class functions"
    Private Function SaveCategory() As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Save a category to the Categories list
        ''' </summary>
        '''	<remarks>
        '''     Calls the appropriate function
        '''     Updates the recipes window / treeview
        '''     Updates the recipe rec menu items and serves
        '''     Clear dialog
        ''' </remarks>
        '''	<returns>  Boolean  True/False</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim NdxNew As Integer
        Dim success As Boolean = False

        If Not VerifyCategory() Then
            Return success
        End If

        ' SaveCategory handles the two cases in different orders. A new category is inserted
        ' first, because its id is only known after the insert and AddMenuItem needs it, so its
        ' menu item is added only when the insert worked. An existing category has its menu items
        ' rebuilt before ChangeCategory runs. That is why caname.Text is passed there:
        ' categoryrec.categoriesname is only overwritten later, inside UpdateExistingCategory.
        If isnew Then
            NdxNew = AddNewCategory()
            ''   add category to maintenance and add dlg menus
            If NdxNew <> -1 Then GlobalCode.AddMenuItem(categoryrec.parentname, categoryrec.categoriesname, categoryrec.categoriesid)
        Else
            ''    delete and add to menus
            GlobalCode.DeleteMenuItem(oldparentcatname, categoryrec.categoriesid)
            GlobalCode.AddMenuItem(categoryrec.parentname, Me.caname.Text, categoryrec.categoriesid)
            GlobalCode.AddMenuRecipes(categoryrec.parentname, Me.caname.Text, categoryrec.categoriesid)

            ''   update maintenance table
            NdxNew = ChangeCategory()
        End If

        RefreshCategoriesList()
        ' The flag is cleared after a save, so clearing or closing does not prompt again.
        datahaschanged = False

        Return NdxNew <> -1

    End Function

    Private Sub ClearDialog()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Clear the dialog for the next entry
        ''' </summary>
        '''	<remarks>
        '''     Hides the entry fields until a category is selected
        ''' </remarks>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        caname.Text = ""
        cadelete.IsEnabled = False
        caparentlabel.Visibility = Visibility.Collapsed
        caparent.Visibility = Visibility.Collapsed
        caname.Visibility = Visibility.Collapsed
        canamelbl.Visibility = Visibility.Collapsed
        cathead.Visibility = Visibility.Collapsed
        casave.IsEnabled = False
        caclear.IsEnabled = False
        caname.Text = ""
        caparent.Text = ""
        camsg.Text = ""
        ' After a clear, the next save inserts rather than updates.
        isnew = True
        caname.Focus()
    End Sub

    Private Sub DisplayFields()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Show the entry fields for the selected category
        ''' </summary>
        '''	<remarks>
        '''     A category that is a parent can't be given a parent
        ''' </remarks>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        cathead.Visibility = Visibility.Visible
        caparent.Visibility = Visibility.Visible
        caparentlabel.Visibility = Visibility.Visible
        casave.IsEnabled = True
        caclear.IsEnabled = True
        caname.Visibility = Visibility.Visible
        canamelbl.Visibility = Visibility.Visible

        ' The parent field stays visible for a new category. For an existing top-level category it
        ' is hidden once any child refers to it.
        If isnew Then
            cathead.Content = "Enter new category"
            canamelbl.Content = "Name:"
            cadelete.IsEnabled = False
            caname.Text = ""
        Else
            cadelete.IsEnabled = True
            cathead.Content = "Update '" + categoryrec.categoriesname + "'"
            canamelbl.Content = "New Name:"
            caname.Text = categoryrec.categoriesname

            If categoryrec.parent <> -1 Then
                caparent.Text = categoryrec.parentname
            Else
                caparent.Text = ""
                ''  Is the category a parent?
                For Each cat In Recipes.categorieslist
                    If cat.parent = categoryrec.categoriesid Then
                        caparent.Visibility = Visibility.Collapsed
                        caparentlabel.Visibility = Visibility.Collapsed
                        Exit For
                    End If
                Next
            End If

            isnew = False
        End If
    End Sub

    Private Sub PopulateTreeview()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Fill the categories treeview
        ''' </summary>
        '''	<remarks>
        '''     Adds the parent categories, then their children
        '''     Re-opens the categories that were expanded
        ''' </remarks>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        cacategories.Items.Clear()

        Dim newitem As New TreeViewItem
        newitem.Header = "<New>"
        cacategories.Items.Add(newitem)

        Dim catitem As TreeViewItem
        Dim childitem As TreeViewItem

        ''   categories without a parent
        For Each cat As Recipes.Categories In Recipes.categorieslist
            If cat.parent = -1 Then
                catitem = New TreeViewItem
                catitem.Header = cat.categoriesname
                catitem.Name = "id" + cat.categoriesid.ToString
                cacategories.Items.Add(catitem)
            End If
        Next

        ''   child categories under their parent
        For Each childcat As Recipes.Categories In Recipes.categorieslist
            If childcat.parent <> -1 Then
                For Each parentitem As TreeViewItem In cacategories.Items
                    If Not parentitem.Header = "<New>" Then
                        If parentitem.Name.Substring(2) = childcat.parent.ToString Then
                            childitem = New TreeViewItem
                            childitem.Header = childcat.categoriesname
                            childitem.Name = "id" + childcat.categoriesid.ToString
                            parentitem.Items.Add(childitem)
                            Exit For
                        End If
                    End If
                Next
            End If
        Next

        ''   expand the categories that were open
        For Each catname As String In opencats
            For Each item As TreeViewItem In cacategories.Items
                If catname = item.Header Then
                    item.IsExpanded = True
                End If
            Next
        Next
    End Sub

    Private Function RefreshCategoriesList() As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Reload the categories and refill the treeview
        ''' </summary>
        '''	<returns>  Boolean  True/False</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        opencats = New List(Of String)
        Dim item As TreeViewItem

        ''   remember the open categories
        For Each item In cacategories.Items
            If item.IsExpanded Then
                opencats.Add(CStr(item.Header))
            End If
        Next

        If Not GlobalData.mc.ReadCategories() Then
            MsgBox("Error reading Recipe Categories", MsgBoxStyle.OkOnly)
            Return False
        End If

        PopulateTreeview()
        ' The combo box is pointed at the list again, since caparent_GotKeyboardFocus can replace
        ' Recipes.noparentcatlist with a new collection.
        Me.caparent.ItemsSource = Recipes.noparentcatlist
        Return True
    End Function

    Private Function VerifyCategory() As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Verify this is the only category with this name and parent
        ''' </summary>
        '''	<remarks>
        '''     Searches the Category list to see if this is a duplicate value
        ''' </remarks>
        '''	<returns>  Boolean  True/False</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim success As Boolean = False

        ' The trimmed text is written back, so the duplicate check and the stored name both see
        ' the name without surrounding spaces.
        caname.Text = Trim(caname.Text)
        If caname.Text = Nothing Or caname.Text = "" Then
            camsg.Text = "Category name not entered."
            Return success
        End If

        For Each cat As Recipes.Categories In Recipes.categorieslist
            ' A duplicate is the same name under the same parent, excluding the record itself by
            ' id. For example, "Soups" under parent 3 is rejected if another "Soups" has parent 3.
            ' It is allowed when that other one is top-level (parent -1).
            If caname.Text = cat.categoriesname And categoryrec.parent = cat.parent AndAlso categoryrec.categoriesid <> cat.categoriesid Then
                camsg.Text = "Category " + caname.Text
                If categoryrec.parent <> -1 Then
                    camsg.Text += " in category " + categoryrec.parentname
                End If
                camsg.Text += " already exsists.  Save cancelled"
                success = False
                Return success
            End If
        Next

        Return True
    End Function

#End Region

#Region "Database Functions"

    Public Function InsertNewCategory() As Integer
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Insert the new category in the Categories table
        ''' </summary>
        '''	<returns>  Integer   new category id or -1 on error</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim cmd As OleDbCommand
        Dim rowcount As Integer = -1

        ' These database functions read and write through GlobalData.cadlg, not Me. They act on
        ' whichever dialog instance is stored there.
        GlobalData.cadlg.categoryrec.categoriesname = GlobalData.cadlg.caname.Text
        GlobalData.cadlg.categoryrec.isexpanded = False

        cmd = New OleDbCommand("InsertNewCategory", DbCommon.conn)
        cmd.Parameters.AddWithValue("@Name", GlobalData.cadlg.categoryrec.categoriesname)
        ' New categories always start collapsed, matching isexpanded = False above.
        cmd.Parameters.AddWithValue("@Is Expanded", "0")
        If GlobalData.cadlg.categoryrec.parent = -1 Then
            cmd.Parameters.AddWithValue("@Parent Category", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Parent Category", GlobalData.cadlg.categoryrec.parent)
        End If
        cmd.CommandType = CommandType.StoredProcedure

        ' Exactly one inserted row counts as success. Any other count returns -1, and the
        ' in-memory list is left unchanged.
        If cmd.ExecuteNonQuery() = 1 Then
            ''   read the id of the new category
            Dim idcmd As New OleDbCommand("GetCategoryId", DbCommon.conn)
            ' Only the name is passed to GetCategoryId, and only the first row read is used for
            ' the new id.
            idcmd.Parameters.AddWithValue("@Name", GlobalData.cadlg.categoryrec.categoriesname)
            idcmd.CommandType = CommandType.StoredProcedure
            DbCommon.rdr = idcmd.ExecuteReader()
            DbCommon.rdr.Read()
            GlobalData.cadlg.categoryrec.categoriesid = CInt(DbCommon.rdr("CategoriesId"))
            ' The dialog's own record object is added to categorieslist. The id just read back is
            ' the value returned to AddNewCategory.
            Recipes.categorieslist.Add(GlobalData.cadlg.categoryrec)
            Return GlobalData.cadlg.categoryrec.categoriesid
        End If

        Return rowcount
    End Function

    Public Function UpdateExistingCategory() As Integer
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Update the category in the Categories table
        ''' </summary>
        '''	<returns>  Integer   rows updated</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim cmd As OleDbCommand
        Dim rowcount As Integer = -1

        GlobalData.cadlg.categoryrec.categoriesname = GlobalData.cadlg.caname.Text

        cmd = New OleDbCommand("UpdateCategory", DbCommon.conn)
        cmd.Parameters.AddWithValue("@Name", GlobalData.cadlg.categoryrec.categoriesname)

        Dim ex As Exception
        Try
            If GlobalData.cadlg.categoryrec.parent = -1 Then
                cmd.Parameters.AddWithValue("@Parent Category", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("@Parent Category", GlobalData.cadlg.categoryrec.parent)
            End If
            cmd.Parameters.AddWithValue("@Category Id", GlobalData.cadlg.categoryrec.categoriesid.ToString)
            cmd.CommandType = CommandType.StoredProcedure
            ' ExecuteNonQuery returns the rows changed. An exception is reported in camsg and
            ' turned into 0, so ChangeCategory appends its own failure text to the exception
            ' message.
            rowcount = cmd.ExecuteNonQuery()
        Catch ex
            GlobalData.cadlg.camsg.Text = ex.Message
            rowcount = 0
        End Try

        Return rowcount
    End Function

#End Region

#Region "Window Control"

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' Unsaved changes are offered for saving before the window position is stored. A failed
        ' save cancels the close, so the changes stay on screen.
        If Not CheckDataHasChanged() Then
            e.Cancel = True
            Exit Sub
        End If

        ''  save window posistion
        My.Settings.caposx = CInt(Me.Left)
        My.Settings.caposy = CInt(Me.Top)
        My.Settings.cawidth = CInt(Me.Width)
        My.Settings.caheight = CInt(Me.Height)
        My.Settings.Save()
        DbCommon.focusdlg = ""
    End Sub

    Private Sub Window_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        DbCommon.focusdlg = "categories"
    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        caname.Focus()
    End Sub

    Private Sub caparent_DropDownClosed(sender As Object, e As System.EventArgs) Handles caparent.DropDownClosed

        Dim crec As Recipes.Categories

        ' Closing the list without picking anything leaves SelectedIndex at -1, and the record is
        ' left unchanged.
        If caparent.SelectedIndex <> -1 Then
            crec = CType(caparent.SelectedItem, Recipes.Categories)
            caparent.Text = crec.categoriesname
            categoryrec.parent = crec.categoriesid
            categoryrec.parentname = crec.categoriesname
            datahaschanged = True
        End If

    End Sub

#End Region

#Region "Change Confirmation"

    Private Function CheckDataHasChanged() As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Offer to save a changed category
        ''' </summary>
        '''	<remarks>
        '''     Asks the user whether the changed data should be saved
        ''' </remarks>
        '''	<returns>  Boolean  True/False</returns>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim success As Boolean = False
        '  determine if user altered recipe information
        If datahaschanged Then
            ' The flag is cleared before asking, so a No answer, or the save it triggers, does not
            ' prompt a second time.
            datahaschanged = False
            Select Case MsgBox("Category was Changed. Do you want to save?", MsgBoxStyle.YesNo, "Data was changed")
                Case MsgBoxResult.Yes
                    ' A failed save marks the data as changed again, so it is offered again.
                    If Not SaveCategory() Then
                        datahaschanged = True
                        Return success
                    End If
            End Select
        End If

        Return True

    End Function


#End Region

#Region "Input Control"

    Private Sub Window_KeyDown(sender As Object, _
    e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Notify user information has changed
        ''' </summary>
        '''	<remarks>
        '''     Sets a flag indicating the data has been updated
        ''' </remarks>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Select Case Keyboard.Modifiers
            ' Keys pressed with only Control held are ignored. Every other key, including Tab and
            ' the arrow keys, marks the data as changed.
            Case ModifierKeys.Control
                ''  ignore
            Case Else
                datahaschanged = True
        End Select


    End Sub

#End Region

#Region "New Window Functions"


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ''  size window from stored settings
        Me.Left = My.Settings.caposx
        Me.Top = My.Settings.caposy
        Me.Width = My.Settings.cawidth
        Me.Height = My.Settings.caheight


        '' ensure background image is visible
        Grid1.Background.Opacity = GlobalData.bgimageopacity
        Me.camsg.Text = ""

        ' The tree is filled from whatever Recipes.categorieslist already holds. No database read
        ' happens here.
        PopulateTreeview()

        Me.caparent.ItemsSource = Recipes.noparentcatlist
        Me.Owner = GlobalData.mw
        Me.ShowInTaskbar = False
        Me.WindowStyle = System.Windows.WindowStyle.ToolWindow

    End Sub

#End Region

#Region "User Control Functions"

    Private Sub caparent_GotKeyboardFocus(sender As Object, _
    e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles caparent.GotKeyboardFocus
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''	<summary>
        '''     Set the parent category combo box
        ''' </summary>
        '''	<remarks>
        '''     Provides a list of categories without a parent
        '''     removes items already represented by the text name 
        ''' </remarks>
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim repeat As Boolean

        ''  has a new category been entered?
        If caname.Text Is Nothing = False Then

            CollapseParent()

            ''   Fill with list of categories without a parent
            Recipes.noparentcatlist = New ObservableCollection(Of Recipes.Categories)
            For Each cat In Recipes.categorieslist
                If cat.parent = -1 Then
                    Recipes.noparentcatlist.Add(cat)
                End If
            Next

            ''   remove any currently represented as the category
            caname.Text = Trim(caname.Text)

            ' The loop runs backwards so RemoveAt(i) does not shift the items still to be visited.
            For i As Integer = Recipes.noparentcatlist.Count - 1 To 0 Step -1

                Dim cat As Recipes.Categories
                cat = Recipes.noparentcatlist.Item(i)
                repeat = False      ''   cat is not a repeat

                '' Does this text have a category with no parent?
                If cat.categoriesname = caname.Text Then
                    repeat = True
                Else
                    ''   Is any grandchild already attached to a new parent
                    For Each childcat In Recipes.categorieslist

                        ''    is the parentname the same as the new text?
                        If childcat.parentname = cat.categoriesname And _
                               childcat.categoriesname = caname.Text Then

                            repeat = True
                            Exit For

                        End If
                    Next
                End If

                If repeat Then
                    Recipes.noparentcatlist.RemoveAt(i)
                End If

            Next

            '' Reset the parentcat combo box with current data
            Me.caparent.ItemsSource = Nothing
            Me.caparent.ItemsSource = Recipes.noparentcatlist

        End If

    End Sub

    Private Sub caparent_LostKeyboardFocus(sender As Object, _
    e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles caparent.LostKeyboardFocus

        Dim catrec As Recipes.Categories

        ''   ensure the category isn't a parent
        catrec = CType(caparent.SelectedItem, Recipes.Categories)

        If catrec Is Nothing = False Then
            ' A selected item only replaces the parent when the category already has one. A
            ' top-level category gets a parent only through caparent_DropDownClosed.
            If categoryrec.parent <> -1 Then
                categoryrec.parent = catrec.categoriesid
                categoryrec.parentname = catrec.categoriesname
            End If
        Else
            ' Clearing the parent text makes the category top-level. -1 in memory stands for no
            ' parent and is written to the table as NULL.
            If caparent.Text = "" Then
                categoryrec.parent = -1
                categoryrec.parentname = ""  ''   If nothing selected in list
            End If
        End If
    End Sub

#End Region

End Class
