' 微软 Excel 自动化对象 (Excel.Application) 的替身: 只有插件 (src) 后期绑定调用的成员。
' 读: Workbooks.Open(路径) 经 ExcelDataReader 读入 .xls; 写: Workbooks.Add 新建空表,
' Visible = True 时把活动表写成制表符分隔的文本文件 (临时文件夹, 每次新名), 并在标准输出打印 "Excel: 路径"。
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Excel

    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Friend 活动工作簿 As Workbook

        Public ReadOnly Property Workbooks As New Workbooks(Me)

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return 活动工作簿
            End Get
        End Property

        ' 设为 True 即把工作簿交给用户: 写出活动表
        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                ' Setting False does nothing here; Excel shows or hides its window, and Excel's
                ' Visible can also be read, which this write-only property cannot.
                If value AndAlso 活动工作簿 IsNot Nothing Then
                    Dim 文件 = Path.Combine(Path.GetTempPath(), "Excel-" & DateTime.Now.ToString("yyyyMMdd-HHmmss-") & Guid.NewGuid().ToString("N").Substring(0, 6) & ".txt")
                    活动工作簿.ActiveSheet.写出(文件)
                    Console.WriteLine("Excel: " & 文件)
                End If
            End Set
        End Property

        ' 应用程序的 Cells = 活动表的 Cells
        Public Function Cells(行 As Integer, 列 As Integer) As Range
            Return 活动工作簿.ActiveSheet.Cells(行, 列)
        End Function

        ' 两个单元格围成的区域 (在第一个单元格的表上)
        Public Function Range(单元格1 As Range, 单元格2 As Range) As Range
            Return New Range(单元格1.表, Math.Min(单元格1.行1, 单元格2.行1), Math.Min(单元格1.列1, 单元格2.列1),
                             Math.Max(单元格1.行2, 单元格2.行2), Math.Max(单元格1.列2, 单元格2.列2))
        End Function

        Public Sub Quit()
            活动工作簿 = Nothing
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly 应用 As Application

        Friend Sub New(app As Application)
            应用 = app
        End Sub

        ' 新建一个只有 Sheet1 的空工作簿, 成为活动工作簿
        Public Function Add() As Workbook
            Dim 簿 As New Workbook(应用)
            簿.表.Add(New Worksheet("Sheet1"))
            应用.活动工作簿 = 簿
            Return 簿
        End Function

        ' 读 .xls / .xlsx: 每个表的单元格值原样保存 (数字为 Double, 文字为 String)
        Public Function Open(文件 As String) As Workbook
            Dim 簿 As New Workbook(应用)
            Using 流 = File.Open(文件, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  读 = ExcelDataReader.ExcelReaderFactory.CreateReader(流)
                Do
                    Dim 表 As New Worksheet(读.Name)
                    Dim 行 = 0
                    While 读.Read()
                        行 += 1
                        For 列 = 0 To 读.FieldCount - 1
                            Dim 值 = 读.GetValue(列)
                            If 值 IsNot Nothing Then 表.Cells(行, 列 + 1).Value = 值
                        Next
                    End While
                    簿.表.Add(表)
                Loop While 读.NextResult()
            End Using
            应用.活动工作簿 = 簿
            Return 簿
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly 应用 As Application
        Friend ReadOnly 表 As New List(Of Worksheet)

        Friend Sub New(app As Application)
            应用 = app
        End Sub

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                ' Always the first sheet here; Excel returns whichever sheet is active, which
                ' after Open need not be the first.
                Return 表(0)
            End Get
        End Property

        ' 按表名 (不分大小写)
        Public Function Worksheets(名 As String) As Worksheet
            For Each s In 表
                If String.Equals(s.名, 名, StringComparison.OrdinalIgnoreCase) Then Return s
            Next
            Throw New COMException("下标越界: " & 名)
        End Function

        Public Sub Close(保存 As Boolean)
            ' The save flag is ignored and nothing is written; Excel saves changes to the file
            ' when it is True.
            If 应用.活动工作簿 Is Me Then 应用.活动工作簿 = Nothing
        End Sub
    End Class

    Public Class Worksheet
        Friend ReadOnly 名 As String
        Friend ReadOnly 值表 As New Dictionary(Of Long, Object)   ' 键 = 行 * 65536 + 列

        Friend Sub New(name As String)
            名 = name
        End Sub

        Public Function Cells(行 As Integer, 列 As Integer) As Range
            Return New Range(Me, 行, 列, 行, 列)
        End Function

        ' 从 A1 到最后一个有值的行、列
        Public ReadOnly Property UsedRange As Range
            Get
                ' Starts at A1 even when the first rows or columns are empty; Excel's UsedRange
                ' starts at the first used row and column.
                Dim 行 = 1, 列 = 1
                For Each k In 值表.Keys
                    行 = Math.Max(行, CInt(k \ 65536))
                    列 = Math.Max(列, CInt(k Mod 65536))
                Next
                Return New Range(Me, 1, 1, 行, 列)
            End Get
        End Property

        Friend Function 取值(行 As Integer, 列 As Integer) As Object
            Dim v As Object = Nothing
            值表.TryGetValue(CLng(行) * 65536 + 列, v)
            Return v
        End Function

        Friend Sub 设值(行 As Integer, 列 As Integer, v As Object)
            If v Is Nothing Then
                值表.Remove(CLng(行) * 65536 + 列)
            Else
                值表(CLng(行) * 65536 + 列) = v
            End If
        End Sub

        ' 制表符分隔的文本, UTF-8
        Friend Sub 写出(文件 As String)
            Dim 区 = UsedRange
            Using w As New StreamWriter(文件, False, New Text.UTF8Encoding(False))
                For r = 1 To 区.行2
                    Dim 格(区.列2 - 1) As String
                    For c = 1 To 区.列2
                        格(c - 1) = Convert.ToString(取值(r, c), Globalization.CultureInfo.InvariantCulture).Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                    Next
                    w.WriteLine(String.Join(vbTab, 格))
                Next
            End Using
        End Sub
    End Class

    ' 单元格或矩形区域 (行1, 列1)-(行2, 列2)
    Public Class Range
        Friend ReadOnly 表 As Worksheet
        Friend ReadOnly 行1, 列1, 行2, 列2 As Integer

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            表 = sheet : 行1 = r1 : 列1 = c1 : 行2 = r2 : 列2 = c2
        End Sub

        Public ReadOnly Property Rows As Lines
            Get
                Return New Lines(行2 - 行1 + 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Lines
            Get
                Return New Lines(列2 - 列1 + 1)
            End Get
        End Property

        ' 单个单元格: 其值; 区域: 从 1 起的二维 Object 数组
        Public Property Value As Object
            Get
                If 行1 = 行2 AndAlso 列1 = 列2 Then Return 表.取值(行1, 列1)
                Dim a = Array.CreateInstance(GetType(Object), {行2 - 行1 + 1, 列2 - 列1 + 1}, {1, 1})
                For r = 行1 To 行2
                    For c = 列1 To 列2
                        a.SetValue(表.取值(r, c), r - 行1 + 1, c - 列1 + 1)
                    Next
                Next
                Return a
            End Get
            Set(v As Object)
                ' An array is stored whole in every cell here; Excel spreads a two-dimensional
                ' array over the range, one element per cell.
                For r = 行1 To 行2
                    For c = 列1 To 列2
                        表.设值(r, c, v)
                    Next
                Next
            End Set
        End Property
    End Class

    ' Rows / Columns: 只用到 Count
    Public Class Lines
        Private ReadOnly n As Integer

        Friend Sub New(n As Integer)
            Me.n = n
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return n
            End Get
        End Property
    End Class

End Namespace
