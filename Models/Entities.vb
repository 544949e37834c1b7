Imports System.Windows.Media

''' <summary>
''' Base of every stored setting object. ID is the row ID that the datastore services read from each
''' table's ID column.
''' </summary>
Public MustInherit Class EntityBase
    Public Property ID As Integer

    ''' <summary>
    ''' A member-wise copy whose ID is reset; callers copy the ID back where they need it.
    ''' </summary>
    Public Function Clone() As Object
        ' MemberwiseClone is shallow, so the copy's list and object properties refer to the same
        ' instances as the original's. Adding to copy.ViewParts, for example, also changes the
        ' original's list.
        Dim copy = DirectCast(MemberwiseClone(), EntityBase)
        copy.ID = 0
        Return copy
    End Function
End Class

Public Class AutoOutput
    Inherits EntityBase
    Public Property OutputPath As String
    Public Property AutoView As AutoView
End Class

Public Class AutoView
    Inherits EntityBase
    Public Property Title As String
    Public Property AutoViewConfigs As New List(Of AutoViewConfig)
End Class

Public Class AutoViewConfig
    Inherits EntityBase
    Public Property View As View
    ''' <summary>Seconds between two writes of the view.</summary>
    Public Property RefreshCycle As Integer
    ''' <summary>
    ''' Filled from the Parameter rows whose AutoViewConfigID is this config's ID, in ID order.
    ''' </summary>
    Public Property Parameters As New List(Of Parameter)
    Public Property IsCycleDisplay As Boolean
    Public Property DisplayOrder As Integer
End Class

Public Class View
    Inherits EntityBase
    Public Property Title As String
    Public Property TitleFileName As String
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property ViewParts As New List(Of ViewParts)
End Class

Public Class ViewParts
    Inherits EntityBase

    ''' <summary>
    ''' Stored by name and parsed case-insensitively by Datastore.ToEnum. Stored text that matches
    ''' no name throws while the part loads.
    ''' </summary>
    Public Enum ViewPartsTypes
        OneContents
        DissolutionParts
        List
    End Enum

    Public Enum ChartType
        Line = 0
        HorizontalBar
    End Enum

    Public Property Left As Double
    Public Property Top As Double
    Public Property Width As Double
    Public Property Height As Double
    Public Property OriginalWidth As Double
    Public Property OriginalHeight As Double
    Public Property XRatio As Double
    Public Property YRatio As Double
    Public Property Angle As Double
    Public Property ZIndex As Integer
    Public Property ViewPartsType As ViewPartsTypes
    ''' <summary>
    ''' Nothing when the part's ResourceID is NULL. ResourceDataDatastoreService then returns no
    ''' rows for it.
    ''' </summary>
    Public Property Resource As Resource
    ''' <summary>
    ''' One entry for each UniqueKey row of the part, in ID order.
    ''' </summary>
    Public Property UniqueKey As New List(Of UniqueKey)
    Public Property ViewContents As New List(Of ViewContents)
End Class

Public Class UniqueKey
    Inherits EntityBase
    Public Property ColumnDefinition As ColumnDefinition
    Public Property Value As String
    Public Property IsParameter As Boolean

    ''' <summary>
    ''' The key's Value names a parameter; the row value matches when a parameter of that name holds it.
    ''' </summary>
    Public Function IsMatchParameter(value As String, parameters As List(Of Parameter)) As Boolean
        ' This key's Value is compared with each parameter's Name, and the argument with that
        ' parameter's Value. With Value "Line" and a parameter {Name "Line", Value "A"}, the call
        ' with "A" gives True and the call with "B" gives False. Nothing or an empty list gives
        ' False.
        Return parameters IsNot Nothing AndAlso parameters.Any(Function(p) p.Name = Me.Value AndAlso p.Value = value)
    End Function
End Class

Public Class Parameter
    Public Property Name As String
    Public Property Value As String
End Class

Public Class Resource
    Inherits EntityBase
    Public Property Name As String
    Public Property TableName As String
    Public Property ColumnDefinitions As New List(Of ColumnDefinition)
End Class

Public Class ColumnDefinition
    Inherits EntityBase
    Public Property ColumnName As String
    ''' <summary>
    ''' Read from the Key column through CBool, so a stored 1 gives True.
    ''' </summary>
    Public Property Key As Boolean
End Class

Public Enum HorizontalAlignment
    Left
    Center
    Right
End Enum

Public Class ViewContentsColumnProperty
    Inherits EntityBase
    Public Property ColumnDefinition As ColumnDefinition
    Public Property IsVisible As Boolean
    Public Property HeaderName As String
    Public Property HorizontalAlignment As HorizontalAlignment
    Public Property DisplayFormat As DisplayFormat
    ''' <summary>
    ''' Colors.Transparent when the stored column is NULL; otherwise the stored text is parsed by
    ''' ColorConverter.
    ''' </summary>
    Public Property BackgroundColor As Color
End Class

Public Enum LinkOpenBehavior
    SameWindow
    NewWindow
End Enum

Public Enum AudioPlayMode
    RepeatCount
    [Loop]
End Enum

Public Class AudioSource
    Public Property Path As String
    Public Property PlayMode As AudioPlayMode
    Public Property SettingValue As Integer
End Class
