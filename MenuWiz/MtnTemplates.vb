' Edits meal-plan templates in a WPF form: it builds, changes, saves and deletes a template whose
' content is one flat, ordered collection of Day, Meal, Recipe and Category entries. Structure
' comes only from position: a Day owns the entries after it up to the next Day, and a Meal owns
' the Recipe and Category entries up to the next Meal or Day. The add and delete methods therefore
' scan forward from templatelb's selection and stop at the first entry of a higher level. A
' session opens through DisplayNewTemplate, followed by BuildTemplateMealList, or through
' ReadSelectedTemplate; both replace mn and set whether SaveTemplate inserts or updates.
' CloseTemplate ends the session and offers to save when datahaschanged is set.
Imports System.Windows
Imports System.Windows.Controls
Imports cyreTia
Imports cyreTia.DbCommon

Public Class MtnTemplates
    ''' <summary>
    ''' The template under edit; templatelb is bound to its templatemeallist, so selection indexes
    ''' address that collection directly.
    ''' </summary>
    Public mn As New mwTemplates
    Public mealtyperec As MealType
    Public tmpmenumeal As TemplateMeal
    ''' <summary>
    ''' Set to False by DisplayNewTemplate and to True by ReadSelectedTemplate and by every
    ''' successful save.
    ''' </summary>
    Dim insertorupdate As Boolean 'insert is false, update is true
    ''' <summary>
    ''' Places a new Meal entry after the selected entry's Recipe and Category children, so those
    ''' children stay with the entry above them.
    ''' </summary>
    Public Sub AddMealType(sender As Object)
        Dim found As Boolean = False
        Dim ix As Integer = mw.templatelb.SelectedIndex + 1
        Dim mnu As MenuItem
        Dim mtrec As TemplateMeal
        ' Example: with Day 1, Breakfast, R, C, Lunch and Breakfast selected, indexes 2 and 3 are
        ' skipped and the new meal is inserted at 4, before Lunch.
        Do Until ix > mn.templatemeallist.Count - 1
            mtrec = mw.templatelb.Items.Item(ix)
            If mtrec.templatetype = mwTemplates.templatetype.Category Or mtrec.templatetype = mwTemplates.templatetype.Recipe Then
                ix += 1
            Else
                found = True
                Exit Do
            End If
        Loop
        ' No later Day or Meal was found, so the new meal goes at the end.
        If Not found Then
            ix = mn.templatemeallist.Count
        End If
        mtrec = New TemplateMeal
        mnu = sender
        mtrec.itemid = GetMealTypeId(mnu.Header)
        mtrec.itemname = mnu.Header
        mtrec.templatetype = mwTemplates.templatetype.Meal
        mn.templatemeallist.Insert(ix, mtrec)
    End Sub
    ''' <summary>
    ''' rorc 0 adds the current recipe and any other value adds the current category; aopt 0
    ''' replaces the selected entry and aopt 2 inserts after it. Other aopt values build the record
    ''' but move nothing in the list.
    ''' </summary>
    Public Function AddSelectedDish(rorc As Integer, aopt As Integer) As Boolean
        Dim recid As Integer = -1
        AddSelectedDish = False
        mw.messages.Text = ""
        Select Case aopt
            Case 0, 1, 2
                recid = GetSelectedItem()
                If recid < 0 Then Exit Function
            Case 3
                recid = 0
        End Select
        mn.templatemealrec = New TemplateMeal
        If rorc = 0 Then
            mn.templatemealrec.templatetype = mwTemplates.templatetype.Recipe
            mn.templatemealrec.itemid = CInt(currentitemid)
            mn.templatemealrec.itemname = currentitemname
        Else
            Dim catv As Recipes.Categories
            catv = mc.FindCategory(CInt(currentitemid))
            ' A subcategory is labelled with its parent, for example "Soups - Cold".
            If catv.parent <> -1 Then
                mn.templatemealrec.itemname = catv.parentname + " - " + currentitemname
            Else
                mn.templatemealrec.itemname = currentitemname
            End If
            mn.templatemealrec.templatetype = mwTemplates.templatetype.Category
            mn.templatemealrec.itemid = CInt(currentitemid)
        End If
        Select Case aopt
            Case 2 'insert new item
                ' Example: with Count 5, selection 3 inserts at 4; selection 4 is the last entry,
                ' so the record is appended.
                If recid <= mn.templatemeallist.Count - 2 Then
                    mn.templatemeallist.Insert(recid + 1, mn.templatemealrec)
                Else
                    mn.templatemeallist.Add(mn.templatemealrec)
                End If
            Case 0
                mn.templatemeallist.RemoveAt(recid)
                ' After removing the only entry the count is 0, so the record is added; otherwise
                ' it takes the freed index, which may equal Count when the last entry was
                ' replaced.
                If mn.templatemeallist.Count > 0 Then
                    mn.templatemeallist.Insert(recid, mn.templatemealrec)
                Else
                    mn.templatemeallist.Add(mn.templatemealrec)
                End If
        End Select
        datahaschanged = True
        ' Clearing ItemsSource first forces templatelb to rebind and redraw the modified list.
        mw.templatelb.ItemsSource = Nothing
        mw.templatelb.ItemsSource = mn.templatemeallist
        Return True
    End Function
    Public Sub BuildTemplateMealList()
        ' The collection is replaced before validation, so bad input leaves an empty list.
        mn.templatemeallist = New ObjectModel.ObservableCollection(Of TemplateMeal)
        If Not IsNumeric(mw.menudays.Text) Then
            mw.messages.Text = "Number of days must be numeric and greater than 0."
            Beep()
            Exit Sub
        End If
        mn.numberofdays = CInt(mw.menudays.Text)
        If mn.numberofdays < 1 Or mn.numberofdays > 31 Then
            mw.messages.Text = "Number of days must be between 1 and 31."
            Beep()
            Exit Sub
        End If
        ' Example: 2 days with Breakfast and Dinner selected give Day 1, Breakfast, Dinner, Day 2,
        ' Breakfast, Dinner, with Day ids 1 and 2.
        For ix As Integer = 0 To mn.numberofdays - 1 Step 1
            mn.templatemealrec = New TemplateMeal
            mn.templatemealrec.itemid = ix + 1
            mn.templatemealrec.itemname = "Day " + mn.templatemealrec.itemid.ToString
            mn.templatemealrec.templatetype = mwTemplates.templatetype.Day
            mn.templatemeallist.Add(mn.templatemealrec)
            For Each mtype As MealType In MealType.mealtypelist
                If mtype.isselected Then
                    mn.templatemealrec = New TemplateMeal
                    mn.templatemealrec.itemid = mtype.mealtypeid
                    mn.templatemealrec.itemname = mtype.mealtypename
                    mn.templatemealrec.templatetype = mwTemplates.templatetype.Meal
                    mn.templatemeallist.Add(mn.templatemealrec)
                End If
            Next
        Next
        ' The day count is locked and the meal-type picker is hidden once the skeleton exists,
        ' because later edits act on the generated list.
        mw.menudays.IsEnabled = False
        mw.mealtypes.Visibility = Visibility.Collapsed
        mw.templatelb.ItemsSource = Nothing
        mw.templatelb.ItemsSource = mn.templatemeallist
        mw.mealtemplates.Visibility = Visibility.Visible
    End Sub
    Public Function CloseTemplate() As Boolean
        Dim userresp As Integer
        CloseTemplate = False
        mw.messages.Text = ""
        If datahaschanged Then
            userresp = MsgBox("Template was Changed. Do you want to save?", MsgBoxStyle.YesNoCancel, Title:="Data was changed")
            ' MsgBox returns 2 for Cancel, 6 for Yes and 7 for No. On No the template closes without
            ' saving. Yes leaves the flag to SaveTemplate, so a failed save still counts as changed.
            If userresp = 2 Then Exit Function
            If userresp = 7 Then datahaschanged = False
            If userresp = 6 Then
                If Not SaveTemplate() Then
                    Exit Function
                End If
            End If
        End If
        ' Reverses the opacity swap made when the panel was opened.
        mw.mainttemplate.Visibility = Visibility.Hidden
        currentfunctionname = ""
        appbodyopen = False
        mw.AppBodyGrid.Background.Opacity = bgimageopacity
        Return True
    End Function
    ''' <summary>
    ''' Removes every Meal, Recipe and Category entry after the selected entry up to the next Day or
    ''' the end. The selected entry stays.
    ''' </summary>
    Public Function DeleteDayMeals() As Boolean
        Dim recid As Integer = mw.templatelb.SelectedIndex + 1
        DeleteDayMeals = False
        Do Until recid = mn.templatemeallist.Count
            If mn.templatemeallist(recid).templatetype = mwTemplates.templatetype.Recipe Or
                mn.templatemeallist(recid).templatetype = mwTemplates.templatetype.Category Or
                mn.templatemeallist(recid).templatetype = mwTemplates.templatetype.Meal Then
                ' RemoveAt shifts the next entry into recid, so the index is not advanced.
                mn.templatemeallist.RemoveAt(recid)
            Else
                Exit Do
            End If
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Children go first: DeleteMealItems works from templatelb.SelectedIndex, which still points
    ''' at the meal only while the meal is present.
    ''' </summary>
    Public Function DeleteMeal() As Boolean
        Dim id As Integer = mw.templatelb.SelectedIndex
        DeleteMeal = False
        DeleteMealItems()
        mn.templatemeallist.RemoveAt(id)
        Return True
    End Function
    ''' <summary>
    ''' Removes only the Recipe and Category entries under the selected entry and stops at the next
    ''' Meal or Day.
    ''' </summary>
    Public Function DeleteMealItems() As Boolean
        Dim ix As Integer = mw.templatelb.SelectedIndex + 1
        DeleteMealItems = False
        Do Until ix = mn.templatemeallist.Count
            If mn.templatemeallist.Item(ix).templatetype = mwTemplates.templatetype.Recipe Or
                mn.templatemeallist.Item(ix).templatetype = mwTemplates.templatetype.Category Then
                mn.templatemeallist.RemoveAt(ix)
            Else
                Exit Do
            End If
        Loop
        Return True
    End Function
    Public Function DeleteSelectedTemplate() As Boolean
        DeleteSelectedTemplate = False
        mw.messages.Text = ""
        ' Its own template object, so the template being edited (Me.mn) stays as it was.
        Dim mn As New mwTemplates
        mn.templatename = currentitemname
        mn.templateid = CInt(currentitemid)
        If MsgBox("Delete " + mn.templatename + " ?", MsgBoxStyle.YesNo, Title:="Delete Template") = MsgBoxResult.No Then
            mw.messages.Text = "Delete cancelled"
            Return False
        Else
            ' Meal rows are deleted before the template row; if that fails, the template row and
            ' the list entry are kept.
            If Not mn.DeleteTemplateMeals() Then
                mw.messages.Text = mn.templatemsg
                Exit Function
            Else
                If mn.DeleteTemplate() Then
                    Dim id As Integer = 0
                    For Each trec As mwTemplates In mwTemplates.templatelist
                        If trec.templateid = mn.templateid Then
                            ' Removal is followed at once by Exit For, so the enumeration does not
                            ' continue over the changed collection.
                            mwTemplates.templatelist.Remove(mwTemplates.templatelist.Item(id))
                            Exit For
                        End If
                        id += 1
                    Next
                    mw.messages.Text = "Template successfully deleted"
                    Return True
                End If
            End If
        End If
    End Function
    Public Function DeleteSelectedTemplateDish() As Boolean
        Dim recid As Integer = mw.templatelb.SelectedIndex
        DeleteSelectedTemplateDish = False
        mw.messages.Text = ""
        If recid = -1 Then
            mw.messages.Text = "No dish selected"
            Beep()
            Exit Function
        End If
        ' Entries whose itemid is 0 are left in place, yet the data is still marked changed.
        If mn.templatemeallist.Item(recid).itemid <> 0 Then
            mn.templatemeallist.RemoveAt(recid)
        End If
        datahaschanged = True
        Return True
    End Function
    Public Function DisplayNewTemplate() As Boolean
        DisplayNewTemplate = False
        mw.messages.Text = ""
        ' False makes the next SaveTemplate insert a new template.
        insertorupdate = False
        currentfunctionname = "template"
        datahaschanged = False
        mw.mainttemplate.Visibility = Visibility.Visible
        mn.templatemealrec = New TemplateMeal
        mw.templatename.Focus()
        mw.menudays.IsEnabled = True
        mw.mealtypes.Visibility = Visibility.Visible
        mw.mealtemplates.Visibility = Visibility.Collapsed
        ' The new object is bound after DataContext is cleared, so the form fields show the empty
        ' template.
        mn = New mwTemplates
        mw.mainttemplate.DataContext = Nothing
        mw.mainttemplate.DataContext = mn
        mw.templatelb.DataContext = Nothing
        mn.templatemeallist = New ObjectModel.ObservableCollection(Of TemplateMeal)
        mw.templatelb.ItemsSource = mn.templatemeallist
        mw.mainttemplate.Visibility = Visibility.Visible
        mw.mealtypegrid.ItemsSource = MealType.mealtypelist
        mw.menudays.Select(0, 1)
        ' The panel takes the background image opacity while the app body fades to 0;
        ' CloseTemplate restores this.
        mw.mainttemplate.Background.Opacity = bgimageopacity
        mw.AppBodyGrid.Background.Opacity = 0.0
        appbodyopen = True
        Return True
    End Function
    ''' <summary>
    ''' Returns the selected index, or -1 with a message when nothing is selected.
    ''' </summary>
    Public Function GetSelectedItem() As Integer
        GetSelectedItem = -1
        Dim recid As Integer = mw.templatelb.SelectedIndex
        If recid = -1 Then
            mw.messages.Text = "Please select a template item."
            Beep()
            Exit Function
        Else
            Return recid
        End If
    End Function
    Public Function InsertTemplate() As Boolean
        Dim cmd As OleDb.OleDbCommand
        InsertTemplate = False
        mn.templatename = mw.templatename.Text
        ' VerifyTemplateFields reports a day count that is no number.
        If IsNumeric(mw.menudays.Text) Then mn.numberofdays = CInt(mw.menudays.Text)
        If Not VerifyTemplateFields() Then
            Exit Function
        End If
        ' InsertTemplateDb reports failure as -1 and leaves the reason in templatemsg.
        If mn.InsertTemplateDb() = -1 Then
            mw.messages.Text = mn.templatemsg
            Beep()
            Exit Function
        End If
        ' The new id is read back by template name. That name is unique because
        ' VerifyTemplateFields has rejected duplicates.
        cmd = New OleDb.OleDbCommand("GetTemplateId", conn)
        cmd.Parameters.AddWithValue("@Template Name", mn.templatename)
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        rdr.Read()
        mn.templateid = CInt(rdr.Item("TemplateId"))
        ' Meal rows need the template id, so they can only be written after the read-back.
        If Not mn.InsertTemplateMeals(mn.templateid) Then
            mw.messages.Text = mn.templatemsg
            Exit Function
        End If
        ' The shared list now holds the same object that stays bound to the form.
        mwTemplates.templatelist.Add(mn)
        mw.messages.Text = "New template inserted successfully"
        Return True
    End Function
    Public Function ReadSelectedTemplate(ByRef seltemplate As mwTemplates) As Boolean
        ReadSelectedTemplate = False
        currentfunctionname = "template"
        insertorupdate = True
        mw.messages.Text = ""
        datahaschanged = False
        ' A fresh object is filled from the selection, so edits do not reach the entry in
        ' templatelist until UpdateTemplate replaces it.
        mn = New mwTemplates
        mn.templateid = seltemplate.templateid
        mn.templatename = seltemplate.templatename
        mn.numberofdays = seltemplate.numberofdays
        mw.DataContext = Nothing
        mw.mainttemplate.DataContext = mn
        ' If the meals cannot be read, the function returns False with the message, and the panel
        ' is not shown.
        If Not mn.ReadTemplateMeals() Then
            mw.messages.Text = mn.templatemsg
        Else
            mw.templatelb.ItemsSource = mn.templatemeallist
            mw.mainttemplate.Visibility = Visibility.Visible
            mw.menudays.IsEnabled = False
            mw.mealtemplates.Visibility = Visibility.Visible
            mw.mealtypes.Visibility = Visibility.Collapsed
            mw.templatename.Focus()
            mw.mainttemplate.Background.Opacity = bgimageopacity
            mw.AppBodyGrid.Background.Opacity = 0.0
            appbodyopen = True
            Return True
        End If
    End Function
    ''' <summary>
    ''' Swaps the selected Meal entry for one built from the menu header at the same index, so the
    ''' children below keep their owner.
    ''' </summary>
    Public Sub RenameMeal(sender As Object)
        Dim id As Integer = mw.templatelb.SelectedIndex
        Dim mnu As MenuItem
        Dim mtrec As New TemplateMeal
        mnu = sender
        mtrec.itemid = GetMealTypeId(mnu.Header)
        mtrec.itemname = mnu.Header
        mtrec.templatetype = mwTemplates.templatetype.Meal
        mn.templatemeallist.RemoveAt(id)
        mn.templatemeallist.Insert(id, mtrec)
    End Sub
    Public Function SaveTemplate() As Boolean
        SaveTemplate = False
        mw.messages.Text = ""
        mw.messages.Focus()
        If Not insertorupdate Then
            If Not InsertTemplate() Then
                Exit Function
            End If
        Else
            If Not UpdateTemplate() Then
                Exit Function
            End If
        End If
        ' After a successful insert the session switches to update mode, so saving again does not
        ' insert a second template.
        insertorupdate = True
        datahaschanged = False
        Return True
    End Function
    ''' <summary>
    ''' Saving replaces the whole meal set: the template row is updated, all its meal rows are
    ''' deleted, and the current list is inserted again.
    ''' </summary>
    Public Function UpdateTemplate() As Boolean
        Dim iy As Integer
        UpdateTemplate = False
        If Not VerifyTemplateFields() Then
            Exit Function
        End If
        If Not mn.UpdateTemplateDb() Then
            mw.messages.Text = mn.templatemsg
            Exit Function
        End If
        If Not mn.DeleteTemplateMeals() Then
            Exit Function
        End If
        If Not mn.InsertTemplateMeals(mn.templateid) Then
            Exit Function
        End If
        iy = 0
        ' The cached entry with the same id is replaced by mn. Exit For follows the assignment at
        ' once, before the enumeration moves on.
        For Each trec As mwTemplates In mwTemplates.templatelist
            If trec.templateid = mn.templateid Then
                mwTemplates.templatelist.Item(iy) = mn
                Exit For
            End If
            iy += 1
        Next
        mw.messages.Text = "Template updated successfully"
        Return True
    End Function
    Private Function VerifyTemplateFields() As Boolean
        VerifyTemplateFields = False
        ' The text is checked for a number here, but the range is checked on mn.numberofdays,
        ' which callers must set first.
        If Not IsNumeric(mw.menudays.Text) Then
            mw.messages.Text = "Number of days must be numeric and greater than 0."
            Beep()
            Exit Function
        End If
        If mn.numberofdays < 1 Or mn.numberofdays > 31 Then
            mw.messages.Text = "Number of days must be between 1 and 31."
            Beep()
            Exit Function
        End If
        If mn.templatename Is Nothing Or mn.templatename = "" Then
            mw.messages.Text = "Template name must be entered"
            Beep()
            Exit Function
        End If
        ' Names are compared trimmed and in lower case, skipping the template's own id. For
        ' example, "Week A " clashes with "week a" held by a different id.
        For Each trec As mwTemplates In mwTemplates.templatelist
            If mn.templatename.Trim.ToLower = trec.templatename.Trim.ToLower And
                mn.templateid <> trec.templateid Then
                mw.messages.Text = "Duplicate template name"
                Beep()
                Exit Function
            End If
        Next
        Return True
    End Function
End Class
