' Stand-in for the CAD host: its application, document and editor (prompts and selection).
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports HostMgd.EditorInput

Namespace HostMgd.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
        Friend Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function GetSystemVariable(name As String) As Object
            ' An unknown name throws the dictionary's KeyNotFoundException rather than the runtime
            ' exception the real call raises.
            Return SystemVariables(name)
        End Function

        ''' <summary>
        ''' Any name and any value type are stored, while the real call rejects names the host does
        ''' not know and values of the wrong type.
        ''' </summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            SystemVariables(name) = value
        End Sub

        Public Shared Sub ShowAlertDialog(message As String)
            ' Prints the message instead of opening a modal alert, so nothing waits for the user.
            CadHost.Out.WriteLine(vbLf & "[alert] " & message)
        End Sub

        Public Shared Function ShowModalDialog(formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Database()
        Public ReadOnly Property Editor As Editor

        Friend Sub New()
            Editor = New Editor(Database)
        End Sub

        ' The strings name the host's own commands and the user's LISP routine, which this
        ' stand-in does not have: they are printed, not run.
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            CadHost.Out.WriteLine(vbLf & "[queued] " & command.Replace(vbCr, "\r"))
        End Sub
    End Class
End Namespace

Namespace HostMgd.EditorInput
    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()

        Public Sub New(value As TypedValue())
            values = value
        End Sub

        ' DXF name and layer name (comma-separated lists, ignoring case), all required; what stands
        ' between "<not" and "not>" must not hold.
        Friend Function Passes(ent As Entity) As Boolean
            Dim results As New Stack(Of Boolean)
            results.Push(True)
            For Each tv As TypedValue In values
                Select Case tv.TypeCode
                    Case DxfCode.Operator
                        If CStr(tv.Value) = "<not" Then
                            results.Push(True)
                        Else
                            Dim inner As Boolean = results.Pop()
                            results.Push(results.Pop() And Not inner)
                        End If
                    Case DxfCode.Start
                        results.Push(results.Pop() And Listed(tv.Value, DxfName(ent)))
                    Case DxfCode.LayerName
                        results.Push(results.Pop() And Listed(tv.Value, ent.Layer))
                End Select
            Next
            Return results.Pop()
        End Function

        Private Shared Function Listed(names As String, name As String) As Boolean
            Return names.Split(","c).Contains(name, StringComparer.OrdinalIgnoreCase)
        End Function

        Private Shared Function DxfName(ent As Entity) As String
            Select Case ent.GetType().Name
                Case "Polyline" : Return "LWPOLYLINE"
                Case "DBText" : Return "TEXT"
                Case "AttributeDefinition" : Return "ATTDEF"
                Case "AttributeReference" : Return "ATTRIB"
                Case "BlockReference" : Return "INSERT"
                Case Else : Return ent.GetType().Name.ToUpperInvariant()
            End Select
        End Function
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly items As List(Of SelectedObject)

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            items = ids.Select(Function(id) New SelectedObject(id)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return items(index)
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return items.Select(Function(o) o.ObjectId).ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        ' Found nothing, or cancelled: a status other than OK and no value.
        Friend Sub New(ids As List(Of ObjectId), cancelled As Boolean)
            If cancelled Then
                Status = PromptStatus.Cancel
            ElseIf ids.Count = 0 Then
                Status = PromptStatus.Error
            Else
                Status = PromptStatus.OK
                Value = New SelectionSet(ids)
            End If
        End Sub
    End Class

    Public Class PromptEntityResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(id As ObjectId)
            ObjectId = id
            Status = If(id = ObjectId.Null, PromptStatus.Error, PromptStatus.OK)
        End Sub
    End Class

    ' Prompts read the host's next input line: handles separated by blanks.
    Public Class Editor
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Sub WriteMessage(message As String)
            CadHost.Out.Write(message)
        End Sub

        ' Keeps the typed order, once each, and drops what the filter rejects; an empty line cancels.
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            CadHost.Out.Write(vbLf & "Select objects: ")
            Dim answer As String = If(CadHost.ReadLine(), "").Trim()
            Dim ids As List(Of ObjectId) = answer.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf CadHost.IdOf).Distinct() _
                .Where(Function(id) id <> ObjectId.Null AndAlso filter.Passes(db.Item(Of Entity)(id))).ToList()
            Return New PromptSelectionResult(ids, answer = "")
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            WriteMessage(message)
            Return New PromptEntityResult(CadHost.IdOf(If(CadHost.ReadLine(), "").Trim()))
        End Function

        Public Function SelectCrossingWindow(pt1 As Point3d, pt2 As Point3d, filter As SelectionFilter) As PromptSelectionResult
            Dim window As New Point3dCollection() From {pt1, New Point3d(pt2.X, pt1.Y, 0), pt2, New Point3d(pt1.X, pt2.Y, 0)}
            Return SelectCrossingPolygon(window, filter)
        End Function

        ' Lines inside the polygon or crossing its edges; the plug-in's filters ask for LINEs alone.
        Public Function SelectCrossingPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            ' Every line in model space is tested whatever the view shows, whereas the real
            ' crossing selections find only objects visible on screen.
            Dim ids As List(Of ObjectId) = CadHost.ModelSpace().Where(Function(e) TypeOf e Is Line AndAlso filter.Passes(e) AndAlso Crosses(CType(e, Line), polygon)) _
                .Select(Function(e) e.ObjectId).ToList()
            Return New PromptSelectionResult(ids, False)
        End Function

        Private Shared Function Crosses(ln As Line, polygon As Point3dCollection) As Boolean
            Dim n As Integer = polygon.Count
            For i As Integer = 0 To n - 1
                If Line.Crosses(ln.StartPoint, ln.EndPoint, polygon(i), polygon((i + 1) Mod n)) Then Return True
            Next
            ' No edge crossed: inside when the start point is (ray casting).
            Dim inside As Boolean = False
            Dim p As Point3d = ln.StartPoint
            For i As Integer = 0 To n - 1
                Dim a As Point3d = polygon(i), b As Point3d = polygon((i + 1) Mod n)
                If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < a.X + (p.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
            Next
            Return inside
        End Function
    End Class
End Namespace
