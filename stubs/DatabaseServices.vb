' Stand-in of the CAD host's drawing database: no objects are stored, only the view records that
' the Editor hands out.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Database
        Public ReadOnly TransactionManager As New TransactionManager()
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    ''' <summary>Nothing is written through it here: view changes go through the Editor.</summary>
    Public Class Transaction
        Implements IDisposable

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A view: what part of the drawing a window shows, and from which direction.</summary>
    Public Class ViewTableRecord
        Implements IDisposable

        Public CenterPoint As Point2d
        Public Height As Double
        Public Width As Double
        Public ViewDirection As Vector3d

        Public Function Copy() As ViewTableRecord
            Return CType(MemberwiseClone(), ViewTableRecord)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
