Imports Models
Imports Xunit
Imports Types = Models.ViewContents.ViewContentsTypes

''' <summary>
''' Each content type draws what its rows hold.
''' </summary>
Public Class ContentTests
    ''' <summary>
    ''' Line and Actual are bound columns shared by several tests. In Rows the first row has an
    ''' opaque red Color and the second a fully transparent one, which some contents replace and
    ''' others keep.
    ''' </summary>
    Private Shared ReadOnly Line As ColumnDefinition = Build.Col("Line")
    Private Shared ReadOnly Actual As ColumnDefinition = Build.Col("Actual")
    Private Shared ReadOnly Rows As Dictionary(Of String, String)() = {
        Row("Line", "A", "Actual", "1234", "Color", "#FFFF0000"), Row("Line", "B", "Actual", "640", "Color", "#00FFFFFF")}

    <Fact>
    Public Sub Text_DrawsTheFormattedValue()
        Dim js = Draw(Content(Types.Text, "Text", Actual, "DisplayFormat", "Number", "FontSize", "20", "Foreground", Build.Col("Color")), Rows)
        ' The Number format turns 1234 into '1,234'. The font string shows weight 400 with no
        ' weight set, size 20 and an empty family, and the colour comes from the first row's
        ' Color.
        Assert.Contains("new createjs.Text('1,234', ' 400 20px """"', 'rgba(255,0,0,1.0)')", js)
        ' The position adds the part and content offsets: x = 100 + 10 = 110 and y = 50 + 20 = 70,
        ' both at a ratio of 1.
        Assert.Contains("text.x = 110;", js)
        Assert.Contains("text.y = 70;", js)
        Assert.Contains("Text('it\u0027s \u0022ok\u0022 \u0026 \u003chot\u003e 100%25'", Draw(Content(Types.Text, "Text", "it's ""ok"" & <hot> 100%25"), Rows))
    End Sub

    <Fact>
    Public Sub Image_TakesItsOpacityFromTheRow()
        Dim js = Draw(Content(Types.Image, "Stretch", "Fill", "Opacity", Build.Col("Op"), "RotateAnimation", "CW"), Row("Op", "0.5"))
        ' The bitmap is named and located by the content ID, 7.
        Assert.Contains("getBitmap(""7"", ""views/images/7.png""", js)
        Assert.Contains("image.alpha = 0.5;", js)
        ' Stretch Fill scales the bitmap to the content width of 200. CW rotation turns a full 360
        ' degrees every 2000 ms.
        Assert.Contains("image.scaleX = 200 / bound.width;", js)
        Assert.Contains(".to({rotation:360}, 2000);", js)
    End Sub

    <Fact>
    Public Sub Rectangle_DropsATransparentStrokeInsideItsBox()
        Dim js = Draw(Content(Types.Rectangle, "Fill", Build.Col("Color"), "StrokeThickness", "4", "Stroke", "#00000000"), Rows)
        ' The transparent stroke comes out with thickness 0 and the fill colour, yet the box is
        ' still inset by half the set thickness of 4: 110 + 2 = 112, 70 + 2 = 72, 200 - 4 = 196
        ' and 100 - 4 = 96.
        Assert.Contains("g.beginFill(""rgba(255,0,0,1.0)"");g.setStrokeStyle(0);g.beginStroke(""rgba(255,0,0,1.0)"");g.drawRoundRect(112,72,196,96,0);", js)
    End Sub

    <Fact>
    Public Sub Circle_FillsWithTheRowColour()
        Dim js = Draw(Content(Types.Circle, "Fill", Build.Col("Color"), "StrokeThickness", "2", "Stroke", "#FF0000FF"), Rows)
        ' The circle writes its colours as '#RRGGBB' without alpha. The ellipse fills the whole
        ' box, with no inset for its stroke of 2.
        Assert.Contains("g.beginFill(""#FF0000"");g.setStrokeStyle(2);g.beginStroke(""#0000FF"");g.drawEllipse(110,70,200,100);", js)
    End Sub

    <Fact>
    Public Sub ProgressBar_FillsItsShareOfTheRange()
        Dim js = Draw(Content(Types.ProgressBar, "Value", Build.Col("Done"), "Maximum", "200", "Foreground", "#FF0000FF"), Row("Done", "50"))
        ' The bar width is its share of the range times the content width: 50 / 200 × 200 = 50.
        Assert.Contains("g.beginFill(""#0000FF"");g.drawRect(110,70,50,100);", js)
        ' A value past the maximum fills the bar and no more.
        Assert.Contains("g.drawRect(110,70,200,100);var pBar", Draw(Content(Types.ProgressBar, "Value", "300", "Maximum", "200"), Rows))
    End Sub

    <Fact>
    Public Sub LinkButton_NavigatesToTheRowsView()
        Dim link = Content(Types.LinkButton, "ViewId", Build.Col("Target"))
        link.Parameters.Add(New Parameter With {.Name = "mode", .Value = "x"})
        Dim js = Draw(link, Row("Target", "2"))
        ' ViewId is bound to Target, so it takes the row value '2'. Parameters are joined as
        ' name=value, and opening a new window stays off unless it is set.
        Assert.Contains("var viewId = '2';", js)
        Assert.Contains("var parameterString = 'mode=x';", js)
        Assert.Contains("var shouldOpenNewWindow = false;", js)
        ' An absolute URL without a query takes the parameters after '?'.
        link = Content(Types.LinkButton, "Url", "http://localhost:8000/report")
        link.Parameters.Add(New Parameter With {.Name = "mode", .Value = "x"})
        js = Draw(link, Rows)
        Assert.Contains("var url = 'http://localhost:8000/report';", js)
        ' With an empty parameter string the script leaves the URL as it is; otherwise it uses '&'
        ' when the URL already has a '?'.
        Assert.Contains("location.href = url + (parameterString ? (url.indexOf('?') < 0 ? '?' : '&') + parameterString : '');", js)
    End Sub

    <Fact>
    Public Sub Camera_PollsTheSnapshotWhenTheRowSaysNetwork()
        Dim camera = Content(Types.Camera, "IsNetwork", Build.Col("Net"), "Url", "http://localhost:8554/")
        ' With IsNetwork true, the snapshot address is Url with a fixed path appended, keeping
        ' Url's trailing slash. With false, no script is written at all.
        Assert.Contains("img.src = 'http://localhost:8554/Streaming/Channels/1/picture'", Draw(camera, Row("Net", "True")))
        Assert.Equal("", Draw(camera, Row("Net", "False")))
        ' A failed snapshot lets the next tick ask again.
        Assert.Contains("img.onerror = function () {" & vbLf & "                    isLoading = false;", Draw(camera, Row("Net", "True")))
    End Sub

    <Fact>
    Public Sub Audio_PlaysWhenAnyRowAsks()
        Dim audio = Content(Types.AudioIcon, "AudioPath", "/sounds/bell.mp3", "AudioPlayMode", "RepeatCount", "AudioSettingValue", "3", "PlaySound", Build.Col("Alarm"))
        ' Only the file name of AudioPath is kept, placed under views/audio. One row of two with
        ' Alarm 1 is enough to play, while a single row holding 0 writes nothing.
        Assert.Contains("audioPlayer.play(new IB_SKIN.Audio('./views/audio/bell.mp3', {'repeatCount': 3 }));", Draw(audio, Row("Alarm", "0"), Row("Alarm", "1")))
        Assert.Equal("", Draw(audio, Row("Alarm", "0")))
    End Sub

    <Fact>
    Public Sub DataGrid_SortsFormatsAndNamesItsColumns()
        Dim grid = Content(Types.DataGrid, "Sort", Actual, "Order", "True")
        grid.ViewContentsColumnProperties = New List(Of ViewContentsColumnProperty) From {
            New ViewContentsColumnProperty With {.ColumnDefinition = Actual, .IsVisible = True, .HeaderName = "Count", .HorizontalAlignment = HorizontalAlignment.Right, .DisplayFormat = DisplayFormat.Number},
            New ViewContentsColumnProperty With {.ColumnDefinition = Build.Col("Color"), .IsVisible = False}}
        Dim js = Draw(grid, Rows)
        Assert.Contains(">Count</th>", js)
        ' Right alignment maps to the dt-body-right class. The unset font settings leave a size of
        ' 0px and an empty family.
        Assert.Contains("<td class=""dt-body-right"" style=""font-size: 0px; font-family: ; font-weight: Normal;"">1,234</td>", js)
        ' The value of the hidden Color column is left out of the table.
        Assert.DoesNotContain("#FFFF0000", js)
        ' Order True sorts ascending, and 640 coming before 1234 shows the comparison is numeric,
        ' since as text '1234' would come first.
        Assert.True(js.IndexOf(">640<") < js.IndexOf(">1,234<"))
        Assert.Contains("document.getElementById('table7_wrapper')", js)
        ' With no column properties, every key in the row is shown as a column. Cell text is
        ' HTML-escaped, and a line feed becomes <br>.
        Assert.Contains(">hot &amp; loud<br>now</td>", Draw(Content(Types.DataGrid), Row("Note", "hot & loud" & vbLf & "now")))
        ' Backslashes and percent signs stay as they are, in a plain script string.
        js = Draw(Content(Types.DataGrid), Row("Note", "C:\new\route %3Cb%3E"))
        Assert.Contains("newTag.innerHTML = '<thead", js)
        ' Each backslash is doubled so the script string yields a single one, and '%3C' is written
        ' as it stands.
        Assert.Contains(">C:\\new\\route %3Cb%3E</td>", js)
        ' The auto position counts rows as the sorted table shows them.
        js = Draw(Content(Types.DataGrid, "Sort", Actual, "Order", "True", "AutoPosition", Build.Col("Here")),
                  Row("Line", "A", "Actual", "1234", "Here", "True"), Row("Line", "B", "Actual", "640", "Here", "False"))
        ' Sorted ascending, the rows are 640 (Here False) and then 1234 (Here True), so the start
        ' index is 1; the unsorted order would give 0.
        Assert.Contains("IB_SKIN.scrollTable('table7', 1);", js)
    End Sub

    <Fact>
    Public Sub PieChart_ColoursTransparentSlicesFromThePalette()
        Dim js = Draw(Content(Types.PieChart, "IndependentValuePath", Line, "DependentValuePath", Actual, "Fill", Build.Col("Color")), Rows)
        Assert.Contains("labels : [""A"",""B""],", js)
        Assert.Contains("data: [1234,640],", js)
        ' The first slice keeps the red row colour. The second row's transparent colour is
        ' replaced by a palette colour instead of being drawn invisible.
        Assert.Contains("backgroundColor: ['rgba(255,0,0,1.0)','rgba(255,0,41,1.0)']", js)
        ' A decimal value stays 12.5 and is not rounded.
        Assert.Contains("data: [12.5],", Draw(Content(Types.PieChart, "IndependentValuePath", Line, "DependentValuePath", Actual), Row("Line", "A", "Actual", "12.5")))
    End Sub

    <Fact>
    Public Sub ColumnChart_DrawsABarPerRow()
        Dim js = Draw(Content(Types.ColumnChart, "IndependentValuePath", Line, "DependentValuePath", Actual, "SeriesColor", Build.Col("Color")), Rows)
        Assert.Contains("type: 'bar',", js)
        Assert.Contains("labels: [""A"",""B""],", js)
        Assert.Contains("data:[1234,640],", js)
        ' Unlike the pie chart, the column chart keeps the transparent colour, with alpha 0.0.
        Assert.Contains("backgroundColor: [""rgba(255,0,0,1.0)"",""rgba(255,255,255,0.0)""]", js)
        ' With no Maximum set, the axis maximum equals the largest value, 1234.
        Assert.Contains("max: 1234,", js)
    End Sub

    <Fact>
    Public Sub BarChart_DrawsAHorizontalBarPerRow()
        Dim js = Draw(Content(Types.BarChart, "IndependentValuePath", Line, "DependentValuePath", Actual, "Maximum", "2000"), Rows)
        Assert.Contains("type: 'horizontalBar',", js)
        Assert.Contains("labels: [""A"",""B""],", js)
        Assert.Contains("data:[1234,640],", js)
        ' A set Maximum of 2000 is used as the axis maximum instead of the largest value.
        Assert.Contains("max: 2000,", js)
    End Sub

    ''' <summary>
    ''' Two rows, each with two value columns besides Line; Night on the second row is not a number.
    ''' </summary>
    Private Shared ReadOnly Shifts As Dictionary(Of String, String)() = {
        Row("Line", "A", "Morning", "4", "Night", "5"), Row("Line", "B", "Morning", "6", "Night", "x")}

    <Fact>
    Public Sub StackedBarChart_StacksEveryOtherColumn()
        Dim js = Draw(Content(Types.StackedBarChart, "IndependentValuePath", Line), Shifts)
        Assert.Contains("labels: [""A"",""B""],", js)
        ' Each column other than the label column Line becomes a series, with its data in row
        ' order. The first series colour matches the first cb-Blues colour checked in ModelsTests.
        Assert.Contains("label: 'Morning', " & Environment.NewLine & "  data: [4,6]," & Environment.NewLine & "  backgroundColor: 'rgba(222,235,247,1.0)'", js)
        ' The non-numeric 'x' is charted as 0.
        Assert.Contains("label: 'Night', " & Environment.NewLine & "  data: [5,0]," & Environment.NewLine & "  backgroundColor: 'rgba(158,202,225,1.0)'", js)
    End Sub

    <Fact>
    Public Sub StackedColumnChart_HidesAndColoursColumnsByTheirProperties()
        Dim chart = Content(Types.StackedColumnChart, "IndependentValuePath", Line)
        chart.ViewContentsColumnProperties = New List(Of ViewContentsColumnProperty) From {
            New ViewContentsColumnProperty With {.ColumnDefinition = Build.Col("Morning"), .IsVisible = True, .BackgroundColor = Argb(255, 1, 2, 3)},
            New ViewContentsColumnProperty With {.ColumnDefinition = Build.Col("Night"), .IsVisible = False}}
        Dim js = Draw(chart, Shifts)
        ' A column property's BackgroundColor overrides the palette, and a column with IsVisible
        ' false is left out entirely.
        Assert.Contains("label: 'Morning', " & Environment.NewLine & "  data: [4,6]," & Environment.NewLine & "  backgroundColor: 'rgba(1,2,3,1.0)'", js)
        Assert.DoesNotContain("Night", js)
    End Sub

    <Fact>
    Public Sub LineChart_DrawsTwoSeriesOnOneScale()
        Dim js = Draw(Content(Types.LineChart, "IndependentValuePath", Line, "DependentValuePath", Actual, "DependentValuePath2", Build.Col("Plan"), "SeriesColor", "#FF0000FF"),
                      Row("Line", "A", "Actual", "10.5", "Plan", "100"), Row("Line", "B", "Actual", "", "Plan", "200"))
        Assert.Contains("type: 'line',", js)
        ' SeriesColor colours the first series. The empty Actual on row B leaves an empty slot
        ' after the comma rather than a 0.
        Assert.Contains("borderColor: 'rgba(0,0,255,1.0)'," & Environment.NewLine & "        data: [10.5,]", js)
        Assert.Contains("data: [100,200]", js)
        ' Both series share one axis: min is 10 for a smallest value of 10.5, and max is 200,
        ' taken from the Plan series.
        Assert.Contains("min: 10,", js)
        Assert.Contains("max: 200,", js)
    End Sub

    <Fact>
    Public Sub TimelineChart_PlacesASpanPerRow()
        Dim js = Draw(Content(Types.TimelineChart, "TimelineChartStartTimeColumn", "2026-01-01T08:00", "TimelineChartEndTimeColumn", "2026-01-01T20:00",
                              "TimelineChartTimeUnitStartTimeColumn", Build.Col("S"), "TimelineChartTimeUnitEndTimeColumn", Build.Col("E"),
                              "TimelineChartTimeUnitLabelColumn", Build.Col("Name"), "TimelineChartTimeUnitColor", Build.Col("Color")),
                      Row("S", "2026-01-01T09:00", "E", "2026-01-01T10:30", "Name", "Gear", "Color", "#FF00FF00"))
        ' Start, end and label come from the bound columns exactly as written, and the span colour
        ' comes from the row's Color in rgba form.
        Assert.Contains("""startTime"": ""2026-01-01T09:00"",", js)
        Assert.Contains("""endTime"": ""2026-01-01T10:30"",", js)
        Assert.Contains("""color"": ""rgba(0,255,0,1.0)"",", js)
        Assert.Contains("""label"": ""Gear""", js)
        ' The chart start comes from the unbound default value.
        Assert.Contains("start: '2026-01-01T08:00',", js)
        Assert.Contains("label: item.label", js)
        ' Sorted on a column, descending: the later span comes first.
        js = Draw(Content(Types.TimelineChart, "TimelineChartTimeUnitStartTimeColumn", Build.Col("S"), "TimelineChartTimeUnitEndTimeColumn", Build.Col("E"),
                          "TimelineChartTimeUnitLabelColumn", Build.Col("Name"), "Sort", Build.Col("S"), "Order", "False"),
                  Row("S", "09:00", "E", "10:00", "Name", "Gear"), Row("S", "11:00", "E", "12:00", "Name", "Shaft"))
        Assert.True(js.IndexOf("Shaft") < js.IndexOf("Gear"))
    End Sub
End Class
