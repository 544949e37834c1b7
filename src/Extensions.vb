' Extension helpers that write WPF colors and booleans as JavaScript or CSS literals. They also
' add a format-and-newline overload for StringBuilder and a replace for String that accepts
' Nothing. ToDataTable and ToDictionaries convert between lists of string dictionaries and
' DataTables. ToDataTable builds typed columns and can merge rows that share a key, while
' ToDictionaries reads every cell back as text.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Newtonsoft.Json

Module Extensions

    <Extension()> _
    Public Function GetJSCode(color As System.Windows.Media.Color) As String
        ' Alpha is dropped, so R=255, G=128, B=0 gives #FF8000; GetOpacity supplies alpha
        ' separately.
        Return String.Format("#{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B)
    End Function
    <Extension()>
    Public Function ToJSString(val As Boolean) As String
        ' Boolean.ToString yields True or False, so lowercasing gives the JavaScript literals true
        ' and false.
        Return val.ToString.ToLower
    End Function

    <Extension()> _
    Public Function GetOpacity(color As System.Windows.Media.Color) As String
        ' Scales alpha to 0–1, so 128 gives about 0.502, formatted with the current culture.
        Return (color.A / 255).ToString
    End Function

    <Extension()>
    Public Function GetJSRGBA(colors As IEnumerable(Of System.Windows.Media.Color)) As String
        ' Produces a JSON array of strings, for example ["rgba(255,0,0,1.0)"].
        Return JsonConvert.SerializeObject(colors.Select(Function(x) GetJSRGBA(x)))
    End Function
    <Extension()>
    Public Function GetJSRGBA(color As System.Windows.Media.Color) As String
        ' Alpha is rounded to one decimal, so 128 gives 0.5 and 255 gives 1.0.
        Return String.Format("rgba({0},{1},{2},{3})", color.R, color.G, color.B, Math.Round(color.A / 255, 1).ToString("0.0"))
    End Function

    <Extension()> _
    Public Function AppendLine(builder As StringBuilder, format As String, ByVal ParamArray args() As Object) As StringBuilder
        Return builder.AppendFormat(format, args).AppendLine
    End Function

    <Extension()> _
    Public Function Replace(str As String, oldVal As String, newVal As Object) As String
        ' Passing Nothing as the replacement removes every occurrence of oldVal.
        If IsNothing(newVal) Then newVal = String.Empty
        Return str.Replace(oldVal, newVal.ToString)
    End Function

    ''' <summary>
    ''' The column set is taken only from the first item's keys.
    ''' </summary>
    <Extension()> _
    Public Function ToDataTable(source As IEnumerable(Of Dictionary(Of String, String)), Optional numericColumns As IEnumerable(Of String) = Nothing, Optional forceNumericColumns As IEnumerable(Of String) = Nothing, Optional uniqueColumn As String = "") As DataTable
        Dim table As New DataTable()

        ' A Nothing or empty source yields a table with no columns.
        If IsNothing(source) OrElse source.Any = False Then
            Return table
        Else
            If IsNothing(numericColumns) Then
                numericColumns = New String() {}
            End If
            If IsNothing(forceNumericColumns) Then
                forceNumericColumns = New String() {}
            End If

            Dim firstItem = source.First()
            For Each colName In firstItem.Keys
                ' A column becomes Double if it is forced, or if it is listed as numeric and every
                ' item's value passes IsNumeric; otherwise it stays String, so values "1" and "x"
                ' leave a numeric column as String.
                If forceNumericColumns.Contains(colName) OrElse (numericColumns.Contains(colName) AndAlso source.All(Function(c) IsNumeric(c(colName)))) Then
                    table.Columns.Add(colName, GetType(Double))
                Else
                    table.Columns.Add(colName)
                End If
            Next

            ' Maps each uniqueColumn value to its row, so items that share that value merge into
            ' one row.
            Dim uniqueRows As New Dictionary(Of String, DataRow)
            For Each item In source
                Dim row As DataRow = Nothing
                If String.IsNullOrWhiteSpace(uniqueColumn) Then
                    row = table.NewRow()
                    table.Rows.Add(row)
                ElseIf uniqueRows.TryGetValue(item(uniqueColumn), row) = False Then
                    row = table.NewRow()
                    table.Rows.Add(row)
                    uniqueRows.Add(item(uniqueColumn), row)
                End If

                For Each kv In item
                    ' Double cells accumulate, so merging "2" and "3" under one key gives 5;
                    ' non-numeric text adds nothing, and an empty cell starts at 0.
                    If table.Columns(kv.Key).DataType.Equals(GetType(Double)) Then
                        If IsNumeric(kv.Value) = False Then
                            row(kv.Key) = row.Field(Of Double?)(kv.Key).GetValueOrDefault
                        Else
                            row(kv.Key) = row.Field(Of Double?)(kv.Key).GetValueOrDefault + Double.Parse(kv.Value)
                        End If
                    Else
                        ' Text cells are overwritten, so the last merged item's value wins.
                        row(kv.Key) = kv.Value
                    End If
                Next
            Next

            Return table
        End If
    End Function

    ''' <summary>
    ''' The table's rows as records again, in table order; a null cell gives Nothing.
    ''' </summary>
    <Extension()>
    Public Function ToDictionaries(table As DataTable) As List(Of Dictionary(Of String, String))
        Return table.AsEnumerable().Select(Function(r) table.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) r.Field(Of Object)(c)?.ToString())).ToList()
    End Function

End Module
