' Runs drawing queries inside AutoCAD and writes their results to output.json in this assembly's
' folder, which Commands.RunAccore reads back after accoreconsole netloads this assembly and runs
' the named command. The Commons6 helpers find the active document, its database and editor, start
' transactions, and open drawings in memory. AcadDrawing pairs a database with a transaction the
' caller owns, so table lookups go through that transaction. The output commands write one name
' per line ending in vbNewLine, and RunAccore splits that text on vbCrLf.
Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Public Class Commons6
    ''' <summary>
    ''' When False, ThisDocument, ThisDatabase and NewTrans return Nothing without touching the
    ''' document manager, and ThisEditor then returns Nothing through its caught exception.
    ''' </summary>
    Friend Shared IamActivated As Boolean = True 'Is Me a separate plugin or inside other pulgin

    Public Shared Function ThisDocument() As Document
        If IamActivated = False Then
            Return Nothing
        End If

        Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
    End Function

    ''' <summary>
    ''' Get current active document Editor
    ''' </summary>
    Public Shared Function ThisEditor() As Editor
        Try
            Return ThisDocument.Editor
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Current document Database
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function ThisDatabase() As Database
        If IamActivated = False Then
            Return Nothing
        End If

        Try
            Return ThisDocument.Database
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function ThisFileName(Optional data As Database = Nothing) As String
        If data Is Nothing Then data = ThisDatabase()
        If data Is Nothing Then Return ""

        ' A database that belongs to an open document reports that document's Name; a side
        ' database with no document falls back to Database.Filename, and no database at all gives
        ' an empty string.
        For Each doc As Document In Core.Application.DocumentManager
            If doc.Database = data Then
                Return doc.Name
            End If
        Next
        Return data.Filename
    End Function

    ''' <summary>
    ''' Start a new transation in current document Database
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function NewTrans(Optional data As Database = Nothing) As Transaction
        If IamActivated = False Then
            Return Nothing
        End If

        ' The caller owns the returned transaction and must dispose it, as the Using blocks in the
        ' commands below do.
        If data Is Nothing Then data = ThisDatabase()
        Return data.TransactionManager.StartTransaction()
    End Function

    ''' <summary>
    ''' A path that matches an open document, compared without case, returns that document's live
    ''' database and leaves doc set to it through ByRef. Otherwise doc is set to Nothing and a new
    ''' side database is filled from the file.
    ''' </summary>
    Public Shared Function OpenDwgAsHiddenDatabase(dwgPath As String, Optional ByRef doc As Document = Nothing) As Database
        Dim data As New Database(buildDefaultDrawing:=False, noDocument:=True)

        Try
            ' Check if drawing is already open in AutoCAD
            For Each doc In Core.Application.DocumentManager
                If doc.Name.ToLower() = dwgPath.ToLower() Then
                    data = doc.Database
                    Return data
                End If
            Next

            doc = Nothing

            ' DXF files are loaded with DxfIn, which gets a temporary file path as its second
            ' argument; that file is deleted afterwards.
            If Path.GetExtension(dwgPath).ToUpper Like "*DXF" Then
                Dim tmpDwg As String = IO.Path.GetTempFileName()
                data.DxfIn(dwgPath, tmpDwg)
                IO.File.Delete(tmpDwg)
            Else
                data.ReadDwgFile(dwgPath, FileOpenMode.OpenForReadAndAllShare, False, "")
            End If

            ' CloseInput(True) loads every object into memory before closing the file, so the
            ' drawing can be used without holding the file open.
            data.CloseInput(True)

            data.RetainOriginalThumbnailBitmap = True

            Return data
        Catch ex As Exception
            ' Every read failure becomes error 2411 with a fixed message, and the original
            ' exception text is not passed on.
            Err.Raise(2411, , "Can not read drawing file.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the accoreconsole queries on the saved file named by ThisFileName, in a separate
    ''' process. A drawing never saved to disk fails the existence check in RunAccore, and that
    ''' error is printed here.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("JTBWPLUGINS", "TESTACCOREQUERY", Autodesk.AutoCAD.Runtime.CommandFlags.Modal)> _
    Public Shared Sub CmdGetAccorePaths()
        'Create the editor object
        Dim ed As Editor = ThisEditor()

        Dim ac As List(Of String) = Commands.InitAllProducts()
        For Each accorepath As String In ac
            ed.WriteMessage("accorepath = " & accorepath & vbNewLine)
        Next
        Try
            Dim li As List(Of String) = Commands.GetBlockDefinitions(ThisFileName())
            For Each bn As String In li
                ed.WriteMessage("Block name = " & bn & vbNewLine)
            Next
            Dim liLayouts As List(Of String) = Commands.GetLayouts(ThisFileName())
            For Each la As String In liLayouts
                ed.WriteMessage("Layout name = " & la & vbNewLine)
            Next
        Catch ex As Exception
            ed.WriteMessage("Error: " & ex.Message)
        End Try
    End Sub

    <Autodesk.AutoCAD.Runtime.CommandMethod("JTBWPLUGINS", "OUTPUTBLOCKNAMES", Autodesk.AutoCAD.Runtime.CommandFlags.Modal)> _
    Public Shared Sub CmdGetBlocks()
        ' RunAccore reads from the same path, because both sides resolve the folder from this
        ' assembly's location.
        Dim jsonOutPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "output.json")

        Using trx As Transaction = NewTrans()
            Dim acadDrawing As New AcadDrawing(ThisDatabase, trx)
            Dim result As String = ""
            Dim b As BlockTable = acadDrawing.Blocks(OpenMode.ForRead)
            ' Anonymous, xref and layout blocks are skipped. For example, a table holding
            ' *Model_Space, *Paper_Space, Door and an xref Site writes only "Door" and a line
            ' break.
            For Each bid As ObjectId In b
                Dim btr As BlockTableRecord = trx.GetObject(bid, OpenMode.ForRead)
                If btr.IsAnonymous Then
                    Continue For
                End If
                If btr.IsFromExternalReference Then
                    Continue For
                End If
                If btr.IsLayout Then
                    Continue For
                End If
                result = result & btr.Name & vbNewLine
            Next
            File.WriteAllText(jsonOutPath, result)
        End Using
    End Sub

    <Autodesk.AutoCAD.Runtime.CommandMethod("JTBWPLUGINS", "OUTPUTBLOCKHANDLE", Autodesk.AutoCAD.Runtime.CommandFlags.Modal)> _
    Public Shared Sub CmdGetBlockHandle()
        'Create the editor object
        Dim ed As Editor = ThisEditor()
        Dim jsonOutPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "output.json")

        ' Under accoreconsole the script supplies this answer as the quoted argument after the
        ' command name, and GetBlockDefinitionHandle removes quotes and line breaks from it first.
        Dim res As PromptResult = ed.GetString("Enter block name: ")
        If res.Status <> PromptStatus.OK Then
            Return
        End If

        Using trx As Transaction = NewTrans()
            Dim acadDrawing As New AcadDrawing(ThisDatabase, trx)
            Dim b As BlockTable = acadDrawing.Blocks(OpenMode.ForRead)
            ' When the name is missing, nothing is written. RunAccore has already deleted
            ' output.json, so it reports that accoreconsole returned no output.
            If Not b.Has(res.StringResult) Then
                Throw New Exception("Block not found: " & res.StringResult)
            End If
            Dim bid As ObjectId = b(res.StringResult)
            Dim btr As BlockTableRecord = trx.GetObject(bid, OpenMode.ForRead)
            ' Return the handle of the block directly as a string
            File.WriteAllText(jsonOutPath, btr.Handle.ToString)
        End Using
    End Sub

    <Autodesk.AutoCAD.Runtime.CommandMethod("JTBWPLUGINS", "OUTPUTLAYOUTS", Autodesk.AutoCAD.Runtime.CommandFlags.Modal)> _
    Public Shared Sub CmdGetLayouts()
        Dim jsonOutPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "output.json")

        ' Read the list of layouts
        Using trx As Transaction = NewTrans()
            Dim acadDrawing As New AcadDrawing(ThisDatabase, trx)
            Dim result As String = ""
            For Each Item As DictionaryEntry In acadDrawing.Layouts(OpenMode.ForRead)
                Dim lout As Layout = trx.GetObject(CType(Item.Value, ObjectId), OpenMode.ForRead)
                ' The Model layout is skipped, so only paper space layout names are written, in
                ' the dictionary's order.
                If lout.ModelType Then Continue For
                result = result & Item.Key.ToString & vbNewLine
            Next
            File.WriteAllText(jsonOutPath, result)
        End Using
    End Sub

End Class


''' <summary>
''' Holds a database and a transaction it does not own; the caller must keep the transaction open
''' while using results and dispose it afterwards.
''' </summary>
Public Class AcadDrawing
    Private data As Database
    Private tran As Transaction

    Sub New(inidata As Database, initran As Transaction)
        data = inidata
        tran = initran
    End Sub

    ''' <summary>
    ''' Get current document database
    ''' </summary>
    Public ReadOnly Property Database As Database
        Get
            Return data
        End Get
    End Property


    Public ReadOnly Property Transaction As Transaction
        Get
            Return tran
        End Get
    End Property

    ''' <summary>
    ''' Found by scanning the open documents, so it is Nothing for a side database from
    ''' OpenDwgAsHiddenDatabase.
    ''' </summary>
    Public ReadOnly Property Document As Document
        Get
            For Each doc As Document In Core.Application.DocumentManager
                If doc.Database = data Then
                    Return doc
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Function Layouts(Optional OpenMode As OpenMode = OpenMode.ForRead) As DBDictionary
        Return tran.GetObject(data.LayoutDictionaryId, OpenMode)
    End Function

    Public Function Blocks(Optional openmode As OpenMode = OpenMode.ForRead) As BlockTable
        ' Returns Nothing when no database was given; the other table accessors have no such
        ' check.
        If data Is Nothing Then Return Nothing

        Blocks = tran.GetObject(data.BlockTableId, openmode)
    End Function

    Public Function Layers(Optional Mode As OpenMode = OpenMode.ForRead) As LayerTable
        ' Opens through ObjectId.GetObject, which uses the database's top transaction instead of
        ' the stored tran.
        Return data.LayerTableId.GetObject(Mode)
    End Function

    Public Function TextStyles(Optional Mode As OpenMode = OpenMode.ForRead) As TextStyleTable
        TextStyles = tran.GetObject(data.TextStyleTableId, Mode)
    End Function

    Public Function DimStyles(Optional Mode As OpenMode = OpenMode.ForRead) As DimStyleTable
        DimStyles = tran.GetObject(data.DimStyleTableId, Mode)
    End Function

    ''' <summary>
    ''' Scale comes from the annotation scale for an annotative style in model space, is 1 in paper
    ''' space, and is Dimscale otherwise. It is reset to 1 when the dimension text style has a fixed
    ''' height. Example: an annotative style in model space at a scale of 0.02 gives 50, and with
    ''' text height 0 and Dimtxt 2.5 the result is 125.
    ''' </summary>
    Public Function CurrentDimTextSize() As Double
        ' Return AutoCAD current dimtextsize for a drawing

        Dim dimrec As DimStyleTableRecord = tran.GetObject(Database.Dimstyle, OpenMode.ForRead)
        Dim scalefactor As Double
        Dim modelOrPapsp As Integer = 0
        If Database.AnnotativeDwg Then
            If dimrec.Annotative = AnnotativeStates.False Then modelOrPapsp = 1
        End If
        Try
            If dimrec.Annotative = AnnotativeStates.True Then
                If Database.Tilemode Then
                    scalefactor = 1 / Database.Cannoscale.Scale
                Else

                    scalefactor = 1
                End If
            Else
                scalefactor = Database.Dimscale
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            scalefactor = Database.Dimscale
        End Try

        Dim textSize As Double
        Dim dimtextstyle As TextStyleTableRecord = tran.GetObject(Database.Dimtxsty, OpenMode.ForRead)
        textSize = dimtextstyle.TextSize
        If textSize = 0 Then
            textSize = Database.Dimtxt
        Else
            scalefactor = 1
        End If
        ' A Dimscale of 0 would give zero size, so it is treated as 1.
        If scalefactor = 0 Then scalefactor = 1
        Return scalefactor * textSize
    End Function
End Class
