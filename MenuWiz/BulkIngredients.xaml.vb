Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cyreTia

Partial Public Class BulkIngredients
    ''' <summary>
    ''' The grid edits copies of Ingredient.ingredientlist, in the same order, so a row is changed
    ''' when it differs from the shared record at its index.
    ''' </summary>
    Private rows As List(Of Ingredient)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Left = My.Settings.ioposx
        Top = My.Settings.ioposy
        Owner = mw
        ShowInTaskbar = False
        WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        iodlg = Me
        iomsg.Text = ""
        ' The stored codes, named as in the ingredient dialog.
        iocode.ItemsSource = New List(Of KeyValuePair(Of Integer, String)) From {
            New KeyValuePair(Of Integer, String)(0, "When in a selected menu"),
            New KeyValuePair(Of Integer, String)(1, "Regular"),
            New KeyValuePair(Of Integer, String)(2, "Regular, ticked"),
            New KeyValuePair(Of Integer, String)(3, "Manual")}
        LoadRows()
        ' Modal: New does not return until the window is closed.
        ShowDialog()
        iodlg = Nothing

    End Sub

    Private Sub LoadRows()
        rows = New List(Of Ingredient)
        For Each ing As Ingredient In Ingredient.ingredientlist
            rows.Add(CType(ing.Clone, Ingredient))
        Next
        iogrid.ItemsSource = rows
    End Sub

    Private Function IsChanged(ByVal i As Integer) As Boolean
        Return rows(i).appearsinshoppinglist <> Ingredient.ingredientlist(i).appearsinshoppinglist Or
            rows(i).noningredient <> Ingredient.ingredientlist(i).noningredient
    End Function

    ''' <summary>
    ''' Writes every changed row and puts it in the shared list in place of the old record. It
    ''' stops at the first failed update; the rows saved before it stay saved.
    ''' </summary>
    Private Sub SaveIngredients()
        Dim count As Integer = 0
        Dim rc As Integer
        iogrid.CommitEdit(DataGridEditingUnit.Row, True)
        iomsg.Text = ""
        For i As Integer = 0 To rows.Count - 1
            If IsChanged(i) Then
                ' As in the ingredient dialog, a non-ingredient cannot use "When in a selected
                ' menu", so it moves to Manual.
                If rows(i).noningredient <> 0 And rows(i).appearsinshoppinglist = 0 Then rows(i).appearsinshoppinglist = 3
                rc = -1
                Try
                    rc = rows(i).UpdateExistingIngredient(rows(i).ingredientname)
                Catch ex As Exception
                    iomsg.Text = ex.Message
                End Try
                If rc <> 1 Then
                    iomsg.Text = "Database error. " & rows(i).ingredientname & " not updated. " & iomsg.Text
                    Beep()
                    Exit For
                End If
                Ingredient.ingredientlist(i) = rows(i)
                count += 1
            End If
        Next
        If iomsg.Text = "" Then iomsg.Text = count & " ingredients updated."
        ' Fresh copies, since the saved rows are now the shared records.
        LoadRows()
    End Sub

    Private Sub IoButtons_Click(sender As Object, e As RoutedEventArgs) Handles iosave.Click, ioclose.Click
        Select Case CType(sender, Button).Name
            Case "iosave"
                SaveIngredients()
            Case "ioclose"
                Me.Close()
        End Select
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        iogrid.CommitEdit(DataGridEditingUnit.Row, True)
        For i As Integer = 0 To rows.Count - 1
            If IsChanged(i) Then
                If MsgBox("Ingredients were changed. Do you want to save?", MsgBoxStyle.YesNo, "Data was changed") = MsgBoxResult.Yes Then
                    SaveIngredients()
                End If
                Exit For
            End If
        Next
        My.Settings.ioposx = CInt(Left)
        My.Settings.ioposy = CInt(Top)
        My.Settings.Save()
        DbCommon.focusdlg = ""
    End Sub

    Private Sub Window_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        DbCommon.focusdlg = "bulkingredient"
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("bulkingredient")
    End Sub

End Class
