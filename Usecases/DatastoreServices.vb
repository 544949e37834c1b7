Imports System.Windows.Media
Imports Models

''' <summary>
''' Entry points that take a database path: each sets the shared Datastore path and then reads
''' through it.
''' </summary>
Public Class WebOutputService
    ''' <summary>
    ''' Every AutoOutput with its whole graph; an empty path means the default path.
    ''' </summary>
    Public Shared Function GetSetting(databasePath As String) As List(Of AutoOutput)
        ' The path stays set after the call, so later services without a path argument keep
        ' reading this database.
        Datastore.UsePath(databasePath)
        Return New AutoOutputDatastoreService().GetSetting()
    End Function

    ''' <summary>
    ''' The Setting row IsDisplayMenu, False when missing.
    ''' </summary>
    Public Shared Function IsDisplayMenu(databasePath As String) As Boolean
        Datastore.UsePath(databasePath)
        Dim row = Datastore.Query("SELECT Value FROM Setting WHERE Name = $0", "IsDisplayMenu").FirstOrDefault()
        ' CBool accepts the stored value as an integer (1 gives True) or as text ("True"). A NULL
        ' Value arrives as Nothing, and CBool turns it into False.
        Return row IsNot Nothing AndAlso CBool(row("Value"))
    End Function
End Class

Public Class AutoOutputDatastoreService
    Public Function GetSetting() As List(Of AutoOutput)
        ' Each output loads its AutoView with separate queries. Two outputs that name the same
        ' AutoViewID therefore get two distinct AutoView objects.
        Return Datastore.Query("SELECT * FROM AutoOutput ORDER BY ID").Select(
            Function(r) New AutoOutput With {
                .ID = CInt(r("ID")),
                .OutputPath = Datastore.Text(r("OutputPath")),
                .AutoView = If(r("AutoViewID") Is Nothing, Nothing, New AutoViewDatastoreService().GetSetting(CInt(r("AutoViewID"))))}).ToList()
    End Function
End Class

Public Class AutoViewDatastoreService
    Public Function GetSetting(id As Integer) As AutoView
        Dim row = Datastore.Query("SELECT * FROM AutoView WHERE ID = $0", id).FirstOrDefault()
        ' A missing row gives Nothing, and that is what the AutoOutput then holds.
        If row Is Nothing Then Return Nothing
        ' Each config loads its View and its parameters with further queries, and configs come in
        ' ID order.
        Return New AutoView With {
            .ID = id,
            .Title = Datastore.Text(row("Title")),
            .AutoViewConfigs = Datastore.Query("SELECT * FROM AutoViewConfig WHERE AutoViewID = $0 ORDER BY ID", id).Select(
                Function(r) New AutoViewConfig With {
                    .ID = CInt(r("ID")),
                    .View = New ViewDatastoreService().GetSetting(CInt(r("ViewID"))),
                    .RefreshCycle = CInt(r("RefreshCycle")),
                    .IsCycleDisplay = CBool(r("IsCycleDisplay")),
                    .DisplayOrder = CInt(r("DisplayOrder")),
                    .Parameters = GetParameters("AutoViewConfigID", CInt(r("ID")))}).ToList()}
    End Function

    ''' <summary>
    ''' ownerColumn is placed into the SQL text while only ownerId is bound, so it must be a column
    ''' name of the Parameter table. The callers in this code pass AutoViewConfigID and
    ''' ViewContentsID.
    ''' </summary>
    Friend Shared Function GetParameters(ownerColumn As String, ownerId As Integer) As List(Of Parameter)
        Return Datastore.Query($"SELECT Name, Value FROM Parameter WHERE {ownerColumn} = $0 ORDER BY ID", ownerId).Select(
            Function(r) New Parameter With {.Name = Datastore.Text(r("Name")), .Value = Datastore.Text(r("Value"))}).ToList()
    End Function
End Class

Public Class ViewDatastoreService
    Public Function GetSetting(id As Integer) As View
        Dim row = Datastore.Query("SELECT * FROM View WHERE ID = $0", id).FirstOrDefault()
        ' A missing View row gives Nothing, and the config then holds Nothing for its View.
        If row Is Nothing Then Return Nothing
        Return New View With {
            .ID = id,
            .Title = Datastore.Text(row("Title")),
            .TitleFileName = Datastore.Text(row("TitleFileName")),
            .Width = CInt(row("Width")),
            .Height = CInt(row("Height")),
            .ViewParts = New PartsDatastoreService().GetSetting(id)}
    End Function
End Class

Public Class PartsDatastoreService
    ''' <summary>
    ''' The parts of a view with their resource, unique keys and contents.
    ''' </summary>
    Public Function GetSetting(viewId As Integer) As List(Of ViewParts)
        ' Parts come in ID order, and each part issues its own queries for its resource, its
        ' unique keys and its contents.
        Return Datastore.Query("SELECT * FROM ViewParts WHERE ViewID = $0 ORDER BY ID", viewId).Select(
            Function(r) New ViewParts With {
                .ID = CInt(r("ID")),
                .ViewPartsType = Datastore.ToEnum(Of ViewParts.ViewPartsTypes)(r("ViewPartsType")),
                .Resource = If(r("ResourceID") Is Nothing, Nothing, New ResourceDatastoreService().GetSetting(CInt(r("ResourceID")))),
                .Left = CDbl(r("Left")), .Top = CDbl(r("Top")), .Width = CDbl(r("Width")), .Height = CDbl(r("Height")),
                .OriginalWidth = CDbl(r("OriginalWidth")), .OriginalHeight = CDbl(r("OriginalHeight")),
                .XRatio = CDbl(r("XRatio")), .YRatio = CDbl(r("YRatio")), .Angle = CDbl(r("Angle")), .ZIndex = CInt(r("ZIndex")),
                .UniqueKey = Datastore.Query("SELECT * FROM UniqueKey WHERE ViewPartsID = $0 ORDER BY ID", r("ID")).Select(
                    Function(k) New UniqueKey With {
                        .ID = CInt(k("ID")),
                        .ColumnDefinition = ResourceDatastoreService.GetColumnDefinition(k("ColumnDefinitionID")),
                        .Value = Datastore.Text(k("Value")),
                        .IsParameter = CBool(k("IsParameter"))}).ToList(),
                .ViewContents = GetContents(CInt(r("ID")))}).ToList()
    End Function

    ''' <summary>
    ''' The contents of one part in ID order, each with its column properties, bind settings and
    ''' parameters.
    ''' </summary>
    Private Function GetContents(partsId As Integer) As List(Of ViewContents)
        Return Datastore.Query("SELECT * FROM ViewContents WHERE ViewPartsID = $0 ORDER BY ID", partsId).Select(
            Function(r)
                Dim id = CInt(r("ID"))
                ' Column properties are loaded first so that an empty result can be stored as
                ' Nothing below. NULL alignment and format columns fall back to "Left" and "None",
                ' because ToEnum cannot parse Nothing.
                Dim columnProperties = Datastore.Query("SELECT * FROM ViewContentsColumnProperty WHERE ViewContentsID = $0 ORDER BY ID", id).Select(
                    Function(p) New ViewContentsColumnProperty With {
                        .ID = CInt(p("ID")),
                        .ColumnDefinition = ResourceDatastoreService.GetColumnDefinition(p("ColumnDefinitionID")),
                        .IsVisible = CBool(p("IsVisible")),
                        .HeaderName = Datastore.Text(p("HeaderName")),
                        .HorizontalAlignment = Datastore.ToEnum(Of HorizontalAlignment)(If(p("HorizontalAlignment"), "Left")),
                        .DisplayFormat = Datastore.ToEnum(Of DisplayFormat)(If(p("DisplayFormat"), "None")),
                        .BackgroundColor = If(p("BackgroundColor") Is Nothing, Colors.Transparent, ColorConverter.ConvertFromString(CStr(p("BackgroundColor"))))}).ToList()
                ' The BindSetting query has no ORDER BY. When names repeat, the setting
                ' GetBindSetting finds first depends on the order in which SQLite returns the
                ' rows. DefaultValue keeps the stored type, such as Int64, Double or String, for
                ' BindSetting to convert later.
                Return New ViewContents With {
                    .ID = id,
                    .ViewContentsType = Datastore.ToEnum(Of ViewContents.ViewContentsTypes)(r("ViewContentsType")),
                    .Left = CDbl(r("Left")), .Top = CDbl(r("Top")), .Width = CDbl(r("Width")), .Height = CDbl(r("Height")),
                    .Angle = CDbl(r("Angle")), .ZIndex = CInt(r("ZIndex")),
                    .BindSettings = Datastore.Query("SELECT * FROM BindSetting WHERE ViewContentsID = $0", id).Select(
                        Function(s) New BindSetting With {
                            .Name = Datastore.Text(s("Name")),
                            .DefaultValue = s("DefaultValue"),
                            .BindColmun = ResourceDatastoreService.GetColumnDefinition(s("ColumnDefinitionID"))}).ToList(),
                    .ViewContentsColumnProperties = If(columnProperties.Any(), columnProperties, Nothing),
                    .Parameters = AutoViewDatastoreService.GetParameters("ViewContentsID", id)}
            End Function).ToList()
    End Function
End Class

Public Class ResourceDatastoreService
    Public Function GetSetting(id As Integer) As Resource
        Dim row = Datastore.Query("SELECT * FROM Resource WHERE ID = $0", id).FirstOrDefault()
        If row Is Nothing Then Return Nothing
        ' Column definitions come in ID order. A missing Resource row gives Nothing, and the part
        ' then holds no resource.
        Return New Resource With {
            .ID = id,
            .Name = Datastore.Text(row("Name")),
            .TableName = Datastore.Text(row("TableName")),
            .ColumnDefinitions = Datastore.Query("SELECT * FROM ColumnDefinition WHERE ResourceID = $0 ORDER BY ID", id).Select(AddressOf ToColumnDefinition).ToList()}
    End Function

    ''' <summary>
    ''' The column definition of that ID, Nothing for no ID.
    ''' </summary>
    Friend Shared Function GetColumnDefinition(id As Object) As ColumnDefinition
        ' A NULL ColumnDefinitionID arrives as Nothing and gives an unbound setting or key without
        ' querying. An ID that has no row also gives Nothing, through FirstOrDefault.
        If id Is Nothing Then Return Nothing
        Return Datastore.Query("SELECT * FROM ColumnDefinition WHERE ID = $0", id).Select(AddressOf ToColumnDefinition).FirstOrDefault()
    End Function

    Private Shared Function ToColumnDefinition(r As Dictionary(Of String, Object)) As ColumnDefinition
        ' Shared by both lookups so that a column definition is built the same way everywhere. Key
        ' goes through CBool, so a stored 1 gives True.
        Return New ColumnDefinition With {.ID = CInt(r("ID")), .ColumnName = Datastore.Text(r("ColumnName")), .Key = CBool(r("Key"))}
    End Function
End Class

Public Class ResourceDataDatastoreService
    ''' <summary>
    ''' The rows of the resource's table in table order, each from column name to its text
    ''' (numbers in invariant form, NULL as Nothing); no rows without a resource. No caller passes
    ''' True for the flag, and it has no branch.
    ''' </summary>
    Public Function GetResources(resource As Resource, flag As Boolean) As IEnumerable(Of Dictionary(Of String, String))
        If resource Is Nothing Then Return New List(Of Dictionary(Of String, String))
        ' The table name is wrapped in double quotes with embedded quotes doubled, so a name such
        ' as My"T becomes "My""T". Each value is turned into text through Datastore.Text.
        Return Datastore.Query($"SELECT * FROM ""{resource.TableName.Replace("""", """""")}""").Select(
            Function(r) r.ToDictionary(Function(c) c.Key, Function(c) Datastore.Text(c.Value))).ToList()
    End Function
End Class
