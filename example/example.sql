-- The README's example settings: run after Usecases/Schema.sql, with two parameters:
--   @out      the output folder (absolute path), where the page is written
--   @example  this folder (absolute path), for the sound file chime.wav
-- e.g. sqlite3 -cmd ".parameter set @out '/srv/obrilor'" -cmd ".parameter set @example '/src/example'" x.sdf < example/example.sql
INSERT INTO Setting VALUES ('IsDisplayMenu', 'True');
INSERT INTO AutoOutput VALUES (1, 1, @out);
INSERT INTO AutoView VALUES (1, 'Factory');
INSERT INTO View VALUES (1, 'Main', 'main', 1280, 720), (2, 'Detail', 'detail', 1280, 720);
-- ID, AutoViewID, ViewID, RefreshCycle (s), IsCycleDisplay, DisplayOrder
INSERT INTO AutoViewConfig VALUES (1, 1, 1, 5, 1, 1), (2, 1, 2, 5, 1, 2);
INSERT INTO Parameter (ID, AutoViewConfigID, Name, Value) VALUES (1, 1, 'Line', 'B');

-- The data the views show.
CREATE TABLE Production(Line TEXT, Product TEXT, Planned INTEGER, Actual INTEGER, Alarm INTEGER,
    StartTime TEXT, EndTime TEXT, Color TEXT);
INSERT INTO Production VALUES
    ('A', 'Gear', 1500, 1234, 0, '2026-01-01T08:00:00', '2026-01-01T11:30:00', '#FF377EB8'),
    ('B', 'Shaft', 900, 640, 1, '2026-01-01T11:30:00', '2026-01-01T15:00:00', '#FF66A61E'),
    ('C', 'Valve', 700, 710, 0, '2026-01-01T15:00:00', '2026-01-01T19:00:00', '#FF984EA3');
CREATE TABLE Shifts(Line TEXT, Morning INTEGER, Night INTEGER);
INSERT INTO Shifts VALUES ('A', 400, 350), ('B', 300, 340), ('C', 250, 460);
INSERT INTO Resource VALUES (1, 'Production', 'Production'), (2, 'Shifts', 'Shifts');
INSERT INTO ColumnDefinition VALUES (1, 1, 'Line', 1), (2, 1, 'Product', 0), (3, 1, 'Planned', 0),
    (4, 1, 'Actual', 0), (5, 1, 'Alarm', 0), (6, 1, 'StartTime', 0), (7, 1, 'EndTime', 0),
    (8, 1, 'Color', 0), (9, 2, 'Line', 0);

-- ID, ViewID, ViewPartsType, ResourceID, Left, Top, Width, Height, OriginalWidth, OriginalHeight,
-- XRatio, YRatio, Angle, ZIndex
INSERT INTO ViewParts VALUES
    (1, 1, 'OneContents', 1, 0, 0, 400, 200, 400, 200, 1, 1, 0, 0),
    (2, 1, 'DissolutionParts', 1, 0, 200, 400, 60, 400, 60, 1, 1, 0, 0),
    (3, 1, 'List', 1, 0, 260, 400, 300, 400, 100, 1, 1, 0, 0),
    (4, 1, 'OneContents', 1, 400, 0, 880, 540, 880, 540, 1, 1, 0, 0),
    (5, 1, 'OneContents', 2, 400, 540, 880, 180, 880, 180, 1, 1, 0, 0),
    (6, 2, 'OneContents', 1, 0, 0, 1280, 720, 1280, 720, 1, 1, 0, 0);
-- Part 1 shows line A; part 2 the line that its view config's parameter names; the list part's
-- cells take one row each.
INSERT INTO UniqueKey VALUES (1, 1, 1, 'A', 0), (2, 2, 1, 'Line', 1), (3, 3, 1, '', 0);

-- ID, ViewPartsID, ViewContentsType, Left, Top, Width, Height, Angle, ZIndex
INSERT INTO ViewContents VALUES
    (1, 1, 'Text', 10, 10, 380, 40, 0, 1),
    (2, 1, 'Rectangle', 10, 60, 100, 60, 0, 0),
    (3, 1, 'Circle', 120, 60, 60, 60, 0, 0),
    (4, 1, 'ProgressBar', 200, 60, 180, 30, 0, 0),
    (5, 1, 'Image', 200, 100, 60, 60, 0, 0),
    (6, 2, 'Text', 10, 10, 380, 40, 0, 0),
    (7, 3, 'Text', 10, 10, 60, 30, 0, 0),
    (8, 3, 'Text', 80, 10, 300, 30, 0, 0),
    (9, 4, 'DataGrid', 0, 0, 420, 170, 0, 0),
    (10, 4, 'PieChart', 440, 0, 420, 170, 0, 0),
    (11, 4, 'ColumnChart', 0, 180, 420, 170, 0, 0),
    (12, 4, 'BarChart', 440, 180, 420, 170, 0, 0),
    (13, 4, 'LineChart', 0, 360, 420, 170, 0, 0),
    (14, 4, 'TimelineChart', 440, 360, 420, 80, 0, 0),
    (15, 4, 'AudioIcon', 0, 0, 0, 0, 0, 0),
    (16, 4, 'Rectangle', 440, 460, 200, 50, 0, 0),
    (17, 4, 'Text', 440, 465, 200, 40, 0, 1),
    (18, 4, 'LinkButton', 440, 460, 200, 50, 0, 2),
    (19, 4, 'Camera', 660, 460, 200, 70, 0, 0),
    (20, 5, 'StackedBarChart', 0, 0, 420, 170, 0, 0),
    (21, 5, 'StackedColumnChart', 440, 0, 420, 170, 0, 0),
    (22, 6, 'Text', 10, 10, 800, 60, 0, 0);

-- ViewContentsID, Name, DefaultValue, ColumnDefinitionID (the bound column)
INSERT INTO BindSetting VALUES
    (1, 'Text', '', 4), (1, 'FontSize', '28', NULL), (1, 'Foreground', '#FFFFFFFF', NULL),
    (1, 'FontFamily', 'DejaVu Sans', NULL), (1, 'FontWeight', 'Bold', NULL), (1, 'DisplayFormat', 'Number', NULL),
    (2, 'Fill', '#FF1B9E77', NULL), (2, 'Stroke', '#FFFFFFFF', NULL), (2, 'StrokeThickness', '2', NULL),
    (2, 'Radius', '8', NULL), (2, 'BlinkAnimation', 'Slow', NULL),
    (3, 'Fill', '#FFD95F02', NULL), (3, 'Stroke', '#FFFFFFFF', NULL), (3, 'StrokeThickness', '2', NULL),
    (4, 'Value', '', 4), (4, 'Maximum', '', 3), (4, 'Minimum', '0', NULL), (4, 'Foreground', '#FF0097FF', NULL),
    (5, 'ImageSource', 'iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAIAAACQkWg2AAAAF0lEQVR4nGP4v4CBJESa6lENoxqGlAYAn1SfEIVELr0AAAAASUVORK5CYII=', NULL),
    (5, 'Stretch', 'Uniform', NULL), (5, 'RotateAnimation', 'CW', NULL),
    (6, 'Text', '', 2), (6, 'FontSize', '28', NULL), (6, 'Foreground', '#FFFFED6F', NULL), (6, 'FontFamily', 'DejaVu Sans', NULL),
    (7, 'Text', '', 1), (7, 'FontSize', '24', NULL), (7, 'Foreground', '#FFFFFFFF', NULL), (7, 'FontFamily', 'DejaVu Sans', NULL),
    (8, 'Text', '', 4), (8, 'FontSize', '24', NULL), (8, 'Foreground', '#FF8DD3C7', NULL), (8, 'FontFamily', 'DejaVu Sans', NULL),
    (8, 'DisplayFormat', 'Number', NULL),
    (9, 'FontSize', '14', NULL), (9, 'Foreground', '#FF000000', NULL), (9, 'FontFamily', 'DejaVu Sans', NULL),
    (9, 'DataGridHeadBackground', '#FFBDBDBD', NULL), (9, 'DataGridRowBackground', '#FFFFFFFF', NULL),
    (10, 'IndependentValuePath', NULL, 1), (10, 'DependentValuePath', NULL, 4), (10, 'Fill', '#00FFFFFF', NULL),
    (10, 'Foreground', '#FFFFFFFF', NULL), (10, 'FontSize', '12', NULL), (10, 'ValueLabelVisible', 'True', NULL),
    (10, 'LegendFontSize', '12', NULL), (10, 'TooltipFontSize', '12', NULL),
    (11, 'IndependentValuePath', NULL, 1), (11, 'DependentValuePath', NULL, 3), (11, 'SeriesColor', '#FF377EB8', NULL),
    (11, 'Foreground', '#FFFFFFFF', NULL), (11, 'FontSize', '12', NULL), (11, 'GridLineColor', '#FF525252', NULL),
    (11, 'XAxisLabelTicksVisible', 'True', NULL), (11, 'LegendFontSize', '12', NULL), (11, 'TooltipFontSize', '12', NULL),
    (11, 'Sort', NULL, 1), (11, 'Order', 'True', NULL),
    (12, 'IndependentValuePath', NULL, 1), (12, 'DependentValuePath', NULL, 3), (12, 'SeriesColor', '#FFE7298A', NULL),
    (12, 'Foreground', '#FFFFFFFF', NULL), (12, 'FontSize', '12', NULL), (12, 'GridLineColor', '#FF525252', NULL),
    (12, 'XAxisLabelTicksVisible', 'True', NULL), (12, 'LegendFontSize', '12', NULL), (12, 'TooltipFontSize', '12', NULL),
    (13, 'IndependentValuePath', NULL, 1), (13, 'DependentValuePath', NULL, 3), (13, 'DependentValuePath2', NULL, 4),
    (13, 'SeriesColor', '#FFFF7F00', NULL), (13, 'Series2Color', '#FF00D2D5', NULL), (13, 'ChartType2', 'Line', NULL),
    (13, 'Foreground', '#FFFFFFFF', NULL), (13, 'FontSize', '12', NULL), (13, 'GridLineColor', '#FF525252', NULL),
    (13, 'XAxisLabelTicksVisible', 'True', NULL), (13, 'LegendFontSize', '12', NULL), (13, 'TooltipFontSize', '12', NULL),
    (14, 'TimelineChartStartTimeColumn', '2026-01-01T08:00:00', NULL), (14, 'TimelineChartEndTimeColumn', '2026-01-01T20:00:00', NULL),
    (14, 'TimelineChartTimeUnitStartTimeColumn', NULL, 6), (14, 'TimelineChartTimeUnitEndTimeColumn', NULL, 7),
    (14, 'TimelineChartTimeUnitLabelColumn', NULL, 2), (14, 'TimelineChartTimeUnitColor', '#FFBDBDBD', 8),
    (14, 'Stroke', '#FFFFFFFF', NULL), (14, 'Fill', '#FF252525', NULL),
    (15, 'AudioPath', @example || '/chime.wav', NULL), (15, 'AudioPlayMode', 'RepeatCount', NULL),
    (15, 'AudioSettingValue', '2', NULL), (15, 'PlaySound', 'False', 5),
    (16, 'Fill', '#FF5779BB', NULL), (16, 'Radius', '6', NULL),
    (17, 'Text', 'Detail', NULL), (17, 'FontSize', '24', NULL), (17, 'Foreground', '#FFFFFFFF', NULL),
    (17, 'FontFamily', 'DejaVu Sans', NULL), (17, 'TextAlignment', 'Center', NULL),
    (18, 'ViewId', '2', NULL), (18, 'LinkOpenBehavior', 'SameWindow', NULL),
    (19, 'IsNetwork', 'True', NULL), (19, 'Url', 'http://localhost:8554/', NULL), (19, 'DisplayControlPanel', 'False', NULL),
    (20, 'IndependentValuePath', NULL, 9), (20, 'Foreground', '#FFFFFFFF', NULL), (20, 'FontSize', '12', NULL),
    (20, 'GridLineColor', '#FF525252', NULL), (20, 'XAxisLabelTicksVisible', 'True', NULL), (20, 'LegendVisible', 'True', NULL),
    (20, 'LegendFontSize', '12', NULL), (20, 'TooltipFontSize', '12', NULL),
    (21, 'IndependentValuePath', NULL, 9), (21, 'Foreground', '#FFFFFFFF', NULL), (21, 'FontSize', '12', NULL),
    (21, 'GridLineColor', '#FF525252', NULL), (21, 'XAxisLabelTicksVisible', 'True', NULL), (21, 'LegendVisible', 'True', NULL),
    (21, 'LegendFontSize', '12', NULL), (21, 'TooltipFontSize', '12', NULL), (21, 'ValueLabelVisible', 'True', NULL),
    (22, 'Text', 'Detail: line B', NULL), (22, 'FontSize', '40', NULL), (22, 'Foreground', '#FFFFFFFF', NULL),
    (22, 'FontFamily', 'DejaVu Sans', NULL);
INSERT INTO ViewContentsColumnProperty VALUES
    (1, 9, 4, 1, 'Actual', 'Right', 'Number', NULL), (2, 9, 6, 0, NULL, 'Left', 'None', NULL),
    (3, 9, 7, 0, NULL, 'Left', 'None', NULL), (4, 9, 8, 0, NULL, 'Left', 'None', NULL);
