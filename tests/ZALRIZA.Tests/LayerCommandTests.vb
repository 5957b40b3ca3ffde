' 图层命令、D 系列命令和 NETTEST（图层操作、测试 类）经宿主运行。
Public Class LayerCommandTests
    Private Shared Function TwoLinesAndCircle() As Drawing
        Return New Drawing("a.dwg", "Line|100|P1=0,0,0|P2=10,0,0|ColorIdx=1|LtScale=2", "Line|101|P1=0,5,0|P2=10,5,0", "Circle|102|C=20,20,0|R=5")
    End Function

    <Fact>
    Public Sub MoveToLayer1_CreatesLayerAndSetsByLayer()
        Dim d = TwoLinesAndCircle()
        ' "_1" takes the handles 100, 101 and 102 as its selection.
        Dim text = d.Run("_1", "100 101 102")
        Assert.Contains("*操作已完成*", text)
        Dim layer = d.Layer("1")
        Assert.Equal("4", layer("ColorIdx"))
        ' Layer 1 must get color 4 and lineweight 0.40.
        Assert.Equal("LineWeight040", layer("Weight"))
        For Each h In {"100", "101", "102"}
            Dim r = d.Record(h)
            Assert.Equal("1", r("LayerName"))
            Assert.False(r.ContainsKey("ColorIdx"))   ' 256 = ByLayer，默认值不写出
            Assert.False(r.ContainsKey("LtScale"))
        Next
    End Sub

    <Fact>
    Public Sub MoveToLayer_EmptySelectionChangesNothing()
        Dim d = TwoLinesAndCircle()
        d.Run("_1", "")
        Assert.Null(d.Layer("1"))
        Assert.Equal("1", d.Record("100")("ColorIdx"))
    End Sub

    <Fact>
    Public Sub OnOffLayer5_LoadsCenterAndToggles()
        Dim d = TwoLinesAndCircle()
        d.Run("_55")
        Dim layer = d.Layer("5")
        Assert.Equal("6", layer("ColorIdx"))
        Assert.Equal("True", layer("Off"))
        Dim center = d.OfType("LinetypeTableRecord").First(Function(r) r.ContainsKey("RecordName") AndAlso r("RecordName") = "CENTER")
        ' The layer points to the CENTER linetype record by its handle.
        Assert.Equal(center("Handle"), layer("Ltype"))
        d.Run("_55")
        ' Running "_55" again turns the layer back on. A layer that is on has no Off field.
        Assert.False(d.Layer("5").ContainsKey("Off"))
    End Sub

    <Fact>
    Public Sub SetCurrentLayer3()
        Dim d = TwoLinesAndCircle()
        d.Run("_333")
        Assert.Equal("2", d.Layer("3")("ColorIdx"))
        ' The current layer is stored in the header line, which is the file's second line.
        Assert.Contains("CLAYER=3", File.ReadAllLines(d.Path)(1))
    End Sub

    <Fact>
    Public Sub DimensionCommandsReachHost()
        ' Each of the five commands must send one of these names to the host, and the host prints
        ' an unknown-command line for each.
        Dim text = TwoLinesAndCircle().Run("D", "DF", "DR", "DD", "DE")
        For Each c In {"dimlinear", "dimaligned", "dimradius", "dimdiameter", "dimangular"}
            Assert.Contains("命令: " & c & vbLf & "未知命令""" & c.ToUpper & """", text)
        Next
    End Sub

    <Fact>
    Public Sub NetTest_OpensPickedEntity()
        Dim d As New Drawing("a.dwg", "Polyline|100|Verts=0,0;10,0;10,10|Bulges=0;0;0")
        Dim text = d.Run("NETTEST", "100")
        Assert.DoesNotContain("出错", text)
        ' The command line echoes the picked handle after the prompt.
        Assert.Contains("请选一个多线段: 100", text)
    End Sub
End Class
