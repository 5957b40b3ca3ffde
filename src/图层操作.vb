' Registers short AutoCAD commands that pass through to the built-in dimension commands, run an
' update routine, and work with layers named "0" to "8". Three numbered command families call
' private helpers: one moves entities onto a layer and resets their display properties to ByLayer,
' one switches a layer on or off, and one makes a layer current. Each helper checks the layer
' table and, if the named layer is missing, calls ZY_ADDLayer to create it before looking the name
' up again. ZY_ADDLayer sets colour, lineweight and linetype by layer name. The three callers
' catch errors and show them in a message box, and any exception raised while creating a layer
' reaches that same handler.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports ZY_Function

''' <summary>
''' Holds only command entry points and their private helpers, with no fields, so each command works
''' on whatever drawing is active when it runs.
''' </summary>
Public Class 图层操作  '类开始

    '标准命令区

    <CommandMethod("D")>
    Sub D()

        ' Editor.Command sends the command name as if it were typed, so the built-in linear
        ' dimension command takes over and prompts for its points; DF, DR, DD and DE below work
        ' the same way for their own dimension types.
        Core.Application.DocumentManager.MdiActiveDocument.Editor.Command("dimlinear")

    End Sub
    <CommandMethod("DF")>
    Sub DF()

        Core.Application.DocumentManager.MdiActiveDocument.Editor.Command("dimaligned")

    End Sub
    <CommandMethod("DR")>
    Sub DR()

        Core.Application.DocumentManager.MdiActiveDocument.Editor.Command("dimradius")

    End Sub
    <CommandMethod("DD")>
    Sub DD()

        Core.Application.DocumentManager.MdiActiveDocument.Editor.Command("dimdiameter")

    End Sub
    <CommandMethod("DE")>
    Sub DE()

        Core.Application.DocumentManager.MdiActiveDocument.Editor.Command("dimangular")

    End Sub
    <CommandMethod("UPDATE")>
    Sub UPDATE()
        ' AutoUpDate comes from the imported ZY_Function namespace, and the value 1 is passed to
        ' it unchanged.
        AutoUpDate(1)
    End Sub

    '图层操作

    <CommandMethod("_0", CommandFlags.Redraw)>
    Sub _0()
        ' In the _N family the command name carries the target layer name, so _3 puts the chosen
        ' entities on layer "3". Only this family sets CommandFlags.Redraw, and only its helper
        ' reads a preselected set through SelectImplied.
        ZY_ChangeLayer("0")
    End Sub
    <CommandMethod("_1", CommandFlags.Redraw)>
    Sub _1()
        ZY_ChangeLayer("1")
    End Sub
    <CommandMethod("_2", CommandFlags.Redraw)>
    Sub _2()
        ZY_ChangeLayer("2")
    End Sub
    <CommandMethod("_3", CommandFlags.Redraw)>
    Sub _3()
        ZY_ChangeLayer("3")
    End Sub
    <CommandMethod("_4", CommandFlags.Redraw)>
    Sub _4()
        ZY_ChangeLayer("4")
    End Sub
    <CommandMethod("_5", CommandFlags.Redraw)>
    Sub _5()
        ZY_ChangeLayer("5")
    End Sub
    <CommandMethod("_6", CommandFlags.Redraw)>
    Sub _6()
        ZY_ChangeLayer("6")
    End Sub
    <CommandMethod("_7", CommandFlags.Redraw)>
    Sub _7()
        ZY_ChangeLayer("7")
    End Sub
    <CommandMethod("_8", CommandFlags.Redraw)>
    Sub _8()
        ZY_ChangeLayer("8")
    End Sub

    <CommandMethod("_00")>
    Sub _00()
        ' In the _NN family, running _11 twice turns layer "1" off and then back on.
        ZY_OnOffLayer("0")
    End Sub
    <CommandMethod("_11")>
    Sub _11()
        ZY_OnOffLayer("1")
    End Sub
    <CommandMethod("_22")>
    Sub _22()
        ZY_OnOffLayer("2")
    End Sub
    <CommandMethod("_33")>
    Sub _33()
        ZY_OnOffLayer("3")
    End Sub
    <CommandMethod("_44")>
    Sub _44()
        ZY_OnOffLayer("4")
    End Sub
    <CommandMethod("_55")>
    Sub _55()
        ZY_OnOffLayer("5")
    End Sub
    <CommandMethod("_66")>
    Sub _66()
        ZY_OnOffLayer("6")
    End Sub
    <CommandMethod("_77")>
    Sub _77()
        ZY_OnOffLayer("7")
    End Sub
    <CommandMethod("_88")>
    Sub _88()
        ZY_OnOffLayer("8")
    End Sub


    <CommandMethod("_000")>
    Sub _000()
        ' In the _NNN family, _555 makes layer "5" current and creates it first if the drawing
        ' lacks it.
        ZY_SetCurrentLayer("0")
    End Sub
    <CommandMethod("_111")>
    Sub _111()
        ZY_SetCurrentLayer("1")
    End Sub
    <CommandMethod("_222")>
    Sub _222()
        ZY_SetCurrentLayer("2")
    End Sub
    <CommandMethod("_333")>
    Sub _333()
        ZY_SetCurrentLayer("3")
    End Sub
    <CommandMethod("_444")>
    Sub _444()
        ZY_SetCurrentLayer("4")
    End Sub
    <CommandMethod("_555")>
    Sub _555()
        ZY_SetCurrentLayer("5")
    End Sub
    <CommandMethod("_666")>
    Sub _666()
        ZY_SetCurrentLayer("6")
    End Sub
    <CommandMethod("_777")>
    Sub _777()
        ZY_SetCurrentLayer("7")
    End Sub
    <CommandMethod("_888")>
    Sub _888()
        ZY_SetCurrentLayer("8")
    End Sub

    ''' <summary>
    ''' Makes the named layer the drawing's current layer, so new entities are drawn on it.
    ''' </summary>
    Private Sub ZY_SetCurrentLayer(LayerName As String)
        Try
            Dim CurDb As Database = HostApplicationServices.WorkingDatabase
            Using Trans As Transaction = CurDb.TransactionManager.StartTransaction
                Dim LayerTb As LayerTable = Trans.GetObject(CurDb.LayerTableId, OpenMode.ForWrite)
                If LayerTb.Has(LayerName) = False Then
                    ' ZY_ADDLayer starts its own transaction while this one is still open, so that
                    ' transaction is nested, and its commit makes the new record visible to the
                    ' lookup below.
                    ZY_ADDLayer(LayerName)
                End If
                ' The indexer would fail on a missing name, which is why creation must come first.
                Dim layerId As ObjectId = LayerTb(LayerName)
                ' Skips the assignment when the layer is already current, so running the command
                ' again changes nothing.
                If CurDb.Clayer <> layerId Then
                    CurDb.Clayer = layerId
                End If
                Trans.Commit()
            End Using

            ' Reached only after a successful commit; any exception skips to the message box
            ' instead.
            CAD_MSG("*操作已完成*")

        Catch ex As Exception
            MsgBox(ex.Message, , "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Flips the On/Off state of the named layer. A missing layer is created first and then turned
    ''' off on the same run, because a new record starts switched on.
    ''' </summary>
    Private Sub ZY_OnOffLayer(LayerName As String)
        Try
            Dim CurDb As Database = HostApplicationServices.WorkingDatabase
            Using Trans As Transaction = CurDb.TransactionManager.StartTransaction
                Dim LayerTb As LayerTable = Trans.GetObject(CurDb.LayerTableId, OpenMode.ForWrite)
                If LayerTb.Has(LayerName) = False Then
                    ZY_ADDLayer(LayerName)
                End If

                ' ObjectId.GetObject opens the record through the top transaction, which here is
                ' Trans, so the change is committed with it.
                Dim layerTr As LayerTableRecord = LayerTb(LayerName).GetObject(OpenMode.ForWrite)
                If layerTr.IsOff = True Then
                    layerTr.IsOff = False
                Else
                    layerTr.IsOff = True
                End If

                Trans.Commit()
            End Using

            CAD_MSG("*操作已完成*")

        Catch ex As Exception
            MsgBox(ex.Message, , "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Puts entities on the named layer and resets colour, linetype and lineweight to ByLayer, plus
    ''' linetype scale to 1.0, so the entities take their look from the layer. A preselected set is
    ''' used if there is one; otherwise the user is prompted.
    ''' </summary>
    Private Sub ZY_ChangeLayer(LayerName As String)
        Try
            Dim CurDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim CurDb As Database = CurDoc.Database
            Dim CurEd As Editor = CurDoc.Editor

            Using CurTrans As Transaction = CurDb.TransactionManager.StartTransaction

                ' SelectImplied returns the entities picked before the command started and gives a
                ' status other than OK when there are none.
                Dim selset1 As PromptSelectionResult = CurEd.SelectImplied()

                If selset1.Status = PromptStatus.OK Then
                    Dim ids As SelectionSet = selset1.Value

                    ' The layer must exist before the loop, because setting Entity.Layer to a name
                    ' that is not in the table fails.
                    Dim LayerTb As LayerTable = CurTrans.GetObject(CurDb.LayerTableId, OpenMode.ForWrite)
                    If LayerTb.Has(LayerName) = False Then
                        ZY_ADDLayer(LayerName)
                    End If
                    For Each id As SelectedObject In ids
                        Dim obj As Entity = CurTrans.GetObject(id.ObjectId, OpenMode.ForWrite)
                        obj.Layer = LayerName
                        ' Colour index 256 is AutoCAD's ByLayer colour, so the entity shows the
                        ' colour of its new layer.
                        obj.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 256)
                        obj.Linetype = "ByLayer"
                        obj.LineWeight = LineWeight.ByLayer
                        ' Writes the scale only when it differs from 1.0, so entities that already
                        ' have scale 1.0 are left alone.
                        If obj.LinetypeScale <> 1.0 Then
                            obj.LinetypeScale = 1.0
                        End If
                    Next
                    CAD_MSG("*操作已完成*")
                Else
                    ' Prompts only when nothing was preselected. If the user cancels, nothing is
                    ' changed and no message is printed, but the empty transaction still commits.
                    Dim selset As PromptSelectionResult = CurEd.GetSelection()
                    If selset.Status = PromptStatus.OK Then
                        Dim ids As SelectionSet = selset.Value

                        Dim LayerTb As LayerTable = CurTrans.GetObject(CurDb.LayerTableId, OpenMode.ForWrite)
                        If LayerTb.Has(LayerName) = False Then
                            ZY_ADDLayer(LayerName)
                        End If
                        For Each id As SelectedObject In ids
                            Dim obj As Entity = CurTrans.GetObject(id.ObjectId, OpenMode.ForWrite)
                            obj.Layer = LayerName
                            obj.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 256)
                            obj.Linetype = "ByLayer"
                            obj.LineWeight = LineWeight.ByLayer
                            If obj.LinetypeScale <> 1.0 Then
                                obj.LinetypeScale = 1.0
                            End If
                        Next

                        CAD_MSG("*操作已完成*")
                    End If
                End If

                ' One commit covers both branches, so all entities in the set are changed
                ' together, or none are if an exception occurs first.
                CurTrans.Commit()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, , "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Creates a layer record whose properties depend on its name. Names "1", "3", "4" and "8" get
    ''' fixed colour indices, and "1" and "3" also get a lineweight. Names "5", "6" and "7" get a
    ''' linetype loaded from acad.lin plus a colour. Any other name gets default settings. Callers
    ''' check Has first, because adding a name that already exists throws an error.
    ''' </summary>
    Private Sub ZY_ADDLayer(Name As String)
        Dim CurDb As Database = HostApplicationServices.WorkingDatabase
        Using CurTrans As Transaction = CurDb.TransactionManager.StartTransaction

            Dim acLyrTbl As LayerTable

            acLyrTbl = CurTrans.GetObject(CurDb.LayerTableId,
                                      OpenMode.ForRead)

            Dim acLtyTbl As LinetypeTable = CurTrans.GetObject(CurDb.LinetypeTableId,
                                            OpenMode.ForRead)

            ' 创建一个新层表记录
            Dim acLyrTblRec As LayerTableRecord = New LayerTableRecord()

            ' 指定层的名

            acLyrTblRec.Name = Name
            With acLyrTblRec
                If Name = "1" Then
                    .LineWeight = LineWeight.LineWeight040
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 4)
                ElseIf Name = "3" Then
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 2)
                    .LineWeight = LineWeight.LineWeight060
                ElseIf Name = "4" Then
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 3)
                ElseIf Name = "5" Then
                    If (acLtyTbl.Has("CENTER") = False) Then
                        ' A linetype must be in the drawing's linetype table before a layer can
                        ' refer to it, so it is loaded from acad.lin on first use. After that,
                        ' Item finds it in the same table.
                        CurDb.LoadLineTypeFile("CENTER", "acad.lin")
                    End If
                    .LinetypeObjectId = acLtyTbl.Item("CENTER")
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 6)
                ElseIf Name = "6" Then
                    If (acLtyTbl.Has("HIDDEN") = False) Then
                        CurDb.LoadLineTypeFile("HIDDEN", "acad.lin")
                    End If
                    .LinetypeObjectId = acLtyTbl.Item("HIDDEN")
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 11)
                ElseIf Name = "7" Then
                    If (acLtyTbl.Has("DIVIDE") = False) Then
                        CurDb.LoadLineTypeFile("DIVIDE", "acad.lin")
                    End If
                    .LinetypeObjectId = acLtyTbl.Item("DIVIDE")
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 30)
                ElseIf Name = "8" Then
                    .Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 5)
                End If

            End With
            ' 给这个层添加一个新的层表池（或工作表）记录

            acLyrTbl.UpgradeOpen()
            ' The table was opened for read, so UpgradeOpen is needed before Add. Add must also
            ' come before AddNewlyCreatedDBObject so that the transaction owns a record that is
            ' already in the table.
            acLyrTbl.Add(acLyrTblRec)
            acLyrTbl.DowngradeOpen()

            ' Registers the new record with the transaction so it is saved on commit. Without this
            ' call the record would not be managed by the transaction.
            CurTrans.AddNewlyCreatedDBObject(acLyrTblRec, True)

            ' 提交这个事务

            CurTrans.Commit()

        End Using

    End Sub

End Class
