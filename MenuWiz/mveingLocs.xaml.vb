' Lets the user move ingredient locations between two sections of one store, with a section chosen
' on the left and one on the right. Choosing a store fills both section lists. Choosing a section
' loads its ingredients into the list box on its side. The move buttons shift the selected
' ingredients across in memory and set datahaschanged. Saving writes only the ingredients whose
' stored section differs from the side they now sit on. Every change of store or section, the
' Clear button and closing the window first go through HasDataChanged, so unsaved moves are
' offered for saving before the lists are replaced.
Imports cyreTia
Imports System.ComponentModel
Imports System.Windows.Controls
Partial Public Class MveIngLocs
    ''' <summary>
    ''' Used only to read the section list of the selected store; both section combo boxes bind to
    ''' its storesectionslist.
    ''' </summary>
    Private sh As New Shop
    Private store1 As Shop
    Private section1, section2 As Shop.StoreSection
    ''' <summary>
    ''' Set by a move and cleared by a save, by StoreSelected and by HasDataChanged.
    ''' </summary>
    Private datahaschanged As Boolean = False

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Me.Left = My.Settings.miposx
        Me.Top = My.Settings.miposy
        Me.Grid1.Background.Opacity = GlobalData.bgimageopacity
        Me.mvstore.ItemsSource = Shop.storelist
        Me.mvstore.Focus()
    End Sub

    Private Sub ClearIngredientLists()
        ' If a pending save fails, nothing is cleared and the moved ingredients stay on screen.
        If Not (HasDataChanged()) Then Exit Sub

        mvsection1.IsEnabled = True
        mvsection1.SelectedIndex = -1
        mvlb1.IsEnabled = True
        ' ItemsSource is set to Nothing before Items.Clear because WPF does not allow Items to be
        ' changed while ItemsSource is in use.
        mvlb1.ItemsSource = Nothing
        mvlb1.Items.Clear()
        mvsection2.IsEnabled = True
        mvsection2.SelectedIndex = -1
        mvlb2.IsEnabled = True
        mvlb2.ItemsSource = Nothing
        mvlb2.Items.Clear()

        section1 = Nothing
        section2 = Nothing

        mvradd.IsEnabled = False
        mvladd.IsEnabled = False
    End Sub
    Private Sub EnableButtons()
        ' Both sections must be loaded; until then the buttons keep their current state.
        If section1 Is Nothing Or section2 Is Nothing Then Exit Sub

        ' mvradd moves ingredients out of section1, so it needs something in section1 to move;
        ' mvladd does the same for section2.
        If section1.sectioningredientlist.Count > 0 Then
            mvradd.IsEnabled = True
        Else
            mvradd.IsEnabled = False
        End If

        If section2.sectioningredientlist.Count > 0 Then
            mvladd.IsEnabled = True
        Else
            mvladd.IsEnabled = False
        End If
    End Sub
    Private Function HasDataChanged() As Boolean

        If datahaschanged Then
            If MsgBox("Locations were moved between Sections. Do you want to save?", MsgBoxStyle.YesNo, "Locations were changed") = MsgBoxResult.Yes Then
                ' YES clicked -> Save changes
                If Not (SaveLocations()) Then Exit Function
            End If
        End If

        datahaschanged = False
        Return True
    End Function
    Private Sub MoveIngredientsLeft()
        Me.mvmsg.Text = ""
        ' The destination combo box must have a selection; the source items can only be selected
        ' once section2 has been loaded.
        If Me.mvsection1.SelectedIndex <> -1 Then
            Dim x As Integer
            Dim si As Shop.StoreSection.StoreSectionIngredient

            ' The loop runs from the last index down, so if removing an item from the bound list
            ' shrinks SelectedItems, the lower indices still point at items not yet moved.
            For x = Me.mvlb2.SelectedItems.Count - 1 To 0 Step -1
                si = CType(Me.mvlb2.SelectedItems(x), Shop.StoreSection.StoreSectionIngredient)
                section1.sectioningredientlist.Add(si)
                section2.sectioningredientlist.Remove(si)
            Next
            ' Both section combo boxes stay locked until a save or a clear, so SaveLocations still
            ' compares against the same pair of sections.
            Me.mvsection1.IsEnabled = False
            Me.mvsection2.IsEnabled = False
            datahaschanged = True
        End If
        EnableButtons()
    End Sub
    Private Sub MoveIngredientsRight()
        Me.mvmsg.Text = ""
        If Me.mvsection2.SelectedIndex <> -1 Then
            Dim x As Integer
            Dim si As Shop.StoreSection.StoreSectionIngredient

            For x = Me.mvlb1.SelectedItems.Count - 1 To 0 Step -1
                si = CType(Me.mvlb1.SelectedItems(x), Shop.StoreSection.StoreSectionIngredient)
                section2.sectioningredientlist.Add(si)
                section1.sectioningredientlist.Remove(si)
            Next
            Me.mvsection1.IsEnabled = False
            Me.mvsection2.IsEnabled = False
            datahaschanged = True
        End If
        EnableButtons()
    End Sub
    Private Sub Section1Selected()
        Me.mvmsg.Text = ""
        If Not (HasDataChanged()) Then Exit Sub

        ' This runs from both DropDownClosed and SelectionChanged, so one pick can reload the same
        ' section twice; with no pending moves, the second call goes through without a prompt.
        Me.section1 = CType(Me.mvsection1.SelectedItem, Shop.StoreSection)
        If section1 Is Nothing Then Exit Sub

        section1.ReadSelectedIngredientLocations()
        Me.mvlb1.ItemsSource = section1.sectioningredientlist
    End Sub
    Private Sub Section2Selected()
        Me.mvmsg.Text = ""
        If Not (HasDataChanged()) Then Exit Sub

        Me.section2 = CType(Me.mvsection2.SelectedItem, Shop.StoreSection)
        If section2 Is Nothing Then Exit Sub

        section2.ReadSelectedIngredientLocations()
        Me.mvlb2.ItemsSource = section2.sectioningredientlist
    End Sub
    Private Sub StoreSelected()
        Me.mvmsg.Text = ""
        If Not (HasDataChanged()) Then Exit Sub

        store1 = CType(Me.mvstore.SelectedItem, Shop)
        Me.mvlb1.ItemsSource = Nothing
        Me.mvlb1.Items.Clear()
        Me.mvlb2.ItemsSource = Nothing
        Me.mvlb2.Items.Clear()

        If Not (store1 Is Nothing) Then
            ' The second argument is passed as False; its meaning is defined in Shop.
            sh.ReadStoreSections(store1.storeid, False)
            Me.mvsection1.ItemsSource = sh.storesectionslist
            Me.mvsection2.ItemsSource = sh.storesectionslist
        End If

        datahaschanged = False
        Me.mvsection1.IsEnabled = True
        Me.mvsection2.IsEnabled = True
        Me.mvsection1.Focus()
    End Sub
    Private Function SaveLocations() As Boolean
        Dim si As Shop.StoreSection.StoreSectionIngredient

        If Not (datahaschanged) Then Return True

        ' A moved ingredient still carries its old storesectionid, which is how it is found. After
        ' its row is updated, the id is copied onto it so that a later save skips it.
        For Each si In section1.sectioningredientlist
            If si.storesectionid <> section1.storesectionid Then
                If Not (section1.UpdateIngredientLocation(si)) Then
                    Me.mvmsg.Text = "Error updating new section."
                    Beep()
                    ' Exiting here returns False. Ingredients already written stay updated, and
                    ' the flag stays set so the rest can be saved again.
                    Exit Function
                End If
                si.storesectionid = section1.storesectionid
            End If
        Next
        For Each si In section2.sectioningredientlist
            If si.storesectionid <> section2.storesectionid Then
                If Not (section2.UpdateIngredientLocation(si)) Then
                    Me.mvmsg.Text = "Error updating new section."
                    Beep()
                    Exit Function
                End If
                si.storesectionid = section2.storesectionid
            End If
        Next

        Me.mvmsg.Text = "Section changes updated successfully."
        datahaschanged = False
        Me.mvsection1.IsEnabled = True
        Me.mvsection2.IsEnabled = True

        Return True
    End Function

#Region "Events"
    Private Sub help_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("movelocs")
    End Sub
    Private Sub mvbuttons_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mvradd.Click, mvladd.Click, mvsave.Click, mvclear.Click, mvcancel.Click
        ' The button is identified by its XAML Name, so renaming a button in the markup breaks
        ' this dispatch.
        Dim btnname As String = CType(sender, Button).Name

        Select Case btnname
            Case "mvradd"
                MoveIngredientsRight()
            Case "mvladd"
                MoveIngredientsLeft()
            Case "mvsave"
                SaveLocations()
            Case "mvclear"
                ClearIngredientLists()
            Case "mvcancel"
                Me.Close()
        End Select
    End Sub
    Private Sub mvsection_DropDownClosed(sender As Object, e As System.EventArgs) Handles mvsection1.DropDownClosed, mvsection2.DropDownClosed
        Dim sectionname As String = CType(sender, ComboBox).Name

        Select Case sectionname
            Case "mvsection1"
                Section1Selected()
            Case "mvsection2"
                Section2Selected()
        End Select

        EnableButtons()
    End Sub
    Private Sub mvsection_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles mvsection1.SelectionChanged, mvsection2.SelectionChanged
        Dim sectionname As String = CType(sender, ComboBox).Name

        Select Case sectionname
            Case "mvsection1"
                Section1Selected()
            Case "mvsection2"
                Section2Selected()
        End Select

        EnableButtons()
    End Sub
    Private Sub mvstore_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles mvstore.SelectionChanged
        StoreSelected()
    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' When saving fails, closing is cancelled, so the moves stay on screen to be saved again.
        If Not (HasDataChanged()) Then
            ' HasDataChanged returns False only when the user chose to save and the save failed.
            e.Cancel = True
            Exit Sub
        End If
        'Save the current location into the settings object 
        My.Settings.miposx = CInt(Me.Left)
        My.Settings.miposy = CInt(Me.Top)
        My.Settings.Save()
    End Sub
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Selecting the first store raises mvstore_SelectionChanged, which fills both section
        ' lists at startup.
        Me.mvstore.SelectedIndex = 0
        Me.mvstore.Focus()
    End Sub
#End Region

End Class
