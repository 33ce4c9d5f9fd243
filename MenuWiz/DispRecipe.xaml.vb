Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input

Partial Public Class DispRecipe
    ''' <summary>
    ''' The window's own recipe, so the recipe being edited (mr.re) is left alone.
    ''' </summary>
    Private re As New cyreTia.Recipes

    ''' <summary>
    ''' Reads the recipe and lays it out; the caller shows the window. On a read failure the
    ''' window shows the error instead of the recipe.
    ''' </summary>
    Public Sub New(ByVal recipeid As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Left = My.Settings.drposx
        Top = My.Settings.drposy
        Owner = mw
        ShowInTaskbar = False
        WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        drmsg.Text = ""

        re.recipeheader = New cyreTia.Recipes.RecipeHead
        re.recipeheader.recipeid = recipeid
        If Not re.ReadRecipeComponents() Then
            drmsg.Text = cyreTia.DbCommon.dberrormsg
            Beep()
            Exit Sub
        End If
        Title = re.recipeheader.recipename
        Dim fd As New FlowDocument
        ' An image width of 0 leaves the image out; 0 people served keeps the recipe's own
        ' quantities.
        FormatRecipe(fd, re, If(My.Settings.printimages, 200, 0), 0)
        ' FormatRecipe leaves the reason in msg when the image could not be loaded.
        drmsg.Text = cyreTia.DbCommon.msg
        drviewer.Document = fd

    End Sub

    Private Sub drclose_Click(sender As Object, e As RoutedEventArgs) Handles drclose.Click
        Me.Close()
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.drposx = CInt(Left)
        My.Settings.drposy = CInt(Top)
        My.Settings.Save()
        cyreTia.DbCommon.focusdlg = ""
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        displayedrecipes.Remove(Me)
    End Sub

    Private Sub Window_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        cyreTia.DbCommon.focusdlg = "disprecipe"
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        cyreTia.DbCommon.ShowHelp("disprecipe")
    End Sub

End Class
