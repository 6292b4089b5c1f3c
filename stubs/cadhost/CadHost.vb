' Stand-in for the CAD host: its command line. Makes the drawing, loads plug-ins (netload) and runs
' their commands; one command a line, points as X,Y.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports HostMgd.ApplicationServices

Public Module CadHost
    Friend Out As TextWriter = Console.Out
    Private input As TextReader
    Private ReadOnly commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly instances As New Dictionary(Of Type, Object)
    Private target As BlockTableRecord
    Private currentLayer As String

    Public Sub Main()
        Console.OutputEncoding = New UTF8Encoding(False)
        NewDrawing()
        Run(Console.In, Console.Out)
    End Sub

    ' A new, empty drawing with the system variables at their start values.
    Public Sub NewDrawing()
        Application.DocumentManager.MdiActiveDocument = New Document()
        For i As Integer = 1 To 5
            Application.SetSystemVariable("USERR" & i, 0.0)
        Next
        Application.SetSystemVariable("USERS1", "")
        target = Db.Item(Of BlockTableRecord)(Db.CurrentSpaceId)
        currentLayer = "0"
    End Sub

    ' Runs the commands read from input against the current drawing until the input ends.
    Public Sub Run(input As TextReader, output As TextWriter)
        CadHost.input = input
        Out = output
        Do
            Out.Write(vbLf & "Command: ")
            Dim line As String = input.ReadLine()
            If line Is Nothing Then Exit Do
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue Do
            Try
                Execute(words)
            Catch ex As System.Exception
                Out.WriteLine(vbLf & "error: " & If(ex.InnerException, ex).Message)
            End Try
        Loop
        Out.WriteLine()
        Out.Flush()
    End Sub

    Friend Function ReadLine() As String
        Return input.ReadLine()
    End Function

    Private ReadOnly Property Db As Database
        Get
            Return Application.DocumentManager.MdiActiveDocument.Database
        End Get
    End Property

    ' The live model-space entity with this handle, or ObjectId.Null.
    Public Function IdOf(handle As String) As ObjectId
        Dim h As Long
        If Not Long.TryParse(handle, NumberStyles.HexNumber, CultureInfo.InvariantCulture, h) Then Return ObjectId.Null
        Return ModelSpace().Where(Function(e) e.ObjectId.Handle = h).Select(Function(e) e.ObjectId).FirstOrDefault()
    End Function

    Friend Function ModelSpace() As IEnumerable(Of Entity)
        Return Db.Item(Of BlockTableRecord)(Db.CurrentSpaceId).Ids.Select(Function(id) Db.Item(Of Entity)(id)).Where(Function(e) Not e.Erased).ToList()
    End Function

    Private Function Pt(text As String) As Point3d
        Dim xy As String() = text.Split(","c)
        Return New Point3d(Num(xy(0)), Num(xy(1)), 0)
    End Function

    Private Function Num(text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Function Show(value As Double) As String
        Return value.ToString("0.####", CultureInfo.InvariantCulture)
    End Function

    Private Function Show(p As Point3d) As String
        Return "(" & Show(p.X) & "," & Show(p.Y) & ")"
    End Function

    ' Adds the entity on the current layer to model space or to the block being defined.
    Private Sub Draw(ent As Entity)
        ent.Layer = currentLayer
        target.AppendEntity(ent)
        Out.WriteLine(ent.ObjectId.Handle.ToString("X"))
    End Sub

    Private Sub Execute(w As String())
        Select Case w(0).ToLowerInvariant()
            Case "netload"
                Dim asm As Assembly = Assembly.LoadFrom(Path.GetFullPath(String.Join(" ", w.Skip(1))))
                For Each m As MethodInfo In asm.GetTypes().SelectMany(Function(t) t.GetMethods())
                    Dim cmd As CommandMethodAttribute = m.GetCustomAttribute(Of CommandMethodAttribute)()
                    If cmd IsNot Nothing Then commands(cmd.GlobalName) = m
                Next
                Out.WriteLine(String.Join(" ", commands.Keys))
            Case "layer"
                Dim layers As LayerTable = Db.Item(Of LayerTable)(Db.LayerTableId)
                Dim rec As LayerTableRecord
                Try
                    rec = Db.Item(Of LayerTableRecord)(layers(w(1)))
                Catch ex As Teigha.Runtime.Exception
                    rec = New LayerTableRecord With {.Name = w(1)}
                    Db.AddRecord(Db.LayerTableId, rec)
                End Try
                rec.IsHidden = w.Contains("hidden")
                rec.IsFrozen = w.Contains("frozen")
                rec.IsLocked = w.Contains("locked")
                currentLayer = rec.Name
            Case "line"
                Draw(New Line With {.StartPoint = Pt(w(1)), .EndPoint = Pt(w(2))})
            Case "circle"
                Draw(New Circle With {.Center = Pt(w(1)), .Radius = Num(w(2))})
            Case "arc"
                Draw(New Arc With {.Center = Pt(w(1)), .Radius = Num(w(2)), .StartAngle = Num(w(3)) * Math.PI / 180, .EndAngle = Num(w(4)) * Math.PI / 180})
            Case "pline"
                Draw(New Polyline With {.Vertices = w.Skip(1).Select(Function(s) New Point2d(Pt(s).X, Pt(s).Y)).ToArray()})
            Case "text"
                Draw(New DBText With {.Position = Pt(w(1)), .TextString = String.Join(" ", w.Skip(2))})
            Case "block"
                target = New BlockTableRecord With {.Name = w(1), .Origin = Pt(w(2))}
                Db.AddRecord(Db.BlockTableId, target)
            Case "attdef"
                Draw(New AttributeDefinition With {.Position = Pt(w(1)), .Tag = w(2), .TextString = w(3), .Constant = w.Contains("constant")})
            Case "endblock"
                target = Db.Item(Of BlockTableRecord)(Db.CurrentSpaceId)
            Case "insert"
                Dim blocks As BlockTable = Db.Item(Of BlockTable)(Db.BlockTableId)
                ' The real INSERT command also fills a new reference with attribute references
                ' made from the block's attribute definitions; here the reference starts with
                ' none, so list shows attributes only after a plug-in appends them.
                Dim ref As New BlockReference(Pt(w(2)), blocks(w(1))) With {.Layer = currentLayer}
                Db.Item(Of BlockTableRecord)(Db.CurrentSpaceId).AppendEntity(ref)
                Out.WriteLine(ref.ObjectId.Handle.ToString("X"))
            Case "setvar"
                Dim value As Object = If(TypeOf Application.GetSystemVariable(w(1)) Is Double, CObj(Num(w(2))), String.Join(" ", w.Skip(2)))
                Application.SetSystemVariable(w(1), value)
            Case "getvar"
                Out.WriteLine(Convert.ToString(Application.GetSystemVariable(w(1)), CultureInfo.InvariantCulture))
            Case "list"
                For Each e As Entity In ModelSpace()
                    Out.WriteLine(e.ObjectId.Handle.ToString("X") & " " & e.GetType().Name & " " & e.Layer & " " & Describe(e))
                    If TypeOf e Is BlockReference Then
                        For Each id As ObjectId In CType(e, BlockReference).AttributeCollection
                            Dim att As AttributeReference = Db.Item(Of AttributeReference)(id)
                            Out.WriteLine("  " & att.Tag & " = " & att.TextString)
                        Next
                    End If
                Next
            Case Else
                Dim m As MethodInfo = Nothing
                If Not commands.TryGetValue(w(0), m) Then
                    Out.WriteLine("Unknown command """ & w(0) & """")
                    Return
                End If
                Dim instance As Object = Nothing
                If Not m.IsStatic AndAlso Not instances.TryGetValue(m.DeclaringType, instance) Then
                    instance = Activator.CreateInstance(m.DeclaringType)
                    instances(m.DeclaringType) = instance
                End If
                m.Invoke(instance, Nothing)
        End Select
    End Sub

    Private Function Describe(e As Entity) As String
        Select Case e.GetType().Name
            Case "Line"
                Dim ln As Line = CType(e, Line)
                Return Show(ln.StartPoint) & " " & Show(ln.EndPoint)
            Case "Circle"
                Dim c As Circle = CType(e, Circle)
                Return Show(c.Center) & " r=" & Show(c.Radius)
            Case "Arc"
                Dim a As Arc = CType(e, Arc)
                Return Show(a.Center) & " r=" & Show(a.Radius) & " " & Show(a.StartAngle * 180 / Math.PI) & "-" & Show(a.EndAngle * 180 / Math.PI)
            Case "Polyline"
                Return String.Join(" ", CType(e, Polyline).Vertices.Select(Function(v) Show(New Point3d(v.X, v.Y, 0))))
            Case "BlockReference"
                Dim ref As BlockReference = CType(e, BlockReference)
                Return Db.Item(Of BlockTableRecord)(ref.BlockTableRecord).Name & " " & Show(ref.Position)
            Case Else
                Dim t As DBText = CType(e, DBText)
                Return Show(t.Position) & " " & t.TextString
        End Select
    End Function
End Module
