' Turns bound row dictionaries into a Chart.js bar chart script for one view part. SetBindDatas
' must run first: it may sort the rows by the sort column, passes them to the base class, and
' reduces them to ChartItems that each hold a label, a numeric value and the source row.
' GetCreateJS then reads ChartItems through GenerateData (labels, values, per-row colors) and
' GenerateOption (legend, tooltips, padding, axes, value labels) and wraps both in a self-running
' script that clones a template canvas. ToJSStringLiteral and AddChartJSPluginLabel build
' fragments for those two generators.
Option Strict On
Option Explicit On

Imports System.Windows.Media
Imports Models
Public Class ColumnChartAutoContentsViewModel
    Inherits ChartBaseAutoContentsViewModel
    ''' <summary>
    ''' Rebuilt on every SetBindDatas call, one entry per row that has a label and a parseable
    ''' number, in the same order as OrderedData.
    ''' </summary>
    Private ChartItems As New List(Of ChartItem)
    ''' <summary>
    ''' Rows in display order: either shallow copies in incoming order, or the incoming rows sorted
    ''' by the sort column.
    ''' </summary>
    Private OrderedData As IEnumerable(Of Dictionary(Of String, String))

    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub
    Public ReadOnly Property SeriesColorValue As Color
        Get
            ' The series color is resolved from the rows currently held by the base class.
            Return ViewContents.GetChartSeriesColor(Me.BindData)
        End Get
    End Property

    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        ' Copying each dictionary and materializing with ToArray fixes the incoming order as the
        ' default when no sort applies.
        Me.OrderedData = datas.Select(Function(dic) New Dictionary(Of String, String)(dic)).ToArray()
        ' Sorting happens only when a sort column is bound, there is at least one row, and the
        ' first row actually contains that column.
        If Not IsNothing(Me.ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any() Then
            Dim dic = datas.First()

            Dim value As String = Nothing
            If dic.TryGetValue(Me.ViewContents.SortBindSetting.BindColmun.ColumnName, value) Then

                Dim columnName = Me.ViewContents.SortBindSetting.BindColmun.ColumnName
                ' OrderBindSetting's default value is read as a Boolean: True gives ascending
                ' order, False gives descending.
                Dim order As String = If(CType(Me.ViewContents.OrderBindSetting.DefaultValue, Boolean), "ASC", "DESC")
                ' Values are compared as strings, not numbers, so "10" sorts before "9"; a row
                ' without the key yields Nothing for its sort value.
                Me.OrderedData = If(order = "ASC", datas.OrderBy(Function(d) d.FirstOrDefault(Function(c) c.Key = columnName).Value), datas.OrderByDescending(Function(d) d.FirstOrDefault(Function(c) c.Key = columnName).Value))
            End If
        End If

        ' The base class receives the already ordered rows, so anything it derives from BindData
        ' sees the same order as the chart.
        MyBase.SetBindDatas(Me.OrderedData)

        Dim independentColumnName = String.Empty
        Dim dependentColumnName = String.Empty
        Me.ChartItems.Clear()

        ' If a value path is not bound, its column name stays empty, so the lookups below fail for
        ' every row that has no empty-named key and nothing is charted.
        If Not IsNothing(Me.ViewContents.DependentValuePathBindSetting.BindColmun) Then
            dependentColumnName = Me.ViewContents.DependentValuePathBindSetting.BindColmun.ColumnName
        End If

        If Not IsNothing(Me.ViewContents.IndependentValuePathBindSetting.BindColmun) Then
            independentColumnName = Me.ViewContents.IndependentValuePathBindSetting.BindColmun.ColumnName
        End If

        For Each row In Me.OrderedData
            Dim independentColumnValue = String.Empty
            Dim dependentColumnValue = String.Empty
            Dim value As Double

            ' A row is kept only if both columns exist and the dependent value parses as a Double;
            ' for example "12.5" becomes 12.5, while "" or "n/a" drops the row.
            If row.TryGetValue(independentColumnName, independentColumnValue) AndAlso
               row.TryGetValue(dependentColumnName, dependentColumnValue) AndAlso
               Double.TryParse(dependentColumnValue, value) Then

                ChartItems.Add(New ChartItem() With
                              {.Name = independentColumnValue,
                               .Value1 = value,
                               .Row = row})
            End If
        Next
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' Distances from the part's right and bottom edges to the view's edges; for example,
        ' viewWidth 800, Left 100 and Width 300 give right = 400.
        Dim right As Double = viewWidth - (Me.Left + Me.Width)
        Dim bottom As Double = viewHeight - (Me.Top + Me.Height)

        Dim js As New Text.StringBuilder()
        js.AppendLine("")

        ' The script is wrapped in a function that runs immediately, so its local names do not
        ' clash when several charts are emitted into one page; it needs cDiv and an element with
        ' id chartCanvas to exist already.
        js.AppendLine("(function() {")
        js.AppendLine("  var cc = document.getElementById('chartCanvas').cloneNode(true);")
        js.AppendLine("  cc.id = 'chartCanvas{0}';", ViewContents.ID)
        js.AppendLine("  cDiv.appendChild(cc);")

        js.AppendLine("    var myBarChart = new Chart(cc.getContext('2d'), {")
        js.AppendLine("        type: 'bar',")

        js.AppendLine("        data: {0},", Me.GenerateData())
        ' Left, Top, right and bottom become layout padding, which insets the plot by the part's
        ' distance from each edge of the view.
        js.AppendLine("        options: {0}", Me.GenerateOption(Me.Left, Me.Top, right, bottom, Me.MinimumValue, Me.MaximumValue))

        js.AppendLine("    });")
        js.AppendLine("})();")

        Return js.ToString()
    End Function

    Private Function GenerateData() As String
        ' Labels are emitted as quoted JS strings in ChartItems order, so each label lines up with
        ' its value and color.
        Dim labels As String = String.Join(",", Me.ChartItems.Select(Function(item) ToJSStringLiteral(item.Name)))
        Dim values = String.Join(",", Me.ChartItems.Select(Function(item) item.Value1))

        ' The source rows of the kept items are passed in the same order as labels and values, so
        ' colors can be chosen per row.
        Dim backgroundColor As String = Me.ViewContents.GetChartSeriesColors(Me.ChartItems.Select(Function(item) item.Row)).GetJSRGBA()
        Dim js As New Text.StringBuilder()
        js.AppendLine("{")
        js.AppendLine("    labels: [{0}],", labels)
        js.AppendLine("    datasets: [{")
        js.AppendLine($"         data:[{values}],")
        js.AppendLine("         backgroundColor: {0}", backgroundColor)
        js.AppendLine("     }]")
        js.AppendLine("}")

        Return js.ToString()
    End Function

    Private Function GenerateOption(
                        paddingLeft As Double,
                        paddingTop As Double,
                        paddingRight As Double,
                        paddingBottom As Double,
                        min As Double?,
                        max As Double?) As String

        ' Each display setting is looked up from ViewContents; tick visibility and legend
        ' visibility also depend on the bound rows.
        Dim showTicks As Boolean = Me.ViewContents.IsVisibleXAsixLabelTicks(Me.BindData)
        Dim isDisplayLegend As Boolean = Me.ViewContents.IsDisplayChartLegend(Me.BindData)
        Dim legendFontSize As Double = Me.ViewContents.GetLegendFontSize()
        Dim tooltipFontSize As Double = Me.ViewContents.GetTooltipFontSize()

        Dim js As New Text.StringBuilder()
        js.AppendLine("{")
        js.AppendLine("   legend: { ")
        js.AppendFormat("       display: {0}, ", isDisplayLegend.ToJSString)
        js.AppendLine("         labels: { ")
        js.AppendLine("           fontSize: {0} ", legendFontSize)
        js.AppendLine("         } ")
        js.AppendLine("   }, ")

        js.AppendLine("   tooltips: { ")
        js.AppendLine("       titleFontSize: {0}, ", tooltipFontSize)
        js.AppendLine("       bodyFontSize: {0}, ", tooltipFontSize)
        js.AppendLine("   }, ")

        js.AppendLine("   maintainAspectRatio: false,")
        js.AppendLine("   animation: false,")
        js.AppendLine("   responsive: false,")
        js.AppendLine("   layout: {")
        js.AppendLine("       padding: {")
        js.AppendLine("         left: {0},", paddingLeft)
        js.AppendLine("         top: {0},", paddingTop)
        js.AppendLine("         right: {0},", paddingRight)
        js.AppendLine("         bottom: {0}", paddingBottom)
        js.AppendLine("       }")

        js.AppendLine("   },")
        js.AppendLine("   scales: {")
        js.AppendLine("       yAxes: [{")
        js.AppendLine("          ticks : {")
        js.AppendFormat("            display: {0},", showTicks.ToString().ToLower())
        js.AppendLine("            beginAtZero: true,")
        js.AppendLine("            fontSize: {0},", CInt(Me.FontSizeValue))
        js.AppendLine("            fontColor: '{0}',", Me.ForegroundValue.GetJSRGBA())
        ' With no explicit minimum the y axis starts at 0.
        js.AppendLine("            min: {0},", If(min Is Nothing, 0, min))
        ' With no items the axis tops out at 1000; otherwise an explicit maximum wins, and without
        ' one the largest value is used, for example 7.5 for values 3 and 7.5.
        js.AppendLine("            max: {0},", If(Not Me.ChartItems.Any(), 1000, If(max Is Nothing, Me.ChartItems.Max(Function(item) item.Value1), max)))
        js.AppendLine("           },")
        js.AppendLine("           gridLines: {")
        js.AppendLine("               color: '{0}',", Me.GridLineColor.GetJSRGBA())
        js.AppendLine("               zeroLineColor: '{0}',", Me.GridLineColor.GetJSRGBA())
        js.AppendLine("               zeroLineWidth: 1")
        js.AppendLine("           }")
        js.AppendLine("       }],")
        js.AppendLine("       xAxes: [{")
        js.AppendLine("          gridLines: {")
        js.AppendLine("               color: '{0}',", Me.GridLineColor.GetJSRGBA())
        js.AppendLine("               zeroLineColor: '{0}',", Me.GridLineColor.GetJSRGBA())
        js.AppendLine("               zeroLineWidth: 1")
        js.AppendLine("          },")
        js.AppendLine("          ticks : {")
        js.AppendLine("            autoSkip: {0},", Me.IsTickLabelAutoSkip)
        js.AppendLine("            fontSize: {0},", CInt(Me.FontSizeValue))
        js.AppendLine("            fontColor: '{0}'", Me.ForegroundValue.GetJSRGBA())
        js.AppendLine("          }")
        js.AppendLine("       }],")
        js.AppendLine("   },")

        js.AppendLine("   plugins: {")
        ' The plugins block holds either labels: false or a value-label configuration, depending
        ' on ShowValueLabel.
        js.AppendLine(AddChartJSPluginLabel())
        js.AppendLine("   }")

        js.AppendLine("}")

        Return js.ToString()
    End Function

    Private Shared Function ToJSStringLiteral(value As String) As String
        Dim sb As New Text.StringBuilder("""")
        For Each ch As Char In If(value, String.Empty)
            If Char.IsLetterOrDigit(ch) OrElse ch = " "c Then
                sb.Append(ch)
            Else
                sb.Append("\u").Append(AscW(ch).ToString("x4"))
            End If
        Next
        sb.Append("""")
        Return sb.ToString()
    End Function

    Private Function AddChartJSPluginLabel() As String
        Dim sb As New Text.StringBuilder()
        ' When value labels are hidden, the labels plugin is disabled rather than left out.
        If Not Me.ShowValueLabel Then
            sb.AppendLine("     labels: false")
        Else
            sb.AppendLine("     labels: {")
            sb.AppendLine("          render: 'value',")
            sb.AppendLine("          fontStyle: 'bold',")
            sb.AppendLine("          fontSize: {0},", CInt(Me.FontSizeValue))
            sb.AppendLine("          fontColor: '{0}',", Me.ForegroundValue.GetJSRGBA())
            sb.AppendLine("     }")
        End If
        Return sb.ToString()
    End Function

End Class
