Imports System.Math

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports HostMgd.ApplicationServices
Imports HostMgd.EditorInput

''' <summary>
''' CadBlockTools gathers layer-name queries, plane geometry on the XY coordinates of points, line
''' joining, trimming of lines at a block outline, batch text editing and block insertion. The only
''' state kept is in BlkAry and TxtAry, which BlkIn and NtextEdit fill before the sort, bounds and
''' display helpers read them. SsLineJoint, BlockTrim and the join and cut commands are instance
''' members; the rest are Shared.
''' </summary>
Public Class CadBlockTools
    ''' <summary>
    ''' One entry per listed block definition, holding the block table record id and its name. BlkIn
    ''' fills the array, SortBlkAry orders it, and the list box shows the names in that same order.
    ''' </summary>
    Public Structure BlkRecord
        Dim objId As ObjectId
        Dim blkName As String
    End Structure
    ''' <summary>
    ''' Shared, so it keeps its contents between runs of BlkIn. It is Nothing until a run lists at
    ''' least one block.
    ''' </summary>
    Public Shared BlkAry() As BlkRecord

    ''' <summary>
    ''' One selected text. txtString is its text as read, and txtPos is the anchor used for
    ''' ordering, for bounds and for spacing added texts.
    ''' </summary>
    Public Structure TxtRecord
        ''' <summary>
        ''' The selection position. Because it travels with the record, sorting with sortSw 0
        ''' restores the order in which the texts were selected.
        ''' </summary>
        Dim index As Integer
        Dim objId As ObjectId
        Dim txtString As String
        Dim txtPos As Point3d
    End Structure
    ''' <summary>
    ''' NtextEdit sizes this to the selection count. SortTxtAry, RectTxtAry and DispTxtAry read it
    ''' directly, so it must be allocated before any of them is called.
    ''' </summary>
    Public Shared TxtAry() As TxtRecord

    'フリーズして、ロック表示とオンしている表示のレイヤー名の配列を返します.
    Public Shared Function GetOnLayerNameArray(ByVal db As Database, ByVal hiddenFlag As Boolean, ByVal FrozenFlag As Boolean, ByVal lockedFlag As Boolean) As String()
        ' Reads every layer table record and keeps a name unless a flag is True and the layer is
        ' in the matching state. Example: (db, True, True, False) drops hidden or frozen layers
        ' but keeps locked ones, which is how GetBlockRect calls it. With no matching layer the
        ' result is a single Nothing element. Nothing is written, so the transaction is disposed
        ' without commit.
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim retArray(0) As String
        Using tr
            Try
                Dim lt As LayerTable = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                Using lt
                    Dim ltr As LayerTableRecord
                    Dim sn As Integer
                    Dim objId As ObjectId
                    sn = 0
                    For Each objId In lt
                        ltr = CType(tr.GetObject(objId, OpenMode.ForRead), LayerTableRecord)
                        ' And and Or evaluate both sides here. A flag set to False switches its
                        ' test off, so (False, False, False) returns every layer name.
                        If Not ((hiddenFlag And ltr.IsHidden) Or (FrozenFlag And ltr.IsFrozen) Or (lockedFlag And ltr.IsLocked)) Then
                            ' Growing to sn+1 keeps a spare slot past the newest name.
                            ReDim Preserve retArray(sn + 1)
                            retArray(sn) = ltr.Name
                            sn += 1
                        End If
                    Next
                End Using
            Catch ex As Teigha.Runtime.Exception
            End Try
            ' On a Teigha exception the scan stops and the names gathered so far are returned.
            ' Other exceptions pass to the caller.
            Return retArray
        End Using
    End Function


    'ロックされたレイヤーの名前文字列を","で区切ったものを返します.
    Public Shared Function GetLockedLayerNames(ByVal db As Database) As String
        ' Joins the names of locked layers with commas; for example, locked layers A and B give
        ' "A,B", and with none locked the result is an empty string. The commands pass this string
        ' as the LayerName value between "<not" and "not>", where commas separate several names. A
        ' Teigha exception ends the scan and returns what has been joined so far.
        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Dim retString As String = ""
        Using tr
            Try
                Dim lt As LayerTable = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                Using lt
                    Dim ltr As LayerTableRecord
                    Dim sn As Integer
                    Dim objId As ObjectId
                    sn = 0
                    For Each objId In lt
                        ltr = CType(tr.GetObject(objId, OpenMode.ForRead), LayerTableRecord)
                        If ltr.IsLocked Then
                            ' The first name is added without a comma, so the list has no leading
                            ' separator.
                            If sn = 0 Then
                                retString = retString & ltr.Name
                            Else
                                retString = retString & "," & ltr.Name
                            End If
                            sn += 1
                        End If
                    Next
                End Using
            Catch ex As Teigha.Runtime.Exception
            End Try
            Return retString
        End Using
    End Function

    'ブロックに乗っているオブジェクトの外接点のリストを作る関数
    Public Shared Function GetBlockRect(ByVal blkObjId As ObjectId, ByRef minx As Double, ByRef miny As Double, _
                                                      ByRef maxx As Double, ByRef maxy As Double) As DBObjectCollection
        ' Explodes the block reference into in-memory entities. It keeps each Circle, Line, Arc or
        ' Polyline on a layer that is neither hidden nor frozen, returns them, and widens
        ' minx..maxy to cover their extents; locked layers still count. The ByRef bounds are
        ' written only when at least one piece is kept, so callers check Count > 0 first. A
        ' selection that is not a BlockReference yields an empty collection. The method's own
        ' transaction only reads, is never committed, and runs nested when a caller's transaction
        ' is already open.
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim AcDbObjColl As DBObjectCollection = New DBObjectCollection()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                '非表示でもフリーズでもないレイヤーの名前を取得
                Dim fLayer() As String = GetOnLayerNameArray(db, True, True, False)
                Dim blkobj As Entity = CType(tr.GetObject(blkObjId, OpenMode.ForRead), Entity)
                ' Compares the exact type name, so subclasses of BlockReference are not exploded.
                If blkobj.GetType().Name = "BlockReference" Then
                    Dim blkRef As BlockReference = TryCast(blkobj, BlockReference)
                    'ブロックをExplode
                    Dim objColl As DBObjectCollection = New DBObjectCollection()
                    ' Explode fills objColl with new entities that are not added to the database.
                    ' They carry the reference's position, scale and rotation, so their bounds can
                    ' be compared with the lines around the reference.
                    blkRef.Explode(objColl)
                    Dim sn As Integer = 0
                    Dim ext As Extents3d
                    For Each obj As Object In objColl
                        'エンティティ変換して表示されているレイヤーなら
                        Dim ent As Entity = TryCast(obj, Entity)
                        Dim objtname As String = ent.GetType().Name
                        ' Array.IndexOf compares layer names as exact strings. The trailing
                        ' Nothing slot from GetOnLayerNameArray matches no layer.
                        If Array.IndexOf(fLayer, ent.Layer) >= 0 Then
                            ' The exact class names leave out other types, such as text, ellipses,
                            ' splines and nested references. These add nothing to the collection
                            ' or to the box.
                            If objtname = "Circle" Or objtname = "Line" Or objtname = "Arc" Or objtname = "Polyline" Then
                                'AcDbObjCollに加える
                                AcDbObjColl.Add(obj)
                                'ExtentをGetしてminx等を求める
                                ext = ent.Bounds.Value
                                ' The first kept piece seeds the box and later pieces only widen
                                ' it. Example: a line (0,0)-(10,0), then a circle centred at (5,5)
                                ' with radius 2 and extents (3,3)-(7,7), give minx 0, miny 0, maxx
                                ' 10, maxy 7.
                                If sn = 0 Then
                                    minx = ext.MinPoint.Coordinate(0)
                                    miny = ext.MinPoint.Coordinate(1)
                                    maxx = ext.MaxPoint.Coordinate(0)
                                    maxy = ext.MaxPoint.Coordinate(1)
                                Else
                                    If minx > ext.MinPoint.Coordinate(0) Then minx = ext.MinPoint.Coordinate(0)
                                    If miny > ext.MinPoint.Coordinate(1) Then miny = ext.MinPoint.Coordinate(1)
                                    If maxx < ext.MaxPoint.Coordinate(0) Then maxx = ext.MaxPoint.Coordinate(0)
                                    If maxy < ext.MaxPoint.Coordinate(1) Then maxy = ext.MaxPoint.Coordinate(1)
                                End If
                                sn += 1
                            End If
                        End If
                    Next
                End If
            Catch ex As System.Exception
                ' A failure part way through leaves the collection and the bounds holding only the
                ' pieces seen up to that point.
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
        ' The returned entities are not database-resident. Callers only read them, for
        ' intersection and overlap tests.
        Return AcDbObjColl
    End Function
#Region "ジオメトリ関連関数"

    '座標値配列の中から最大の距離にある２点を返します.最大値がゼロなら False を返します.
    Public Shared Function MaxDistPts(ByVal pts As Point3dCollection, ByRef p1 As Point3d, ByRef p2 As Point3d) As Boolean
        ' Compares every pair, n(n-1)/2 distances, and keeps the first pair with the largest 3D
        ' distance, so p1 always has the lower index. Example: (0,0), (3,0), (0,4) give distances
        ' 3, 4 and 5 and the pair (3,0)-(0,4). With fewer than two points nothing is assigned and
        ' the result is False. The final test also requires more than 0.0001 between the pair in
        ' XY, so points that differ only in Z give False.
        Dim i As Integer, j As Integer
        Dim maxdist As Double
        Dim dist As Double
        Dim ret As Boolean
        ret = False
        maxdist = 0.0
        Dim n As Integer
        n = pts.Count
        ' Two points are taken as they are, without measuring. The XY test at the end still
        ' rejects a coincident pair.
        If n = 2 Then
            p1 = pts(0)
            p2 = pts(1)
            ret = True
        Else
            For i = 0 To n - 2
                For j = i + 1 To n - 1
                    dist = pts(i).DistanceTo(pts(j))
                    ' Strict > keeps the earlier pair on ties. In BlockTrim, which end becomes p1
                    ' therefore depends on the order in which the points were added.
                    If dist > maxdist Then
                        maxdist = dist
                        p1 = pts(i)
                        p2 = pts(j)
                        ret = True
                    End If
                Next
            Next
        End If
        Return ret And GetDistance(p1, p2) > 0.0001
    End Function


    '4座標から最大の距離にある２点を返します.
    Public Shared Function MaxDist4p(ByVal p1 As Point3d, ByVal p2 As Point3d, _
                                 ByVal p3 As Point3d, ByVal p4 As Point3d, _
                                 ByRef resp1 As Point3d, ByRef resp2 As Point3d) As Boolean
        ' Packs the four points into a collection for MaxDistPts, so the result is the two points
        ' farthest apart, or False when they lie within 0.0001 in XY. SsLineJoint uses it for the
        ' ends of a merged line, and IsLineOnLine for the span of two collinear segments.
        Dim pts As Point3dCollection = New Point3dCollection()
        pts.Add(p1)
        pts.Add(p2)
        pts.Add(p3)
        pts.Add(p4)
        Return MaxDistPts(pts, resp1, resp2)
    End Function

    '点群の座標を回転して返す関数(基準点回転)
    '   basePt      基準座標
    '   pt          回転する座標
    '   ang         回転する角度(ラジアン)
    Public Shared Function RotateBase(ByVal basePt As Point3d, ByVal pt As Point3d, _
                                         ByVal ang As Double) As Point3d
        ' A plane rotation about basePt, counterclockwise for positive ang. Example: basePt (1,1),
        ' pt (2,1) and ang PI/2 give (1,2). The result takes basePt.Z, not pt.Z.
        Dim x As Double = pt.X - basePt.X
        Dim y As Double = pt.Y - basePt.Y
        Return New Point3d(x * cos(ang) - y * sin(ang) + basePt.X, _
                           x * sin(ang) + y * cos(ang) + basePt.Y, basePt.Z)
    End Function

    '点群の座標を回転して返す関数(原点回転) ほんとは不要だが
    '   pt          回転する座標
    '   ang         回転する角度(ラジアン)
    Public Shared Function rotateGen(ByVal pt As Point3d, ByVal ang As Double) As Point3d
        ' The same rotation about the origin; pt.Z is kept as it is.
        Return New Point3d(pt.X * cos(ang) - pt.Y * sin(ang), _
                           pt.X * sin(ang) + pt.Y * cos(ang), pt.Z)
    End Function

    '4座標のうち最大の距離にある2点(resp1, resp2)と,p1-p2方向に並べた
    '中間2点の中央(midp)を返す関数. 最大距離の2点が求まらなければ False を返す．
    Public Shared Function MidLinePoint4p(ByVal p1 As Point3d, ByVal p2 As Point3d, _
                                         ByVal p3 As Point3d, ByVal p4 As Point3d, _
                               ByRef resp1 As Point3d, ByRef midp As Point3d, _
                                ByRef resp2 As Point3d) As Boolean
        ' MaxDistPts picks the outer pair. Example: p1 (0,0), p2 (10,0), p3 (8,0), p4 (15,0) give
        ' resp1 (0,0) and resp2 (15,0); the sorted X values are 0, 8, 10, 15, so midp is (9,0).
        ' The function returns False only when MaxDistPts does, for example for four coincident
        ' points, and then resp1 and resp2 are the only values written.
        Dim pts As Point3dCollection = New Point3dCollection()
        pts.Add(p1)
        pts.Add(p2)
        pts.Add(p3)
        pts.Add(p4)
        Dim eps As Double = 0.000000001
        If MaxDistPts(pts, resp1, resp2) = True Then
            ' Each end is replaced by the first input, in p1..p4 order, that lies within 1e-9 of
            ' it in XY. Where two inputs coincide, the end resolves to the earlier of them.
            If GetDistance(p1, resp1) < eps Then
                resp1 = p1
            ElseIf GetDistance(p2, resp1) < eps Then
                resp1 = p2
            ElseIf GetDistance(p3, resp1) < eps Then
                resp1 = p3
            ElseIf GetDistance(p4, resp1) < eps Then
                resp1 = p4
            End If

            If GetDistance(p1, resp2) < eps Then
                resp2 = p1
            ElseIf GetDistance(p2, resp2) < eps Then
                resp2 = p2
            ElseIf GetDistance(p3, resp2) < eps Then
                resp2 = p3
            ElseIf GetDistance(p4, resp2) < eps Then
                resp2 = p4
            End If

            ' Rotating by -ang about p1 lays p1-p2 along X, so the four points can be ordered by X
            ' alone. The middle two values are then the inner ends.
            Dim ang As Double = GetAngle(p1, p2)
            Dim op2 As Point3d = New Point3d(0, 0, 0)
            Dim op3 As Point3d = New Point3d(0, 0, 0)
            Dim op4 As Point3d = New Point3d(0, 0, 0)
            op2 = RotateBase(p1, p2, -ang)
            op3 = RotateBase(p1, p3, -ang)
            op4 = RotateBase(p1, p4, -ang)
            Dim vx(3) As Double
            ' p1 is the rotation base, so its rotated X equals p1.X and it needs no rotation.
            vx(0) = p1.X
            vx(1) = op2.X
            vx(2) = op3.X
            vx(3) = op4.X
            ' Array.Sort orders the X values along the p1-p2 direction, whichever segment each
            ' came from. For a gap, segments (0,0)-(5,0) and (8,0)-(12,0) sort to 0, 5, 8, 12 and
            ' put midp at (6.5,0), the middle of the gap. For an overlap, midp falls in the middle
            ' of the shared part.
            Array.Sort(vx)
            ' The middle X is built on p1's rotated line and then rotated back, so midp always
            ' lies on the p1-p2 line.
            midp = New Teigha.Geometry.Point3d((vx(1) + vx(2)) / 2, p1.Y, 0)
            midp = RotateBase(p1, midp, ang)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses LineSegment3d.IsOn with the library's default tolerance. Only points on the finite
    ''' segment p1-p2, ends included, count, and Z is taken into account here, unlike in
    ''' GetDistance.
    ''' </summary>
    Public Shared Function IsPointOnLine(ByVal pt As Point3d, ByVal p1 As Point3d, ByVal p2 As Point3d) As Boolean
        Dim seg3 As Teigha.Geometry.LineSegment3d = New Teigha.Geometry.LineSegment3d(p1, p2)
        Return seg3.IsOn(pt)
    End Function

    '指定デイスタンスとアングルからのポイントをリターンする関数
    Public Shared Function GetPolar(ByVal pPt As Point3d, ByVal dAng As Double, _
                                    ByVal dDist As Double) As Point3d
        ' The angle is in radians, counterclockwise from +X. The result's Z is always 0, whatever
        ' pPt.Z is.
        Return New Point3d(pPt.X + dDist * cos(dAng), pPt.Y + dDist * sin(dAng), 0)
    End Function

    ''' <summary>
    ''' The 2D counterpart, used by BulgeToArc and by the 2D LineCP. Example: (1,1) with angle PI/2
    ''' and distance 2 gives (1,3).
    ''' </summary>
    Public Shared Function GetPolar(ByVal pPt As Point2d, ByVal dAng As Double, _
                                    ByVal dDist As Double) As Point2d
        Return New Point2d(pPt.X + dDist * cos(dAng), pPt.Y + dDist * sin(dAng))
    End Function

    'ローカル座標の角度を返す
    Public Shared Function GetAngle(ByVal p1 As Point2d, ByVal p2 As Point2d) As Double
        ' Returns the radians from p1 to p2 in the XY plane. In the general case Atan2 gives a
        ' value in -PI..PI. Within 1e-7 of an axis a fixed value is used instead: 0, PI/2, PI or
        ' 3PI/2. So straight down gives 3PI/2, while (0,0)->(-1,-1) gives -3PI/4, and results are
        ' not normalised to one range. Coincident points fall into the vertical branch and give
        ' 3PI/2.
        Dim procesEps As Double = 0.0000001
        Dim retang As Double
        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        ' Atan2 is used only when both offsets are at least 1e-7; otherwise one of the axis
        ' branches applies.
        If Abs(dx) >= procesEps And Abs(dy) >= procesEps Then
            retang = Math.Atan2(dy, dx)
        ElseIf (Abs(dx) < procesEps) Then
            If p2.Y > p1.Y Then
                retang = 90 / 180 * PI
            Else
                retang = 270 / 180 * PI
            End If
        ElseIf (Abs(dy) < procesEps) Then
            If p2.X > p1.X Then
                retang = 0
            Else
                retang = 180 / 180 * PI
            End If
        Else
            retang = 0
        End If
        Return retang
    End Function
    ''' <summary>
    ''' Drops Z from both points, so only their XY projections count.
    ''' </summary>
    Public Shared Function GetAngle(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Return (GetAngle(New Point2d(p1.X, p1.Y), New Point2d(p2.X, p2.Y)))
    End Function

    ''' <summary>
    ''' Only X and Y count; Z differences are ignored.
    ''' </summary>
    Public Shared Function GetDistance(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Return Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y))
    End Function

    ''' <summary>
    ''' The same XY distance as the Point3d overload, for 2D points.
    ''' </summary>
    Public Shared Function GetDistance(ByVal p1 As Point2d, ByVal p2 As Point2d) As Double
        Return Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y))
    End Function


    '2つの線群が平行ならTrue
    Public Shared Function IsParallelLine(ByVal p1 As Point3d, ByVal p2 As Point3d, _
                                          ByVal p3 As Point3d, ByVal p4 As Point3d) As Boolean
        ' Compares direction vectors with the library's default tolerance. Opposite directions
        ' count as parallel, and since these are 3D vectors a Z difference matters. The test says
        ' nothing about whether the two lines coincide.
        Return (p1 - p2).IsParallelTo(p3 - p4)
    End Function

    'p3-p4がp1-p2とほぼ同一直線上に乗っていればTrue
    Public Shared Function IsColinearLine(ByVal p1 As Point3d, ByVal p2 As Point3d, _
                                    ByVal p3 As Point3d, ByVal p4 As Point3d) As Boolean
        ' Rotating p3 and p4 by -ang about p1 reduces the test to whether both rotated Y values
        ' lie within 1e-8 of p1.Y, an absolute tolerance in drawing units. Only p3 and p4 are
        ' tested, against the infinite line through p1 and p2. Example: p1 (0,0), p2 (10,0), p3
        ' (20,0), p4 (30,0) return True although the segments are apart.
        Dim eps As Double = 0.00000001
        Dim ang As Double = GetAngle(p1, p2)
        Dim op3 As Point3d = RotateBase(p1, p3, -ang)
        Dim op4 As Point3d = RotateBase(p1, p4, -ang)
        If Abs(op3.Y - p1.Y) < eps And Abs(op4.Y - p1.Y) < eps Then
            Return True
        End If
        Return False
    End Function

    'p3-p4がp1-p2とほぼ同一直線上に乗っているか，あるいは交差すればTrue
    Public Shared Function IsLineOnLine(ByVal p1 As Point3d, ByVal p2 As Point3d, _
                                    ByVal p3 As Point3d, ByVal p4 As Point3d) As Boolean
        ' Returns True only when p3-p4 passes the same 1e-8 collinear test and the four points
        ' together span no more than the two lengths added, so the segments overlap or touch.
        ' Example: (0,0)-(10,0) with (10,0)-(15,0) spans 15 <= 10+5, giving True; with
        ' (12,0)-(15,0) it spans 15 > 13, giving False. Segments that cross at an angle fail the
        ' collinear test and give False.
        Dim eps As Double = 0.00000001
        Dim ang As Double = GetAngle(p1, p2)
        Dim op3 As Point3d = RotateBase(p1, p3, -ang)
        Dim op4 As Point3d = RotateBase(p1, p4, -ang)
        Dim lgth As Double = GetDistance(p1, p2)
        Dim lgth2 As Double = GetDistance(p3, p4)
        If Abs(op3.Y - p1.Y) < eps And Abs(op4.Y - p1.Y) < eps Then
            ' p2 is rotated to match op3 and op4; p1 is the rotation base, so it needs no
            ' rotation.
            Dim op2 As Point3d = RotateBase(p1, p2, -ang)
            Dim o1 As Point3d = New Point3d(0, 0, 0)
            Dim o2 As Point3d = New Point3d(0, 0, 0)
            If MaxDist4p(p1, op2, op3, op4, o1, o2) = True Then
                If GetDistance(o1, o2) <= lgth + lgth2 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

#End Region

#Region "ポリライン関連関数"
    'PolyLineのVERTEX座標,ひざ曲がり, ひざ角
    Public Shared Sub BulgeToArc(ByVal p1 As Point2d, ByVal p2 As Point2d, ByVal bulge As Double, _
                          ByRef p0 As Point2d, ByRef rad As Double, ByRef st As Double, ByRef ed As Double)
        ' bulge is the tangent of a quarter of the included angle, so dlt is the included angle.
        ' lgt, half the chord divided by Sin(dlt/2), is the radius, negative for a negative bulge.
        ' The centre lies lgt from p1 at the chord angle plus PI/2 - dlt/2, and a negative lgt
        ' puts it on the other side. Example: p1 (0,0), p2 (2,0) and bulge 1 give dlt PI, rad 1,
        ' centre (1,0), st PI and ed 0. bulge must be non-zero, since zero makes Sin(dlt/2) zero.
        Dim tan4 As Double = Atan(bulge)
        Dim dlt As Double = tan4 * 4
        Dim lgt As Double = GetDistance(p1, p2) / 2 / Sin(dlt / 2)
        rad = Abs(lgt)
        Dim dldx As Double = (PI / 2 - dlt / 2)
        p0 = GetPolar(p1, dldx + GetAngle(p1, p2), lgt)
        ' Swapping the ends for a negative bulge keeps the arc running counterclockwise from st to
        ' ed. st and ed come from GetAngle, so they are not normalised, and ed may be smaller than
        ' st.
        If bulge < 0.0 Then
            st = GetAngle(p0, p2)
            ed = GetAngle(p0, p1)
        Else
            st = GetAngle(p0, p1)
            ed = GetAngle(p0, p2)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Int floors, so halves round toward +∞. Example: RoundOff(1.25,1)=1.3 but
    ''' RoundOff(-1.25,1)=-1.2.
    ''' </summary>
    Public Shared Function RoundOff(ByVal d As Double, ByVal keta As Integer) As Double
        ' keta may be negative: for RoundOff(1234, -2) the value before Int is 12.84, so the
        ' result is 1200.
        Dim tmp As Double = 10 ^ keta
        Return Int(d * tmp + 0.5) / tmp
    End Function

    'andes3用角窓用配列設定関数(2d)
    Public Shared Function LineCP(ByVal p1 As Point2d, ByVal p2 As Point2d, _
                                  ByVal off As Double) As Point2dCollection
        ' Returns a closed five-point outline around p1-p2. Each corner lies off*Sqrt(2) from an
        ' end at 45 degrees to the line, which is off to each side and off past each end. Example:
        ' p1 (0,0), p2 (10,0) and off 1 give (-1,1), (-1,-1), (11,-1), (11,1), then (-1,1) again
        ' to close the outline.
        Dim pts As Point2dCollection = New Point2dCollection()
        Dim ang As Double = GetAngle(p1, p2)
        Dim lng As Double = off * Sqrt(2.0)
        pts.Add(GetPolar(p1, ang + 135 / 180 * PI, lng))
        pts.Add(GetPolar(p1, ang + 225 / 180 * PI, lng))
        pts.Add(GetPolar(p2, ang - 45 / 180 * PI, lng))
        pts.Add(GetPolar(p2, ang + 45 / 180 * PI, lng))
        pts.Add(GetPolar(p1, ang + 135 / 180 * PI, lng))
        Return pts
    End Function
    'andes3用角窓用配列設定関数(3d)
    Public Shared Function LineCP(ByVal p1 As Point3d, ByVal p2 As Point3d, _
                                  ByVal off As Double) As Point3dCollection
        ' The same outline as Point3d values, used as the crossing polygon in Net2pjoin. GetPolar
        ' sets every Z to 0.
        Dim pts As Point3dCollection = New Point3dCollection()
        Dim ang As Double = GetAngle(p1, p2)
        Dim lng As Double = off * Sqrt(2.0)
        pts.Add(GetPolar(p1, ang + 135 / 180 * PI, lng))
        pts.Add(GetPolar(p1, ang + 225 / 180 * PI, lng))
        pts.Add(GetPolar(p2, ang - 45 / 180 * PI, lng))
        pts.Add(GetPolar(p2, ang + 45 / 180 * PI, lng))
        pts.Add(GetPolar(p1, ang + 135 / 180 * PI, lng))
        Return pts
    End Function

    'Blockと交差するline-segmentを切断して短くする
    '活用せず OBSOLETE.
    Public Shared Function BlockTrim2(ByVal ObjId As ObjectId) As Boolean
        ' Follows the same steps as BlockTrim with a fixed margin of 0.1, but opens its own
        ' transaction. It commits once the selection succeeds and the block yields pieces, whether
        ' or not any line changed.
        Dim ret As Boolean = False
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim off As Double = 0.1
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim blkobj As Entity = CType(tr.GetObject(ObjId, OpenMode.ForRead), Entity)
                If TypeOf blkobj Is BlockReference Then
                    Dim minx As Double
                    Dim miny As Double
                    Dim maxx As Double
                    Dim maxy As Double
                    Dim AcDbObjColl As DBObjectCollection = GetBlockRect(ObjId, minx, miny, maxx, maxy)
                    If AcDbObjColl.Count > 0 Then
                        Dim crn1 As Point3d = New Point3d(minx - off, miny - off, 0)
                        Dim crn2 As Point3d = New Point3d(maxx + off, maxy + off, 0)
                        Dim lockName As String
                        lockName = GetLockedLayerNames(db)
                        Dim acTypValAr(3) As TypedValue
                        acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
                        acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "<not"), 1)
                        acTypValAr.SetValue(New TypedValue(DxfCode.LayerName, lockName), 2)
                        acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "not>"), 3)
                        Dim resp As PromptSelectionResult = ed.SelectCrossingWindow(crn1, crn2, _
                                                New SelectionFilter(acTypValAr))
                        If resp.Status <> PromptStatus.OK Then Return ret
                        Dim sset = resp.Value.GetObjectIds()
                        ed.WriteMessage(vbLf & "SelectCP lines=" & sset.Count.ToString())
                        Dim bt As BlockTable
                        bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                        Dim modelSpace As BlockTableRecord
                        modelSpace = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                        Dim ob As ObjectId
                        For Each ob In sset
                            Dim onLines As Point3dCollection = New Point3dCollection
                            Dim ln1 As Teigha.DatabaseServices.Line
                            ln1 = TryCast(tr.GetObject(ob, OpenMode.ForWrite), Teigha.DatabaseServices.Line)
                            For Each obj As Object In AcDbObjColl
                                Dim onp As Point3dCollection = New Point3dCollection()
                                ln1.IntersectWith(obj, Intersect.OnBothOperands, onp, IntPtr.Zero, IntPtr.Zero)
                                If TypeOf obj Is Teigha.DatabaseServices.Line Then
                                    Dim ln2 As Teigha.DatabaseServices.Line
                                    ln2 = TryCast(obj, Teigha.DatabaseServices.Line)
                                    'オーバーラップしているか調べる
                                    If IsPointOnLine(ln2.StartPoint, ln1.StartPoint, ln1.EndPoint) Then
                                        onp.Add(ln2.StartPoint)
                                    End If
                                    If IsPointOnLine(ln2.EndPoint, ln1.StartPoint, ln1.EndPoint) Then
                                        onp.Add(ln2.EndPoint)
                                    End If
                                End If
                                If Not onp Is Nothing Then
                                    For j As Integer = 0 To onp.Count - 1
                                        onLines.Add(onp(j))
                                    Next
                                End If
                            Next
                            Dim maxflg As Integer = 0
                            If ((ln1.StartPoint.X >= minx) And (ln1.StartPoint.X <= maxx) _
                            And (ln1.StartPoint.Y >= miny) And (ln1.StartPoint.Y <= maxy)) Then
                                onLines.Add(ln1.StartPoint)
                                maxflg = 1
                            ElseIf ((ln1.EndPoint.X >= minx) And (ln1.EndPoint.X <= maxx) _
                            And (ln1.EndPoint.Y >= miny) And (ln1.EndPoint.Y <= maxy)) Then
                                onLines.Add(ln1.EndPoint)
                                maxflg = 2
                            End If
                            If onLines.Count >= 2 Then
                                Dim p1 As Point3d = New Point3d(0, 0, 0)
                                Dim p2 As Point3d = New Point3d(0, 0, 0)
                                If MaxDistPts(onLines, p1, p2) = True Then
                                    If maxflg = 1 Then
                                        ln1.StartPoint = p1
                                    ElseIf maxflg = 2 Then
                                        ln1.EndPoint = p1
                                    Else
                                        Dim ln2 As New Teigha.DatabaseServices.Line()
                                        ln2.CopyFrom(ln1)
                                        If ln1.StartPoint.DistanceTo(p1) < ln1.StartPoint.DistanceTo(p2) Then
                                            ln1.EndPoint = p1
                                            ln2.StartPoint = p2
                                        Else
                                            ln1.EndPoint = p2
                                            ln2.StartPoint = p1
                                        End If
                                        modelSpace.AppendEntity(ln2)
                                        tr.AddNewlyCreatedDBObject(ln2, True)
                                    End If
                                    ret = True
                                End If
                            End If
                        Next
                        tr.Commit()
                    End If
                End If
            Catch ex As System.Exception
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
        Return ret
    End Function


    'TxtAry()をidex等でソート (0=インデックス,1=X,2=Y)
    Public Shared Sub SortTxtAry(ByVal sortSw As Integer)
        ' An exchange sort over TxtAry with n(n-1)/2 comparisons, and not stable. sortSw 0 orders
        ' by index ascending, 1 by X ascending, and 2 by Y descending, so the top text comes
        ' first; any other value leaves the order unchanged. Example with sortSw 2: Y values 90,
        ' 100, 95 end up as 100, 95, 90.
        If TxtAry.Length <= 1 Then Exit Sub
        Dim i As Integer, j As Integer
        Dim t As TxtRecord
        For i = 0 To TxtAry.Length - 2
            For j = i + 1 To TxtAry.Length - 1
                If (sortSw = 0 And TxtAry(i).index > TxtAry(j).index) Or _
                   (sortSw = 1 And TxtAry(i).txtPos.X > TxtAry(j).txtPos.X) Or _
                   (sortSw = 2 And TxtAry(i).txtPos.Y < TxtAry(j).txtPos.Y) Then
                    t = TxtAry(i)
                    TxtAry(i) = TxtAry(j)
                    TxtAry(j) = t
                End If
            Next
        Next 'i
    End Sub

    'TxtAry()のバウンド取得
    Public Shared Sub RectTxtAry(ByRef minx As Double, ByRef miny As Double, _
                            ByRef maxx As Double, ByRef maxy As Double)
        ' Scans each txtPos and returns the smallest and largest X and Y; only anchor points
        ' count, not text extents. Example: anchors (0,10), (5,0), (2,4) give X 0..5 and Y 0..10.
        ' With an empty array the ByRef values are left untouched.
        If TxtAry.Length <= 0 Then Exit Sub
        Dim i As Integer
        Dim p As Point3d
        For i = 0 To TxtAry.Length - 1
            p = TxtAry(i).txtPos
            If i = 0 Then
                minx = p.X
                miny = p.Y
                maxx = p.X
                maxy = p.Y
            Else
                minx = Min(minx, p.X)
                miny = Min(miny, p.Y)
                maxx = Max(maxx, p.X)
                maxy = Max(maxy, p.Y)
            End If
        Next
    End Sub

    'TxtAry()の中をFORM1のTEXTBOXに出力
    Public Shared Sub DispTxtAry(ByRef edform As Form1)
        ' Joins the texts with CRLF and no trailing newline, so splitting the box on CRLF yields
        ' one line per text as long as no text itself contains CRLF. The label shows the count,
        ' and txtarycnt on the form receives it.
        With edform
            .TextBox1.Text = ""
            Dim i As Integer
            For i = 0 To TxtAry.Length - 1
                .TextBox1.Text += TxtAry(i).txtString
                If (i < TxtAry.Length - 1) Then .TextBox1.Text += vbCrLf
            Next
            .Label1.Text = "TEXT 数 = " & TxtAry.Length.ToString()
            .txtarycnt = TxtAry.Length
        End With
    End Sub

    'フリーズしていない,ロックされていないLineのJointを行う
    '1つでもJointされていればTrue,何もされていなければFalse
    Public Function SsLineJoint(ByRef doc As Document, ByRef tr As Transaction, _
                                ByVal ss As SelectionSet, ByVal extFlag As Boolean) As Boolean
        ' The caller owns the transaction and commits it; this method only changes objects through
        ' it. Every selected object is opened for write as a Line, so the selection must hold
        ' LINEs only, which all three callers' filters require. Example of a merge: same-property
        ' lines (0,0)-(5,0) and (4,0)-(9,0) leave line2 at (0,0)-(9,0) and erase line1. Returns
        ' True once any pair has changed.
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim changeflag As Boolean = False
        Dim objid1 As ObjectId
        Dim objid2 As ObjectId
        If ss.Count > 1 Then
            Dim i As Integer, j As Integer
            ' j always runs above i, so a line erased as line1 is never reopened as line2. A line
            ' that has absorbed line1 comes up later as an outer line and can absorb more, so a
            ' chain of collinear pieces collapses into its last member.
            For i = 0 To ss.Count - 2
                objid1 = ss(i).ObjectId
                Dim line1 As Teigha.DatabaseServices.Line = tr.GetObject(objid1, OpenMode.ForWrite)
                For j = i + 1 To ss.Count - 1
                    objid2 = ss(j).ObjectId
                    Dim line2 As Teigha.DatabaseServices.Line = tr.GetObject(objid2, OpenMode.ForWrite)
                    ' Only line2's offset from the infinite line through line1 is tested (1e-8
                    ' drawing units). No overlap between the two segments is required.
                    If IsColinearLine(line1.StartPoint, line1.EndPoint, line2.StartPoint, line2.EndPoint) Then
                        Dim np1 As Point3d = New Point3d(0, 0, 0)
                        Dim np2 As Point3d = New Point3d(0, 0, 0)
                        ' Layer, linetype and colour must all be equal for a merge. Otherwise the
                        ' split at a shared point is tried, and only when extFlag is set.
                        If line1.Layer = line2.Layer And line1.Linetype = line2.Linetype _
                                    And line1.Color = line2.Color Then
                            If MaxDist4p(line1.StartPoint, line1.EndPoint, _
                                             line2.StartPoint, line2.EndPoint, np1, np2) Then
                                ' The merged line keeps line2's object and properties. line1 is
                                ' erased, so the outer pass stops using it via Exit For.
                                line2.StartPoint = np1
                                line2.EndPoint = np2
                                line1.Erase()
                                changeflag = True
                                ' After one change line1 is not compared with later lines; its new
                                ' geometry is not rechecked in this pass.
                                Exit For
                            End If
                        ElseIf extFlag Then
                            Dim np3 As Point3d = New Point3d(0, 0, 0)
                            ' Lines whose properties differ are not merged. line1 ends at the
                            ' shared midpoint and line2 starts there, so each keeps its own layer,
                            ' linetype and colour.
                            If MidLinePoint4p(line1.StartPoint, line1.EndPoint, _
                                                line2.StartPoint, line2.EndPoint, np1, np2, np3) Then
                                line1.StartPoint = np1
                                line1.EndPoint = np2
                                line2.StartPoint = np2
                                line2.EndPoint = np3
                                changeflag = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next
        End If
        Return changeflag
    End Function

    ''' <summary>
    ''' Joins the lines that cross a thin polygon around a segment stored in user real variables,
    ''' using the extended join. It commits only when something changed. userr5 is set outside the
    ''' transaction, so it stays cleared even when nothing is joined or a later step fails. Each
    ''' Exit Sub inside the Using still disposes the transaction.
    ''' </summary>
    <CommandMethod("net2pjoin")> _
    Public Sub Net2pjoin()
        Dim changedTag As Boolean = False
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                ' GetSystemVariable returns an Object, which CDbl converts; Z is fixed at 0.
                Dim userr1 As Point3d = New Point3d(CDbl(Application.GetSystemVariable("userr1")), _
                                CDbl(Application.GetSystemVariable("userr2")), 0)
                Dim userr2 As Point3d = New Point3d(CDbl(Application.GetSystemVariable("userr3")), _
                                CDbl(Application.GetSystemVariable("userr4")), 0)
                ' userr1..userr4 hold the segment's end points and userr5 the margin; a margin of
                ' zero or less ends the command with nothing changed.
                Dim off As Double = CDbl(Application.GetSystemVariable("userr5"))
                If off <= 0.0 Then Exit Sub
                ' Clearing userr5 makes a second run without fresh values stop at the check above.
                Application.SetSystemVariable("userr5", 0.0)
                Dim p3d As Point3dCollection
                ' The crossing polygon hugs the stored segment, so only lines near it are picked.
                p3d = LineCP(userr1, userr2, off)
                Dim lockName As String
                lockName = GetLockedLayerNames(db)
                Dim acTypValAr(3) As TypedValue
                acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
                acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "<not"), 1)
                ' The "<not" ... "not>" pair drops LINEs on any layer in the comma-separated
                ' locked-layer list.
                acTypValAr.SetValue(New TypedValue(DxfCode.LayerName, lockName), 2)
                acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "not>"), 3)
                Dim res As PromptSelectionResult = ed.SelectCrossingPolygon(p3d, _
                                            New SelectionFilter(acTypValAr))
                ' A cancelled or failed selection ends the command here with nothing to commit.
                If res.Status <> PromptStatus.OK Then Exit Sub
                Dim sset = res.Value.GetObjectIds()

                ' sset is used only for the count message; SsLineJoint works on the SelectionSet
                ' itself.
                If sset.Count() > 0 Then
                    ed.WriteMessage(vbLf & "SelectCP lines = " & sset.Count().ToString())
                    If res.Status = PromptStatus.OK Then
                        Dim sls As SelectionSet = res.Value()
                        ' A join needs at least two lines. With one, changedTag stays False and
                        ' nothing is committed.
                        If sls.Count > 1 Then
                            changedTag = SsLineJoint(doc, tr, sls, True) '拡張JOINTあり
                        End If
                    End If
                End If
                ' Committed only when a join happened; otherwise disposing the transaction
                ' discards everything.
                If changedTag Then
                    tr.Commit()
                End If
            Catch ex As System.Exception
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Picks a block reference, takes the box of its visible pieces from GetBlockRect, widens it by
    ''' off, and joins the unlocked LINEs crossing that box with the extended join. Nothing is
    ''' committed if the pick is not a block reference, if the block has no kept pieces, or if no
    ''' line pair changes.
    ''' </summary>
    <CommandMethod("blkJoin")> _
    Public Sub blkjoin()
        Dim changedTag As Boolean = False
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        ' The margin, in drawing units, added on every side of the block box.
        Dim off As Double = 0.1
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim peBlk As PromptEntityResult
                Dim blkobj As Entity
                Dim pr As PromptSelectionResult
                peBlk = ed.GetEntity(vbLf & "交差線分を結合するブロックを指示 : ")
                If peBlk.Status = PromptStatus.OK Then
                    blkobj = CType(tr.GetObject(peBlk.ObjectId, OpenMode.ForRead), Entity)
                    If TypeOf blkobj Is BlockReference Then
                        Dim minx As Double
                        Dim miny As Double
                        Dim maxx As Double
                        Dim maxy As Double
                        Dim AcDbObjColl As DBObjectCollection = GetBlockRect(peBlk.ObjectId, minx, miny, maxx, maxy)
                        If AcDbObjColl.Count > 0 Then
                            ' The box is widened by off so lines ending exactly on the block's
                            ' outline are still caught by the crossing window.
                            Dim crn1 As Point3d = New Point3d(minx - off, miny - off, 0)
                            Dim crn2 As Point3d = New Point3d(maxx + off, maxy + off, 0)
                            Dim lockName As String
                            lockName = GetLockedLayerNames(db)
                            Dim acTypValAr(3) As TypedValue
                            acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
                            acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "<not"), 1)
                            acTypValAr.SetValue(New TypedValue(DxfCode.LayerName, lockName), 2)
                            acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "not>"), 3)
                            pr = ed.SelectCrossingWindow(crn1, crn2, _
                                                    New SelectionFilter(acTypValAr))
                            If pr.Status = PromptStatus.OK Then
                                Dim sls As SelectionSet = pr.Value()
                                If sls.Count > 1 Then
                                    changedTag = SsLineJoint(doc, tr, sls, True) '拡張JOINTあり
                                End If
                            End If
                            If changedTag Then
                                tr.Commit()
                            End If
                        End If
                    End If
                End If
            Catch ex As System.Exception
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Without the extended join, lines differing in layer, linetype or colour are left apart.
    ''' </summary>
    <CommandMethod("LineJoin")> _
    Public Sub LineJoin()
        ' Lets the user pick lines directly; lines on locked layers are filtered out. SsLineJoint
        ' then runs without the extended join.
        Dim changedTag As Boolean = False
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim lockName As String
                lockName = GetLockedLayerNames(db)
                Dim acTypValAr(3) As TypedValue
                acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
                acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "<not"), 1)
                acTypValAr.SetValue(New TypedValue(DxfCode.LayerName, lockName), 2)
                acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "not>"), 3)
                Dim acSelFtr As SelectionFilter = New SelectionFilter(acTypValAr)
                Dim pr As PromptSelectionResult
                ed.WriteMessage(vbLf & "結合する LINE を選択して下さい.")
                ' The filter applies during picking, so other object types and lines on locked
                ' layers are simply left out of the selection.
                pr = ed.GetSelection(acSelFtr)
                If pr.Status = PromptStatus.OK Then
                    Dim sls As SelectionSet = pr.Value()
                    If sls.Count > 1 Then
                        changedTag = SsLineJoint(doc, tr, sls, False) '拡張JOINTなし
                    End If
                End If
                If changedTag Then
                    tr.Commit()
                End If
            Catch ex As System.Exception
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
    End Sub


    '与えられたBlockReferenceとのLineトリム
    Public Function BlockTrim(ByRef doc As Document, ByRef tr As Transaction, ByVal blkRef As BlockReference, ByVal off As Double) As Boolean
        ' Trims the unlocked LINEs that cross the block box, widened by off, against the pieces
        ' GetBlockRect returns. A line's cut points are its intersections with those pieces, the
        ' ends of collinear block lines that lie on it, and one of its own ends if that end is
        ' inside the box. The farthest pair of cut points decides the change. Returns True when at
        ' least one line changed; the caller commits.
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim ret As Boolean = False
        Dim minx As Double
        Dim miny As Double
        Dim maxx As Double
        Dim maxy As Double
        Dim AcDbObjColl As DBObjectCollection = GetBlockRect(blkRef.ObjectId, minx, miny, maxx, maxy)
        ' A block with no visible line, arc, circle or polyline leaves nothing to cut against, so
        ' no selection is made.
        If AcDbObjColl.Count <= 0 Then Return ret
        Dim crn1 As Point3d = New Point3d(minx - off, miny - off, 0)
        Dim crn2 As Point3d = New Point3d(maxx + off, maxy + off, 0)
        Dim lockName As String
        lockName = GetLockedLayerNames(db)
        Dim acTypValAr(3) As TypedValue
        acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LINE"), 0)
        acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "<not"), 1)
        acTypValAr.SetValue(New TypedValue(DxfCode.LayerName, lockName), 2)
        acTypValAr.SetValue(New TypedValue(DxfCode.Operator, "not>"), 3)
        Dim resp As PromptSelectionResult
        resp = ed.SelectCrossingWindow(crn1, crn2, _
                                New SelectionFilter(acTypValAr))
        ' A cancelled or failed selection returns False with no line touched.
        If resp.Status <> PromptStatus.OK Then Return ret
        Dim sset = resp.Value.GetObjectIds()
        Dim bt As BlockTable
        bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Dim modelSpace As BlockTableRecord
        ' Model space is opened for write once, before the loop, to hold the second halves of
        ' split lines.
        modelSpace = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim ob As ObjectId
        For Each ob In sset
            Dim onLines As Point3dCollection = New Point3dCollection
            Dim ln1 As Teigha.DatabaseServices.Line = TryCast(tr.GetObject(ob, OpenMode.ForWrite), Teigha.DatabaseServices.Line)
            For Each obj As Object In AcDbObjColl
                Dim onp As Point3dCollection = New Point3dCollection()
                ' Overlapping line pieces give no single crossing point, so the block line's own
                ' ends on ln1 are added as cut points instead.
                ln1.IntersectWith(obj, Intersect.OnBothOperands, onp, IntPtr.Zero, IntPtr.Zero)
                If TypeOf obj Is Teigha.DatabaseServices.Line Then
                    Dim ln2 As Teigha.DatabaseServices.Line = TryCast(obj, Teigha.DatabaseServices.Line)
                    'オーバーラップしているか調べる
                    If IsPointOnLine(ln2.StartPoint, ln1.StartPoint, ln1.EndPoint) Then
                        onp.Add(ln2.StartPoint)
                    End If
                    If IsPointOnLine(ln2.EndPoint, ln1.StartPoint, ln1.EndPoint) Then
                        onp.Add(ln2.EndPoint)
                    End If
                End If
                If Not onp Is Nothing Then
                    Dim j As Integer
                    For j = 0 To onp.Count - 1
                        onLines.Add(onp(j))
                    Next
                End If
            Next
            ' A line end inside the block box is itself a cut point, and only that end moves. When
            ' both ends are inside, only the start is handled (ElseIf).
            Dim maxflg As Integer = 0
            ' This inside test uses the box without the off margin.
            If ((ln1.StartPoint.X >= minx) And (ln1.StartPoint.X <= maxx) _
            And (ln1.StartPoint.Y >= miny) And (ln1.StartPoint.Y <= maxy)) Then
                onLines.Add(ln1.StartPoint)
                maxflg = 1
            ElseIf ((ln1.EndPoint.X >= minx) And (ln1.EndPoint.X <= maxx) _
            And (ln1.EndPoint.Y >= miny) And (ln1.EndPoint.Y <= maxy)) Then
                onLines.Add(ln1.EndPoint)
                maxflg = 2
            End If
            ' At least two points are needed for a farthest pair; a line touching the block once
            ' and with no end inside is left as it is.
            If onLines.Count >= 2 Then
                Dim p1 As Point3d = New Point3d(0, 0, 0)
                Dim p2 As Point3d = New Point3d(0, 0, 0)
                If MaxDistPts(onLines, p1, p2) = True Then
                    ' Example with the end inside: the line (-10,0)-(5,0) meets a block of
                    ' vertical lines at x=0 and x=10, running from y -5 to 5. The cut points are
                    ' (0,0), then the end (5,0), so p1 is (0,0) and the line becomes
                    ' (-10,0)-(0,0). Because the inside end is added last, p1 is the other point
                    ' of the pair in such cases.
                    If maxflg = 1 Then
                        ln1.StartPoint = p1
                    ElseIf maxflg = 2 Then
                        ln1.EndPoint = p1
                    Else
                        ' Example with both ends outside: the line (-10,0)-(20,0) against the same
                        ' block gives cut points (0,0) and (10,0). ln1 becomes (-10,0)-(0,0) and
                        ' the copy (10,0)-(20,0), which removes the part across the block. The
                        ' copy keeps ln1's layer, linetype and colour.
                        Dim ln2 As New Teigha.DatabaseServices.Line()
                        ln2.CopyFrom(ln1)
                        If ln1.StartPoint.DistanceTo(p1) < ln1.StartPoint.DistanceTo(p2) Then
                            ln1.EndPoint = p1
                            ln2.StartPoint = p2
                        Else
                            ln1.EndPoint = p2
                            ln2.StartPoint = p1
                        End If
                        modelSpace.AppendEntity(ln2)
                        tr.AddNewlyCreatedDBObject(ln2, True)
                    End If
                    ret = True
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Nothing is committed unless BlockTrim changed at least one line.
    ''' </summary>
    <CommandMethod("blkCut")> _
    Public Sub blkcut()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        ' The margin, in drawing units, added around the block box before lines are selected.
        Dim off As Double = 0.1
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim peBlk As PromptEntityResult
                Dim blkobj As Entity
                peBlk = ed.GetEntity(vbLf & "交差線分をカットするブロックを指示 : ")
                If peBlk.Status = PromptStatus.OK Then
                    blkobj = CType(tr.GetObject(peBlk.ObjectId, OpenMode.ForRead), Entity)
                    If TypeOf blkobj Is BlockReference Then
                        Dim blkRef As BlockReference = TryCast(blkobj, BlockReference)
                        'ブロックをbreak
                        If BlockTrim(doc, tr, blkRef, off) Then
                            tr.Commit()
                        End If
                    End If
                End If
            Catch ex As System.Exception
                Application.ShowAlertDialog(ex.Message)
            End Try

        End Using
    End Sub

    <CommandMethod("ntedn", CommandFlags.Modal)> _
    Public Shared Sub NtextEditN()
        ' ntedn edits in selection order; ntedy sorts by position and can add texts.
        NtextEdit(False)
    End Sub

    <CommandMethod("ntedy", CommandFlags.Modal)> _
    Public Shared Sub NtextEditY()
        NtextEdit(True)
    End Sub

    'Entity選択でTEXTを選んでいき、ダイアログで一気に文字を書き換える.
    '座標順選択ならソートして追加も行える.選択順選択は追加が行われない.
    Public Shared Sub NtextEdit(ByVal sortFlag As Boolean)
        ' Lets the user pick single-line texts and shows their strings one per line in Form1. On
        ' OK each line is written back to the text at the same position in TxtAry, and texts whose
        ' line is empty or missing are erased. With sortFlag and at least two texts, the texts are
        ' first ordered across or down the page, and extra lines become new texts. Everything
        ' happens in one transaction, committed only on OK.
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim txtflt(0) As TypedValue
                ' The "TEXT" filter takes single-line text only, so MText is not selected.
                txtflt.SetValue(New TypedValue(DxfCode.Start, "TEXT"), 0)
                Dim selft As SelectionFilter = New SelectionFilter(txtflt)
                If sortFlag Then
                    ed.WriteMessage(vbLf & "座標順で一括編集する TEXT をガバっと選択して下さい.")
                Else
                    ed.WriteMessage(vbLf & "選択順で一括編集する TEXT を順に選択して下さい.")
                End If

                Dim resp As PromptSelectionResult = ed.GetSelection(selft)
                If resp.Status = PromptStatus.OK Then
                    Dim sset As SelectionSet = resp.Value()
                    If sset.Count > 0 Then
                        Dim edform As Form1 = New Form1()
                        If sortFlag Then
                            edform.Text = "NTED-Y : TEXT 一括編集(座標順=追加可能）"
                        Else
                            edform.Text = "NTED-N : TEXT 一括編集(選択順=追加不可）"
                        End If
                        ' ReDim without Preserve replaces TxtAry, so entries from an earlier run
                        ' are gone.
                        ReDim TxtAry(sset.Count - 1)
                        Dim i As Integer
                        i = 0
                        Dim ob As SelectedObject
                        Dim txt As DBText
                        For Each ob In sset
                            If Not IsDBNull(ob) Then
                                txt = tr.GetObject(ob.ObjectId, OpenMode.ForRead)
                                If Not IsDBNull(txt) Then
                                    ' With on an array element writes into the element itself, not
                                    ' into a copy of the structure.
                                    With TxtAry(i)
                                        .index = i
                                        .txtString = txt.TextString
                                        .objId = txt.ObjectId
                                        ' For justifications other than BaseLeft the alignment
                                        ' point is the anchor, so it is the point used for sorting
                                        ' and stepping.
                                        If txt.Justify = AttachmentPoint.BaseLeft Then
                                            .txtPos = txt.Position
                                        Else
                                            .txtPos = txt.AlignmentPoint
                                        End If
                                    End With
                                    i += 1
                                End If
                            End If
                        Next ob 'sset
                        If TxtAry.Length > 0 Then
                            Dim sortsw As Integer
                            sortsw = 0
                            If TxtAry.Length > 1 Then
                                Dim minx As Double, miny As Double
                                Dim maxx As Double, maxy As Double
                                RectTxtAry(minx, miny, maxx, maxy)
                                Dim sortVertical As Boolean
                                ' Texts spread wider vertically than horizontally are taken as a
                                ' column and ordered top to bottom (Y descending); otherwise left
                                ' to right (X ascending). Without sortFlag sortsw stays 0 and
                                ' selection order is kept.
                                sortVertical = (maxy - miny) > (maxx - minx)
                                If sortFlag Then
                                    If sortVertical Then
                                        sortsw = 2 'Y軸でソート
                                    Else
                                        sortsw = 1 'X軸でソート
                                    End If
                                End If
                                ' The form also receives the chosen mode, 0, 1 or 2, as used by
                                ' SortTxtAry.
                                edform.sortSw = sortsw
                                If sortsw > 0 Then
                                    SortTxtAry(sortsw)
                                End If
                            End If
                            DispTxtAry(edform)
                            Dim dret As System.Windows.Forms.DialogResult
                            ' The dialog is modal, so the command waits here while the user edits
                            ' the lines.
                            dret = Application.ShowModalDialog(edform)
                            If dret = System.Windows.Forms.DialogResult.OK Then
                                ' Result lines map one-to-one onto TxtAry in the order shown in
                                ' the dialog, so the sort above decides which object each line
                                ' edits.
                                Dim resAry() As String = Split(edform.TextBox1.Text, vbCrLf)
                                'resAry()をTxtArry()に戻す
                                For i = 0 To resAry.Length - 1
                                    ' Lines beyond the number of texts are skipped here and
                                    ' handled below.
                                    If i < TxtAry.Length Then
                                        txt = tr.GetObject(TxtAry(i).objId, OpenMode.ForWrite)
                                        ' An empty line erases its text. Text is only written when
                                        ' it changed, so unchanged objects are not modified.
                                        If resAry(i) <> "" Then
                                            If txt.TextString <> resAry(i) Then
                                                txt.TextString = resAry(i)
                                            End If
                                        Else
                                            txt.Erase()
                                        End If
                                    End If
                                Next 'i
                                ' Fewer lines than texts: the texts past the last line are erased.
                                If TxtAry.Length > resAry.Length Then
                                    '消す
                                    For i = resAry.Length To TxtAry.Length - 1
                                        txt = tr.GetObject(TxtAry(i).objId, OpenMode.ForWrite)
                                        txt.Erase()
                                    Next
                                End If
                                Dim m As Integer
                                m = TxtAry.Length
                                ' Extra lines only create texts when sorting was on and at least
                                ' two texts existed, since the step is taken from the last two.
                                ' For ntedn and single-text selections extra lines are dropped.
                                If sortsw > 0 And m > 1 And resAry.Length > m Then
                                    'ソートされ,数が増大しているなら等間隔で増やす
                                    Dim incx As Double = 0
                                    Dim incy As Double = 0
                                    If sortsw = 2 Then
                                        ' Example: the last two Y positions are 100 and 95, so
                                        ' incy=-5 and new texts go to 90, 85 and on. Only one axis
                                        ' steps; the other stays at the last text's value.
                                        incy = TxtAry(m - 1).txtPos.Y - TxtAry(m - 2).txtPos.Y
                                    Else
                                        incx = TxtAry(m - 1).txtPos.X - TxtAry(m - 2).txtPos.X
                                    End If
                                    Dim bt As BlockTable
                                    bt = TryCast(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
                                    Dim model As BlockTableRecord
                                    model = TryCast(tr.GetObject(bt.Item("*Model_Space"), OpenMode.ForWrite), BlockTableRecord)
                                    Dim org As Teigha.DatabaseServices.DBText
                                    ' The last text in sorted order is the template for every
                                    ' added text.
                                    org = tr.GetObject(TxtAry(m - 1).objId, OpenMode.ForWrite)
                                    Dim cnt As Integer
                                    ' cnt starts at 1, so the first added text lands one step past
                                    ' the last existing one rather than on top of it.
                                    cnt = 1
                                    For i = m To resAry.Length - 1
                                        Dim newTxt As Teigha.DatabaseServices.DBText
                                        ' Each new text is a clone of the last sorted text,
                                        ' keeping its style, height and justification. New texts
                                        ' are always appended to model space.
                                        newTxt = TryCast(org.Clone(), Teigha.DatabaseServices.DBText)
                                        newTxt.TextString = resAry(i)
                                        If newTxt.Justify = AttachmentPoint.BaseLeft Then
                                            ' Position or AlignmentPoint moves depending on the
                                            ' justification, the same point NtextEdit read into
                                            ' txtPos, and Z is set to 0.
                                            newTxt.Position = New Point3d(newTxt.Position.X + incx * cnt, newTxt.Position.Y + incy * cnt, 0)
                                        Else
                                            newTxt.AlignmentPoint = New Point3d(newTxt.AlignmentPoint.X + incx * cnt, newTxt.AlignmentPoint.Y + incy * cnt, 0)
                                        End If
                                        model.AppendEntity(newTxt)
                                        tr.AddNewlyCreatedDBObject(newTxt, True)
                                        cnt += 1
                                    Next
                                    bt.Dispose()
                                    model.Dispose()
                                End If
                                ' Committed only on OK; cancelling leaves every text untouched
                                ' when the transaction is disposed.
                                tr.Commit()
                            End If
                            ' The form is disposed whether the dialog ended with OK or not.
                            edform.Dispose()
                        End If
                    End If
                End If
            Catch ex As System.Exception
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
    End Sub

    'BlkAry()を名前順でソート
    Public Shared Sub SortBlkAry()
        ' An exchange sort of BlkAry by upper-cased name with n(n-1)/2 comparisons. It is not
        ' stable, so names that differ only in case keep no set order. Example: "b", "A", "c"
        ' become "A", "b", "c".
        If BlkAry.Length <= 1 Then Exit Sub
        Dim i As Integer, j As Integer
        Dim t As BlkRecord
        For i = 0 To BlkAry.Length - 2
            For j = i + 1 To BlkAry.Length - 1
                ' ToUpper makes the order ignore case.
                If BlkAry(i).blkName.ToUpper() > BlkAry(j).blkName.ToUpper() Then
                    t = BlkAry(i)
                    BlkAry(i) = BlkAry(j)
                    BlkAry(j) = t
                End If
            Next
        Next 'i
    End Sub

    ''' <summary>
    ''' Lists the drawing's named blocks in Form2 and inserts the chosen one at the origin of the
    ''' current space with its attribute references, then commits. Placement is then handed to
    ''' queued commands. On OK the new reference is copied to the clipboard with base point 0,0,
    ''' erased, and a paste is started. On Yes the name goes into users1 and BLKINLSP runs.
    ''' Cancelling, or typing text that no list item starts with, inserts nothing.
    ''' </summary>
    <CommandMethod("blkin", CommandFlags.Modal)> _
    Public Shared Sub BlkIn()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim bt As BlockTable
                ' With openErased set to False, erased block definitions are not returned.
                bt = TryCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead, False), BlockTable)
                Dim elem As IEnumerator = bt.GetEnumerator()
                Dim btrId As ObjectId
                Dim sn As Integer
                sn = 0
                Do While elem.MoveNext()
                    btrId = elem.Current
                    Dim btr As BlockTableRecord = tr.GetObject(btrId, OpenMode.ForRead, False)
                    ' For an empty name Left gives an empty string, which passes the test below.
                    Dim firstChar As String = Left(btr.Name, 1)
                    ' Block names starting with "*", "_" or "$" are left out of the list.
                    If firstChar <> "*" And firstChar <> "_" And firstChar <> "$" Then
                        sn += 1
                        ' Each run regrows the array from one element, so it ends with exactly sn
                        ' entries whatever a previous run left.
                        ReDim Preserve BlkAry(sn - 1)
                        With BlkAry(sn - 1)
                            .objId = btrId
                            .blkName = btr.Name
                        End With
                    End If
                Loop
                ' With no block listed, the dialog is not shown and BlkAry keeps what it held
                ' before.
                If sn > 0 Then
                    SortBlkAry()
                    Dim fm2 As Form2
                    fm2 = New Form2()
                    Dim i As Integer
                    ' Items are added in BlkAry order, so a list index is also a BlkAry index.
                    For i = 0 To BlkAry.Length - 1
                        fm2.ListBox1.Items.Add(BlkAry(i).blkName)
                    Next 'i
                    Dim ret As System.Windows.Forms.DialogResult
                    ret = Application.ShowModalDialog(fm2)
                    ' OK and Yes each lead to a different placement path below.
                    If ret = System.Windows.Forms.DialogResult.OK Or ret = System.Windows.Forms.DialogResult.Yes Then
                        ' ブロックが指定された.
                        Dim bname As String
                        bname = fm2.TextBox1.Text()
                        Dim idx As Integer
                        ' FindString matches by prefix, ignoring case, and returns the first item,
                        ' so a typed prefix picks the first block in sorted order.
                        idx = fm2.ListBox1.FindString(bname)
                        ' FindString returns -1 when no item starts with the text, which skips the
                        ' insertion.
                        If idx >= 0 And BlkAry.Length > idx Then
                            Dim objid As ObjectId
                            objid = BlkAry(idx).objId
                            ' The name is taken back from BlkAry, so the lookup in bt below uses
                            ' the stored name rather than what was typed.
                            bname = BlkAry(idx).blkName
                            If objid <> ObjectId.Null Then
                                '原点でBlkを挿入する.
                                Using acBlkRefInsert As New BlockReference(New Point3d(0, 0, 0), objid)
                                    Dim modelSpace As BlockTableRecord
                                    ' CurrentSpaceId is the space active in the editor, which may
                                    ' be paper space.
                                    modelSpace = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)
                                    modelSpace.AppendEntity(acBlkRefInsert)
                                    tr.AddNewlyCreatedDBObject(acBlkRefInsert, True)
                                    ' アトリビュートがあればそのコピーをBlockReferenceに加える.
                                    Dim blkDef As BlockTableRecord
                                    ' The lookup by name returns the same record as objid above.
                                    blkDef = tr.GetObject(bt(bname), OpenMode.ForWrite)
                                    If blkDef.HasAttributeDefinitions Then
                                        For Each objid In blkDef
                                            Dim dbob As DBObject = tr.GetObject(objid, OpenMode.ForRead)
                                            If TypeOf dbob Is AttributeDefinition Then
                                                Dim attdef As AttributeDefinition
                                                attdef = dbob
                                                ' Constant attribute definitions stay in the block
                                                ' definition; only the others get an attribute
                                                ' reference, placed through the block transform.
                                                If Not attdef.Constant Then
                                                    Using attref As New AttributeReference()
                                                        ' SetAttributeFromBlock copies the definition's
                                                        ' properties through the block transform; the
                                                        ' position and default text are then set explicitly.
                                                        attref.SetAttributeFromBlock(attdef, acBlkRefInsert.BlockTransform)
                                                        attref.Position = attdef.Position.TransformBy(acBlkRefInsert.BlockTransform)
                                                        attref.TextString = attdef.TextString
                                                        acBlkRefInsert.AttributeCollection.AppendAttribute(attref)
                                                        tr.AddNewlyCreatedDBObject(attref, True)
                                                    End Using
                                                End If
                                            End If
                                        Next
                                    End If

                                    ' Committed before queuing commands: queued strings run after
                                    ' this command ends, and "L" must then find the inserted
                                    ' reference as the last entity.
                                    tr.Commit()
                                    If ret = System.Windows.Forms.DialogResult.OK Then
                                        'COPYBASE命令を使う
                                        doc.SendStringToExecute("copybase L " & vbCr & "0,0 ", True, False, False)
                                        doc.SendStringToExecute("erase L " & vbCr, True, False, False)
                                        doc.SendStringToExecute("pasteclip ", True, False, False)
                                    Else
                                        'USERS1システム変数を使う
                                        Application.SetSystemVariable("users1", bname)
                                        ' This method does not erase the reference inserted above
                                        ' on this path; the queued command reads the block name
                                        ' from users1.
                                        doc.SendStringToExecute("BLKINLSP ", True, False, False)
                                    End If
                                End Using 'BlockReference
                            End If 'objid=null
                        End If
                    End If
                    fm2.Dispose()
                End If 'sn>0
            Catch ex As Teigha.Runtime.Exception
                ' Only Teigha.Runtime.Exception is caught here. Other exceptions leave the method,
                ' and the Using still disposes the transaction.
                Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
    End Sub
End Class
