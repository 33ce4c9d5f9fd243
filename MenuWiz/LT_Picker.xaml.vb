' Keeps a total day count in sync with a months, weeks and days breakdown, both ways. Editing
' Month, Week or Day rebuilds Duration as Month*30 + Week*7 + Day. Setting Duration splits it back
' into the three parts. A shared flag stops each direction from triggering the other while the
' split is written.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class LongtermPicker

#Region "Dependency Properties"
    ''' <summary>
    ''' Duration is a day count. Only Month, Week and Day use OnTimeChanged. Duration has its own
    ''' callback so the two directions stay apart.
    ''' </summary>
    Public Shared DurationProperty As DependencyProperty = DependencyProperty.Register("Duration", GetType(Single), GetType(LongtermPicker), New FrameworkPropertyMetadata(AddressOf OnDurationChanged))
    Public Shared MonthProperty As DependencyProperty = DependencyProperty.Register("Month", GetType(Integer), GetType(LongtermPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))
    Public Shared WeekProperty As DependencyProperty = DependencyProperty.Register("Week", GetType(Integer), GetType(LongtermPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))
    Public Shared DayProperty As DependencyProperty = DependencyProperty.Register("Day", GetType(Integer), GetType(LongtermPicker), New FrameworkPropertyMetadata(AddressOf OnTimeChanged))
#End Region
    ''' <summary>
    ''' Set only while OnDurationChanged writes the parts. It is Shared, so it covers every
    ''' LongtermPicker instance, not just the one being updated.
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

    Public Property Month() As Integer
        Set(ByVal value As Integer)
            Me.SetValue(MonthProperty, value)
        End Set
        Get
            Return Me.GetValue(MonthProperty)
        End Get
    End Property

    Public Property Week() As Integer
        Set(ByVal value As Integer)
            Me.SetValue(WeekProperty, value)
        End Set
        Get
            Return Me.GetValue(WeekProperty)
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

#End Region

    ''' <summary>
    ''' Rebuilds Duration from the parts, with a month counted as 30 days. For example, Month 1,
    ''' Week 2 and Day 1 give 45.
    ''' </summary>
    Private Shared Sub OnTimeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If LongtermPicker.durationchanging Then Exit Sub
        Dim trackpad As LongtermPicker = CType(sender, LongtermPicker)
        trackpad.Duration = trackpad.Month * 30 + trackpad.Week * 7 + trackpad.Day
    End Sub


    ''' <summary>
    ''' Splits a day count into whole 30-day months, then whole weeks, then leftover days. For
    ''' example, 45 gives 45/30 = 1 month, remainder 15, then 15/7 = 2 weeks, and 15 Mod 7 = 1 day.
    ''' </summary>
    Private Shared Sub OnDurationChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim newvalue As Single
        newvalue = CType(e.NewValue, Single)

        ' Without this flag, each part assignment below would run OnTimeChanged. That would
        ' recompute Duration from parts that are still stale and re-enter this method.
        durationchanging = True

        Dim trackpad As LongtermPicker = CType(sender, LongtermPicker)
        trackpad.Month = Int(newvalue / 30) ' full months
        ' Int drops any fraction of a day, so it never reaches the parts.
        Dim itemp As Int16 = Int(newvalue Mod 30) ' remainder from full month
        trackpad.Week = Int(itemp / 7) ' full weeks
        itemp = itemp Mod 7 ' remainder from full week
        trackpad.Day = Int(itemp) ' remaining days

        durationchanging = False

    End Sub
End Class
