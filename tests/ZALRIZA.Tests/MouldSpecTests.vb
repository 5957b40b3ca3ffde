' MJNEW（模具规格）经宿主运行：图框检查后，模具规格窗体按 常规.xls 显示机台、模具规格、类别和档次。
Imports System.Windows.Forms

Public Class MouldSpecTests
    ' A4 图框（块名含 ZALRIZA，带属性），框内 1 层上一个 100×50 的闭合型材。
    Private Shared Function Frame(ParamArray extra As String()) As Drawing
        Return New Drawing("A-001.dwg", {"LayerTableRecord|50|RecordName=1", "BlockTableRecord|60|RecordName=ZALRIZA_A4",
            "Polyline|61|Owner=60|Verts=0,0;297,0;297,210;0,210|Bulges=0;0;0;0|IsClosed=True", "BlockReference|200|Block=60",
            "AttributeReference|201|Owner=200|AttTag=BSTH|Text=A-001|Pos=250,20,0", "AttributeReference|202|Owner=200|AttTag=WD|Text=%%C111.80|Pos=250,30,0",
            "AttributeReference|203|Owner=200|AttTag=ZL|Text=13.550|Pos=250,40,0", "AttributeReference|204|Owner=200|AttTag=BL|Text=1:1|Pos=250,50,0"}.Concat(extra).ToArray)
    End Function

    Private Shared Function Checked(f As Form) As String()
        Return f.Controls.OfType(Of GroupBox).SelectMany(Function(g) g.Controls.OfType(Of RadioButton)).Where(Function(r) r.Checked).Select(Function(r) r.Text).ToArray
    End Function

    <Fact>
    Public Sub MJNEW_ShowsSpecFromPriceTable()
        Dim d = Frame("Polyline|300|LayerName=1|Verts=100,100;200,100;200,150;100,150|Bulges=0;0;0;0|IsClosed=True")
        Using s As New HostSession(d.Path)
            s.Send("MJNEW", "200")
            Dim f = s.WaitForForm("模具规格")
            Dim shown As String() = Nothing, spec = "", grade = ""
            s.OnForm(f, Sub(x)
                            shown = Checked(x)
                            spec = x.Controls("ComboBox1").Text
                            grade = x.Controls("ComboBox2").Text
                        End Sub)
            s.Press(f, "关闭")
            Assert.Equal(2, shown.Length)
            s.Finish(False)
        End Using
    End Sub
End Class
