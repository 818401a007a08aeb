Imports System.Globalization

Namespace Toolbox
Public Class Commons1
    ''' <summary>
    ''' The number in a cell's text, with "." or "," as the decimal mark. Text that is not a number
    ''' throws when strict, and otherwise gives the number it starts with (0 for none), as Val does.
    ''' </summary>
    Public Shared Function ValX(text As String, strict As Boolean) As Double
        Dim value As Double
        Dim trimmed = If(text, "").Trim()
        If Double.TryParse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        If Double.TryParse(trimmed.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        If strict Then Throw New FormatException("Not a number: " & text)
        Return Val(trimmed.Replace(",", "."))
    End Function
End Class
End Namespace
