' Lets the user pick a measurement unit from the shared MeasurementUnit.measurementunitlist by
' typing into a text box, while a popup list shows the matches and is rebuilt as the user types.
' Each key release runs SearchMeasurementUnitTable and binds its hit list to the popup. The arrow
' keys move the highlight, and a click, Tab, Right or Return takes a row. When the box loses
' keyboard focus, the typed text is looked up in the unit list and the outcome is reported through
' the bubbling MuSelected event; when unknown units may be added, AddMu is raised first. The flags
' closethepopup and popupselectioninprogress carry state between these handlers, and mrd is the
' record that every MuSelected and AddMu event carries.
Imports cyreTia
Imports cyreTia.DbCommon
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MPicker
    Inherits UserControl

#Region "variables"
    ''' <summary>
    ''' Set after Tab, Right or Return takes a choice, so the release of that key does not reopen
    ''' the popup. It is cleared on GotFocus and on the next LostKeyboardFocus, so until then key
    ''' releases run no search.
    ''' </summary>
    Private closethepopup As Boolean
    ''' <summary>
    ''' True from mouse down on the hit list until the click completes, so the focus loss caused by
    ''' the click does not try to resolve the text.
    ''' </summary>
    Dim popupselectioninprogress As Boolean = False
    ''' <summary>
    ''' Last unit chosen or resolved here; SearchMeasurementUnitTable declares its own local of the
    ''' same name.
    ''' </summary>
    Private mu As MeasurementUnit
    ''' <summary>
    ''' Rows of the latest search, bound to hits; Nothing until the first search runs.
    ''' </summary>
    Dim measurementunithitlist As List(Of MeasurementUnit)
    ''' <summary>
    ''' Record passed to MuSelected and AddMu handlers; its fields are overwritten before each
    ''' raise.
    ''' </summary>
    Public mrd As MuRD
#End Region

#Region "properties"
    ''' <summary>
    ''' Registered without metadata, so it defaults to False. When True, each hit whose plural
    ''' differs from its name gets a second row showing the plural.
    ''' </summary>
    Public Shared ReadOnly IncludePluralsProperty As DependencyProperty = _
        DependencyProperty.Register("IncludePlurals", GetType(Boolean), GetType(MPicker))
    Public Property IncludePlurals() As Boolean
        Get
            Return GetValue(IncludePluralsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IncludePluralsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' When True, an unknown unit name on focus loss raises AddMu instead of passing an unsaved
    ''' unit straight to MuSelected.
    ''' </summary>
    Public Shared ReadOnly AddNewMusProperty As DependencyProperty = _
        DependencyProperty.Register("AddNewMus", GetType(Boolean), GetType(MPicker))
    Public Property AddNewMus() As Boolean
        Get
            Return GetValue(AddNewMusProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AddNewMusProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MuBorderProperty As DependencyProperty = _
    DependencyProperty.Register("MuBorder", GetType(Thickness), GetType(MPicker))
    Public Property MuBorder() As Thickness
        Get
            Return GetValue(MuBorderProperty)
        End Get
        Set(ByVal value As Thickness)
            SetValue(MuBorderProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Only the value "Recipes" leaves the context menu items visible; any other value, including
    ''' the unset default, hides them.
    ''' </summary>
    Public Shared ReadOnly MPickerIdProperty As DependencyProperty = _
    DependencyProperty.Register("MPickerId", GetType(String), GetType(MPicker))
    Public Property MPickerId() As String
        Get
            Return GetValue(MPickerIdProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MPickerIdProperty, value)
        End Set
    End Property
#End Region

#Region "events"

    Public Shared ReadOnly IngContextClickedEvent As RoutedEvent = _
    EventManager.RegisterRoutedEvent("IngContextClicked", _
    RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of String)), GetType(MPicker))

    Public Shared ReadOnly MuSelectedEvent As RoutedEvent = _
    EventManager.RegisterRoutedEvent("MuSelected", _
    RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of MuRD)), GetType(MPicker))

    Public Shared ReadOnly AddMuEvent As RoutedEvent = _
    EventManager.RegisterRoutedEvent("AddMu", _
    RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of MuRD)), GetType(MPicker))

    ''' <summary>
    ''' The RaiseEvent blocks are empty because these events are raised through the control's
    ''' RaiseEvent method with args that carry the registered RoutedEvent, not through a VB
    ''' RaiseEvent statement.
    ''' </summary>
    Public Custom Event MuSelected As RoutedPropertyChangedEventHandler(Of MuRD)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of MuRD))
            MyBase.AddHandler(MuSelectedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of MuRD))
            MyBase.RemoveHandler(MuSelectedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of MuRD))
        End RaiseEvent
    End Event

    Public Custom Event AddMu As RoutedPropertyChangedEventHandler(Of MuRD)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of MuRD))
            MyBase.AddHandler(AddMuEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of MuRD))
            MyBase.RemoveHandler(AddMuEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of MuRD))
        End RaiseEvent
    End Event

    Public Custom Event IngContextClicked As RoutedPropertyChangedEventHandler(Of String)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of String))
            MyBase.AddHandler(IngContextClickedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of String))
            MyBase.RemoveHandler(IngContextClickedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of String))
        End RaiseEvent
    End Event
#End Region

    ''' <summary>
    ''' Resets the held unit and the text without raising any event; mrd keeps its last contents.
    ''' </summary>
    Sub Clear()
        mu = New MeasurementUnit
        mnametb.Text = ""
    End Sub

#Region "mnametb - measurement unit name contextmenu"

    Private Sub hits_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles hits.MouseLeftButtonUp
        ' This index is only valid because hits.ItemsSource is measurementunithitlist, so rows and
        ' list entries line up. A click on no row (blank area, no row preselected) picks nothing.
        If hits.SelectedIndex = -1 Then
            popupselectioninprogress = False
            mnametb.Focus()
            Exit Sub
        End If
        mu = measurementunithitlist(hits.SelectedIndex)
        mnametb.Text = mu.measurementunitdisplay
        measurementunitnamepopup.IsOpen = False
        popupselectioninprogress = False
        mnametb.Focus()
        ' Handlers of MuSelected see the unit's name in the box. Afterwards the row's display
        ' text, which may be the plural, is put back.
        mnametb.Text = mu.measurementunitname
        mrd.mur = mu
        ' A plural row is a clone whose display holds the plural, so a display that differs from
        ' the name marks it. For example, picking the cups row of cup gives plural 1.
        If mu.measurementunitdisplay = mu.measurementunitname Then
            mrd.plural = 0
        Else
            mrd.plural = 1
        End If
        Dim args As New RoutedPropertyChangedEventArgs(Of MuRD)(mrd, mrd)
        args.RoutedEvent = MPicker.MuSelectedEvent
        Me.RaiseEvent(args)
        mnametb.Text = measurementunithitlist(hits.SelectedIndex).measurementunitdisplay
    End Sub

    ''' <summary>
    ''' Runs before the list takes focus, so the text box's LostKeyboardFocus that follows sees the
    ''' flag and exits early.
    ''' </summary>
    Private Sub hits_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles hits.PreviewMouseLeftButtonDown
        popupselectioninprogress = True
        closethepopup = False
    End Sub

    Private Sub measurementunitname_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnametb.GotFocus
        closethepopup = False
    End Sub

    Private Sub measurementunitname_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mnametb.KeyUp
        Dim foundmatch As Boolean = False
        If closethepopup Then
            Exit Sub
        End If
        ' At the first or last row, the arrow key falls through to a fresh search instead of
        ' moving the highlight.
        Select Case e.Key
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
        End Select

        ' Searching starts at two characters; shorter text closes the popup and drops the rows.
        If mnametb.Text.Length > 1 Then
            Dim selectedindex As Integer = SearchMeasurementUnitTable(mnametb.Text)
            If measurementunithitlist.Count > 0 Then
                closethepopup = False
                ' The list is unbound and then rebound to the hit list just built. A row is
                ' highlighted only when some name starts with the text.
                hits.ItemsSource = Nothing
                hits.ItemsSource = measurementunithitlist
                measurementunitnamepopup.IsOpen = True
                If selectedindex > -1 Then
                    hits.SelectedIndex = selectedindex
                End If
                foundmatch = True
            End If
        End If

        If foundmatch = False Then
            measurementunitnamepopup.IsOpen = False
            hits.SelectedIndex = -1
            hits.ItemsSource = Nothing  ' no rows of an older search stay for Down and Tab to pick
        End If

    End Sub

    Private Sub measurementunitname_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnametb.LostKeyboardFocus
        Dim args As RoutedPropertyChangedEventArgs(Of MuRD)
        ' Finishes the close started by Tab, Right or Return in PreviewKeyDown.
        If closethepopup Then
            measurementunitnamepopup.IsOpen = False
            closethepopup = False
            hits.SelectedIndex = -1
        End If

        If popupselectioninprogress Then  'ignore focus change if selection was made in the popup list
            Exit Sub
        End If

        ' An empty box raises no event.
        If mnametb.Text = "" Then
            Exit Sub
        End If

        measurementunitnamepopup.IsOpen = False

        ' IsMeasurementUnitInList fills ri.index and ri.plural; an index of -1 means the text
        ' matched no unit in the list.
        Dim ri As New returndata
        ri.searchstring = mnametb.Text
        MeasurementUnit.IsMeasurementUnitInList(ri)
        If ri.index = -1 Then
            mu = New MeasurementUnit
            ' mrd.mur is read back after the AddMu handlers run. An id of -1 there means no unit
            ' was added, so the box keeps focus and MuSelected is not raised.
            If AddNewMus = True Then
                mrd.showdialog = True
                mrd.plural = 0
                mrd.calledfromrecipes = True
                mrd.measurementunitname = mnametb.Text
                mu.measurementunitname = mnametb.Text
                mrd.mur = mu
                args = New RoutedPropertyChangedEventArgs(Of MuRD)(mrd, mrd)
                args.RoutedEvent = MPicker.AddMuEvent
                Me.RaiseEvent(args)
                mu = mrd.mur
                If mu.measurementunitid = -1 Then
                    Beep()
                    mnametb.Focus()
                    Exit Sub
                End If
            Else
                ' Without AddNewMus, the unknown name goes out as an unsaved unit with id -1.
                mu.measurementunitid = -1
                mu.measurementunitname = mnametb.Text
                mrd.mur = mu
            End If
            args = New RoutedPropertyChangedEventArgs(Of MuRD)(mrd, mrd)
            args.RoutedEvent = MPicker.MuSelectedEvent
            Me.RaiseEvent(args)
        Else
            mrd.mur = MeasurementUnit.measurementunitlist(ri.index)
            If ri.plural = 1 Then
                mrd.plural = 1
            Else
                mrd.plural = 0
            End If
            args = New RoutedPropertyChangedEventArgs(Of MuRD)(mrd, mrd)
            args.RoutedEvent = MPicker.MuSelectedEvent
            Me.RaiseEvent(args)
            mnametb.Text = ri.searchstring
        End If
    End Sub

    Private Sub mnametb_ContextMenuOpening(ByVal sender As System.Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles mnametb.ContextMenuOpening
        ' The menu still opens, but for any picker other than Recipes every item is collapsed.
        ' Each item is cast to MenuItem.
        If MPickerId <> "Recipes" Then
            Dim cm As ContextMenu = Me.mnametb.ContextMenu
            For Each m As MenuItem In cm.Items
                m.Visibility = Visibility.Collapsed
            Next
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The three menu items share this handler. Listeners tell them apart by the item's Name, which
    ''' is sent as both old and new value, and Handled stops the Click from bubbling further.
    ''' </summary>
    Private Sub IngredientContext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles deleteingredient.Click, addingredientafter.Click, addingredientbefore.Click
        Dim menuname As String = CType(sender, MenuItem).Name
        Dim args As New RoutedPropertyChangedEventArgs(Of String)(menuname, menuname)
        args.RoutedEvent = MPicker.IngContextClickedEvent
        Me.RaiseEvent(args)
        e.Handled = True
    End Sub

    Private Sub measurementunitname_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles mnametb.PreviewKeyDown
        Select Case e.Key
            Case Key.Tab, Key.Right, Key.Return
                ' With nothing highlighted, the trimmed text is compared case-insensitively with
                ' each unit's name and then its plural, in list order. A match replaces the text
                ' with the stored casing, so CUPS becomes cups.
                If hits.SelectedIndex = -1 Then    'tabbing into control without selection
                    mnametb.Text = Trim(mnametb.Text)
                    Dim foundmatch As Boolean = False
                    For Each muitem As MeasurementUnit In MeasurementUnit.measurementunitlist
                        If mnametb.Text.ToLower = muitem.measurementunitname.ToLower Then
                            mu = muitem
                            mnametb.Text = mu.measurementunitname
                            foundmatch = True
                            Exit For
                        ElseIf mnametb.Text.ToLower = muitem.measurementunitplural.ToLower Then
                            mu = muitem
                            mnametb.Text = mu.measurementunitplural
                            foundmatch = True
                            Exit For
                        End If
                    Next

                    If foundmatch Then
                        measurementunitnamepopup.IsOpen = False
                        hits.SelectedIndex = -1
                        e.Handled = False
                    End If
                Else
                    ' A highlighted row wins over the typed text, and its display text goes into
                    ' the box.
                    mnametb.Text = measurementunithitlist(hits.SelectedIndex).measurementunitdisplay
                    mu = measurementunithitlist(hits.SelectedIndex)
                    e.Handled = False
                End If
                ' The key is not marked handled here, so Tab still moves focus and the focus-loss
                ' handler then reports the unit.
                measurementunitnamepopup.IsOpen = False
                hits.SelectedIndex = -1
                ' Stops the release of this same key from running a new search.
                closethepopup = True
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the hit list from units whose name contains searchtext, ignoring case in the
    ''' current culture. It returns the hit-list index of the first name that starts with the text,
    ''' or -1 if none does. With units teacup and cup in that order, plurals on and the text cup,
    ''' the rows are teacup, teacups, cup and cups, and the result is 2.
    ''' </summary>
    Public Function SearchMeasurementUnitTable(ByVal searchtext As String) As Integer
        Dim ip As Integer
        measurementunithitlist = New List(Of MeasurementUnit)
        Dim lreturn As Integer
        Dim mu As MeasurementUnit
        lreturn = -1
        For i As Integer = 0 To MeasurementUnit.measurementunitlist.Count - 1
            mu = MeasurementUnit.measurementunitlist(i)
            ip = mu.measurementunitname.IndexOf(searchtext, StringComparison.CurrentCultureIgnoreCase)
            If ip <> -1 Then
                ' Display is written on the shared unit itself; only plural rows are clones, so
                ' that they can show a different text.
                mu.measurementunitdisplay = mu.measurementunitname
                measurementunithitlist.Add(mu)
                If lreturn = -1 And ip = 0 Then
                    lreturn = measurementunithitlist.Count - 1
                End If
                ' Only name matches add rows. A plural that contains the text adds nothing unless
                ' the name matches too.
                If IncludePlurals Then
                    If mu.measurementunitplural <> mu.measurementunitname Then
                        Dim pmu As MeasurementUnit = mu.Clone
                        pmu.measurementunitdisplay = mu.measurementunitplural
                        measurementunithitlist.Add(pmu)
                    End If
                End If
            End If
        Next
        Return lreturn
    End Function

#End Region

    Public Sub SetFocus()
        mnametb.Focus()
    End Sub

    Private Sub mpicker_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The border is applied once at load. Later changes to MuBorder do not reach the
        ' text box.
        Me.mnametb.BorderThickness = MuBorder
    End Sub
End Class
