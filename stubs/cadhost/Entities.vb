' Stand-in for the CAD host: the entities of its drawing database.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Public Enum Intersect
        OnBothOperands = 0
    End Enum

    Public Enum AttachmentPoint
        BaseLeft = 0
    End Enum

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        Public Property Linetype As String = "ByLayer"
        Public Property Color As New Color()

        ''' <summary>
        ''' Texts, attributes and block references get Nothing from this base, whereas the real
        ''' Bounds gives their extents.
        ''' </summary>
        Public Overridable ReadOnly Property Bounds As Extents3d?
            Get
                Return Nothing
            End Get
        End Property

        ' Moves the entity; used when a block reference is exploded.
        Friend MustOverride Sub TransformBy(transform As Matrix3d)

        Friend Shared Function Box(xs As IEnumerable(Of Double), ys As IEnumerable(Of Double)) As Extents3d
            Return New Extents3d(New Point3d(xs.Min(), ys.Min(), 0), New Point3d(xs.Max(), ys.Max(), 0))
        End Function
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Return Box({StartPoint.X, EndPoint.X}, {StartPoint.Y, EndPoint.Y})
            End Get
        End Property

        Friend Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform)
            EndPoint = EndPoint.TransformBy(transform)
        End Sub

        ' Adds the points where this line meets a Line, Circle, Arc or straight-sided Polyline
        ' (in the XY plane); overlapping collinear pieces give no point.
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            Select Case entityPointer.GetType().Name
                Case "Line"
                    Dim other As Line = CType(entityPointer, Line)
                    AddCrossing(StartPoint, EndPoint, other.StartPoint, other.EndPoint, points)
                Case "Polyline"
                    Dim v As Point2d() = CType(entityPointer, Polyline).Vertices
                    For i As Integer = 0 To v.Length - 2
                        AddCrossing(StartPoint, EndPoint, New Point3d(v(i).X, v(i).Y, 0), New Point3d(v(i + 1).X, v(i + 1).Y, 0), points)
                    Next
                Case "Circle"
                    Dim c As Circle = CType(entityPointer, Circle)
                    AddOnCircle(c.Center, c.Radius, 0, 2 * Math.PI, points)
                Case "Arc"
                    Dim a As Arc = CType(entityPointer, Arc)
                    AddOnCircle(a.Center, a.Radius, a.StartAngle, a.EndAngle, points)
            End Select
        End Sub

        Friend Shared Function Crosses(p1 As Point3d, p2 As Point3d, p3 As Point3d, p4 As Point3d) As Boolean
            Dim found As New Point3dCollection()
            AddCrossing(p1, p2, p3, p4, found)
            Return found.Count > 0
        End Function

        Private Shared Sub AddCrossing(p1 As Point3d, p2 As Point3d, p3 As Point3d, p4 As Point3d, points As Point3dCollection)
            Dim d1 As Vector3d = p2 - p1, d2 As Vector3d = p4 - p3, w As Vector3d = p3 - p1
            Dim den As Double = d1.X * d2.Y - d1.Y * d2.X
            If Math.Abs(den) < 0.000000000001 Then Return
            Dim t As Double = (w.X * d2.Y - w.Y * d2.X) / den
            Dim u As Double = (w.X * d1.Y - w.Y * d1.X) / den
            Const eps As Double = 0.0000000001
            If t >= -eps And t <= 1 + eps And u >= -eps And u <= 1 + eps Then
                points.Add(New Point3d(p1.X + d1.X * t, p1.Y + d1.Y * t, 0))
            End If
        End Sub

        Private Sub AddOnCircle(center As Point3d, radius As Double, startAngle As Double, endAngle As Double, points As Point3dCollection)
            Dim d As Vector3d = EndPoint - StartPoint, f As Vector3d = StartPoint - center
            Dim a As Double = d.X * d.X + d.Y * d.Y
            Dim b As Double = 2 * (f.X * d.X + f.Y * d.Y)
            Dim disc As Double = b * b - 4 * a * (f.X * f.X + f.Y * f.Y - radius * radius)
            If a = 0 Or disc < 0 Then Return
            For Each t As Double In {(-b - Math.Sqrt(disc)) / (2 * a), (-b + Math.Sqrt(disc)) / (2 * a)}.Distinct()
                Dim p As New Point3d(StartPoint.X + d.X * t, StartPoint.Y + d.Y * t, 0)
                If t >= 0 And t <= 1 And Arc.Covers(startAngle, endAngle, Math.Atan2(p.Y - center.Y, p.X - center.X)) Then points.Add(p)
            Next
        End Sub
    End Class

    Public Class Circle
        Inherits Entity
        Friend Property Center As Point3d
        Friend Property Radius As Double

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Return Box({Center.X - Radius, Center.X + Radius}, {Center.Y - Radius, Center.Y + Radius})
            End Get
        End Property

        Friend Overrides Sub TransformBy(transform As Matrix3d)
            ' The radius is never changed, while the real TransformBy scales it along with a
            ' scaling matrix.
            Center = Center.TransformBy(transform)
        End Sub
    End Class

    ' Angles in radians, counter-clockwise from StartAngle to EndAngle.
    Public Class Arc
        Inherits Entity
        Friend Property Center As Point3d
        Friend Property Radius As Double
        Friend Property StartAngle As Double
        Friend Property EndAngle As Double

        Friend Shared Function Covers(startAngle As Double, endAngle As Double, angle As Double) As Boolean
            Dim turn As Double = 2 * Math.PI
            Dim sweep As Double = ((endAngle - startAngle) Mod turn + turn) Mod turn
            If sweep = 0 Then sweep = turn
            Return ((angle - startAngle) Mod turn + turn) Mod turn <= sweep + 0.0000000001
        End Function

        ' The box of the arc itself: its ends and the quadrant points it passes.
        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Dim angles As New List(Of Double) From {StartAngle, EndAngle}
                angles.AddRange({0, 0.5, 1, 1.5}.Select(Function(q) q * Math.PI).Where(Function(a) Covers(StartAngle, EndAngle, a)))
                Return Box(angles.Select(Function(a) Center.X + Radius * Math.Cos(a)), angles.Select(Function(a) Center.Y + Radius * Math.Sin(a)))
            End Get
        End Property

        Friend Overrides Sub TransformBy(transform As Matrix3d)
            Center = Center.TransformBy(transform)
        End Sub
    End Class

    ' Straight segments between its vertices.
    Public Class Polyline
        Inherits Entity
        Friend Vertices As Point2d() = {}

        Public Overrides ReadOnly Property Bounds As Extents3d?
            Get
                Return Box(Vertices.Select(Function(v) v.X), Vertices.Select(Function(v) v.Y))
            End Get
        End Property

        Friend Overrides Sub TransformBy(transform As Matrix3d)
            ' Only the transform's Offset reaches the vertices, so nothing else in the matrix
            ' affects them, unlike the real TransformBy.
            Vertices = Vertices.Select(Function(v) New Point2d(v.X + transform.Offset.X, v.Y + transform.Offset.Y)).ToArray()
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Justify As AttachmentPoint = AttachmentPoint.BaseLeft

        Friend Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            AlignmentPoint = AlignmentPoint.TransformBy(transform)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend Property Tag As String
        Public Property Constant As Boolean
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend Property Tag As String

        ' Takes the definition's tag, text and properties, placed by the reference's transform.
        Public Sub SetAttributeFromBlock(attdef As AttributeDefinition, blockTransform As Matrix3d)
            Tag = attdef.Tag
            TextString = attdef.TextString
            Layer = attdef.Layer
            Linetype = attdef.Linetype
            Color = attdef.Color
            Justify = attdef.Justify
            Position = attdef.Position.TransformBy(blockTransform)
            AlignmentPoint = attdef.AlignmentPoint.TransformBy(blockTransform)
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly owner As BlockReference
        Friend ReadOnly Ids As New List(Of ObjectId)

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public Function AppendAttribute(attributeToAdd As AttributeReference) As ObjectId
            ' The owner need not be open for write here, though the real AppendAttribute requires
            ' it.
            owner.Db.Add(attributeToAdd, owner.Id)
            Ids.Add(attributeToAdd.Id)
            Return attributeToAdd.Id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Property Position As Point3d
        Friend ReadOnly BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        ' Moves the definition's base point to the reference's position.
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(Position - Db.Item(Of BlockTableRecord)(BlockTableRecord).Origin)
            End Get
        End Property

        Public Sub Explode(entitySet As DBObjectCollection)
            For Each id As ObjectId In Db.Item(Of BlockTableRecord)(BlockTableRecord).Ids
                Dim copy As Entity = CType(Db.Item(Of Entity)(id).Clone(), Entity)
                copy.TransformBy(BlockTransform)
                entitySet.Add(copy)
            Next
        End Sub

        Friend Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class
End Namespace
