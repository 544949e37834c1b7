' Produces the JavaScript that plays one audio item through audioPlayer, from the file name, play
' mode and setting value in the ViewContents audio settings. The rows stored by SetBindDatas go to
' ShouldPlaySound, which decides whether GetCreateJS returns the script or an empty string, so the
' rows should be set first.
Imports System.IO
Imports System.Text
Imports Models
Public Class AudioAutoContentsViewModel
    Inherits AutoContentsViewModelBase
    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub


    ''' <summary>
    ''' 音声の設定を取得します。
    ''' </summary>
    ''' <returns>音声の設定を表すAudioSourceオブジェクト</returns>
    Public ReadOnly Property AudioValue() As AudioSource
        Get
            Return ViewContents.GetAudio()
        End Get
    End Property

    Private _Data As IEnumerable(Of Dictionary(Of String, String))

    Public ReadOnly Property ShouldPlay() As Boolean
        Get
            Return ViewContents.ShouldPlaySound(_Data)
        End Get
    End Property

    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        _Data = datas
    End Sub

    ''' <inheritdoc/>
    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' Only the file name is kept, so a source at C:\sounds\bell.mp3 is referenced as
        ' ./views/audio/bell.mp3.
        Dim audioFileName = $"./views/audio/{Path.GetFileName(AudioValue.Path)}"
        Dim audioPlayMode As String = AudioValue.PlayMode.ToString()
        ' Lower-cases only the first character of the enum name, turning a name such as
        ' RepeatCount into repeatCount for the JavaScript option key.
        audioPlayMode = audioPlayMode _
                            .FirstOrDefault _
                            .ToString _
                            .ToLower &
                            audioPlayMode.Substring(1)
        Dim audioSettingValue As Integer = AudioValue.SettingValue

        Dim created As New StringBuilder
        created.AppendLine("")
        created.AppendLine("(function() {")
        created.AppendLine("// 音声: {0}を再生", audioFileName)
        created.AppendLine(" audioPlayer.play(new IB_SKIN.Audio('{0}', {{'{1}': {2} }}));", audioFileName, audioPlayMode, audioSettingValue)
        created.AppendLine("})(audioPlayer);")
        ' The script is already built but is discarded here when playback is not wanted.
        If Not ShouldPlay Then
            Return String.Empty
        End If
        Return created.ToString()
    End Function
End Class
