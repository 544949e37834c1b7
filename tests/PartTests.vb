Imports Models
Imports Newtonsoft.Json.Linq
Imports Usecases
Imports Xunit

''' <summary>
''' Which row each content of a part gets, and the page's view settings.
''' </summary>
Public Class PartTests
    ''' <summary>
    ''' B appears twice, so a key of B shows which of its rows is taken.
    ''' </summary>
    Private Const Table As String = "CREATE TABLE Lines(Line TEXT, Name TEXT);
        INSERT INTO Lines VALUES ('A', 'r1'), ('B', 'r2'), ('B', 'r3'), ('C', 'r4');"

    Private Shared Function Lines(isKey As Boolean) As Resource
        Return New Resource With {.TableName = "Lines", .ColumnDefinitions = {Build.Col("Line", isKey), Build.Col("Name")}.ToList()}
    End Function

    ''' <summary>A part showing the Name of the row it gets, through the program's own factory.</summary>
    Private Shared Function Show(part As ViewParts, Optional parameters As List(Of Parameter) = Nothing) As String
        ' Show runs the same steps an AutoOutputer tick runs for each part: the factory, then
        ' RefreshResource, then GetCreateJS.
        part.ViewContents.Add(Content(ViewContents.ViewContentsTypes.Text, "Text", Build.Col("Name")))
        Dim model = AutoPartsModelFactory.Create(New ResourceDataDatastoreService(), part)
        model.RefreshResource(parameters)
        Return model.GetCreateJS(1000, 800)
    End Function

    Private Shared Function Keyed(resource As Resource, value As String, Optional isParameter As Boolean = False) As ViewParts
        ' The result is a dissolution part keyed on the table's first column, Line.
        Dim p = Part()
        p.ViewPartsType = ViewParts.ViewPartsTypes.DissolutionParts
        p.Resource = resource
        p.UniqueKey.Add(New UniqueKey With {.ColumnDefinition = resource.ColumnDefinitions(0), .Value = value, .IsParameter = isParameter})
        Return p
    End Function

    <Fact>
    Public Sub RefreshResource_PicksTheFirstRowMatchingTheKeys()
        ' Database writes a fresh settings file holding this table, and the datastore reads it
        ' from then on.
        Database(Table)
        ' Key B takes its first row, r2, not r3. As a parameter key, the Value 'Line' names a
        ' parameter, whose value C picks r4.
        Assert.Contains("Text('r2'", Show(Keyed(Lines(True), "B")))
        Dim parameters As New List(Of Parameter) From {New Parameter With {.Name = "Line", .Value = "C"}}
        Assert.Contains("Text('r4'", Show(Keyed(Lines(True), "Line", isParameter:=True), parameters))
        ' When Line is not a key column, the unique key filters nothing and the first row, r1, is
        ' shown.
        Assert.Contains("Text('r1'", Show(Keyed(Lines(False), "B")))
    End Sub

    <Fact>
    Public Sub ListPart_GivesEachCellItsOwnRowInReadingOrder()
        Database(Table)
        Dim list = Keyed(Lines(True), "")
        list.ViewPartsType = ViewParts.ViewPartsTypes.List
        list.OriginalWidth = 200
        list.OriginalHeight = 100
        ' Each cell's script starts with '(function() {', so splitting gives one piece per row.
        Dim cells = Show(list).Split({"(function() {"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"r1", "r2", "r3", "r4"}, cells.Select(Function(c) c.Substring(c.IndexOf("Text('") + 6, 2)))
        ' Cells of 200 × 100 fill the 400-wide part two to a line, so r4 sits in the second column
        ' of the second line: x = 100 + 10 + 200 = 310 and y = 50 + 20 + 100 = 170.
        Assert.Contains("text.x = 310;", cells(3))
        Assert.Contains("text.y = 170;", cells(3))
        ' A list part whose template has no contents still refreshes.
        Dim empty = Keyed(Lines(True), "")
        empty.ViewPartsType = ViewParts.ViewPartsTypes.List
        empty.OriginalHeight = 100
        ' This part is built without Show, so its template keeps no content.
        Dim model = AutoPartsModelFactory.Create(New ResourceDataDatastoreService(), empty)
        model.RefreshResource(Nothing)
        Assert.Equal("", model.GetCreateJS(1000, 800))
    End Sub

    <Fact>
    Public Sub JsonConverter_OrdersViewsAndGivesMilliseconds()
        Dim autoView As New AutoView With {.ID = 1, .Title = "Factory"}
        For Each order In {2, 1}
            autoView.AutoViewConfigs.Add(New AutoViewConfig With {.ID = order, .DisplayOrder = order, .RefreshCycle = order * 10, .IsCycleDisplay = order = 1,
                                         .View = New View With {.ID = 10 + order, .TitleFileName = "v" & order}})
        Next
        ' Views added in DisplayOrder 2, 1 come out as v1, v2. The interval is RefreshCycle in
        ' milliseconds (10 gives 10000), and viewId is the View's ID.
        Dim views = JArray.Parse(AutoOutputsJsonConverter.Convert({autoView}))(0)("views")
        Assert.Equal({"v1", "v2"}, views.Select(Function(v) v.Value(Of String)("name")))
        Assert.Equal({10000, 20000}, views.Select(Function(v) v.Value(Of Integer)("interval")))
        Assert.Equal({11, 12}, views.Select(Function(v) v.Value(Of Integer)("viewId")))
        Assert.Equal({True, False}, views.Select(Function(v) v.Value(Of Boolean)("isCycleDisplay")))
    End Sub
End Class
