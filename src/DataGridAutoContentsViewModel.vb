' Renders the bound rows as an HTML table inside a script that turns it into a DataTables grid and
' positions it within the view. SetBindDatas must run before GetCreateJS because it fills
' GridTable, sorted by the sort column when one applies. GetCreateJS walks GridTable twice, once
' for header cells and once for body rows, using the column properties to hide columns, rename
' headers, align and format cells; each row's full values choose its background color. The emitted
' script can also start either auto-positioning or auto-scrolling, never both, using the
' properties at the end of the class.
Option Strict On
Option Explicit On

Imports System.Windows
Imports System.Windows.Media
Imports Models
Public Class DataGridAutoContentsViewModel
    Inherits AutoContentsViewModelBase
    Private GridTable As DataTable
    ''' <summary>
    ''' {0} is the table id and the doubled braces are literal braces; Height is read once, when
    ''' field initializers run after MyBase.New, so scrollY keeps that value.
    ''' </summary>
    Private ReadOnly DATATABLES_JS As String = "$(""#{0}"").dataTable({{lengthChange: false,searching: false,info: false, order: [], paging: false,scrollY:""" & Me.Height & """, scrollX: true}});"
    ''' <summary>
    ''' {0} is the header's CSS visibility, {1} the header cells, {2} the body rows.
    ''' </summary>
    Private ReadOnly TABLE_INNER_TAG As String = "<thead style=""visibility: {0}""><tr>{1}</tr></thead><tbody>{2}</tbody>"
    Private ReadOnly TH_TAG As String = "<th style=""font-size: {0}px; font-family: {1}; font-weight: {2}; color: {3}; background-color: {4}"">{5}</th>"
    Private ReadOnly TR_TAG As String = "<tr style=""background-color: {0}; color: {1};"">{2}</tr>"
    ''' <summary>
    ''' {0} is a comma-joined list of alignment classes, which is empty when the column has no
    ''' properties.
    ''' </summary>
    Private ReadOnly TD_TAG As String = "<td class=""{0}"" style=""font-size: {1}px; font-family: {2}; font-weight: {3};"">{4}</td>"

    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub


    ''' <summary>
    ''' The base class keeps the rows in incoming order. Only GridTable is sorted.
    ''' </summary>
    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        MyBase.SetBindDatas(datas)
        ' The sorted path runs only when a sort column is bound, there are rows, and the first row
        ' contains that column; otherwise the rows are kept unsorted.
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any() Then
            Dim dic = datas.First()

            Dim value As String = Nothing
            If dic.TryGetValue(ViewContents.SortBindSetting.BindColmun.ColumnName, value) Then
                Dim dataView As DataView = datas.ToDataTable({ViewContents.SortBindSetting.BindColmun.ColumnName}, Nothing, "").DefaultView
                Dim order As String = If(CType(ViewContents.OrderBindSetting.DefaultValue, Boolean), "ASC", "DESC")

                ' Brackets let column names containing spaces or symbols work in the DataView sort
                ' expression, for example "[Unit Price] DESC".
                dataView.Sort = "[" + ViewContents.SortBindSetting.BindColmun.ColumnName + "] " + order
                Me.GridTable = dataView.ToTable

                ' Leaves early so the unsorted table below does not overwrite the sorted one.
                Exit Sub
            End If
        End If

        Dim view As DataView = datas.ToDataTable(Nothing, Nothing, "").DefaultView
        Me.GridTable = view.ToTable()
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' No rows, or every configured column hidden, produces no script at all.
        If Me.GridTable.Rows.Count = 0 Then Return String.Empty
        If Not IsNothing(Me.ViewContents.ViewContentsColumnProperties) AndAlso Me.ViewContents.ViewContentsColumnProperties.All(Function(c) Not c.IsVisible) Then
            Return String.Empty
        End If

        Dim headerText As New Text.StringBuilder()
        Dim dataText As New Text.StringBuilder()

        Dim isVisibleHead As Boolean = Me.ViewContents.IsDataGridHeadVisible()
        Dim headBackgroundColor As String = Me.ViewContents.GetDataGridHeadBackgroundColor(Me.BindData).GetJSRGBA()

        ' Hidden columns get no header cell, and a non-empty HeaderName replaces the raw column
        ' name as the header caption.
        For Each col As DataColumn In Me.GridTable.Columns
            Dim columnName = col.ColumnName

            If Not IsNothing(Me.ViewContents.ViewContentsColumnProperties) Then
                Dim prop = Me.ViewContents.ViewContentsColumnProperties.FirstOrDefault(Function(c) c.ColumnDefinition.ColumnName = columnName)
                If Not IsNothing(prop) AndAlso Not prop.IsVisible Then Continue For
                If Not IsNothing(prop) AndAlso Not String.IsNullOrEmpty(prop.HeaderName) Then
                    columnName = prop.HeaderName
                End If
            End If

            headerText.Append(
                String.Format(
                  TH_TAG,
                  Me.FontSizeValue,
                  Me.FontFamilyValue,
                  Me.FontWeightValue,
                  Me.ForegroundValue.GetJSRGBA(),
                  headBackgroundColor,
                  HTMLUtil.Encode(columnName)
                ))
        Next

        Dim columns = Me.GridTable.Columns.Cast(Of DataColumn)().Select(Function(col) col.ColumnName).ToArray()
        For Each row As DataRow In Me.GridTable.Rows
            Dim rowText As New Text.StringBuilder()
            ' The same visibility check as the header loop skips hidden cells, so each row keeps
            ' as many cells as there are header cells.
            For col As Integer = 0 To Me.GridTable.Columns.Count - 1
                Dim cellvalue = HTMLUtil.NewLineToBR(Convert.ToString(row.Field(Of Object)(col)))
                Dim cellClasses As New List(Of String)

                If Not IsNothing(Me.ViewContents.ViewContentsColumnProperties) Then
                    Dim columnName = Me.GridTable.Columns(col).ColumnName
                    Dim prop = Me.ViewContents.ViewContentsColumnProperties.FirstOrDefault(Function(c) c.ColumnDefinition.ColumnName = columnName)
                    If Not IsNothing(prop) AndAlso Not prop.IsVisible Then
                        Continue For
                    End If

                    If Not IsNothing(prop) Then
                        ' Produces classes such as dt-body-left or dt-body-center from the
                        ' column's alignment.
                        cellClasses.Add($"dt-body-{prop.HorizontalAlignment.ToString.ToLower()}")
                    End If
                    If Not IsNothing(prop) AndAlso prop.DisplayFormat <> DisplayFormat.None Then
                        ' Formatting is applied after line breaks have already been converted.
                        cellvalue = DisplayFormatter.Format(cellvalue, prop.DisplayFormat)
                    End If
                End If

                rowText.Append(
                    String.Format(
                      TD_TAG,
                      String.Join(",", cellClasses),
                      Me.FontSizeValue,
                      Me.FontFamilyValue,
                      Me.FontWeightValue,
                      cellvalue
                    ))
            Next

            ' Built from every column, hidden ones included, under raw column names, so row-color
            ' rules can use values that are not displayed.
            Dim values = New Dictionary(Of String, String)
            For columnIndex = 0 To columns.Length - 1
                Dim columnName = columns(columnIndex)
                Dim value = Convert.ToString(row.Field(Of Object)(columnIndex))
                values.Add(columnName, value)
            Next

            Dim backgroundColor = Me.ViewContents.GetDataGridRowBackgroundColor(values).GetJSRGBA()
            dataText.Append(String.Format(TR_TAG, backgroundColor, Me.ForegroundValue.GetJSRGBA(), rowText.ToString()))

        Next

        ' A hidden header is still written into the markup, only collapsed.
        Dim innerHtml = String.Format(TABLE_INNER_TAG, If(isVisibleHead, "visible", "collapse"), headerText.ToString(), dataText.ToString())

        Dim tableId As String = "table" & ViewContents.ID
        Dim wrapperId As String = tableId & "_wrapper"

        Dim js As String = "var newTag = document.createElement('table');" &
                           "newTag.id = '" & tableId & "';" &
                           "newTag.innerHTML = " & Newtonsoft.Json.JsonConvert.ToString(innerHtml, "'"c) & ";" &
                           "tDiv.appendChild(newTag);" & vbCrLf &
                           "var tObj = " & String.Format(DATATABLES_JS, tableId, Me.Height) &
                           "tables.push(tObj);" &
                           "var wrapper = document.getElementById('" & wrapperId & "');" &
                           "wrapper.width = '" & Me.Width & "';" &
                           "wrapper.height = '" & Me.Height & "';" &
                           "wrapper.top = '" & Me.Top & "';" &
                           "wrapper.left = '" & Me.Left & "';" &
                           "wrapper.style.position = 'absolute';" &
                           "wrapper.style.overflow = 'hidden';" &
                           "wrapper.style.fontSize = '" & Me.FontSizeValue & "px';" & vbCrLf & vbCrLf &
                           If(Me.UseAutoPosition, $"IB_SKIN.scrollTable('{tableId}', {Me.AutoPositionIndex + Me.AutoPositionOffset});", String.Empty) &
                           If(Me.UseAutoScroll, $"IB_SKIN.autoScrollTable('{tableId}', {Me.AutoScrollInterval}, {Me.AutoScrollRowCount});", String.Empty)

        Return js
    End Function


    ''' <summary>
    ''' This and the following properties resolve each display setting from ViewContents against the
    ''' bound rows.
    ''' </summary>
    Public ReadOnly Property FontSizeValue As Double
        Get
            Return ViewContents.GetFontSize(Me.BindData)
        End Get
    End Property

    Public ReadOnly Property ForegroundValue As Color
        Get
            Return ViewContents.GetForeground(Me.BindData)
        End Get
    End Property

    Public ReadOnly Property FontFamilyValue As FontFamily
        Get
            Return ViewContents.GetFontFamily(Me.BindData)
        End Get
    End Property

    Public ReadOnly Property FontStyleValue As FontStyle
        Get
            Return ViewContents.GetFontStyle(Me.BindData)
        End Get
    End Property

    Public ReadOnly Property FontWeightValue As FontWeight
        Get
            Return ViewContents.GetFontWeight(Me.BindData)
        End Get
    End Property
    Public ReadOnly Property AutoScrollInterval As Integer?
        Get
            Return ViewContents.GetAutoScrollInterval(Me.BindData)
        End Get
    End Property
    Public ReadOnly Property AutoScrollRowCount As Integer?
        Get
            Return ViewContents.GetAutoScrollRowCount(Me.BindData)
        End Get
    End Property
    Public ReadOnly Property AutoPositionOffset As Integer
        Get
            Return ViewContents.GetAutoPositionOffset(Me.BindData)
        End Get
    End Property
    Public ReadOnly Property UseAutoScroll As Boolean
        Get
            Return Me.ViewContents.UseAutoScroll()
        End Get
    End Property

    Public ReadOnly Property AutoPositionIndex As Integer
        Get
            ' Computed from the rows in displayed order, after any sort.
            Return Me.ViewContents.GetAutoPositionStartIndex(Me.GridTable.ToDictionaries())
        End Get
    End Property
    Public ReadOnly Property UseAutoPosition As Boolean
        Get
            ' Auto-scroll takes precedence, so at most one of the two scroll calls is emitted.
            Return Not Me.UseAutoScroll AndAlso Me.ViewContents.IsAutoPosition()
        End Get
    End Property
End Class
