Imports Autodesk.AutoCAD.DatabaseServices

Namespace Global.TORTERIO.TORTERIOAcadConn
    Public Class TORTERIOAcTools

        ''' <summary>
        ''' The model space record of the drawing, opened through the transaction.
        ''' </summary>
        Public Shared Function getModelSpace(tr As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' The paper space record of the drawing, opened through the transaction.
        ''' </summary>
        Public Shared Function getPaperSpace(tr As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(tr.GetObject(bt(BlockTableRecord.PaperSpace), mode), BlockTableRecord)
        End Function

    End Class
End Namespace
