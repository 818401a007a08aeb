' Part of the console stand-in: the few LISP functions that scripts and SendStringToExecute use
' here (setq, getvar, setvar, command, progn, princ).
Imports Autodesk.AutoCAD.EditorInput

Namespace AcCoreConsole
    Public Class Lisp
        Private Class Symbol
            Public Name As String
        End Class

        Private ReadOnly host As Host
        Private ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private text As String
        Private pos As Integer

        Public Sub New(host As Host)
            Me.host = host
        End Sub

        Public Function Eval(form As String) As Object
            text = form
            pos = 0
            Return Evaluate(Parse())
        End Function

        Private Function Parse() As Object
            Do While pos < text.Length AndAlso Char.IsWhiteSpace(text(pos))
                pos += 1
            Loop
            Dim c = text(pos)
            pos += 1
            Select Case c
                Case "("c
                    Dim list As New List(Of Object)
                    Do
                        Do While Char.IsWhiteSpace(text(pos))
                            pos += 1
                        Loop
                        If text(pos) = ")"c Then pos += 1 : Return list
                        list.Add(Parse())
                    Loop
                Case "'"c
                    Return New List(Of Object) From {New Symbol With {.Name = "quote"}, Parse()}
                Case """"c
                    Dim sb As New Text.StringBuilder
                    Do While text(pos) <> """"c
                        ' AutoLISP reads "\n" as a new line and "\t" as a tab; here the character
                        ' after a backslash is kept as it stands, so "\n" gives the letter n.
                        If text(pos) = "\"c Then pos += 1
                        sb.Append(text(pos))
                        pos += 1
                    Loop
                    pos += 1
                    Return sb.ToString()
            End Select
            Dim start = pos - 1
            Do While pos < text.Length AndAlso Not Char.IsWhiteSpace(text(pos)) AndAlso text(pos) <> ")"c AndAlso text(pos) <> "("c
                pos += 1
            Loop
            Dim atom = text.Substring(start, pos - start)
            Dim number As Double
            ' Every number becomes a Double. AutoLISP reads 1 as an integer and 1.0 as a real, so
            ' a setvar here hands SetSystemVariable a Double where AutoCAD would pass an integer.
            If Double.TryParse(atom, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then Return number
            Return New Symbol With {.Name = atom}
        End Function

        Private Function Evaluate(x As Object) As Object
            If TypeOf x Is Symbol Then
                Dim value As Object = Nothing
                variables.TryGetValue(CType(x, Symbol).Name, value)
                Return value
            End If
            If Not TypeOf x Is List(Of Object) Then Return x
            Dim list = CType(x, List(Of Object))
            Dim args = list.Skip(1).ToList()
            Select Case CType(list(0), Symbol).Name.ToLower()
                Case "quote"
                    Return args(0)
                Case "setq"
                    Dim value As Object = Nothing
                    For i = 0 To args.Count - 2 Step 2
                        value = Evaluate(args(i + 1))
                        variables(CType(args(i), Symbol).Name) = value
                    Next
                    Return value
                Case "getvar"
                    Return Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable(VariableName(Evaluate(args(0))))
                Case "setvar"
                    Dim value = Evaluate(args(1))
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable(VariableName(Evaluate(args(0))), value)
                    Return value
                Case "command"
                    Dim values = args.Select(AddressOf Evaluate).ToList()
                    For Each value In values.Skip(1)
                        CommandInput.Current.Pending.Enqueue(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                    Next
                    host.RunCommand(CStr(values(0)))
                    Return Nothing
                Case "progn"
                    Dim value As Object = Nothing
                    For Each arg In args
                        value = Evaluate(arg)
                    Next
                    Return value
                Case "princ"
                    If args.Count = 0 Then Return Nothing
                    Dim value = Evaluate(args(0))
                    Console.Write(value)
                    Return value
            End Select
            Console.WriteLine("; error: no function definition: " & CType(list(0), Symbol).Name.ToUpper())
            Return Nothing
        End Function

        Private Shared Function VariableName(value As Object) As String
            Return If(TypeOf value Is Symbol, CType(value, Symbol).Name, CStr(value))
        End Function
    End Class
End Namespace
