''' <summary>
''' Lets the user view and change four precision settings kept in My.Settings: area, diameter,
''' perimeter and weight. Load copies the stored values into the four text boxes. Saving writes them
''' back and closes the form, while the other button closes it without saving. Each box takes a
''' single digit: a valid key clears the box so the new digit replaces the old one, and pressing
''' space in any box saves all four.
''' </summary>
Public Class 计算重量设置窗体
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The text of each box is stored as it stands; the KeyPress handlers below are what keep a
        ' typed value to one digit.
        My.Settings.面积精度 = Me.TextBox1.Text
        My.Settings.直径精度 = Me.TextBox2.Text
        My.Settings.周长精度 = Me.TextBox3.Text
        My.Settings.重量精度 = Me.TextBox4.Text
        Me.Close()
    End Sub
    Private Sub 计算重量窗体_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.TextBox1.Text = My.Settings.面积精度
        Me.TextBox2.Text = My.Settings.直径精度
        Me.TextBox3.Text = My.Settings.周长精度
        Me.TextBox4.Text = My.Settings.重量精度
    End Sub
    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Only digits 1 to 3 are accepted. A key such as 0 or 4 is swallowed, while 2 first clears
        ' the box, so the box ends up holding just "2".
        If Char.IsDigit(e.KeyChar) Then
            If Val(e.KeyChar) > 0 And Val(e.KeyChar) <= 3 Then
                TextBox1.Clear()
                e.Handled = False
            Else
                e.Handled = True
            End If
        ElseIf e.KeyChar = " "c Then
            ' Pressing space acts as the save button, storing all four boxes and closing the form.
            Button1_Click(sender, e)
        Else
            ' Every other key is rejected, backspace included, so the value can only be changed by
            ' typing a new valid digit.
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox2.KeyPress
        If Char.IsDigit(e.KeyChar) Then
            If Val(e.KeyChar) > 0 And Val(e.KeyChar) <= 3 Then
                TextBox2.Clear()
                e.Handled = False
            Else
                e.Handled = True
            End If
        ElseIf e.KeyChar = " "c Then
            Button1_Click(sender, e)
        Else
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox3_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox3.KeyPress
        If Char.IsDigit(e.KeyChar) Then
            If Val(e.KeyChar) > 0 And Val(e.KeyChar) <= 3 Then
                TextBox3.Clear()
                e.Handled = False
            Else
                e.Handled = True
            End If
        ElseIf e.KeyChar = " "c Then
            Button1_Click(sender, e)
        Else
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox4_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox4.KeyPress
        If Char.IsDigit(e.KeyChar) Then
            ' The weight precision allows digits 1 to 5, unlike the 1 to 3 range of the other
            ' three boxes.
            If Val(e.KeyChar) > 0 And Val(e.KeyChar) <= 5 Then
                TextBox4.Clear()
                e.Handled = False
            Else
                e.Handled = True
            End If
        ElseIf e.KeyChar = " "c Then
            Button1_Click(sender, e)
        Else
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        ' Selecting the whole text after each change keeps the current digit highlighted, so the
        ' next keystroke visibly replaces it.
        TextBox1.SelectAll()
    End Sub
    Private Sub TextBox2_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged
        TextBox2.SelectAll()
    End Sub
    Private Sub TextBox3_TextChanged(sender As Object, e As EventArgs) Handles TextBox3.TextChanged
        TextBox3.SelectAll()
    End Sub
    Private Sub TextBox4_TextChanged(sender As Object, e As EventArgs) Handles TextBox4.TextChanged
        TextBox4.SelectAll()
    End Sub
End Class
