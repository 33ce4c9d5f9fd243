' Modal window for choosing the image of the recipe held in mr.re.recipeheader. The constructor
' loads that recipe's current image name into an ImgRecord bound to imggrid. The files button lets
' the user pick an image, copies it into the image directory if it lives elsewhere, and binds its
' name. The add button then writes that name into the recipe header and refreshes the main
' window's recipe view; remove clears the name, and delete erases the file from disk. Add, remove
' and delete are enabled only while a name is shown.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Images
    Private imgrec As New ImgRecord
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Left = My.Settings.imposx
        Top = My.Settings.imposy
        irecipename.Text = mr.re.recipeheader.recipename

        imgrec.imgname = mr.re.recipeheader.imagesource
        imgrec.iname = mr.re.recipeheader.imagesource
        ' ImgRecord raises no change notifications, so the context is cleared and then reset to
        ' make the bindings reread it.
        imggrid.DataContext = Nothing
        imggrid.DataContext = imgrec
        ' The constructor blocks here until the window closes.
        ShowDialog()

    End Sub
    Private Function AddNewImage() As Boolean
        Dim ok As Boolean = False
        imsg.Text = ""
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "Image Files (*.bmp, *.jpg, *.png, *.gif)|*.bmp;*.jpg;*.png;*.gif"

        ' Set Previous path to iamgedirectory
        dlg.InitialDirectory = cyreTia.DbCommon.imagedirectory

        Dim value As Boolean? = dlg.ShowDialog()
        Dim sourcedirectory, targetdirectory As String
        If value.Value = True Then
            sourcedirectory = IO.Path.GetFullPath(dlg.FileName).ToLower()
            ' Both paths are lowercased so that a file already in the image directory is
            ' recognised regardless of case and is not copied onto itself; imagedirectory must end
            ' with a path separator, because the file name is appended to it directly.
            targetdirectory = (cyreTia.DbCommon.imagedirectory + IO.Path.GetFileName(dlg.FileName)).ToLower()
            If sourcedirectory <> targetdirectory Then
                Try
                    ' Copy does not overwrite, so an existing file of the same name raises an
                    ' error and the function returns False without changing imgrec.
                    IO.File.Copy(dlg.FileName, cyreTia.DbCommon.imagedirectory + IO.Path.GetFileName(dlg.FileName))
                Catch
                    imsg.Text = "Error. Possible duplicate image in recipe folder ('RecipeImages'.)"
                    Exit Function
                End Try
                imsg.Text = "File copied to recipe image folder ('RecipeImages'.)"
            End If

            imgrec.imgname = IO.Path.GetFileName(dlg.FileName)
            imgrec.iname = IO.Path.GetFileName(dlg.FileName)
            imggrid.DataContext = Nothing
            imggrid.DataContext = imgrec

        Else
            ' A cancelled dialog changes nothing.
            Return ok
        End If
        ' This flag is set on any successful pick, even before the add button is pressed.
        datahaschanged = True

        ok = True
        Return ok
    End Function

    Private Sub DeleteImage()
        ' With no image name there is nothing to delete.
        If imgrec.imgname = "" Then Exit Sub
        Dim ans = MsgBox("Are you sure you want to permanently delete " + imgrec.iname + "?", MsgBoxStyle.YesNo, "Confirm Delete")
        If ans = MsgBoxResult.Yes Then
            imggrid.DataContext = Nothing
            IO.File.Delete(cyreTia.DbCommon.imagedirectory + imgrec.iname)
        End If

    End Sub


    Private Sub ImageButtons_Click(sender As Object, e As RoutedEventArgs) Handles ifiles.Click, icancel.Click, iremove.Click, iadd.Click, idelete.Click
        imsg.Text = ""
        Dim btn As String = CType(sender, Button).Name

        Select Case btn
            Case "iadd"
                mr.re.recipeheader.imagesource = imgrec.iname

                mw.maintrecipe.DataContext = Nothing

                mw.maintrecipe.DataContext = mr.re.recipeheader

            Case "iremove"
                mr.re.recipeheader.imagesource = ""
                datahaschanged = True
                mw.maintrecipe.DataContext = Nothing
                mw.maintrecipe.DataContext = mr.re.recipeheader
            Case "idelete"
                DeleteImage()

            Case "icancel"
                Me.Close()
            Case "ifiles"
                AddNewImage()

        End Select
    End Sub

    Private Sub iname_TextChanged(sender As Object, e As TextChangedEventArgs) Handles iname.TextChanged
        If iname.Text <> "" Then
            idelete.IsEnabled = True
            iadd.IsEnabled = True
            iremove.IsEnabled = True
        Else
            idelete.IsEnabled = False
            iadd.IsEnabled = False
            iremove.IsEnabled = False
        End If
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.imposx = Left
        My.Settings.imposy = Top
        My.Settings.Save()

    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        cyreTia.DbCommon.ShowHelp("recipeimage")
    End Sub

End Class
Public Class ImgRecord
    Public Property imgname As String
    Public Property iname As String

End Class
