' Turns a collection of AutoView objects into an indented, camel-cased JSON array. Each AutoView
' is mapped to a private data model that holds its configs, sorted by DisplayOrder. Each config is
' flattened to its view's ID and TitleFileName, its refresh interval in milliseconds, its
' parameters and its cycle-display flag.
Imports Models
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Public Class AutoOutputsJsonConverter

    Public Shared Function Convert(autoViews As IEnumerable(Of AutoView)) As String
        Return JsonConvert.SerializeObject(autoViews.Select(Function(autoView) AutoViewJsonDataModel.Create(autoView)).ToList(), GetJsonSerializerSetting)
    End Function

    Private Shared Function GetJsonSerializerSetting() As JsonSerializerSettings
        ' Camel casing turns property names such as ViewId and IsCycleDisplay into viewId and
        ' isCycleDisplay in the output.
        Return New JsonSerializerSettings With _
        {
            .ContractResolver = New CamelCasePropertyNamesContractResolver,
            .Formatting = Formatting.Indented
        }
    End Function

    Private Class AutoViewJsonDataModel

        Public Property Id As Integer
        Public Property Name As String
        Public Property Views As New List(Of AutoViewConfigJsonDataModel)

        Public Shared Function Create(autoView As AutoView) As AutoViewJsonDataModel
            ' Configs are sorted by DisplayOrder before conversion, so the views array follows
            ' display order rather than the order of AutoViewConfigs.
            Return New AutoViewJsonDataModel With
            {
                .Id = autoView.ID,
                .Name = autoView.Title,
                .Views = (From config In autoView.AutoViewConfigs Order By config.DisplayOrder
                    Select AutoViewConfigJsonDataModel.Create(config)).ToList()
            }
        End Function

    End Class
    
    Private Class AutoViewConfigJsonDataModel
        Public Property Id As Integer
        Public Property ViewId As Integer
        Public Property Name As String
        Public Property Interval As Integer
        Public Property Parameters As List(Of Parameter)
        Public Property IsCycleDisplay As Boolean = True

        Public Shared Function Create(config As AutoViewConfig) As AutoViewConfigJsonDataModel
            ' Interval converts RefreshCycle seconds to milliseconds, so a RefreshCycle of 5 gives
            ' 5000.
            Return New AutoViewConfigJsonDataModel With
            {
                .Id = config.ID,
                .ViewId = config.View.ID,
                .Name = config.View.TitleFileName,
                .Interval = TimeSpan.FromSeconds(config.RefreshCycle).TotalMilliseconds,
                .Parameters = config.Parameters,
                .IsCycleDisplay = config.IsCycleDisplay
            }
        End Function
    End Class

End Class
