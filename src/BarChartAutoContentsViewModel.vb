' Turns bound rows into a script that draws a horizontal Chart.js bar chart. SetBindDatas must run
' before GetCreateJS. It may sort the rows on one column, passes them to the base class, and
' rebuilds ChartItems with one bar for each row whose label and numeric value are both present.
' GetCreateJS then combines GenerateData (labels, values, per-bar colours taken from ChartItems)
' and GenerateOption (padding, axes, legend, tooltips, label plugin) inside a function that runs
' at once and clones a template canvas. ChartItems is the state that binding and script generation
' share.
Imports System.Text
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports Models

Public Class BarChartAutoContentsViewModel
    Inherits ChartBaseAutoContentsViewModel

    ''' <summary>
    ''' Bars in display order; each keeps its source row so colours can be worked out per row.
    ''' Cleared and refilled on every SetBindDatas call.
    ''' </summary>
    Private ChartItems As New List(Of ChartItem)

    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public ReadOnly Property SeriesColorValue As Color
        Get
            Return ViewContents.GetChartSeriesColor(BindData)
        End Get
    End Property

    ''' <summary>
    ''' Rows in the order the chart shows them. Starts as copies of the input and is replaced by a
    ''' sorted sequence when a sort column applies.
    ''' </summary>
    Dim OrderedData As IEnumerable(Of Dictionary(Of String, String))

    ''' <summary>
    ''' Sorting happens only when a sort column is configured, the input has at least one row, and
    ''' the first row contains that column; otherwise input order is kept. Values compare as
    ''' strings, so "10" sorts before "9".
    ''' </summary>
    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        OrderedData = datas.Select(Function(dic) New Dictionary(Of String, String)(dic)).ToArray()
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any Then
            Dim value As String = Nothing
            Dim dic = datas.First()
            If dic.TryGetValue(ViewContents.SortBindSetting.BindColmun.ColumnName, value) Then
                Dim sortColumnName = ViewContents.SortBindSetting.BindColmun.ColumnName
                ' The three-argument If maps a true order setting to ASC and anything else to
                ' DESC.
                If (If(ViewContents.OrderBindSetting.DefaultValue, "ASC", "DESC") = "ASC") Then
                    OrderedData = datas.OrderBy(Function(d)
                                                    ' A row without the sort column yields Nothing as
                                                    ' its key.
                                                    Return d.FirstOrDefault(Function(c) c.Key = sortColumnName).Value
                                                End Function)
                Else
                    OrderedData = datas.OrderByDescending(Function(d)
                                                              Return d.FirstOrDefault(Function(c) c.Key = sortColumnName).Value
                                                          End Function)
                End If
            End If
        End If

        ' The base class receives the ordered rows, not the raw input.
        MyBase.SetBindDatas(OrderedData)

        ' These stay empty when the matching binding has no column.
        Dim independentValuePathColumnName = String.Empty
        Dim dependentValuePathColumnName = String.Empty

        ChartItems.Clear()

        If Not IsNothing(ViewContents.DependentValuePathBindSetting.BindColmun) Then
            dependentValuePathColumnName = ViewContents.DependentValuePathBindSetting.BindColmun.ColumnName
        End If

        If Not IsNothing(ViewContents.IndependentValuePathBindSetting.BindColmun) Then
            independentValuePathColumnName = ViewContents.IndependentValuePathBindSetting.BindColmun.ColumnName
        End If

        For Each row In OrderedData
            Dim label = String.Empty
            Dim valueText = String.Empty
            Dim chartValue As Double

            '軸項目と表示項目をセット
            If row.TryGetValue(independentValuePathColumnName, label) AndAlso row.TryGetValue(dependentValuePathColumnName, valueText) AndAlso Double.TryParse(valueText, chartValue) Then
                ' A row is skipped if it lacks either column or its value fails Double.TryParse,
                ' so ChartItems can hold fewer entries than OrderedData. A value of "abc", for
                ' example, drops that row.
                ChartItems.Add(New ChartItem With {
                    .Name = label,
                    .Value1 = chartValue,
                    .Row = row
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Right and bottom padding are the gaps from the part's far edges to the view edges: viewWidth
    ''' 1920, Left 100 and Width 800 give rightMargin 1020. The script clones the page element
    ''' 'chartCanvas', gives the copy an id built from the contents ID, and appends it to the page's
    ''' cDiv before drawing.
    ''' </summary>
    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim rightMargin = viewWidth - (Left + Width)
        Dim bottomMargin = viewHeight - (Top + Height)

        Dim sb = New StringBuilder()
        sb.AppendLine()
        sb.AppendLine("(function() {")
        sb.AppendLine("  var cc = document.getElementById('chartCanvas').cloneNode(true);")
        sb.AppendLine("  cc.id = 'chartCanvas{0}';", ViewContents.ID)
        sb.AppendLine("  cDiv.appendChild(cc);")
        sb.AppendLine("    var myBarChart = new Chart(cc.getContext('2d'), {")
        ' 'horizontalBar' lays values along the x axis, which is why GenerateOption puts the value
        ' limits on xAxes.
        sb.AppendLine("        type: 'horizontalBar',")
        sb.AppendLine("        data: {0},", GenerateData())
        sb.AppendLine("        options: {0}", GenerateOption(Left, Top, rightMargin, bottomMargin, MinimumValue, MaximumValue))
        sb.AppendLine("    });")
        sb.AppendLine("})();")
        Return sb.ToString()
    End Function

    Private Function GenerateData() As String
        ' Each label becomes a double-quoted JSON string with HTML-sensitive characters escaped,
        ' so quotes or '<' in a name cannot break the script.
        Dim labels As String = String.Join(",", ChartItems.Select(Function(item) JsonConvert.ToString(item.Name, """"c, StringEscapeHandling.EscapeHtml)))
        ' Values are joined in the same order as the labels, so the i-th label pairs with the i-th
        ' value.
        Dim values As String = String.Join(",", ChartItems.Select(Function(item) item.Value1))
        ' Colours are computed from the rows that gave the bars, in their sorted order.
        Dim backgroundColor As String = Me.ViewContents.GetChartSeriesColors(ChartItems.Select(Function(item) item.Row)).GetJSRGBA()
        Dim sb As New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("    labels: [{0}],", labels)
        sb.AppendLine("    datasets: [{")
        sb.AppendLine("         data:[{0}],", values)
        sb.AppendLine("         backgroundColor: {0}", backgroundColor)
        sb.AppendLine("     }]")
        sb.AppendLine("}")
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Builds the Chart.js options object. Left and top padding come from the part's position,
    ''' right and bottom from the margins in GetCreateJS; min and max are optional axis limits.
    ''' </summary>
    Private Function GenerateOption(left As Double,
                                                top As Double,
                                                right As Double,
                                                bottom As Double,
                                                min As Double?,
                                                max As Double?) As String
        Dim visibleXAxisTickLabel As Boolean = Me.ViewContents.IsVisibleXAsixLabelTicks(Me.BindData)
        Dim visibleLegend As Boolean = Me.ViewContents.IsDisplayChartLegend(Me.BindData)
        Dim legendFontSize As Double = Me.ViewContents.GetLegendFontSize()
        Dim tooltipFontSize As Double = Me.ViewContents.GetTooltipFontSize()

        Dim sb As New StringBuilder()
        sb.AppendLine("{")
        sb.AppendLine("   legend: { ")
        sb.AppendLine("       display: {0}, ", visibleLegend.ToJSString())
        sb.AppendLine("       labels: { ")
        sb.AppendLine("           fontSize: {0} ", legendFontSize)
        sb.AppendLine("       } ")
        sb.AppendLine("   }, ")
        sb.AppendLine("   tooltips: { ")
        sb.AppendLine("       titleFontSize: {0}, ", tooltipFontSize)
        sb.AppendLine("       bodyFontSize: {0}, ", tooltipFontSize)
        sb.AppendLine("   }, ")
        sb.AppendLine("   maintainAspectRatio: false,")
        sb.AppendLine("   responsive: false,")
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
        ' Boolean.ToString gives "True", so the text is lowered to a JavaScript literal.
        sb.AppendLine("             display: {0},", visibleXAxisTickLabel.ToString().ToLower())
        sb.AppendLine("             beginAtZero: true,")
        ' An unset minimum falls back to 0.
        sb.AppendLine("             min: {0},", If(min, 0D))
        ' With no bars the maximum is 1000. Otherwise an explicit max wins, else the largest
        ' value: bars of 3, 7 and 5 give 7.
        sb.AppendLine("             max: {0},", If(Not ChartItems.Any(), 1000, If(max, ChartItems.Max(Function(item) item.Value1))))
        sb.AppendLine("             fontSize: {0},", CInt(FontSizeValue))
        sb.AppendLine("             fontColor: '{0}'", ForegroundValue.GetJSRGBA())
        sb.AppendLine("           },")
        sb.AppendLine("          gridLines: {")
        sb.AppendLine("              color: '{0}',", Me.GridLineColor.GetJSRGBA())
        sb.AppendLine("              zeroLineColor: '{0}',", Me.GridLineColor.GetJSRGBA())
        sb.AppendLine("              zeroLineWidth: 1")
        sb.AppendLine("          }")
        sb.AppendLine("       }],")
        sb.AppendLine("       yAxes: [{")
        sb.AppendLine("          gridLines: {")
        sb.AppendLine("              color: '{0}',", Me.GridLineColor.GetJSRGBA())
        sb.AppendLine("              zeroLineColor: '{0}',", Me.GridLineColor.GetJSRGBA())
        sb.AppendLine("              zeroLineWidth: 1")
        sb.AppendLine("          },")
        sb.AppendLine("          ticks : {")
        sb.AppendLine("            autoSkip: {0},", Me.IsTickLabelAutoSkip)
        sb.AppendLine("            fontSize: {0},", CInt(FontSizeValue))
        sb.AppendLine("            fontColor: '{0}'", ForegroundValue.GetJSRGBA())
        sb.AppendLine("          },")
        sb.AppendLine("          gridLines: {")
        sb.AppendLine("              color: '{0}',", Me.GridLineColor.GetJSRGBA())
        sb.AppendLine("              zeroLineColor: '{0}',", Me.GridLineColor.GetJSRGBA())
        sb.AppendLine("              zeroLineWidth: 1")
        sb.AppendLine("          }")
        sb.AppendLine("       }],")
        sb.AppendLine("   },")
        sb.AppendLine("   plugins: {")
        ' Inserts the label plugin settings from AddChartJSPluginLabel.
        sb.AppendLine(Me.AddChartJSPluginLabel())
        sb.AppendLine("   }")
        sb.AppendLine("}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns "labels: false" to switch the value-label plugin off. Otherwise it returns settings
    ''' that print each bar's value in bold, using the axis font size and colour.
    ''' </summary>
    Private Function AddChartJSPluginLabel() As String
        Dim sb As New StringBuilder()
        If Not Me.ShowValueLabel Then
            sb.AppendLine("     labels: false")
        Else
            sb.AppendLine("     labels: {")
            sb.AppendLine("          render: 'value',")
            sb.AppendLine("          fontStyle: 'bold',")
            sb.AppendLine("          fontSize: {0},", CInt(FontSizeValue))
            sb.AppendLine("          fontColor: '{0}',", ForegroundValue.GetJSRGBA())
            sb.AppendLine("     }")
        End If
        Return sb.ToString()
    End Function
End Class
