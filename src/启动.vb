''' <summary>
''' 插件入口：载入时找更新路径并在 UpDateThread 上自动更新（只复制较新的文件），并给每个文档（已开的和新建的）挂上
''' 关闭前的图纸检测；检测有误时用户答"否"则取消关闭。
''' </summary>
Public Class 启动
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        ' The update path is looked up first, so AutoUpDate starts only after that lookup has run.
        CheckUpDatePath()
        UpDateThread = New Threading.Thread(Sub() AutoUpDate(0))
        UpDateThread.Start()
        ' Covers only documents already open at load; documents created later get the same handler
        ' through DocumentCreated below.
        For Each Doc As Autodesk.AutoCAD.ApplicationServices.Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
            AddHandler Doc.BeginDocumentClose, AddressOf 关闭前检测
        Next
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentCreated, Sub(sender, e) AddHandler e.Document.BeginDocumentClose, AddressOf 关闭前检测
    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
    End Sub

    Private Sub 关闭前检测(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentBeginCloseEventArgs)
        ' Starting at True lets the close go ahead unless DocumentCheckDrawing leaves it False, in
        ' which case Veto cancels the close.
        Dim CancelSet As Boolean = True
        DocumentCheckDrawing(CancelSet)
        If Not CancelSet Then e.Veto()
    End Sub
End Class
