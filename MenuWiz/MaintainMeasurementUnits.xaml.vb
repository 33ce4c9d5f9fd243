' Lets the user add, edit and delete measurement units, each with optional "up" and "down"
' conversions made of a source quantity, a target quantity and a linked unit. Picking a unit in
' mpick runs ProcessSelectedMu, which clones it into the working field mu and fills the dialog. A
' name that is not yet a unit (id -1) enables Add, and an existing unit enables Update and Delete.
' Each button path runs VerifyFields, then BuildMuRec copies the controls into mu before the
' database call, and the shared MeasurementUnitList is brought in line. The up and down pickers
' set muup and mudown, which are read when the record is checked and built, and the window bounds
' are restored in the constructor and saved on close.
Option Explicit On


Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports cyreTia

''' <summary>
''' Interaction logic for MaintainMeasurementUnits.xaml
''' </summary>
Partial Public Class MaintainMeasurementUnits

    ''' <summary>
    ''' When True, a successful Add closes the window instead of clearing it, and Cancel marks mu
    ''' with id -1 before closing.
    ''' </summary>
    Public calledfromrecipes As Boolean
    ''' <summary>
    ''' Set by AddNewMeasurementUnit to the list count taken just before the insert, which is the
    ''' index an appended unit would get; -1 until then.
    ''' </summary>
    Public measurementunitindex As Integer = -1
    ''' <summary>
    ''' Working copy of the unit being edited: ProcessSelectedMu replaces it with a clone of the
    ''' picked unit, BuildMuRec fills it from the controls and the database calls act on it.
    ''' </summary>
    Public mu As MeasurementUnit
    Public muup As MeasurementUnit ' measurement unit pointed to by qty up arrow,
    ''' <summary>
    ''' Target unit of the down conversion; its id goes into mudownid, and Nothing or an empty name
    ''' counts as no down unit.
    ''' </summary>
    Public mudown As MeasurementUnit

    ''' <summary>
    ''' Restores the last window bounds, which Window_Closing writes back.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Left = My.Settings.muposx
        Me.Top = My.Settings.muposy
        Me.Width = My.Settings.muwidth
        Me.Height = My.Settings.muheight

        mw.messages.Text = ""

        ' Starts with an empty unit so the Cancel path can set its id even when nothing has been
        ' picked yet.
        mu = New cyreTia.MeasurementUnit
    End Sub
    ''' <summary>
    ''' Relies on mu already holding the picked name, set by ProcessSelectedMu for a new name, and
    ''' VerifyFields trims that name in place through ByRef. Returns 0 once the insert succeeds, or
    ''' -1 on a validation or database failure.
    ''' </summary>
    Private Function AddNewMeasurementUnit() As Integer
        ' name field is verified by looking in the list.
        ' returns -1 on error

        Dim temp As Integer
        Dim ret As Integer

        temp = VerifyFields(mu.measurementunitname)
        If (temp <> -1) Then
            BuildMuRec(mu.measurementunitname)
            ' Taken before the insert, so with 12 units in the list it becomes 12, the position of
            ' an appended item.
            Me.measurementunitindex = MeasurementUnit.MeasurementUnitList.Count
            ret = mu.InsertNewMeasurementUnit
            If ret = -1 Then
                mumsg.Text = "Database error.  Measurement Unit not added."
                Beep()
            Else
                mumsg.Text = "Measurement Unit added successfully."
                Return temp
            End If
        End If

        Return -1

    End Function
    ''' <summary>
    ''' Copies the dialog into mu. Blank quantity boxes become "", and because a VB string compared
    ''' with Nothing or with "" matches both, the differing tests here behave alike. A linked unit
    ''' id of 0 means no link: it is used when no up or down unit was chosen or the chosen one has
    ''' an empty name.
    ''' </summary>
    Private Sub BuildMuRec(ByVal mname As String)

        mu.measurementunitname = Trim(mname)
        mu.measurementunitplural = Trim(measurementunitplural.Text)

        If sqtyup.Text = Nothing Then
            mu.sourceqtyup = ""
        Else
            mu.sourceqtyup = sqtyup.Text
        End If

        If tqtyup.Text = Nothing Then
            mu.targetqtyup = ""
        Else
            mu.targetqtyup = tqtyup.Text
        End If

        ' muup is Nothing before any selection and an unnamed blank unit after ProcessSelectedMu
        ' resets it; both cases give 0.
        If muup Is Nothing Then
            mu.muupid = 0
        Else
            If muup.measurementunitname = "" Then
                mu.muupid = 0
            Else
                mu.muupid = muup.measurementunitid
            End If

        End If

        If sqtydown.Text = Nothing Then
            mu.sourceqtydown = ""
        Else
            mu.sourceqtydown = sqtydown.Text
        End If

        If tqtydown.Text = "" Then
            mu.targetqtydown = ""
        Else
            mu.targetqtydown = tqtydown.Text
        End If

        If mudown Is Nothing Then
            mu.mudownid = 0
        Else
            If mudown.measurementunitname = "" Then
                mu.mudownid = 0
            Else
                mu.mudownid = mudown.measurementunitid
            End If

        End If

    End Sub
    ''' <summary>
    ''' Passing newname.Text ByRef lets VerifyFields write the trimmed name back into the box before
    ''' BuildMuRec reads it. On success this returns the list count, which callers only compare with
    ''' -1.
    ''' </summary>
    Private Function ChangeMeasurementUnit() As Integer
        ' name field is verified by looking in the list.
        ' returns -1 on error

        Dim temp As Integer
        Dim ret As Integer

        temp = VerifyFields(newname.Text)

        If (temp <> -1) Then
            BuildMuRec(newname.Text)

            temp = MeasurementUnit.MeasurementUnitList.Count
            ret = mu.UpdateExistingMeasurementUnit
            If ret = -1 Then
                mumsg.Text = "Database error.  Measurement Unit not updated."
                Beep()
            Else
                ' The list entry with the same id is replaced by mu itself rather than a copy, so
                ' the list shows the update without a reload.
                For i = 0 To MeasurementUnit.MeasurementUnitList.Count - 1
                    If MeasurementUnit.MeasurementUnitList(i).measurementunitid = mu.measurementunitid Then
                        MeasurementUnit.MeasurementUnitList(i) = mu
                        Exit For
                    End If
                Next
                mumsg.Text = "Measurement Unit updated successfully."
                Return temp
            End If

        End If

        Return -1
    End Function
    ''' <summary>
    ''' Resets the controls to the pick-a-unit state. mu, muup and mudown are left as they are and
    ''' get replaced on the next selection.
    ''' </summary>
    Private Sub ClearDialog()
        measurementunitplural.Text = ""
        add.IsEnabled = False
        delete.IsEnabled = False
        update.IsEnabled = False
        mpick.IsEnabled = True
        mpick.Clear()
        upmpick.Clear()
        downmpick.Clear()

        sqtyup.Text = ""
        sqtydown.Text = ""
        tqtyup.Text = ""
        tqtydown.Text = ""

        newname.Visibility = System.Windows.Visibility.Collapsed
        nnlabel.Visibility = System.Windows.Visibility.Collapsed

        mpick.Focus()
    End Sub
    ''' <summary>
    ''' Refuses to delete a unit that recipes still use, asks for confirmation, deletes the unit
    ''' from the database and then drops the matching entry from MeasurementUnitList. Returns True
    ''' only when the delete went through.
    ''' </summary>
    Private Function DeleteMeasurementUnit() As Boolean

        Dim i As Integer
        Dim count As Integer
        Dim ok As Boolean = False

        'need to make sure this measurement unit is not used in recipe table

        count = mu.GetMeasurementUnitRecipeCount(mu.measurementunitid)

        ' A count of -1 means the recipe count could not be read; it is reported in mw.messages
        ' along with DbCommon.msg.
        If count = -1 Then
            mw.messages.Text = "Error reading recipe count. " & DbCommon.msg
            Beep()
            Return ok
        End If

        If count > 0 Then

            mumsg.Text = count.ToString & " recipes with this unit. Cannot delete."
            Beep()
            Return ok
        End If

        i = MsgBox("Delete " & mu.measurementunitname & " ?", MsgBoxStyle.YesNo, Nothing)

        If i = MsgBoxResult.No Then
            mw.messages.Text = "Delete cancelled"
            Return ok
        End If

        Dim temp As Boolean = mu.DbDeleteMeasurementUnit(mu.measurementunitid)

        If Not temp Then
            mumsg.Text = "Error deleting measurement unit."
            Return ok
        End If

        ' count is reused here as the running index of the loop, and the loop ends right after
        ' RemoveAt so it never steps over the changed list.
        count = 0
        For Each munit As MeasurementUnit In MeasurementUnit.measurementunitlist
            If munit.measurementunitid = mu.measurementunitid Then
                MeasurementUnit.MeasurementUnitList.RemoveAt(count)
                Exit For
            End If
            count = count + 1
        Next

        ClearDialog()
        mumsg.Text = "Measurement Unit deleted succesfully."
        Return True

    End Function
    ''' <summary>
    ''' Handler for the down picker: keeps a clone of the chosen unit in mudown for BuildMuRec and
    ''' VerifyFields. An id of -1 only produces a message, and mudown still holds the clone.
    ''' </summary>
    Public Sub DownSelected(Sender As Object, e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.MuRD))
        Dim murd As cyreTia.DbCommon.MuRD = e.NewValue

        mudown = New cyreTia.MeasurementUnit

        Dim mur As cyreTia.MeasurementUnit = murd.mur
        mudown = mur.Clone

        If mudown.measurementunitid = -1 Then
            mumsg.Text = "Invalid down unit selected:"
            Return
        End If

    End Sub
    Private Sub help_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("munits")
    End Sub
    ''' <summary>
    ''' One handler serves all five buttons and dispatches on the button's Name, so renaming a
    ''' button in the XAML breaks its case here.
    ''' </summary>
    Private Sub MeasurementUnitButtons_Click(sender As Object, e As RoutedEventArgs) Handles update.Click, cancel.Click, clear.Click, add.Click, delete.Click
        Dim temp As Integer

        mumsg.Text = ""
        Select Case CType(sender, Button).Name
            Case "add"
                temp = AddNewMeasurementUnit()
                If temp = -1 Then mpick.SetFocus() : Return
                If calledfromrecipes Then  'return to calling page 
                    Me.Close()
                Else
                    ClearDialog()
                End If

            Case "update"
                temp = ChangeMeasurementUnit() 'change returns -1 on error
                If temp = -1 Then
                    newname.Focus()
                    Return
                Else
                    ClearDialog()
                    Return
                End If

            Case "delete"
                If DeleteMeasurementUnit() = False Then Return
                ClearDialog()

            Case "cancel"
                If calledfromrecipes Then
                    mu.measurementunitid = -1 'Abort database access
                End If

                Me.Close()
            Case "clear"
                ClearDialog()
                mpick.SetFocus()
        End Select
    End Sub
    ''' <summary>
    ''' Handler for the main picker. The local mu shadows the field and is passed to
    ''' ProcessSelectedMu, which may overwrite it through ByRef.
    ''' </summary>
    Public Sub MuSelected(Sender As Object, e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.MuRD))
        Dim mu As MeasurementUnit
        Dim murd As cyreTia.DbCommon.MuRD = e.NewValue

        mu = murd.mur

        ProcessSelectedMu(mu)
    End Sub
    ''' <summary>
    ''' Fills the dialog from the picked unit. mu1 is ByRef and is reused to fetch the linked up and
    ''' down units, so the caller's variable ends up holding the last unit looked up.
    ''' </summary>
    Public Sub ProcessSelectedMu(ByRef mu1 As MeasurementUnit)

        ' Clears any earlier up or down choice, so a unit without links keeps muupid and mudownid
        ' at 0 when it is rebuilt.
        muup = New MeasurementUnit
        mudown = New MeasurementUnit

        mumsg.Text = ""

        mu = mu1.Clone

        'Bogus statements below to cause picker to re-evaluate
        mpick.DataContext = Nothing
        mpick.DataContext = cmdlg.mu

        ' Id -1 marks a name typed into the picker that is not yet a unit, so only Add is offered
        ' and a plural is suggested from the name.
        If mu1.measurementunitid = -1 Then

            mu.measurementunitplural = GetPlural(mu.measurementunitname)

            measurementunitplural.Text = mu.measurementunitplural
            ' For a unit "cup" with plural "cups", the labels read " cups converts to " for the up
            ' conversion and " cup converts to " for the down one.
            uplabel.Content = " " & mu.measurementunitplural & " converts to "
            downlabel.Content = " " & mu.measurementunitname & " converts to "
            add.IsEnabled = True
            measurementunitplural.CaretIndex = measurementunitplural.Text.Length 'send cursor to end of text
            measurementunitplural.Focus()

        Else
            newname.Text = mu.measurementunitname
            measurementunitplural.Text = mu.measurementunitplural
            sqtyup.Text = mu.sourceqtyup
            tqtyup.Text = mu.targetqtyup
            uplabel.Content = " " & mu.measurementunitplural & " converts to "

            ' Linked units are stored by id, with 0 meaning none, and are resolved from the
            ' in-memory list.
            If mu.muupid <> 0 Then
                mu1 = MeasurementUnit.GetMuFromList(mu.muupid)
                muup = mu1.Clone
            End If

            sqtydown.Text = mu.sourceqtydown
            tqtydown.Text = mu.targetqtydown
            downlabel.Content = " " & mu.measurementunitname & " converts to "

            If mu.mudownid <> 0 Then
                mu1 = MeasurementUnit.GetMuFromList(mu.mudownid)
                mudown = mu1.Clone
            End If

            ' The picker stays locked while an existing unit is open. Renaming goes through
            ' newname, which ClearDialog hides again.
            mpick.IsEnabled = False

            newname.Visibility = System.Windows.Visibility.Visible
            nnlabel.Visibility = System.Windows.Visibility.Visible
            update.IsEnabled = True
            delete.IsEnabled = True
            add.IsEnabled = False
            newname.Focus()
        End If
    End Sub
    Public Sub UpSelected(Sender As Object, e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.MuRD))
        Dim murd As cyreTia.DbCommon.MuRD = e.NewValue
        Dim mur As cyreTia.MeasurementUnit

        muup = New cyreTia.MeasurementUnit

        mur = murd.mur

        muup = mur.Clone

        If muup.measurementunitid = -1 Then
            mumsg.Text = "Invalid up unit selected:"
            Return
        End If

    End Sub
    ''' <summary>
    ''' Returns 0 when the entry is acceptable, or -1 after putting the reason in mumsg. unitname is
    ''' trimmed in place, which also changes the caller's variable or property.
    ''' </summary>
    Private Function VerifyFields(ByRef unitname As String) As Integer
        ' returns 0 or -1
        Dim rd As New DbCommon.returndata
        Dim udownqtys As Boolean
        Dim uupqtys As Boolean

        Dim rslt As Integer = -1


        unitname = Trim(unitname)

        If unitname = Nothing Or unitname = "" Then
            mumsg.Text = "Measurement Unit name not entered."
            Beep()
            Return rslt
        End If

        If measurementunitplural.Text = Nothing Or measurementunitplural.Text = "" Then
            mumsg.Text = "Measurement Unit plural not entered."
            Beep()
            Return rslt
        End If

        ' The current id goes along with the name in rd, and a returned index above -1 is treated
        ' as a clash.
        rd.searchstring = unitname
        rd.currentid = mu.measurementunitid
        MeasurementUnit.IsMeasurementUnitInList(rd)

        If rd.index > -1 Then
            mumsg.Text = "Duplicate Measurement Unit. Please enter a new name."
            Beep()
            Return rslt
        End If

        ' The plural is checked only when it differs from the name ignoring case, so a unit "oz"
        ' with plural "OZ" skips the second lookup.
        If unitname.ToLower <> measurementunitplural.Text.ToLower Then

            rd.searchstring = measurementunitplural.Text
            rd.currentid = mu.measurementunitid
            MeasurementUnit.IsMeasurementUnitInList(rd)

            If rd.index > -1 Then
                mumsg.Text = "Duplicate Measurement Plural. Please enter a new Plural."
                Beep()
                Return rslt
            End If

        End If

        If muup Is Nothing Then
            uupqtys = False
        ElseIf muup.measurementunitname = "" Then
            uupqtys = False
        Else
            uupqtys = True
        End If

        ' Fails when at least one up part is missing and at least one is present. For example,
        ' source "1", target "" and a chosen unit make both sides True and are rejected; all three
        ' empty makes the second side False and passes.
        If (sqtyup.Text = "" Or tqtyup.Text = "" Or uupqtys = False) AndAlso _
            (sqtyup.Text <> "" Or tqtyup.Text <> "" Or uupqtys = True) Then
            mumsg.Text = "All or none of the up conversion fields have to be entered."
            Beep()
            Return rslt
        End If

        If mudown Is Nothing Then
            udownqtys = False
        ElseIf mudown.measurementunitname = "" Then
            udownqtys = False
        Else
            udownqtys = True
        End If

        ' Same all-or-none rule for the down conversion.
        If (sqtydown.Text = "" Or tqtydown.Text = "" Or udownqtys = False) AndAlso _
            (sqtydown.Text <> "" Or tqtydown.Text <> "" Or udownqtys = True) Then
            mumsg.Text = "All or none of the down conversion fields have to be entered."
            Beep()
            Return rslt
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Saves the bounds that the constructor restores next time.
    ''' </summary>
    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        My.Settings.muposx = Me.Left
        My.Settings.muposy = Me.Top
        My.Settings.muwidth = Me.Width
        My.Settings.muheight = Me.Height
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Normalizes a quantity box through QtyToFraction as focus leaves it. A result of "-1" marks
    ''' bad input, and setting e.Handled in this preview event cancels the focus change, so focus
    ''' stays in the box.
    ''' </summary>
    Private Sub qty_PreviewLostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles sqtyup.PreviewLostKeyboardFocus, tqtyup.PreviewLostKeyboardFocus, sqtydown.PreviewLostKeyboardFocus, tqtydown.PreviewLostKeyboardFocus

        Dim tb As TextBox
        Dim s As String

        tb = CType(sender, TextBox)
        If tb Is Nothing Then
            Return
        Else
            s = tb.Text
        End If
        s = QtyToFraction(s)
        Select Case s
            Case "-1"
                mumsg.Text = "Invalid character in Quantity field"
                tb.Focus()
                Beep()
                e.Handled = True
            Case Else
                tb.Text = s
        End Select

    End Sub
End Class
