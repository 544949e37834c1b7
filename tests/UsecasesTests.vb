Imports Models
Imports Usecases
Imports Xunit

Public Class UsecasesTests
    ''' <summary>
    ''' AutoViewConfig rows are inserted as ID 2 then 1, so the test can check their order.
    ''' Parameter row 1 belongs to config 1 and row 2 to content 10. Production mixes text, integer,
    ''' real and NULL values for GetResources.
    ''' </summary>
    Private Const Graph As String = "
INSERT INTO AutoOutput VALUES (1, 1, '/out');
INSERT INTO AutoView VALUES (1, 'Factory');
INSERT INTO View VALUES (1, 'Main', 'main', 1280, 720);
INSERT INTO AutoViewConfig VALUES (2, 1, 1, 30, 0, 2), (1, 1, 1, 5, 1, 1);
INSERT INTO Parameter VALUES (1, 1, NULL, 'Line', 'B'), (2, NULL, 10, 'mode', 'x');
CREATE TABLE Production(Line TEXT, Actual INTEGER, Rate REAL, Note TEXT);
INSERT INTO Production VALUES ('B', 640, 0.5, NULL), ('A', 1234, 2, 'ok');
INSERT INTO Resource VALUES (1, 'Production', 'Production');
INSERT INTO ColumnDefinition VALUES (1, 1, 'Line', 1), (2, 1, 'Actual', 0);
INSERT INTO ViewParts VALUES (1, 1, 'List', 1, 5, 6, 400, 300, 400, 100, 1.5, 2, 90, 3),
                             (2, 1, 'OneContents', NULL, 0, 0, 10, 10, 10, 10, 1, 1, 0, 0);
INSERT INTO UniqueKey VALUES (1, 1, 1, 'Line', 1);
INSERT INTO ViewContents VALUES (10, 1, 'DataGrid', 1, 2, 30, 40, 45, 4), (11, 1, 'AudioIcon', 0, 0, 0, 0, 0, 0);
INSERT INTO BindSetting VALUES (10, 'Sort', NULL, 2), (10, 'FontSize', '14', NULL);
INSERT INTO ViewContentsColumnProperty VALUES (1, 10, 2, 1, 'Count', 'Right', 'Number', '#FF102030');"

    <Fact>
    Public Sub GetSetting_LoadsTheWholeGraph()
        ' Single also asserts that exactly one AutoOutput row comes back.
        Dim output = WebOutputService.GetSetting(Database(Graph)).Single()
        Assert.Equal("/out", output.OutputPath)
        Assert.Equal("Factory", output.AutoView.Title)
        Dim configs = output.AutoView.AutoViewConfigs
        ' Configs come back sorted by ID even though they were inserted in the order 2, 1; their
        ' cycles 5 and 30 and the flags 1 and 0 follow that order.
        Assert.Equal({1, 2}, configs.Select(Function(c) c.ID))
        Assert.Equal({5, 30}, configs.Select(Function(c) c.RefreshCycle))
        Assert.Equal({True, False}, configs.Select(Function(c) c.IsCycleDisplay))
        Assert.Equal("B", configs(0).Parameters.Single(Function(p) p.Name = "Line").Value)
        ' Config 2 gets no parameters, since the only other parameter row belongs to content 10.
        Assert.Empty(configs(1).Parameters)
        Dim view = configs(0).View
        Assert.Equal(("main", 1280, 720), (view.TitleFileName, view.Width, view.Height))
        Dim part = view.ViewParts(0)
        Assert.Equal(ViewParts.ViewPartsTypes.List, part.ViewPartsType)
        ' Taken from the first ViewParts row: 5 and 6 for position, 100 from its tenth value, then
        ' ratios 1.5 and 2, angle 90 and z-index 3.
        Assert.Equal((5.0, 6.0, 100.0, 1.5, 2.0, 90.0, 3), (part.Left, part.Top, part.OriginalHeight, part.XRatio, part.YRatio, part.Angle, part.ZIndex))
        Assert.Equal("Production", part.Resource.TableName)
        ' The flags 1 and 0 in ColumnDefinition become Key True and False.
        Assert.Equal({True, False}, part.Resource.ColumnDefinitions.Select(Function(c) c.Key))
        Dim key = part.UniqueKey.Single()
        ' The value 'Line' with flag 1 marks the key as read from a parameter.
        Assert.Equal(("Line", "Line", True), (key.ColumnDefinition.ColumnName, key.Value, key.IsParameter))
        Dim grid = part.ViewContents(0)
        Assert.Equal(ViewContents.ViewContentsTypes.DataGrid, grid.ViewContentsType)
        Assert.Equal((1.0, 2.0, 30.0, 40.0, 45.0, 4), (grid.Left, grid.Top, grid.Width, grid.Height, grid.Angle, grid.ZIndex))
        ' The Sort setting's last value, 2, points to ColumnDefinition 2, "Actual".
        Assert.Equal("Actual", grid.SortBindSetting.BindColmun.ColumnName)
        ' The FontSize text '14' is read as 14.0.
        Assert.Equal(14.0, grid.GetFontSize(Nothing))
        Dim column = grid.ViewContentsColumnProperties.Single()
        ' '#FF102030' is read as ARGB: alpha FF, then red 10, green 20, blue 30. The texts 'Right'
        ' and 'Number' map to enum values.
        Assert.Equal(("Actual", True, "Count", HorizontalAlignment.Right, DisplayFormat.Number, Argb(255, &H10, &H20, &H30)),
                     (column.ColumnDefinition.ColumnName, column.IsVisible, column.HeaderName, column.HorizontalAlignment, column.DisplayFormat, column.BackgroundColor))
        Assert.Equal("x", grid.GetParameters().Single().Value)
        Assert.Equal(ViewContents.ViewContentsTypes.Audio, part.ViewContents(1).ViewContentsType)
        ' Content with no column property rows gets Nothing, not an empty list.
        Assert.Null(part.ViewContents(1).ViewContentsColumnProperties)
    End Sub

    <Fact>
    Public Sub GetResources_GivesTheTableRowsAsText()
        Dim parts = WebOutputService.GetSetting(Database(Graph)).Single().AutoView.AutoViewConfigs(0).View.ViewParts
        Dim service As New ResourceDataDatastoreService()
        Dim rows = service.GetResources(parts(0).Resource, False).ToList()
        ' Each row keeps the table's column order as keys. Values become text: 640 gives "640",
        ' real 2 gives "2", and NULL stays Nothing.
        Assert.Equal({"Line", "Actual", "Rate", "Note"}, rows(0).Keys)
        Assert.Equal({"B", "640", "0.5", Nothing}, rows(0).Values)
        Assert.Equal({"A", "1234", "2", "ok"}, rows(1).Values)
        ' The second part has a NULL resource value and yields no rows.
        Assert.Empty(service.GetResources(parts(1).Resource, False))
    End Sub

    <Fact>
    Public Sub IsDisplayMenu_ReadsTheSettingRow()
        ' With no Setting row, the menu is off.
        Assert.False(WebOutputService.IsDisplayMenu(Database()))
        Assert.True(WebOutputService.IsDisplayMenu(Database("INSERT INTO Setting VALUES ('IsDisplayMenu', 'True')")))
    End Sub

    <Fact>
    Public Sub NewFile_GetsTheTablesAndNoOutput()
        Dim path = IO.Path.Combine(NewFolder(), "new.sdf")
        ' The initializer must be set before GetSetting opens a path that does not exist yet.
        MigrateService.SetInitializer()
        Assert.Empty(WebOutputService.GetSetting(path))
        ' There is no assertion here; the inserts succeed only if GetSetting created the tables in
        ' the new file.
        Execute(path, "INSERT INTO AutoView VALUES (1, 'x'); INSERT INTO BindSetting VALUES (1, 'Text', 'a', NULL)")
    End Sub
End Class
