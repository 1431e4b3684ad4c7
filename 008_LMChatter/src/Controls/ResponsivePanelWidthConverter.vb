' Turns a bound width into a panel width by subtracting ReservedWidth and clamping the result
' between the minimum and maximum bounds; input that does not parse yields MinimumWidth without
' clamping.
Imports System.Globalization
Imports System.Windows.Data

Namespace Controls

    Public NotInheritable Class ResponsivePanelWidthConverter
        Implements IValueConverter

        Public Property MinimumWidth As Double = 360
        Public Property MaximumWidth As Double = 700
        Public Property ReservedWidth As Double = 130

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim parsedWidth As Double
            If Not Double.TryParse(System.Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, parsedWidth) Then
                Return MinimumWidth
            End If

            ' The bounds are repaired before use: minimum is at least 120 and never above
            ' MaximumWidth, and maximum is never below minimum. With the defaults, 1000 becomes
            ' 870 and is capped to 700, while 400 becomes 270 and is raised to 360.
            Dim minimum = Math.Max(120, Math.Min(MinimumWidth, MaximumWidth))
            Dim maximum = Math.Max(minimum, MaximumWidth)
            Return Math.Max(minimum, Math.Min(maximum, parsedWidth - Math.Max(0, ReservedWidth)))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class
End Namespace
