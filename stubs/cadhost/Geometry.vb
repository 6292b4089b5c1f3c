' Stand-in for the CAD host: the geometry, colour and runtime parts of its managed API that ncadnted calls.
Namespace Teigha.Runtime
    Public Enum CommandFlags
        Modal = 0
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        ''' <summary>
        ''' The flags argument is dropped in this stub, whereas the host's attribute keeps it as a
        ''' property.
        ''' </summary>
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace

Namespace Teigha.Colors
    ' Entities keep the colour ByLayer (index 256); colours compare by index.
    Public Class Color
        Friend ReadOnly ColorIndex As Short = 256

        Public Shared Operator =(a As Color, b As Color) As Boolean
            Return a.ColorIndex = b.ColorIndex
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return a.ColorIndex <> b.ColorIndex
        End Operator
    End Class
End Namespace

Namespace Teigha.Geometry
    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Coordinate(index As Integer) As Double
            Get
                Return {X, Y, Z}(index)
            End Get
        End Property

        Public Function DistanceTo(point As Point3d) As Double
            Return (point - Me).Length
        End Function

        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            ' Only the matrix's displacement is added in this stub, unlike the library, where
            ' TransformBy applies the whole matrix, including rotation and scale.
            Return New Point3d(X + leftSide.Offset.X, Y + leftSide.Offset.Y, Z + leftSide.Offset.Z)
        End Function

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    Public Structure Vector3d
        Friend ReadOnly Property X As Double
        Friend ReadOnly Property Y As Double
        Friend ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        ' Parallel (or opposite) when the sine of the angle between them is below 1e-10.
        Public Function IsParallelTo(vector As Vector3d) As Boolean
            Dim cross As New Vector3d(Y * vector.Z - Z * vector.Y, Z * vector.X - X * vector.Z, X * vector.Y - Y * vector.X)
            Return cross.Length <= 0.0000000001 * Length * vector.Length AndAlso Length > 0 AndAlso vector.Length > 0
        End Function
    End Structure

    ' A block reference here has neither rotation nor scale, so its transform is a displacement alone.
    Public Structure Matrix3d
        Friend ReadOnly Offset As Vector3d

        Friend Sub New(offset As Vector3d)
            Me.Offset = offset
        End Sub
    End Structure

    Public Class Point2dCollection
        Inherits ObjectModel.Collection(Of Point2d)
    End Class

    Public Class Point3dCollection
        Inherits ObjectModel.Collection(Of Point3d)
    End Class

    Public Class LineSegment3d
        Private ReadOnly startPoint As Point3d
        Private ReadOnly endPoint As Point3d

        Public Sub New(point1 As Point3d, point2 As Point3d)
            startPoint = point1
            endPoint = point2
        End Sub

        ' On the segment when within 1e-10 of it.
        Public Function IsOn(point As Point3d) As Boolean
            Dim d As Vector3d = endPoint - startPoint
            Dim w As Vector3d = point - startPoint
            Dim t As Double = 0
            If d.Length > 0 Then t = Math.Max(0, Math.Min(1, (w.X * d.X + w.Y * d.Y + w.Z * d.Z) / (d.Length * d.Length)))
            Dim nearest As New Point3d(startPoint.X + d.X * t, startPoint.Y + d.Y * t, startPoint.Z + d.Z * t)
            Return point.DistanceTo(nearest) <= 0.0000000001
        End Function
    End Class
End Namespace
