' These are WPF value converters that are also markup extensions, so XAML can write them inline as
' {ns:ClassName} in a binding without declaring a resource. Each Convert takes the bound value's
' string form, matches it against fixed codes, and returns either a pack URI for an image or a
' tooltip string. Conversion goes one way only. Unknown codes, Nothing and any exception all give
' Nothing, so the target shows no image or tooltip. ValueToToolTip is the exception: its text
' comes from a DataTable assigned to the shared TooltipData property, which it turns into a lookup
' once and then shares across all instances.
Imports System
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup
Namespace ValueToUriConvert
''' <summary>
''' Maps numeric flag codes "0" through "13" to numbered flag images, and the letters H, L, G, C and
''' Y to priority, action and attachment images.
''' </summary>
Public Class ValueToUriConverter
    Inherits MarkupExtension
    Implements IValueConverter
    ''' <summary>
    ''' The match is on value.ToString, so the integer 5 and the string "5" both select 5.png. A
    ''' padded or zero-prefixed form such as "05" matches nothing and returns Nothing.
    ''' </summary>
    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value Is Nothing Then
                Return Nothing
            End If
            Select Case value.ToString
                Case "1"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/1.png", UriKind.RelativeOrAbsolute)
                Case "2"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/2.png", UriKind.RelativeOrAbsolute)
                Case "3"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/3.png", UriKind.RelativeOrAbsolute)
                Case "4"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/4.png", UriKind.RelativeOrAbsolute)
                Case "5"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/5.png", UriKind.RelativeOrAbsolute)
                Case "6"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/6.png", UriKind.RelativeOrAbsolute)
                Case "0"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/0.png", UriKind.RelativeOrAbsolute)
                Case "7"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/7.png", UriKind.RelativeOrAbsolute)
                Case "8"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/8.png", UriKind.RelativeOrAbsolute)
                Case "9"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/9.png", UriKind.RelativeOrAbsolute)
                Case "10"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/10.png", UriKind.RelativeOrAbsolute)
                Case "11"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/11.png", UriKind.RelativeOrAbsolute)
                Case "12"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/12.png", UriKind.RelativeOrAbsolute)
                Case "13"
                    Return New Uri("pack://application:,,,/Images/Tasks/Flags/13.png", UriKind.RelativeOrAbsolute)
                ' These letter codes share the Select with the numeric ones, so one bound column
                ' can carry either a flag number or a status letter.
                Case "H"
                    Return New Uri("pack://application:,,,/Images/Tasks/HighPriority.png", UriKind.RelativeOrAbsolute)
                Case "L"
                    Return New Uri("pack://application:,,,/Images/Tasks/Priority_Low.png", UriKind.RelativeOrAbsolute)
                Case "G"
                    Return New Uri("pack://application:,,,/Images/Tasks/generate256.png", UriKind.RelativeOrAbsolute)
                Case "C"
                    Return New Uri("pack://application:,,,/Images/Tasks/Taken.png", UriKind.RelativeOrAbsolute)
                Case "Y"
                    Return New Uri("pack://application:,,,/Images/Tasks/Attachments.png", UriKind.RelativeOrAbsolute)
                ' "N" is listed explicitly, but it returns the same Nothing as an unmatched code,
                ' so no image is shown for it.
                Case "N"
                    Return Nothing
            End Select
            Return Nothing
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' The binding must be one-way. A two-way binding would call this when the target changes,
        ' and it always throws.
        Throw New NotImplementedException
    End Function
    ''' <summary>
    ''' Each markup use in XAML constructs an instance, which hands itself back as the converter for
    ''' that binding.
    ''' </summary>
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
End Class
''' <summary>
''' Turns a numeric action flag ID into a description from a shared DataTable with ActionFlagID and
''' Description columns. An ID with no entry falls back to the description for ID 0, if there is
''' one.
''' </summary>
Public Class ValueToToolTip
    Inherits MarkupExtension
    Implements IValueConverter
    ''' <summary>
    ''' This cache is shared across all instances and stays Nothing until a build succeeds. Once it
    ''' is set it is never rebuilt, so assigning a new TooltipData table after the first successful
    ''' conversion changes nothing.
    ''' </summary>
    Private Shared moTooltipDescriptions As Dictionary(Of Integer, String) = Nothing
    Private Shared _TooltipData As DataTable
    ''' <summary>
    ''' This is a per-instance field, but during the build it only holds a reference to the shared
    ''' table.
    ''' </summary>
    Private TooltipString As New DataTable
    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Try
            If value Is Nothing Then
                Return Nothing
            End If
            ' The lookup is built on the first call. If the table is Nothing or has no rows, the
            ' call returns Nothing and leaves the cache unset, so a later call tries again once
            ' TooltipData has been filled.
            If moTooltipDescriptions Is Nothing Then
                TooltipString = TooltipData
                If TooltipString Is Nothing Then
                    Return Nothing
                End If
                If TooltipString.Rows.Count = 0 Then
                    Return Nothing
                End If
                ' Rows go into a local dictionary that is published only after the loop ends. If
                ' one row throws, for example because an ActionFlagID cannot convert with CInt,
                ' the catch returns Nothing, the cache stays unset, and the next call rebuilds
                ' from the first row.
                Dim oDescriptions As New Dictionary(Of Integer, String)
                For Each odrCategoryItem As DataRow In TooltipString.Rows
                    ' Both columns must be present. A row with a null Description or a repeated
                    ' ActionFlagID is passed over, so the later rows still get their tooltips.
                    If IsDBNull(odrCategoryItem("Description")) OrElse oDescriptions.ContainsKey(CInt(odrCategoryItem("ActionFlagID"))) Then Continue For
                    oDescriptions.Add(CInt(odrCategoryItem("ActionFlagID")), CStr(odrCategoryItem("Description")))
                Next
                ' Assigning the cache marks the build as done. Every later call skips straight to
                ' the lookup.
                moTooltipDescriptions = oDescriptions
            End If
            If value Is Nothing Then
                Return Nothing
            End If
            ' An empty string is turned away here, before CInt. CInt("") would throw, and the
            ' catch would return Nothing anyway.
            If String.IsNullOrEmpty(value.ToString) Then
                Return Nothing
            End If
            ' CInt accepts numeric strings, so "7" looks up key 7. A non-numeric value such as "H"
            ' throws InvalidCastException, the catch swallows it, and the call returns Nothing
            ' instead of the ID 0 fallback. A fractional string rounds to the nearest even number,
            ' so "4.5" looks up 4.
            If moTooltipDescriptions.ContainsKey(CInt(value)) Then
                Return moTooltipDescriptions(CInt(value))
            End If
            ' Worked case: the table has IDs 0 and 3 and the value is 5. Key 5 is missing, so the
            ' description for 0 is returned. If there were no row for 0, the call would return
            ' Nothing.
            If moTooltipDescriptions.ContainsKey(0) Then
                Return moTooltipDescriptions(0)
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
    ''' <summary>
    ''' The table must be assigned before bindings that use this converter first evaluate. Otherwise
    ''' those calls return Nothing until a later call finds rows.
    ''' </summary>
    Public Shared Property TooltipData() As DataTable
        Set(ByVal value As DataTable)
            _TooltipData = value
        End Set
        Get
            Return _TooltipData
        End Get
    End Property
End Class
''' <summary>
''' Maps single-letter action type codes to action-type icons, and "1" and "2" to the two logo
''' images.
''' </summary>
Public Class ActionTypeicon
    Inherits MarkupExtension
    Implements IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value Is Nothing Then
                Return Nothing
            End If
            ' There is no default branch. A lowercase letter or a code not listed falls through to
            ' Return Nothing.
            Select Case value.ToString()
                Case "A"
                    Return New Uri("pack://application:,,,/Images/Tasks/Action.png", UriKind.RelativeOrAbsolute)
                Case "C"
                    Return New Uri("pack://application:,,,/Images/Tasks/CIcon.ico", UriKind.RelativeOrAbsolute)
                Case "D"
                    Return New Uri("pack://application:,,,/Images/Tasks/DictationsIcon.png", UriKind.RelativeOrAbsolute)
                Case "E"
                    Return New Uri("pack://application:,,,/Images/Tasks/Email.png", UriKind.RelativeOrAbsolute)
                Case "F"
                    Return New Uri("pack://application:,,,/Images/Tasks/FixedAction.png", UriKind.RelativeOrAbsolute)
                Case "I"
                    Return New Uri("pack://application:,,,/Images/Tasks/NonPhotoID.png", UriKind.RelativeOrAbsolute)
                Case "K"
                    Return New Uri("pack://application:,,,/Images/Tasks/PhotoID128.png", UriKind.RelativeOrAbsolute)
                Case "M"
                    Return New Uri("pack://application:,,,/Images/Tasks/M Sign.png", UriKind.RelativeOrAbsolute)
                Case "N"
                    Return New Uri("pack://application:,,,/Images/Tasks/Notes.png", UriKind.RelativeOrAbsolute)
                Case "O"
                    Return New Uri("pack://application:,,,/Images/Tasks/CourtIcon.ico", UriKind.RelativeOrAbsolute)
                Case "P"
                    Return New Uri("pack://application:,,,/Images/Tasks/Appointments.png", UriKind.RelativeOrAbsolute)
                Case "Q"
                    Return New Uri("pack://application:,,,/Images/Tasks/ChequeRequestIcon.png", UriKind.RelativeOrAbsolute)
                Case "R"
                    Return New Uri("pack://application:,,,/Images/Tasks/ReminderIcon.png", UriKind.RelativeOrAbsolute)
                Case "S"
                    Return New Uri("pack://application:,,,/Images/Tasks/S Sign.png", UriKind.RelativeOrAbsolute)
                Case "T"
                    Return New Uri("pack://application:,,,/Images/Tasks/PhoneMsg.png", UriKind.RelativeOrAbsolute)
                Case "U"
                    Return New Uri("pack://application:,,,/Images/Tasks/U Sign.png", UriKind.RelativeOrAbsolute)
                Case "V"
                    Return New Uri("pack://application:,,,/Images/Tasks/CorporateEntitiesIcon.png", UriKind.RelativeOrAbsolute)
                Case "X"
                    Return New Uri("pack://application:,,,/Images/Tasks/SMS16.png", UriKind.RelativeOrAbsolute)
                ' "0" is listed but returns Nothing, the same as an unmatched code, so type 0
                ' shows no icon.
                Case "0"
                    Return Nothing
                Case "1"
                    Return New Uri("pack://application:,,,/Images/Tasks/HandLogo128.png", UriKind.RelativeOrAbsolute)
                Case "2"
                    Return New Uri("pack://application:,,,/Images/Tasks/HandLogo128 Tickv1.png", UriKind.RelativeOrAbsolute)
            End Select
            Return Nothing
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
End Class
''' <summary>
''' Maps the priority codes H, L and N to 128-size icons. Unlike ValueToUriConverter, where N gives
''' no image, here N gives normal.png.
''' </summary>
Public Class Priorityicon
    Inherits MarkupExtension
    Implements IValueConverter
    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' Null is checked before ToString, which would otherwise throw. The catch would then
            ' return Nothing anyway.
            If value Is Nothing Then Return Nothing
            Select Case value.ToString()
                Case "H"
                    Return New Uri("pack://application:,,,/Images/Tasks/HighPriority128.png", UriKind.RelativeOrAbsolute)
                Case "L"
                    Return New Uri("pack://application:,,,/Images/Tasks/Priority_Low128.png", UriKind.RelativeOrAbsolute)
                Case "N"
                    Return New Uri("pack://application:,,,/Images/Tasks/normal.png", UriKind.RelativeOrAbsolute)
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
End Class
''' <summary>
''' Gives tooltip text for the same H, L and N codes that Priorityicon shows as images, so both can
''' bind to the same value.
''' </summary>
Public Class PriorityToolTips
    Inherits MarkupExtension
    Implements IValueConverter
    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value Is Nothing Then Return Nothing
            ' Any other code falls through to Nothing, which leaves the tooltip empty.
            Select Case value.ToString()
                Case "H"
                    Return "High"
                Case "L"
                    Return "Low"
                Case "N"
                    Return "Normal"
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
End Class

''' <summary>
''' Maps "G" and "C" to the same images that ValueToUriConverter uses for those letters, with no
''' numeric or priority codes.
''' </summary>
Public Class CompleteorGenerate
    Inherits MarkupExtension
    Implements IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value Is Nothing Then Return Nothing
            ' Any other value, including "N", falls through to Nothing.
            Select Case value.ToString()
                Case "G"
                    Return New Uri("pack://application:,,,/Images/Tasks/generate256.png", UriKind.RelativeOrAbsolute)
                Case "C"
                    Return New Uri("pack://application:,,,/Images/Tasks/Taken.png", UriKind.RelativeOrAbsolute)
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
End Class
''' <summary>
''' Gives click-prompt tooltips for the same "G" and "C" codes that CompleteorGenerate shows as
''' images.
''' </summary>
Public Class CompleteorGenerateToolTips
    Inherits MarkupExtension
    Implements IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            If value Is Nothing Then Return Nothing
            ' Other codes return Nothing, so the tooltip is left empty when CompleteorGenerate
            ' shows no image.
            Select Case value.ToString()
                Case "G"
                    Return "Click to Generate Document."
                Case "C"
                    Return "Click to Complete the Action."
            End Select
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
    Public Overrides Function ProvideValue(ByVal serviceProvider As System.IServiceProvider) As Object
        Return Me
    End Function
End Class

End Namespace
