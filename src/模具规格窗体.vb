''' <summary>
''' Modeless view of MJNEW's die specification: press, category, die spec and grade, as the caller
''' fills them in before showing it. It opens empty when 智能开模 is off, and writes nothing back.
''' </summary>
Public Class 模具规格窗体
    ''' <summary>
    ''' The frame the specification was read from; Nothing when the form opens empty.
    ''' </summary>
    Public BrEnt As Autodesk.AutoCAD.DatabaseServices.BlockReference

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The form is modeless, so a button's DialogResult would not close it.
        Me.Close()
    End Sub
End Class
