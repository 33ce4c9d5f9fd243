' Keeps a Duration in minutes in sync with Day, Hour, Minute and Second fields, both ways. Editing
' any field recomputes the minute total, with seconds stored as its fractional part. Setting
' Duration splits the total back into fields, while a shared flag keeps the field callbacks from
' writing Duration again. ShowDay and ShowSecond decide, when the control loads, whether the day
' and second inputs and their labels become visible.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class TimeSpanPicker

#Region "Dependency Properties"
    ''' <summary>
    ''' Duration is in minutes and may be fractional. The fraction holds the seconds.
    ''' </summary>
    Public Shared DurationProperty As DependencyProperty = DependencyProperty.Register("Duration", GetType(Single), GetType(TimeSpanPicker), New FrameworkPropertyMetadata(AddressOf OnDurationChanged))
    Public Shared DayProperty As DependencyProperty = DependencyProperty.Register("Day", GetType(Integer), GetType(TimeSpanPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))
    Public Shared HourProperty As DependencyProperty = DependencyProperty.Register("Hour", GetType(Integer), GetType(TimeSpanPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))
    Public Shared MinuteProperty As DependencyProperty = DependencyProperty.Register("Minute", GetType(Integer), GetType(TimeSpanPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))
    Public Shared SecondProperty As DependencyProperty = DependencyProperty.Register("Second", GetType(Integer), GetType(TimeSpanPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))

    ''' <summary>
    ''' These two have no change callback. They are read only in TimeSpanPicker_Load, so changing
    ''' them after load does not change what is shown.
    ''' </summary>
    Public Shared ShowDayProperty As DependencyProperty = DependencyProperty.Register("ShowDay", GetType(Boolean), GetType(TimeSpanPicker), New FrameworkPropertyMetadata())
    Public Shared ShowSecondProperty As DependencyProperty = DependencyProperty.Register("ShowSecond", GetType(Boolean), GetType(TimeSpanPicker), New FrameworkPropertyMetadata())

#End Region

    ''' <summary>
    ''' True only during OnDurationChanged. It is Shared, so it suppresses OnTimeChanged for every
    ''' TimeSpanPicker instance at once.
    ''' </summary>
    Private Shared durationchanging As Boolean = False

#Region "Dependency Property Wrappers"

    Public Property Duration() As Single
        Set(ByVal value As Single)
            Me.SetValue(DurationProperty, value)
        End Set
        Get
            Return Me.GetValue(DurationProperty)
        End Get
    End Property

    Public Property Day() As Integer
        Set(ByVal value As Integer)
            Me.SetValue(DayProperty, value)
        End Set
        Get
            Return Me.GetValue(DayProperty)
        End Get
    End Property

    Public Property Hour() As Integer
        Set(ByVal value As Integer)
            Me.SetValue(HourProperty, value)
        End Set
        Get
            Return Me.GetValue(HourProperty)
        End Get
    End Property

    Public Property Minute() As Integer
        Set(ByVal value As Integer)
            Me.SetValue(MinuteProperty, value)
        End Set
        Get
            Return Me.GetValue(MinuteProperty)
        End Get
    End Property

    Public Property Second() As Integer
        Set(ByVal value As Integer)
            Me.SetValue(SecondProperty, value)
        End Set
        Get
            Return Me.GetValue(SecondProperty)
        End Get
    End Property

    Public Property ShowDay() As Boolean
        Set(ByVal value As Boolean)
            Me.SetValue(ShowDayProperty, value)
        End Set
        Get
            Return Me.GetValue(ShowDayProperty)
        End Get
    End Property

    Public Property ShowSecond() As Boolean
        Set(ByVal value As Boolean)
            Me.SetValue(ShowSecondProperty, value)
        End Set
        Get
            Return Me.GetValue(ShowSecondProperty)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Does nothing while OnDurationChanged is writing the fields. Otherwise each single field
    ''' write would overwrite Duration using partly updated fields.
    ''' </summary>
    Private Shared Sub OnTimeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim trackpad As TimeSpanPicker = CType(sender, TimeSpanPicker)
        Dim newduration As Single
        If TimeSpanPicker.durationchanging Then Exit Sub
        ' For example, Day 1, Hour 2, Minute 3 and Second 30 give 1440 + 120 + 3 + 0.5 = 1563.5
        ' minutes.
        newduration = trackpad.Day * 24 * 60 + trackpad.Hour * 60 + trackpad.Minute + trackpad.Second / 60
        trackpad.Duration = newduration
    End Sub

    ''' <summary>
    ''' Reverses OnTimeChanged. The fraction becomes Second, and the whole minutes are split into
    ''' days of 1440, hours of 60, and minutes.
    ''' </summary>
    Private Shared Sub OnDurationChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim Newvalue As Single
        Newvalue = CType(e.NewValue, Single)
        durationchanging = True
        ' Any exception in the split is caught and dropped. This lets the flag below still be
        ' reset, so later field edits are not blocked.
        Try


            Dim trackpad As TimeSpanPicker = CType(sender, TimeSpanPicker)
            ' The Single result is converted to Integer implicitly, which rounds rather than
            ' truncates. For 1563.5, this gives 0.5 * 60 = 30 seconds.
            trackpad.Second = (Newvalue - Int(Newvalue)) * 60
            Newvalue = Int(Newvalue)
            trackpad.Day = Int(Newvalue / 1440)
            ' With 1563, Day was 1 and this remainder is 123. That gives Hour 123/60 = 2 and
            ' Minute 123 Mod 60 = 3.
            Dim itemp As Int16 = Newvalue Mod 1440
            trackpad.Hour = Int(itemp / 60)
            itemp = itemp Mod 60
            trackpad.Minute = Int(itemp)
        Catch ex As Exception
            Dim tempstring As String = ex.Message
        End Try
        durationchanging = False
    End Sub

    ''' <summary>
    ''' Only ever makes the day input and label visible. Passing False leaves them as they are.
    ''' </summary>
    Sub SetDay(ByVal sd As Boolean)
        If sd Then
            tbday.Visibility = System.Windows.Visibility.Visible
            lblday.Visibility = System.Windows.Visibility.Visible
        End If
    End Sub


    ''' <summary>
    ''' Runs once the control has loaded, so values set on ShowDay and ShowSecond are already
    ''' applied. It never hides anything, so the XAML's initial visibility is the default.
    ''' </summary>
    Private Sub TimeSpanPicker_Load(sender As Object, e As EventArgs) Handles Me.Loaded
        Dim obj As TimeSpanPicker = CType(sender, TimeSpanPicker)
        If obj.ShowDay Then
            obj.tbday.Visibility = System.Windows.Visibility.Visible
            obj.lblday.Visibility = System.Windows.Visibility.Visible
        End If

        If obj.ShowSecond Then
            obj.tbsecond.Visibility = System.Windows.Visibility.Visible
            obj.lblsecond.Visibility = System.Windows.Visibility.Visible
        End If

    End Sub

End Class
