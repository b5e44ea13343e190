' Three WPF value converters used for display. Convert maps a value, and ConvertBack ignores its
' input and returns an empty string. Values of any other type, including Nothing, pass through
' unchanged.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class BooleanNotConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a boxed Boolean is inverted. A nullable Boolean that holds a value boxes as Boolean
        ' too, so it is also inverted.
        If value IsNot Nothing AndAlso value.GetType.Equals(GetType(Boolean)) Then
            Return Not DirectCast(value, Boolean)
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return ""
    End Function
End Class

Public Class EnumDescriptionConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim EnumValue As [Enum] = TryCast(value, [Enum])
        If EnumValue IsNot Nothing Then
            Return EnumValue.GetDescription
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return ""
    End Function
End Class

Public Class HashDelimiterConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso value.GetType.Equals(GetType(String)) Then
            Dim HashValue As String = DirectCast(value, String)

            ' Keeps at most the first six characters and always appends "...". For example,
            ' "0123456789" shows as "012345...", "abc" as "abc..." and an empty string as "...".
            Return HashValue.Substring(0, Math.Min(6, HashValue.Length)) & "..."
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return ""
    End Function
End Class
