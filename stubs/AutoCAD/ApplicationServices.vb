' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices namespace: the document manager,
' documents, system variables and dialogs, with the members that the plug-ins and the console
' stand-in call.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Private Shared ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"ACADVER", "25.1s (stand-in)"},
            {"SECURELOAD", 1},
            {"XREFLAYER", ""}
        }
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        ''' <summary>Nothing for a variable that the stand-in does not know.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            ' AutoCAD throws for a variable name that it does not know.
            Dim value As Object = Nothing
            variables.TryGetValue(name, value)
            Return value
        End Function
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            ' Any name is accepted and any value is stored. AutoCAD rejects an unknown or
            ' read-only variable and a value of the wrong type or range.
            variables(name) = value
        End Sub
        Public Shared Sub UpdateScreen()
            Windows.Forms.Application.DoEvents()
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class Application
        Public Shared Function ShowModalDialog(form As Form) As DialogResult
            Return form.ShowDialog()
        End Function
        Public Shared Sub ShowModelessDialog(form As Form)
            form.Show()
            Windows.Forms.Application.DoEvents()
        End Sub
    End Class

    Public Class Document
        Private Shared unnamed As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsNamedDrawing As Boolean
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New Editor
        ''' <summary>What SendStringToExecute queued; the host runs it after the current command.</summary>
        Public ReadOnly Property SentStrings As New Queue(Of String)

        Friend Sub New(fileName As String)
            If fileName = "" Then
                unnamed += 1
                Name = "Drawing" & unnamed & ".dwg"
                Database = New Database(True, False)
            Else
                Name = IO.Path.GetFullPath(fileName)
                IsNamedDrawing = True
                Database = New Database(False, False)
                Database.ReadDwgFile(Name, FileOpenMode.OpenForReadAndAllShare, False, "")
            End If
        End Sub

        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            ' The activate, wrapUpInactiveDoc and echoCommand flags are ignored, so the string is
            ' never echoed.
            SentStrings.Enqueue(command)
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)
        Friend ReadOnly Documents As New List(Of Document)
        Public Property MdiActiveDocument As Document

        Public ReadOnly Property Count As Integer
            Get
                Return Documents.Count
            End Get
        End Property
        Friend Function Activate(doc As Document) As Document
            Documents.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return Documents.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class DocumentCollectionExtension
        ''' <summary>A new unnamed drawing (the stand-in has no templates), made the active one.</summary>
        Public Shared Function Add(manager As DocumentCollection, templateFileName As String) As Document
            Return manager.Activate(New Document(""))
        End Function
        Public Shared Function Open(manager As DocumentCollection, fileName As String, Optional forReadOnly As Boolean = False, Optional password As String = "") As Document
            ' The forReadOnly and password arguments are ignored.
            Return manager.Activate(New Document(fileName))
        End Function
    End Class

    Public NotInheritable Class DocumentExtension
        Public Shared Sub CloseAndDiscard(doc As Document)
            Dim manager = Core.Application.DocumentManager
            manager.Documents.Remove(doc)
            If manager.MdiActiveDocument Is doc Then manager.MdiActiveDocument = manager.Documents.LastOrDefault()
        End Sub
    End Class
End Namespace
