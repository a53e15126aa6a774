' Inverts a Boolean for WPF binding: Convert and ConvertBack both negate the value, so two-way
' bindings stay consistent; targetType, parameter and culture are ignored, and Nothing converts to
' False, giving True.
Imports System.Windows.Data
Imports System.Globalization

Public Class BooleanConvertor
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return Not CType(value, Boolean)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Not CType(value, Boolean)
    End Function
End Class
