Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports cyreTia

''' <summary>
''' Prints the item in currentitemid, of the kind printcandidate names (DbCommon.printenum). It
''' reads the item through its own data-layer objects, so the editors (mr, mb, sl) are left
''' alone.
''' </summary>
Partial Public Class PrintDlg
    Private fd As New FlowDocument

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Left = My.Settings.prposx
        Top = My.Settings.prposy
        Owner = mw
        ShowInTaskbar = False
        WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        prmsg.Text = ""
        Dim ok As Boolean = False
        ' Several of the reads catch nothing, so a database error is caught here.
        Try
            Select Case printcandidate
                Case printenum.menu
                    ok = BuildMenu()
                Case printenum.recipe
                    ok = BuildRecipe()
                Case printenum.shoppinglist
                    ok = BuildShoppingList()
                Case printenum.cookinginstructions
                    ok = BuildCookingInstructions()
            End Select
        Catch ex As Exception
            prmsg.Text = ex.Message
        End Try
        If Not ok Then Beep()
        prprint.IsEnabled = ok
        prviewer.Document = fd
        ' Modal: New does not return until the window is closed.
        ShowDialog()

    End Sub

    Private Sub AddLine(ByVal text As String, ByVal size As Double, ByVal bold As Boolean, ByVal indent As Double)
        Dim p As New Paragraph
        p.Margin = New Thickness(25 + indent, 2, 10, 0)
        p.FontSize = size
        If bold Then p.FontWeight = FontWeights.Bold
        p.Inlines.Add(text)
        fd.Blocks.Add(p)
    End Sub

    Private Function BuildRecipe() As Boolean
        Dim re As New Recipes
        re.recipeheader = New Recipes.RecipeHead
        re.recipeheader.recipeid = CInt(currentitemid)
        If Not re.ReadRecipeComponents() Then
            prmsg.Text = DbCommon.dberrormsg
            Return False
        End If
        prheading.Content = "Print recipe " & re.recipeheader.recipename
        ' An image width of 0 leaves the image out; 0 people served keeps the recipe's own
        ' quantities.
        FormatRecipe(fd, re, If(My.Settings.printimages, 200, 0), 0)
        prmsg.Text = DbCommon.msg
        Return True
    End Function

    ''' <summary>
    ''' The menu's days, meals and recipes, read the way the menu editor opens a menu.
    ''' </summary>
    Private Function BuildMenu() As Boolean
        Dim pm As mwMenus = Nothing
        For Each m As mwMenus In mwMenus.menulist
            If m.menuid = CInt(currentitemid) Then
                pm = CType(m.Clone, mwMenus)
                Exit For
            End If
        Next
        If pm Is Nothing Then
            prmsg.Text = "Menu not found."
            Return False
        End If
        If Not pm.ReadMenuMeals() Then
            prmsg.Text = "Database error while reading menu meals. "
            Return False
        End If
        pm.BuildMenuList(pm.numberofdays, pm.startdate)
        prheading.Content = "Print menu " & pm.menuname
        AddLine(pm.menuname, 22, True, 0)
        AddLine("Number of people: " & pm.numberofpeople, 14, False, 0)
        For Each mv As MenuView In pm.MenuViewlist
            Select Case mv.listlevel
                Case mwMenus.levelno.lvldate
                    AddLine(mv.itemname, 16, True, 0)
                Case mwMenus.levelno.lvlmeal
                    AddLine(mv.itemname, 14, True, 20)
                Case Else
                    If mv.hardcopylocation <> "" Then
                        AddLine(mv.itemname & " (" & mv.hardcopylocation & ")", 14, False, 40)
                    Else
                        AddLine(mv.itemname, 14, False, 40)
                    End If
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' The list's items under their store sections, read the way the shopping list editor opens
    ''' a list; a ticked item is marked.
    ''' </summary>
    Private Function BuildShoppingList() As Boolean
        Dim psl As ShoppingList = Nothing
        For Each s As ShoppingList In ShoppingList.slist
            If s.slistid = CInt(currentitemid) Then
                psl = New ShoppingList With {.slistid = s.slistid, .slistfullname = s.slistfullname, .sliststoreid = s.sliststoreid}
                Exit For
            End If
        Next
        If psl Is Nothing Then
            prmsg.Text = "Shopping list not found."
            Return False
        End If
        For Each st As Shop In Shop.storelist
            If st.storeid = psl.sliststoreid Then psl.curstore = st
        Next
        If psl.curstore Is Nothing Then
            prmsg.Text = "The shopping list's store was not found."
            Return False
        End If
        If Not psl.ReadShoppingListItemsDB() OrElse Not psl.AddLocationInfo() Then
            prmsg.Text = psl.slmsg
            Return False
        End If
        psl.CreateShoppingItemsList()
        prheading.Content = "Print shopping list " & psl.slistfullname
        AddLine(psl.slistfullname, 22, True, 0)
        AddLine(psl.curstore.storename, 14, False, 0)
        Dim line As String
        ' Grouped by section in the order the sections first appear, as the editor's grid groups
        ' them.
        For Each section In psl.shoppingitemslist.GroupBy(Function(si) si.sectionname)
            AddLine(section.Key, 16, True, 0)
            For Each si As ShoppingList.ShoppingItem In section
                line = If(si.isselected = 1, "☑ ", "☐ ")
                If si.defaultquantity <> "" Then line &= si.defaultquantity & " "
                line &= si.ingredientname
                If si.preferredbrand <> "" Then line &= ", " & si.preferredbrand
                AddLine(line, 14, False, 20)
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' The saved cooking instructions' steps with their times.
    ''' </summary>
    Private Function BuildCookingInstructions() As Boolean
        Dim ci As New CookIns
        Dim found As Boolean = False
        For Each h As CiHeader In CookIns.cooklist
            If h.ciid = CInt(currentitemid) Then
                ci.ciheaderrec = h
                found = True
                Exit For
            End If
        Next
        If Not found Then
            prmsg.Text = "Cooking instructions not found."
            Return False
        End If
        ' ReadSelectedCookingInstructions returns True even on a failed read; cimsg tells.
        ci.ReadSelectedCookingInstructions()
        If ci.cimsg <> "" Then
            prmsg.Text = "Error reading Meal Preparation Activities. " & ci.cimsg
            Return False
        End If
        prheading.Content = "Print cooking instructions " & ci.ciheaderrec.cimealfullname
        AddLine(ci.ciheaderrec.cimealfullname, 22, True, 0)
        AddLine("Number Served: " & ci.ciheaderrec.cinoserved, 14, False, 0)
        Dim line As String
        For Each step1 As MealRecipeMethod In ci.mealmethods
            line = step1.servetime.ToShortTimeString & "   "
            If step1.recipename <> "" Then line &= step1.recipename & ": "
            AddLine(line & step1.description, 14, False, 0)
        Next
        Return True
    End Function

    Private Sub PrButtons_Click(sender As Object, e As RoutedEventArgs) Handles prprint.Click, prcancel.Click
        Select Case CType(sender, Button).Name
            Case "prprint"
                Dim pd As New System.Windows.Controls.PrintDialog
                If pd.ShowDialog() = True Then
                    ' The document leaves the viewer and is laid out as one column on the page.
                    prviewer.Document = Nothing
                    fd.PageWidth = pd.PrintableAreaWidth
                    fd.PageHeight = pd.PrintableAreaHeight
                    fd.ColumnWidth = pd.PrintableAreaWidth
                    fd.PagePadding = New Thickness(50)
                    pd.PrintDocument(CType(fd, IDocumentPaginatorSource).DocumentPaginator, prheading.Content.ToString)
                    Me.Close()
                End If
            Case "prcancel"
                Me.Close()
        End Select
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.prposx = CInt(Left)
        My.Settings.prposy = CInt(Top)
        My.Settings.Save()
        DbCommon.focusdlg = ""
    End Sub

    Private Sub Window_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        DbCommon.focusdlg = "print"
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("print")
    End Sub

End Class
