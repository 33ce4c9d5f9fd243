' WPF binding converters that turn stored values into what the screens show, and for most of them
' turn edits back into stored values. They cover integer flags as checkboxes, integers as text,
' dates and times as formatted text, level, meal, dish and template codes as packaged icons, and
' image file names as loaded bitmaps. Convert runs when a source value reaches the view, and
' ConvertBack runs when the user edits the bound control. The time and image converters report bad
' input by writing to GlobalData.mw.messages, and image names are resolved against
' DbCommon.imagedirectory.
Imports cyreTia
Imports mwControlsLib
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Data
Imports Ionic.Zip
Imports Microsoft.VisualBasic

''' <summary>
''' Maps an integer flag to a checkbox state and back. Zero is False and any other value is True,
''' while going back only ever yields 0 or 1, so a stored 5 is saved as 1 once the box is toggled.
''' </summary>
<ValueConversion(GetType(Integer), GetType(Boolean))>
Public Class BooleConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The value is converted implicitly, so a Nothing value becomes 0 and shows as unchecked.
        Dim v As Integer = value
        If v = 0 Then Return False
        Return True
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim v As Boolean = value
        If v = False Then Return 0
        Return 1
    End Function
End Class

<ValueConversion(GetType(Integer), GetType(String))>
Public Class IntToStringConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Comparing the Object to Nothing is late-bound, so an integer 0 also counts as Nothing
        ' and shows as an empty field rather than "0".
        If value = Nothing Then Return Nothing
        Return value.ToString
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Cleared text ("") equals Nothing in this comparison and is stored as 0. Any other text
        ' is returned as it is, and the binding converts it to the source type.
        If value = Nothing Then Return 0
        Return value
    End Function

End Class

Public Class DateConverter
    Implements IValueConverter

    ''' <summary>
    ''' The converter parameter, when given, is used as the format string. Otherwise "d" gives the
    ''' culture's short date pattern.
    ''' </summary>
    Public Overloads Function Convert(ByVal value As Object, ByVal targetType As System.Type, _
        ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        If Not (parameter Is Nothing) Then
            Return Format(value, parameter.ToString)
        End If
        Return Format(value, "d")
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, _
        ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Text bound to a Date or nullable Date is parsed only when IsDate accepts it, and blank
        ' text clears the value to Nothing. For Decimal targets, non-numeric text becomes 0, and
        ' every other target type gets the value unchanged.
        If (targetType Is GetType(Date)) OrElse (targetType Is GetType(Nullable(Of Date))) Then
            If IsDate(value) Then
                Return CDate(value)
            ElseIf value.ToString = "" Then
                Return Nothing

            Else
                Return False
            End If
        ElseIf targetType Is GetType(Decimal) Then
            If IsNumeric(value) Then
                Return CDec(value)
            Else
                Return 0
            End If
        Else : Return value
        End If

    End Function
End Class

Public Class TimeConverter : Implements IValueConverter

    ''' <summary>
    ''' A format parameter takes precedence even over the DateTime.MinValue case. Without one,
    ''' MinValue is shown as the early-start marker, and any other time is shown as day name plus
    ''' 12-hour time, for example "Tue 07:30 PM".
    ''' </summary>
    Public Overloads Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not (parameter Is Nothing) Then
            Return Format(value, parameter.ToString)
        ElseIf value = DateTime.MinValue Then
            Return "*** Early Start ***"
        End If
        Return Format(value, "ddd hh:mm tt")
    End Function

    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' CStr turns a Nothing value into "", which then fails the IsDate check below.
        Dim newtimestring As String = CStr(value)
        If (targetType Is GetType(Date)) OrElse (targetType Is GetType(Nullable(Of Date))) Then
            ' Strips the three-letter day name and space that Convert puts in front, so "Tue 07:30
            ' PM" leaves "07:30 PM"; a text shorter than that leaves "", an invalid time.
            newtimestring = Mid(newtimestring, 5)
            If IsDate(newtimestring) Then
                Dim d As Date = CDate(newtimestring)
                ' Only the time of day is kept and the date is pinned to 1 January 2002, so "Tue
                ' 07:30 PM" becomes 2002-01-01 19:30:00 whatever the day name said. Stored times
                ' can therefore be compared by time alone.
                d = New Date(2002, 1, 1, d.Hour, d.Minute, d.Second)
                Return d
            End If
            ' An unparseable time beeps and posts a message on the main window's status text
            ' before returning.
            Beep()
            GlobalData.mw.messages.Text = "Invalid Time. Not Accepted."
            Return "#01/01/2002 01:00:00 PM#"

        Else : Return "#01/01/2002 01:00:00 PM#"
        End If
    End Function

End Class

Public Class CheckpointConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only the value 1 gets the stopw.png icon, and every other value shows no image.
        Select Case value
            Case 1
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/stopw.png", UriKind.RelativeOrAbsolute))
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Empty input is stored as 0, and anything else passes back unchanged.
        If value = Nothing Then Return 0
        Return value
    End Function

End Class

Public Class RecipeImageConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A Nothing or empty file name shows no image and never touches the disk.
        If value = Nothing Then Return Nothing
        'bi will point to the image path
        Dim bi As BitmapImage = New BitmapImage
        ' The name is appended directly, so the image directory value must already end with a path
        ' separator for the path to resolve.
        Dim imagepath As String = DbCommon.imagedirectory + value
        Try
            bi.BeginInit()
            bi.StreamSource = New FileStream(imagepath, FileMode.Open, FileAccess.Read)
            ' OnLoad decodes the whole image during EndInit. That lets the stream be disposed
            ' right after, so the image file is not held open while it is displayed.
            bi.CacheOption = BitmapCacheOption.OnLoad
            bi.EndInit()
            bi.StreamSource.Dispose()
        Catch
            GlobalData.mw.messages.Text = "Error trying to display image " & imagepath
            Return Nothing
        End Try
        Return bi
    End Function

    ''' <summary>
    ''' Only the file name is kept from a chosen path, so "pics\soup.jpg" is stored as "soup.jpg".
    ''' Convert then prefixes the image directory again when displaying it.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        'To allow for designating the image file name 
        Dim filename As String = Path.GetFileName(value)
        Return filename
    End Function

End Class

Public Class MenuViewConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Calendar, meal and recipe menu levels each get their own icon, and any other level shows
        ' no image.
        Select Case value
            Case mwMenus.levelno.lvldate 'calendar
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/calender.png", UriKind.RelativeOrAbsolute))
            Case mwMenus.levelno.lvlmeal 'meal
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/meals.png", UriKind.RelativeOrAbsolute))
            Case mwMenus.levelno.lvlrecipe 'recipe
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/recipes.png", UriKind.RelativeOrAbsolute))
            Case Else : Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Display only: the value is returned unchanged.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class MenuMealConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Zero shows the calendar icon and every other value shows the meal icon, so this
        ' converter never returns an empty image.
        Select Case value
            Case 0
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/calender.png", UriKind.RelativeOrAbsolute))
            Case Else
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/meals.png", UriKind.RelativeOrAbsolute))
        End Select
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Chooses a dish icon from the dish type, with category dishes sharing categorys.png with the
''' template converter's category case.
''' </summary>
Public Class DishTypeConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Unlike the level and template converters, anything other than a category falls back to the
        ' recipe icon instead of no image.
        If value = DbCommon.mealdishtype.category Then
            Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/categorys.png", UriKind.RelativeOrAbsolute))
        Else
            Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/recipes.png", UriKind.RelativeOrAbsolute))
        End If
    End Function
    ''' <summary>
    ''' Display only: the value is returned unchanged.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class

Public Class mwTemplateViewConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Each of the four template types maps to the icon of the matching menu level, with
        ' categories using categorys.png. An unknown type shows no image.
        Select Case value
            Case mwTemplates.templatetype.Day
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/calender.png", UriKind.RelativeOrAbsolute))
            Case mwTemplates.templatetype.meal
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/meals.png", UriKind.RelativeOrAbsolute))
            Case mwTemplates.templatetype.recipe
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/recipes.png", UriKind.RelativeOrAbsolute))
            Case mwTemplates.templatetype.category
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Images/categorys.png", UriKind.RelativeOrAbsolute))
            Case Else : Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Display only: the value is returned unchanged.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function
End Class
