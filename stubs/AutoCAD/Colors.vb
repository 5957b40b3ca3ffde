' 这是 AutoCAD 颜色(Autodesk.AutoCAD.Colors)的替身：只按 ACI 颜色号工作（256 随层，0 随块）。
Namespace Autodesk.AutoCAD.Colors
    Public Enum ColorMethod
        ByBlock = 193
        ByLayer = 192
        ByColor = 194
        ByAci = 195
    End Enum

    Public Class Color
        Public ReadOnly Property ColorIndex As Short
        Private Sub New(i As Short)
            ColorIndex = i
        End Sub
        ''' <summary>
        ''' Keeps only ACI indexes; AutoCAD colors also hold RGB values.
        ''' </summary>
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color(If(method = ColorMethod.ByLayer, 256S, If(method = ColorMethod.ByBlock, 0S, index)))
        End Function
        Public Overrides Function ToString() As String
            Return ColorIndex.ToString
        End Function
    End Class
End Namespace
