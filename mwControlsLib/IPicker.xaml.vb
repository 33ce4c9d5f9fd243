' An ingredient picker: typing more than two characters into inametb searches the shared
' Ingredient.ingredientlist and shows the matches in the hits list inside ingredientnamepopup.
' Arrow keys move the highlighted row, and Tab, Right, Return or a mouse click accepts one. When
' the text box loses keyboard focus, the typed text is looked up with IsIngredientInList and
' reported through the bubbling IngredientSelected routed event. When the name is unknown and
' AddNewIngredients is set, AddIngredient is raised first. The flags closethepopup and
' popupselectioninprogress coordinate the key, focus and mouse handlers, and the host must set ird
' before any of them report a result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cyreTia

Partial Public Class IPicker
  ''' <summary>
  ''' Carries every result out through the events; the control writes ingr, plural and the
  ''' AddIngredient fields into it but never creates it.
  ''' </summary>
  Public ird As DbCommon.IngredientRD
  ''' <summary>
  ''' Set True by PreviewKeyDown after a key accepts text. The following KeyUp for Return or Right
  ''' then skips the search, and LostFocus closes the popup. Set False whenever a search opens the
  ''' popup or the list is pressed.
  ''' </summary>
  Public closethepopup As Boolean = True
  ''' <summary>
  ''' True from a mouse press on hits until the button is released; while True, LostFocus skips the
  ''' lookup.
  ''' </summary>
  Private popupselectioninprogress As Boolean = False

  ''' <summary>
  ''' Registered without metadata, so the defaults are False, a zero Thickness and Nothing.
  ''' </summary>
  Public Shared ReadOnly IncludeNonIngredientsProperty As DependencyProperty = DependencyProperty.Register("IncludeNonIngredients", GetType(Boolean), GetType(IPicker))
  Public Shared ReadOnly IncludePluralsProperty As DependencyProperty = DependencyProperty.Register("IncludePlurals", GetType(Boolean), GetType(IPicker))
  Public Shared ReadOnly AddNewIngredientsProperty As DependencyProperty = DependencyProperty.Register("AddNewIngredients", GetType(Boolean), GetType(IPicker))
  Public Shared ReadOnly IngredientBorderProperty As DependencyProperty = DependencyProperty.Register("IngredientBorder", GetType(Thickness), GetType(IPicker))
  Public Shared ReadOnly IPickerIdProperty As DependencyProperty = DependencyProperty.Register("IPickerId", GetType(String), GetType(IPicker))
  ''' <summary>
  ''' All three events bubble; IngContextClicked passes the clicked menu item's name as both old and
  ''' new value.
  ''' </summary>
  Public Shared ReadOnly IngContextClickedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("IngContextClicked", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of String)), GetType(IPicker))
  Public Shared ReadOnly IngredientSelectedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("IngredientSelected", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD)), GetType(IPicker))
  Public Shared ReadOnly AddIngredientEvent As RoutedEvent = EventManager.RegisterRoutedEvent("AddIngredient", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD)), GetType(IPicker))

  ''' <summary>
  ''' The ingredient most recently accepted or resolved; replaced by clicks, accepting keys and the
  ''' focus-loss lookup.
  ''' </summary>
  Dim ingredientrec As New Ingredient
  ''' <summary>
  ''' Bound as hits.ItemsSource, so hits.SelectedIndex indexes straight into this list.
  ''' </summary>
  Dim ingredienthitlist As New List(Of Ingredient)

  Public Property IncludeNonIngredients As Boolean
    Get
      Return GetValue(IncludeNonIngredientsProperty)
    End Get
    Set(value As Boolean)
      SetValue(IncludeNonIngredientsProperty, value)
    End Set
  End Property

  Public Property IncludePlurals As Boolean
    Get
      Return GetValue(IncludePluralsProperty)
    End Get
    Set(value As Boolean)
      SetValue(IncludePluralsProperty, value)
    End Set
  End Property

  Public Property AddNewIngredients As Boolean
    Get
      Return GetValue(AddNewIngredientsProperty)
    End Get
    Set(value As Boolean)
      SetValue(AddNewIngredientsProperty, value)
    End Set
  End Property

  Public Property IngredientBorder As Thickness
    Get
      Dim t As Thickness
      Dim value As Object = GetValue(IngredientBorderProperty)
      ' Falls back to the default Thickness (all zero) when no value is present.
      If value Is Nothing Then
        Return t
      End If
      Return CType(value, Thickness)
    End Get
    Set(value As Thickness)
      SetValue(IngredientBorderProperty, value)
    End Set
  End Property

  Public Property IPickerId As String
    Get
      Return GetValue(IPickerIdProperty)
    End Get
    Set(value As String)
      SetValue(IPickerIdProperty, value)
    End Set
  End Property

  Public Custom Event IngredientSelected As RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD)
    AddHandler(value As RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD))
      Me.AddHandler(IngredientSelectedEvent, value)
    End AddHandler
    RemoveHandler(value As RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD))
      Me.RemoveHandler(IngredientSelectedEvent, value)
    End RemoveHandler
    RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD))
    End RaiseEvent
  End Event

  Public Custom Event AddIngredient As RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD)
    AddHandler(value As RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD))
      Me.AddHandler(AddIngredientEvent, value)
    End AddHandler
    RemoveHandler(value As RoutedPropertyChangedEventHandler(Of DbCommon.IngredientRD))
      Me.RemoveHandler(AddIngredientEvent, value)
    End RemoveHandler
    RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD))
    End RaiseEvent
  End Event

  Public Custom Event IngContextClicked As RoutedPropertyChangedEventHandler(Of String)
    AddHandler(value As RoutedPropertyChangedEventHandler(Of String))
      Me.AddHandler(IngContextClickedEvent, value)
    End AddHandler
    RemoveHandler(value As RoutedPropertyChangedEventHandler(Of String))
      Me.RemoveHandler(IngContextClickedEvent, value)
    End RemoveHandler
    RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
    End RaiseEvent
  End Event

  ''' <summary>
  ''' Only the text is cleared; the popup and the hit list are left as they are.
  ''' </summary>
  Sub Clear()
    inametb.Text = ""
  End Sub

  Sub SetFocus()
    inametb.Focus()
  End Sub

  ''' <summary>
  ''' Case-insensitively matches searchtext at the start of a name or right after a blank, skipping
  ''' noningredient = 1 entries unless IncludeNonIngredients is set. Returns the hit-list index of
  ''' the first start-of-name match, or -1. Example: "pep" over [Bell pepper, Pepper] with
  ''' IncludePlurals and a distinct plural gives hits [Bell pepper, Bell peppers, Pepper, Peppers]
  ''' and ci = 2.
  ''' </summary>
  Private Function SearchIngredientTable(searchtext As String) As Integer
    'returns the index in case we need to select an entry that is already searchtext matches the first, 
    'or the first word in an ingredient name
    Dim i As Integer
    Dim tind As Integer
    Dim ing As Ingredient
    Dim ci As Integer = -1
    Dim use As Boolean
    ingredienthitlist = New List(Of Ingredient)
    With Ingredient.ingredientlist
      For i = 0 To .Count - 1
        use = False ' Checking to see if this is a relevent hit 
        ing = .Item(i)
        If ing.noningredient = 1 And IncludeNonIngredients = False Then
          'skip this one
        Else
          ' IndexOf finds only the first occurrence, so the blank-prefixed search below catches
          ' names where an earlier mid-word hit hides a later word-start one.
          tind = ing.ingredientname.IndexOf(searchtext, StringComparison.CurrentCultureIgnoreCase)
          If tind <> -1 Then ' found the scring in the text somewhere
            If tind = 0 Then         ' at the beginning of the text
              use = True
              ' Only the first start-of-name hit is recorded; ci counts the plural rows already
              ' added.
              If ci = -1 Then ci = ingredienthitlist.Count
            ElseIf ing.ingredientname.IndexOf(" " & searchtext, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
              use = True   ' preceded by a blank
            End If
          End If
          If use Then ' Just a window dressing. We want to show the rep
            ing.displayname = ing.ingredientname
            ingredienthitlist.Add(ing)
            If IncludePlurals = True Then
              If ing.plural <> ing.ingredientname Then
                ' The plural gets its own row, so every hit after it shifts by one index.
                Dim ing1 As Ingredient = ing.Clone
                ing1.displayname = ing.plural
                ingredienthitlist.Add(ing1)
              End If
            End If
          End If
        End If
      Next
    End With
    Return ci
  End Function

  Private Sub inametb_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles inametb.ContextMenuOpening
    ' Any other IPickerId, Nothing included, hides every context-menu item.
    If IPickerId <> "Recipes" Then
      Dim cm As ContextMenu = inametb.ContextMenu
      Dim m As MenuItem
      For Each m In cm.Items
        m.Visibility = Visibility.Collapsed
      Next
    End If
  End Sub

  Private Sub inametb_GotFocus(sender As Object, e As RoutedEventArgs) Handles inametb.GotFocus
    If closethepopup = True Then Exit Sub
    closethepopup = False
  End Sub

  Private Sub inametb_KeyUp(sender As Object, e As KeyEventArgs) Handles inametb.KeyUp
    Dim dohide As Boolean = False
    Select Case e.Key
      ' At either end of the list, Up and Down fall through and rerun the search.
      Case Key.Down
        If hits.SelectedIndex < hits.Items.Count - 1 Then
          hits.SelectedIndex = hits.SelectedIndex + 1
          e.Handled = True
          Exit Sub
        End If
      Case Key.Up
        If hits.SelectedIndex > 0 Then
          hits.SelectedIndex = hits.SelectedIndex - 1
          e.Handled = True
          Exit Sub
        End If
      Case Key.Return, Key.Right
        ' The key-down handler has just accepted the text and closed the popup; keep it closed.
        If closethepopup Then Exit Sub
    End Select

    ' Searches only for three or more characters; "pe" closes the popup and clears the hits.
    If inametb.Text.Length > 2 Then
      Dim ci As Integer = SearchIngredientTable(inametb.Text)
      If ingredienthitlist.Count > 0 Then
        hits.ItemsSource = Nothing
        hits.ItemsSource = ingredienthitlist
        closethepopup = False
        ingredientnamepopup.IsOpen = True
        ' Preselects the first start-of-name hit, else the top row, so an accepting key in
        ' PreviewKeyDown takes that row.
        If ci > -1 Then
          hits.SelectedIndex = ci
        Else
          hits.SelectedIndex = 0
        End If
        dohide = True  ' set the trigger
      End If
    End If
    If Not dohide Then
      ingredientnamepopup.IsOpen = False  'Simply to preven the text pors from being covered
      hits.SelectedIndex = -1
      hits.ItemsSource = Nothing  ' no rows of an older search stay for Down and Tab to pick
    End If
  End Sub

  Private Sub IngredientContext_Click(sender As Object, e As RoutedEventArgs) Handles addingredientbefore.Click,
                                                                                      addingredientafter.Click,
                                                                                        deleteingredient.Click
    ' The menu item's Name (addingredientbefore, addingredientafter or deleteingredient) is what
    ' handlers use to tell the actions apart.
    Dim mi As MenuItem = sender
    Dim cstype As String = mi.Name
    Dim e1 As New RoutedPropertyChangedEventArgs(Of String)(cstype, cstype)
    e1.RoutedEvent = IngContextClickedEvent
    Me.RaiseEvent(e1)
    e.Handled = True
  End Sub

  Private Sub inametb_LostFocus(sender As Object, e As RoutedEventArgs) Handles inametb.LostKeyboardFocus
    ' After an accepting key, closes the popup and clears the highlight, then resets the flag.
    If closethepopup = True Then
      ingredientnamepopup.IsOpen = False
      closethepopup = False
      hits.SelectedIndex = -1
    End If

    ' Skipped while a list click is in progress, so the click's own focus change does not resolve
    ' partial text.
    If popupselectioninprogress = False Then
      If inametb.Text = "" Then Exit Sub
      ingredientnamepopup.IsOpen = False
      Dim rda As System.Windows.RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD)
      Dim rd As New DbCommon.returndata
      rd.searchstring = inametb.Text
      ' Fills rd.index (-1 when not found) and rd.plural; rd.searchstring is copied back into the
      ' text box on a hit.
      ingredientrec.IsIngredientInList(rd)
      If rd.index = -1 Then
        ingredientrec = New Ingredient
        ' The AddIngredient handler receives ird with the typed name and is expected to leave an
        ' ingredient in ird.ingr. An ingredientid of -1 afterwards means none was made, so the
        ' control beeps and takes focus back. IngredientSelected is still raised below.
        If Me.AddNewIngredients = True Then
          'here we check to see if the list needs a new item
          ird.showdialog = True
          ird.plural = 0
          ird.calledfromrecipes = True
          ird.ingredientname = inametb.Text
          ingredientrec.ingredientname = inametb.Text
          ird.ingr = ingredientrec
          rda = New RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD)(ird, ird)
          rda.RoutedEvent = AddIngredientEvent
          Me.RaiseEvent(rda)
          ingredientrec = ird.ingr
          If ingredientrec.ingredientid = -1 Then
            Beep()
            inametb.Focus()     'Force us back here to fill in this mandatory field. We just get a beep if we leave it empty without filling it in
          End If
        Else
          ' Without adding, the unknown name is passed on with ingredientid -1.
          ingredientrec.ingredientid = -1
          ingredientrec.ingredientname = inametb.Text
          ird.ingr = ingredientrec
        End If
        rda = New RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD)(ird, ird)
        rda.RoutedEvent = IngredientSelectedEvent
        Me.RaiseEvent(rda)
      Else
        ird.ingr = Ingredient.ingredientlist.Item(rd.index)
        If rd.plural = 1 Then       'Comes from the server as a 1 (yes plural) or 0 (yes singular)
          ' Maps 1 to -1 and anything else to 0.
          ird.plural = -1
        Else
          ird.plural = 0
        End If
        rda = New RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD)(ird, ird)
        rda.RoutedEvent = IngredientSelectedEvent
        Me.RaiseEvent(rda)

        inametb.Text = rd.searchstring
      End If
    End If
  End Sub

  Private Sub ipicker_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    inametb.BorderThickness = IngredientBorder
    ' Only a uniform border of 1 takes focus on load.
    If IngredientBorder = New Thickness(1) Then
      inametb.Focus()
    End If
  End Sub

  Private Sub hits_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles hits.MouseLeftButtonUp
    ' The hit list is the ItemsSource, so the selected index is valid for it.
    ingredientrec = ingredienthitlist.Item(hits.SelectedIndex)
    inametb.Text = ingredientrec.displayname
    ingredientnamepopup.IsOpen = False
    popupselectioninprogress = False
    inametb.Focus()   ' We set focus on the searchtext box here
    ' While IngredientSelected is raised, the text box holds the singular name; the display name
    ' is restored afterwards.
    inametb.Text = ingredientrec.ingredientname
    ird.ingr = ingredientrec
    Dim rda As New RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD)(ird, ird)
    rda.RoutedEvent = IngredientSelectedEvent
    Me.RaiseEvent(rda)
    inametb.Text = ingredientrec.displayname   'We set the inametb.Text field with the displayname so that the kayin handler wont rebuild the list
  End Sub

  Private Sub ingredientname_PreviewKeyDown(sender As Object, ByVal KeyboardEvent As System.Windows.Input.KeyEventArgs) Handles inametb.PreviewKeyDown
    ' Tab, Right and Return accept text.
    If KeyboardEvent.Key = Key.Tab OrElse KeyboardEvent.Key = Key.Right _
    OrElse KeyboardEvent.Key = Key.Return Then
      If hits.SelectedIndex = -1 Then    ' Nothing is selected
        ' With no highlighted row, the trimmed text is compared case-insensitively against each
        ' ingredient in list order, singular before plural, and the first match wins. Example: "
        ' tomatoes " matching a plural becomes that plural's spelling.
        inametb.Text = Trim(inametb.Text)
        ' We walk through the list to see if the entry is in the ingredientlist
        Dim brk As Boolean = False
        For Each i As Ingredient In Ingredient.ingredientlist
          If inametb.Text.ToLower = i.ingredientname.ToLower Then  ' We check the singular version first
            ingredientrec = i
            inametb.Text = ingredientrec.ingredientname
            brk = True
            Exit For
          ElseIf i.plural IsNot Nothing AndAlso inametb.Text.ToLower = i.plural.ToLower Then  ' Then the plural version
            ingredientrec = i
            inametb.Text = ingredientrec.plural
            brk = True
            Exit For
          End If
        Next
        If brk Then
          ingredientnamepopup.IsOpen = False
          hits.SelectedIndex = -1
          ' Leaving the key unhandled lets Tab move focus on, which triggers the LostFocus lookup.
          KeyboardEvent.Handled = False
        End If
      Else
        'an item is selected. Try to grab it
        ingredientrec = ingredienthitlist.Item(hits.SelectedIndex)
        inametb.Text = ingredientrec.displayname
        KeyboardEvent.Handled = False
      End If
      ingredientnamepopup.IsOpen = False
      hits.SelectedIndex = -1
      ' Stops the KeyUp that follows from reopening the popup, and tells LostFocus to close it.
      closethepopup = True
    End If
  End Sub

  Private Sub hits_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles hits.PreviewMouseLeftButtonDown
    ' Set on press so the focus change caused by clicking the popup skips the lookup;
    ' MouseLeftButtonUp clears it.
    popupselectioninprogress = True
    closethepopup = False
    e.Handled = False
  End Sub

End Class
