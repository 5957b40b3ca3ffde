' Stand-in for the SQL Server that holds database ZYDATA: its tables and the statements it evaluates.
' A table is a UTF-8 file <TABLE>.tsv in the data folder: lines starting with # are comments, the first
' other line names the columns, every further line is a row of tab-separated text values; a cell that
' is exactly NULL is SQL NULL. The files are read for each statement, so they may be edited at any time.
' Statements: SELECT * | column[, column...] FROM [database.][schema.]table [WHERE column = @variable] [;]
' Names are plain or [bracketed] and case-insensitive; text is compared ignoring case and trailing
' spaces, as under SQL_Latin1_General_CP1_CI_AS.
Imports System.Text.RegularExpressions

Namespace SqlServer

    Public Module Tables
        Public DataFolder As String

        Public Class Result
            Public ReadOnly Columns As New List(Of String)
            Public ReadOnly Rows As New List(Of String())
        End Class

        Const Ident As String = "(?:\[[^\]]+\]|[\p{L}_#@][\w@#$]*)"
        Const Dotted As String = Ident & "(?:\s*\.\s*" & Ident & ")*"
        ReadOnly Statement As New Regex("^\s*SELECT\s+(?<cols>.+?)\s+FROM\s+(?<table>" & Dotted & ")" &
                                        "(?:\s+WHERE\s+(?<col>" & Dotted & ")\s*=\s*(?<value>@\w+))?\s*;?\s*$",
                                        RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ReadOnly Column As New Regex("^\s*(?:\*|" & Dotted & ")\s*$")

        Public Function Run(sql As String, variables As Dictionary(Of String, Object)) As Result
            Dim m As Match = Statement.Match(sql)
            If Not m.Success Then
                Throw New SqlFault(102, 15, "Incorrect syntax: this stand-in evaluates only SELECT * | column[, column...] FROM table [WHERE column = @variable].")
            End If
            Dim lines As String() = ReadTable(m.Groups("table").Value)
            Dim header As String() = lines(0).Split(ControlChars.Tab).Select(Function(h) h.Trim()).ToArray()
            Dim result As New Result(), picks As New List(Of Integer)
            For Each c As String In m.Groups("cols").Value.Split(","c)
                If Not Column.IsMatch(c) Then Throw New SqlFault(102, 15, "Incorrect syntax near '" & c.Trim() & "'.")
                If c.Trim() = "*" Then
                    picks.AddRange(Enumerable.Range(0, header.Length))
                    result.Columns.AddRange(header)
                Else
                    picks.Add(ColumnIndex(header, c))
                    result.Columns.Add(LastPart(c))
                End If
            Next

            Dim whereAt As Integer = -1, wanted As Object = Nothing
            If m.Groups("col").Success Then
                whereAt = ColumnIndex(header, m.Groups("col").Value)
                Dim v As String = m.Groups("value").Value
                If Not variables.ContainsKey(v) Then Throw New SqlFault(137, 15, "Must declare the scalar variable """ & v & """.")
                wanted = variables(v)
            End If

            For Each line As String In lines.Skip(1)
                Dim cells As String() = line.Split(ControlChars.Tab)
                If whereAt >= 0 AndAlso Not Matches(Cell(cells, whereAt), wanted) Then Continue For
                result.Rows.Add(picks.Select(Function(i) Cell(cells, i)).ToArray())
            Next
            Return result
        End Function

        ' The table's lines without comments and blank lines; the first is the column line.
        Function ReadTable(name As String) As String()
            Dim table As String = LastPart(name)
            Dim file As String = Nothing
            If Directory.Exists(DataFolder) Then
                file = Directory.GetFiles(DataFolder, "*.tsv").FirstOrDefault(
                    Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), table, StringComparison.OrdinalIgnoreCase))
            End If
            If file Is Nothing Then Throw New SqlFault(208, 16, "Invalid object name '" & name.Trim() & "'.")
            Dim lines As String() = IO.File.ReadAllLines(file, Encoding.UTF8).
                Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).ToArray()
            If lines.Length = 0 Then Throw New SqlFault(208, 16, "Invalid object name '" & name.Trim() & "' (its file has no column line).")
            Return lines
        End Function

        Function ColumnIndex(header As String(), name As String) As Integer
            Dim i As Integer = Array.FindIndex(header, Function(h) String.Equals(h, LastPart(name), StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New SqlFault(207, 16, "Invalid column name '" & LastPart(name) & "'.")
            Return i
        End Function

        ' The last part of a dotted name, without its brackets: "[dbo].[EPDMDATA]" gives "EPDMDATA".
        Function LastPart(name As String) As String
            Dim part As String = Regex.Match(name, Ident & "\s*$").Value.Trim()
            Return If(part.StartsWith("["), part.Substring(1, part.Length - 2), part)
        End Function

        Function Cell(cells As String(), i As Integer) As String
            If i >= cells.Length OrElse cells(i) = "NULL" Then Return Nothing
            Return cells(i)
        End Function

        ' column = value: NULL on either side matches nothing; text as under a _CI_AS collation.
        Function Matches(text As String, wanted As Object) As Boolean
            If text Is Nothing OrElse TypeOf wanted Is DBNull Then Return False
            Return String.Equals(text.TrimEnd(" "c), CStr(wanted).TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
        End Function
    End Module
End Namespace
