' Stand-in of the CAD host's geometry types: only the members that the plug-in calls.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        ''' <summary>
        ''' Compares both coordinates exactly, whereas AutoCAD's Point2d and Vector3d equality
        ''' allows the global tolerance.
        ''' </summary>
        Public Shared Operator =(ByVal a As Point2d, ByVal b As Point2d) As Boolean
            Return a.X = b.X And a.Y = b.Y
        End Operator

        Public Shared Operator <>(ByVal a As Point2d, ByVal b As Point2d) As Boolean
            Return Not a = b
        End Operator

        Public Shared Operator -(ByVal a As Point2d, ByVal b As Point2d) As Vector2d
            Return New Vector2d(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & ")"
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator =(ByVal a As Vector3d, ByVal b As Vector3d) As Boolean
            Return a.X = b.X And a.Y = b.Y And a.Z = b.Z
        End Operator

        Public Shared Operator <>(ByVal a As Vector3d, ByVal b As Vector3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

End Namespace
