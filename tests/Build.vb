Imports System.Windows.Media
Imports Microsoft.Data.Sqlite
Imports Models
Imports Usecases
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the in-memory settings and the temporary databases the tests run on.
''' </summary>
Friend Module Build
    ''' <summary>Where the tests were built (the runner may run a shadow copy).</summary>
    Friend ReadOnly BuiltFolder As String = IO.Path.GetDirectoryName(New Uri(GetType(Build).Assembly.CodeBase).LocalPath)
    Friend ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(BuiltFolder, "..", "..", "..", ".."))

    Function Col(name As String, Optional key As Boolean = False) As ColumnDefinition
        Return New ColumnDefinition With {.ColumnName = name, .Key = key}
    End Function

    ''' <summary>settings: name, value pairs; a ColumnDefinition value binds the setting to it.</summary>
    Function Content(type As ViewContents.ViewContentsTypes, ParamArray settings() As Object) As ViewContents
        Dim c As New ViewContents With {.ID = 7, .ViewContentsType = type, .Left = 10, .Top = 20, .Width = 200, .Height = 100}
        For i = 0 To settings.Length - 1 Step 2
            Dim bound = TryCast(settings(i + 1), ColumnDefinition)
            c.BindSettings.Add(New BindSetting With {.Name = CStr(settings(i)), .BindColmun = bound, .DefaultValue = If(bound Is Nothing, settings(i + 1), Nothing)})
        Next
        Return c
    End Function

    Function Part(ParamArray contents() As ViewContents) As ViewParts
        Return New ViewParts With {.ID = 3, .Left = 100, .Top = 50, .Width = 400, .Height = 300, .OriginalWidth = 400, .OriginalHeight = 300,
            .XRatio = 1, .YRatio = 1, .ViewContents = contents.ToList()}
    End Function

    Function Row(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            r(pairs(i)) = pairs(i + 1)
        Next
        Return r
    End Function

    ''' <summary>A content drawn as its part hands it the rows: the first row, then all of them.</summary>
    Function Draw(content As ViewContents, ParamArray rows() As Dictionary(Of String, String)) As String
        Dim model = AutoContentsViewModelFactory.Create(content, Part(content))
        model.SetBindData(rows.FirstOrDefault())
        model.SetBindDatas(rows)
        Return model.GetCreateJS(1000, 800)
    End Function

    Function Argb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
        Return Color.FromArgb(a, r, g, b)
    End Function

    ''' <summary>
    ''' A new settings database with the project's schema, then the given SQL; the datastore reads it from now on.
    ''' </summary>
    Function Database(ParamArray sql() As String) As String
        Dim path = IO.Path.Combine(NewFolder(), "settings.sdf")
        MigrateService.SetInitializer()
        WebOutputService.GetSetting(path)
        Execute(path, String.Join(vbLf, sql))
        Return path
    End Function

    Sub Execute(path As String, sql As String, ParamArray parameters() As SqliteParameter)
        Using connection As New SqliteConnection("Data Source=" & path), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = sql
            For Each parameter In parameters
                command.Parameters.Add(parameter)
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Function NewFolder() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "obrilor-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path
    End Function
End Module
