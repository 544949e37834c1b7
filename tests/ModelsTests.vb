Imports System.Windows.Media
Imports Models
Imports Xunit

''' <summary>
''' These tests check how BindSetting reads typed values, the defaults of unset content settings,
''' and the formatter, palette and unique-key helpers.
''' </summary>
Public Class ModelsTests

    <Fact>
    Public Sub GetMatchData_TakesTheBoundColumnElseTheDefault()
        Dim setting As New BindSetting With {.DefaultValue = "#FF000000", .BindColmun = Build.Col("Color")}
        ' A bound column found in the row wins, its alpha of 80 included. A row without that
        ' column, or no row at all, falls back to DefaultValue.
        Assert.Equal(Argb(&H80, 1, 2, 3), setting.GetMatchData(Of Color)(Row("Color", "#80010203")))
        Assert.Equal(Argb(255, 0, 0, 0), setting.GetMatchData(Of Color)(Row("Other", "#80010203")))
        Assert.Equal(Argb(255, 0, 0, 0), setting.GetMatchData(Of Color)(Nothing))
        ' A six-digit colour gets a full alpha of FF.
        Assert.Equal(Argb(255, &H12, &H34, &H56), New BindSetting With {.DefaultValue = "#123456"}.GetMatchData(Of Color)(Nothing))
    End Sub

    <Fact>
    Public Sub GetMatchData_ConvertsToTheAskedType()
        Dim bound As New BindSetting With {.BindColmun = Build.Col("V")}
        Assert.Equal(12.5, bound.GetMatchData(Of Double?)(Row("V", "12.5")))
        ' For a nullable Double, an empty string reads as Nothing instead of failing.
        Assert.Null(bound.GetMatchData(Of Double?)(Row("V", "")))
        Assert.Equal(Contents.BlinkAnimationTypes.Slow, bound.GetMatchData(Of Contents.BlinkAnimationTypes)(Row("V", "Slow")))
        Assert.True(bound.GetMatchData(Of Boolean)(Row("V", "True")))
        ' Both 'True' and '1' read as True.
        Assert.True(bound.GetMatchData(Of Boolean)(Row("V", "1")))
        Assert.False(New BindSetting().GetMatchData(Of Boolean)(Nothing))
        ' With no column and no default, Boolean gives False and String gives an empty string
        ' rather than Nothing.
        Assert.Equal("", New BindSetting().GetMatchData(Of String)(Nothing))
    End Sub

    <Fact>
    Public Sub UnsetSettings_GiveTheirDefaults()
        Dim c = Content(ViewContents.ViewContentsTypes.Text)
        ' Unset visibility, head visibility and sound default to true, opacity to 1.0 and Maximum
        ' to Nothing.
        Assert.True(c.GetVisibility(Nothing))
        Assert.True(c.IsDataGridHeadVisible())
        Assert.True(c.ShouldPlaySound(Nothing))
        Assert.Equal(1.0, c.GetOpacity(Nothing))
        Assert.Equal(1.0, c.OpacityBindSetting.GetMatchData(Of Double)(Nothing))
        Assert.Null(c.GetMaximum(Of Double?)(Nothing))
        Assert.False(Content(ViewContents.ViewContentsTypes.Text, "Visibility", "False").GetVisibility(Nothing))
    End Sub

    <Fact>
    Public Sub RowRules_ReadEachRow()
        Dim c = Content(ViewContents.ViewContentsTypes.DataGrid, "AutoPosition", Build.Col("Now"), "PlaySound", Build.Col("Alarm"))
        ' The result is the index of the first row whose Now is true. Here '0' and 'False' both
        ' read as false, so it is 2; with no true row it is 0.
        Assert.Equal(2, c.GetAutoPositionStartIndex({Row("Now", "0"), Row("Now", "False"), Row("Now", "True")}))
        Assert.Equal(0, c.GetAutoPositionStartIndex({Row("Now", "0")}))
        Assert.True(c.IsAutoPosition())
        Assert.True(c.ShouldPlaySound({Row("Alarm", "0"), Row("Alarm", "1")}))
        Assert.False(c.ShouldPlaySound({Row("Alarm", "0")}))
    End Sub

    <Fact>
    Public Sub DisplayFormatter_GroupsNumbersOnly()
        ' Grouping keeps the decimals and the sign. Text that is not a number passes through
        ' unchanged, and None leaves the digits ungrouped.
        Assert.Equal("1,234,567.5", DisplayFormatter.Format("1234567.5", DisplayFormat.Number))
        Assert.Equal("-1,000", DisplayFormatter.Format("-1000", DisplayFormat.Number))
        Assert.Equal("abc", DisplayFormatter.Format("abc", DisplayFormat.Number))
        Assert.Equal("1234", DisplayFormatter.Format("1234", DisplayFormat.None))
    End Sub

    <Fact>
    Public Sub ColorPalettes_SizeAndRepeat()
        Assert.Equal({Argb(255, &HDE, &HEB, &HF7)}, ColorPalettes.GetColors("cb-Blues", 1))
        Assert.Equal(Argb(255, &H21, &H71, &HB5), ColorPalettes.GetColors("cb-Blues", 4)(3))
        Dim eleven = ColorPalettes.GetColors("cb-Blues", 11)
        Assert.Equal(Argb(255, 8, &H30, &H6B), eleven(8))
        ' Asking for 11 colours gives the same colour at index 9 as at 0, so cb-Blues repeats
        ' after 9 colours. mpn65 likewise repeats after 65.
        Assert.Equal(eleven(0), eleven(9))
        Dim mpn = ColorPalettes.GetColors("mpn65", 67)
        Assert.Equal(Argb(255, &HA0, &H4A, &H9B), mpn(64))
        Assert.Equal(mpn(0), mpn(65))
    End Sub

    <Fact>
    Public Sub UniqueKey_MatchesThroughTheNamedParameter()
        Dim key As New UniqueKey With {.Value = "Line", .IsParameter = True}
        Dim parameters As New List(Of Parameter) From {New Parameter With {.Name = "Line", .Value = "B"}}
        ' With IsParameter set, Value names a parameter, and the key matches when that parameter
        ' equals the given value. It fails when no parameter has that name or there is no list.
        Assert.True(key.IsMatchParameter("B", parameters))
        Assert.False(key.IsMatchParameter("A", parameters))
        Assert.False(key.IsMatchParameter("B", New List(Of Parameter) From {New Parameter With {.Name = "Shop", .Value = "B"}}))
        Assert.False(key.IsMatchParameter("B", Nothing))
    End Sub
End Class
