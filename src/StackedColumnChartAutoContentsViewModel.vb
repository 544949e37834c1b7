' Turns bound rows of column-name/value strings into a script that builds a stacked bar chart with
' Chart.js on a cloned canvas. SetBindDatas must run before GetCreateJS: it copies and optionally
' sorts the rows, pulls the independent column out as category labels, and leaves only series
' columns in OrderedData. GetCreateJS then combines GenerateData, which makes one dataset per
' remaining column, with GenerateOption, which sets legend, tooltips, padding and stacked axes.
' Every user string placed into the script passes through EncodeJSString first.
Imports Models

Public Class StackedColumnChartAutoContentsViewModel
    Inherits ChartBaseAutoContentsViewModel

    Public Sub New(ByVal viewContents As ViewContents, ByVal viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Private ReadOnly Property IndependentColumnName As String
        Get
            ' Returns Nothing when no independent column is bound.
            If IsNothing(ViewContents.IndependentValuePathBindSetting.BindColmun) Then Return Nothing
            Return ViewContents.IndependentValuePathBindSetting.BindColmun.ColumnName
        End Get

    End Property

    Private OrderedData As IEnumerable(Of Dictionary(Of String, String))
    Private Property IndependentValues As IEnumerable(Of String)

    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        ' Each row dictionary is copied, so removing the independent column later leaves the
        ' caller's dictionaries untouched.
        OrderedData = datas.Select(Function(dic) New Dictionary(Of String, String)(dic)).ToArray()

        ' The sort column is checked against the first row only. An empty input or an unknown sort
        ' column keeps the incoming order.
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any() Then
            Dim first = datas.First()
            Dim value As String = Nothing
            If first.TryGetValue(ViewContents.SortBindSetting.BindColmun.ColumnName, value) Then
                Dim keyName = ViewContents.SortBindSetting.BindColmun.ColumnName
                ' A true default value on the order setting means ascending, and anything else
                ' means descending.
                Dim sortDirection = If(CBool(ViewContents.OrderBindSetting.DefaultValue), "ASC", "DESC")
                If sortDirection = "ASC" Then
                    ' Values are compared as strings, not numbers, so "10" sorts before "9".
                    OrderedData = OrderedData _
                        .OrderBy(Function(d) d.FirstOrDefault(Function(c) c.Key = keyName).Value) _
                        .ToArray()
                Else
                    OrderedData = OrderedData _
                        .OrderByDescending(Function(d) d.FirstOrDefault(Function(c) c.Key = keyName).Value) _
                        .ToArray()
                End If
            End If

        End If
        ' Every row must contain the independent column, because indexing a missing key throws.
        ' The labels are taken before the column is removed, so they stay aligned with the rows.
        IndependentValues = OrderedData.Select(Function(d) d(IndependentColumnName)).ToArray()
        For Each item In OrderedData
            If item.ContainsKey(IndependentColumnName) Then
                item.Remove(IndependentColumnName)
            End If
        Next
        ' The base class receives rows that no longer contain the independent column.
        MyBase.SetBindDatas(OrderedData)
    End Sub

    Public Overrides Function GetCreateJS(ByVal viewWidth As Integer, ByVal viewHeight As Integer) As String
        ' The chart area's right and bottom distances from the view edges become the layout
        ' padding. For example, with viewWidth 800, Left 50 and Width 600, paddingRight is 150.
        Dim paddingRight As Double = viewWidth - (Left + Width)
        Dim paddingBottom As Double = viewHeight - (Top + Height)
        Dim js As New System.Text.StringBuilder()
        js.AppendLine("")
        js.AppendLine("(function() {")
        ' The page's chartCanvas element serves as a template. Each clone gets an id suffixed with
        ' ViewContents.ID and is appended to cDiv, which the surrounding script must already
        ' define.
        js.AppendLine("  var cc = document.getElementById('chartCanvas').cloneNode(true);")
        js.AppendLine("  cc.id = 'chartCanvas{0}';", ViewContents.ID)
        js.AppendLine("  cDiv.appendChild(cc);")

        js.AppendLine("    var chart = new Chart(cc.getContext('2d'), {")
        js.AppendLine("        type: 'bar',")
        js.AppendLine("        data: {0},", GenerateData())
        js.AppendLine("        options: {0}", GenerateOption(Left, Top, paddingRight, paddingBottom, MinimumValue, MaximumValue))
        js.AppendLine("    });")
        js.AppendLine("})();")
        Return js.ToString()
    End Function

    Private Function GenerateData() As String
        Dim labelsTxt = String.Join(",", IndependentValues.Select(Function(item) """" & EncodeJSString(item) & """"))
        ' Series names come from the keys of the first row only. With rows {Month, A, B} and Month
        ' as the independent column, the datasets are A and B.
        Dim dataSetKeys = If(
            Not IsNothing(OrderedData) AndAlso OrderedData.Any(),
            OrderedData.FirstOrDefault().Keys.ToArray(),
            Enumerable.Empty(Of String)())
        Dim datasetsTxt = String.Join(
            ",",
            dataSetKeys _
                .Select(Function(key, index) GenerateDataset(key, dataSetKeys.Count, index)) _
                .Where(Function(c) Not String.IsNullOrEmpty(c)))

        Dim js = New System.Text.StringBuilder()
        js.AppendLine("{")
        js.AppendLine("    labels: [{0}],", labelsTxt)
        js.AppendLine("    datasets: [{0}],", datasetsTxt)
        js.AppendLine("}")
        Return js.ToString()
    End Function

    Private Function GenerateDataset(key As String, count As Integer, index As Integer) As String
        ' A column property whose name matches the key overrides the palette color and can hide
        ' the series.
        Dim columnProperty = _
            If(
                Not IsNothing(ViewContents.ViewContentsColumnProperties),
                ViewContents.ViewContentsColumnProperties.FirstOrDefault(Function(c) c.ColumnDefinition.ColumnName = key),
                Nothing)

        Dim values = OrderedData.Select(
            Function(d)
                Dim v As Double
                ' Missing values are not allowed because d(key) throws for an absent key. Text
                ' that does not parse as a number is plotted as 0.
                Return If(Double.TryParse(d(key), v), v, 0)
            End Function)

        Dim fillColor =
            If(IsNothing(columnProperty),
               ColorPalettes.GetColors("cb-Blues", count)(index),
               columnProperty.BackgroundColor
               )

        If Not IsNothing(columnProperty) AndAlso Not columnProperty.IsVisible Then Return Nothing

        Dim js = New System.Text.StringBuilder()
        js.AppendLine("{")
        js.AppendLine("  label: '{0}', ", EncodeJSString(key))
        js.AppendLine("  data: [{0}],", String.Join(",", values))
        js.AppendLine("  backgroundColor: '{0}'", fillColor.GetJSRGBA())
        js.AppendLine("}")
        Return js.ToString()
    End Function

    Private Function GenerateOption(left As Double, top As Double, right As Double, bottom As Double, min As Double?, max As Double?) As String

        ' The visibility flag of the value axis and the legend flag both depend on the bound data.
        Dim isVisibleYAxisLabelTicks As Boolean = ViewContents.IsVisibleXAsixLabelTicks(BindData)
        Dim displayLegend As Boolean = ViewContents.IsDisplayChartLegend(BindData)
        Dim legendFontSize As Double = ViewContents.GetLegendFontSize()
        Dim tooltipFontSize As Double = ViewContents.GetTooltipFontSize()

        Dim js = New System.Text.StringBuilder()
        js.AppendLine("{")
        '《凡例の設定　start》
        js.AppendLine("   legend: { ")
        js.AppendFormat("       display: {0}, ", displayLegend.ToJSString)
        js.AppendLine("       labels: {")
        js.AppendLine("         fontColor: '{0}',", ForegroundValue.GetJSRGBA())
        js.AppendLine("           fontSize: {0} ", legendFontSize)
        js.AppendLine("       }")
        js.AppendLine("   }, ")
        '《凡例の設定　end》
        '《ツールチップの設定 start》
        js.AppendLine("   tooltips: { ")
        js.AppendLine("       titleFontSize: {0}, ", tooltipFontSize)
        js.AppendLine("       bodyFontSize: {0}, ", tooltipFontSize)
        js.AppendLine("   }, ")
        '《ツールチップの設定 end》
        js.AppendLine("   maintainAspectRatio: false,")
        js.AppendLine("   responsive: false,")
        js.AppendLine("   animation: false,")
        js.AppendLine("   layout: {")
        js.AppendLine("       padding: {")
        js.AppendLine("         left: {0},", left)
        js.AppendLine("         top: {0},", top)
        js.AppendLine("         right: {0},", right)
        js.AppendLine("         bottom: {0}", bottom)
        js.AppendLine("       }")
        js.AppendLine("   },")
        js.AppendLine("   scales: {")
        js.AppendLine("       xAxes: [{")
        js.AppendLine("          ticks : {")
        js.AppendLine("            fontSize: {0},", CInt(FontSizeValue))
        js.AppendLine("            fontColor: '{0}',", ForegroundValue.GetJSRGBA())
        ' min and max are written only when set, so Chart.js otherwise picks the range itself, and
        ' they apply only to the category axis ticks.
        If min.HasValue Then
            js.AppendLine("             min: {0},", min.Value)
        End If
        If max.HasValue Then
            js.AppendLine("             max: {0},", max.Value)
        End If
        js.AppendLine("        },")
        js.AppendLine("        gridLines: {")
        js.AppendLine("          color: '{0}',", GridLineColor.GetJSRGBA())
        js.AppendLine("          zeroLineWidth: 1,")
        js.AppendLine("          zeroLineColor: '{0}',", GridLineColor.GetJSRGBA())
        js.AppendLine("        },")
        ' Stacking is enabled on both axes, and both are needed for the series to pile into a
        ' single column per label.
        js.AppendLine("        stacked: true")
        js.AppendLine("      }],")

        js.AppendLine("      yAxes: [{")
        js.AppendFormat("            display: {0},", isVisibleYAxisLabelTicks.ToJSString)
        js.AppendLine("        stacked: true,")
        js.AppendLine("        ticks: {")
        js.AppendLine("            autoSkip: {0},", IsTickLabelAutoSkip)
        js.AppendLine("            fontSize: {0},", CInt(FontSizeValue))
        js.AppendLine("            fontColor: '{0}'", ForegroundValue.GetJSRGBA())
        js.AppendLine("        },")

        js.AppendLine("        gridLines: {")
        js.AppendLine("            autoSkip: {0},", IsTickLabelAutoSkip)
        js.AppendLine("            color: '{0}',", GridLineColor.GetJSRGBA())
        js.AppendLine("            zeroLineColor: '{0}',", GridLineColor.GetJSRGBA())
        js.AppendLine("            zeroLineWidth: 1")
        js.AppendLine("        }")
        js.AppendLine("      }]")
        js.AppendLine("   },")
        js.AppendLine("   plugins: {")
        ' The returned text is placed inside the plugins object and controls the value labels
        ' plugin.
        js.AppendLine(AddChartJSPluginLabel())
        js.AppendLine("   }")
        js.AppendLine("}")


        Return js.ToString()

    End Function

    Private Shared Function EncodeJSString(value As String) As String
        ' A null or empty value becomes an empty string.
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            Dim code As Integer = AscW(ch)
            If ch = "\"c Then
                sb.Append("\\")
            ElseIf code < &H20 OrElse ch = "'"c OrElse ch = """"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "&"c OrElse code = &H2028 OrElse code = &H2029 Then
                sb.Append("\u").Append(code.ToString("x4"))
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    Private Function AddChartJSPluginLabel() As String
        Dim js = New System.Text.StringBuilder()
        ' When value labels are off, the labels plugin is set to false, which turns it off for
        ' this chart. When they are on, the value of each bar is drawn in bold using the axis font
        ' size and color.
        If Not ShowValueLabel Then
            js.AppendLine("     labels: false")
        Else
            js.AppendLine("     labels: {")
            js.AppendLine("          render: 'value',")
            js.AppendLine("          fontStyle: 'bold',")
            js.AppendLine("          fontSize: {0},", CInt(FontSizeValue))
            js.AppendLine("          fontColor: '{0}',", ForegroundValue.GetJSRGBA())
            js.AppendLine("     }")
        End If
        Return js.ToString()
    End Function

End Class
