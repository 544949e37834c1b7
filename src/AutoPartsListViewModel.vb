' Lays out a list part as a grid of repeated copies of its contents and binds one resource record
' to each grid cell. The constructor runs Initialize, which clones every original content once per
' cell and offsets each copy. Initialize then replaces the part's content list with the copies and
' keeps them per cell in PartsItems. RefreshResource later walks the cells in reading order and
' gives each one a record, matched on the part's unique keys when the resource has key columns.
' GetCreateJS emits script only for copies that hold a record and are visible for it.
Imports System.Text
Imports Models

''' <summary>
''' コンテンツ一覧パーツクラス
''' </summary>
''' <remarks></remarks>
Public Class AutoPartsListViewModel
    Inherits AutoPartsViewModel

#Region " プロパティ "

#End Region

#Region " フィールド "

    ''' <summary>
    ''' パーツ内一覧アイテム
    ''' </summary>
    ''' <remarks></remarks>
    Dim PartsItems As List(Of AutoContentsViewModelBase)(,)

#End Region

#Region " 初期処理 "

    ''' <summary>
    ''' 初期処理 : パーツを分割する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Initialize()
        '行数
        Dim rowCount As Integer = CInt(Fix(Height / OriginalHeight))
        '列数
        Dim columnCount As Integer = CInt(Fix(Width / OriginalWidth))

        '単位幅高さ
        Dim unitHeight As Double = Height / rowCount
        ' Fix truncates the division, so Height 300 with OriginalHeight 100 gives 3 rows, and
        ' Width 250 with OriginalWidth 100 gives 2 columns. The unit sizes are then 300 / 3 = 100
        ' and 250 / 2 = 125.
        Dim unitWidth As Double = Width / columnCount

        'Infinity対応
        unitHeight = If(Not Double.IsInfinity(unitHeight), unitHeight, 0)
        ' A zero row or column count makes the division infinite; forcing the unit to 0 stacks the
        ' copies at the original offsets instead.
        unitWidth = If(Not Double.IsInfinity(unitWidth), unitWidth, 0)

        ' Snapshot of the originals taken before ViewContents is cleared and refilled below.
        Dim originContents As AutoContentsViewModelBase() = ViewContents.ToArray()

        Dim newViewContents As New List(Of AutoContentsViewModelBase)()

        ' Bounds are inclusive upper indices, so the array holds exactly rowCount by columnCount
        ' cells.
        Dim newPartsItems(rowCount - 1, columnCount - 1) As List(Of AutoContentsViewModelBase)
        For Each row As Integer In Enumerable.Range(0, rowCount)
            For Each column As Integer In Enumerable.Range(0, columnCount)
                'コンテンツごとにループ
                For Each originContent As AutoContentsViewModelBase In originContents
                    ' Each cell gets its own clone, so moving or binding one copy leaves the
                    ' others untouched.
                    Dim newContent As AutoContentsViewModelBase = DirectCast(originContent.Clone(), AutoContentsViewModelBase)
                    ' CInt rounds to the nearest integer, with ties to even. An original Top of 12
                    ' in row 2 with unitHeight 100 becomes 212. Left is shifted the same way by
                    ' column.
                    newContent.ViewContents.Top = CInt(originContent.ViewContents.Top + (unitHeight * row))
                    newContent.ViewContents.Left = CInt(originContent.ViewContents.Left + (unitWidth * column))
                    newViewContents.Add(newContent)

                    ' The cell list is created lazily on its first content.
                    If IsNothing(newPartsItems(row, column)) Then
                        newPartsItems(row, column) = New List(Of AutoContentsViewModelBase)()
                    End If
                    newPartsItems(row, column).Add(newContent)
                Next
            Next
        Next

        'すべてのコンテンツを上書き
        ViewContents.Clear()
        ' The originals are dropped, so from here on the part holds only the positioned copies.
        ViewContents.AddRange(newViewContents)

        PartsItems = newPartsItems
    End Sub

#End Region

#Region " 処理 "

    ''' <summary>
    ''' JSを取得する
    ''' </summary>
    ''' <param name="viewWidth">ビュー幅</param>
    ''' <param name="viewHeight">ビュー高さ</param>
    ''' <returns>create配列JS</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetCreateJS(ByVal viewWidth As Integer, ByVal viewHeight As Integer) As String
        Dim sb As New StringBuilder()

        'Z-Index順に追加
        For Each viewContentsViewModel As AutoContentsViewModelBase In ViewContents.OrderBy(Function(c) c.ZIndex)
            ' Copies whose cell received no record, or whose visibility rule fails for their
            ' record, produce no script.
            If Not IsNothing(viewContentsViewModel.BindData) _
            AndAlso viewContentsViewModel.ViewContents.GetVisibility(viewContentsViewModel.BindData) Then
                sb.AppendLine(viewContentsViewModel.GetCreateJS(viewWidth, viewHeight))
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' リソースを更新する
    ''' </summary>
    ''' <param name="parameter">パラメータ条件</param>
    ''' <remarks></remarks>
    Public Overrides Sub RefreshResource(ByVal parameter As List(Of Parameter))
        ' ToList gives a local list, so the Remove calls below only affect this refresh.
        Dim resourceDataList As List(Of Dictionary(Of String, String)) = ResourceDataDatastoreService.GetResources(ViewParts.Resource, False).ToList()

        ' A 2D array is enumerated row by row, so cells claim rows in reading order.
        For Each cellContents In PartsItems.Cast(Of List(Of AutoContentsViewModelBase))
            ' A cell of a template without contents stays Nothing and has nothing to bind.
            If Not IsNothing(resourceDataList) AndAlso Not IsNothing(cellContents) Then
                ' Nothing stays bound when no row matches, which hides the cell.
                Dim resourceData As Dictionary(Of String, String) = Nothing
                ' Key matching applies only when some resource column is marked as a key;
                ' otherwise rows are handed out without filtering.
                If Not IsNothing(Resource) AndAlso Resource.ColumnDefinitions.Any(Function(c) c.Key) Then
                    For Each rowData As Dictionary(Of String, String) In resourceDataList
                        ' Each unique key is paired with the row's value for its column; a missing
                        ' column yields Nothing.
                        Dim isMatch As Boolean = ViewParts.UniqueKey.Select(Function(c)
                                                                                Dim value As String = Nothing
                                                                                rowData.TryGetValue(c.ColumnDefinition.ColumnName, value)

                                                                                Return New With {.UniqueKey = c, .Value = value}
                                                                            End Function).All(
                                                                Function(d)
                                                                    ' A key with an empty value matches every row.
                                                                    ' Otherwise a parameter key defers to
                                                                    ' IsMatchParameter, and any other key needs string
                                                                    ' equality. Key value "A" matches a row holding "A";
                                                                    ' a row without the column compares Nothing with
                                                                    ' "A", which is false. With no unique keys at all,
                                                                    ' All is true and the first row matches.
                                                                    Return String.IsNullOrEmpty(d.UniqueKey.Value) OrElse _
                                                                           If(d.UniqueKey.IsParameter, d.UniqueKey.IsMatchParameter(d.Value, parameter), d.Value = d.UniqueKey.Value)
                                                                End Function)
                        If isMatch Then
                            resourceData = rowData
                            ' Removing the claimed row keeps later cells from binding the same
                            ' record, so cells take matching rows one each in row-major order.
                            resourceDataList.Remove(resourceData)
                            Exit For
                        End If
                    Next
                Else
                    ' FirstOrDefault does not remove the row, so on this path every cell binds the
                    ' same first record, or Nothing when the list is empty.
                    resourceData = resourceDataList.FirstOrDefault()
                End If

                For Each content As AutoContentsViewModelBase In cellContents
                    ' resourceData is Nothing when no row matched, which hides the cell.
                    content.SetBindData(resourceData)
                Next

                ' 行ごとにコンテンツにデータを設定
                Dim resourceDatas As New List(Of Dictionary(Of String, String))()
                ' Rows are filtered with the same key rule, but all matches are collected, drawn
                ' from the rows no earlier cell has claimed.
                If Not IsNothing(Resource) AndAlso Resource.ColumnDefinitions.Any(Function(c) c.Key) Then
                    For Each rowData As Dictionary(Of String, String) In resourceDataList
                        Dim isMatch As Boolean = ViewParts.UniqueKey.Select(Function(c)
                                                                                Dim value As String = Nothing
                                                                                rowData.TryGetValue(c.ColumnDefinition.ColumnName, value)

                                                                                Return New With {.UniqueKey = c, .Value = value}
                                                                            End Function).All(
                                                                Function(d)
                                                                    ' IIf evaluates both branch expressions before
                                                                    ' choosing one, unlike If on the first pass; CBool
                                                                    ' converts its Object result back to Boolean.
                                                                    Return String.IsNullOrEmpty(d.UniqueKey.Value) OrElse _
                                                                           CBool(IIf(d.UniqueKey.IsParameter, d.UniqueKey.IsMatchParameter(d.Value, parameter), d.Value = d.UniqueKey.Value))
                                                                End Function)
                        If isMatch Then
                            resourceDatas.Add(rowData)
                        End If
                    Next
                Else
                    ' Without key columns every remaining row is passed on.
                    resourceDatas = resourceDataList.ToList()
                End If

                ' The full row list goes to SetBindDatas as well as the single record above; the
                ' base class ignores it.
                For Each content As AutoContentsViewModelBase In cellContents
                    content.SetBindDatas(resourceDatas)
                Next
            End If
        Next
    End Sub

#End Region

#Region "コンストラクタ "

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="viewParts">表示パーツ</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal service As Usecases.ResourceDataDatastoreService, ByVal viewParts As ViewParts)
        ' The base constructor runs first so ViewContents and the part's sizes are available
        ' before Initialize splits them into cells.
        MyBase.New(service, viewParts)

        '初期処理を行う
        Initialize()
    End Sub

#End Region

End Class
