Imports System.IO
Imports System.Windows.Forms

' The tests share the host's drawing, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the host's command line as a user does.
Friend Module Host
    ' A new drawing with the plug-in loaded, then the given command lines.
    Function Session(ParamArray lines As String()) As String
        CadHost.NewDrawing()
        Return Run({"netload " & GetType(CadBlockTools).Assembly.Location}.Concat(lines).ToArray())
    End Function

    Function Run(ParamArray lines As String()) As String
        Dim output As New StringWriter()
        CadHost.Run(New StringReader(String.Join(vbLf, lines)), output)
        Return output.ToString()
    End Function

    ' The entity lines of the host's `list`.
    Function List() As String()
        Return Run("list").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Replace("Command: ", "")) _
            .Where(Function(s) s.Trim() <> "").ToArray()
    End Function

    ' Answers the next dialog of type T, once it is shown, from the dialog's own message loop.
    Sub Answer(Of T As Form)(act As Action(Of T))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Return
                                   timer.Dispose()
                                   act(f)
                               End Sub
        timer.Start()
    End Sub

    Function Find(Of C As Control)(f As Form, name As String) As C
        Return CType(f.Controls(name), C)
    End Function
End Module
