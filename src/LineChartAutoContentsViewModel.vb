' Builds the JavaScript that draws a line or bar chart with Chart.js from rows of
' column-name/value strings, with an optional second series. SetBindDatas must run first: it can
' sort the rows by a configured column, passes them to the base class, and turns them into one
' ChartItem list per value column in ChartItems. GetCreateJS then reads ChartItems and the
' ViewContents settings, calling CreateDatasetJS, CreateScaleJS, ToJSStringLiteral and
' AddChartJSPluginLabel to emit a self-invoking script. That script clones the chartCanvas element
' into cDiv and creates the chart on the clone.
Imports Models
Imports System.Text
Imports System.Windows.Media

Public Class LineChartAutoContentsViewModel
    Inherits ChartBaseAutoContentsViewModel

    ''' <summary>
    ''' One list per series. Index 0 holds the first value column and index 1 the optional second,
    ''' and that index picks the colors, the scale bounds and the dataset type later on.
    ''' </summary>
    Private ChartItems As New List(Of List(Of ChartItem))
    ''' <summary>
    ''' The rows after the optional sort, kept so the base class and ConvertToChartItems read the
    ''' same order.
    ''' </summary>
    Private OrderedData As IEnumerable(Of Dictionary(Of String, String))

    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    ''' <summary>
    ''' Set bound for the second scale. CreateScaleJS uses it only for index 1, and when it is
    ''' Nothing the bound comes from the data.
    ''' </summary>
    Public ReadOnly Property Maximum2Value As Double?
        Get
            Return ViewContents.GetMaximum2(Of Double?)(BindData)
        End Get
    End Property

    Public ReadOnly Property Minimum2Value As Double?
        Get
            Return ViewContents.GetMinimum2(Of Double?)(BindData)
        End Get
    End Property

    ''' <summary>
    ''' Color of the first series. CreateDatasetJS writes it as the borderColor of dataset 0.
    ''' </summary>
    Public ReadOnly Property Series1ColorValue() As Color
        Get
            Return ViewContents.GetChartSeriesColor(BindData)
        End Get
    End Property

    Public ReadOnly Property Series2ColorValue() As Color
        Get
            Return ViewContents.GetChartSeries2Color(BindData)
        End Get
    End Property

    Public ReadOnly Property ChartType2 As ViewParts.ChartType
        Get
            Dim value = ViewContents.GetChartType2(Of ViewParts.ChartType?)(BindData)
            ' An unset type falls back to Line.
            If Not value.HasValue Then Return ViewParts.ChartType.Line
            Return value.Value
        End Get
    End Property

    ''' <summary>
    ''' グラフのデータを設定します。
    ''' </summary>
    ''' <param name="datas"></param>
    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        'データの並び順設定
        Me.OrderedData = datas.Select(Function(dic) New Dictionary(Of String, String)(dic)).ToArray
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any Then
            Dim firstData = datas.First
            Dim key = ViewContents.SortBindSetting.BindColmun.ColumnName
            Dim value As String = Nothing
            ' The sort runs only when the first row has the sort column. Rows lacking it then sort
            ' by a Nothing key, which OrderBy places before any string.
            If firstData.TryGetValue(key, value) Then
                Dim orderKey = ViewContents.SortBindSetting.BindColmun.ColumnName
                ' A true setting gives ascending order. Keys are compared as strings, so "10"
                ' sorts before "9".
                If If(CBool(ViewContents.OrderBindSetting.DefaultValue), "ASC", "DESC") = "ASC" Then
                    OrderedData = datas.OrderBy(Function(d) d.FirstOrDefault(Function(c) c.Key = orderKey).Value)
                Else
                    OrderedData = datas.OrderByDescending(Function(d) d.FirstOrDefault(Function(c) c.Key = orderKey).Value)
                End If
            End If
        End If

        MyBase.SetBindDatas(OrderedData)

        'データ--------------------------------------------------------------------------------
        Dim independent As String = String.Empty
        Dim dependent As String = String.Empty
        Dim dependent2 As String = String.Empty
        'X軸
        If Not IsNothing(ViewContents.DependentValuePathBindSetting.BindColmun) Then
            dependent = ViewContents.DependentValuePathBindSetting.BindColmun.ColumnName
        End If
        If Not IsNothing(ViewContents.DependentValuePath2BindSetting.BindColmun) Then
            dependent2 = ViewContents.DependentValuePath2BindSetting.BindColmun.ColumnName
        End If
        'Y軸
        If Not IsNothing(ViewContents.IndependentValuePathBindSetting.BindColmun) Then
            'ラベル
            independent = ViewContents.IndependentValuePathBindSetting.BindColmun.ColumnName
        End If
        ' Clearing first keeps repeated calls from stacking series. The first list is always
        ' added, even when empty, so ChartItems(0) exists for GetCreateJS.
        ChartItems.Clear
        ChartItems.Add(ConvertToChartItems(Me.OrderedData, independent, dependent))
        ' A second series exists only when a second value column is configured.
        If Not String.IsNullOrEmpty(dependent2) Then
            ChartItems.Add(ConvertToChartItems(Me.OrderedData, independent, dependent2))
        End If

    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' All is true for an empty list, so a call before any SetBindDatas also returns an empty
        ' string.
        If ChartItems.All(Function(item) Not item.Any) Then Return String.Empty
        ' Category labels come from the first series only. Each name goes through
        ' ToJSStringLiteral so it cannot break out of the quoted literal.
        Dim labelJS = String.Join(",", ChartItems(0).Select(Function(x) ToJSStringLiteral(x.Name)))

        ' Padding turns the chart's rectangle into insets inside the view. For example, viewWidth
        ' 800, Left 50 and Width 600 give a right padding of 150.
        Dim paddingRight As Double = viewWidth - (Me.Left + Me.Width)
        Dim paddingBottom As Double = viewHeight - (Me.Top + Me.Height)

        Dim isHorizontalBar = ChartType2 = ViewParts.ChartType.HorizontalBar
        Dim displayXAxisLabelTicks As Boolean = ViewContents.IsVisibleXAsixLabelTicks(BindData)
        'グラフオプション
        Dim displayLegend As Boolean = ViewContents.IsDisplayChartLegend(BindData)
        Dim legendFontSize As Double = ViewContents.GetLegendFontSize
        Dim tooltipFontSize As Double = ViewContents.GetTooltipFontSize

        Dim js As New StringBuilder

        ' Wrapping the script in a function that calls itself keeps data, chartData and cc out of
        ' the page's global scope.
        js.AppendLine("(function() { ")

        js.AppendLine("  var data = {")
        js.AppendLine("      labels: [{0}], ", labelJS)
        js.AppendLine("      datasets:  [{0}]",
                                   String.Join("  , ",
                                               Me.ChartItems.Select(
                                               Function(d, i) Me.CreateDatasetJS(i, d))))
        js.AppendLine("  };")

        js.AppendLine("  var chartData = {")
        js.AppendLine("      type: '{0}',", If(isHorizontalBar, "bar", "line"))
        js.AppendLine("      data: data,")

        js.AppendLine("      options: {")
        js.AppendLine("          legend: { ")
        js.AppendLine("             display: {0}, ", displayLegend.ToJSString)
        js.AppendLine("             labels: { ")
        js.AppendLine("                 fontSize: {0} ", legendFontSize)
        js.AppendLine("             }, ")
        js.AppendLine("          }, ")
        js.AppendLine("          tooltips: { ")
        js.AppendLine("             titleFontSize: {0}, ", tooltipFontSize)
        js.AppendLine("             bodyFontSize: {0}, ", tooltipFontSize)
        js.AppendLine("          }, ")

        js.AppendLine("          maintainAspectRatio: false,")
        js.AppendLine("          animation: false,")
        js.AppendLine("          responsive: false,")
        js.AppendLine("          layout: {")
        js.AppendLine("              padding: {")
        js.AppendLine("                  left: {0},",
                                                Me.Left)
        js.AppendLine("                  top: {0},",
                                                Me.Top)
        js.AppendLine("                  right: {0},",
                                                paddingRight)
        js.AppendLine("                  bottom: {0}",
                                                paddingBottom)
        js.AppendLine("              }")
        js.AppendLine("          },")

        ' Outside horizontal-bar mode, both series share one left y axis. Its bounds use index 0
        ' settings over the items of both series.
        If Not ChartType2 = ViewParts.ChartType.HorizontalBar Then
            js.AppendLine("          scales: {")
            js.AppendLine("              yAxes: [{0}],",
                                    String.Join("  , ",
                                                New String() {Me.CreateScaleJS(0, Me.ChartItems.SelectMany(Function(c) c))}))
            js.AppendLine("              xAxes: [{")
            js.AppendLine("                  gridLines: {")
            js.AppendLine("                      color: '{0}',", GetJSRGBA(Me.GridLineColor))
            js.AppendLine("                      zeroLineColor: '{0}',", GetJSRGBA(Me.GridLineColor))
            js.AppendLine("                      zeroLineWidth: 1")
            js.AppendLine("                  },")
            js.AppendLine("                  ticks: {")
            js.AppendFormat("            display: {0},", displayXAxisLabelTicks.ToString.ToLower)
            js.AppendLine("                      autoSkip: {0},",
                                                Me.IsTickLabelAutoSkip)
            js.AppendLine("                      fontSize: {0},",
                                                CInt(Me.FontSizeValue))
            js.AppendLine("                      fontColor: '{0}'",
                                                GetJSRGBA(Me.ForegroundValue))
            js.AppendLine("                  }")
            js.AppendLine("              }]")
            js.AppendLine("          },")
        Else
            js.AppendLine("          scales: {")
            ' In horizontal-bar mode each series gets its own y axis. Axis 0 sits on the left and
            ' axis 1 on the right.
            js.AppendLine("              yAxes: [{0}],",
                                    String.Join("  , ",
                                                Me.ChartItems.Select(
                                                Function(d, index) Me.CreateScaleJS(index, d))))
            js.AppendLine("              xAxes: [{")
            js.AppendLine("                  gridLines: {")
            js.AppendLine("                      color: '{0}',", GetJSRGBA(Me.GridLineColor))
            js.AppendLine("                      zeroLineColor: '{0}',", GetJSRGBA(Me.GridLineColor))
            js.AppendLine("                      zeroLineWidth: 1")
            js.AppendLine("                  },")
            js.AppendLine("                  ticks: {")
            js.AppendFormat("            display: {0},", displayXAxisLabelTicks.ToString.ToLower)
            js.AppendLine("                      autoSkip: {0},",
                                                Me.IsTickLabelAutoSkip)
            js.AppendLine("                      fontSize: {0},",
                                                CInt(Me.FontSizeValue))
            js.AppendLine("                      fontColor: '{0}'",
                                                GetJSRGBA(Me.ForegroundValue))
            js.AppendLine("                  }")
            js.AppendLine("              }]")
            js.AppendLine("          },")
        End If

        js.AppendLine("          plugins: {")
        js.AppendLine(Me.AddChartJSPluginLabel)
        js.AppendLine("          }")

        js.AppendLine("      },")

        js.AppendLine("  };")

        '描画
        js.AppendLine("  var cc = document.getElementById('chartCanvas').cloneNode(true);")
        js.AppendLine("  cc.id = 'chartCanvas3';")
        js.AppendLine("  cDiv.appendChild(cc);")

        js.AppendLine("  var char = new Chart(cc.getContext('2d'), chartData)")
        js.AppendLine("})(); ")
        Return js.ToString
    End Function

    ''' <summary>
    ''' 指定したデータソースに基づいてChartItemを生成します。
    ''' </summary>
    ''' <param name="datas">元データ</param>
    ''' <param name="independentValuePath">ラベル用カラム名</param>
    ''' <param name="dependentValuePath">設定されたデータ用のカラム名</param>
    Private Function ConvertToChartItems(datas As IEnumerable(Of Dictionary(Of String, String)),
                                             independentValuePath As String,
                                             dependentValuePath As String) As List(Of ChartItem)
        Dim items As New List(Of ChartItem)

        ' A row is kept only if it has both the label column and the value column. An empty column
        ' name therefore matches only a key that is literally empty.
        For Each dic In datas
            Dim label As String = String.Empty
            Dim value As String = String.Empty
            'X軸
            If dic.TryGetValue(independentValuePath, label) AndAlso
               dic.TryGetValue(dependentValuePath, value) Then

                'グラフ要素の追加
                items.Add(GetChartItem(label, value))
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' ChartJSのデータセットを作成します。
    ''' </summary>
    ''' <param name="index">データインデックス</param>
    ''' <param name="items">グラフ要素</param>
    Private Function CreateDatasetJS(index As Integer, items As IEnumerable(Of ChartItem)) As String
        Dim datasets As New StringBuilder
        datasets.AppendLine("    {")

        '折れ線グラフであればpointRadiusがありなので前面に置く
        datasets.AppendLine("        type: '{0}',", If(index = 0 OrElse ChartType2 = ViewParts.ChartType.Line, "line", "bar"))
        datasets.AppendLine("        fill: false,")
        datasets.AppendLine("        lineTension: 0,")

        ' Only a second dataset in horizontal-bar mode is filled and tied to its own axis id, and
        ' it always gets the series 2 color. Every other dataset is drawn as a colored outline.
        If index > 0 AndAlso ChartType2 = ViewParts.ChartType.HorizontalBar Then
            datasets.AppendLine("        backgroundColor: '{0}',",
                                If(index = 0, GetJSRGBA(Me.Series1ColorValue), GetJSRGBA(Me.Series2ColorValue)))
            datasets.AppendLine("        yAxisID: 'y-axis-{0}',", index)
        Else
            datasets.AppendLine("        borderColor: '{0}',",
                                If(index = 0, GetJSRGBA(Me.Series1ColorValue), GetJSRGBA(Me.Series2ColorValue)))
        End If

        ' Values are joined in row order, so they line up by position with the labels from the
        ' first series.
        datasets.AppendLine("        data: [{0}]",
                            String.Join(",", items.Select(Function(c) c.Value1)))
        datasets.AppendLine("    }")
        Return datasets.ToString
    End Function

    ''' <summary>
    ''' グラフのスケールを取得します。
    ''' </summary>
    ''' <param name="items"></param>
    ''' <returns></returns>
    Private Function CreateScaleJS(index As Integer, items As IEnumerable(Of ChartItem)) As String

        ' Index 0 uses the base class bounds and any other index uses the second bounds. CInt
        ' rounds a set bound to the nearest even integer on ties, so 2.5 becomes 2 and 3.5 becomes
        ' 4.
        Dim min = If(index = 0, Me.MinimumValue, Minimum2Value)
        Dim max = If(index = 0, Me.MaximumValue, Maximum2Value)
        ' An unset bound is taken from the data: values 2.3 and 7.6 give min 2 and max 8. With no
        ' values at all, both become 0.
        Dim minValue = If(min Is Nothing, If(Not items.Where(Function(x) x.Value1.HasValue).Any,
                                             0,
                                             items.Where(Function(x) x.Value1.HasValue).Min(Function(x) CInt(Math.Floor(x.Value1.Value)))),
                          CInt(min.Value))

        Dim maxValue = If(max Is Nothing, If(Not items.Where(Function(x) x.Value1.HasValue).Any,
                                             0,
                                             items.Where(Function(x) x.Value1.HasValue).Max(Function(x) CInt(Math.Ceiling(x.Value1.Value)))),
                          CInt(max.Value))

        Dim js As New StringBuilder
        js.AppendLine("            {")
        js.AppendLine("            type: 'linear',")
        js.AppendLine("            position: '{0}',", If(index = 0, "left", "right"))
        js.AppendLine("            gridLines: {")
        js.AppendLine("                color: '{0}',", GetJSRGBA(Me.GridLineColor))
        js.AppendLine("                zeroLineColor: '{0}',", GetJSRGBA(Me.GridLineColor))
        js.AppendLine("                zeroLineWidth: 1")
        js.AppendLine("             },")
        js.AppendLine("                ticks: {")
        js.AppendLine("                    beginAtZero: false,")
        js.AppendLine("                    autoSkip: {0},", Me.IsTickLabelAutoSkip)
        ' minValue and maxValue are Integers, so both min and max are always written.
        If Not IsNothing(minValue) Then js.AppendLine("                    min: {0},", minValue)
        If Not IsNothing(maxValue) Then js.AppendLine("                    max: {0},", maxValue)
        js.AppendLine("                    fontSize: {0},", CInt(Me.FontSizeValue))
        js.AppendLine("                    fontColor: '{0}'", GetJSRGBA(Me.ForegroundValue))
        js.AppendLine("                }")
        js.AppendLine("            }")
        Return js.ToString
    End Function


    Private Shared Function ToJSStringLiteral(value As String) As String
        Dim sb As New StringBuilder
        sb.Append("""")
        For Each c As Char In If(value, String.Empty)
            If Char.IsLetterOrDigit(c) OrElse c = " "c Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            End If
        Next
        sb.Append("""")
        Return sb.ToString
    End Function

    Private Function AddChartJSPluginLabel() As String
        Dim js As New StringBuilder
        ' The output is placed inside the plugins block. When value labels are hidden, the labels
        ' entry is set to false instead of being left out.
        If Not Me.ShowValueLabel Then
            js.AppendLine("     labels: false")
            Return js.ToString
        End If
        js.AppendLine("     labels: {")
        ' Each point is labeled with its own value, in bold and in the same font size and color as
        ' the axis ticks.
        js.AppendLine("          render: 'value',")
        js.AppendLine("          fontStyle: 'bold',")
        js.AppendLine("          fontSize: {0},", CInt(Me.FontSizeValue))
        js.AppendLine("          fontColor: '{0}',", GetJSRGBA(Me.ForegroundValue))
        js.AppendLine("     }")
        Return js.ToString
    End Function

End Class
