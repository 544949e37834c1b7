Imports System.Globalization

Public Enum DisplayFormat
    None
    Number
End Enum

Public Class DisplayFormatter
    ''' <summary>
    ''' Number groups the digits of a numeric text (1234567.5 gives 1,234,567.5); other text, and
    ''' None, stay as they are.
    ''' </summary>
    Public Shared Function Format(text As String, formatType As DisplayFormat) As String
        Dim number As Decimal
        If formatType <> DisplayFormat.Number OrElse Not Decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
            Return text
        End If
        Dim decimals = text.Length - text.IndexOf("."c) - 1
        If text.IndexOf("."c) < 0 Then decimals = 0
        Return number.ToString("N" & decimals, CultureInfo.InvariantCulture)
    End Function
End Class
