' Runs the main ribbon window: it restores its size and position from user settings, binds the
' routed commands to Executed and CanExecute handlers, runs InitMenuWiz on load, and saves
' settings and closes the connection on exit. Application.baderror links the stages: the
' constructor and Window_Loaded set it on failure, and Closing and Closed then skip their work.
' Most Executed handlers open a maintenance dialog. The ingredient and measurement-unit dialogs
' are built by InitialiseXDialog methods, which the menu and picker controls both call; results
' come back in the record passed in. The remaining handlers route template selections and context
' menus through shared state such as currentfunctionname, currentitemid and mt.
Imports mwControlsLib
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Controls.Ribbon
Imports cyreTia
Imports cyreTia.Recipes
Imports Microsoft.Win32

Partial Public Class MenuWiz
    Inherits RibbonWindow

    ''' <summary>
    ''' Anything that throws here, from the XAML load to a binding, jumps to the Catch, so the
    ''' window can be left half built.
    ''' </summary>
    Public Sub New()
        Try
            InitializeComponent()
            ' Window_Closed writes these four settings back, so the window reopens where it was
            ' last left.
            Me.Left = My.Settings.mwposx
            Me.Top = My.Settings.mwposy
            Me.Width = My.Settings.mwwidth
            Me.Height = My.Settings.mwheight
            ' Reading Opacity throws if the grid has no Background brush, and that ends in the
            ' Catch below.
            AppBodyGrid.Background.Opacity = bgimageopacity
            ' Dialogs use mw as their Owner and Window_Closed reads the geometry from it, so it
            ' has to be set before any dialog is built.
            mw = Me
            startdate = Now
            ' Each binding on this window catches its command when it is raised anywhere in the
            ' window's element tree. Save and Close share EndItem_CanExecute, so both stay
            ' disabled until appbodyopen is True.
            Dim saveitembinding As New CommandBinding(mwCommands.SaveItem)
            AddHandler saveitembinding.Executed, AddressOf SaveItem_Executed
            AddHandler saveitembinding.CanExecute, AddressOf EndItem_CanExecute
            Me.CommandBindings.Add(saveitembinding)
            Dim closeitembinding As New CommandBinding(mwCommands.CloseItem)
            AddHandler closeitembinding.Executed, AddressOf CloseItem_Executed
            AddHandler closeitembinding.CanExecute, AddressOf EndItem_CanExecute
            Me.CommandBindings.Add(closeitembinding)
            Dim imageitembinding As New CommandBinding(mwCommands.ImageItem)
            AddHandler imageitembinding.Executed, AddressOf ImageItem_Executed
            AddHandler imageitembinding.CanExecute, AddressOf ImageItem_CanExecute
            Me.CommandBindings.Add(imageitembinding)
            Dim helpitembinding As New CommandBinding(mwCommands.HelpItem)
            AddHandler helpitembinding.Executed, AddressOf HelpItem_Executed
            AddHandler helpitembinding.CanExecute, AddressOf HelpItem_CanExecute
            Me.CommandBindings.Add(helpitembinding)
            Dim openingredientbinding As New CommandBinding(mwCommands.OpenIngredient)
            AddHandler openingredientbinding.Executed, AddressOf OpenIngredient_Executed
            AddHandler openingredientbinding.CanExecute, AddressOf OpenIngredient_CanExecute
            Me.CommandBindings.Add(openingredientbinding)
            Dim moveingredientsbinding As New CommandBinding(mwCommands.MoveIngredients)
            AddHandler moveingredientsbinding.Executed, AddressOf MoveIngredients_Executed
            AddHandler moveingredientsbinding.CanExecute, AddressOf MoveIngredients_CanExecute
            Me.CommandBindings.Add(moveingredientsbinding)
            Dim optionsingredientsbinding As New CommandBinding(mwCommands.OptionsIngredients)
            AddHandler optionsingredientsbinding.Executed, AddressOf OptionsIngredients_Executed
            AddHandler optionsingredientsbinding.CanExecute, AddressOf OptionsIngredients_CanExecute
            Me.CommandBindings.Add(optionsingredientsbinding)
            Dim displayrecipebinding As New CommandBinding(mwCommands.DisplayRecipe)
            AddHandler displayrecipebinding.Executed, AddressOf DisplayRecipe_Executed
            AddHandler displayrecipebinding.CanExecute, AddressOf DisplayRecipe_CanExecute
            Me.CommandBindings.Add(displayrecipebinding)
            Dim findrecipebinding As New CommandBinding(mwCommands.FindRecipe)
            AddHandler findrecipebinding.Executed, AddressOf FindRecipe_Executed
            AddHandler findrecipebinding.CanExecute, AddressOf FindRecipe_CanExecute
            Me.CommandBindings.Add(findrecipebinding)
            Dim exportrecipebinding As New CommandBinding(mwCommands.ExportRecipe)
            AddHandler exportrecipebinding.Executed, AddressOf ExportRecipe_Executed
            AddHandler exportrecipebinding.CanExecute, AddressOf ExportRecipe_CanExecute
            Me.CommandBindings.Add(exportrecipebinding)
            Dim importrecipebinding As New CommandBinding(mwCommands.ImportRecipe)
            AddHandler importrecipebinding.Executed, AddressOf ImportRecipe_Executed
            AddHandler importrecipebinding.CanExecute, AddressOf ImportRecipe_CanExecute
            Me.CommandBindings.Add(importrecipebinding)
            Dim bulkrecipebinding As New CommandBinding(mwCommands.BulkRecipe)
            AddHandler bulkrecipebinding.Executed, AddressOf BulkRecipe_Executed
            AddHandler bulkrecipebinding.CanExecute, AddressOf BulkRecipe_CanExecute
            Me.CommandBindings.Add(bulkrecipebinding)
            Dim opencategorybinding As New CommandBinding(mwCommands.OpenCategory)
            AddHandler opencategorybinding.Executed, AddressOf OpenCategory_Executed
            AddHandler opencategorybinding.CanExecute, AddressOf OpenCategory_CanExecute
            Me.CommandBindings.Add(opencategorybinding)
            Dim openmeasurementunitbinding As New CommandBinding(mwCommands.OpenMeasurementUnit)
            AddHandler openmeasurementunitbinding.Executed, AddressOf OpenMeasurementUnit_Executed
            AddHandler openmeasurementunitbinding.CanExecute, AddressOf OpenMeasurementUnit_CanExecute
            Me.CommandBindings.Add(openmeasurementunitbinding)
            Dim openstorebinding As New CommandBinding(mwCommands.OpenStore)
            AddHandler openstorebinding.Executed, AddressOf OpenStore_Executed
            AddHandler openstorebinding.CanExecute, AddressOf OpenStore_CanExecute
            Me.CommandBindings.Add(openstorebinding)
            Dim opensettingsbinding As New CommandBinding(mwCommands.OpenSettings)
            AddHandler opensettingsbinding.Executed, AddressOf OpenSettings_Executed
            AddHandler opensettingsbinding.CanExecute, AddressOf OpenSettings_CanExecute
            Me.CommandBindings.Add(opensettingsbinding)
            Dim opentranslatebinding As New CommandBinding(mwCommands.OpenTranslate)
            AddHandler opentranslatebinding.Executed, AddressOf OpenTranslate_Executed
            AddHandler opentranslatebinding.CanExecute, AddressOf OpenTranslate_CanExecute
            Me.CommandBindings.Add(opentranslatebinding)
            Dim openrepingbinding As New CommandBinding(mwCommands.OpenRepIng)
            AddHandler openrepingbinding.Executed, AddressOf OpenRepIng_Executed
            AddHandler openrepingbinding.CanExecute, AddressOf OpenRepIng_CanExecute
            Me.CommandBindings.Add(openrepingbinding)
            Me.Focus()
        Catch exc As Exception
            ' The window is not whole, so the start stops (Application_Startup reads baderror).
            Application.baderror = True
            Beep()
            MsgBox(exc.Message, MsgBoxStyle.OkOnly, "Critical Error")
        End Try
    End Sub
    ''' <summary>
    ''' A start that failed writes no settings and does not touch conn.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If Application.baderror Then
            Exit Sub
        End If
        ' dialog is Object here, so close is late bound on each open window, including modeless
        ' ones such as the RecipeList from BulkRecipe_Executed.
        For Each dialog In System.Windows.Application.Current.Windows
            dialog.close
        Next
        My.Settings.mwposx = mw.Left
        My.Settings.mwposy = mw.Top
        My.Settings.mwwidth = mw.Width
        My.Settings.mwheight = mw.Height
        ' Settings are saved before the connection is closed, so a failure in conn.Close does not
        ' lose the window geometry.
        My.Settings.Save()
        conn.Close()
    End Sub
    ''' <summary>
    ''' Builds the ingredient dialog and, when ird.showdialog is set, shows it modally. The chosen
    ''' ingredient comes back in ird.ingr, which stays untouched if the dialog returns no
    ''' newingredientrec. When showdialog is False the dialog is built but not shown, and cidlg keeps
    ''' it.
    ''' </summary>
    Public Sub InitialiseIngredientDialog(ByRef ird As IngredientRD)
        ' Every call builds a new MaintainIngredients and replaces whatever cidlg held before.
        cidlg = New MaintainIngredients
        With cidlg
            'fill store list
            .store.ItemsSource = Shop.storelist
            .store.SelectedIndex = 0
            .PopulateStoreSectionList()
            .Owner = mw
            .ShowInTaskbar = False
            .WindowStyle = System.Windows.WindowStyle.ToolWindow
        End With
        ' From recipes the dialog opens in add mode for the typed name: picking and clearing are
        ' off, and the plural comes from GetPlural. DataContext is set to Nothing first so the
        ' bindings read the record again.
        If ird.calledfromrecipes Then
            cidlg.ingredientrec.ingredientname = ird.ingredientname
            cidlg.calledfromrecipes = True
            cidlg.addingredient.IsEnabled = True
            cidlg.ipick.IsEnabled = False
            cidlg.clearingredient.IsEnabled = False
            cidlg.ingredientrec.plural = GetPlural(cidlg.ingredientrec.ingredientname)
            cidlg.Grid1.DataContext = Nothing
            cidlg.Grid1.DataContext = cidlg.ingredientrec
            cidlg.EnableFields(True)
            cidlg.plural.Focus()
        End If
        If Not cidlg Is Nothing Then
            If ird.showdialog Then
                cidlg.ShowDialog()
                If Not cidlg.newingredientrec Is Nothing Then
                    ird.ingr = cidlg.newingredientrec
                End If
                ' cidlg is not cleared after the modal closes, unlike cmdlg in the
                ' measurement-unit dialog.
                ingdialogclosing = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Picker entry point: the new IngredientRD from the event runs through the dialog, and the
    ''' same local record, now perhaps with ingr filled, is handed back to the IPicker. A sender of
    ''' any other type fails the cast.
    ''' </summary>
    Public Sub InitialiseIngredientDialog(Sender As Object, e As RoutedPropertyChangedEventArgs(Of IngredientRD))
        Dim ird As IngredientRD = e.NewValue
        InitialiseIngredientDialog(ird)
        Dim ipick As IPicker = Sender
        ipick.ird = ird
    End Sub

    Public Sub InitialiseMeasurementUnitDialog(ByRef mrd As MuRD)
        ' cmdlg stays set while a dialog built with showdialog False is kept, and
        ' OpenMeasurementUnit_CanExecute disables that command for as long as it is set.
        cmdlg = New MaintainMeasurementUnits
        With cmdlg
            .Owner = mw
            .ShowInTaskbar = False
            .WindowStyle = System.Windows.WindowStyle.ToolWindow
        End With
        ' Recipes path: the name goes into mu and the plural into the text box, and both labels
        ' are built from them. If GetPlural returns "cups" for "cup", the labels read " cups
        ' converts to " and " cup converts to ".
        If mrd.calledfromrecipes Then
            cmdlg.mu.measurementunitname = mrd.measurementunitname
            cmdlg.calledfromrecipes = True
            cmdlg.mpick.IsEnabled = False
            cmdlg.add.IsEnabled = True
            cmdlg.update.IsEnabled = False
            cmdlg.delete.IsEnabled = False
            cmdlg.measurementunitplural.Text = GetPlural(cmdlg.mu.measurementunitname)
            cmdlg.uplabel.Content = " " & cmdlg.measurementunitplural.Text & " converts to "
            cmdlg.downlabel.Content = " " & cmdlg.mu.measurementunitname & " converts to "
            cmdlg.mpick.DataContext = Nothing
            cmdlg.mpick.DataContext = cmdlg.mu
        End If

        If mrd.showdialog Then
            cmdlg.mpick.SetFocus()
            cmdlg.ShowDialog()
            ' mrd.mur gets the dialog's own mu object, in whatever state the dialog left it,
            ' rather than a copy.
            If Not cmdlg.mu Is Nothing Then
                mrd.mur = cmdlg.mu
            End If
            ' Clearing cmdlg after the modal closes enables the OpenMeasurementUnit command again.
            cmdlg = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as the ingredient handler: the record from the event goes through the dialog
    ''' and back to the MPicker that raised it.
    ''' </summary>
    Public Sub InitialiseMeasurementUnitDialog(Sender As Object, e As RoutedPropertyChangedEventArgs(Of MuRD))
        Dim mrd As MuRD = e.NewValue
        InitialiseMeasurementUnitDialog(mrd)
        Dim mpick As MPicker = Sender
        mpick.mrd = mrd
    End Sub
    ''' <summary>
    ''' Answering Yes saves through the same path as the Save command, and a failed save cancels
    ''' the closing; answering No discards the changes.
    ''' </summary>
    Private Sub RibbonWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' After a failed start there is nothing to save, so no prompt is shown.
        If Application.baderror Then
            Exit Sub
        End If
        mw.messages.Text = ""
        If datahaschanged Then
            If MsgBox("You have unsaved data. Do you want to save?", MsgBoxStyle.YesNo, "Data was changed") = MsgBoxResult.Yes Then
                ' OpenMWObject returns False when the save fails, and e.Cancel then keeps the
                ' window open so the changes are not lost.
                If Not OpenMWObject(functiontype.fsave) Then e.Cancel = True
            End If
        End If
    End Sub
    Public Sub tvcategories_PreviewMouseDoubleClick(Sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' SelectedItem is cast straight to TreeViewItem, so the tree has to hold TreeViewItem
        ' objects. Without a selection, mr.AddCategory gets Nothing.
        Dim tvi As TreeViewItem = tvcategories.SelectedItem
        mr.AddCategory(tvi)
    End Sub
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Only the three failure codes stop the start, and they do so before InitFunctions runs. A
        ' cancelled migration sets baderror without a message. Any other code carries on.
        Dim result As Integer = InitMenuWiz()
        Select Case result
            Case initrc.dberror 'db error
                Application.baderror = True
                Beep()
                MsgBox("Database Error. MenuWiz cannot continue.", MsgBoxStyle.OkOnly, "Critical Error")
                Exit Sub
            Case initrc.migratecancelled
                Application.baderror = True
                Exit Sub
            Case initrc.migratefailed ' Upgrade error
                Application.baderror = True
                Beep()
                MsgBox("Upgrade failed.  Please restore your database and revert to old MenuWiz version", MsgBoxStyle.OkOnly, "Critical Error")
                Exit Sub
        End Select
        InitFunctions()
        symbgal.SelectedValue = "°C"
        Dim cat As Categories = categorieslist(0)

    End Sub
    ''' <summary>
    ''' Also used for Close, so saving and closing are offered only while a body is open.
    ''' </summary>
    Private Sub EndItem_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If appbodyopen Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub ImageItem_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' And evaluates both sides here. Both must hold: an open body and the recipe function.
        If appbodyopen And currentfunctionname = "recipe" Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    ''' <summary>
    ''' Handlers that only set CanExecute to True keep their commands enabled at all times.
    ''' </summary>
    Private Sub HelpItem_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OpenCategory_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OpenIngredient_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub MoveIngredients_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OptionsIngredients_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OpenMeasurementUnit_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Disabled while cmdlg holds a dialog, which InitialiseMeasurementUnitDialog clears only
        ' after a modal run.
        If Not cmdlg Is Nothing Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If
    End Sub
    Private Sub OpenSettings_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OpenTranslate_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OpenRepIng_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub OpenStore_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub BulkRecipe_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub DisplayRecipe_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub FindRecipe_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub MenuRecipe_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub ExportRecipe_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub ImportRecipe_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
    Private Sub SaveItem_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        OpenMWObject(functiontype.fsave)
    End Sub
    Private Sub CloseItem_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        OpenMWObject(functiontype.fclose)
    End Sub
    Private Sub ImageItem_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        OpenMWObject(functiontype.fimage)
    End Sub
    Private Sub HelpItem_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' The help topic follows the focused dialog when there is one. With focusdlg Nothing or
        ' "", the help for currentfunctionname is shown.
        Dim functionname As String = currentfunctionname
        If Not focusdlg Is Nothing And focusdlg <> "" Then
            functionname = focusdlg
        End If
        ShowHelp(functionname)
    End Sub
    Private Sub DisplayRecipe_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        DisplayRecipe(-1)
    End Sub
    Private Sub FindRecipe_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim fdlg As New FindDlg
        With fdlg
            .ShowInTaskbar = False
            .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        End With
    End Sub
    Private Sub ExportRecipe_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' ex is created only when it is Nothing, so running the command again while ex is set
        ' builds no second Export window.
        If ex Is Nothing Then
            ex = New Export
            With ex
                .Owner = mw
                .ShowInTaskbar = False
                .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
            End With
        End If
    End Sub

    Private Sub ImportRecipe_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim im As New Import
        With im
            .Owner = mw
            .ShowInTaskbar = False
            .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        End With
    End Sub
    Private Sub OpenCategory_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' cadlg points to the category dialog only while it is open modally, and is cleared
        ' afterwards.
        cadlg = New MtnCategories
        cadlg.ShowDialog()
        cadlg = Nothing
    End Sub
    Private Sub OpenIngredient_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Menu path: the dialog is shown in normal mode, not add mode, and the ingredient returned
        ' in ird.ingr is not used here.
        Dim ird As New IngredientRD
        ird.showdialog = True
        ird.calledfromrecipes = False
        InitialiseIngredientDialog(ird)
    End Sub
    Private Sub MoveIngredients_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim mlg As New MveIngLocs
        mlg.ShowDialog()
    End Sub
    Private Sub OptionsIngredients_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim oid As New BulkIngredients
    End Sub
    Private Sub OpenMeasurementUnit_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim mrd As New MuRD
        mrd.showdialog = True
        mrd.calledfromrecipes = False
        InitialiseMeasurementUnitDialog(mrd)
    End Sub
    Private Sub OpenSettings_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Unlike cadlg and csdlg, sedlg keeps its reference after the dialog closes.
        sedlg = New Settings
        sedlg.ShowDialog()
    End Sub
    Private Sub OpenStore_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        csdlg = New MtnShop
        csdlg.ShowDialog()
        csdlg = Nothing
    End Sub
    Private Sub BulkRecipe_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Show, not ShowDialog, so the list stays open next to the main window until Window_Closed
        ' closes it.
        Dim rlg As New RecipeList
        rlg.Show()
    End Sub
    Private Sub OpenTranslate_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim mtn As New MtnTrans
        mtn.ShowDialog()
    End Sub
    Private Sub OpenRepIng_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim rep As New RepIng
        rep.ShowDialog()
    End Sub
    Private Sub mainttemplate_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles mainttemplate.KeyDown
        ' Only a plain Ctrl is treated as a shortcut. Ctrl+S leaves datahaschanged alone, but
        ' Shift+A or Ctrl+Shift+A sets it, because Modifiers is then not exactly Control.
        If Keyboard.Modifiers = ModifierKeys.Control Then
            Exit Sub
        End If
        datahaschanged = True
    End Sub
    Private Sub templateitems_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles templateitems.ContextMenuOpening
        ' The items come from templateitemscat's menu and are all hidden first. Only
        ' delmenutemplate can show again: always outside template mode, and in template mode only
        ' if the clicked template is not the one open in mt.
        For Each itm As MenuItem In templateitemscat.ContextMenu.Items
            itm.Visibility = Visibility.Collapsed
            If itm.Name = "delmenutemplate" Then
                If currentfunctionname = "template" Then
                    If currentitemid <> mt.mn.templateid Then
                        itm.Visibility = Visibility.Visible
                    End If
                Else
                    itm.Visibility = Visibility.Visible
                End If
            End If
        Next
    End Sub
    Private Sub templateitems_SelectionChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles templateitems.SelectionChanged
        Dim template As mwTemplates = templateitems.SelectedItem
        ' A closing that is refused returns before the selection is cleared, so it stays as it
        ' was.
        If Not template Is Nothing Then
            ' An open body is closed first. If OpenMWObject(fclose) returns False, the template is not
            ' read and the selection is left as it was.
            If appbodyopen = True Then
                If Not OpenMWObject(functiontype.fclose) Then
                    Exit Sub
                End If
            End If
            mt.ReadSelectedTemplate(template)
        End If
        ' Clearing the selection lets the same template be picked again. The SelectionChanged this
        ' raises carries Nothing and skips the If.
        templateitems.SelectedItem = Nothing
    End Sub
    Private Sub templateitemscat_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles templateitemscat.MouseRightButtonUp

        ' Only a right-click on a template's TextBlock counts. Its text is matched by name, and
        ' the first template with that name sets currentitemid, which the context menu handler
        ' above compares.
        If Not e.OriginalSource.ToString = "System.Windows.Controls.TextBlock" Then
            Exit Sub
        End If
        Dim txt As TextBlock = e.OriginalSource
        If Not txt Is Nothing Then
            For Each tmp As mwTemplates In mwTemplates.templatelist
                If tmp.templatename = txt.Text Then
                    currentitemid = tmp.templateid
                    currentitemname = tmp.templatename
                    Exit Sub
                End If
            Next
        End If
    End Sub
    Private Sub templatelb_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles templatelb.ContextMenuOpening
        ' Every item starts hidden. An empty list shows only the first item. With no selected
        ' item, e.Handled stops the menu from opening.
        For Each itm In templatelb.ContextMenu.Items
            itm.Visibility = Visibility.Collapsed
        Next
        If Not templatelb.HasItems Then
            Dim menu As MenuItem = templatelb.ContextMenu.Items(0)
            menu.Visibility = Visibility.Visible
            Exit Sub
        End If
        Dim idx As Integer = GlobalData.mt.GetSelectedItem
        If idx = -1 Then
            e.Handled = True
            Exit Sub
        End If
        ' An item is shown when some contextmenutab entry has entrytype equal to the selected
        ' meal's templatetype and entryname equal to the item's Name. For example, an entry with
        ' entrytype equal to that meal's templatetype and entryname "delmeal" would make the item
        ' named delmeal visible.
        Dim menutype As String = mt.mn.templatemeallist.Item(templatelb.SelectedIndex).templatetype
        Dim imenu As MenuItem
        Dim cmname As String
        For Each imenu In templatelb.ContextMenu.Items
            cmname = imenu.Name
            For Each listem In contextmenutab
                If listem.entrytype = menutype And listem.entryname = cmname Then
                    imenu.Visibility = Visibility.Visible
                End If
            Next
        Next
    End Sub
End Class
