' Turns one positioned piece of content inside a part into CreateJS script. Each concrete subclass
' made by the factory below implements GetCreateJS. The base class supplies geometry scaled into
' the part's frame, animation types resolved against the bound record, and shared tween script.
' The content and part models are fixed at construction, but record data arrives later through
' SetBindData, and the animation properties read it, so binding must come before script
' generation. Cloning duplicates both models and sends them back through the factory, so the copy
' is the same kind of subclass but starts with no bound data.
Imports Models

''' <summary>
''' スキン上のコンテンツをHTMLで生成するためのクラス(抽象)
''' </summary>
''' <remarks></remarks>
Public MustInherit Class AutoContentsViewModelBase
    Implements ICloneable

#Region " プロパティ "

    ''' <summary>
    ''' ビューコンテンツ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ViewContents() As ViewContents

    ''' <summary>
    ''' ビューパーツ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ViewParts() As ViewParts

    ''' <summary>
    ''' ビューコンテンツタイプ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ViewContentsType() As ViewContents.ViewContentsTypes
        Get
            ' Read through on each access, so it always reflects the current type on the content
            ' model rather than a copy taken at construction.
            Return ViewContents.ViewContentsType
        End Get
    End Property

    ''' <summary>
    ''' 開始X座標
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Left() As Double
        Get
            ' Scales the content's own offset by the part's horizontal ratio, then shifts it by
            ' the part's position: Left 10, XRatio 1.5 and part Left 100 give 10 * 1.5 + 100 =
            ' 115.
            Return ViewContents.Left * ViewParts.XRatio + ViewParts.Left
        End Get
    End Property

    ''' <summary>
    ''' 開始Y座標
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Top() As Double
        Get
            ' Same mapping as Left on the vertical axis, using YRatio and the part's Top.
            Return ViewContents.Top * ViewParts.YRatio + ViewParts.Top
        End Get
    End Property

    ''' <summary>
    ''' 横幅
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Width() As Double
        Get
            ' Only scaled, not offset, because a size has no origin: Width 40 with XRatio 1.5
            ' gives 60.
            Return ViewContents.Width * ViewParts.XRatio
        End Get
    End Property

    ''' <summary>
    ''' 高さ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Height() As Double
        Get
            ' Vertical counterpart of Width, scaled by YRatio.
            Return ViewContents.Height * ViewParts.YRatio
        End Get
    End Property

    ''' <summary>
    ''' X座標のサイズ比率
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property XRatio() As Double
        Get
            Return ViewParts.XRatio
        End Get
    End Property

    ''' <summary>
    ''' Y座標のサイズ比率
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property YRatio() As Double
        Get
            Return ViewParts.YRatio
        End Get
    End Property

    ''' <summary>
    ''' Z座標
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ZIndex() As Integer
        Get
            Return ViewContents.ZIndex
        End Get
    End Property

    ''' <summary>
    ''' 角度
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Angle() As Double
        Get
            ' Angles add, so a content at 10 degrees inside a part rotated 30 degrees is drawn at
            ' 40.
            Return ViewContents.Angle + ViewParts.Angle
        End Get
    End Property

    ''' <summary>
    ''' 回転アニメーション
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RotateAnimationValue() As Contents.RotateAnimationTypes
        Get
            ' Evaluated on every read against the currently bound record, so the result follows
            ' whichever record SetBindData stored last.
            Return ViewContents.GetRotateAnimation(BindData)
        End Get
    End Property

    ''' <summary>
    ''' 点滅アニメーション
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BlinkAnimationValue() As Contents.BlinkAnimationTypes
        Get
            Return ViewContents.GetBlinkAnimation(BindData)
        End Get
    End Property

    ''' <summary>
    ''' 移動アニメーション
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MoveAnimationValue() As Contents.MoveAnimationTypes
        Get
            Return ViewContents.GetMoveAnimation(BindData)
        End Get
    End Property

    ''' <summary>
    ''' 結合先レコードデータ(列名:データ)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BindData() As Dictionary(Of String, String)

#End Region

#Region " 処理 "

    ''' <summary>
    ''' createjsで変換する
    ''' </summary>
    ''' <param name="viewWidth">ビュー幅</param>
    ''' <param name="viewHeight">ビュー高さ</param>
    ''' <returns>create配列</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetCreateJS(ByVal viewWidth As Integer, ByVal viewHeight As Integer) As String

    ''' <summary>
    ''' アニメーションを行うJSを取得する
    ''' </summary>
    ''' <param name="elementName">対象の要素名</param>
    ''' <returns>JS</returns>
    ''' <remarks></remarks>
    Protected Function GetAnimationJs(ByVal elementName As String) As String
        '回転JS作成
        Dim rotateJs As String = String.Empty
        ' CW tweens rotation to 360 over 2000 ms in a looping tween, one full turn every two
        ' seconds; any other value leaves rotateJs empty. Doubled braces escape literal braces for
        ' String.Format.
        Select Case Me.RotateAnimationValue
            Case Contents.RotateAnimationTypes.CW
                rotateJs = String.Format("createjs.Tween.get({0}, {{loop:true}}).to({{rotation:360}}, 2000);", elementName)
            ' CCW is the same tween with a negative target, so the element turns the other way at
            ' the same speed.
            Case Contents.RotateAnimationTypes.CCW
                rotateJs = String.Format("createjs.Tween.get({0}, {{loop:true}}).to({{rotation:-360}}, 2000);", elementName)
        End Select

        '点滅JS作成
        Dim blinkJs As String = String.Empty
        ' Blink fades alpha to 0 and back to 1 in a looping tween with quadratic easing: Fast
        ' takes 200 ms each way (a 400 ms cycle) and Slow takes 800 ms each way (a 1600 ms cycle).
        Select Case Me.BlinkAnimationValue
            Case Contents.BlinkAnimationTypes.Fast
                blinkJs = String.Format("createjs.Tween.get({0}, {{loop:true}}).to({{alpha:0}}, 200, createjs.Ease.quadInOut).to({{alpha:1}}, 200, createjs.Ease.quadInOut);", elementName)
            Case Contents.BlinkAnimationTypes.Slow
                blinkJs = String.Format("createjs.Tween.get({0}, {{loop:true}}).to({{alpha:0}}, 800, createjs.Ease.quadInOut).to({{alpha:1}}, 800, createjs.Ease.quadInOut);", elementName)
        End Select

        '移動JS作成
        Dim moveJs As String = String.Empty
        ' Movement runs at 8 ms per unit of scaled Width, so wider content moves for longer.
        Select Case Me.MoveAnimationValue
            Case Contents.MoveAnimationTypes.Right
                Dim moveSpeed As Integer = 8
                ' Right jumps the element to x 130, then slides linearly to minus Width. With
                ' Width 50 it goes to x -50 over 50 * 8 = 400 ms, pauses 300 ms and loops. Trim
                ' only drops the trailing line feed.
                moveJs = String.Format(("" _
                            & "createjs.Tween" & vbLf _
                            & "    .get({0}, {{ loop: true }})" & vbLf _
                            & "    .to({{ x: 130 }}, 0)" & vbLf _
                            & "    .to({{ x: -{1} }}, {1} * {2}, createjs.Ease.none)" & vbLf _
                            & "    .wait(300);" & vbLf).Trim(),
                        elementName, Width, moveSpeed)

            Case Contents.MoveAnimationTypes.Left
                Dim moveSpeed As Integer = 8
                ' Left restarts at x 0 and slides to x Width. Width 50 reaches x 50 after 400 ms,
                ' then waits 300 ms before looping.
                moveJs = String.Format(("" _
                            & "createjs.Tween" & vbLf _
                            & "    .get({0}, {{ loop: true }})" & vbLf _
                            & "    .to({{ x: 0 }}, 0)" & vbLf _
                            & "    .to({{ x: {1} }}, {1} * {2}, createjs.Ease.none)" & vbLf _
                            & "    .wait(300);" & vbLf).Trim(),
                        elementName, Width, moveSpeed)
        End Select

        ' Simple concatenation, so one element can rotate, blink and move at once, each through
        ' its own tween.
        Dim js As String =
                rotateJs &
                blinkJs &
                moveJs

        ' Boolean.ToString gives "True" or "False", lowered to a JavaScript literal. Once any
        ' content sets isAnimation to true it stays true. Content without animation writes
        ' "false", which leaves a true flag unchanged.
        Return String.Format("isAnimation = isAnimation ? true : {0};", (Not String.IsNullOrEmpty(js)).ToString().ToLower()) & vbLf & js
    End Function

    ''' <summary>
    ''' レコードデータを結合する
    ''' </summary>
    ''' <param name="data">結合先レコードデータ</param>
    ''' <remarks></remarks>
    Public Overridable Sub SetBindData(ByVal data As Dictionary(Of String, String))
        ' Replaces any earlier binding and accepts Nothing; the list part skips generating script
        ' for contents whose BindData is Nothing.
        _BindData = data
    End Sub

    ''' <summary>
    ''' レコードデータを結合する
    ''' </summary>
    ''' <param name="datas">結合先レコードデータリスト</param>
    ''' <remarks></remarks>
    Public Overridable Sub SetBindDatas(ByVal datas As IEnumerable(Of Dictionary(Of String, String)))
    End Sub

    ''' <summary>
    ''' 複製処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The content model is duplicated so the copy can be repositioned without moving the
        ' original.
        Dim newViewContents As ViewContents = ViewContents.Clone()
        ' ID is assigned explicitly, so the duplicate carries the same identifier as its source.
        newViewContents.ID = ViewContents.ID

        ' The part model is duplicated as well, with its ID copied the same way.
        Dim newViewParts As ViewParts = ViewParts.Clone()
        newViewParts.ID = ViewParts.ID

        ' The factory picks the subclass from the content type, so the clone matches the
        ' original's kind. The new instance goes through the constructor alone, so its BindData is
        ' Nothing.
        Return AutoContentsViewModelFactory.Create(newViewContents, newViewParts)
    End Function

#End Region

#Region " コンストラクタ "

    '''<summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="viewContents">表示コンテンツ</param>
    ''' <param name="viewParts">表示パーツ</param>
    ''' <remarks></remarks>
    Sub New(ByVal viewContents As ViewContents, ByVal viewParts As ViewParts)
        ' Only the two models are stored here; BindData stays Nothing until SetBindData is called.
        Me._ViewContents = viewContents
        Me._ViewParts = viewParts
    End Sub

#End Region

End Class

''' <summary>
''' 生成クラスファクトリー
''' </summary>
''' <remarks></remarks>
Public Class AutoContentsViewModelFactory

#Region " 処理 "

    ''' <summary>
    ''' 生成処理
    ''' </summary>
    ''' <param name="viewContents">表示コンテンツ</param>
    ''' <param name="viewParts">表示パーツ</param>
    ''' <returns>生成クラス</returns>
    ''' <remarks></remarks>
    Public Shared Function Create(ByVal viewContents As Models.ViewContents, ByVal viewParts As Models.ViewParts) As AutoContentsViewModelBase
        ' Maps each content type to its view-model subclass, passing both models through
        ' unchanged.
        Select Case viewContents.ViewContentsType
            Case Models.ViewContents.ViewContentsTypes.Text
                Return New TextAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.Image
                Return New ImageAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.Rectangle
                Return New RectangleAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.Circle
                Return New CircleAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.DataGrid
                Return New DataGridAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.PieChart
                Return New PieChartAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.ColumnChart
                Return New ColumnChartAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.BarChart
                Return New BarChartAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.StackedBarChart
                Return New StackedBarChartAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.StackedColumnChart
                Return New StackedColumnChartAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.ProgressBar
                Return New ProgressBarAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.Camera
                Return New CameraAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.LineChart
                Return New LineChartAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.LinkButton
                Return New LinkButtonAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.Audio
                Return New AudioAutoContentsViewModel(viewContents, viewParts)
            Case Models.ViewContents.ViewContentsTypes.TimelineChart
                Return New TimelineChartAutoContentsViewModel(viewContents, viewParts)
            ' A type without a mapping here raises InvalidOperationException, and so does Clone on
            ' such content.
            Case Else
                Throw New InvalidOperationException()
        End Select
    End Function

#End Region

End Class
