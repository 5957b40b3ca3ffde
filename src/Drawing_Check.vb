' Validates the drawings of the active AutoCAD document and, when they all pass, purges unused
' dimension styles and layers. DocumentCheckDrawing runs ZY_Drawing_Check and shows its message;
' ZY_Drawing_Check uses text labels to decide whether one drawing is a combined main drawing, then
' runs CheckCAD on each drawing until one reports a problem. For ordinary drawings CheckCAD chains
' density, naming, geometry, price-area and dimension checks. For the main drawing it cross-checks
' weight figures against the other drawings, the shared ZYZLDic cache and SQL tables. Values are
' found by locating a label text and searching a window beside it, and the readers return "获取失败"
' on failure, which callers test for.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Exception = System.Exception
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Linq
Imports 常用未封装函数
Imports 常用已封装函数

Module 图纸检测
    ''' <summary>
    ''' Runs the whole check and reports its message. CancelSet is both input and output. A caller
    ''' passing True gets a Yes/No box, and if the user answers No, CancelSet comes back False.
    ''' Answering Yes, or an empty result, leaves it as it was passed in. With CancelSet False only
    ''' an OK box appears. Exceptions thrown by the check are caught and shown as the message
    ''' instead of propagating to the caller.
    ''' </summary>
    Public Sub DocumentCheckDrawing(Optional ByRef CancelSet As Boolean = False)
        ' Now.Ticks counts 100-nanosecond units, so the box titles divide the difference by
        ' 10,000,000 to get seconds. For example, 23,456,789 ticks show as 2.346 seconds after
        ' rounding to three places.
        Dim _T As Long = Now.Ticks
        Dim MainExceptionString As String
        Try
            MainExceptionString = ZY_Drawing_Check()
        Catch ex As Exception
            MainExceptionString = ex.Message
        End Try
        ' An empty string means every check passed or checking was skipped, so no box is shown at
        ' all.
        If MainExceptionString <> "" Then
            If CancelSet Then
                If MsgBox(MainExceptionString, MsgBoxStyle.YesNo, "请确认是否关闭?(耗时" & Math.Round((Now.Ticks - _T) / 10000000, 3) & "秒!)") = MsgBoxResult.No Then
                    CancelSet = False
                End If
            Else
                MsgBox(MainExceptionString, MsgBoxStyle.OkOnly, "提示(耗时" & Math.Round((Now.Ticks - _T) / 10000000, 3) & "秒!)")
            End If
        End If
    End Sub
    '总图纸检查(检查完后修改将会报错)
    Public Function ZY_Drawing_Check() As String
        ' Returns the first problem found as text, or "" when everything passes or checking is
        ' skipped. Each early return stops at a structural problem, so the per-drawing checks and
        ' the purge below do not run for that call.
        Dim CheckString As String = ""
        ' If the list is empty, none of the loops do any work, no message is produced, and
        ' DeleteInvalidEntity still runs.
        Dim ZYDrawing As List(Of ZY_CAD) = GetDocZYDrawing(Core.Application.DocumentManager.MdiActiveDocument)

        ' A single drawing without a "BSTH" entry in CADDic makes the whole check return "" at
        ' once, and nothing is purged. CheckCAD later reads CADDic("BSTH") of the other drawings
        ' without testing for the key, and it relies on this loop having confirmed that every
        ' drawing has it.
        For i As Integer = 0 To ZYDrawing.Count - 1
            If Not ZYDrawing(i).CADDic.ContainsKey("BSTH") Then
                Return ""
            Else

            End If
        Next
        ' Each drawing needs at least one entity in CheckEnt, because MaxEntity and the geometry
        ' checks below work on that list.
        For Each CAD As ZY_CAD In ZYDrawing
            If CAD.CheckEnt.Count = 0 Then
                Return CAD.CADName & "未检测到有效图元！"
            End If
        Next

        Dim ZHPartDrawingCount As Integer = 0
        Dim ZHPartDrawingCountIndex As Integer
        ' Counts the drawings that GeReMainID marks as main drawings and remembers the index of
        ' the last one. That index is used only when the count is exactly one.
        For i As Integer = 0 To ZYDrawing.Count - 1
            If GeReMainID(ZYDrawing(i)) = True Then
                ZHPartDrawingCountIndex = i
                ZHPartDrawingCount += 1
            End If
        Next
        ' With no main drawing, several drawings are accepted only when EntityGRSign holds for the
        ' largest entity of every one of them. A single failure is an error once there is more
        ' than one drawing. The scale argument is 1/BL, so BL 4 passes 0.25.
        If ZHPartDrawingCount = 0 Then
            Dim NoneZHPart As Boolean = True
            For Each GRCAD As ZY_CAD In ZYDrawing
                If Not 图形特征识别.EntityGRSign(常用已封装函数.MaxEntity(GRCAD.CheckEnt), 1 / GRCAD.CADDic("BL")) Then
                    NoneZHPart = False
                    Exit For
                End If
            Next
            If Not NoneZHPart Then
                If ZYDrawing.Count > 1 Then
                    Return "非隔热料存在多张CAD图纸！"
                End If
            End If
        ElseIf ZHPartDrawingCount = 1 Then
            '检测分编号和主编号是否包含如下
            Dim CADNAME As String = GetCurrentDocumentName()
            ' The active document's name must equal the CADName of the main drawing.
            Dim MainCADName As String = ZYDrawing(ZHPartDrawingCountIndex).CADName
            If CADNAME <> MainCADName Then
                Return "图纸编号" & CADNAME & "与隔热料主编号" & MainCADName & "不一致!"
            End If
            ' Read_CAD_Subnumber returns the sub-numbers joined with "+". Each other drawing's
            ' name must appear in that string, compared in upper case as a substring, so the name
            ' "K12" also passes against "K123+K45".
            Dim SubNumberLittleString As String = Read_CAD_Subnumber(ZYDrawing(ZHPartDrawingCountIndex))
            If SubNumberLittleString <> "" Then
                For i As Integer = 0 To ZYDrawing.Count - 1
                    If i <> ZHPartDrawingCountIndex Then
                        If SubNumberLittleString.ToUpper.Contains(ZYDrawing(i).CADName.ToUpper) = False Then
                            Return "分编号" & ZYDrawing(i).CADName & "与主合图里注明的分编号不一致！"
                        End If
                    End If
                Next
                ' When sub-numbers are present, the main drawing also needs an EPDM number from
                ' Read_CAD_EPDMNO, unless IsCustomerEPDM finds one of its note texts.
                Dim EpdmNameNumber As String = Read_CAD_EPDMNO(ZYDrawing(ZHPartDrawingCountIndex))
                If EpdmNameNumber = "" Then
                    If IsCustomerEPDM(ZYDrawing(ZHPartDrawingCountIndex)) = False Then
                        Return "组合图主型号图纸里，未检测到胶条编号！"
                    End If
                End If
                ' Sorts the names in descending order, so a name comes after any longer name it is
                ' a prefix of: "K12A" is checked before "K12". Only the checking order changes,
                ' because ZHPartDrawingCountIndex is not used after this point.
                ZYDrawing.Sort(Function(x, y) y.CADName.CompareTo(x.CADName))
            Else
                ' When no sub-numbers can be read, the main drawing is rejected unless
                ' IsCustomerEPDM matches.
                If IsCustomerEPDM(ZYDrawing(ZHPartDrawingCountIndex)) = False Then
                    Return "组合图主型号图纸里，未检测到分编号！"
                End If
            End If
        Else
            Return "隔热图纸存在多个主型号！"
        End If

        ' Calls CheckCAD for each drawing until one returns text. After that the condition skips
        ' the remaining calls, so only the first failing drawing's messages are returned. CheckKey
        ' is False here, so a drawing without a readable density stops quietly inside CheckCAD.
        For i As Integer = 0 To ZYDrawing.Count - 1
            If CheckString = "" Then
                CheckString += CheckCAD(ZYDrawing, False, i)
            End If
        Next

        ' The purge runs only after a clean result, so a failed check leaves dimension styles and
        ' layers untouched.
        If CheckString = "" Then
            DeleteInvalidEntity(Core.Application.DocumentManager.MdiActiveDocument)
        End If
        Return CheckString
    End Function
    ''' <summary>
    ''' Erases every dimension style and layer whose name is outside a fixed keep-list, all inside
    ''' one locked transaction. Records are opened for write one at a time. An Erase that throws is
    ''' swallowed so the loop can continue, and everything erased so far is committed together at
    ''' the end.
    ''' </summary>
    Public Sub DeleteInvalidEntity(Doc As Document)
        Dim dimStyleTbl As DimStyleTable
        Dim layertble As LayerTable
        Using Doc.LockDocument
            Using trans As Transaction = Doc.Database.TransactionManager.StartTransaction
                dimStyleTbl = trans.GetObject(Doc.Database.DimStyleTableId, OpenMode.ForRead)
                For Each dimStyleObjID In dimStyleTbl
                    Dim dimStyleTblRcd As DimStyleTableRecord = trans.GetObject(dimStyleObjID, OpenMode.ForWrite)
                    Dim dimStyleName As String = dimStyleTblRcd.Name
                    Dim dimStyleEraseValue As String = ""
                    ' Only the part before the first "$" is compared, so "1-4$0" and "A3_2-1$7"
                    ' are kept. A name without "$" is compared as a whole.
                    If dimStyleName.Contains("$") Then
                        dimStyleEraseValue = Split(dimStyleName, "$")(0)
                    Else
                        dimStyleEraseValue = dimStyleName
                    End If
                    ' The empty branches are the keeps: the seven plain ratio names and their
                    ' seven "A3_" forms survive, and every other style goes to Erase.
                    If dimStyleEraseValue = "1-1" Or dimStyleEraseValue = "1-2" Or dimStyleEraseValue = "1-4" Or dimStyleEraseValue = "1-8" Or dimStyleEraseValue = "2-1" Or dimStyleEraseValue = "4-1" Or dimStyleEraseValue = "8-1" Then

                    ElseIf dimStyleEraseValue = "A3_1-1" Or dimStyleEraseValue = "A3_1-2" Or dimStyleEraseValue = "A3_1-4" Or dimStyleEraseValue = "A3_1-8" Or dimStyleEraseValue = "A3_2-1" Or dimStyleEraseValue = "A3_4-1" Or dimStyleEraseValue = "A3_8-1" Then

                    Else
                        Try
                            dimStyleTblRcd.Erase(True)
                        Catch ex As Exception
                        End Try
                    End If
                Next
                ' Layers go through the same keep-or-erase pass inside the same transaction.
                layertble = trans.GetObject(Doc.Database.LayerTableId, OpenMode.ForRead)
                For Each layerObjID In layertble
                    Dim layerTblRcd As LayerTableRecord = trans.GetObject(layerObjID, OpenMode.ForWrite)
                    Dim layerName As String = layerTblRcd.Name
                    ' Layers named "0" through "9" are kept. Layer "0" is also where CheckEntdata
                    ' moves duplicate entities.
                    If layerName = "0" Or layerName = "1" Or layerName = "2" Or layerName = "3" Or layerName = "4" Then

                    ElseIf layerName = "5" Or layerName = "6" Or layerName = "7" Or layerName = "8" Or layerName = "9" Then

                    Else
                        Try
                            layerTblRcd.Erase(True)
                        Catch ex As Exception
                        End Try
                    End If
                Next
                trans.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Checks CadDrawing(DrawingNum) and returns its messages run together without separators, or
    ''' "". A non-main drawing goes through density, naming, geometry, price-area and dimension
    ''' checks. The main drawing has its weight figures cross-checked instead, which is why the
    ''' whole list is passed in. CheckKey switches on reporting of values that could not be
    ''' verified, instead of letting them pass silently.
    ''' </summary>
    Public Function CheckCAD(CadDrawing As List(Of ZY_CAD), Optional CheckKey As Boolean = False, Optional DrawingNum As Integer = 0) As String
        Dim ResultS As String = ""
        Dim CAD As ZY_CAD = CadDrawing(DrawingNum)
        If GeReMainID(CAD) = False Then
            Dim CADNAME As String = GetCurrentDocumentName()
            Dim DrawingName As String = CAD.CADName
            Dim LB As String = ""
            If CAD.CADDic.ContainsKey("LB") Then LB = CAD.CADDic("LB")
            ' A drawing with no "LB" entry, or whose "LB" contains "胶条", is not checked, and "" is
            ' returned.
            If LB = "" Then Return ResultS
            If LB.Contains("胶条") Then Return ResultS
            ' CheckMD appends its own messages to ResultS through ByRef and returns 0 when the
            ' density cannot be read. A non-zero density that is out of range is still returned,
            ' but a message is already in ResultS.
            Dim MD As Double = CheckMD(CAD, LB, ResultS)
            ' With MD 0 and CheckKey False the drawing stops here. It returns only what CheckMD
            ' wrote, which may be "".
            If MD = 0 Then
                If CheckKey = False Then Return ResultS
            Else

            End If
            If CheckKey Then
                If MD = 0 Then
                    ResultS += DrawingName & "未检测到密度，请手工核对数据!"
                End If
            End If
            Dim EntSign As Boolean = False
            ' When EntityGRSign holds, IsZYGRileName also accepts a drawing name that is the
            ' document name plus a short A–D suffix. Otherwise the two names must match exactly.
            EntSign = 图形特征识别.EntityGRSign(常用已封装函数.MaxEntity(CAD.CheckEnt), 1 / CAD.CADDic("BL"))
            If EntSign = True Then
                If Not IsZYGRileName(CADNAME, DrawingName) Then
                    ResultS += DrawingName & "图号错误！"
                End If
            Else
                If CADNAME <> DrawingName Then
                    ResultS += DrawingName & "图号错误！"
                End If

            End If
            ' Each later stage runs only while ResultS is still empty and then replaces it. A
            ' naming or density message therefore suppresses CheckEntdata, CheckPriceData and
            ' CheckDim, and at most one of those three reports per call.
            If ResultS = "" Then ResultS = CheckEntdata(CAD, MD)
            If ResultS = "" Then ResultS = CheckPriceData(CAD)
            If ResultS = "" Then ResultS = CheckDim(CAD, EntSign)
        Else
            ' The three weights are read as text. "获取失败" marks a missing or ambiguous value, and
            ' "0" stands for a "*" placeholder.
            Dim JTZL As String = ReadZY_CAD_ZL(CAD, "胶条")
            Dim CZQZL As String = ReadZY_CAD_ZL(CAD, "穿胶前")
            Dim CZHZL As String = ReadZY_CAD_ZL(CAD, "穿胶后")
            ' When IsCustomerEPDM matches, read failures are not reported. Zero weights are also
            ' left uncompared below, because each comparison needs a non-zero value or IsKh False.
            Dim IsKh As Boolean = IsCustomerEPDM(CAD)
            If IsKh = False Then
                If JTZL = "获取失败" Then
                    ResultS += CAD.CADName & "胶条重量获取失败!"
                End If
                If CZQZL = "获取失败" Then
                    ResultS += CAD.CADName & "穿胶前重量获取失败!"
                End If
                If CZHZL = "获取失败" Then
                    ResultS += CAD.CADName & "穿胶后重量获取失败!"
                End If
            End If
            ' The "胶条" weight is compared with EPDMDATA.EPDMZL for the EPDM number, both rounded
            ' to three places, and an empty database value counts as 0. On a mismatch the database
            ' value replaces JTZL, so the after-weight sum below uses it. A failed lookup skips
            ' the comparison without a message.
            If JTZL <> "获取失败" Then
                If CDbl(JTZL) <> 0 Or IsKh = False Then
                    Dim EPDMNO As String = Read_CAD_EPDMNO(CAD)
                    If EPDMNO <> "" Then
                        Dim JTZLSQL As String = Read_SQL_EPDMDATA(EPDMNO, "EPDMZL")
                        If JTZLSQL <> "获取失败" Then
                            If JTZLSQL = "" Then JTZLSQL = "0"
                            If ZY_Round(JTZL, 3) <> ZY_Round(JTZLSQL, 3) Then
                                ResultS += CAD.CADName & "胶条重量应该为" & ZY_Round(JTZLSQL, 3) & "KG/M!"
                                JTZL = ZY_Round(JTZLSQL, 3)
                            Else

                            End If
                        End If
                    Else
                        ResultS += "组合图主型号图纸里，未检测到胶条编号！"
                    End If

                End If
            Else

            End If
            If CZQZL <> "获取失败" Then
                If CDbl(CZQZL) <> 0 Or IsKh = False Then
                    ' The before weight must equal the sum of the weights of its sub-numbers. Each
                    ' sub-number is looked up first in the other drawings' "BSTH" entries (using
                    ' their "ZL"), then in ZYZLDic, then in DRAWINGDATA.ZYWeight. For example,
                    ' "K1+K2" with K1 in another drawing at 1.234 and K2 in the database at 0.5
                    ' gives 1.734.
                    Dim CZQSUBNUMSTING As String = Read_CAD_Subnumber(CAD)
                    If CZQSUBNUMSTING <> "" Then
                        Dim SubNumberArray() As String = Split(CZQSUBNUMSTING, "+")
                        Dim CZQZLValue As Double = 0
                        For Each SubNumber As String In SubNumberArray
                            Dim FindSign As Boolean = False
                            For DRI As Integer = 0 To CadDrawing.Count - 1
                                ' The drawing being checked is skipped, so it cannot count its own
                                ' weight.
                                If DRI <> DrawingNum Then
                                    If SubNumber = CadDrawing(DRI).CADDic("BSTH") Then
                                        FindSign = True
                                        CZQZLValue += CDbl(CadDrawing(DRI).CADDic("ZL"))
                                        Exit For
                                    End If
                                End If
                            Next
                            If FindSign = False Then
                                ' ZYZLDic holds the weights that CheckEntdata recorded for
                                ' drawings that passed. Nothing in this module clears it, so
                                ' entries from earlier runs are also found here.
                                If ZYZLDic IsNot Nothing Then
                                    If ZYZLDic.Count > 0 Then
                                        If ZYZLDic.ContainsKey(SubNumber) Then
                                            CZQZLValue += CDbl(ZYZLDic(SubNumber))
                                            FindSign = True
                                        End If
                                    End If
                                End If
                            End If
                            If FindSign = False Then
                                ' An empty database value counts as 0 and still counts as found.
                                ' Only "获取失败" leaves the sub-number unfound.
                                Dim CzqzlSQL As String = Read_SQL_DRAWINGDATA(SubNumber, "ZYWeight")
                                If CzqzlSQL <> "获取失败" Then
                                    If CzqzlSQL = "" Then CzqzlSQL = "0"
                                    CZQZLValue += CDbl(CzqzlSQL)
                                    FindSign = True
                                End If
                            End If
                            ' If any sub-number is found nowhere, the sum becomes -1 and the loop
                            ' stops. Below, -1 means the value could not be verified, and it is
                            ' reported only when CheckKey is set.
                            If FindSign = False Then
                                CZQZLValue = -1
                                Exit For
                            End If
                        Next
                        If CZQZLValue <> -1 Then
                            If ZY_Round(CDbl(CZQZL), 3) <> ZY_Round(CZQZLValue, 3) Then
                                ResultS += CAD.CADName & "穿胶前重量应该为" & ZY_Round(CZQZLValue, 3) & "KG/M!"
                                ' The computed sum replaces CZQZL, so the after-weight check uses
                                ' it.
                                CZQZL = ZY_Round(CZQZLValue, 3)
                            Else

                            End If
                        Else
                            If CheckKey Then
                                ResultS += "穿胶前重量需要手动验证!"
                            End If

                        End If
                    Else
                        ResultS += "组合图主型号图纸里，未检测到分编号！"
                    End If
                End If
            Else

            End If
            ' Runs only when all three weights were read. The after weight as written must equal
            ' the "胶条" weight plus the before weight, rounded to three places, using the values
            ' corrected above. For example, 0.150 + 1.734 requires 1.884.
            If CZHZL <> "获取失败" AndAlso JTZL <> "获取失败" AndAlso CZQZL <> "获取失败" Then
                If CDbl(CZHZL) <> 0 Or IsKh = False Then
                    If CDbl(CZHZL) <> ZY_Round(CDbl(JTZL) + CDbl(CZQZL), 3) Then
                        ResultS += CAD.CADName & "穿胶后重量应该为" & ZY_Round(CDbl(JTZL) + CDbl(CZQZL), 3) & "KG/M!"
                    End If

                End If
            End If

        End If

        Return ResultS
    End Function
    ''' <summary>
    ''' Returns one trimmed column, named by Key, from the DRAWINGDATA rows whose EPDMNO equals
    ''' Name. Key is placed inside brackets in the SQL text, so it must be a column name; Name is
    ''' passed as a parameter, with Nothing sent as "". When several rows match, the last non-null
    ''' value is returned. No rows or only nulls give "". Any exception, from connecting to a
    ''' missing column, gives "获取失败".
    ''' </summary>
    Public Function Read_SQL_DRAWINGDATA(Name As String, Key As String) As String
        Dim RSTRING As String = ""
        Try
            ' The server name comes from My.Settings. The Using block disposes the connection even
            ' when an exception escapes to the Catch.
            Using myConnection As New SqlClient.SqlConnection("Data Source=" & My.Settings.SQL服务器 & ";Initial Catalog=ZYDATA;Integrated Security=False;User ID=sa;Password=<password>;")
            myConnection.Open()
            Dim myCommand As New SqlClient.SqlCommand
            myCommand.Connection = myConnection
            myCommand.CommandText = "Select [" & Key & "] from DRAWINGDATA WHERE EPDMNO = @Name"
            myCommand.Parameters.AddWithValue("@Name", If(Name, ""))
            Dim SRED01 As SqlClient.SqlDataReader = myCommand.ExecuteReader
            If SRED01.HasRows Then
                Do While (SRED01.Read() = True)
                    For i As Integer = 0 To SRED01.FieldCount - 1
                        ' Matching on the column name keeps the loop independent of column
                        ' position, even though the query selects only the Key column.
                        If SRED01.GetName(i) = Key Then
                            If Not SRED01.IsDBNull(i) Then
                                RSTRING = Trim(SRED01.GetValue(i).ToString)
                            End If
                        End If
                    Next
                Loop
            End If
            SRED01.Close()
            End Using
        Catch ex As Exception
            RSTRING = "获取失败"
        End Try
        Return RSTRING
    End Function
    ''' <summary>
    ''' Performs the same lookup as Read_SQL_DRAWINGDATA against the EPDMDATA table, with the same
    ''' "" and "获取失败" results.
    ''' </summary>
    Public Function Read_SQL_EPDMDATA(Name As String, Key As String) As String
        Dim RSTRING As String = ""
        Try
            Using myConnection As New SqlClient.SqlConnection("Data Source=" & My.Settings.SQL服务器 & ";Initial Catalog=ZYDATA;Integrated Security=False;User ID=sa;Password=<password>;")
            myConnection.Open()
            Dim myCommand As New SqlClient.SqlCommand
            myCommand.Connection = myConnection
            myCommand.CommandText = "Select [" & Key & "] from EPDMDATA WHERE EPDMNO = @Name"
            myCommand.Parameters.AddWithValue("@Name", If(Name, ""))
            Dim SRED01 As SqlClient.SqlDataReader = myCommand.ExecuteReader
            If SRED01.HasRows Then
                Do While (SRED01.Read() = True)
                    For i As Integer = 0 To SRED01.FieldCount - 1
                        If SRED01.GetName(i) = Key Then
                            If Not SRED01.IsDBNull(i) Then
                                RSTRING = Trim(SRED01.GetValue(i).ToString)
                            End If
                        End If
                    Next
                Loop
            End If
            SRED01.Close()
            End Using
        Catch ex As Exception
            RSTRING = "获取失败"
        End Try
        Return RSTRING
    End Function
    ''' <summary>
    ''' Returns True when at least one DBText mentions "穿胶", "穿条" or "压胶" and also matches one of
    ''' the phrase rules below. MText is not examined. CheckCAD and ZY_Drawing_Check use the result
    ''' to relax the EPDM-number, sub-number and weight checks.
    ''' </summary>
    Public Function IsCustomerEPDM(Cad As ZY_CAD) As Boolean
        Dim TextEntity As List(Of Entity) = Cad.TextEnt
        Dim RCD As Integer = TextEntity.Where(Function(ByVal value As Entity)
                                                  Dim ResultObjectId = ObjectId.Null
                                                  Dim ResultValueString As String = ""
                                                  If TypeOf value Is DBText Then
                                                      Dim Ents As DBText = value
                                                      ResultValueString = Ents.TextString
                                                      If ResultValueString.Contains("穿胶") Or ResultValueString.Contains("穿条") Or ResultValueString.Contains("压胶") Then
                                                          ' A text containing "不在" qualifies only together
                                                          ' with one of the two words tested on the next line.
                                                          ' Otherwise a text containing "客户" qualifies with
                                                          ' "自行", "自己" or "外面". "不在" takes precedence, so a
                                                          ' text containing both "不在" and "客户" is judged by
                                                          ' the first rule alone.
                                                          If ResultValueString.Contains("不在") Then
                                                              If ResultValueString.Contains("我司") Or ResultValueString.Contains("中亚") Then
                                                                  ResultObjectId = value.ObjectId
                                                              End If
                                                          ElseIf ResultValueString.Contains("客户") Then
                                                              If ResultValueString.Contains("自行") Or ResultValueString.Contains("自己") Then
                                                                  ResultObjectId = value.ObjectId
                                                              ElseIf ResultValueString.Contains("外面") Then
                                                                  ResultObjectId = value.ObjectId
                                                              End If
                                                          Else

                                                          End If
                                                      End If
                                                  End If
                                                  Return ResultObjectId <> ObjectId.Null
                                              End Function).Count
        If RCD > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    '读取重量数据
    Public Function ReadZY_CAD_ZL(CAD As ZY_CAD, FindStr As String) As String
        ' Finds the value written beside a weight label, which is FindStr followed by "米重" or "重量"
        ' and matched exactly after trimming. There must be exactly one such label, and exactly
        ' one numeric or "*" text in a window to its right. Anything else returns "获取失败", and a
        ' "*" value returns "0".
        Dim ResultString As String
        Dim FindTextEnt As List(Of Entity) = CAD.TextEnt.Where(Function(ByVal value As Entity)
                                                                   Dim ResultObjectId = ObjectId.Null
                                                                   Dim ResultValueString As String = ""
                                                                   If TypeOf value Is DBText Then
                                                                       Dim Ents As DBText = value
                                                                       ResultValueString = Trim(Ents.TextString)
                                                                       If ResultValueString = Trim(FindStr) + "米重" Or ResultValueString = Trim(FindStr) + "重量" Then
                                                                           ResultObjectId = value.ObjectId
                                                                       End If
                                                                   End If

                                                                   Return ResultObjectId <> ObjectId.Null
                                                               End Function).ToList
        If FindTextEnt.Count = 1 Then
            Dim Min As Point3d = MinPoint(FindTextEnt(0))
            Dim Max As Point3d = MaxPoint(FindTextEnt(0))

            ' The window starts at the label's right edge. If CADEnt's name contains "A3", the
            ' window is 40 wide with 1 of margin above and below; otherwise it is 25 wide with
            ' 0.5. For example, a label spanning Y 18 to 20 that ends at X 100 searches X 100–125
            ' and Y 17.5–20.5.
            If CAD.CADEnt.Name.Contains("A3") Then
                Min = New Point3d(Max.X, Min.Y - 1, 0)
                Max = New Point3d(Max.X + 40, Max.Y + 1, 0)
            Else
                Min = New Point3d(Max.X, Min.Y - 0.5, 0)
                Max = New Point3d(Max.X + 25, Max.Y + 0.5, 0)
            End If
            FindTextEnt = CAD.TextEnt.Where(Function(ByVal value As Entity)
                                                Dim ResultObjectId = ObjectId.Null
                                                If TypeOf value Is DBText AndAlso EntitySelecWindow(value, Min, Max) Then
                                                    Dim Ents As DBText = value
                                                    ' IsNumeric admits a plain value. A "*" anywhere in
                                                    ' the text is also accepted and is later read as 0.
                                                    If IsNumeric(Ents.TextString) OrElse Ents.TextString.Contains("*") Then
                                                        ResultObjectId = Ents.ObjectId
                                                    End If
                                                End If
                                                Return ResultObjectId <> ObjectId.Null
                                            End Function).ToList
            If FindTextEnt.Count = 1 Then
                Dim ZLText As DBText = FindTextEnt(0)
                If ZLText.TextString.Contains("*") Then
                    ResultString = "0"
                Else
                    ResultString = Trim(ZLText.TextString)
                End If
            Else
                ResultString = "获取失败"
            End If

        Else
            ResultString = "获取失败"
        End If

        Return ResultString
    End Function
    ''' <summary>
    ''' Checks that an overall width dimension and an overall height dimension exist.
    ''' XDimSign marks the width and YDimSign marks the height. Outline extents times
    ''' BL give real sizes, so an outline 12.5 wide at BL 4 is 50.
    ''' </summary>
    Public Function CheckDim(CAD As ZY_CAD, EntGRSign As Boolean) As String
        ' Two flags track whether the width and the height have been found. They can be set by
        ' matching the outline against EntityGRBox, by dimensions whose measurements match the
        ' real extents, and, as a last resort, by the section thickness values in CADDic. The
        ' result names whichever extent is still missing, and then the override texts of the
        ' dimensions are compared with their measurements.
        Dim ResultString As String = ""
        Dim XDimSign As Boolean = False
        Dim YDimSign As Boolean = False
        Dim MinMaxEnt As Entity = 常用已封装函数.MaxEntity(CAD.CheckEnt)
        Dim MinMaxEntMinPoint As Point3d = MinPoint(MinMaxEnt)
        Dim MinMaxEntMaxPoint As Point3d = MaxPoint(MinMaxEnt)


        Dim BLValue As Double = CAD.CADDic("BL")
        ' When EntityGRSign held, the width counts as found if the EntityGRBox extents share the
        ' outline's left or right edge within 0.001. The height is judged the same way from the
        ' bottom and top edges.
        If EntGRSign Then
            Dim EntExt3d As New Extents3d

            图形特征识别.EntityGRBox(MinMaxEnt, EntExt3d, 1 / BLValue)
            Dim GRMin As Point3d = EntExt3d.MinPoint
            Dim GRMax As Point3d = EntExt3d.MaxPoint

            If Abs(MinMaxEntMinPoint.X - GRMin.X) <= 0.001 OrElse Abs(MinMaxEntMaxPoint.X - GRMax.X) <= 0.001 Then
                XDimSign = True
            End If
            If Abs(MinMaxEntMinPoint.Y - GRMin.Y) <= 0.001 OrElse Abs(MinMaxEntMaxPoint.Y - GRMax.Y) <= 0.001 Then
                YDimSign = True
            End If
        End If
        ' Real extents are the drawing extents scaled by BL. Point index 0 is X and index 1 is Y.
        Dim EntLengthINCAD As Double = BLValue * Math.Abs(MinMaxEntMaxPoint(0) - MinMaxEntMinPoint(0))
        Dim EntWidthINCAD As Double = BLValue * Math.Abs(MinMaxEntMaxPoint(1) - MinMaxEntMinPoint(1))


        For Each DimE As Entity In CAD.DimEnt
            If TypeOf DimE Is RotatedDimension Then
                Dim CheckSEntityRD As RotatedDimension = DimE
                Dim Rlenght As Double = CheckSEntityRD.Measurement
                ' A linear dimension counts when its measurement is within 0.16 of either real
                ' extent. Its extension-line points then decide which flag it sets: if their X
                ' distance times BL matches the measurement within 0.01 it sets width, and if
                ' their Y distance does, it sets height. For example, at BL 2 points at X 10 and
                ' 35 give 50, which matches a measurement of 50.00.
                If Abs(EntLengthINCAD - Rlenght) <= 0.16 OrElse Abs(EntWidthINCAD - Rlenght) <= 0.16 Then
                    ' For a circle the width and height are equal, so a match within the tighter
                    ' 0.001 sets both flags, whatever the dimension's direction.
                    If TypeOf MinMaxEnt Is Circle Then
                        If Abs(EntLengthINCAD - Rlenght) <= 0.001 OrElse Abs(EntWidthINCAD - Rlenght) <= 0.001 Then
                            XDimSign = True
                            YDimSign = True
                        End If
                    Else
                        Dim Label1Point As Point3d = CheckSEntityRD.XLine1Point
                        Dim Label2Point As Point3d = CheckSEntityRD.XLine2Point
                        If Math.Abs(Math.Abs(Label1Point.X - Label2Point.X) * BLValue - Rlenght) <= 0.01 Then
                            XDimSign = True
                        End If
                        If Math.Abs(Math.Abs(Label1Point.Y - Label2Point.Y) * BLValue - Rlenght) <= 0.01 Then
                            YDimSign = True
                        End If
                    End If

                End If

            ElseIf TypeOf DimE Is AlignedDimension Then
                ' Aligned dimensions go through the same test as rotated ones.
                Dim CheckSEntityRD As AlignedDimension = DimE
                Dim Rlenght As Double = CheckSEntityRD.Measurement
                If Abs(EntLengthINCAD - Rlenght) <= 0.16 OrElse Abs(EntWidthINCAD - Rlenght) <= 0.16 Then
                    If TypeOf MinMaxEnt Is Circle Then
                        If Abs(EntLengthINCAD - Rlenght) <= 0.001 OrElse Abs(EntWidthINCAD - Rlenght) <= 0.001 Then
                            XDimSign = True
                            YDimSign = True
                        End If
                    Else
                        Dim Label1Point As Point3d = CheckSEntityRD.XLine1Point
                        Dim Label2Point As Point3d = CheckSEntityRD.XLine2Point
                        If Math.Abs(Math.Abs(Label1Point.X - Label2Point.X) * BLValue - Rlenght) <= 0.01 Then
                            XDimSign = True
                        End If
                        If Math.Abs(Math.Abs(Label1Point.Y - Label2Point.Y) * BLValue - Rlenght) <= 0.01 Then
                            YDimSign = True
                        End If
                    End If

                End If

            ElseIf TypeOf DimE Is DiametricDimension Then
                Dim CheckSEntityRD As DiametricDimension = DimE
                Dim Rlenght As Double = CheckSEntityRD.Measurement
                ' A diameter dimension sets both flags directly from which extents it matches
                ' within 0.16. It can set back to False a flag that an earlier dimension in DimEnt
                ' had set, so the order of DimEnt affects the result. When it matches neither
                ' extent, it changes nothing.
                If Abs(EntLengthINCAD - Rlenght) <= 0.16 AndAlso Abs(EntWidthINCAD - Rlenght) <= 0.16 Then
                    XDimSign = True
                    YDimSign = True
                ElseIf Abs(EntLengthINCAD - Rlenght) <= 0.16 AndAlso Abs(EntWidthINCAD - Rlenght) > 0.16 Then
                    XDimSign = True
                    YDimSign = False
                ElseIf Abs(EntLengthINCAD - Rlenght) > 0.16 AndAlso Abs(EntWidthINCAD - Rlenght) <= 0.16 Then
                    XDimSign = False
                    YDimSign = True
                End If
            End If
        Next
        If XDimSign = False OrElse YDimSign = False Then
            ' With one section, a missing flag can be satisfied by CADDic("ZHD"). When the outline
            ' is at least as wide as it is high and the height is missing, the height rounded to
            ' 0.1 must equal ZHD rounded to 0.1; for example, 6.04 and 6.0 both give 6. In every
            ' other case the width is compared with ZHD instead.
            If CAD.CheckEnt.Count = 1 Then
                Dim DrawingZHD As Double = CAD.CADDic("ZHD")
                If EntLengthINCAD >= EntWidthINCAD And YDimSign = False Then
                    If Math.Round(EntWidthINCAD, 1) = Math.Round(DrawingZHD, 1) Then
                        YDimSign = True
                    End If
                Else
                    If Math.Round(EntLengthINCAD, 1) = Math.Round(DrawingZHD, 1) Then
                        XDimSign = True
                    End If
                End If
            ElseIf CAD.CheckEnt.Count > 1 Then
                ' With several sections, a dimension counts when its measurement plus twice
                ' CADDic("KHD") is within 0.16 of a real extent and its text contains the MText
                ' height code "\H". For example, an extent of 60 with KHD 1.5 accepts a
                ' measurement of 57. The extension-line test then chooses width or height as
                ' above.
                Dim DrawingKHD As Double = CAD.CADDic("KHD")
                For Each DimE As Entity In CAD.DimEnt
                    If TypeOf DimE Is RotatedDimension Then
                        Dim CheckSEntityRD As RotatedDimension = DimE
                        Dim Rlenght As Double = CheckSEntityRD.Measurement
                        If Abs(EntLengthINCAD - Rlenght - (2 * DrawingKHD)) <= 0.16 OrElse Abs(EntWidthINCAD - Rlenght - (2 * DrawingKHD)) <= 0.16 Then
                            If CheckSEntityRD.DimensionText.Contains("\H") Then
                                Dim Label1Point As Point3d = CheckSEntityRD.XLine1Point
                                Dim Label2Point As Point3d = CheckSEntityRD.XLine2Point
                                If Math.Abs(Math.Abs(Label1Point.X - Label2Point.X) * BLValue - Rlenght) <= 0.01 Then
                                    XDimSign = True
                                End If
                                If Math.Abs(Math.Abs(Label1Point.Y - Label2Point.Y) * BLValue - Rlenght) <= 0.01 Then
                                    YDimSign = True
                                End If
                            Else

                            End If

                        End If

                    ElseIf TypeOf DimE Is AlignedDimension Then
                        Dim CheckSEntityRD As AlignedDimension = DimE
                        Dim Rlenght As Double = CheckSEntityRD.Measurement
                        If Abs(EntLengthINCAD - Rlenght - (2 * DrawingKHD)) <= 0.16 OrElse Abs(EntWidthINCAD - Rlenght - (2 * DrawingKHD)) <= 0.16 Then
                            If CheckSEntityRD.DimensionText.Contains("\H") Then
                                Dim Label1Point As Point3d = CheckSEntityRD.XLine1Point
                                Dim Label2Point As Point3d = CheckSEntityRD.XLine2Point
                                If Math.Abs(Math.Abs(Label1Point.X - Label2Point.X) * BLValue - Rlenght) <= 0.01 Then
                                    XDimSign = True
                                End If
                                If Math.Abs(Math.Abs(Label1Point.Y - Label2Point.Y) * BLValue - Rlenght) <= 0.01 Then
                                    YDimSign = True
                                End If
                            Else

                            End If

                        End If

                    ElseIf TypeOf DimE Is DiametricDimension Then
                        Dim CheckSEntityRD As DiametricDimension = DimE
                        Dim Rlenght As Double = CheckSEntityRD.Measurement
                        ' Here a diameter dimension must match both extents and carry "\H" before
                        ' it sets both flags.
                        If Abs(EntLengthINCAD - Rlenght - (2 * DrawingKHD)) <= 0.16 AndAlso Abs(EntWidthINCAD - Rlenght - (2 * DrawingKHD)) <= 0.16 Then
                            If CheckSEntityRD.DimensionText.Contains("\H") Then
                                YDimSign = True
                                XDimSign = True
                            Else

                            End If

                        End If
                    End If
                Next
            Else
            End If

        End If
        ' Messages are added only for the flags still missing after both passes.
        If XDimSign = False And YDimSign = False Then
            ResultString += "未检测到总宽及总高尺寸！"
        ElseIf XDimSign = False And YDimSign = True Then
            ResultString += "未检测到总宽尺寸！"
        ElseIf XDimSign = True And YDimSign = False Then
            ResultString += "未检测到总高尺寸！"
        End If
        ' Dimensions whose text overrides the measurement are compared with it. Empty text and
        ' text containing "<>" still display the measured value, so they are skipped. Any other
        ' text must contain the measurement rounded to two or to one decimal place, converted to a
        ' string. For example, 25.04 gives "25.04" and "25", so the override "25.0" passes because
        ' it contains "25". Diameter dimensions are not checked in this loop.
        For Each DimE As Entity In CAD.DimEnt
            If TypeOf DimE Is RotatedDimension Then
                Dim CheckSEntity As RotatedDimension = DimE
                If CheckSEntity.DimensionText <> "" Then
                    If Not CheckSEntity.DimensionText.Contains("<>") Then
                        Dim MeasureValue As Double = CheckSEntity.Measurement
                        If Not CheckSEntity.DimensionText.Contains(Math.Round(MeasureValue, 2)) AndAlso Not CheckSEntity.DimensionText.Contains(Math.Round(MeasureValue, 1)) Then
                            ResultString += "旋转标注尺寸" & CheckSEntity.DimensionText & "与实际尺寸不符!"
                        End If
                    End If
                End If
            ElseIf TypeOf DimE Is AlignedDimension Then
                Dim CheckSEntity As AlignedDimension = DimE
                If CheckSEntity.DimensionText <> "" Then
                    If Not CheckSEntity.DimensionText.Contains("<>") Then
                        Dim MeasureValue As Double = CheckSEntity.Measurement
                        If Not CheckSEntity.DimensionText.Contains(Math.Round(MeasureValue, 2)) AndAlso Not CheckSEntity.DimensionText.Contains(Math.Round(MeasureValue, 1)) Then
                            ResultString += "线性标注尺寸" & CheckSEntity.DimensionText & "与实际尺寸不符!"
                        End If
                    End If
                End If
            Else
            End If
        Next
        Return ResultString
    End Function

    ''' <summary>
    ''' Strips MText formatting codes and returns the plain text. Escaped braces and backslashes are
    ''' first swapped for control characters so that the removal steps cannot treat them as
    ''' formatting, and they are swapped back at the end. For example, "\A1;{\H0.7x;12}\P面积" first
    ''' loses its braces and "\P", then loses "\A1;" and "\H0.7x;", leaving "12面积".
    ''' </summary>
    Public Function MtextStringClearFormat(ByVal MTextString As String) As String

        Dim ResultString As String = MTextString

        ResultString = ReplaceByRegExp(ResultString, "\\{", Chr(1))    '用一不常用的符号记录转义符号\{

        ResultString = ReplaceByRegExp(ResultString, "\\}", Chr(2))    '用一不常用的符号记录转义符号\}

        ResultString = ReplaceByRegExp(ResultString, "\\\\", Chr(3))   '用一不常用的符号记录转义符号串中的反斜杠

        ' A stacked fraction "\S1^2;" or "\S1#2;" becomes "12", with the two parts joined without
        ' a separator. The next step handles other stack forms, so "\S1/2;" becomes "1/2".
        ResultString = ReplaceByRegExp(ResultString, "\\S([^;]*?)(\^|#)([^;]*?);", "$1$3") '分解堆叠的文本

        ResultString = ReplaceByRegExp(ResultString, "\\S([^;]*?);", "$1") '分解堆叠的文本

        ResultString = ReplaceByRegExp(ResultString, "(\\P|\\O|\\o|\\L|\\l|\{|\})", "") '删除特殊字符

        ' Any remaining backslash code up to its semicolon is removed. This step must come after
        ' the stack steps, because it would otherwise delete stacked text as a command.
        ResultString = ReplaceByRegExp(ResultString, "\\[^;]*?;", "")   '删除格式命令

        ResultString = ReplaceByRegExp(ResultString, "\x01", "{")       '还原转义符号\{

        ResultString = ReplaceByRegExp(ResultString, "\x02", "}")       '还原转义符号\}

        ResultString = ReplaceByRegExp(ResultString, "\x03", "\")       '还原反斜杠

        Return Trim(ResultString)      '删除开头和末尾的空格符号

    End Function
    ''' <summary>
    ''' TxtFind is a .NET regular expression compiled on every call, and TxtReplace may use $1-style
    ''' group references. Any Nothing argument returns Nothing. No return type is declared, so the
    ''' result is typed Object.
    ''' </summary>
    Public Function ReplaceByRegExp(ByVal Mystrig As String, ByVal TxtFind As String, ByVal TxtReplace As String)
        'TxtFind=搜索的内容

        'TxtReplace=需要替换为的内容

        If Mystrig Is Nothing OrElse TxtFind Is Nothing OrElse TxtReplace Is Nothing Then Return Nothing
        Dim reg As New Regex(TxtFind)
        Return reg.Replace(Mystrig, TxtReplace)
    End Function
    '价格项检测
    Public Function CheckPriceData(CAD As ZY_CAD) As String
        ' Checks the surface-treatment text and the two decorative-surface areas. Read failures
        ' are reported first. Only when every read succeeds are the areas compared with the number
        ' of decorative surfaces in CheckSevenEnt, and only when that passes are they checked
        ' against CADDic("ZC") according to the treatment text.
        Dim ResultString As String = ""

        Dim BMCL As String = Read_CAD_BMCL(CAD)
        If BMCL = "获取失败" Then
            ResultString += CAD.CADName & "表面处理获取失败!"
        End If
        Dim SJMJ As String = ""
        Dim JJMJ As String = ""
        Read_CAD_ZSMJ(CAD, JJMJ, SJMJ)
        Dim IsInfo As Boolean = False
        ' A lowercase "e" in CADEnt's name marks a drawing whose actual area is neither reported
        ' on failure nor compared. Read_CAD_BMCL also returns "" for such a drawing.
        If CAD.CADEnt.Name.Contains("e") Then IsInfo = True
        If IsInfo = False Then
            If SJMJ = "获取失败" Then
                ResultString += CAD.CADName & "装饰面实际面积获取失败!"
            End If
        End If
        If JJMJ = "获取失败" Then
            ResultString += CAD.CADName & "装饰面计价面积获取失败!"
        End If

        If ResultString = "" Then
            ' If there is exactly one surface entity and CAD_Entity_Type accepts it, both areas
            ' must equal ZC/1000 exactly; for example, ZC 250 requires 0.25. Several surfaces only
            ' require non-zero areas, and no surfaces require both areas to be 0.
            If CAD.CheckSevenEnt.Count > 0 Then
                If CAD.CheckSevenEnt.Count = 1 Then
                    Dim EName As String = ""
                    If CAD_Entity_Type(CAD.CheckSevenEnt(0), EName) Then
                        If IsInfo = False Then
                            If CDbl(SJMJ) <> CDbl(CAD.CADDic("ZC")) / 1000 Then
                                ResultString += CAD.CADName & "装饰面实际面积应为" & CDbl(CAD.CADDic("ZC")) / 1000 & "!"
                            End If
                        End If

                        If CDbl(JJMJ) <> CDbl(CAD.CADDic("ZC")) / 1000 Then
                            ResultString += CAD.CADName & "装饰面计价面积应为" & CDbl(CAD.CADDic("ZC")) / 1000 & "!"
                        End If

                    End If

                Else
                    If IsInfo = False Then
                        If CDbl(SJMJ) = 0 Then
                            ResultString += CAD.CADName & "有装饰面需要填写装饰面实际面积!"
                        End If

                    End If
                    If CDbl(JJMJ) = 0 Then
                        ResultString += CAD.CADName & "有装饰面需要填写装饰面计价面积!"
                    End If
                End If
            Else
                If CDbl(SJMJ) <> 0 Then
                    ResultString += CAD.CADName & "未检测到有效装饰面,装饰面实际面积应为0.000!"
                End If
                If CDbl(JJMJ) <> 0 Then
                    ResultString += CAD.CADName & "未检测到有效装饰面,装饰面计价面积应为0.000!"
                End If
            End If
        End If
        If ResultString = "" Then
            ' For treatments containing "喷涂" or "氟碳", the priced area must lie between 0.6×ZC/1000
            ' and ZC/1000, each bound rounded by DoubleDisplay to three places; with ZC 250 that
            ' range is 0.150 to 0.250. The comparison between SJMJ and JJMJ must also hold. Zero
            ' areas are errors in this branch.
            If BMCL.Contains("喷涂") OrElse BMCL.Contains("氟碳") Then
                If IsInfo = False Then
                    If CDbl(SJMJ) <> 0 AndAlso CDbl(JJMJ) <> 0 Then
                        If SJMJ <= JJMJ AndAlso CDbl(JJMJ) >= CDbl(DoubleDisplay(CDbl(CAD.CADDic("ZC")) / 1000 * 0.6, 3)) AndAlso CDbl(JJMJ) <= CDbl(DoubleDisplay(CDbl(CAD.CADDic("ZC")) / 1000, 3)) Then

                        Else
                            ResultString += CAD.CADName & "装饰面实际面积或者计价面积有误!"
                        End If
                    ElseIf CDbl(SJMJ) = 0 AndAlso CDbl(JJMJ) <> 0 Then
                        ResultString += CAD.CADName & "装饰面实际面积不能为零!"
                    ElseIf CDbl(SJMJ) <> 0 AndAlso CDbl(JJMJ) = 0 Then
                        ResultString += CAD.CADName & "装饰面计价面积不能为零!"
                    Else
                        ResultString += CAD.CADName & "装饰面实际和计价面积不能为零!"
                    End If
                Else
                    ' Drawings marked by "e" are checked only against the lower bound on the
                    ' priced area.
                    If CDbl(JJMJ) <> 0 Then
                        If CDbl(JJMJ) < CDbl(DoubleDisplay(CDbl(CAD.CADDic("ZC")) / 1000 * 0.6, 3)) Then
                            ResultString += CAD.CADName & "装饰面计价面积有误!"
                        End If
                    Else
                        ResultString += CAD.CADName & "装饰面计价面积不能为零!"
                    End If
                End If
            Else
                ' A "*" in the treatment text is accepted when some DBText or MText mentions both
                ' "表面处理" and "提供".
                If BMCL.Contains("*") Then
                    Dim TextEntity As List(Of Entity) = CAD.TextEnt
                    Dim RCD As Integer = TextEntity.Where(Function(ByVal value As Entity)
                                                              Dim ResultObjectId = ObjectId.Null
                                                              Dim ResultValueString As String = ""
                                                              If TypeOf value Is DBText Then
                                                                  Dim Ents As DBText = value
                                                                  ResultValueString = Ents.TextString
                                                              ElseIf TypeOf value Is MText Then
                                                                  Dim Ents As MText = value
                                                                  ResultValueString = Ents.Text
                                                              End If
                                                              If ResultValueString.Contains("表面处理") Then
                                                                  If ResultValueString.Contains("提供") Then
                                                                      ResultObjectId = value.ObjectId
                                                                  End If
                                                              End If
                                                              Return ResultObjectId <> ObjectId.Null
                                                          End Function).Count
                    If RCD = 0 Then
                        ResultString += CAD.CADName & "未填写表面处理!"
                    End If
                Else
                    ' Other treatments get the same range test, but only when both areas are
                    ' non-zero; zero areas pass.
                    If IsInfo = False Then
                        If CDbl(SJMJ) <> 0 AndAlso CDbl(JJMJ) <> 0 Then
                            If SJMJ <= JJMJ AndAlso CDbl(JJMJ) >= CDbl(DoubleDisplay(CDbl(CAD.CADDic("ZC")) / 1000 * 0.6, 3)) AndAlso CDbl(JJMJ) <= CDbl(DoubleDisplay(CDbl(CAD.CADDic("ZC")) / 1000, 3)) Then

                            Else
                                ResultString += CAD.CADName & "装饰面实际面积或计价面积有误!"
                            End If

                        End If
                    Else
                        If CDbl(JJMJ) <> 0 Then
                            If CDbl(JJMJ) < CDbl(DoubleDisplay(CDbl(CAD.CADDic("ZC")) / 1000 * 0.6, 3)) Then
                                ResultString += CAD.CADName & "装饰面计价面积有误!"
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return ResultString
    End Function
    '读装饰面实际面积及计价面积
    Public Sub Read_CAD_ZSMJ(CAD As ZY_CAD, Optional ByRef JJMJ As String = "", Optional ByRef SJMJ As String = "")
        ' Reads the decorative-area values beside a DBText containing "DECORATED AREA" or
        ' "装饰面计价面积". Results come back as text through the ByRef arguments: "0" for a "*"
        ' placeholder and the number otherwise. When the label or its values cannot be found
        ' uniquely, both arguments become "获取失败".
        Dim TextEntity As List(Of Entity) = CAD.TextEnt
        Dim Ents As List(Of Entity) = TextEntity.Where(Function(ByVal value As Entity)
                                                           Dim ResultObjectId = ObjectId.Null
                                                           If TypeOf value Is DBText Then
                                                               Dim Dbt As DBText = value
                                                               Dim ResultValueString As String = Dbt.TextString
                                                               If ResultValueString.Contains("DECORATED AREA") OrElse ResultValueString.Contains("装饰面计价面积") Then
                                                                   ResultObjectId = Dbt.ObjectId
                                                               End If
                                                           End If

                                                           Return ResultObjectId <> ObjectId.Null
                                                       End Function).ToList
        If Ents.Count = 1 Then
            Dim Txt As String = ""
            Dim CPt1 As Point3d
            Dim CPt2 As Point3d
            Dim CH As Double
            If TypeOf Ents(0) Is DBText Then
                Dim Dbt As DBText = Ents(0)
                Txt = Dbt.TextString
                CPt1 = MinPoint(Dbt)
                CPt2 = MaxPoint(Dbt)
                CH = Dbt.Height
            Else

            End If
            ' A label that also contains "实际装饰面面积" holds both values within its own span, so the
            ' window is the label shrunk by 1 horizontally and grown by 1 vertically. Otherwise
            ' the single value is searched from 5 left to 9 right of the label's right edge, so an
            ' edge at 200 searches X 195–209.
            If Txt.Contains("实际装饰面面积") Then
                CPt1 = New Point3d(CPt1.X + 1, CPt1.Y - 1, 0)
                CPt2 = New Point3d(CPt2.X - 1, CPt2.Y + 1, 0)
            Else
                CPt1 = New Point3d(CPt2.X - 5, CPt1.Y - 1, 0)
                CPt2 = New Point3d(CPt2.X + 9, CPt2.Y + 1, 0)
            End If

            Dim ZSMJTextEnt As List(Of Entity) = CAD.TextEnt.Where(Function(ByVal value As Entity)
                                                                       Dim ResultObjectId = ObjectId.Null

                                                                       If TypeOf value Is DBText AndAlso EntitySelecWindow(value, CPt1, CPt2) Then
                                                                           Dim Dbt As DBText = value
                                                                           ' A candidate must be numeric or contain "*", and
                                                                           ' its text height must be within 0.2 of the label's
                                                                           ' height. This keeps texts of other sizes inside the
                                                                           ' window from counting.
                                                                           If Abs(Dbt.Height - CH) <= 0.2 Then
                                                                               If Dbt.TextString.Contains("*") OrElse IsNumeric(Dbt.TextString) Then
                                                                                   ResultObjectId = Dbt.ObjectId
                                                                               End If
                                                                           End If
                                                                       End If
                                                                       Return ResultObjectId <> ObjectId.Null
                                                                   End Function).ToList
            If Txt.Contains("实际装饰面面积") Then
                ' The two values are sorted by left X: the left one is the actual area and the
                ' right one the priced area. CDbl followed by assignment to a String turns "0.250"
                ' into "0.25".
                If ZSMJTextEnt.Count = 2 Then
                    ZSMJTextEnt.Sort(Function(X As DBText, Y As DBText) MinPoint(X).X.CompareTo(MinPoint(Y).X))
                    Dim ZSMJTExtDB As DBText = ZSMJTextEnt(0)
                    If ZSMJTExtDB.TextString.Contains("*") Then
                        SJMJ = "0"
                    Else
                        SJMJ = CDbl(ZSMJTExtDB.TextString)
                    End If
                    ZSMJTExtDB = ZSMJTextEnt(1)
                    If ZSMJTExtDB.TextString.Contains("*") Then
                        JJMJ = "0"
                    Else
                        JJMJ = CDbl(ZSMJTExtDB.TextString)
                    End If
                Else
                    SJMJ = "获取失败"
                    JJMJ = "获取失败"
                End If
            Else
                ' With a single value, the actual area is set to "0" and the priced area is that
                ' value with spaces removed.
                If ZSMJTextEnt.Count = 1 Then
                    Dim ZSMJTExtDB As DBText = ZSMJTextEnt(0)
                    If ZSMJTExtDB.TextString.Contains("*") Then
                        SJMJ = "0"
                        JJMJ = "0"
                    Else
                        SJMJ = "0"
                        JJMJ = Replace(ZSMJTExtDB.TextString, " ", "")
                    End If
                Else
                    SJMJ = "获取失败"
                    JJMJ = "获取失败"
                End If
            End If
        Else
            SJMJ = "获取失败"
            JJMJ = "获取失败"
        End If

    End Sub
    '读表面处理
    Public Function Read_CAD_BMCL(CAD As ZY_CAD) As String
        ' Returns the surface-treatment text next to a label containing "表面处理是" whose first
        ' character is numeric, such as "3.表面处理是", with spaces removed. The window runs from the
        ' label's left edge to 50 past its right edge, with 1 of margin above and below, and must
        ' hold exactly one text; otherwise the result is "获取失败".
        Dim ResultString As String = ""

        If CAD.CADEnt.Name.Contains("e") Then Return ""
        Dim TextEntity As List(Of Entity) = CAD.TextEnt
        Dim Ents As List(Of Entity) = TextEntity.Where(Function(ByVal value As Entity)
                                                           Dim ResultObjectId = ObjectId.Null
                                                           If TypeOf value Is DBText Then
                                                               Dim Dbt As DBText = value
                                                               If Dbt.TextString.Contains("表面处理是") Then
                                                                   If IsNumeric(Mid(Dbt.TextString, 1, 1)) Then
                                                                       ResultObjectId = Dbt.ObjectId
                                                                   End If
                                                               End If
                                                           End If
                                                           Return ResultObjectId <> ObjectId.Null
                                                       End Function).ToList
        If Ents.Count = 1 Then
            Dim CPt1 As Point3d = MinPoint(Ents(0))
            Dim CPt2 As Point3d = MaxPoint(Ents(0))
            CPt1 = New Point3d(CPt1.X, CPt1.Y - 1, 0)
            CPt2 = New Point3d(CPt2.X + 50, CPt2.Y + 1, 0)
            Dim BMCLTEE As List(Of Entity) = CAD.TextEnt.Where(Function(ByVal value As Entity)
                                                                   Dim ResultObjectId = ObjectId.Null

                                                                   If EntitySelecWindow(value, CPt1, CPt2) = True Then
                                                                       ResultObjectId = value.ObjectId
                                                                   End If
                                                                   Return ResultObjectId <> ObjectId.Null
                                                               End Function).ToList
            If BMCLTEE.Count = 1 Then
                If TypeOf BMCLTEE(0) Is DBText Then
                    Dim BMCLTEEDBT As DBText = BMCLTEE(0)
                    ResultString = BMCLTEEDBT.TextString
                ElseIf TypeOf BMCLTEE(0) Is MText Then
                    Dim BMCLTEEDBT As MText = BMCLTEE(0)
                    ResultString = BMCLTEEDBT.Text
                End If
            Else
                ResultString = "获取失败"
            End If
        Else
            ResultString = "获取失败"
        End If

        Return Replace(ResultString, " ", "")
    End Function

    Public Function Read_CAD_Subnumber(CAD As ZY_CAD) As String
        ' Reads the sub-number list beside a text that contains the drawing's name and an "=". It
        ' uses a crossing window from 0.5 to 35 past that text's right edge, extending 7 above and
        ' below. Two to four crossing texts are required, including ones that hold only "+". Each
        ' text has "+" and spaces removed, empty ones are dropped, and the rest are sorted in
        ' descending order and joined with "+": texts "K1", "+" and "K2" give "K2+K1". Every other
        ' case returns "".
        Dim ResultString As String = ""
        Dim CADNAME As String = CAD.CADName
        Dim TextEntity As List(Of Entity) = CAD.TextEnt
        Dim Ents As List(Of Entity) = TextEntity.Where(Function(ByVal value As Entity)
                                                           Dim ResultObjectId = ObjectId.Null
                                                           If TypeOf value Is DBText Then
                                                               Dim Dbt As DBText = value
                                                               ' Matching is done on the upper-cased text. No such
                                                               ' text, or more than one, leads to "".
                                                               If Dbt.TextString.ToUpper.Contains(CADNAME) Then
                                                                   If Dbt.TextString.ToUpper.Contains("=") Then
                                                                       ResultObjectId = Dbt.ObjectId
                                                                   End If
                                                               End If
                                                           ElseIf TypeOf value Is MText Then
                                                               Dim Mt As MText = value
                                                               If Mt.Text.ToUpper.Contains(CADNAME) Then
                                                                   If Mt.Text.ToUpper.Contains("=") Then
                                                                       ResultObjectId = Mt.ObjectId
                                                                   End If
                                                               End If
                                                           End If
                                                           Return ResultObjectId <> ObjectId.Null
                                                       End Function).ToList
        If Ents.Count = 1 Then
            Dim SCPt1 As Point3d = MinPoint(Ents(0))
            Dim SCPt2 As Point3d = MaxPoint(Ents(0))
            SCPt1 = New Point3d(SCPt2.X + 0.5, SCPt1.Y - 7, 0)
            SCPt2 = New Point3d(SCPt2.X + 35, SCPt2.Y + 7, 0)
            Dim BDCGDBFENGBIAO As List(Of Entity) = CAD.TextEnt.Where(Function(ByVal value As Entity)
                                                                          Return EntitySelectCrossingWindow(value, SCPt1, SCPt2)
                                                                      End Function).ToList
            If BDCGDBFENGBIAO.Count > 1 Then
                If BDCGDBFENGBIAO.Count <= 4 Then
                    Dim CAdSubnumberList As New List(Of String)
                    For Each BDCGDBENT As Entity In BDCGDBFENGBIAO
                        If TypeOf BDCGDBENT Is DBText Then
                            Dim BDCGDBDBT As DBText = BDCGDBENT
                            If Replace(Replace(BDCGDBDBT.TextString, "+", ""), " ", "") <> "" Then
                                CAdSubnumberList.Add(Replace(Replace(BDCGDBDBT.TextString, "+", ""), " ", ""))
                            End If
                        ElseIf TypeOf BDCGDBENT Is MText Then
                            Dim BDCGDBMT As MText = BDCGDBENT
                            If Replace(Replace(BDCGDBMT.Text, "+", ""), " ", "") <> "" Then
                                CAdSubnumberList.Add(Replace(Replace(BDCGDBMT.Text, "+", ""), " ", ""))
                            End If
                        Else

                        End If

                    Next
                    CAdSubnumberList.Sort(Function(x, y) y.CompareTo(x))
                    For index As Integer = 0 To CAdSubnumberList.Count - 1
                        If index = 0 Then
                            ResultString = CAdSubnumberList(index)
                        Else
                            ResultString += "+" & CAdSubnumberList(index)
                        End If
                    Next
                End If

            End If
        End If

        Return ResultString
    End Function
    '检查CAD文件名是否为左右关系
    Public Function IsZYGRileName(CADFileName As String, DrawingName As String) As Boolean
        ' Equal names pass. Otherwise each character of CADFileName removes its first
        ' case-insensitive occurrence from DrawingName, and a leftover of one to four characters
        ' containing A, B, C or D passes. For example, "K100" with "K100A" leaves "A" and passes,
        ' "K100E" leaves "E" and fails, and "K10" leaves nothing and fails.
        Dim ResultBoolean As Boolean = False
        If CADFileName = DrawingName Then
            ResultBoolean = True
            Return ResultBoolean
        End If

        ' Characters are removed wherever they occur, not only as a prefix, so "100KA" checked
        ' against "K100" also leaves "A".
        For Each CADNUM As String In CADFileName
            If Len(DrawingName) > 0 Then
                DrawingName = Replace(DrawingName, CADNUM, "", 1, 1, CompareMethod.Text)
            End If

        Next
        If Len(DrawingName) < 1 Then

        Else
            If Len(DrawingName) > 4 Then
                Return ResultBoolean
            End If
            If DrawingName.ToUpper.Contains("A") OrElse DrawingName.ToUpper.Contains("B") OrElse DrawingName.ToUpper.Contains("C") OrElse DrawingName.ToUpper.Contains("D") Then
                ResultBoolean = True
                Return ResultBoolean
            Else
                Return ResultBoolean
            End If
        End If
        Return ResultBoolean
    End Function
    '读胶条编号
    Public Function Read_CAD_EPDMNO(CAD As ZY_CAD) As String
        ' Finds the EPDM number text. With spaces removed and in upper case, it must contain
        ' "ZALRIZA" and "JT", must not contain the drawing's own name, and must not appear inside
        ' the sub-number string. Exactly one match returns its original text with spaces and case
        ' unchanged; no match or several matches return "".
        Dim EPDMNO As String = ""
        ' The sub-number string is read first so that texts already part of that list are excluded
        ' from the match.
        Dim SubNumString As String = Read_CAD_Subnumber(CAD)
        Dim FJJEntity As List(Of Entity) = CAD.TextEnt.Where(Function(ByVal value As Entity)
                                                                 Dim ResultObjectId = ObjectId.Null
                                                                 Dim ResultValueString As String = ""
                                                                 If TypeOf value Is DBText Then
                                                                     Dim Ents As DBText = value
                                                                     ResultValueString = Ents.TextString
                                                                     ResultValueString = Replace(ResultValueString, " ", "").ToUpper
                                                                     If ResultValueString.Contains("ZALRIZA") AndAlso ResultValueString.Contains("JT") Then
                                                                         If Not ResultValueString.Contains((CAD.CADName)) Then
                                                                             If Not SubNumString.Contains(ResultValueString) Then
                                                                                 ResultObjectId = value.ObjectId
                                                                             End If
                                                                         End If
                                                                     End If
                                                                 ElseIf TypeOf value Is MText Then
                                                                     Dim Ents As MText = value
                                                                     ResultValueString = Ents.Text
                                                                     ResultValueString = Replace(ResultValueString, " ", "").ToUpper
                                                                     If ResultValueString.Contains("ZALRIZA") AndAlso ResultValueString.Contains("JT") Then
                                                                         If Not ResultValueString.Contains((CAD.CADName)) Then
                                                                             If Not SubNumString.Contains(ResultValueString) Then
                                                                                 ResultObjectId = value.ObjectId
                                                                             End If
                                                                         End If
                                                                     End If
                                                                 End If
                                                                 Return ResultObjectId <> ObjectId.Null
                                                             End Function).ToList
        If FJJEntity.Count = 1 Then
            If TypeOf FJJEntity(0) Is DBText Then
                Dim FJJDBT As DBText = FJJEntity(0)
                EPDMNO = FJJDBT.TextString

            ElseIf TypeOf FJJEntity(0) Is MText Then
                Dim FJJMT As MText = FJJEntity(0)
                EPDMNO = FJJMT.Text

            End If

        Else

        End If
        Return EPDMNO
    End Function

    ''' <summary>
    ''' Returns True at the first drawing with entities that is either a main drawing or has a
    ''' largest entity for which EntityGRSign holds. Drawings with an empty CheckEnt are skipped,
    ''' and an empty list gives False. Unlike the other callers here, it passes a scale of 1 rather
    ''' than 1/BL.
    ''' </summary>
    Public Function DrawingGR(ZYDrawing As List(Of ZY_CAD)) As Boolean
        Dim GRSign As Boolean = False
        For Each GRCAD As ZY_CAD In ZYDrawing
            If GRCAD.CheckEnt.Count > 0 Then
                GRSign = GeReMainID(GRCAD)
                If GRSign = False Then
                    Dim GRCADEnt As Entity = MaxEntity(GRCAD.CheckEnt)
                    GRSign = 图形特征识别.EntityGRSign(GRCADEnt, 1)
                End If
                If GRSign = True Then
                    Exit For
                End If
            End If
        Next
        Return GRSign
    End Function
    ''' <summary>
    ''' A drawing counts as the main drawing when any DBText contains one of the four before/after
    ''' weight labels; MText is not searched. ZY_Drawing_Check and CheckCAD choose their paths from
    ''' this result.
    ''' </summary>
    Public Function GeReMainID(CAD As ZY_CAD) As Boolean
        Dim ResultBoolean As Boolean = False
        Dim TextEntity As List(Of Entity) = CAD.TextEnt
        Dim CountInteger As Integer = TextEntity.Where(Function(ByVal value As Entity)
                                                           Dim ResultObjectId = ObjectId.Null
                                                           If TypeOf value Is DBText Then
                                                               Dim Ents As DBText = value
                                                               If Ents.TextString.Contains("穿胶前米重") OrElse Ents.TextString.Contains("穿胶后米重") OrElse Ents.TextString.Contains("穿胶前重量") OrElse Ents.TextString.Contains("穿胶后重量") Then
                                                                   ResultObjectId = value.ObjectId
                                                               End If
                                                           End If
                                                           Return ResultObjectId <> ObjectId.Null
                                                       End Function).Count
        If CountInteger > 0 Then ResultBoolean = True

        Return ResultBoolean
    End Function
    '检测单张CAD密度
    Public Function CheckMD(ByVal Cad As ZY_CAD, LB As String, ByRef Msg As String) As Double
        ' Returns the density stored as the name of CADEnt's single hyperlink, made positive, and
        ' appends any messages to Msg. With no hyperlink or several it returns 0 silently, while a
        ' non-numeric name returns 0 with a message. A density outside 2.7 to 2.75 inclusive is
        ' reported but still returned.
        Dim MDValue As Double
        If Cad.CADEnt.Hyperlinks.Count = 1 Then
            If IsNumeric(Cad.CADEnt.Hyperlinks(0).Name) Then
                MDValue = Math.Abs(CDbl(Cad.CADEnt.Hyperlinks(0).Name))
                ' CheckCAD returns before calling here when LB contains "胶条", so when called from
                ' there this test always passes.
                If Not LB.Contains("胶条") Then
                    If MDValue < 2.7 Then
                        Msg += Cad.CADName & "线密度(" & MDValue & ")低于2.7!"
                    ElseIf MDValue > 2.75 Then
                        Msg += Cad.CADName & "线密度(" & MDValue & ")大于2.75!"
                    Else
                        ' A density in range must match a note. Exactly one text containing "计算"
                        ' or "密度" with a non-zero GetNumber gives the stated density, and the
                        ' hyperlink value must equal it exactly. With no such note, or more than
                        ' one, only 2.71 is accepted.
                        Dim CADMDTextEnt As List(Of Entity) = Cad.TextEnt.Where(Function(ByVal value As Entity)
                                                                                    Dim ResultObjectId = ObjectId.Null
                                                                                    If TypeOf value Is MText Then
                                                                                        Dim Dbt As MText = value
                                                                                        If Dbt.Text.Contains("计算") OrElse Dbt.Text.Contains("密度") Then
                                                                                            If GetNumber(Dbt.Text) <> 0 Then

                                                                                                ResultObjectId = value.ObjectId

                                                                                            End If
                                                                                        End If
                                                                                    ElseIf TypeOf value Is DBText Then
                                                                                        Dim Dbt As DBText = value
                                                                                        If Dbt.TextString.Contains("计算") OrElse Dbt.TextString.Contains("密度") Then
                                                                                            If GetNumber(Dbt.TextString) <> 0 Then
                                                                                                ResultObjectId = value.ObjectId
                                                                                            End If
                                                                                        End If
                                                                                    End If

                                                                                    Return ResultObjectId <> ObjectId.Null
                                                                                End Function).ToList
                        Dim GetMD As Double
                        Dim GetRInformation As String
                        If CADMDTextEnt.Count = 1 Then
                            If TypeOf CADMDTextEnt(0) Is DBText Then
                                Dim Dbt As DBText = CADMDTextEnt(0)
                                GetRInformation = Dbt.TextString
                            ElseIf TypeOf CADMDTextEnt(0) Is MText Then
                                Dim Dbt As MText = CADMDTextEnt(0)
                                GetRInformation = Dbt.Text
                            End If
                            GetMD = GetNumber(GetRInformation)
                        End If
                        If GetMD = 0 Then
                            If MDValue <> 2.71 Then
                                Msg += Cad.CADName & "未注明图纸计算密度" & MDValue & "!"
                            End If
                        Else
                            If MDValue <> GetMD Then
                                Msg += Cad.CADName & "实际密度" & MDValue & "与图纸注明密度" & GetMD & "不一样!"
                            End If
                        End If
                    End If
                End If
            Else
                Msg += Cad.CADName & "密度检测失败!"
            End If
        End If
        Return MDValue
    End Function
    Public Function CheckEntdata(CAD As ZY_CAD, MD As Double) As String
        ' Recomputes area, WD, ZC and weight from the geometry and compares each with CADDic,
        ' collecting every mismatch instead of stopping at the first. It also moves duplicate
        ' entities to layer "0" and, for a clean drawing where EntityGRSign holds, records the
        ' drawing's weight in ZYZLDic.
        Dim MaxArea As Double
        Dim MJJD As Double
        Dim ZLJD As Double
        Dim BLValue As Double
        Dim Sring As String = ""

        If CAD.CADDic.ContainsKey("BL") Then
            BLValue = CDbl(CAD.CADDic("BL"))
            ' A scale of 0 is reported immediately, because every size below is multiplied by it.
            If BLValue = 0 Then
                Return CAD.CADName & "比列（" & BLValue & ")错误！"
            End If
        Else
            Return CAD.CADName & "未检测到比列数据!"
        End If
        ' Rounding digits come from the first hyperlink: Description gives them for area and
        ' SubLocation for weight, and Name must be positive. A zero or negative Name ends the
        ' check with "". Without a hyperlink the digits come from My.Settings and a message notes
        ' manual data. From CheckCAD this branch is reached only with CheckKey set, because
        ' CheckMD returns 0 when there is no hyperlink.
        If CAD.CADEnt.Hyperlinks.Count >= 1 Then
            If CDbl(CAD.CADEnt.Hyperlinks(0).Name) > 0 Then
                MJJD = CDbl(CAD.CADEnt.Hyperlinks(0).Description)
                ZLJD = CDbl(CAD.CADEnt.Hyperlinks(0).SubLocation)
            Else
                Return ""
            End If
        Else
            Sring = CAD.CADName & "图纸数据为人工计算,需确保数据准确！"
            MJJD = My.Settings.面积精度
            ZLJD = My.Settings.重量精度
        End If

        ' Area uses all distinct sections, while WD and ZC use only the largest entity. Area
        ' scales by BL twice, so 25 drawing units at BL 2 become 100.
        Dim EnTlist As List(Of Entity) = 常用已封装函数.ListRemoveRepeatEntity(CAD.CheckEnt)
        Dim GetMaxEntity As Entity = MaxEntity(EnTlist)
        If CAD.CADDic.ContainsKey("MJ") Then
            If CAD.CADDic("MJ") = "" Then
                Sring += CAD.CADName & "未检测到面积数据!"
            Else
                MaxArea = ZY_Round(ListArea(EnTlist, 1) * BLValue * BLValue, CInt(MJJD))
                If MaxArea <> CAD.CADDic("MJ") Then
                    Sring += CAD.CADName & "面积不对!"
                End If

            End If

        Else
            Sring += CAD.CADName & "未检测到面积数据!"
        End If

        If CAD.CADDic.ContainsKey("WD") Then
            If CAD.CADDic("WD") = "" Then
                Sring += CAD.CADName & "未检测到外接圆数据!"
            Else
                ' The WD and ZC rounding digits come from My.Settings even when a hyperlink
                ' exists.
                Dim MaxWDD As Double = ZY_Round(EntityMinD(GetMaxEntity, False) * BLValue, My.Settings.直径精度)
                If MaxWDD <> CAD.CADDic("WD") Then
                    Sring += CAD.CADName & "外接圆不对!"
                End If

            End If
        Else
            Sring += CAD.CADName & "未检测到外接圆数据!"
        End If

        If CAD.CADDic.ContainsKey("ZC") Then
            If CAD.CADDic("ZC") = "" Then
                Sring += CAD.CADName & "未检测到外周长数据!"
            Else
                Dim MAXZC As Double = ZY_Round(EntityLength(GetMaxEntity) * BLValue, My.Settings.周长精度)
                If MAXZC <> CAD.CADDic("ZC") Then
                    Sring += CAD.CADName & "外周长不对!"
                End If

            End If
        Else
            Sring += CAD.CADName & "未检测到外周长数据!"
        End If

        If CAD.CADDic.ContainsKey("ZL") Then
            If CAD.CADDic("ZL") = "" Then
                Sring += CAD.CADName & "未检测到重量数据!"
            Else
                ' Weight is area × density / 1000, so an area of 500 at density 2.71 gives 1.355
                ' before rounding. MaxArea stays 0 when the "MJ" entry is missing or empty, and
                ' the expected weight is then 0.
                Dim MAXZl As Double = ZY_Round(MaxArea * MD / 1000, CInt(ZLJD))
                If MAXZl <> CAD.CADDic("ZL") Then
                    Sring += CAD.CADName & "重量不对(重量应为:" & MAXZl & "kg/m,检测到" & CAD.CheckEnt.Count & "个截面)!"
                End If

            End If
        Else
            Sring += CAD.CADName & "未检测到重量数据!"
        End If
        ' Each entity that ListRemoveRepeatEntity dropped is passed to ChangeLayer with "0", and
        ' the message reports it. The returned text is therefore non-empty, so the ZYZLDic step
        ' below is skipped.
        If EnTlist.Count <> CAD.CheckEnt.Count Then
            Dim FindRNum As Entity
            For Each FindRNum In CAD.CheckEnt
                If Not EnTlist.Contains(FindRNum) Then
                    ChangeLayer(FindRNum, "0")
                End If
            Next
            Sring += CAD.CADName & "存在重复图元,已将重复图元改为0图层!"
        End If
        If Sring = "" Then
            Dim GRSign As Boolean = 图形特征识别.EntityGRSign(GetMaxEntity, 1 / CAD.CADDic("BL"))
            If GRSign = True Then
                ' ZYZLDic maps a drawing name to its weight text, and the first value recorded for
                ' a name is kept. CheckCAD reads it when summing sub-number weights for a main
                ' drawing.
                If ZYZLDic Is Nothing Then
                    ZYZLDic = New Dictionary(Of String, String) From {{CAD.CADName, CAD.CADDic("ZL")}}
                Else
                    If Not ZYZLDic.ContainsKey(CAD.CADName) Then
                        ZYZLDic.Add(CAD.CADName, CAD.CADDic("ZL"))
                    End If
                End If
            End If
        End If
        '验证平模
        Dim MouldType As String = ListMouldType(EnTlist)
        ' A "平模" result from ListMouldType together with a non-empty KHD entry is reported.
        If MouldType = "平模" Then
            If CAD.CADDic.ContainsKey("KHD") AndAlso CAD.CADDic("KHD") <> Nothing Then
                Sring += CAD.CADName & "平面模无空心壁厚!"
            End If
        End If

        Return Sring
    End Function
End Module
