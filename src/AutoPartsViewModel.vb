' Adapts one ViewParts for generating its engine script: it mirrors the part's position, size,
' angle and resource, and lazily wraps each of its ViewContents in a content view model from
' AutoContentsViewModelFactory. RefreshResource reads the resource's rows from
' ResourceDataDatastoreService and selects rows by the part's unique keys. It hands the first
' match to every content through SetBindData and all matches through SetBindDatas. GetCreateJS
' then joins the scripts of the visible contents in ZIndex order, so its output reflects whatever
' data the last RefreshResource call bound.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Models
Imports Usecases
Imports System.Linq

Public Class AutoPartsViewModel
    Protected ResourceDataDatastoreService As ResourceDataDatastoreService

    Public Sub New(resourceDataDataStoreService As ResourceDataDatastoreService, viewParts As ViewParts)
        Me.ResourceDataDatastoreService = resourceDataDataStoreService
        _ViewParts = viewParts
    End Sub

    Private _ViewParts As ViewParts
    Public ReadOnly Property ViewParts() As ViewParts
        Get
            Return _ViewParts
        End Get
    End Property

    Public ReadOnly Property ViewPartsType() As ViewParts.ViewPartsTypes
        Get
            Return ViewParts.ViewPartsType
        End Get
    End Property

    ''' <summary>
    ''' Cached so that RefreshResource and GetCreateJS work on the same content instances; it is
    ''' built on first read and is not rebuilt if ViewParts.ViewContents changes later.
    ''' </summary>
    Private _ViewContents As List(Of AutoContentsViewModelBase)

    Public ReadOnly Property ViewContents() As List(Of AutoContentsViewModelBase)
        Get
            If IsNothing(_ViewContents) Then
                _ViewContents = ViewParts.ViewContents _
                                    .Select(Function(c)
                                                Return AutoContentsViewModelFactory.Create(c, ViewParts)
                                            End Function).ToList
            End If
            Return _ViewContents
        End Get

    End Property
#Region "プロパティ"
#Region "位置、サイズ関係"

    Public ReadOnly Property Left() As Integer
        Get
            Return ViewParts.Left
        End Get
    End Property

    Public ReadOnly Property Top() As Integer
        Get
            Return ViewParts.Top
        End Get
    End Property

    Public ReadOnly Property Width() As Integer
        Get
            Return ViewParts.Width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return ViewParts.Height
        End Get
    End Property

    Public ReadOnly Property ZIndex() As Integer
        Get
            Return ViewParts.ZIndex
        End Get
    End Property


#End Region
#Region "その他プロパティ"

    Public ReadOnly Property SelectedResource() As Resource
        Get
            Return ViewParts.Resource
        End Get
    End Property

    Public ReadOnly Property OriginalWidth() As Integer
        Get
            Return ViewParts.OriginalWidth
        End Get
    End Property

    Public ReadOnly Property OriginalHeight() As Integer
        Get
            Return ViewParts.OriginalHeight
        End Get
    End Property

    Public ReadOnly Property Angle() As Double
        Get
            Return ViewParts.Angle
        End Get
    End Property

    Public ReadOnly Property Resource() As Resource
        Get
            Return ViewParts.Resource
        End Get
    End Property

#End Region
#End Region '"プロパティ"
#Region "メソッド"

    ''' <summary>
    ''' データソースからバインドデータを取得します。
    ''' </summary>
    ''' <param name="parameter">パラメータ</param>
    Public Overridable Sub RefreshResource(parameter As List(Of Parameter))
        Dim resourceDataList As Dictionary(Of String, String)() = ResourceDataDatastoreService.GetResources(ViewParts.Resource, False).ToArray
        If IsNothing(resourceDataList) Then
            Exit Sub
        End If
        Dim resourceData As Dictionary(Of String, String) = Nothing
        ' Row filtering applies only when the resource has at least one key column; otherwise the
        ' first row is used, or Nothing when there are no rows.
        If Not IsNothing(Resource) AndAlso Resource.ColumnDefinitions.Any(Function(c) c.Key) Then
            For Each d In resourceDataList
                Dim value As String = String.Empty
                ' Select is lazy and All consumes one item at a time, so the shared value variable
                ' is read right after the lambda writes it; a missing column leaves it Nothing.
                Dim items = ViewParts.UniqueKey.Select(Function(u)
                                                           d.TryGetValue(u.ColumnDefinition.ColumnName, value)
                                                           Return New With {.UniqueKey = u, .Value = value}
                                                       End Function)
                ' A key with an empty Value matches any row, and a parameter key is checked by
                ' IsMatchParameter against the request parameters. Any other key needs the column
                ' text to equal Value exactly. With keys Store="5" and Date="", a row whose Store
                ' column is "5" matches whatever its Date. An empty UniqueKey list matches the
                ' first row.
                If items.All(Function(c) String.IsNullOrEmpty(c.UniqueKey.Value) OrElse
                             (If(c.UniqueKey.IsParameter, c.UniqueKey.IsMatchParameter(c.Value, parameter), c.Value = c.UniqueKey.Value))) Then
                    ' The first matching row wins; if none matches, each content is bound to
                    ' Nothing.
                    resourceData = d
                    Exit For
                End If
            Next
        Else
            resourceData = resourceDataList.FirstOrDefault
        End If
        For Each vc In ViewContents
            vc.SetBindData(resourceData)
        Next

        ' Second pass with the same rule, collecting every matching row for contents that work on
        ' several rows.
        Dim resourceDatas As New List(Of Dictionary(Of String, String))
        If Not IsNothing(Resource) AndAlso Resource.ColumnDefinitions.Any(Function(c) c.Key) Then
            For Each d In resourceDataList
                Dim value As String = String.Empty
                Dim items = ViewParts.UniqueKey.Select(Function(u)
                                                           d.TryGetValue(u.ColumnDefinition.ColumnName, value)
                                                           Return New With {.UniqueKey = u, .Value = value}
                                                       End Function)
                If items.All(Function(c) String.IsNullOrEmpty(c.UniqueKey.Value) OrElse
                             CBool(IIf(c.UniqueKey.IsParameter, c.UniqueKey.IsMatchParameter(c.Value, parameter), c.Value = c.UniqueKey.Value))) Then
                    resourceDatas.Add(d)
                End If
            Next
        Else
            ' Without key columns every row is passed on.
            resourceDatas = resourceDataList.ToList
        End If

        For Each vc In ViewContents
            vc.SetBindDatas(resourceDatas)
        Next
    End Sub

    ''' <summary>
    ''' エンジン用のjavascript文字列を取得します。
    ''' </summary>
    ''' <param name="viewWidth">画面幅</param>
    ''' <param name="viewHeight">画面高さ</param>
    ''' <returns>エンジン用のjavascript文字列</returns>
    Public Overridable Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim js As New System.Text.StringBuilder
        ' Contents are emitted in ascending ZIndex. Visibility is judged from the single bound
        ' row, and hidden contents contribute no script.
        For Each vc In ViewContents.OrderBy(Function(c) c.ZIndex)
            If vc.ViewContents.GetVisibility(vc.BindData) Then
                js.AppendLine(vc.GetCreateJS(viewWidth, viewHeight))
            End If
        Next
        Return js.ToString
    End Function
#End Region '"メソッド"
End Class
