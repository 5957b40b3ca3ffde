' Defines a test command that asks for one entity and, if one is chosen, opens it for write and
' commits without changing it.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class 测试
    ''' <summary>
    ''' Session commands run outside the document context, so the document is locked explicitly.
    ''' </summary>
    <CommandMethod("NETTEST", CommandFlags.Session)>
    Public Sub NETTEST()
        Dim ObjId As ObjectId = SelectEnt("请选一个多线段")
        If ObjId = ObjectId.Null Then Exit Sub
        Using ZGLock As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument
            Using tr As Transaction = ObjId.Database.TransactionManager.StartTransaction
                Dim ent As Entity = ObjId.GetObject(OpenMode.ForWrite)
                tr.Commit()
            End Using
        End Using
    End Sub
End Class
