' Provides the converting-back half of a multi-value binding converter, which always refuses with
' NotSupportedException.
Imports System.Globalization
Imports System.Windows.Data

Partial Public Class CenterToolTipConverter
    Implements IMultiValueConverter

    Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
