' Stand-in for the WPF value types of System.Windows.Media (PresentationCore), which Mono does not
' have: only the members the project calls.
Imports System.Globalization

Namespace System.Windows.Media

    Public Structure Color
        Public Property A As Byte
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte

        Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
            Return New Color With {.A = a, .R = r, .G = g, .B = b}
        End Function

        Public Shared Operator =(x As Color, y As Color) As Boolean
            Return x.A = y.A AndAlso x.R = y.R AndAlso x.G = y.G AndAlso x.B = y.B
        End Operator

        Public Shared Operator <>(x As Color, y As Color) As Boolean
            Return Not x = y
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", A, R, G, B)
        End Function
    End Structure

    Public NotInheritable Class Colors
        Public Shared ReadOnly Property Transparent As Color = Color.FromArgb(0, 255, 255, 255)
    End Class

    ''' <summary>
    ''' Reads "#RRGGBB" and "#AARRGGBB".
    ''' </summary>
    Public Class ColorConverter
        ''' <summary>
        ''' Only six or eight hex digits are read here, with '#' optional. Named colours such as Red
        ''' and the #RGB and #ARGB forms, which WPF's ColorConverter accepts, throw FormatException
        ''' in this stub.
        ''' </summary>
        Public Shared Function ConvertFromString(value As String) As Object
            Dim hex = value.Trim().TrimStart("#"c)
            If hex.Length = 6 Then hex = "FF" & hex
            If hex.Length <> 8 Then Throw New FormatException($"Not a colour: {value}")
            Dim argb = UInteger.Parse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            Return Color.FromArgb(CByte(argb >> 24), CByte((argb >> 16) And &HFF), CByte((argb >> 8) And &HFF), CByte(argb And &HFF))
        End Function
    End Class

    Public Enum Stretch
        None
        Fill
        Uniform
        UniformToFill
    End Enum

    Public Class FontFamily
        Private ReadOnly Source As String

        Public Sub New(familyName As String)
            Source = familyName
        End Sub

        Public Overrides Function ToString() As String
            Return Source
        End Function
    End Class

End Namespace
