' This window loads saved preferences into its controls when it is built, lets the user switch
' between settings panels, plays a sample of a cooking wake-up tune, and writes the values back to
' My.Settings. The constructor fills the controls from My.Settings and the shop list, and builds
' the tune list from the sounds directory. Update runs VerifySettings first and stops at the first
' invalid entry. It then copies control values into settings, reapplies background opacity to the
' main window's current screen, saves and closes. Any close, including Cancel, runs
' Window_Closing, which stores the window position and saves again.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class Settings

    Inherits System.Windows.Window
    ''' <summary>
    ''' Used only by the constructor's store scan, where it holds each shop in turn.
    ''' </summary>
    Dim st As cyreTia.Shop
    ''' <summary>
    ''' Kept as a field so playback continues after the click handler returns; each Try click
    ''' reopens it with the chosen file.
    ''' </summary>
    Dim player As New Media.MediaPlayer
    ''' <summary>
    ''' Is the ItemsSource of cicombo, so a combo SelectedIndex indexes this list directly.
    ''' </summary>
    Public wakeuptunes As List(Of wakeuptune)
    ''' <summary>
    ''' Any error text from an earlier attempt is cleared first, so only the current verification
    ''' message shows.
    ''' </summary>
    Private Sub UpdateSettings()

        GlobalData.mw.messages.Text = ""
        'if any invalid entries ensure that error messages are 
        'updated before proceeding to settings update functions below
        If VerifySettings() = False Then Exit Sub
        '
        ' Update general settings
        '
        ' With no store selected the home store stays as it was.
        If shname.SelectedIndex <> -1 Then My.Settings.homestoreid = cyreTia.Shop.storelist(shname.SelectedIndex).storeid
        ' The text is converted on assignment; VerifySettings has already rejected text that is
        ' not a number from 1 to 20.
        My.Settings.defpeopleserved = noserved.Text
        My.Settings.printimages = withimage.IsChecked
        My.Settings.expandgeneral = expgeneral.IsChecked
        My.Settings.expandcategories = expcategories.IsChecked
        My.Settings.expandingredients = expingredients.IsChecked
        My.Settings.expandmethods = expmethods.IsChecked
        '
        ' Update retention settings
        '
        My.Settings.menukeepdays = mretention.Text
        ' Only negative values were rejected, so 0 is stored as is.
        My.Settings.shoplistkeepdays = slretention.Text
        '
        ' Update background image opacity
        '
        My.Settings.bgimageopacity = oslider.Value
        GlobalData.bgimageopacity = oslider.Value
        '
        ' Update cooking instructions settings
        '
        My.Settings.servetime = DateTime.Parse(ciservetime.Text)
        ' The slider value is also what the Try button gives MediaPlayer.Volume, whose range is 0
        ' to 1.
        My.Settings.civolume = cislider.Value
        ' Stored as -1 when no tune is chosen; the constructor restores it as the combo's
        ' SelectedIndex.
        My.Settings.citunenumber = cicombo.SelectedIndex

        'Reset opacity of the background image for relevant screens in MenuWiz
        Select Case GlobalData.currentfunctionname
            ' An empty function name compares equal to vbNullString, and then the main body grid's
            ' background gets the new opacity.
            Case vbNullString
                GlobalData.mw.AppBodyGrid.Background.Opacity = GlobalData.bgimageopacity
            Case "recipe"
                GlobalData.mw.maintrecipe.Background.Opacity = GlobalData.bgimageopacity
            Case "menu"
                GlobalData.mw.maintmenu.Background.Opacity = GlobalData.bgimageopacity
            Case "template"
                GlobalData.mw.mainttemplate.Background.Opacity = GlobalData.bgimageopacity
            Case "shoppinglist"
                GlobalData.mw.maintslist.Background.Opacity = GlobalData.bgimageopacity
        End Select

        ' Saved before Close; Window_Closing then saves again with the window position.
        My.Settings.Save()
        Me.Close()

    End Sub
    ''' <summary>
    ''' Pairs a tune's full file path, used for playback, with its file name minus extension for
    ''' display.
    ''' </summary>
    Public Class wakeuptune

        Public Property mp3name As String
        Public Property header As String

    End Class

    ''' <summary>
    ''' One handler serves three buttons and chooses by the button's XAML Name, so renaming a button
    ''' in XAML stops its case from matching.
    ''' </summary>
    Private Sub Buttons_Click(sender As Object, e As RoutedEventArgs) Handles citry.Click, cancel.Click, update.Click

        Dim butname = CType(sender, Button).Name
        Dim sndfile As String

        Select Case butname
            Case "update"
                UpdateSettings()
            Case "cancel"
                Me.Close()
            Case "citry"
                ' With no tune selected there is nothing to play.
                If cicombo.SelectedIndex = -1 Then
                    Beep()
                    Exit Sub
                End If
                ' Valid because the combo items are the wakeuptunes list itself.
                sndfile = wakeuptunes(cicombo.SelectedIndex).mp3name
                Try
                    ' Set in memory only, but every close saves settings, so a tune tried and then
                    ' cancelled is still kept.
                    My.Settings.citunenumber = cicombo.SelectedIndex
                    ' Paths from the directory scan are opened as absolute URIs; a path that is
                    ' not absolute throws and is reported by the Catch.
                    player.Open(New Uri(sndfile, UriKind.Absolute))
                    player.Volume = cislider.Value
                    player.Play()
                Catch ex As Exception
                    MsgBox("Error playing media" & ex.Message)
                End Try
        End Select

    End Sub

    Private Sub headitem_Selected(sender As Object, e As RoutedEventArgs) Handles headgeneral.Selected, headrecipe.Selected, _
    headci.Selected, headretention.Selected, headbackground.Selected, headversion.Selected

        '
        ' Show the relevant settings data for the selected item
        '
        general.Visibility = System.Windows.Visibility.Collapsed
        recipes.Visibility = System.Windows.Visibility.Collapsed
        ci.Visibility = System.Windows.Visibility.Collapsed
        retention.Visibility = System.Windows.Visibility.Collapsed
        backgrnd.Visibility = System.Windows.Visibility.Collapsed
        version.Visibility = System.Windows.Visibility.Collapsed

        ' Each tab header is a ListBoxItem, and its Name picks which panel shows after all panels
        ' are collapsed above.
        Dim headname = CType(sender, ListBoxItem).Name

        Select Case headname
            Case "headgeneral"
                general.Visibility = System.Windows.Visibility.Visible
            Case "headrecipe"
                recipes.Visibility = System.Windows.Visibility.Visible
            Case "headci"
                ci.Visibility = System.Windows.Visibility.Visible
            Case "headretention"
                retention.Visibility = System.Windows.Visibility.Visible
            Case "headbackground"
                backgrnd.Visibility = System.Windows.Visibility.Visible
            Case "headversion"
                version.Visibility = System.Windows.Visibility.Visible
        End Select

    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        cyreTia.DbCommon.ShowHelp("settings")

    End Sub
    ''' <summary>
    ''' Checks run in a fixed order and the first failure sets the message, beeps and returns False,
    ''' so only one error shows at a time.
    ''' </summary>
    Private Function VerifySettings() As Boolean
        '
        ' Verify that settings entries are valid before any further processing 
        '
        Dim starttime As DateTime
        VerifySettings = False
        '
        ' Verify No. people served is a numeric value between 1 and 20
        '
        If Not IsNumeric(noserved.Text) Then
            GlobalData.mw.messages.Text = "Number of People Served must be a numeric value " _
            & "between 1 and 20"
            Beep()
            Exit Function
        End If
        ' Compared as Double, so "2.5" passes while "0.5" or "21" fails.
        If CType(noserved.Text, Double) < 1 _
        Or CType(noserved.Text, Double) > 20 Then
            GlobalData.mw.messages.Text = "Number of People Served must be a numeric value " _
            & "between 1 and 20"
            Beep()
            Exit Function
        End If
        '
        ' Verify menu retention period is a numeric value of 0 or more
        '
        If Not IsNumeric(mretention.Text) Then
            GlobalData.mw.messages.Text = "Menu retention period must be between 0 and 99 " _
                & "days (0 = indefinite)."
            Beep()
            Exit Function
        End If
        ' Only a lower bound is checked; 0 and any positive number pass.
        If CType(mretention.Text, Double) < 0 Then
            GlobalData.mw.messages.Text = "Menu retention period must be between 0 and 99 " _
                & "days (0 = indefinite)."
            Beep()
            Exit Function
        End If
        '
        ' Verify Shopping list retention period is a numeric value of 0 or more
        '
        If Not IsNumeric(slretention.Text) Then
            GlobalData.mw.messages.Text = "Shopping list retention period must be between 0 and 99 " _
                & "days (0 = indefinite)."
            Beep()
            Exit Function
        End If
        If CType(slretention.Text, Double) < 0 Then
            GlobalData.mw.messages.Text = "Shopping list retention period must be between 0 and 99 " _
                & "days (0 = indefinite)."
            Beep()
            Exit Function
        End If
        '
        ' Verify servetime (ready by time) is convertible to a date-time variable
        If DateTime.TryParse(ciservetime.Text, starttime) = False Then
            ' TryParse follows the current culture like the later DateTime.Parse, so text passing
            ' here also parses in UpdateSettings. A time-only value such as "18:30" gets today's
            ' date.
            GlobalData.mw.messages.Text = "Invalid cooking instruction serve date. Please correct."
            Beep()
            Exit Function
        End If

        Return True

    End Function

    ''' <summary>
    ''' Runs for every close path, so the position is kept even when Cancel is used.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        My.Settings.seposx = Me.Left
        My.Settings.seposy = Me.Top
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' The saved window position is restored right after the XAML controls are created.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Me.Left = My.Settings.seposx
        Me.Top = My.Settings.seposy
        Dim x As Integer
        '
        ' Init stores data
        '
        shname.ItemsSource = cyreTia.Shop.storelist
        ' If no shop matches the saved home store id, the selection stays at -1 and UpdateSettings
        ' leaves that id unchanged.
        For x = 0 To cyreTia.Shop.storelist.Count - 1
            st = cyreTia.Shop.storelist(x)
            If My.Settings.homestoreid = st.storeid Then
                shname.SelectedIndex = x
                Exit For
            End If
        Next
        '
        ' Set print option preferences
        '
        noserved.Text = My.Settings.defpeopleserved
        ' Exactly one of the two option buttons is checked, based on the saved flag.
        If My.Settings.printimages Then
            withimage.IsChecked = True
        Else
            withoutimage.IsChecked = True
        End If

        expgeneral.IsChecked = My.Settings.expandgeneral
        expcategories.IsChecked = My.Settings.expandcategories
        expingredients.IsChecked = My.Settings.expandingredients
        expmethods.IsChecked = My.Settings.expandmethods
        '
        ' Set history retention periods
        '
        mretention.Text = My.Settings.menukeepdays
        slretention.Text = My.Settings.shoplistkeepdays
        '
        ' Set Version information
        '
        mwversion.Text = cyreTia.Migrate.pgmversion
        ' The current database version number is shown as text next to the program version and the
        ' database path.
        dbversion.Text = cyreTia.Migrate.currentdbversion.ToString
        dblocation.Text = cyreTia.DbCommon.dbfullpath
        '
        ' Set background image opacity slider value
        '
        oslider.Value = My.Settings.bgimageopacity
        '
        ' Set up sound playing combobox
        '
        ciservetime.Text = My.Settings.servetime.ToShortTimeString
        Dim f As String

        wakeuptunes = New List(Of wakeuptune)

        ' Every file in the sounds directory becomes a tune, whatever its extension.
        For Each f In IO.Directory.GetFiles(cyreTia.DbCommon.soundsdirectory)
            Dim w As New wakeuptune
            w.mp3name = f
            w.header = Path.GetFileNameWithoutExtension(f)
            wakeuptunes.Add(w)
        Next

        cicombo.ItemsSource = wakeuptunes
        ' Set after ItemsSource so that the saved index refers to the tune list just built.
        cicombo.SelectedIndex = My.Settings.citunenumber
        cislider.Value = My.Settings.civolume
    End Sub

End Class
