' Builds the script that draws a stacked horizontal bar chart with Chart.js from rows of string
' columns. SetBindDatas copies and optionally sorts the rows, takes the independent column out as
' the bar labels, and leaves the other columns as stacked series. GetCreateJS then reads that
' state through GenerateData, GenerateDataset and GenerateOption. SetBindDatas must therefore run
' before GetCreateJS, since OrderedData and IndependentValues are filled only there.
Imports System.Text
Imports Newtonsoft.Json

Public Class StackedBarChartAutoContentsViewModel
    Inherits ChartBaseAutoContentsViewModel
    ''' <summary>
    ''' Copies of the bound rows in display order. After SetBindDatas they no longer hold the
    ''' independent column, so each remaining key is one series.
    ''' </summary>
    Private OrderedData As IEnumerable(Of Dictionary(Of String, String))

    Private ReadOnly Property IndependentColumnName As String
        Get
            If IsNothing(ViewContents.IndependentValuePathBindSetting.BindColmun) Then Return Nothing
            Return ViewContents.IndependentValuePathBindSetting.BindColmun.ColumnName
        End Get
    End Property

    Private _IndependentValues As IEnumerable(Of String)
    Private Property IndependentValues As IEnumerable(Of String)
        Get
            Return _IndependentValues
        End Get
        Set
            _IndependentValues = Value
        End Set
    End Property

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        ' Each row is copied into a new dictionary, so removing the independent column below
        ' leaves the caller's rows untouched. ToArray fixes the order so later passes see the same
        ' sequence.
        OrderedData = datas.Select(Function(dic) New Dictionary(Of String, String)(dic)).ToArray()

        ' Sorting happens only when a sort column is bound, at least one row exists and the first
        ' row has that column; otherwise the input order is kept.
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any() Then
            Dim first = datas.First
            Dim value As String = Nothing
            If first.TryGetValue(ViewContents.SortBindSetting.BindColmun.ColumnName, value) Then
                Dim sortKey = ViewContents.SortBindSetting.BindColmun.ColumnName
                ' The default value of OrderBindSetting picks the direction: true sorts ascending,
                ' false descending. Values compare as strings, so "10" sorts before "9".
                Dim sortDirection = If(ViewContents.OrderBindSetting.DefaultValue, "ASC", "DESC")
                If sortDirection = "ASC" Then
                    ' FirstOrDefault over the pairs yields Nothing for rows lacking the key, and
                    ' such rows come first in ascending order.
                    OrderedData =
                        OrderedData.OrderBy(Function(d) d.FirstOrDefault(Function(c) c.Key = sortKey).Value).ToArray()
                Else
                    OrderedData =
                        OrderedData.OrderByDescending(Function(d) d.FirstOrDefault(Function(c) c.Key = sortKey).Value).ToArray()
                End If
            End If
        End If

        ' Labels are taken before the column is removed below and in the same order as
        ' OrderedData, so label i matches the bars built from row i.
        IndependentValues =
            OrderedData.Select(Function(d) d(IndependentColumnName)).ToArray()


        ' Removing the independent column leaves only series columns in each row; GenerateData
        ' relies on this when it reads the dataset keys from the first row.
        For Each d In OrderedData
            If d.ContainsKey(IndependentColumnName) Then d.Remove(IndependentColumnName)
        Next

        MyBase.SetBindDatas(datas)
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' Right and bottom padding are the space between the element and the view edges; for
        ' example, viewWidth 800, Left 100 and Width 500 give paddingRight 200.
        Dim paddingRight = viewWidth - (Left + Width)
        Dim paddingBottom = viewHeight - (Top + Height)
        Dim sb = New StringBuilder()
        sb.AppendLine("")
        sb.AppendLine("(function() {")
        ' Clones the page's chartCanvas element, gives the clone an id ending in this content's ID
        ' so several charts can coexist, and appends it to cDiv, which must exist where the script
        ' runs.
        sb.AppendLine("  var cc = document.getElementById('chartCanvas').cloneNode(true);")
        sb.AppendLine("  cc.id = 'chartCanvas{0}';", ViewContents.ID)
        sb.AppendLine("  cDiv.appendChild(cc);")
        sb.AppendLine("    var chart = new Chart(cc.getContext('2d'), {")
        ' 'horizontalBar' puts the labels on the y axis and the values on the x axis, which is why
        ' GenerateOption writes min and max under xAxes.
        sb.AppendLine("        type: 'horizontalBar',")
        sb.AppendLine("        data: {0},", GenerateData())
        sb.AppendLine("        options: {0}", GenerateOption(Left, Top, paddingRight, paddingBottom, MinimumValue, MaximumValue))
        sb.AppendLine("    });")
        sb.AppendLine("})();")
        Return sb.ToString()
    End Function

    Private Function GenerateData() As String
        ' Each label becomes a double-quoted JSON string with HTML characters escaped, and the
        ' labels are joined by commas into the body of a JS array.
        Dim labels = String.Join(",", IndependentValues.Select(Function(item) JsonConvert.ToString(item, """"c, StringEscapeHandling.EscapeHtml)))

        ' Series keys come from the first row only, and every row must hold each of them because
        ' GenerateDataset indexes each row by key. With no rows, no datasets are produced.
        Dim dataSetKeys =
            If(Not IsNothing(OrderedData) AndAlso OrderedData.Any(),
               OrderedData.FirstOrDefault().Keys.ToArray(),
               Enumerable.Empty(Of String)())

        ' The indexed Select overload gives each key its position, which picks its palette colour;
        ' hidden columns return Nothing and the Where drops them.
        Dim datasets = String.Join(",",
            dataSetKeys.Select(
                Function(key, index) GenerateDataset(key, dataSetKeys.Count, index)).Where(Function(c) Not String.IsNullOrEmpty(c)))

        Dim sb = New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("    labels: [{0}],", labels)
        sb.AppendLine("    datasets: [{0}],", datasets)
        sb.AppendLine("}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds one dataset object for the column key, holding its values across all rows in
    ''' OrderedData order and a colour that is either configured for the column or taken from a
    ''' palette.
    ''' </summary>
    Private Function GenerateDataset(key As String, count As Integer, index As Integer) As String
        ' The column's configured properties, if any, are found by matching the column
        ' definition's name to key.
        Dim viewContentColumnProperty = If(Not IsNothing(ViewContents.ViewContentsColumnProperties),
                        ViewContents.ViewContentsColumnProperties.FirstOrDefault(Function(c) c.ColumnDefinition.ColumnName = key),
                        Nothing)

        Dim data = OrderedData.Select(Function(d)
                                          Dim value = 0.0
                                          ' Values that do not parse as Double are drawn as 0, so
                                          ' each series keeps one value per label.
                                          If Double.TryParse(d(key), value) Then
                                              Return value
                                          End If
                                          Return 0
                                      End Function)

        ' Without configured properties, the colour is entry index of a cb-Blues palette of count
        ' colours; for example, key 2 of 4 takes the third of four colours. count includes hidden
        ' columns, so hidden keys still use a palette slot.
        Dim color = If(Not IsNothing(viewContentColumnProperty), viewContentColumnProperty.BackgroundColor, Models.ColorPalettes.GetColors("cb-Blues", count)(index))

        ' A column marked invisible yields Nothing, which GenerateData filters out.
        If Not IsNothing(viewContentColumnProperty) AndAlso Not viewContentColumnProperty.IsVisible Then Return Nothing

        Dim sb = New StringBuilder()
        sb.AppendLine("{")
        ' The label is a single-quoted JS string with HTML characters escaped.
        sb.AppendLine("  label: {0}, ", JsonConvert.ToString(key, "'"c, StringEscapeHandling.EscapeHtml))
        sb.AppendLine("  data: [{0}],", String.Join(",", data))
        sb.AppendLine("  backgroundColor: '{0}'", GetJSRGBA(color))
        sb.AppendLine("}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the options object. left and top come from the element's position, and right and
    ''' bottom come from the view padding computed in GetCreateJS.
    ''' </summary>
    Private Function GenerateOption(left As Double, top As Double, right As Double, bottom As Double, min As Double?, max As Double?) As String
        ' These four settings are resolved against BindData, so they can vary with the bound data.
        Dim displayLabelTicks = ViewContents.IsVisibleXAsixLabelTicks(BindData)
        Dim displayLegend = ViewContents.IsDisplayChartLegend(BindData)
        Dim legendFontSize = ViewContents.GetLegendFontSize()
        Dim tooltipFontSize = ViewContents.GetTooltipFontSize()

        Dim sb = New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("   legend: { ")
        sb.AppendLine("       display: {0}, ", displayLegend.ToJSString())
        sb.AppendLine("       labels: {")
        sb.AppendLine("         fontColor: '{0}',", ForegroundValue.GetJSRGBA())
        sb.AppendLine("         fontSize: {0} ", legendFontSize)
        sb.AppendLine("       }")
        sb.AppendLine("   }, ")
        sb.AppendLine("   tooltips: { ")
        sb.AppendLine("       titleFontSize: {0}, ", tooltipFontSize)
        sb.AppendLine("       bodyFontSize: {0}, ", tooltipFontSize)
        sb.AppendLine("   }, ")
        sb.AppendLine("   maintainAspectRatio: false,")
        sb.AppendLine("   responsive: false,")
        ' With a fixed size and no animation, the chart keeps the cloned canvas's size and draws
        ' in its final state at once.
        sb.AppendLine("   animation: false,")

        sb.AppendLine("   layout: {")
        sb.AppendLine("       padding: {")
        sb.AppendLine("         left: {0},", left)
        sb.AppendLine("         top: {0},", top)
        sb.AppendLine("         right: {0},", right)
        sb.AppendLine("         bottom: {0}", bottom)
        sb.AppendLine("       }")
        sb.AppendLine("   },")
        sb.AppendLine("   scales: {")
        sb.AppendLine("       xAxes: [{")
        sb.AppendLine("          ticks : {")
        sb.AppendLine("            display: {0},", displayLabelTicks.ToJSString())
        sb.AppendLine("            fontSize: {0},", CInt(FontSizeValue))
        sb.AppendLine("            fontColor: '{0}',", ForegroundValue.GetJSRGBA())
        ' min and max are written only when they have values; without them the value axis chooses
        ' its own range.
        If min.HasValue Then
            sb.AppendLine("             min: {0},", min.Value)
        End If
        If max.HasValue Then
            sb.AppendLine("             max: {0},", max.Value)
        End If
        sb.AppendLine("           },")

        sb.AppendLine("        gridLines: {")
        sb.AppendLine("            autoSkip: {0},", IsTickLabelAutoSkip)
        sb.AppendLine("            color: '{0}',", GridLineColor.GetJSRGBA())
        sb.AppendLine("            zeroLineColor: '{0}',", GridLineColor.GetJSRGBA())
        sb.AppendLine("            zeroLineWidth: 1")
        sb.AppendLine("        },")

        ' stacked is set on both axes, so the datasets of one label add up into a single bar
        ' instead of standing side by side.
        sb.AppendLine("        stacked: true,")
        sb.AppendLine("       }],")


        sb.AppendLine("      yAxes: [{")
        sb.AppendLine("        stacked: true,")

        sb.AppendLine("        ticks: {")
        sb.AppendLine("            fontSize: {0},", CInt(FontSizeValue))
        sb.AppendLine("            fontColor: '{0}'", ForegroundValue.GetJSRGBA())
        sb.AppendLine("        },")

        sb.AppendLine("        gridLines: {")
        sb.AppendLine("            autoSkip: {0},", IsTickLabelAutoSkip)
        sb.AppendLine("            color: '{0}',", GridLineColor.GetJSRGBA())
        sb.AppendLine("            zeroLineColor: '{0}',", GridLineColor.GetJSRGBA())
        sb.AppendLine("            zeroLineWidth: 1")
        sb.AppendLine("        }")

        sb.AppendLine("      }]")


        sb.AppendLine("   }")

        sb.AppendLine("}")
        Return sb.ToString()
    End Function

End Class
