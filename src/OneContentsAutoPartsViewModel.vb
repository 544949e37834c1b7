''' <summary>
''' Adds no behaviour of its own. It is built and refreshed exactly like AutoPartsViewModel.
''' </summary>
Public Class OneContentsAutoPartsViewModel
    Inherits AutoPartsViewModel

    Public Sub New(service As Usecases.ResourceDataDatastoreService, viewParts As Models.ViewParts)
        MyBase.New(service, viewParts)
    End Sub
End Class

''' <summary>
''' Value1 is null when the source text could not be parsed as a number.
''' </summary>
Public Class ChartItem

    ''' <summary>
    ''' 名称を取得或は設定します。
    ''' </summary>
    ''' <returns>名称</returns>
    Public Property Name() As String


    ''' <summary>
    ''' 値1を取得或は設定します。
    ''' </summary>
    ''' <returns>値1</returns>
    Public Property Value1() As Double?

    ''' <summary>
    ''' The bound row the item came from; chart colours are read from it.
    ''' </summary>
    Public Property Row() As Dictionary(Of String, String)

End Class
