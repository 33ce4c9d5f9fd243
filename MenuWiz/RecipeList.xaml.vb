Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cyreTia

Partial Public Class RecipeList
    Private br As New BulkRecipe

    ''' <summary>
    ''' Lists every recipe read by ReadBulkRecipes; the caller shows the window, non-modal.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Left = My.Settings.bulkrposx
        Top = My.Settings.bulkrposy
        Owner = mw
        ShowInTaskbar = False
        WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        brdlg = Me
        rlmsg.Text = ""
        ' ReadRecipeList catches nothing, so a database error is caught here.
        Try
            br.ReadRecipeList()
            rlgrid.ItemsSource = New RecipeListSource(Of BulkRecipe)(New List(Of IMenuWizRecipeListRecord)(br.bulkrecipelist))
        Catch ex As Exception
            rlmsg.Text = ex.Message
            Beep()
        End Try

    End Sub

    Private Sub rlclose_Click(sender As Object, e As RoutedEventArgs) Handles rlclose.Click
        Me.Close()
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.bulkrposx = CInt(Left)
        My.Settings.bulkrposy = CInt(Top)
        My.Settings.Save()
        DbCommon.focusdlg = ""
        brdlg = Nothing
    End Sub

    Private Sub Window_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        DbCommon.focusdlg = "recipelist"
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("recipelist")
    End Sub

End Class
