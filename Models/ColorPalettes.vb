Imports System.Globalization
Imports System.Windows.Media

''' <summary>
''' Turns named palettes into WPF colours; every table entry is a six-digit hexadecimal RGB text
''' that ToColor parses, and each call builds new Color values from the tables.
''' </summary>
Public Class ColorPalettes
    Private Shared ReadOnly Mpn65 As String() = (
        "ff0029 377eb8 66a61e 984ea3 00d2d5 ff7f00 af8d00 7f80cd b3e900 c42e60 a65628 f781bf 8dd3c7 " &
        "bebada fb8072 80b1d3 fdb462 fccde5 bc80bd ffed6f c4eaff cf8c00 1b9e77 d95f02 e7298a e6ab02 " &
        "a6761d 0097ff 00d067 000000 252525 525252 737373 969696 bdbdbd f43600 4ba93b 5779bb 927acc " &
        "97ee3f bf3947 9f5b00 f48758 8caed6 f2b94f eff26e e43872 d9b100 9d7a00 698cff d9d9d9 00d27e " &
        "d06800 009f82 c49200 cbe8ff fecddf c27eb6 8cd2ce c4b8d9 f883b0 a49100 f48800 27d0df a04a9b").Split(" "c)

    ''' <summary>ColorBrewer Blues, by palette size 3 to 9.</summary>
    Private Shared ReadOnly Blues As New Dictionary(Of Integer, String()) From {
        {3, "deebf7 9ecae1 3182bd".Split(" "c)},
        {4, "eff3ff bdd7e7 6baed6 2171b5".Split(" "c)},
        {5, "eff3ff bdd7e7 6baed6 3182bd 08519c".Split(" "c)},
        {6, "eff3ff c6dbef 9ecae1 6baed6 3182bd 08519c".Split(" "c)},
        {7, "eff3ff c6dbef 9ecae1 6baed6 4292c6 2171b5 084594".Split(" "c)},
        {8, "f7fbff deebf7 c6dbef 9ecae1 6baed6 4292c6 2171b5 084594".Split(" "c)},
        {9, "f7fbff deebf7 c6dbef 9ecae1 6baed6 4292c6 2171b5 08519c 08306b".Split(" "c)}}

    ''' <summary>
    ''' count colours of the named palette, repeating from its start when it runs out.
    ''' </summary>
    Public Shared Function GetColors(name As String, count As Integer) As List(Of Color)
        Dim source As String()
        Select Case name
            Case "mpn65"
                source = Mpn65
            Case "cb-Blues"
                ' The Blues table is picked by clamping count to 3..9, so count 2 uses the
                ' 3-colour table and count 12 uses the 9-colour table, repeating its first three
                ' colours for the last three.
                source = Blues(Math.Min(9, Math.Max(3, count)))
            Case Else
                ' Names are matched exactly, so "MPN65" or "cb-blues" ends here.
                Throw New ArgumentException($"Unknown palette: {name}")
        End Select
        ' i Mod source.Length cycles through the table: with count 70 and the 65-entry mpn65 list,
        ' colours 65 to 69 repeat the first five. Count 0 gives an empty list, and a negative
        ' count throws from Enumerable.Range.
        Return Enumerable.Range(0, count).Select(Function(i) ToColor(source(i Mod source.Length))).ToList()
    End Function

    Private Shared Function ToColor(hex As String) As Color
        Dim rgb = Integer.Parse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        ' Alpha is fixed at 255, so every colour is opaque. The shifts split the parsed integer
        ' into its high, middle and low bytes for red, green and blue.
        Return Color.FromArgb(255, CByte(rgb >> 16), CByte((rgb >> 8) And &HFF), CByte(rgb And &HFF))
    End Function
End Class
