''' <summary>
''' 生成クラスファクトリー
''' </summary>
''' <remarks></remarks>
Public Class AutoPartsModelFactory

#Region " 処理 "

    ''' <summary>
    ''' 生成処理
    ''' </summary>
    ''' <param name="viewParts">表示パーツ</param>
    ''' <returns>生成クラス</returns>
    ''' <remarks></remarks>
    Public Shared Function Create(ByVal service As Usecases.ResourceDataDatastoreService, ByVal viewParts As Models.ViewParts) As AutoPartsViewModel
        ' Dissolution parts use the base view model and list parts use the grid model. Every other
        ' part type falls back to the single-content model, so this factory never throws for an
        ' unknown type.
        Select Case viewParts.ViewPartsType
            Case Models.ViewParts.ViewPartsTypes.DissolutionParts
                Return New AutoPartsViewModel(service, viewParts)
            Case Models.ViewParts.ViewPartsTypes.List
                Return New AutoPartsListViewModel(service, viewParts)
            Case Else
                Return New OneContentsAutoPartsViewModel(service, viewParts)
        End Select
    End Function

#End Region

End Class
