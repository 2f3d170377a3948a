Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Rhino.DocObjects

Namespace SelteRenCommons_RH7.SelteRen
    ''' <summary>
    ''' The weight data at the end of a layer's own name, in square brackets: [mass], [mass;margin]
    ''' or [mass;margin;material], for example "Bottom plate [12.4;5;GRP]" (mass in kg per unit of
    ''' the geometry, margin in percent, "." decimals).
    ''' </summary>
    Public Class LayerInfos
        Public Property Mass As Double
        Public Property Margin As Double
        Public Property Material As String = ""
        ''' <summary>The layer's full path as it stands.</summary>
        Public Property FullNameWithStiffenner As String

        ''' <summary>The layer's data, or Nothing when its name carries none.</summary>
        Public Shared Function FromLayer(layer As Layer) As LayerInfos
            Dim m = Regex.Match(If(layer.Name, ""), "\[([^\[\]]*)\]\s*$")
            If Not m.Success Then Return Nothing
            Dim parts = m.Groups(1).Value.Split(";"c)
            Dim info As New LayerInfos With {.FullNameWithStiffenner = layer.FullPath}
            If Not Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, info.Mass) Then Return Nothing
            If parts.Length > 1 AndAlso Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, info.Margin) Then Return Nothing
            If parts.Length > 2 Then info.Material = parts(2).Trim()
            Return info
        End Function
    End Class
End Namespace
