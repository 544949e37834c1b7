Imports System.Globalization
Imports System.Windows.Media

''' <summary>
''' One setting of a content: a default value, optionally bound to a column of the part's rows.
''' </summary>
Public Class BindSetting
    Public Property Name As String
    ''' <summary>Nothing converts to False where the chart code sorts.</summary>
    Public Property DefaultValue As Object
    ''' <summary>The bound column, Nothing when unbound.</summary>
    Public Property BindColmun As ColumnDefinition

    ''' <summary>
    ''' The bound column's value in the row when bound and present, else DefaultValue, converted to
    ''' T. Nothing or empty text gives T's default ("" for String).
    ''' </summary>
    Public Function GetMatchData(Of T)(row As Dictionary(Of String, String)) As T
        Return DirectCast(ConvertTo(GetRawValue(row), GetType(T)), T)
    End Function

    Private Function GetRawValue(row As Dictionary(Of String, String)) As Object
        Dim value As String = Nothing
        If BindColmun IsNot Nothing AndAlso row IsNot Nothing AndAlso row.TryGetValue(BindColmun.ColumnName, value) Then
            Return value
        End If
        Return DefaultValue
    End Function

    Private Shared Function IsEmpty(value As Object) As Boolean
        Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = String.Empty)
    End Function

    Private Shared Function ConvertTo(value As Object, type As Type) As Object
        If type Is GetType(String) Then Return If(value?.ToString(), String.Empty)
        Dim underlying = Nullable.GetUnderlyingType(type)
        If IsEmpty(value) Then Return If(underlying Is Nothing AndAlso type.IsValueType, Activator.CreateInstance(type), Nothing)
        If underlying IsNot Nothing Then type = underlying
        If type.IsInstanceOfType(value) Then Return value
        Dim text = value.ToString()
        If type.IsEnum Then Return [Enum].Parse(type, text, True)
        If type Is GetType(Color) Then Return ColorConverter.ConvertFromString(text)
        If type Is GetType(Boolean) Then Return CBool(text)
        Return Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
    End Function
End Class
