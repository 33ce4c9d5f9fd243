' A WPF window for one meal's cooking instructions. It loads the meal's recipes through CookIns,
' builds a timed list of preparation steps, lets the user edit and reorder that list, saves it,
' and runs it as a live countdown. When a meal is new, the user sets each recipe's serve time and
' presses Build; BuildMethods then works each step's start time backward from its serve time and
' AdjustMethods moves steps that can stand into idle gaps. Start places the run by the chosen
' start option and launches TimeThread, a worker that counts down one-second sleeps and posts
' UpdateTimes and Wakeup back through the Dispatcher. The UI and that thread share currentstep,
' the span fields and ci.mealmethods, which is why rows are locked while the countdown runs.
Imports cyreTia
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Threading

Partial Public Class MtnCookIns
    Inherits Window
#Region "Declarations"

    ''' <summary>
    ''' An idle stretch in the schedule: from the end of one row's preparation to the start of the
    ''' next row. gapmethodid is the index of the row the gap follows, so a step moved into the gap
    ''' is inserted just after that row.
    ''' </summary>
    Private Structure GapStruct
        Dim gapmethodid As Integer 'method followed by a gap
        Dim start As DateTime
        Dim length As TimeSpan
    End Structure

    ''' <summary>
    ''' Holds the header record, the recipe list (mealnames) and the step rows (mealmethods). The
    ''' step rows are read by the timer thread as well as the UI.
    ''' </summary>
    Private ci As CookIns
    Private se As New Settings

    ''' <summary>
    ''' These five fields describe the row AdjustMethods is currently looking at. They are set there
    ''' and read by TryMoveMethod, BuildGaps and MoveActivity instead of being passed as parameters.
    ''' </summary>
    Private canstandtime As TimeSpan
    Private nextactivitystart As DateTime
    Private activityindex As Integer
    Private prevactivityindex As Integer
    Private preparationtime As TimeSpan

    Private cooktime As TimeSpan
    ''' <summary>
    ''' The moment Start was pressed, cut to a whole second.
    ''' </summary>
    Private currenttime As DateTime

    ''' <summary>
    ''' True while MoveMethod is rearranging rows, so that methodgrid_SelectionChanged ignores the
    ''' selection changes those steps cause.
    ''' </summary>
    Private initmethods As Boolean
    Private curmethodidx As Integer
    ''' <summary>
    ''' True when no entry in CookIns.cooklist has this meal id. It decides whether UpdateMethods
    ''' inserts a new header or updates and replaces an existing one.
    ''' </summary>
    Private isnew As Boolean = False
    ''' <summary>
    ''' Rebuilt from scratch on each BuildGaps call.
    ''' </summary>
    Private gaplist As List(Of GapStruct)
    Private player As New System.Windows.Media.MediaPlayer
    Private currentstep As Integer                          'current step being processed
    Private stepspan As TimeSpan                            'time to the start of the step after the current step
    Private checkspan As TimeSpan                           'time until the next checkpoint
    Private endspan As TimeSpan                             'time to the end of the cook
    Private startinstep As TimeSpan                         'time from the start of the step to now
    ''' <summary>
    ''' A new thread is created on each Start. DoPause and Window_Closing end it by interrupting its
    ''' sleep.
    ''' </summary>
    Private timerthread As Thread

    ''' <summary>
    ''' notime also marks "no checkpoint" in checkspan. Any countdown at or below redtime (59
    ''' seconds) is shown in red.
    ''' </summary>
    Private notime = New TimeSpan(0, 0, 0)
    Private onesecond = New TimeSpan(0, 0, 1)
    Private redtime = New TimeSpan(0, 0, 59)

    ''' <summary>
    ''' These signatures match Wakeup and UpdateTimes so the timer thread can hand them to
    ''' Dispatcher.BeginInvoke.
    ''' </summary>
    Public Delegate Sub paramdelegate(ByVal play() As Boolean)
    Public Delegate Sub updatedelegate(ByVal times() As String)

#End Region


#Region "Startup"
    Public Sub New(ByVal mid As Integer, ByVal mname As String, ByVal peopleserved As Integer, ByVal itemdate As DateTime)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ci = New CookIns
        ' The header is filled from the arguments first. The start option stays 0 unless a saved
        ' header for this meal is found below.
        ci.ciheaderrec = New cyreTia.CiHeader
        ci.ciheaderrec.cimealname = mname
        ci.ciheaderrec.cimenumealid = mid
        ci.ciheaderrec.cinoserved = peopleserved
        ci.ciheaderrec.cimealdate = itemdate
        ci.ciheaderrec.ciinitialstartoption = 0

        ci.ciheaderrec.cimenumealid = mid

        isnew = True
        ' The first cooklist header with the same meal id makes this an edit of saved
        ' instructions. Its id, start option and full name are copied into the new header.
        For Each el As cyreTia.CiHeader In CookIns.cooklist
            If el.cimenumealid = mid Then
                isnew = False
                ci.ciheaderrec.ciid = el.ciid
                ci.ciheaderrec.ciinitialstartoption = el.ciinitialstartoption
                ci.ciheaderrec.cimealfullname = el.cimealfullname
                Exit For
            End If
        Next

        cimsg.Text = ""
        prepheader.Content += (" " & mname)
        prepdate.Content = itemdate.ToLongDateString

        noserved.Text = peopleserved.ToString
        ' Each failed read shows the CookIns message, beeps and closes the window before anything
        ' else is set up.
        If Not ci.ReadMealRecipes(My.Settings.servetime) Then
            cimsg.Text = "Error reading menu meal recipes. " & ci.cimsg
            Beep()
            Me.Close()
            Exit Sub
        End If

        ' Binding mealnames here lets the user set each recipe's serve time before Build is
        ' pressed.
        servetimes.ItemsSource = ci.mealnames
        If Not ci.ReadSelectedCookingInstructions() Then
            cimsg.Text = "Error reading Meal Preparation Activities. " & ci.cimsg
            Beep()
            Me.Close()
            Exit Sub
        End If

        ' A new meal still needs its steps read from the recipes and waits for Build. Saved
        ' instructions are shown at once, with grid, start option and ingredients.
        If isnew Then
            If Not ci.ReadMealRecipeMethods() Then
                cimsg.Text = "Error reading recipe methods." & ci.cimsg
                Beep()
                Me.Close()
                Exit Sub
            End If
        Else
            noserved.Text = ci.ciheaderrec.cinoserved
            MakeMethodsVisible()
            SetStartOption()
            methodgrid.ItemsSource = ci.mealmethods
            AddIngredients()
        End If
        ' Restores the position that Window_Closing stores.
        Me.Left = My.Settings.dmposx
        Me.Top = My.Settings.dmposy
        Me.Show()

        ' All four buttons share one handler, which tells them apart by element Name.
        AddHandler start.Click, AddressOf MethodButtons_Click
        AddHandler pause.Click, AddressOf MethodButtons_Click
        AddHandler mmcancel.Click, AddressOf MethodButtons_Click
        AddHandler mmupdate.Click, AddressOf MethodButtons_Click
    End Sub

    ''' <summary>
    ''' Rebuilds the ingredient panel as one expander per recipe, each holding a rich text box whose
    ''' document ci formats for the current number served. An invalid number served leaves the old
    ''' panel in place.
    ''' </summary>
    Private Sub AddIngredients()
        If Not VerifyNoServed() Then Exit Sub

        Dim fd As FlowDocument

        ' The count is taken before the loop because each RemoveAt(0) shrinks the collection.
        Dim elcount As Integer = sp2.Children.Count
        For i = 0 To elcount - 1
            sp2.Children.RemoveAt(0)
        Next
        For Each methodname In ci.mealnames
            fd = New FlowDocument()
            Dim ex As New Expander
            ex.Header = methodname.recipename & " Ingredients"

            ci.FormatRecipeIngredients(methodname, ci.ciheaderrec.cinoserved, fd)

            Dim rtb As New RichTextBox
            rtb.Name = "rtb1"
            rtb.MaxWidth = 300
            rtb.HorizontalAlignment = HorizontalAlignment.Left
            rtb.Document = fd
            ex.Content = rtb
            sp2.Children.Add(ex)

        Next
    End Sub
#End Region

#Region "Time Operations"
    Private Sub AdjustTimes()
        ' Shifts all method times so the current step starts at the current time
        Dim adjust As TimeSpan
        ' The last row's date is shown because the shift can carry the schedule onto another day.
        ' For example, if the current step was planned for 17:30 and it is now 17:42, every row
        ' moves 12 minutes later.
        Dim lastdate As DateTime

        adjust = currenttime - ci.mealmethods(currentstep).servetime
        For Each el As MealRecipeMethod In ci.mealmethods
            el.servetime = el.servetime + adjust
        Next
        lastdate = ci.mealmethods(ci.mealmethods.Count - 1).servetime
        prepdate.Content = lastdate.ToLongDateString
        RefreshMethods()
    End Sub

    ''' <summary>
    ''' Collects the gaps that open after rows prevactivityindex through endindex-1. For example, a
    ''' row at 17:00 with 10 minutes of preparation, followed by a row at 17:30, gives a gap
    ''' starting at 17:10, lasting 20 minutes, with gapmethodid set to that row.
    ''' </summary>
    Private Sub BuildGaps(ByVal endindex As Integer)
        ' Called by 'TryMoveMethod' to find the gaps between the methods

        Dim gp As GapStruct
        Dim gaplength As TimeSpan
        Dim gapnext As DateTime

        Dim lastindex As Integer = -2
        Dim i As Integer
        gaplist = New List(Of GapStruct)

        For i = prevactivityindex To endindex - 1
            gaplength = New TimeSpan(0, ci.mealmethods(i).preparationtime, 0)
            gapnext = ci.mealmethods(i).servetime + gaplength
            ' The last row in the list never opens a gap, because there is no following row to end
            ' it.
            If i < ci.mealmethods.Count - 1 AndAlso gapnext < ci.mealmethods(i + 1).servetime Then
                If (i - lastindex = 1) And ci.mealmethods(i).preparationtime = 0.0 Then
                    lastindex = i
                    gp = gaplist.Item(gaplist.Count - 1)
                    gp.length = gp.length + (ci.mealmethods(i + 1).servetime - gapnext)
                Else
                    gp = New GapStruct
                    gp.gapmethodid = i
                    gp.start = gapnext
                    gp.length = ci.mealmethods(i + 1).servetime - gapnext
                    gaplist.Add(gp)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' enable is True when stopped or paused: the edit and option controls come on and Pause goes
    ''' off. False is the running state, with only Pause available.
    ''' </summary>
    Private Sub ChangePausedButtons(ByVal enable As Boolean)

        start.IsEnabled = enable
        mmupdate.IsEnabled = enable
        mmcancel.IsEnabled = enable
        off.IsEnabled = enable
        asplanned.IsEnabled = enable
        startnow.IsEnabled = enable
        atselection.IsEnabled = enable

        ' Move Up and Move Down only where the selected row can move that way.
        curmethodidx = methodgrid.SelectedIndex
        methodup.IsEnabled = enable AndAlso curmethodidx > 0
        methoddown.IsEnabled = enable AndAlso curmethodidx > -1 AndAlso curmethodidx < ci.mealmethods.Count - 1

        pause.IsEnabled = Not enable

    End Sub

    ''' <summary>
    ''' Equal neighbouring times pass. On the first pair out of order, the message is set and the
    ''' function leaves without setting a return value, so it returns False.
    ''' </summary>
    Private Function CheckSequence() As Boolean
        For idx As Integer = 0 To ci.mealmethods.Count - 2
            If ci.mealmethods(idx).servetime > ci.mealmethods(idx + 1).servetime Then
                Beep()
                cimsg.Text = "Instuctions not in time sequence. Please correct before continuing."
                Exit Function
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs on the UI thread through the Dispatcher. Colours are judged from the span fields as
    ''' they stand when it runs, while the text comes from the strings the thread formatted.
    ''' </summary>
    Public Sub UpdateTimes(ByVal ParamArray times() As String)

        If stepspan <= redtime Then
            timetonext.Foreground = Media.Brushes.Red
        Else
            timetonext.Foreground = Media.Brushes.Black
        End If

        If checkspan <= redtime And checkspan > notime Then
            timetocheck.Foreground = Media.Brushes.Red
        Else
            timetocheck.Foreground = Media.Brushes.Black
        End If

        If endspan <= redtime Then
            timetoend.Foreground = Media.Brushes.Red
        Else
            timetoend.Foreground = Media.Brushes.Black
        End If

        timetonext.Text = times(0)
        ' An empty checkpoint box means no later step is marked as a checkpoint.
        If checkspan = notime Then
            timetocheck.Text = ""
        Else
            timetocheck.Text = times(1)
        End If
        timetoend.Text = times(2)

    End Sub

#End Region

#Region "Ui Events"

    Private Sub btcheckpoint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim index As Integer = methodgrid.SelectedIndex
        If index <> -1 Then
            ' Toggles the selected row's checkpoint flag between 0 and 1.
            If ci.mealmethods(index).checkpoint = 0 Then
                ci.mealmethods(index).checkpoint = 1
            Else
                ci.mealmethods(index).checkpoint = 0
            End If
        End If
        ' While running, currentstep already points at the next row, so currentstep - 1 is the row
        ' in progress. Before Start it is 0, which gives -1 and so no checkpoint.
        GetNextCheckpoint(currentstep - 1)
        RefreshMethods()
    End Sub

    Private Sub buildmethodbt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles buildmethodbt.Click
        MakeMethodsVisible()
        AddIngredients()
        BuildMethods()
    End Sub

    Private Sub methodgrid_MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' This bit of code is needed to put the context menu reference on the selected row
        Dim el As DependencyObject = e.OriginalSource
        Dim elname As String

        Do
            el = System.Windows.Media.VisualTreeHelper.GetParent(el)
            If el Is Nothing Then Exit Do
            elname = el.GetType.ToString
        Loop While ((el Is Nothing) = False And elname <> "System.Windows.Controls.DataGridRow")

        If el Is Nothing Then Exit Sub
        Dim us As Integer = methodgrid.ItemContainerGenerator.IndexFromContainer(el)
        methodgrid.SelectedIndex = us
    End Sub

    Private Sub DateError(ByVal sender As Object, ByVal e As System.Windows.Controls.ValidationErrorEventArgs)
        ' This error handler tests any time error and displays a message
        If e.Action = ValidationErrorEventAction.Added Then
            Beep()
            cimsg.Text = "Date Error. " + e.Error.ErrorContent
        Else
            ' Any other action means the validation error was removed, so the message is cleared.
            cimsg.Text = ""
        End If
    End Sub

    Private Sub Done_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' This just clears the Done step on a method line
        Dim i As Integer = methodgrid.SelectedIndex

        ' Only a row marked as the current step (curstep = 1) is cleared.
        If i <> -1 AndAlso ci.mealmethods(i).curstep = 1 Then
            ci.mealmethods(i).curstep = 0
        End If
        RefreshMethods()
        Return
    End Sub

    Private Sub MethodCell_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' This routine puts the cursor (keyboard focus) in the text box of the cell
        Dim cell As DataGridCell = sender
        Dim thistextbox As TextBox = GlobalCode.FindVisualChild(Of TextBox)(cell)
        If thistextbox IsNot Nothing Then
            Keyboard.Focus(thistextbox)
            Return
        Else
            Return
        End If
    End Sub

    Private Sub MethodsContext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) _
            Handles additembefore.Click, _
                    additemafter.Click, _
                    deleteitem.Click
        Dim mnu As String = CType(sender, MenuItem).Name
        ' The countdown thread reads the rows while it runs (Pause enabled), so they are added and
        ' deleted only when it is stopped.
        If pause.IsEnabled Then Exit Sub

        ' The menu items are told apart by element Name.
        Select Case mnu

            Case "additembefore"
                csAddItemBefore()


            Case "additemafter"
                csAddItemAfter()

            Case "deleteitem"
                csDeleteItem()

        End Select
    End Sub

    ''' <summary>
    ''' Serves start, pause, mmcancel and mmupdate by element Name. Start checks the time sequence
    ''' before it changes anything, then places the run by the start option: as planned, in the
    ''' step now due (or on a waiting row before the first step); now, at the first step; at
    ''' selection, at the selected step. Those two shift every time so the step starts now.
    ''' </summary>
    Private Sub MethodButtons_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Select Case CType(sender, Button).Name
            Case "start"
                If Not CheckSequence() Then Exit Sub
                ' The run counts in whole seconds, so the fraction of a second is dropped.
                currenttime = New DateTime((Now.Ticks \ TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond)
                startinstep = notime
                Select Case ci.ciheaderrec.ciinitialstartoption
                    Case CookIns.startopt.startasplanned
                        ' Finds the last row already due. For example, with rows at 17:00, 17:20
                        ' and 17:40 and the time now 17:25, this picks row 1 with startinstep of 5
                        ' minutes, so the countdown shows 15 minutes until the 17:40 row.
                        currentstep = ci.mealmethods.FindLastIndex(Function(m) m.servetime <= currenttime)
                        If currentstep = -1 Then
                            ' When no row is due yet, a placeholder row dated now is placed first
                            ' so the countdown runs to the first real step. DoPause removes it,
                            ' and UpdateMethods skips it by its description.
                            ci.mealmethods.Insert(0, New MealRecipeMethod With {.description = "Waiting for start time", .servetime = currenttime})
                            currentstep = 0
                        Else
                            startinstep = currenttime - ci.mealmethods(currentstep).servetime
                        End If
                    Case CookIns.startopt.startnow
                        currentstep = 0
                        AdjustTimes()
                    Case CookIns.startopt.startatselection
                        ' With no selection (-1), the run starts at the first row.
                        currentstep = Math.Max(methodgrid.SelectedIndex, 0)
                        AdjustTimes()
                End Select
                StartCooking()
            Case "pause"
                DoPause()
            Case "mmupdate"
                UpdateMethods()
            Case "mmcancel"
                Me.Close()
        End Select
    End Sub

    Private Sub methoddown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles methoddown.Click
        ' MoveMethod enables the button again if the row's new position allows another move.
        methoddown.IsEnabled = False
        MoveMethod(False)
    End Sub

    Private Sub methodgrid_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles methodgrid.SelectionChanged
        ' Skipped while MoveMethod is rebuilding the list, where the selected index passes through
        ' temporary values.
        If initmethods Then Exit Sub
        curmethodidx = methodgrid.SelectedIndex

        ' While the countdown runs (Pause enabled) the rows stay where they are, as after Start.
        methodup.IsEnabled = Not pause.IsEnabled
        methoddown.IsEnabled = Not pause.IsEnabled
        If curmethodidx <= 0 Then
            methodup.IsEnabled = False
        End If
        If curmethodidx = ci.mealmethods.Count - 1 Or curmethodidx = -1 Then
            methoddown.IsEnabled = False
        End If

    End Sub

    Private Sub methodup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles methodup.Click
        methodup.IsEnabled = False
        MoveMethod(True)
    End Sub

    Private Sub noserved_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles noserved.LostFocus
        ' Reformats the ingredient quantities for the number now entered.
        AddIngredients()
    End Sub

    Private Sub OptionsButtons_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles off.Click, asplanned.Click, startnow.Click, _
        atselection.Click
        Dim selectedbtn As String = CType(sender, RadioButton).Name
        Select Case selectedbtn
            Case "off"
                ci.ciheaderrec.ciinitialstartoption = CookIns.startopt.off
            Case "asplanned"
                ci.ciheaderrec.ciinitialstartoption = CookIns.startopt.startasplanned
            Case "startnow"
                ci.ciheaderrec.ciinitialstartoption = CookIns.startopt.startnow
            Case "atselection"
                ci.ciheaderrec.ciinitialstartoption = CookIns.startopt.startatselection
        End Select
        ' SetStartOption disables Start when the option is off.
        SetStartOption()

    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' The timer thread is a foreground thread, so it must be stopped or it keeps running after
        ' the window closes.
        If timerthread IsNot Nothing Then timerthread.Interrupt()
        My.Settings.dmposx = Me.Left
        My.Settings.dmposy = Me.Top

        ' Clears the global reference to this dialog.
        GlobalData.mmdlg = Nothing

    End Sub

    Private Sub help_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("dispmeal")
    End Sub
#End Region

#Region "Ci Operations"
    ''' <summary>
    ''' For each recipe, puts its serve time on the meal date while keeping the time of day. It then
    ''' walks the rows from last to first; every row of that recipe starts its preparation plus
    ''' cooking time before the row after it. For example, with a serve time of 18:00, a last row of
    ''' 5 + 20 minutes starts at 17:35, and an earlier row of 10 + 0 minutes starts at 17:25.
    ''' </summary>
    Private Function BuildMethods() As Boolean
        ' Calculate method times

        Dim result As Boolean = False

        For Each el In ci.mealnames
            Dim row As Integer
            Dim servetime As DateTime
            Dim recipetime As TimeSpan
            With el
                .servetime = New DateTime(ci.ciheaderrec.cimealdate.Year, ci.ciheaderrec.cimealdate.Month, _
                                          ci.ciheaderrec.cimealdate.Day, el.servetime.Hour, el.servetime.Minute, _
                                          el.servetime.Second)
                servetime = el.servetime
                For row = ci.mealmethods.Count - 1 To 0 Step -1
                    With ci.mealmethods(row)
                        ' Every row's run markers are reset on each recipe pass, not only the rows
                        ' of that recipe.
                        .curstep = 0
                        .checkpoint = 0
                        .done = 0
                        If .recipeid = el.recipeid Then
                            recipetime = New TimeSpan(0, .preparationtime + .cookingtime, 0)
                            Try
                                ' Subtracting past the earliest DateTime throws. The catch then
                                ' skips sorting, gap adjustment and grid binding.
                                servetime -= recipetime
                            Catch
                                Beep()
                                MsgBox("Preparation plus cooking time too long")
                                GoTo SkipSort
                            End Try
                            .servetime = servetime
                        End If
                    End With
                Next
            End With
        Next
        ' Sorted with CompareMethodTimes before AdjustMethods, whose gap search relies on row
        ' positions and neighbouring times.
        ci.mealmethods.Sort(New CompareMethodTimes)

        AdjustMethods()
        methodgrid.ItemsSource = ci.mealmethods
SkipSort:
        Return result
    End Function

    ''' <summary>
    ''' Moves each step whose result can stand (maxstandingtime) up to that long earlier, into an
    ''' idle gap after an earlier step (see TryMoveMethod). The step it feeds still starts at its
    ''' planned servetime plus preparation and cooking time.
    ''' </summary>
    Private Sub AdjustMethods()
        For idx As Integer = 0 To ci.mealmethods.Count - 1
            activityindex = idx
            ' Gaps are looked for only after the previous step of the same recipe (from 0 if none).
            prevactivityindex = 0
            ' Searches backward over rows 0 through idx-1 for the same recipe. For example, if the
            ' last earlier row of this recipe is row 2, gaps are searched from row 3; if there is
            ' none, -1 + 1 gives 0.
            If idx > 0 Then prevactivityindex = ci.mealmethods.FindLastIndex(idx - 1, idx, Function(m) m.recipeid = ci.mealmethods(activityindex).recipeid) + 1
            With ci.mealmethods(idx)
                preparationtime = New TimeSpan(0, .preparationtime, 0)
                cooktime = New TimeSpan(0, .cookingtime, 0)
                canstandtime = New TimeSpan(0, .maxstandingtime, 0)
                ' The moment this step's own preparation and cooking, as planned, would end.
                nextactivitystart = .servetime + preparationtime + cooktime
            End With
            If canstandtime > notime Then TryMoveMethod()
        Next
    End Sub

    Private Sub MakeMethodsVisible()
        servetimelbl.Visibility = Visibility.Collapsed
        servetimes.Visibility = Visibility.Collapsed
        buildmethodbt.Visibility = Visibility.Collapsed
        methodgrid.Visibility = Visibility.Visible
        ingredientslbl.Visibility = Visibility.Visible
        methodlbl.Visibility = Visibility.Visible

        optionssp.Visibility = Visibility.Visible
        startsp.Visibility = Visibility.Visible
        sp1.Visibility = Visibility.Visible

        ' Start stays disabled until SetStartOption runs, which enables it for any option except
        ' off.
        If ci.mealmethods.Count > 0 Then
            start.IsEnabled = False
            timesp.Visibility = Visibility.Visible
        End If
        mmupdate.IsEnabled = True
    End Sub

    Public Sub SetStartOption()
        ' This procedure will set the starting options (None, Selected, Serve, Now)
        ' appropriately.

        start.IsEnabled = True
        Select Case ci.ciheaderrec.ciinitialstartoption
            Case CookIns.startopt.off
                off.IsChecked = True
                start.IsEnabled = False
            Case CookIns.startopt.startatselection
                atselection.IsChecked = True
            Case CookIns.startopt.startasplanned
                asplanned.IsChecked = True
            Case CookIns.startopt.startnow
                startnow.IsChecked = True
        End Select
    End Sub

    Private Function UpdateMethods() As Boolean
        ' Saves the cooking instructions header and the methods
        Dim result As Boolean = False

        ' VerifyFields also stores the number served into the header.
        If Not VerifyFields() Then Return result

        ' A new meal inserts its header and reads back the new id. A saved meal updates its header
        ' and deletes all of its stored steps, so the loop below writes the full list again.
        If isnew Then
            If Not ci.InsertCiHeader() Then
                cimsg.Text = "Insert Cooking Instructions header failed"
                Beep()
                Return result
            End If
            If Not ci.GetCiId() Then
                cimsg.Text = "Retrieve Cooking Instructions Id failed"
                Beep()
                Return result
            End If
        Else
            If Not ci.UpdateCiHeader() Then
                cimsg.Text = "Update Cooking Instructions Header failed"
                Beep()
                Return result
            End If
            If Not ci.DeleteCookingInstructions() Then
                cimsg.Text = "Delete Cooking Instructions failed"
                Beep()
                Return result
            End If
        End If

        For Each el As MealRecipeMethod In ci.mealmethods
            ' The placeholder row from an as-planned start is never saved.
            If el.description <> "Waiting for start time" Then
                ci.mealmethod = el
                If Not ci.InsertCookingInstructions(ci.ciheaderrec.cinoserved) Then
                    cimsg.Text = "Save Cooking Instructions failed"
                    Beep()
                    Return result
                End If
            End If
        Next

        If isnew Then
            ' The full name shown in the meal list is the meal name, " - ", and the short date.
            ci.ciheaderrec.cimealfullname = ci.ciheaderrec.cimealname & " - " & ci.ciheaderrec.cimealdate.ToShortDateString
            CookIns.cooklist.Add(ci.ciheaderrec)
        Else
            ' For a saved meal, only the start option is copied to its matching cooklist entry.
            For Each el As cyreTia.CiHeader In CookIns.cooklist
                If el.ciid = ci.ciheaderrec.ciid Then
                    el.ciinitialstartoption = ci.ciheaderrec.ciinitialstartoption
                End If
            Next
        End If
        isnew = False
        cimsg.Text = "Cooking Instructions saved successfully."
        Return result
    End Function

    Private Function VerifyFields() As Boolean
        Dim result As Boolean = False

        If Not VerifyNoServed() Then Return result

        Dim idx As Integer
        Try
            idx = 0
            For Each el As MealRecipeMethod In ci.mealmethods
                With el
                    ' Rebuilds each serve time from its own parts, which drops any fraction of a
                    ' second. Any exception is reported as an invalid time.
                    .servetime = New DateTime(el.servetime.Year, el.servetime.Month, el.servetime.Day, _
                                              el.servetime.Hour, el.servetime.Minute, el.servetime.Second)
                End With
                idx += 1
            Next
        Catch ex As Exception
            Beep()
            cimsg.Text = "Invalid time.  Please correct"
            Return result
        End Try
        Return True
    End Function

    Private Function VerifyNoServed() As Boolean
        Dim result As Boolean = False

        ' Accepts any numeric text. CInt rounds, so "7.6" becomes 8, and the result must then fall
        ' between 1 and 100.
        If noserved.Text = "" Or Not IsNumeric(noserved.Text) Then
            cimsg.Text = "Number served invalid"
            Beep()
        Else
            ci.ciheaderrec.cinoserved = CInt(noserved.Text)
            If ci.ciheaderrec.cinoserved < 1 Or ci.ciheaderrec.cinoserved > 100 Then
                cimsg.Text = "Number served invalid"
                Beep()
            Else
                Return True
            End If
        End If
        Return result
    End Function

#End Region

#Region "Methods Rearrangement"

    ''' <summary>
    ''' Swaps the selected row with its neighbour by removing it and inserting it one place up or
    ''' down. Only the position changes; servetime is kept, so a move can leave rows out of time
    ''' order, which CheckSequence then rejects at Start.
    ''' </summary>
    Private Sub MoveMethod(ByVal up As Boolean)
        Dim mm As MealRecipeMethod

        initmethods = True
        mm = ci.mealmethods(curmethodidx)
        ci.mealmethods.RemoveAt(curmethodidx)
        If up Then
            curmethodidx -= 1
        Else
            curmethodidx += 1
        End If
        ci.mealmethods.Insert(curmethodidx, mm)
        RefreshMethods()
        initmethods = False
        ' Reading SelectedIndex back keeps curmethodidx in step with what the grid actually
        ' selected.
        methodgrid.SelectedIndex = curmethodidx
        curmethodidx = methodgrid.SelectedIndex

        methodup.IsEnabled = True
        methoddown.IsEnabled = True
        If curmethodidx = 0 Then
            methodup.IsEnabled = False
        End If
        If curmethodidx = ci.mealmethods.Count - 1 Then
            methoddown.IsEnabled = False
        End If
    End Sub

#End Region

#Region "Methods Execution"

    Private Sub DoPause()
        ' Interrupting the thread's Sleep makes TimeThread exit. A later Start creates a new
        ' thread.
        timerthread.Interrupt()
        methodgrid.Columns(2).IsReadOnly = False
        If ci.mealmethods(0).description = "Waiting for start time" Then
            ci.mealmethods.RemoveAt(0)
            ' Removing row 0 moves every row up one place, so currentstep is decremented to keep
            ' naming the same row.
            currentstep -= 1
            RefreshMethods()
        End If
        ChangePausedButtons(True)
    End Sub

    ''' <summary>
    ''' checkspan becomes the time from now, in step stepindex, to the first later step marked as a
    ''' checkpoint, or notime when there is none (or stepindex is before the first step).
    ''' </summary>
    Private Sub GetNextCheckpoint(ByVal stepindex As Integer)
        checkspan = notime
        If stepindex < 0 Then Exit Sub
        For idx As Integer = stepindex + 1 To ci.mealmethods.Count - 1
            If ci.mealmethods(idx).checkpoint = 1 Then
                ' stepspan is the time left until the step after stepindex, so this counts from now.
                checkspan = ci.mealmethods(idx).servetime - ci.mealmethods(stepindex + 1).servetime + stepspan
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Commits and then cancels any pending cell edit before refreshing, and keeps the current step
    ''' in view. Any exception, such as a row left with an edit error, is reported with the message
    ''' below.
    ''' </summary>
    Private Sub RefreshMethods()
        Try
            methodgrid.CommitEdit()
            methodgrid.CancelEdit()
            methodgrid.Items.Refresh()
            methodgrid.ScrollIntoView(methodgrid.Items(currentstep))
        Catch
            Beep()
            MsgBox("An error occurred during data entry. This may happen if:" + ControlChars.Lf + _
                   " a) You have changed a field in the 'Cooking Instructions' grid " + ControlChars.Lf + _
                   "and then selected some action OR" + ControlChars.Lf + _
                   " b) There are edit errors in a line. " + ControlChars.Lf + ControlChars.Lf + _
                   "You can prevent these errors by correcting the edit error " + ControlChars.Lf + _
                   "or by clicking on another line in the grid before selecting " + ControlChars.Lf + _
                   "the action.", , "Input Error")
        End Try
    End Sub


    Private Sub StartCooking()
        cimsg.Text = ""
        ChangePausedButtons(False)
        ' True makes Wakeup play the tune at once for the first step, and it refreshes the grid.
        Dim playmusic() As Boolean = New Boolean() {True}
        ci.mealmethods.Item(currentstep).curstep = 1
        Wakeup(playmusic)

        ' Start timer and go
        timerthread = New Thread(AddressOf Me.TimeThread)

        ' Column 2 is read-only while the countdown runs, and DoPause makes it editable again.
        methodgrid.Columns(2).IsReadOnly = True
        timerthread.Start()

    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so every UI change goes through Dispatcher.BeginInvoke. The loop
    ''' ends only by Exit Sub when the last step is reached, or when DoPause or Window_Closing
    ''' interrupts its sleep.
    ''' </summary>
    Private Sub TimeThread()
        Dim playmusic() As Boolean = New Boolean() {False}
        Dim nextstep As Integer
        Dim times() As String = {"01:02:03", "01:02:03", "01:02:03"}
        Dim nexttime As DateTime

        ' Each pass takes the running row's start time, plus the as-planned offset on the first
        ' pass only, moves currentstep to the next row and counts down to that row's start.
        While currentstep > -1
            nextstep = currentstep
            nexttime = ci.mealmethods(currentstep).servetime + startinstep
            startinstep = notime

            ' When the last row becomes current, the thread ends. The last row gets no countdown
            ' of its own.
            If currentstep = ci.mealmethods.Count - 1 Then
                Exit Sub
            Else
                currentstep += 1
            End If
            stepspan = ci.mealmethods(currentstep).servetime - nexttime
            GetNextCheckpoint(nextstep)
            endspan = ci.mealmethods(ci.mealmethods.Count - 1).servetime - nexttime
            ' Time is counted by one-second sleeps, not by reading the clock. A next row with the
            ' same or an earlier time gives no countdown and switches at once.
            While stepspan > notime
                times(0) = stepspan.ToString("c")
                times(1) = checkspan.ToString("c")
                times(2) = endspan.ToString("c")
                Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, _
                                          New updatedelegate(AddressOf UpdateTimes), times)
                Try
                    Thread.Sleep(onesecond)
                Catch ex As ThreadInterruptedException
                    Exit Sub
                End Try
                stepspan -= onesecond
                If checkspan <> notime Then checkspan -= onesecond
                endspan -= onesecond
            End While

            ' Moves the current-step marker to the new row. The tune plays only when that row is a
            ' checkpoint.
            ci.mealmethods(nextstep).curstep = 0
            ci.mealmethods(currentstep).curstep = 1
            If ci.mealmethods(currentstep).checkpoint = 1 Then
                playmusic(0) = True
            Else
                playmusic(0) = False
            End If
            Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, _
                                          New paramdelegate(AddressOf Me.Wakeup), playmusic)

        End While

    End Sub

    ''' <summary>
    ''' Looks for the earliest gap before this row that holds its preparation. If finishing prep +
    ''' stand + cook from the gap start runs past nextactivitystart, the step moves to the gap
    ''' start. Otherwise, if finishing from the gap end would run past it, the step starts at
    ''' nextactivitystart minus that total. For example, with prep 10, stand 30, cook 0, a 17:40 end
    ''' and a gap from 16:50 to 17:10, the step starts at 17:00.
    ''' </summary>
    Private Sub TryMoveMethod()

        Dim needed As TimeSpan
        BuildGaps(activityindex)
        needed = preparationtime + canstandtime + cooktime
        For Each gap As GapStruct In gaplist
            If preparationtime <= gap.length Then
                If (gap.start + needed) > nextactivitystart Then
                    MoveActivity(gap)
                    Exit Sub
                ElseIf (gap.start + gap.length + needed) > nextactivitystart Then
                    gap.start = nextactivitystart - needed
                    MoveActivity(gap)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The gap row lies before activityindex, so removing the row first does not shift the insert
    ''' position just after the gap row.
    ''' </summary>
    Private Sub MoveActivity(ByVal gp As GapStruct)
        Dim move As MealRecipeMethod

        move = ci.mealmethods.Item(activityindex)
        move.servetime = gp.start
        ci.mealmethods.RemoveAt(activityindex)
        ci.mealmethods.Insert(gp.gapmethodid + 1, move)
    End Sub
#End Region

#Region "Popup Menus (Context Menus)"
    ''' <summary>
    ''' Inserts a blank row after the selection with the same serve time, which keeps the list in
    ''' time order. It then rebinds the grid and puts the current cell on the new row's first
    ''' column.
    ''' </summary>
    Public Sub csAddItemAfter()
        Dim mm As New MealRecipeMethod
        Dim sel As Integer = methodgrid.SelectedIndex


        If sel = ci.mealmethods.Count Or sel < 0 Then Exit Sub

        mm.servetime = ci.mealmethods.Item(sel).servetime
        ci.mealmethods.Insert(sel + 1, mm)
        methodgrid.SelectedIndex = sel
        methodgrid.ItemsSource = Nothing
        methodgrid.ItemsSource = ci.mealmethods
        methodgrid.CurrentCell = New DataGridCellInfo(methodgrid.Items(sel + 1), methodgrid.Columns(0))

    End Sub

    ''' <summary>
    ''' The new row takes the selected index and its serve time, pushing the selected row down one
    ''' place.
    ''' </summary>
    Public Sub csAddItemBefore()
        Dim mm As New MealRecipeMethod
        Dim sel As Integer = methodgrid.SelectedIndex
        If sel < 0 Then Exit Sub

        mm.servetime = ci.mealmethods.Item(sel).servetime
        ci.mealmethods.Insert(sel, mm)
        methodgrid.SelectedIndex = sel
        methodgrid.Items.Refresh()
        methodgrid.CurrentCell = New DataGridCellInfo(methodgrid.Items(sel), methodgrid.Columns(0))
    End Sub

    ''' <summary>
    ''' Goes backward through the selected items and removes each one from the list by reference.
    ''' Exit For is needed because removing from the list ends its enumeration.
    ''' </summary>
    Public Sub csDeleteItem()
        Dim selectedItemCount As Integer = methodgrid.SelectedItems.Count - 1
        For idx As Integer = selectedItemCount To 0 Step -1
            For Each el In ci.mealmethods
                If el Is methodgrid.SelectedItems(idx) Then
                    ci.mealmethods.Remove(el)
                    Exit For
                End If
            Next
        Next
        RefreshMethods()
    End Sub

#End Region


#Region "TimerEventsAndDelegates"

    ''' <summary>
    ''' The tune comes from the saved settings, and its mp3name is opened as an absolute Uri. Any
    ''' failure while opening or playing, or in the grid refresh, is shown as a media error.
    ''' </summary>
    Public Sub Wakeup(ByVal ParamArray play() As Boolean)
        Dim file As String = se.wakeuptunes(My.Settings.citunenumber).mp3name
        Try
            If play(0) = True Then
                player.Open(New Uri(file, UriKind.Absolute))
                player.Volume = My.Settings.civolume
                player.Play()
            End If
            RefreshMethods()
        Catch ex As Exception
            MsgBox("Error playing media" + ex.Message)
        End Try
    End Sub

#End Region


End Class
