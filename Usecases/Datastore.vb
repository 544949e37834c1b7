Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' The settings database shared by the datastore services: the path that GetSetting was given.
''' </summary>
Friend Class Datastore
    ''' <summary>
    ''' Shared by every service. Each Query opens a new connection to the path that the last UsePath
    ''' set, so setting a path changes where all later reads go.
    ''' </summary>
    Friend Shared Property DatabasePath As String
    Friend Shared Property Initializer As Action(Of SqliteConnection)
    Private Shared ReadOnly InitializedFiles As New HashSet(Of String)

    Friend Shared Sub UsePath(databasePath As String)
        ' Nothing or "" selects the default path from ApplicationPathService.
        Datastore.DatabasePath = If(String.IsNullOrEmpty(databasePath), ApplicationPathService.GetDatabasePath, databasePath)
    End Sub

    Friend Shared Function Open() As SqliteConnection
        ' The path goes through SqliteConnectionStringBuilder, so characters such as ';' in it
        ' become part of the data source instead of being read as further options.
        Dim connection As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = DatabasePath}.ToString())
        connection.Open()
        SyncLock InitializedFiles
            ' Keying on the full path means relative and absolute spellings of one file count
            ' once. A file is recorded only while an Initializer is registered, so connections
            ' opened before registration leave it unmarked.
            If Initializer IsNot Nothing AndAlso InitializedFiles.Add(IO.Path.GetFullPath(DatabasePath)) Then
                Initializer.Invoke(connection)
            End If
        End SyncLock
        Return connection
    End Function

    ''' <summary>
    ''' The rows of a query, values as they are stored (DBNull as Nothing); values go in as $0, $1, ...
    ''' </summary>
    Friend Shared Function Query(sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using connection = Open(), command = connection.CreateCommand()
            command.CommandText = sql
            For i = 0 To values.Length - 1
                ' Parameters are named $0, $1 and so on by position, and a Nothing argument is
                ' sent as SQL NULL.
                command.Parameters.AddWithValue("$" & i, If(values(i), DBNull.Value))
            Next
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)
                    For i = 0 To reader.FieldCount - 1
                        ' Values keep the provider's types, such as Int64 for integers, Double for
                        ' reals, String and byte arrays, which is why callers convert with CInt,
                        ' CDbl and CBool. When a result repeats a column name, the last one is
                        ' kept.
                        row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    Friend Shared Function Text(value As Object) As String
        ' The invariant culture keeps numbers machine-independent: 1.5 becomes "1.5" on every
        ' system.
        Return If(value Is Nothing, Nothing, Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function

    Friend Shared Function ToEnum(Of T)(value As Object) As T
        ' Names are parsed case-insensitively, and numeric text is accepted too. A NULL column
        ' arrives as Nothing and makes Enum.Parse throw, which is why some callers pass a fallback
        ' name.
        Return DirectCast([Enum].Parse(GetType(T), CStr(value), True), Object)
    End Function
End Class

Public Class MigrateService
    ''' <summary>
    ''' Registers the schema creation, which then runs once for each database file that the
    ''' datastore opens.
    ''' </summary>
    Public Shared Sub SetInitializer()
        ' Must run before the first Open of a database file for the schema script to be applied to
        ' that file.
        Datastore.Initializer = Sub(connection)
                                    Using stream = GetType(MigrateService).Assembly.GetManifestResourceStream("Usecases.Schema.sql"),
                                          reader As New IO.StreamReader(stream),
                                          command = connection.CreateCommand()
                                        ' The whole embedded script is sent as a single command,
                                        ' and the provider executes each statement it contains.
                                        command.CommandText = reader.ReadToEnd()
                                        command.ExecuteNonQuery()
                                    End Using
                                End Sub
    End Sub
End Class

Public Class ApplicationPathService
    Public Shared Function GetDatabasePath() As String
        ' The default database lies under the machine-wide common application data folder, not
        ' under a per-user folder.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "OBRILOR", "OBRILOR.sdf")
    End Function
End Class
