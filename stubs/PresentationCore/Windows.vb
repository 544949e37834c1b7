' Stand-in for the WPF font types of System.Windows (PresentationCore), which Mono does not have:
' only the members the project calls.
Namespace System.Windows

    Public Structure FontStyle
        Private ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Overrides Function ToString() As String
            Return If(Name, "Normal")
        End Function
    End Structure

    Public Structure FontWeight
        Private ReadOnly Weight As Integer
        Private ReadOnly Name As String

        Friend Sub New(weight As Integer, name As String)
            Me.Weight = weight
            Me.Name = name
        End Sub

        Public Function ToOpenTypeWeight() As Integer
            Return If(Weight = 0, 400, Weight)
        End Function

        Public Overrides Function ToString() As String
            Return If(Name, "Normal")
        End Function
    End Structure

    Public NotInheritable Class FontWeights
        Public Shared ReadOnly Property Thin As New FontWeight(100, "Thin")
        Public Shared ReadOnly Property ExtraLight As New FontWeight(200, "ExtraLight")
        Public Shared ReadOnly Property Light As New FontWeight(300, "Light")
        Public Shared ReadOnly Property Normal As New FontWeight(400, "Normal")
        Public Shared ReadOnly Property Medium As New FontWeight(500, "Medium")
        Public Shared ReadOnly Property SemiBold As New FontWeight(600, "SemiBold")
        Public Shared ReadOnly Property Bold As New FontWeight(700, "Bold")
        Public Shared ReadOnly Property ExtraBold As New FontWeight(800, "ExtraBold")
        Public Shared ReadOnly Property Black As New FontWeight(900, "Black")
    End Class

    Public Class FontWeightConverter
        Public Function ConvertFromString(text As String) As Object
            ' Only the nine names declared in FontWeights are found here. WPF's FontWeights also
            ' has synonyms such as Regular, DemiBold, Heavy and ExtraBlack, which throw
            ' FormatException in this stub.
            Dim found = GetType(FontWeights).GetProperty(text.Trim(), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
            If found Is Nothing Then Throw New FormatException($"Not a font weight: {text}")
            Return found.GetValue(Nothing)
        End Function
    End Class

End Namespace
