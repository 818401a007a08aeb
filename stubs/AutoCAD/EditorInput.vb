' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput namespace: the editor's command line and
' prompts. Prompts are answered from CommandInput.Current, the script that the console stand-in
' runs; the command line goes to standard output.
Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        None = 5000
        OK = 5100
        Cancel = -5002
    End Enum

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, result As String)
            Me.Status = status
            StringResult = result
        End Sub
    End Class

    Public Class PromptStringOptions
        Public Property Message As String
        Public Property AllowSpaces As Boolean
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class KeywordCollection
        Inherits List(Of String)
    End Class

    Public Class PromptKeywordOptions
        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Property AppendKeywordsToMessage As Boolean
        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    ''' <summary>
    ''' The text that answers the command line, read as AutoCAD reads a script: a space or a line end
    ''' ends a token, so an empty line (or a second space) is Enter; a quoted token keeps its spaces;
    ''' a LISP form is one token. Tokens put in Pending (by the LISP command function) come first.
    ''' </summary>
    Public Class CommandInput
        Public Shared Property Current As CommandInput
        Public ReadOnly Property Pending As New Queue(Of String)
        Private text As String
        Private pos As Integer

        Public Sub New(script As String)
            text = script.Replace(vbCr, "")
        End Sub

        ''' <summary>Text that runs before the rest of the script.</summary>
        Public Sub Insert(script As String)
            text = text.Substring(0, pos) & script.Replace(vbCr, vbLf) & text.Substring(pos)
        End Sub

        ''' <summary>The next token, "" for Enter, Nothing at the end of the script.</summary>
        Public Function NextToken() As String
            If Pending.Count > 0 Then Return Pending.Dequeue()
            If pos >= text.Length Then Return Nothing
            Dim start = pos
            Select Case text(pos)
                Case " "c, vbLf(0)
                    pos += 1
                    Return ""
                Case """"c
                    Dim close = text.IndexOf(""""c, pos + 1)
                    If close < 0 Then close = text.Length
                    pos = close + 1
                    SkipTerminator()
                    Return text.Substring(start + 1, Math.Max(0, close - start - 1))
                Case "("c
                    Dim depth = 0, inString = False
                    Do While pos < text.Length
                        Dim c = text(pos)
                        pos += 1
                        If inString Then
                            If c = "\"c Then
                                pos += 1
                            ElseIf c = """"c Then
                                inString = False
                            End If
                        ElseIf c = """"c Then
                            inString = True
                        ElseIf c = "("c Then
                            depth += 1
                        ElseIf c = ")"c Then
                            depth -= 1
                            If depth = 0 Then Exit Do
                        End If
                    Loop
                    Return text.Substring(start, Math.Min(pos, text.Length) - start)
            End Select
            Do While pos < text.Length AndAlso text(pos) <> " "c AndAlso text(pos) <> vbLf(0)
                pos += 1
            Loop
            Dim token = text.Substring(start, pos - start)
            SkipTerminator()
            Return token
        End Function

        ''' <summary>The rest of the line, spaces included (a string prompt that allows spaces).</summary>
        Public Function RestOfLine() As String
            If Pending.Count > 0 Then Return Pending.Dequeue()
            If pos >= text.Length Then Return Nothing
            Dim lineEnd = text.IndexOf(vbLf(0), pos)
            If lineEnd < 0 Then lineEnd = text.Length
            Dim line = text.Substring(pos, lineEnd - pos)
            pos = Math.Min(lineEnd + 1, text.Length)
            Return line
        End Function

        Private Sub SkipTerminator()
            If pos < text.Length AndAlso (text(pos) = " "c OrElse text(pos) = vbLf(0)) Then pos += 1
        End Sub
    End Class

    Public Class Editor
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        Private Function Answer(message As String, wholeLine As Boolean) As String
            Console.Write(vbLf & message)
            Dim input = CommandInput.Current
            Dim text = If(input Is Nothing, Nothing, If(wholeLine, input.RestOfLine(), input.NextToken()))
            Console.WriteLine(If(text, "*Cancel*"))
            Return text
        End Function

        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function

        ''' <summary>Enter gives OK with ""; the end of the script cancels.</summary>
        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim text = Answer(options.Message, options.AllowSpaces)
            If text Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            Return New PromptResult(PromptStatus.OK, text)
        End Function

        ''' <summary>A keyword is matched whole, or by a prefix that only one keyword has, without case.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim message = options.Message
            If options.AppendKeywordsToMessage Then message = message.TrimEnd(" "c, ":"c) & " [" & String.Join("/", options.Keywords) & "]: "
            Do
                Dim text = Answer(message, False)
                If text Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
                If text = "" AndAlso options.AllowNone Then Return New PromptResult(PromptStatus.None, "")
                Dim keyword = options.Keywords.FirstOrDefault(Function(k) k.Equals(text, StringComparison.OrdinalIgnoreCase))
                Dim prefixed = options.Keywords.Where(Function(k) text <> "" AndAlso k.StartsWith(text, StringComparison.OrdinalIgnoreCase)).ToList()
                If keyword Is Nothing AndAlso prefixed.Count = 1 Then keyword = prefixed(0)
                If keyword IsNot Nothing Then Return New PromptResult(PromptStatus.OK, keyword)
                If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, text)
                Console.WriteLine("Invalid option keyword.")
            Loop
        End Function
    End Class
End Namespace
