' A Windows Forms dialog that fills wall-thickness text and tolerances into a title-block
' reference in the active AutoCAD drawing. The user types up to two thicknesses, picks one of
' three tolerance standards and confirms. The dialog then hides and keeps asking for a block until
' a valid one is written or the pick is cancelled. Each thickness is looked up in RETolerance
' against the block's "WD" value, raised by 0.05 for some alloy grades, formatted, and written
' back through UpdateBlock. The chosen standard is kept in My.Settings.壁厚公差标准, which Load reads
' and the radio buttons write.
Imports Autodesk.AutoCAD.DatabaseServices

Public Class 壁厚窗体

    ''' <summary>
    ''' Restores the last tolerance standard from settings. A stored value outside 0–2 leaves every
    ''' radio button unchecked, and MODE then stays 0 when the dialog is confirmed.
    ''' </summary>
    Private Sub 壁厚窗体_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case My.Settings.壁厚公差标准
            Case 0
                RadioButton1.Checked = True
            Case 1
                RadioButton2.Checked = True
            Case 2
                RadioButton3.Checked = True
        End Select
        Me.TopMost = True
    End Sub
    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Only digits, "." and Backspace reach the box. Space confirms the
        ' dialog, the same as clicking Button2.
        If Char.IsDigit(e.KeyChar) Or e.KeyChar = ChrW(Keys.Back) Or e.KeyChar = "." Then
            e.Handled = False
        ElseIf e.KeyChar = ChrW(Keys.Space) Then
            Button2_Click(sender, e)
        Else
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Uses the same key filter as TextBox1, so Space in either box confirms the dialog.
    ''' </summary>
    Private Sub TextBox2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox2.KeyPress
        If Char.IsDigit(e.KeyChar) Or e.KeyChar = ChrW(Keys.Back) Or e.KeyChar = "." Then
            e.Handled = False
        ElseIf e.KeyChar = ChrW(Keys.Space) Then
            Button2_Click(sender, e)
        Else
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Down arrow moves to the second thickness box. Together with Up in TextBox2, this lets the
    ''' user switch boxes from the keyboard.
    ''' </summary>
    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyValue = Keys.Down Then
            TextBox2.Focus()
        End If
    End Sub
    Private Sub TextBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyValue = Keys.Up Then
            TextBox1.Focus()
        End If
    End Sub

    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        TextBox1.SelectAll()
    End Sub
    ''' <summary>
    ''' Whenever the second box gains focus and the first box has text, it is overwritten with the
    ''' first box's value. The second thickness therefore defaults to the first, and the selection
    ''' lets typing replace it at once.
    ''' </summary>
    Private Sub TextBox2_GotFocus(sender As Object, e As EventArgs) Handles TextBox2.GotFocus
        If TextBox1.Text <> "" Then
            TextBox2.Text = TextBox1.Text
        End If
        If TextBox2.Text <> "" Then
            TextBox2.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' A left click selects the whole value so the next keystroke replaces it rather than inserting
    ''' into it.
    ''' </summary>
    Private Sub TextBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles TextBox1.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If TextBox1.Text <> "" Then
                TextBox1.SelectAll()
            End If
        End If
    End Sub
    Private Sub TextBox2_MouseDown(sender As Object, e As MouseEventArgs) Handles TextBox2.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If TextBox2.Text <> "" Then
                TextBox2.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the dialog without touching the drawing.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Confirms the dialog. Button clicks, Space in either text box and Space on a radio button all
    ''' reach this handler, which ignores sender and e. The form is hidden first so the user can
    ''' pick in the drawing. It is closed at the end whichever way the loop exits.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Hide()
        Dim WD As Double, WD2 As Double, MODE As Integer
        ' An empty or non-numeric box (".", "1..5") leaves the thickness at 0, which later produces
        ' the "**" placeholder. Otherwise the text is converted to a Double implicitly.
        If IsNumeric(TextBox1.Text) Then WD = TextBox1.Text
        If IsNumeric(TextBox2.Text) Then WD2 = TextBox2.Text
        ' If no radio button is checked, MODE keeps its default of 0.
        If RadioButton1.Checked = True Then
            MODE = 0
        ElseIf RadioButton2.Checked = True Then
            MODE = 1
        ElseIf RadioButton3.Checked = True Then
            MODE = 2
        End If

        ' The loop repeats only after a pick that is not a recognised title block. An empty pick
        ' sets "取消" and ends it, and a recognised block sets "输出" before its data is checked, so a
        ' missing or zero WD also ends the loop after the message.
        Dim COMMAND As String = ""
        Do Until COMMAND = "取消" OrElse COMMAND = "输出"
            Dim TKId As ObjectId
            TKId = SelectEnt(vbCr & "请选择中亚图框")

            If TKId <> ObjectId.Null Then
                If OutPutIDIsZY(TKId) Then
                    COMMAND = "输出"
                    ' The attribute dictionary must hold a numeric "WD" entry; its value is the
                    ' first argument of every tolerance lookup below.
                    Dim DIC As Dictionary(Of String, String) = ReadBlock(TKId)
                    If DIC.ContainsKey("WD") Then
                        ' The stored string is compared with 0 numerically through implicit
                        ' conversion, so a WD of zero counts the same as a missing one.
                        If DIC("WD") <> 0 Then

                            Dim WDD As Double = DIC("WD"), WD1GC As Double, WD2GC As Double, CZ As String = ""
                            ' Each box uses a different tolerance column: index 1 returns the
                            ' first column for the first thickness and index 2 the second column
                            ' for the second thickness. For example, with MODE 1, WD 150 and a
                            ' thickness of 4, the calls give 0.18 and 0.3.
                            WD1GC = RETolerance(WDD, WD, 1, MODE)
                            WD2GC = RETolerance(WDD, WD2, 2, MODE)

                            If DIC.ContainsKey("CZ") Then
                                CZ = DIC("CZ")
                            End If
                            ' When the material text contains any of these three grades, 0.05 is
                            ' added to each tolerance whose thickness is non-zero. Continuing the
                            ' example, 0.18 becomes 0.23.
                            If CZ.Contains("6061") Or CZ.Contains("6082") Or CZ.Contains("6005") Then
                                If WD <> 0 Then
                                    WD1GC += 0.05
                                End If
                                If WD2 <> 0 Then
                                    WD2GC += 0.05
                                End If
                            End If
                            Dim WDStr As String, WD2Str As String
                            Dim DI As New Dictionary(Of String, String)
                            ' The thickness is split at the decimal point of its string form.
                            ' Integer parts of up to two characters go through DoubleDisplay;
                            ' longer ones are kept as they are. The fractional digits are then
                            ' turned back into a value and added on. For example, 125.5 splits
                            ' into "125" and "5"; "125" is kept, 5 / 10^1 = 0.5, and "125" + 0.5
                            ' is a numeric addition giving 125.5.
                            If WD <> 0 Then
                                Dim WDArray As String() = Split(WD, ".")
                                If Len(WDArray(0)) <= 2 Then
                                    WDStr = DoubleDisplay(WDArray(0), 1)
                                Else
                                    WDStr = WDArray(0)
                                End If
                                If WDArray.Length > 1 Then
                                    Dim dig As Integer = Len(WDArray(1))
                                    ' Divides by 10 to the number of fractional digits, so "25"
                                    ' becomes 0.25, which keeps any leading zeros such as "05"
                                    ' becoming 0.05.
                                    WDArray(1) = WDArray(1) / 10 ^ dig
                                    ' String + Double here performs numeric addition, not
                                    ' concatenation, and the sum is stored back as text.
                                    WDStr = WDStr + CDbl(WDArray(1))
                                End If
                                DI.Add("ZHD", WDStr)
                                ' "%%P" is the AutoCAD text code for the plus-minus sign placed
                                ' between the thickness and its tolerance. The two other tolerance
                                ' entries are written as empty strings, which blanks them on the
                                ' block.
                                DI.Add("ZH", "%%P")
                                DI.Add("ZGC", WD1GC)
                                DI.Add("ZZGC", "")
                                DI.Add("ZFGC", "")
                            Else
                                ' A zero thickness, whether from an empty box or non-numeric text,
                                ' writes "**" for both the value and its tolerance.
                                DI.Add("ZHD", "**")
                                DI.Add("ZH", "%%P")
                                DI.Add("ZGC", "**")
                                DI.Add("ZZGC", "")
                                DI.Add("ZFGC", "")
                            End If
                            ' The second thickness is formatted in the same way as the first and
                            ' is written to the "K…" set of attributes instead of the "Z…" set.
                            If WD2 <> 0 Then
                                Dim WD2Array As String() = Split(WD2, ".")
                                If Len(WD2Array(0)) <= 2 Then
                                    WD2Str = DoubleDisplay(WD2Array(0), 1)
                                Else
                                    WD2Str = WD2Array(0)
                                End If
                                If WD2Array.Length > 1 Then
                                    Dim dig As Integer = Len(WD2Array(1))
                                    WD2Array(1) = WD2Array(1) / 10 ^ dig
                                    WD2Str = WD2Str + CDbl(WD2Array(1))
                                End If
                                DI.Add("KHD", WD2Str)
                                DI.Add("KH", "%%P")
                                DI.Add("KGC", WD2GC)
                                DI.Add("KZGC", "")
                                DI.Add("KFGC", "")
                            Else
                                DI.Add("KHD", "**")
                                DI.Add("KH", "%%P")
                                DI.Add("KGC", "**")
                                DI.Add("KZGC", "")
                                DI.Add("KFGC", "")
                            End If

                            ' The write happens from a form event, not inside a command, so the
                            ' active document is locked for the duration of the update.
                            Using Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument()
                                UpdateBlock(TKId, {DI})
                            End Using
                            CAD_MSG(vbCr & "壁厚填入成功！" & vbCr)
                        Else
                            MsgBox(Prompt:="未检测到外接圆数据!", Title:="提示")
                        End If
                    Else
                        MsgBox(Prompt:="未检测到外接圆数据!", Title:="提示")
                    End If
                Else
                    MsgBox(Prompt:="请选择正确的图框!", Title:="提示")
                End If
            Else
                COMMAND = "取消"
            End If
        Loop
        Me.Close()
    End Sub
    ''' <summary>
    ''' Returns a tolerance for thickness H. Mode picks the standard, WD picks one of three bands
    ''' (≤100, &gt;100 to ≤250, &gt;250), and H picks a row. Each range includes its upper bound, so
    ''' H = 2 falls in the "≤ 2" row. MouldLB 1 returns the first column (ZGC) and 2 the second
    ''' (ZZGC). Any other MouldLB, or a Mode outside 0–2, returns 0.
    ''' </summary>
    Protected Function RETolerance(WD As Double, H As Double, MouldLB As Double, Mode As Integer) As Double
        Dim ZGC As Double, ZZGC As Double

        If Mode = 0 Then 'YS:0内控指标
            ' Standard 0 has thickness rows only up to 12. Everything above 12 shares the last
            ' row, while standards 1 and 2 have rows up to 30.
            If WD <= 100 Then
                If H <= 1.2 Then
                    ZGC = 0.12
                    ZZGC = 0.12
                ElseIf H > 1.2 And H <= 1.5 Then
                    ZGC = 0.12
                    ZZGC = 0.15
                ElseIf H > 1.5 And H <= 2 Then
                    ZGC = 0.13
                    ZZGC = 0.18
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.13
                    ZZGC = 0.2
                ElseIf H > 3 And H <= 4 Then
                    ZGC = 0.15
                    ZZGC = 0.25
                ElseIf H > 4 And H <= 6 Then
                    ZGC = 0.2
                    ZZGC = 0.3
                ElseIf H > 6 And H <= 8 Then
                    ZGC = 0.2
                    ZZGC = 0.4
                ElseIf H > 8 And H <= 12 Then
                    ZGC = 0.2
                    ZZGC = 0.4
                ElseIf H > 12 Then
                    ZGC = 0.2
                    ZZGC = 0.45
                End If
            ElseIf WD > 100 And WD <= 250 Then
                If H <= 1.2 Then
                    ZGC = 0.13
                    ZZGC = 0.18
                ElseIf H > 1.2 And H <= 1.5 Then
                    ZGC = 0.15
                    ZZGC = 0.18
                ElseIf H > 1.5 And H <= 2 Then
                    ZGC = 0.15
                    ZZGC = 0.2
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.15
                    ZZGC = 0.23
                ElseIf H > 3 And H <= 4 Then
                    ZGC = 0.18
                    ZZGC = 0.25
                ElseIf H > 4 And H <= 6 Then
                    ZGC = 0.2
                    ZZGC = 0.28
                ElseIf H > 6 And H <= 8 Then
                    ZGC = 0.23
                    ZZGC = 0.5
                ElseIf H > 8 And H <= 12 Then
                    ZGC = 0.23
                    ZZGC = 0.5
                ElseIf H > 12 Then
                    ZGC = 0.25
                    ZZGC = 0.5
                End If
            ElseIf WD > 250 Then
                ' In this band the rows merge 1.5–3 and 3–6, unlike the finer rows used for the
                ' two smaller WD bands.
                If H <= 1.2 Then
                    ZGC = 0.2
                    ZZGC = 0.2
                ElseIf H > 1.2 And H <= 1.5 Then
                    ZGC = 0.2
                    ZZGC = 0.25
                ElseIf H > 1.5 And H <= 3 Then
                    ZGC = 0.2
                    ZZGC = 0.35
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.35
                    ZZGC = 0.4
                ElseIf H > 6 And H <= 8 Then
                    ZGC = 0.38
                    ZZGC = 0.6
                ElseIf H > 8 And H <= 12 Then
                    ZGC = 0.4
                    ZZGC = 0.6
                ElseIf H > 12 Then
                    ZGC = 0.4
                    ZZGC = 0.6
                End If
            End If
        ElseIf Mode = 1 Then 'YS:1高精指标
            ' Standards 1 and 2 start with a single row for every H up to 2 and use wider steps
            ' above 6.
            If WD <= 100 Then
                If H <= 2 Then
                    ZGC = 0.13
                    ZZGC = 0.2
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.13
                    ZZGC = 0.21
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.15
                    ZZGC = 0.26
                ElseIf H > 6 And H <= 10 Then
                    ZGC = 0.17
                    ZZGC = 0.51
                ElseIf H > 10 And H <= 15 Then
                    ZGC = 0.17
                    ZZGC = 0.51
                ElseIf H > 15 And H <= 20 Then
                    ZGC = 0.2
                    ZZGC = 0.51
                ElseIf H > 20 And H <= 30 Then
                    ZGC = 0.21
                    ZZGC = 0.51
                ElseIf H > 30 Then
                    ZGC = 0.26
                    ZZGC = 0.51
                End If
            ElseIf WD > 100 And WD <= 250 Then
                If H <= 2 Then
                    ZGC = 0.15
                    ZZGC = 0.23
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.15
                    ZZGC = 0.25
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.18
                    ZZGC = 0.3
                ElseIf H > 6 And H <= 10 Then
                    ZGC = 0.2
                    ZZGC = 0.6
                ElseIf H > 10 And H <= 15 Then
                    ZGC = 0.2
                    ZZGC = 0.6
                ElseIf H > 15 And H <= 20 Then
                    ZGC = 0.23
                    ZZGC = 0.6
                ElseIf H > 20 And H <= 30 Then
                    ZGC = 0.25
                    ZZGC = 0.6
                ElseIf H > 30 Then
                    ZGC = 0.3
                    ZZGC = 0.6
                End If
            ElseIf WD > 250 Then
                If H <= 2 Then
                    ZGC = 0.2
                    ZZGC = 0.3
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.25
                    ZZGC = 0.38
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.38
                    ZZGC = 0.45
                ElseIf H > 6 And H <= 10 Then
                    ZGC = 0.41
                    ZZGC = 0.9
                ElseIf H > 10 And H <= 15 Then
                    ZGC = 0.41
                    ZZGC = 0.9
                ElseIf H > 15 And H <= 20 Then
                    ZGC = 0.43
                    ZZGC = 0.9
                ElseIf H > 20 And H <= 30 Then
                    ZGC = 0.46
                    ZZGC = 0.9
                ElseIf H > 30 Then
                    ZGC = 0.48
                    ZZGC = 0.9
                End If
            End If
        ElseIf Mode = 2 Then 'YS:2超高精指标
            ' Standard 2 has the smallest values of the three in each matching cell. For example,
            ' WD ≤ 100 and H ≤ 2 gives 0.09/0.1 here against 0.13/0.2 under standard 1.
            If WD <= 100 Then
                If H <= 2 Then
                    ZGC = 0.09
                    ZZGC = 0.1
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.09
                    ZZGC = 0.13
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.1
                    ZZGC = 0.21
                ElseIf H > 6 And H <= 10 Then
                    ZGC = 0.11
                    ZZGC = 0.34
                ElseIf H > 10 And H <= 15 Then
                    ZGC = 0.12
                    ZZGC = 0.34
                ElseIf H > 15 And H <= 20 Then
                    ZGC = 0.13
                    ZZGC = 0.34
                ElseIf H > 20 And H <= 30 Then
                    ZGC = 0.15
                    ZZGC = 0.34
                ElseIf H > 30 Then
                    ZGC = 0.17
                    ZZGC = 0.34
                End If
            ElseIf WD > 100 And WD <= 250 Then
                If H <= 2 Then
                    ZGC = 0.1
                    ZZGC = 0.12
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.1
                    ZZGC = 0.15
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.12
                    ZZGC = 0.25
                ElseIf H > 6 And H <= 10 Then
                    ZGC = 0.13
                    ZZGC = 0.4
                ElseIf H > 10 And H <= 15 Then
                    ZGC = 0.14
                    ZZGC = 0.4
                ElseIf H > 15 And H <= 20 Then
                    ZGC = 0.15
                    ZZGC = 0.4
                ElseIf H > 20 And H <= 30 Then
                    ZGC = 0.17
                    ZZGC = 0.4
                ElseIf H > 30 Then
                    ZGC = 0.2
                    ZZGC = 0.4
                End If
            ElseIf WD > 250 Then
                If H <= 2 Then
                    ZGC = 0.15
                    ZZGC = 0.25
                ElseIf H > 2 And H <= 3 Then
                    ZGC = 0.15
                    ZZGC = 0.25
                ElseIf H > 3 And H <= 6 Then
                    ZGC = 0.18
                    ZZGC = 0.35
                ElseIf H > 6 And H <= 10 Then
                    ZGC = 0.2
                    ZZGC = 0.7
                ElseIf H > 10 And H <= 15 Then
                    ZGC = 0.22
                    ZZGC = 0.7
                ElseIf H > 15 And H <= 20 Then
                    ZGC = 0.23
                    ZZGC = 0.7
                ElseIf H > 20 And H <= 30 Then
                    ZGC = 0.25
                    ZZGC = 0.7
                ElseIf H > 30 Then
                    ZGC = 0.3
                    ZZGC = 0.7
                End If
            End If
        End If


        ' MouldLB is compared exactly, so only the values 1 and 2 that the caller passes select a
        ' column.
        If MouldLB = 1 Then
            RETolerance = ZGC
        ElseIf MouldLB = 2 Then
            RETolerance = ZZGC
        End If
    End Function

    ''' <summary>
    ''' Only the button that becomes checked writes the setting. The event from the button losing
    ''' its check is ignored, so each switch stores one value.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton1.Checked = True Then
            My.Settings.壁厚公差标准 = 0
        End If
    End Sub
    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked = True Then
            My.Settings.壁厚公差标准 = 1
        End If
    End Sub
    Private Sub RadioButton3_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton3.CheckedChanged
        If RadioButton3.Checked = True Then
            My.Settings.壁厚公差标准 = 2
        End If
    End Sub
    ''' <summary>
    ''' Space on a focused radio button confirms the dialog with the current selection, matching the
    ''' text boxes.
    ''' </summary>
    Private Sub RadioButton1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles RadioButton1.KeyPress
        If e.KeyChar = ChrW(Keys.Space) Then
            Button2_Click(sender, e)
        End If
    End Sub
    Private Sub RadioButton2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles RadioButton2.KeyPress
        If e.KeyChar = ChrW(Keys.Space) Then
            Button2_Click(sender, e)
        End If
    End Sub
    Private Sub RadioButton3_KeyPress(sender As Object, e As KeyPressEventArgs) Handles RadioButton3.KeyPress
        If e.KeyChar = ChrW(Keys.Space) Then
            Button2_Click(sender, e)
        End If
    End Sub
End Class
