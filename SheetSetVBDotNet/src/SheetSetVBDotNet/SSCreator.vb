' Builds a sheet set from an Excel workbook. Each command checks the host version, sets the shared
' `bypass` and `dstOption` flags, and hands control to a new `SheetSetBuilder`. The builder reads
' the workbook tabs into its fields and validates every configured path. It then settles any
' existing .dst file by overwrite, merge or skip, and creates the set, its subsets and sheets,
' copying template layouts into drawings that several rows share. It then attaches grouped xrefs.
' Messages go through one shared buffer: `MessageBoxSuppress` starts collecting, `MessageBoxShow`
' adds or displays, and `MessageboxRelease` shows the batch, so that order is kept throughout a
' run.
Option Explicit On
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Toolbox
Imports OfficeOpenXml
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports AcadException = Autodesk.AutoCAD.Runtime.Exception


Namespace SheetSetVBDotNet
''' <summary>
''' Holds the command entry points, the shared message buffer and the static flags that the nested
''' builder reads during a run. The flags are set by each command before `RunSheetSetCreation` is
''' called, and they are reset afterwards.
''' </summary>
Public Class SSCreator
    ''' <summary>
    ''' Stores one string as an xrecord named `XrecordName` inside the sub-dictionary `NODname` of
    ''' the named objects dictionary. The sub-dictionary is created when missing. New objects are
    ''' added to the caller's transaction, so the caller must commit it. Errors while writing the
    ''' xrecord itself are swallowed and still return True; False comes only when opening or
    ''' creating the dictionaries fails.
    ''' </summary>
    Public Function addNODXrecordString(ByRef db As Database, ByRef trans As Transaction, ByVal NODname As String, ByVal XrecordName As String, ByVal XrecordValue As String) As Boolean
        Try
            ' The named objects dictionary is opened for write because a new sub-dictionary may
            ' have to be added to it below.
            Dim nod As DBDictionary = trans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite, False)
            Dim dic As DBDictionary
            Try
                ' `GetAt` throws when the key is absent, so the Catch branch doubles as the
                ' "create if missing" path.
                dic = trans.GetObject(nod.GetAt(NODname), OpenMode.ForWrite)
            Catch
                dic = New DBDictionary
                nod.SetAt(NODname, dic)
                trans.AddNewlyCreatedDBObject(dic, True)
            End Try
            Try
                Dim xrec As New Xrecord
                ' The value is stored as a single `DxfCode.Text` entry, which is the element 0
                ' that `getNODXrecordString` reads back.
                xrec.Data = New ResultBuffer(New TypedValue(DxfCode.Text, XrecordValue))
                dic.SetAt(XrecordName, xrec)
                trans.AddNewlyCreatedDBObject(xrec, True)
            Catch
            End Try
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns element 0 of the xrecord's data as a string. A missing sub-dictionary, a missing
    ''' xrecord, or empty or absent data all fall into a Catch and return `defaultValue`.
    ''' </summary>
    Public Function getNODXrecordString(ByRef db As Database, ByRef trans As Transaction, ByVal NODname As String, ByVal XrecordName As String, ByVal defaultValue As String) As String
        ' Opening the named objects dictionary sits outside both Try blocks, so a failure here
        ' reaches the caller instead of returning the default.
        Dim nod As DBDictionary = trans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, False)
        Try
            Dim dic As DBDictionary = trans.GetObject(nod.GetAt(NODname), OpenMode.ForRead)
            Try
                Return (CType(trans.GetObject(dic.GetAt(XrecordName), OpenMode.ForRead), Xrecord).Data.AsArray(0).Value).ToString
            Catch
                Return defaultValue
            End Try
        Catch
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns `s` unchanged, or "" when it holds any character that the platform rejects in file
    ''' names. For example "Plan/A" gives "" because '/' is invalid. The caller tests for "" only
    ''' after checking that the name is not empty.
    ''' </summary>
    Private Shared Function ValidFileNameOrEmpty(s As String) As String
        Dim invalidChars() As Char = IO.Path.GetInvalidFileNameChars()
        For Each invalidChar As Char In invalidChars
            If s.Contains(invalidChar) Then
                Return ""
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Copies the worksheet's used range into a zero-based grid indexed (row, column). Each cell
    ''' uses its formatted `Text`, so numbers and dates arrive as displayed. Every cell of a hidden
    ''' row becomes "", so hidden rows look like blank rows to all readers. For example, a used
    ''' range of 3 rows by 2 columns gives `values(2,1)`. A worksheet with no content has no
    ''' `Dimension`, so the call throws, and `RunSheetSetCreation` reports that as a read error.
    ''' </summary>
    Public Shared Function readSheet(wSh As OfficeOpenXml.ExcelWorksheet, Optional NoTrim As Boolean = False) As String(,)
        Dim values As String(,) = Nothing
        Dim NumR As Long = wSh.Dimension.Rows
        Dim numC As Long = wSh.Dimension.Columns

        ' The upper bounds are count minus one, so the grid holds exactly `NumR` rows and `numC`
        ' columns.
        ReDim values(NumR - 1, numC - 1)

        Dim s As String
        For x = 1 To NumR
            Dim r = wSh.Row(x)

            For y = 1 To numC
                ' `Cells(x, y)` is one-based, which is why every index written below is shifted
                ' down by one.
                Dim o As Object = wSh.Cells(x, y).Text
                If o Is Nothing Then o = ""
                If r.Hidden Then o = ""
                s = o.ToString
                If Not NoTrim Then s = s.Trim
                values(x - 1, y - 1) = s
            Next
        Next

        Return values
    End Function

    ''' <summary>
    ''' Opens a drawing file as a side database, without showing it in the editor, and returns its
    ''' paper-space layout names in upper case. For example, layouts "Model", "A1" and "Sheet2" give
    ''' {"A1", "SHEET2"}. Callers compare against upper-cased names. A read failure is rethrown as a
    ''' `System.Exception` with the path prepended.
    ''' </summary>
    Public Shared Function ListLayoutsInDWG(dwgpath As String) As List(Of String)
        Dim res As New List(Of String)
        Using db As New Database(False, True)
            Try
                db.ReadDwgFile(dwgpath, FileOpenMode.OpenForReadAndAllShare, False, "")
            Catch ex As System.Exception
                Throw New System.Exception("Can't read drawing file: " & dwgpath & vbCrLf & ex.Message)
            End Try
            ' `CloseInput(True)` loads the whole file into memory and releases the file handle
            ' before the layout dictionary is walked.
            db.CloseInput(True)

            Using trans As Transaction = db.TransactionManager.StartTransaction
                Dim layoutdicid As ObjectId = db.LayoutDictionaryId
                Dim layoutdic As DBDictionary = trans.GetObject(layoutdicid, OpenMode.ForRead)
                For Each entry As DBDictionaryEntry In layoutdic
                    Dim dicid2 As ObjectId = entry.Value
                    Dim layout1 As Layout = trans.GetObject(dicid2, OpenMode.ForRead)
                    ' The comparison is case-sensitive and skips only the model space entry; every
                    ' other layout is listed.
                    If layout1.LayoutName.Equals("Model") Then Continue For
                    res.Add(layout1.LayoutName.ToUpper)
                Next
            End Using
        End Using

        Return res
    End Function

#Region "Messagebox output management"
    ''' <summary>
    ''' When not Nothing, messages are collected here instead of being shown. `MessageboxRelease`
    ''' displays them and resets the field to Nothing.
    ''' </summary>
    Private Shared mbMessages As List(Of String)
    Private Shared mbMessagesAnyway As List(Of String)
    ''' <summary>
    ''' True for command-line runs. Message boxes and confirmation dialogs are then skipped, and
    ''' text goes to the command line only.
    ''' </summary>
    Private Shared bypass As Boolean
    ''' <summary>
    ''' Raw keyword for what to do with an existing .dst file. `RunSheetSetCreation` lower-cases it
    ''' and matches it by prefix.
    ''' </summary>
    Private Shared dstOption As String
    Private Shared mbSuppress As Boolean
    ''' <summary>
    ''' Starts collection mode. Calling it again before a release replaces the list, so any messages
    ''' collected but not yet released are dropped.
    ''' </summary>
    Public Shared Sub MessageBoxSuppress()
        mbMessages = New List(Of String)
        mbMessagesAnyway = New List(Of String)
    End Sub
    ''' <summary>
    ''' Adds the message in collection mode. Otherwise it shows a message box (unless `bypass` is
    ''' set) and always echoes the text to the command line.
    ''' </summary>
    Public Shared Sub MessageBoxShow(message As String)
        If mbMessages IsNot Nothing Then
            mbMessages.Add(message)
        Else
            If Not bypass Then
                Windows.Forms.MessageBox.Show(message, My.Application.Info.ProductName)
            End If
            Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & message & vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Shows and ends a collection started by `MessageBoxSuppress`. With no messages it only ends
    ''' collection. With `bypass` off, the messages appear one per line in a topmost dialog, then go
    ''' to the command line under the title.
    ''' </summary>
    Public Shared Sub MessageboxRelease(Title As String)
        If mbMessages IsNot Nothing Then
            If mbMessages.Count > 0 Then
                Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
                Dim txt = Title & vbCrLf & "-----------------------------------"
                For Each s As String In mbMessages
                    txt &= vbCrLf & vbCrLf & s
                Next
                If Not bypass Then
                    Dim frm As New frmMessages
                    frm.txText.Lines = mbMessages.ToArray
                    frm.Text = My.Application.Info.ProductName & " - " & Title
                    frm.TopMost = True
                    frm.ShowDialog()
                    ed.WriteMessage(vbCrLf & txt & vbCrLf)
                Else
                    ' The list is cleared before calling `MessageBoxShow`. Otherwise the combined
                    ' text would be appended back into the buffer being released and never
                    ' printed.
                    mbMessages = Nothing
                    MessageBoxShow(txt)
                End If
            End If
            ' Collection always ends here, even when nothing was collected, so later messages
            ' display immediately.
            mbMessages = Nothing
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Wraps the executing assembly's metadata, which is the same source `My.Application.Info`
    ''' reads for the product name used in message titles.
    ''' </summary>
    Friend Shared Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function

    ''' <summary>
    ''' Dialog-driven entry point. `CommandFlags.Session` runs the command in the application
    ''' context, which the builder relies on when it closes open documents and adds a new one.
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "PELREDEXSheetSetCreator", CommandFlags.Session)>
    Public Sub RunSSC()
        Try
            ' `bypass` is forced off so every prompt and message box is shown, even after an
            ' earlier command-line run.
            If IsUnsupportedVersion() Then Return
            bypass = False

            Dim builder As New SheetSetBuilder
            builder.RunSheetSetCreation()
        Catch ex As System.Exception
            MessageBoxShow("Unhandled error ocurs: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows an information box and returns True when `ValidCadVersion` rejects the host version,
    ''' so each command stops before doing any work.
    ''' </summary>
    Private Function IsUnsupportedVersion() As Boolean
        If Not ValidCadVersion(25.1) Then
            MessageBox.Show("The installed version of Northwind Sheet Set Creator supports AutoCAD 2026 and older only." & vbCrLf & "Contact us at info@northwindtools.example for more assistance.", "Northwind Sheet Set Creator", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Parses the first four characters of the ACADVER system variable as a number and accepts it
    ''' when it is at most `maxversion`. For example, "24.3s (LMS Tech)" gives 24.3, which passes
    ''' against 25.1; 25.1 itself passes; "26.0" fails. An unparsable value also returns False.
    ''' </summary>
    Public Shared Function ValidCadVersion(maxversion As Double) As Boolean
        Dim res As Boolean = False
        Dim acadversion As Object = Core.Application.GetSystemVariable("ACADVER")
        Dim val As Double
        If acadversion IsNot Nothing Then
            If Double.TryParse(acadversion.ToString.Substring(0, 4), val) Then
                If val <= maxversion Then
                    res = True
                End If
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Command-line variant that asks two questions, then runs without dialogs. The first answer
    ''' picks the .dst outcome and the second picks the overwrite policy for existing drawings.
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "-PELREDEXSheetSetCreator2", CommandFlags.Session)>
    Public Sub RunSSC_NoDialogs_IfDSTExists()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Try
            If IsUnsupportedVersion() Then Return

            ' `AllowArbitraryInput` accepts any typed text, and `AllowNone` lets Enter give an
            ' empty result. Both statuses are treated as an answer below.
            Dim pko As PromptKeywordOptions = New PromptKeywordOptions("Select an option if dst file exists: ")
            pko.Keywords.Add("Skip")
            pko.Keywords.Add("Overwrite")
            pko.Keywords.Add("Merge")
            pko.Keywords.Add("Merge2")
            pko.AppendKeywordsToMessage = True
            pko.AllowNone = True
            pko.AllowArbitraryInput = True
            Dim pk As PromptResult = ed.GetKeywords(pko)
            If pk.Status = PromptStatus.OK OrElse pk.Status = PromptStatus.None Then

                ' Stored without checking, so an empty answer falls through to the overwrite
                ' branch when an existing .dst is found.
                dstOption = pk.StringResult
                pko = New PromptKeywordOptions("Select an option if drawing file(s) exist: ")
                pko.Keywords.Add("Skip")
                pko.Keywords.Add("Overwrite")
                pko.AppendKeywordsToMessage = True
                pko.AllowNone = True
                pko.AllowArbitraryInput = True
                pk = ed.GetKeywords(pko)
                If pk.Status = PromptStatus.OK OrElse pk.Status = PromptStatus.None Then
                    ' `bypass` is set only after both answers are known, and it is cleared again
                    ' once the builder returns.
                    bypass = True

                    Dim builder As New SheetSetBuilder

                    ' Only the exact keyword "Skip" keeps existing drawings. Any other answer,
                    ' including Enter, sets `YesToAll`, so drawings are overwritten without a
                    ' prompt.
                    If pk.StringResult = "Skip" Then
                        builder._overwriteAnswer = frmMessages.YesNoToAll.NoToAll
                    Else
                        builder._overwriteAnswer = frmMessages.YesNoToAll.YesToAll
                    End If

                    builder.RunSheetSetCreation()

                    bypass = False
                End If
            End If
        Catch ex As System.Exception
            MessageBoxShow("Unhandled error ocurs: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fully silent variant. It always overwrites an existing .dst.
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "-PELREDEXSheetSetCreator", CommandFlags.Session)>
    Public Sub RunSSC_NoDialogs()
        Try
            If IsUnsupportedVersion() Then Return
            ' "O" becomes "o", which matches neither the "s", "merge2" nor "m" cases, so the
            ' overwrite branch is taken.
            dstOption = "O"
            ' The builder's `_overwriteAnswer` stays at its default `No`, and `bypass` suppresses
            ' the prompt. As a result, existing drawing files are kept and their sheets are
            ' attached to them rather than overwritten.
            bypass = True
            Dim builder As New SheetSetBuilder
            builder.RunSheetSetCreation()
            bypass = False
        Catch ex As System.Exception
            MessageBoxShow("Unhandled error ocurs: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Copies one paper-space layout from `sourcedata` into `destdata`, renaming it to
    ''' `destlayoutname` (by default the same name). Returns False when the source has no layout by
    ''' that name. The entities of the source layout's block are cloned into a new paper-space
    ''' block. A new layout is bound to that block and takes the source layout's settings. Named
    ''' plot settings missing in the destination are copied too.
    ''' </summary>
    Public Shared Function CopyLayout(sourcedata As Database, destdata As Database, ByVal layoutname As String, Optional ByVal destlayoutname As String = "") As Boolean
        If destlayoutname = "" Then destlayoutname = layoutname
        ' The source transaction stays open throughout, because the plot settings lookup further
        ' down still reads source objects through it.
        Using trans As Transaction = sourcedata.TransactionManager.StartTransaction
            Dim layoutdic As DBDictionary = trans.GetObject(sourcedata.LayoutDictionaryId, OpenMode.ForRead)
            If layoutdic.Contains(layoutname) Then
                Dim layoutid As ObjectId = layoutdic.GetAt(layoutname)


                Dim srcLayout As Layout = layoutid.GetObject(OpenMode.ForRead)
                Dim sourceBlock As BlockTableRecord = trans.GetObject(srcLayout.BlockTableRecordId, OpenMode.ForRead)

                'Create a temporary block definition to store the layout
                Dim objIdColl As ObjectIdCollection = New ObjectIdCollection()
                ' Every entity of the source layout block is collected, so the whole paper space
                ' content is cloned in one call.
                For Each id1 As ObjectId In sourceBlock
                    objIdColl.Add(id1)
                Next

                Using trans2 As Transaction = destdata.TransactionManager.StartTransaction
                    Dim blocks As BlockTable = trans2.GetObject(destdata.BlockTableId, OpenMode.ForWrite)
                    Dim destlayoutdic As DBDictionary = trans2.GetObject(destdata.LayoutDictionaryId, OpenMode.ForWrite)

                    Using blk As New BlockTableRecord
                        ' The name follows the count of layout dictionary entries. For example, a
                        ' destination holding Model plus two layouts (count 3) gets
                        ' "*Paper_Space2".
                        blk.Name = "*Paper_Space" & destlayoutdic.Count - 1
                        blocks.Add(blk)
                        trans2.AddNewlyCreatedDBObject(blk, True)

                        ' Within one database a deep clone is used. Across databases
                        ' `WblockCloneObjects` with `Ignore` keeps any same-named table records
                        ' already in the destination instead of replacing them.
                        If sourcedata = destdata Then
                            sourcedata.DeepCloneObjects(objIdColl, blk.ObjectId, New IdMapping, False)
                        Else
                            sourcedata.WblockCloneObjects(objIdColl, blk.ObjectId, New IdMapping, DuplicateRecordCloning.Ignore, False)
                        End If


                        'Create a layout object for the block
                        Using lyt As New Layout
                            lyt.LayoutName = destlayoutname
                            lyt.AddToLayoutDictionary(destdata, blk.ObjectId)
                            trans2.AddNewlyCreatedDBObject(lyt, True)

                            'We must copy layout info first for preserve sequence
                            lyt.CopyFrom(srcLayout)
                            ' `CopyFrom` brings over the source layout's settings, so the name is
                            ' set again afterwards to keep `destlayoutname`.
                            lyt.LayoutName = destlayoutname

                            'Now copy its plotsettings
                            Dim destplotsetdic As DBDictionary = trans2.GetObject(destdata.PlotSettingsDictionaryId, OpenMode.ForRead)
                            ' Plot settings are copied only when the layout names some and the
                            ' destination lacks them. An existing destination entry with that name
                            ' is left as it is.
                            If lyt.PlotSettingsName <> "" AndAlso destplotsetdic.Contains(lyt.PlotSettingsName) = False Then
                                destplotsetdic.UpgradeOpen()
                                Using plotset As New PlotSettings(lyt.ModelType)
                                    plotset.PlotSettingsName = lyt.PlotSettingsName

                                    plotset.AddToPlotSettingsDictionary(destdata)
                                    trans2.AddNewlyCreatedDBObject(plotset, True)
                                    ' The source plot settings are read through the source
                                    ' transaction, since they belong to the other database.
                                    Dim srcplotsetdic As DBDictionary = trans.GetObject(sourcedata.PlotSettingsDictionaryId, OpenMode.ForRead)
                                    layoutid = srcplotsetdic.GetAt(lyt.PlotSettingsName)
                                    Dim plotset1 As PlotSettings = layoutid.GetObject(OpenMode.ForRead)
                                    plotset.CopyFrom(plotset1)
                                End Using
                            End If
                        End Using
                    End Using
                    trans2.Commit()
                End Using
                ' The return value is set here, but the transactions below still run before the
                ' function exits.
                CopyLayout = True
            Else
                CopyLayout = False
            End If

            ' Nothing in a separate source database was changed, so its transaction is aborted.
            ' For a same-database copy the shared changes are committed.
            If sourcedata = destdata Then
                trans.Commit()
            Else
                trans.Abort()
            End If
        End Using
    End Function


    ''' <summary>
    ''' Holds all state of one run. Each command creates a new instance, so the fields start fresh.
    ''' `readExcelFile` fills the configuration fields. `AddSheets` overwrites the per-row fields
    ''' for each Sheets row, and `AddSheet` reads them.
    ''' </summary>
    Private Class SheetSetBuilder
        Private currentSheetSet As Sheetset
        ''' <summary>
        ''' Remembered answer to the overwrite prompt for existing drawings. Once it is `YesToAll`
        ''' or `NoToAll`, no further prompt is shown during the run.
        ''' </summary>
        Public _overwriteAnswer As frmMessages.YesNoToAll = frmMessages.YesNoToAll.No

        Dim ed1 As Editor
        Dim sheetSetTitle As String = ""
        Dim PSheetSetDesc As String = ""
        Dim ssDirstr As String = ""
        Dim subSetStructure As Boolean = False
        Dim pageSetupOvr As String = ""
        Dim PNumber As String = ""
        Dim PName As String = ""
        Dim PPhase As String = ""
        Dim PMilestone As String = ""
        Dim newSSLocations As String = ""
        Dim PromptForTemplate As Boolean = False

        ''' <summary>
        ''' Rows of name and value from the Sheet Set Custom Properties tab, with the header row
        ''' removed.
        ''' </summary>
        Dim si_Settings As String(,) = Nothing
        ''' <summary>
        ''' Rows of name and default value from the Sheet Custom Properties tab, used to define the
        ''' sheet-level properties before any sheet is added.
        ''' </summary>
        Dim si_custpropSheet As String(,) = Nothing
        ''' <summary>
        ''' The whole Sheets tab grid, with its header row 0 kept, because columns are found by
        ''' header text for each row.
        ''' </summary>
        Dim si_sheets As String(,) = Nothing
        Dim defaultPlotLocation As String = ""
        Dim lbtemplate As String = ""
        Dim lbblockname As String = ""
        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so the loops and the length check work
        ''' when the Model View Locations tab is absent.
        ''' </summary>
        Dim viewLocationtemp As String() = New String() {}
        ''' <summary>
        ''' One row per callout block: column 0 is the resolved drawing path and column 1 is the
        ''' block name. It stays Nothing when the tab is absent.
        ''' </summary>
        Dim calloutBlocks As String(,) = Nothing
        ''' <summary>
        ''' Characters that `IsFreeOfForbiddenChars` rejects in sheet numbers, titles, file names
        ''' and subsets. Backslash is the only one allowed for subsets.
        ''' </summary>
        Dim ForbiddenChar As New List(Of String) From {
                    """",  ' double quote
                    "\",   ' backslash
                    "/",   ' forward slash
                    "<",   ' less than
                    ">",   ' greater than
                    "?",   ' question mark
                    ":",   ' colon
                    ";",   ' semi-colon
                    "*",   ' asterisk
                    "|",   ' pipe
                    "=",   ' equals
                    "`"    ' back apostrophe (grave accent)
                }
        ''' <summary>
        ''' Xrefs tab rows whose files exist on disk. Rows with missing files are reported and left
        ''' out.
        ''' </summary>
        Dim xrefList As New List(Of Xref)
        ''' <summary>
        ''' Key is a lower-cased drawing path, and the value is the comma-joined group tags gathered
        ''' from every sheet row that uses that drawing.
        ''' </summary>
        Dim xrefGroupsByDrawing As New Dictionary(Of String, String)

        Private scTemplate As String = ""
        Private scTemplateLayout As String = ""
        ''' <summary>
        ''' Drawing paths created in this run, plus "-" followed by the path for existing drawings
        ''' that were kept. Later rows use both forms to decide whether to add a layout to the
        ''' drawing or skip the row.
        ''' </summary>
        Private createdDwgPaths As New List(Of String)
        Private sheetNum As String = ""
        Private sheetTitle As String = ""
        Private sheetDrawingName As String = ""
        Private si_sheetDesc As String = ""
        Private sheetTemplateLayout As String = ""
        Private sheetTemplate As String = ""
        Private subsetName As String = ""
        Private sheetGroup As String = ""
        Private sheetLayoutName As String = ""
        Private si_revisionnb As String = ""
        Private si_revisiondate As String = ""
        Private si_purpose As String = ""
        Private si_category As String = ""
        Private custPropSheet As String(,) = Nothing

        ''' <summary>
        ''' Value substituted for empty property cells. It is read from the Sheet Set Properties tab
        ''' and kept untrimmed, so a single space is a usable default.
        ''' </summary>
        Dim sc_defaultValue As String = ""

        Dim pbar1 As ProgressionBarX
        ''' <summary>
        ''' Folder of the spreadsheet. `AddFullNameToPath` resolves every relative path against it,
        ''' so it is set before `readExcelFile` runs.
        ''' </summary>
        Dim currentPath As String

        Private Sub AddLicenseStatus(ed As Editor)
            If StartUp_Class_1.mLicense.IsPurchaseTrial Then
                ed.WriteMessage(vbCrLf & "Application is running in Trial Mode. Trial Mode will expire in 30 days after first usage." & vbCrLf)
            Else
                ed.WriteMessage(vbCrLf & "Application is running in Trial Mode. Up to 13 sheets can be created. Trial Mode will expire in 30 days after first usage." & vbCrLf)
            End If
        End Sub
        ''' <summary>
        ''' Runs one complete creation. It picks the workbook, reads and validates it, and settles
        ''' an existing .dst. It confirms the template layout, creates the set, and adds property
        ''' definitions, subsets, sheets and xrefs. It then adds set-level properties, the label
        ''' block, view folders and callouts, merges if needed, and finally queues opening the
        ''' result. Cancellations jump to Done, which closes the progress bar and shows collected
        ''' messages. Unexpected exceptions end in the outer Catch.
        ''' </summary>
        Public Sub RunSheetSetCreation()
            Dim i As Integer
            currentSheetSet = New Sheetset

            'Configuration (XData) management
            Dim cfgExist As Boolean = False
            Dim cfgVeryified As Boolean = False
            ' The call fills `cfgExist` and `cfgVeryified` by reference. When both are False the
            ' run stops below, `cfgVeryified` adds a status line, and `AddSheets` uses the pair
            ' for its sheet limit.
            StartUp_Class_1.A(cfgExist, cfgVeryified)
            'End configuration (XData) management

            ed1 = Core.Application.DocumentManager.MdiActiveDocument.Editor
            Dim PRes As PromptResult
            Dim pso1 As New PromptStringOptions("Enter Excel spreadsheet: ")

            ' Both flags False ends the run before any prompt or progress bar appears.
            If Not cfgExist AndAlso Not cfgVeryified Then
                ed1.WriteMessage(vbCrLf & "Trial Mode has expired. You're welcome to contact Northwind Tools Inc. to purchase the app." & vbCrLf)
                Exit Sub
            End If

            If cfgVeryified Then
                AddLicenseStatus(ed1)
            End If

            Try

                Dim xlsFileName As String
                ' Command-line runs read the path as typed, with spaces allowed. Otherwise a file
                ' dialog is shown.
                If SSCreator.bypass Then
                    'Get inputs
                    pso1.AllowSpaces = True
                    PRes = ed1.GetString(pso1)

                    ' Only Cancel stops here. An empty or wrong entry fails the existence check
                    ' below instead.
                    If PRes.Status = PromptStatus.Cancel Then GoTo Done

                    xlsFileName = PRes.StringResult.Trim
                    If Not IO.File.Exists(xlsFileName) Then
                        ed1.WriteMessage(vbCrLf & "Invalid file name")
                        GoTo Done
                    End If
                Else
                    Dim fdlg1 As New OpenFileDialog
                    fdlg1.Title = "Select Excel spreadsheet"
                    fdlg1.Filter = "Excel files (*.xls;*.xlsx;*.xlsm)|*.xls;*.xlsx;*.xlsm|All files (*.*)|*.*"
                    ' With `ValidateNames` off, the dialog does not reject unusual names itself.
                    fdlg1.ValidateNames = False
                    If fdlg1.ShowDialog = DialogResult.OK Then
                        xlsFileName = fdlg1.FileName
                    Else
                        GoTo Done
                    End If
                End If

                'Open Excel file
                currentPath = IO.Path.GetDirectoryName(xlsFileName)

                ' The progress bar must exist before the first `SetProgressW` call, because that
                ' method uses `pbar1` directly. Done checks for Nothing, so an exit before this
                ' point skips closing it.
                pbar1 = New ProgressionBarX(Nothing)
                pbar1.DisableCancel = True
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(pbar1.DisplayForm)

                SetProgressW(1, "Open Excel ...")
                SetProgressW(5, "Open workbook ...")


                ' `errmessage` gathers path problems found below, and `errMessage2` receives
                ' missing-tab messages from `readExcelFile`.
                Dim errmessage As String = ""
                Dim errMessage2 As String = ""
                ' readExcelFile reports missing tabs in errMessage2, which stops the run below with
                ' the path errors. Reader exceptions surface here as "Read Excel file error".
                Try
                    'Open excel file
                    readExcelFile(xlsFileName, errMessage2)
                Catch ex As System.Exception
                    ' This also catches exceptions `readExcelFile` lets through, such as a
                    ' worksheet without a used range or a file that is not a valid workbook.
                    SSCreator.MessageBoxShow("Read Excel file error: " & ex.Message)
                    GoTo Done
                End Try

                'Check if info are in excel file
                If sheetSetTitle = "" Then
                    errmessage &= vbNewLine & "Sheet Set Name missing"
                Else
                    If SSCreator.ValidFileNameOrEmpty(sheetSetTitle) = "" Then
                        errmessage &= vbNewLine & "Sheet Set Name not valid"
                    End If
                End If

                ' The folder checks below accumulate messages instead of stopping, so one report
                ' lists every problem.
                If ssDirstr = "" Then
                    errmessage &= vbNewLine & "DST folder missing"
                ElseIf ssDirstr = "." Then
                    ssDirstr = currentPath
                ElseIf Not Directory.Exists(ssDirstr) Then
                    ' Command-line runs create the folder without asking.
                    ' `Directory.CreateDirectory` also creates any missing parent folders.
                    If SSCreator.bypass OrElse MsgBox("Do you want to create the DST folder?" & vbNewLine & ssDirstr, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Try
                            Directory.CreateDirectory(ssDirstr)
                        Catch ex As System.Exception
                            errmessage &= vbNewLine & "DST folder could not be created"
                        End Try
                    Else
                        errmessage &= vbNewLine & "DST folder doesn't exists"
                    End If
                End If
                If scTemplate = "" Then
                    errmessage &= vbNewLine & "Sheet Creation Template missing"
                Else
                    ' Only the file's existence is checked here. Whether it holds the named layout
                    ' is checked after the .dst decision.
                    If Not File.Exists(scTemplate) Then errmessage &= vbNewLine & "Sheet Creation Template doesn't exist"
                End If
                If newSSLocations = "" Then
                    errmessage &= vbNewLine & "Sheet Storage Location missing"
                Else
                    If Not Directory.Exists(newSSLocations) Then
                        If SSCreator.bypass OrElse MsgBox("Do you want to create the Sheet Storage Location?" & vbNewLine & newSSLocations, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Try
                                Directory.CreateDirectory(newSSLocations)
                            Catch ex As System.Exception
                                errmessage &= vbNewLine & "Sheet Storage Location could not be created"
                            End Try
                        Else
                            errmessage &= vbNewLine & "Sheet Storage Location doesn't exists"
                        End If
                    End If
                End If

                If lbtemplate <> "" Then
                    If Not File.Exists(lbtemplate) Then
                        errmessage &= vbNewLine & "Label Block For View Drawing Path does not exist."
                    End If
                End If


                ' Blank entries, such as blank or hidden rows of the tab, are skipped rather than
                ' reported.
                For Each vf In viewLocationtemp
                    If vf <> "" Then
                        If Not Directory.Exists(vf) Then
                            errmessage &= vbNewLine & "Model View Folder Path does not exist: " & vf
                        End If
                    End If
                Next

                ' Nothing means the Callout Blocks tab was absent, which is allowed.
                If calloutBlocks IsNot Nothing Then
                    For x = calloutBlocks.GetLowerBound(0) To calloutBlocks.GetUpperBound(0)
                        Dim calloutPath = calloutBlocks(x, 0)
                        If calloutPath <> "" Then
                            If Not File.Exists(calloutPath) Then
                                errmessage &= vbNewLine & "Callout Block DWG Path does not exist: " & calloutPath
                            End If
                        End If
                    Next
                End If

                ' All path errors and missing tabs are collected and reported together. Any one of
                ' them stops the run before a file is written.
                If errmessage <> "" OrElse errMessage2 <> "" Then
                    ' Missing-tab messages come first, separated by a dashed line from the path
                    ' errors.
                    If errMessage2 <> "" Then
                        errmessage = errMessage2 & vbNewLine & "-------------------------" & vbNewLine & errmessage
                    End If
                    ed1.WriteMessage(vbNewLine & "Error(s) found in files and/or folders paths fields. Process cancelled." & vbNewLine & "-------------------------" & vbNewLine & errmessage & vbNewLine)
                    If Not SSCreator.bypass Then MsgBox("Error(s) in file and/or folder paths. Process cancelled." & vbNewLine & "-------------------------" & vbNewLine & errmessage, MsgBoxStyle.Critical)
                    GoTo Done
                End If

                ' The check ignores case, so both "Plan.DST" and "Plan.dst" become "Plan" before
                ' ".dst" is appended again below.
                If sheetSetTitle.ToUpper.EndsWith(".DST") Then sheetSetTitle = sheetSetTitle.Remove(sheetSetTitle.Length - 4, 4)

                ' A trailing backslash is dropped so that joins like `dir & "\" & name` do not
                ' double it. For example, "D:\Sets\" becomes "D:\Sets". The value is known to be
                ' non-empty by now.
                If ssDirstr.Last = "\" Then ssDirstr = ssDirstr.Substring(0, ssDirstr.Length - 1)

                Dim flagCreateNewSS As Boolean = False
                Dim newFilePath As String = ""

                Dim dstOverwrite As String = Nothing
                Dim dstMergeTemp As String = Nothing

                Dim ssXFilePath As String = ssDirstr & "\" & sheetSetTitle & ".dst"
                ' An existing .dst leads to one of four outcomes. Overwrite
                ' deletes the file and rebuilds it in place. Merge builds the new set under the
                ' next free numbered name and later merges it into the existing file. Merge2
                ' copies the existing file to a numbered temp file, rebuilds the original path,
                ' then merges the temp copy back in. Skip or cancel stops the run.
                If File.Exists(ssXFilePath) Then
                    ' False means a plain rebuild at the original path. The merge branches set it
                    ' to True.
                    flagCreateNewSS = False
                    If SSCreator.bypass Then
                        ' Matching is by prefix on the lowered keyword. "Skip" starts with "s" and
                        ' skips. "Merge2" must be tested before the "m" prefix, since it also
                        ' starts with "m". An empty answer or "o" overwrites.
                        SSCreator.dstOption = SSCreator.dstOption.ToLower
                        If SSCreator.dstOption.StartsWith("s") Then
                            GoTo SkipDst
                        ElseIf SSCreator.dstOption = "merge2" Then
                            GoTo MergeExistingIntoNew
                        ElseIf SSCreator.dstOption.StartsWith("m") Then
                            GoTo MergeNewIntoExisting
                        Else
                            GoTo OverwriteDst
                        End If
                    Else
                        Dim existsForm As New frmSheetSetExists
                        existsForm.lbMessage.Text = existsForm.lbMessage.Text.Replace("[DSTFILE]", ssXFilePath)
                        ' The result is compared with each button's `DialogResult`, and the labels
                        ' inside the branches let the keyword path jump straight into the same
                        ' code.
                        Dim res = Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(existsForm)

                        If res = existsForm.cmdOverwrite.DialogResult Then
OverwriteDst:
                            ' Records the path to open at the end. The existing file is deleted
                            ' further down, just before creation.
                            dstOverwrite = ssXFilePath
                        ElseIf res = existsForm.cmdMerge.DialogResult Then
MergeNewIntoExisting:
                            ' The new set is built under the first free numbered name, then merged
                            ' into the original at `dstOverwrite`. For example, with "Plan.dst"
                            ' and "Plan2.dst" present, `fileNumber` goes 2 (taken) then 3, so the
                            ' new set becomes "Plan3.dst" with title "Plan3".
                            flagCreateNewSS = True
                            dstOverwrite = ssXFilePath
                            Dim fileNumber As Integer = 1
                            Do
                                fileNumber += 1
                                ssXFilePath = ssDirstr & "\" & sheetSetTitle & fileNumber.ToString & ".dst"
                            Loop While File.Exists(ssXFilePath)
                            sheetSetTitle &= fileNumber.ToString
                        ElseIf res = existsForm.cmdMerge2.DialogResult Then
MergeExistingIntoNew:
                            ' The existing file is copied to the first free numbered name, for
                            ' example "Plan2.dst". The original path is then rebuilt, and the copy
                            ' is merged back into it at the end and deleted.
                            flagCreateNewSS = True
                            dstOverwrite = ssXFilePath
                            Dim fileNumber As Integer = 1
                            Do
                                fileNumber += 1
                                dstMergeTemp = ssDirstr & "\" & sheetSetTitle & fileNumber.ToString & ".dst"
                            Loop While File.Exists(dstMergeTemp)
                            File.Copy(ssXFilePath, dstMergeTemp)
                        Else
SkipDst:
                            ' The exception is caught by the outer Catch, which reports the
                            ' failure and closes the progress bar.
                            Throw New AcadException(CType(362, ErrorStatus), "Sheet set already existing. The process is cancelled by user")
                        End If
                    End If
                End If

                'Check layout
                Dim layouts = ListLayoutsInDWG(scTemplate)
                ' `ListLayoutsInDWG` upper-cases names, so the configured layout is compared in
                ' upper case. A template with no paper-space layout makes `layouts(0)` throw, and
                ' the outer Catch reports that.
                If Not layouts.Contains(scTemplateLayout.ToUpper) Then
                    Dim idx As Integer

                    'Ask which layout to use
                    If SSCreator.bypass Then
                        ' Without dialogs, the first paper-space layout of the template is used in
                        ' place of the missing one.
                        idx = 0
                        scTemplateLayout = layouts(idx)
                    Else
                        Dim msg As String = "Layout name """ & scTemplateLayout & """ not found in """ & scTemplate & """" & vbCrLf & "Please select a layout index in the list below:"
                        Do
                            ' `PromptLayoutIndex` returns the choice minus one. Cancel or
                            ' non-numeric input gives -1 and aborts. A number beyond the list
                            ' repeats the prompt with "Invalid index." prefixed once. For example,
                            ' with 3 layouts, typing 5 gives 4 and re-prompts, while typing 2
                            ' gives 1 and selects the second layout.
                            idx = Me.PromptLayoutIndex(layouts, msg)
                            If idx < 0 Then
                                Throw New AcadException(CType(362, ErrorStatus), "Layout in Sheet Creation Template Layout does not exist.")
                            ElseIf idx < layouts.Count Then
                                Exit Do
                            ElseIf Not msg.Contains("Invalid") Then
                                msg = "Invalid index." & vbCrLf & msg
                            End If
                        Loop
                        scTemplateLayout = layouts(idx)
                    End If
                End If


                'Create new sheet set
                SetProgressW(10, "Create Sheet Set ...")


                ' A file is still present here in the Overwrite case and in the Merge2 case, where
                ' only a copy was made. In the Merge case the numbered path is free, so nothing is
                ' deleted.
                If IO.File.Exists(ssXFilePath) Then
                    DSTvsXML.UnlockDstFile(ssXFilePath)
                    Try
                        ' The .ds$ companion is deleted along with the .dst. Failures are ignored
                        ' here because the existence check below decides.
                        IO.File.Delete(ssDirstr & "\" & sheetSetTitle & ".dst")
                        IO.File.Delete(ssDirstr & "\" & sheetSetTitle & ".ds$")
                    Catch : End Try
                    If File.Exists(ssXFilePath) Then Throw New AcadException(CType(362, ErrorStatus), "Sheet set is in used. If it is open in your AutoCAD session, please right click and select ""Close Sheet Set""")
                End If


                ' The template path is passed split into file name and folder.
                currentSheetSet.CreateSheetSet(sheetSetTitle, ssDirstr, PSheetSetDesc, PMilestone, PName, PNumber, PPhase, pageSetupOvr, Path.GetFileName(scTemplate), Path.GetDirectoryName(scTemplate), scTemplateLayout, newSSLocations, defaultPlotLocation)
                ' If the set could not be created at the intended path, a second attempt uses the
                ' first free name numbered from 1, for example "Plan1.dst". A non-empty
                ' `newFilePath` later triggers copying the result back to the intended name.
                If currentSheetSet.GetSheetSet Is Nothing Then

                    Dim fileNumber As Integer
                    Do
                        fileNumber += 1
                        newFilePath = ssDirstr & "\" & sheetSetTitle & fileNumber.ToString & ".dst"
                    Loop While File.Exists(newFilePath)
                    currentSheetSet.CreateSheetSet(sheetSetTitle, newFilePath, PSheetSetDesc, PMilestone, PName, PNumber, PPhase, pageSetupOvr, Path.GetFileName(scTemplate), Path.GetDirectoryName(scTemplate), scTemplateLayout, newSSLocations, defaultPlotLocation)
                    If currentSheetSet.GetSheetSet Is Nothing Then
                        If SSCreator.bypass Then
                            ed1.WriteMessage(vbCrLf & "Cannot create sheetset ... Exiting!!" & vbCrLf)
                        Else
                            MsgBox("Cannot create sheetset ... Exiting!!", MsgBoxStyle.Critical)
                        End If
                        ' The progress bar is closed here because Exit Sub bypasses the Done
                        ' block.
                        SetProgressW(10, "", True)
                        Exit Sub
                    End If
                End If


                currentSheetSet.NewSheetLocatesInSubSetFolder = subSetStructure

                'Add sheet custom properties
                MessageBoxSuppress()
                ' Each sheet-level property is defined once with no owner, using the tab's value.
                ' A tab with only its header row gives an empty array, so the loop does not run.
                For i = 0 To si_custpropSheet.GetUpperBound(0)
                    Try
                        currentSheetSet.AddCustomProperty(si_custpropSheet(i, 0), si_custpropSheet(i, 1), Nothing, ACSMCOMPONENTS25Lib.PropertyFlags.CUSTOM_SHEET_PROP)
                    Catch ex As AcadException
                        MessageBoxShow(si_custpropSheet(i, 0) & " : " & ex.Message)
                    End Try
                Next
                MessageboxRelease("Error(s) when adding SheetSet Custom Properties:")


                'Add Subsets and Sheets
                SetProgressW(15, "Create sheets and subsets ...")


                Dim subset As ACSMCOMPONENTS25Lib.IAcSmSubset = Nothing
                Dim checkedTemplateLayouts As New List(Of String)
                Dim shewNum As Integer

                ' Collection stays on through sheet creation and xref insertion, and everything is
                ' shown by the release at Done.
                MessageBoxSuppress()

                ' Row 0 is the header, so the upper bound equals the number of data rows; for
                ' example, 11 grid rows give 10. `AddSheets` lowers it for rows it skips, and the
                ' value is the progress divisor.
                Dim rowCount As Integer = si_sheets.GetUpperBound(0)

                ' Its messages join the collection opened above and are shown at Done.
                If Not CheckForInvalidChar() Then GoTo Done

                ' AddSheets returns False only when the overwrite dialog is cancelled. It has
                ' already closed the progress bar; Done shows the messages collected so far.
                If Not AddSheets(rowCount, shewNum, subset, checkedTemplateLayouts, cfgExist, cfgVeryified) Then GoTo Done

                'Add xrefs to layout
                InsertXrefsInDrawings()

                'Add sheetset custom settings Global Custom Properties
                SetProgressW(90, "Add properties ...")
                ' Set-level properties are added after the sheets, so `shewNum` already holds the
                ' final sheet count.
                For i = 0 To si_Settings.GetUpperBound(0)
                    Try

                        ' This marker value is replaced by the number of sheets counted. For
                        ' example, 10 sheets give "10".
                        If si_Settings(i, 1) = "<Auto-Calculate-Total-Sheets>" Then
                            currentSheetSet.AddCustomProperty(si_Settings(i, 0), CStr(shewNum), Nothing, ACSMCOMPONENTS25Lib.PropertyFlags.CUSTOM_SHEETSET_PROP)
                        Else
                            'Add Global Custom Properties
                            currentSheetSet.AddCustomProperty(si_Settings(i, 0), si_Settings(i, 1), Nothing, ACSMCOMPONENTS25Lib.PropertyFlags.CUSTOM_SHEETSET_PROP)
                        End If
                    Catch ex As AcadException
                        If SSCreator.bypass Then
                            ed1.WriteMessage("Error adding Sheet Set Custom Property """ & si_Settings(i, 0) & """" & vbCrLf & ex.Message & vbCrLf)
                        Else
                            MsgBox("Error adding Sheet Set Custom Property """ & si_Settings(i, 0) & """" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                        End If
                    End Try
                Next

                SetProgressW(95, "Add Label Blocks and Callouts ...")

                'Add Label Block For View if any
                If lbtemplate <> "" Then
                    currentSheetSet.AddLabelBlock(lbblockname, lbtemplate)
                End If

                'Add Model View Locations
                If viewLocationtemp.GetLength(0) <> 0 Then
                    For Each f2 In viewLocationtemp
                        currentSheetSet.AddResourceFileLocation(f2)
                    Next
                End If

                'Add Callout Blocks
                If calloutBlocks IsNot Nothing Then
                    ' Rows with a blank path are skipped, matching the validation done earlier.
                    For x = calloutBlocks.GetLowerBound(0) To calloutBlocks.GetUpperBound(0)
                        Dim calloutPath = calloutBlocks(x, 0)
                        Dim calloutName = calloutBlocks(x, 1)
                        If calloutPath <> "" Then currentSheetSet.AddCalloutBlock(calloutName, calloutPath)
                    Next
                End If

                'Copy the sheet set created under an alternative file name
                If newFilePath <> "" Then
                    Try
                        File.Copy(newFilePath, ssXFilePath, True)
                        Try
                            File.Delete(newFilePath)
                        Catch ex2 As System.Exception
                            If File.Exists(newFilePath) Then MessageBoxShow("Can't delete temp sheet set file: " & newFilePath)
                        End Try
                    Catch ex As System.Exception
                        ' When the copy fails, the fallback file is kept and becomes the file
                        ' opened at the end.
                        MessageBoxShow("Can't save sheet set to specified file name. Alternative file name is used: " & newFilePath)
                        dstOverwrite = newFilePath
                    End Try
                End If

                ' Runs only for the two merge choices. Merge2 merges the temporary copy of the old
                ' set into the rebuilt original. Merge merges the new numbered file into the
                ' existing one. For example, `MergeFiles("Plan.dst", {"Plan3.dst"})` is called,
                ' and then "Plan3.dst" is deleted.
                If flagCreateNewSS Then
                    'close locked files 
                    SetProgressW(100, "Merging Sheet Sets ... ", True)

                    Dim errMsg As String = ""
                    Dim delSheetX As String
                    If Not String.IsNullOrEmpty(dstMergeTemp) Then
                        delSheetX = dstMergeTemp
                        If Not SheetSetMerge.SheetSetMerger.MergeFiles(ssXFilePath, New String() {dstMergeTemp}, errMsg) Then
                            MessageBoxShow(errMsg)
                        End If
                    Else
                        delSheetX = ssXFilePath
                        If Not SheetSetMerge.SheetSetMerger.MergeFiles(dstOverwrite, New String() {ssXFilePath}, errMsg) Then
                            MessageBoxShow(errMsg)
                        End If
                    End If

                    Try
                        ' `CleanUp` is called on the sheet set before the temporary file is
                        ' deleted.
                        currentSheetSet.CleanUp("Remove temp sheet set file: " & delSheetX)
                        File.Delete(delSheetX)
                    Catch ex As System.Exception
                        MessageBoxShow(ex.Message)
                    End Try
                    If File.Exists(delSheetX) Then
                        MessageBoxShow("Can't delete temp sheet set file: " & delSheetX)
                    End If
                End If

                SetProgressW(100, "Sheet Set Creation Done.", True)

                Core.Application.UpdateScreen()

                'Open the sheet set
                If String.IsNullOrEmpty(dstOverwrite) Then dstOverwrite = ssXFilePath
                ' Queues a LISP expression that runs -OPENSHEETSET after this command ends.
                ' Backslashes become forward slashes so the LISP string does not read them as
                ' escapes. For example, "D:\Sets\Plan.dst" becomes "D:/Sets/Plan.dst".
                Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("(progn(Command ""-OPENSHEETSET"" """ & dstOverwrite.Replace("\", "/") & """)(princ))" & vbCr, True, False, False)

            Catch ex As System.Exception
                ' Thrown cancellations such as Skip, a missing template layout or a locked .dst
                ' end here as well as unexpected errors.
                If SSCreator.bypass Then
                    ed1.WriteMessage("Failed to create sheetset" & vbCrLf & ex.Message & vbCrLf)
                Else
                    MsgBox("Failed to create sheetset" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                End If
                SetProgressW(100, "Failed", True)
            End Try
' Reached by GoTo on every cancellation and by falling through after success. It shows all
' messages still being collected.
Done:
            'Close prog bar if running
            If pbar1 IsNot Nothing Then SetProgressW(100, "", True)
            MessageboxRelease("Error(s) and Warning(s)")
        End Sub


        ''' <summary>
        ''' With exception True, backslash is allowed, as used for subset names.
        ''' </summary>
        Private Function IsFreeOfForbiddenChars(s As String, Optional exception As Boolean = False) As Boolean
            ' Returns False as soon as any forbidden character appears. For example, "A\B" is
            ' rejected normally but accepted with `exception` True, while "A:B" is rejected either
            ' way. An empty string passes.
            For Each invalidchar In ForbiddenChar
                Dim validchar As Boolean = False
                If exception AndAlso invalidchar = "\" Then
                    validchar = True
                End If

                If Not validchar AndAlso s.Contains(invalidchar) Then
                    Return False
                End If
            Next
            Return True
        End Function

        'Check if invalid characters
        Private Function CheckForInvalidChar() As Boolean
            ' Checks every Sheets data row before anything is created, so one bad value cancels
            ' the run with nothing written. The sheet number, title and file name are checked
            ' strictly, and the subset is checked with backslash allowed for nesting. Each
            ' offending value is listed on its own line.
            Dim invalidCharacterList As String = ""
            Dim lastRow As Integer = si_sheets.GetUpperBound(0)
            For i = si_sheets.GetLowerBound(0) + 1 To lastRow
                Dim subsetx = "" 'Subset
                Dim subsetLocationx = "" 'Subset New Sheet Location
                Dim sheetNumberx = "" 'Sheet Number
                Dim sheetTitlex = "" 'Sheet Title
                Dim fileNamex = "" 'File Name

                custPropSheet = New String(si_sheets.GetUpperBound(1), 1) {}
                For j = si_sheets.GetLowerBound(1) To si_sheets.GetUpperBound(1)
                    ' Headers are trimmed and upper-cased, so "Sheet Title " or "sheet title" both
                    ' match.
                    Select Case si_sheets(0, j).Trim.ToUpper
                        Case "SHEET NUMBER"
                            sheetNumberx = si_sheets(i, j).Trim
                        Case "SHEET TITLE"
                            sheetTitlex = si_sheets(i, j).Trim
                        Case "FILE NAME"
                            fileNamex = si_sheets(i, j).Trim
                        Case "SUBSET"
                            subsetx = si_sheets(i, j).Trim
                        Case "SUBSET NEW SHEET LOCATION"
                            subsetLocationx = si_sheets(i, j).Trim
                    End Select
                Next

                If subsetLocationx = "" AndAlso subSetStructure Then subsetLocationx = subsetx

                For Each value1 As String In New String() {sheetNumberx, sheetTitlex, fileNamex}
                    If Not IsFreeOfForbiddenChars(value1) Then invalidCharacterList &= vbNewLine & value1
                Next
                If Not IsFreeOfForbiddenChars(subsetx, True) Then invalidCharacterList &= vbNewLine & subsetx
            Next
            If invalidCharacterList <> "" Then
                ' Both messages join the collection started before sheet creation, and they are
                ' shown at Done after the run stops.
                MessageBoxShow("Invalid characters (\/<>?"": ;*|,=`) found in Sheet Number, Title Or Subset:  " & vbNewLine & "-----------------------------------" & invalidCharacterList)
                MessageBoxShow("*THE SSC PROCESS IS CANCELLED*")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads every worksheet whose name matches a known tab, ignoring case. Unknown tabs are
        ''' skipped, and the matching tabs fill the builder's fields. The file is opened with
        ''' `FileShare.ReadWrite`, so a workbook still open in Excel can be read. Four tabs are
        ''' required, and their absence is reported through `errMessage`; Model View Locations,
        ''' Callout Blocks and Xrefs are optional.
        ''' </summary>
        Private Sub readExcelFile(file1 As String, ByRef errMessage As String)
            Dim flagSheetSetProperties As Boolean
            Dim flagSheets As Boolean
            Dim flagCustProperties As Boolean
            Dim flagCustSheetProperties As Boolean
            Dim fich As New FileInfo(file1)
            ' `fich.Open` and the package constructor are outside the Try, so a locked or invalid
            ' file throws to `RunSheetSetCreation`.
            Using fs2 As FileStream = fich.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite), xlPackage As New ExcelPackage(fs2)
                Dim xlWb As ExcelWorkbook = xlPackage.Workbook
                Dim entryPath As String = ""
                Try
                    'Browse worksheets
                    For Each wSh2 As ExcelWorksheet In xlWb.Worksheets

                        Dim settings2(,) As String = Nothing
                        Dim tname = wSh2.Name.ToLower

                        ' Tabs are handled in workbook order. The empty-value default is read from
                        ' Sheet Set Properties, so it only applies to the custom property tabs
                        ' that come after that tab.
                        Select Case tname
                            Case "sheet set properties"

                                '---------------------------------------Sheet set properties
                                flagSheetSetProperties = True
                                ' Cells are read untrimmed so the empty-value default can keep its
                                ' spaces. Other keys and values are trimmed one by one below.
                                settings2 = readSheet(wSh2, True)

                                ' Every row is scanned, including row 0. A row whose first cell
                                ' matches no key, such as a header, is ignored.
                                For i = settings2.GetLowerBound(0) To settings2.GetUpperBound(0)
                                    Dim value4 = settings2(i, 0).Trim.ToLower
                                    Select Case value4
                                        Case "sheet set name"
                                            sheetSetTitle = settings2(i, 1).Trim

                                        Case "sheet set description"
                                            PSheetSetDesc = settings2(i, 1).Trim

                                        Case "folder to store sheet set data file (.dst)"
                                            ssDirstr = settings2(i, 1).Trim
                                            AddFullNameToPath(ssDirstr)

                                        Case "create a folder hierarchy based on subsets"
                                            ' Only "YES" in any case turns the subset folder
                                            ' hierarchy on. Any other text leaves it off.
                                            subSetStructure = (settings2(i, 1).Trim.ToUpper = "YES")

                                        Case "page setup overrides file"
                                            pageSetupOvr = settings2(i, 1).Trim

                                        Case "project number"
                                            PNumber = settings2(i, 1).Trim

                                        Case "project name"
                                            PName = settings2(i, 1).Trim

                                        Case "project phase"
                                            PPhase = settings2(i, 1).Trim

                                        Case "project milestone"
                                            PMilestone = settings2(i, 1).Trim

                                        Case "sheet storage location"
                                            newSSLocations = settings2(i, 1).Trim
                                            AddFullNameToPath(newSSLocations)

                                        Case "sheet creation template"
                                            scTemplate = settings2(i, 1).Trim
                                            AddFullNameToPath(scTemplate)

                                        Case "sheet creation template layout"
                                            scTemplateLayout = settings2(i, 1).Trim

                                        Case "prompt for template"
                                            PromptForTemplate = (settings2(i, 1).Trim.ToUpper = "YES")

                                        Case "label block for view - drawing path"
                                            lbtemplate = settings2(i, 1).Trim
                                            AddFullNameToPath(lbtemplate)

                                        Case "default plot location"
                                            defaultPlotLocation = settings2(i, 1).Trim
                                            AddFullNameToPath(defaultPlotLocation)

                                        Case "label block for view - block name"
                                            lbblockname = settings2(i, 1).Trim

                                        Case "if a property is empty, set it to"
                                            ' This value is kept untrimmed, unlike the other
                                            ' entries.
                                            sc_defaultValue = settings2(i, 1)
                                            ' `Like` is case-sensitive here, hence the
                                            ' upper-casing. For example, "Alt+0160" or "alt 0160"
                                            ' becomes a non-breaking space character.
                                            If sc_defaultValue.ToUpper Like "ALT*0160" Then sc_defaultValue = ChrW(160)
                                    End Select
                                Next

                            Case "sheet set custom properties"
                                flagCustProperties = True
                                settings2 = readSheet(wSh2, True)

                                ' Row 0 is the header, so a grid whose last index is N yields N
                                ' data rows. For example, a header plus 3 rows gives
                                ' `si_Settings(2, 1)`. A value that is empty after `TrimEnd` takes
                                ' the default, and leading spaces in a value are kept.
                                ReDim si_Settings(settings2.GetUpperBound(0) - 1, 1)
                                For i = settings2.GetLowerBound(0) + 1 To settings2.GetUpperBound(0)
                                    si_Settings(i - 1, 0) = settings2(i, 0).Trim ' AcSmCustomPropertyName
                                    If settings2(i, 1).TrimEnd = "" Then
                                        si_Settings(i - 1, 1) = sc_defaultValue
                                    Else
                                        si_Settings(i - 1, 1) = settings2(i, 1).TrimEnd
                                    End If
                                Next

                            Case "sheet custom properties"
                                flagCustSheetProperties = True
                                settings2 = readSheet(wSh2, True)

                                ' Same layout as the set-level tab: header dropped, names trimmed,
                                ' and empty values replaced by `sc_defaultValue`.
                                si_custpropSheet = New String(settings2.GetUpperBound(0) - 1, 1) {}
                                For i = settings2.GetLowerBound(0) + 1 To settings2.GetUpperBound(0)
                                    si_custpropSheet(i - 1, 0) = settings2(i, 0).Trim ' AcSmCustomPropertyName
                                    If settings2(i, 1).TrimEnd = "" Then
                                        si_custpropSheet(i - 1, 1) = sc_defaultValue
                                    Else
                                        si_custpropSheet(i - 1, 1) = settings2(i, 1).TrimEnd
                                    End If
                                Next

                            Case "sheets"
                                settings2 = readSheet(wSh2, True)
                                ' The grid is kept whole, header included, because
                                ' `CheckForInvalidChar` and `AddSheets` find columns by header
                                ' text.
                                si_sheets = settings2
                                flagSheets = True

                            Case "model view locations"
                                Dim viewLocation = readSheet(wSh2, False)
                                ' Row 0 is the header, and each first-column entry is resolved
                                ' against the spreadsheet folder. Blank entries stay "" and are
                                ' skipped later.
                                ReDim viewLocationtemp(viewLocation.GetUpperBound(0) - 1)
                                For i = viewLocation.GetLowerBound(0) + 1 To viewLocation.GetUpperBound(0)
                                    entryPath = viewLocation(i, 0)
                                    AddFullNameToPath(entryPath)
                                    viewLocationtemp(i - 1) = entryPath
                                Next

                            Case "callout blocks"
                                Dim callout_blocks = readSheet(wSh2, False)
                                ' This tab has two header rows, so data starts at row 2. For
                                ' example, 5 grid rows give 3 entries with indices 0 to 2.
                                ReDim calloutBlocks(callout_blocks.GetUpperBound(0) - 2, 1)
                                For i = callout_blocks.GetLowerBound(0) + 2 To callout_blocks.GetUpperBound(0)
                                    entryPath = callout_blocks(i, 0)
                                    AddFullNameToPath(entryPath)
                                    calloutBlocks(i - 2, 0) = entryPath
                                    calloutBlocks(i - 2, 1) = callout_blocks(i, 1)
                                Next

                            Case "xrefs"
                                Dim xrefers = readSheet(wSh2, False)
                                ' `SetXrefs` replaces `xrefList` and clears the drawing-to-tags
                                ' map.
                                SetXrefs(xrefers)

                        End Select
                    Next

                    ' The first message is assigned, not appended, and each `Trim` drops a leading
                    ' line break. For example, when only Sheets is missing, the text has no
                    ' leading blank line.
                    If Not flagSheetSetProperties Then
                        errMessage = """Sheet Set Properties"" tab not found"
                    End If

                    If Not flagSheets Then
                        errMessage &= vbNewLine & """Sheets"" tab not found"
                    End If
                    ' Trimming after each step keeps the collected text free of leading or
                    ' trailing line breaks whichever tabs are missing.
                    errMessage = errMessage.Trim

                    If Not flagCustProperties Then
                        errMessage &= vbNewLine & """Sheet Set Custom Properties"" tab not found"
                    End If
                    errMessage = errMessage.Trim

                    If Not flagCustSheetProperties Then
                        errMessage &= vbNewLine & """Sheet Custom Properties"" tab not found"
                    End If
                    errMessage = errMessage.Trim

                Catch ex As AcadException
                    ' Only `AcadException` is caught here. Other exceptions propagate to
                    ' `RunSheetSetCreation`, which reports them as a read error.
                    MessageBoxShow("Error reading Excel file" & ex.Message)
                End Try
                fs2.Close()
            End Using
        End Sub
        ''' <summary>
        ''' Finds the columns by header, then turns each data row whose file exists into an `Xref`.
        ''' A header that is absent leaves its index at 0, so that field reads the first column. The
        ''' relative-path column must start with the literal text "relative paths*", asterisk
        ''' included.
        ''' </summary>
        Private Sub SetXrefs(xrefsTab As String(,))

            Dim indexPath, indexFile, indexLayer, indexX, indexY, indexTags, indexRelPath As Integer

            xrefList = New List(Of Xref)
            xrefGroupsByDrawing = New Dictionary(Of String, String)

            ' "." in XREFLAYER is treated as no layer. Rows without a layer then get "", and
            ' `InsertXrefBlock` leaves their layer unset.
            Dim autoCadLayer As String = CStr(Core.Application.GetSystemVariable("XREFLAYER"))
            If autoCadLayer = "." Then autoCadLayer = ""

            ' `readSheet` has trimmed the headers, and they are lower-cased here. Any header
            ' starting with "group" becomes the tag column.
            For i = xrefsTab.GetLowerBound(1) To xrefsTab.GetUpperBound(1)
                Dim header As String = xrefsTab(0, i).ToLower
                Select Case header
                    Case "xref folder path"
                        indexPath = i
                    Case "file name"
                        indexFile = i
                    Case "layer"
                        indexLayer = i
                    Case "x"
                        indexX = i
                    Case "y"
                        indexY = i
                    Case Else
                        If header.StartsWith("group") Then
                            indexTags = i
                        ElseIf header.StartsWith("relative paths*") Then
                            indexRelPath = i
                        End If
                End Select
            Next
            ' The row loop is bracketed by `MessageBoxX.Lock` and `MessageBoxX.Release`, and every
            ' row problem is sent through `MessageBoxX.Show`.
            MessageBoxX.Lock(False)
            Dim lastRow As Integer = xrefsTab.GetUpperBound(0)
            ' Rows start at 1 to skip the header. Reported row numbers add one to match the
            ' sheet's visible numbering; for example, `i = 3` reports "row 4".
            For i = 1 To lastRow
                Dim xrefItem As New Xref
                Dim folderVal As String = xrefsTab(i, indexPath)
                Try
                    AddFullNameToPath(folderVal)
                    Dim fileVal As String = xrefsTab(i, indexFile)
                    ' A file name that is itself a full path replaces the folder, as
                    ' `Path.Combine` does. Both cells empty give "", and such a row is skipped
                    ' silently.
                    xrefItem.filepath = IO.Path.Combine(folderVal, fileVal)
                    If xrefItem.filepath <> "" Then
                        If Not IO.File.Exists(xrefItem.filepath) Then
                            MessageBoxX.Show("Xref path doesn't exists: " & xrefItem.filepath, False, False, False)
                        Else
                            xrefItem.layer = xrefsTab(i, indexLayer)
                            ' An empty layer cell falls back to the XREFLAYER value read above.
                            If xrefItem.layer = "" Then xrefItem.layer = autoCadLayer
                            xrefItem.x = Commons1.ValX(xrefsTab(i, indexX), False)
                            xrefItem.y = Commons1.ValX(xrefsTab(i, indexY), False)
                            xrefItem.grouptags = xrefsTab(i, indexTags)

                            'Relative path
                            Dim rp As String = xrefsTab(i, indexRelPath)
                            ' Any value containing "y" in any case counts as yes; for example,
                            ' "Yes" gives True and "No" gives False. A blank cell leaves the
                            ' default False.
                            If rp <> "" Then xrefItem.relativepath = rp.ToLower.Contains("y")

                            xrefList.Add(xrefItem)
                        End If
                    End If
                Catch ex As System.Exception
                    MessageBoxX.Show("Error in a Xrefs row " & (i + 1).ToString & ": " & ex.Message, False, False, False)
                End Try
            Next
            MessageBoxX.Release(Nothing)
            ' The count covers only rows whose files exist.
            ed1.WriteMessage(vbNewLine & xrefList.Count.ToString & " valid xrefs found.")
        End Sub
        ''' <summary>
        ''' Creates one sheet per data row of the Sheets tab. `rowCount` is lowered for skipped rows
        ''' and feeds the progress value. `idx4` counts rows that pass the title checks, including
        ''' rows later skipped for kept drawings, and the caller uses it as the sheet total. Row
        ''' errors thrown as `AcadException` are collected and the loop continues.
        ''' </summary>
        Private Function AddSheets(ByRef rowCount As Integer, ByRef idx4 As Integer, ByRef subset As ACSMCOMPONENTS25Lib.IAcSmSubset, checkedTemplateLayouts As List(Of String), cfgExist As Boolean, cfgVeryified As Boolean) As Boolean
            Dim customPropCount As Integer
            Dim subsetLocation As String

            ' Every per-row field is cleared first, because `AddSheet` and
            ' `SetDefaultTemplateLayout` read these fields rather than parameters.
            For i = si_sheets.GetLowerBound(0) + 1 To si_sheets.GetUpperBound(0)
                customPropCount = 0

                subsetName = ""
                subsetLocation = ""
                sheetGroup = ""
                sheetNum = ""
                sheetTitle = ""
                sheetDrawingName = ""
                si_sheetDesc = ""
                sheetTemplateLayout = ""
                sheetTemplate = ""
                sheetLayoutName = ""
                si_revisionnb = ""
                si_revisiondate = ""
                si_purpose = ""
                si_category = ""
                ' One slot for each column, since any column may hold a custom property.
                custPropSheet = New String(si_sheets.GetUpperBound(1), 1) {}

                ' Headers are matched after trim and upper-casing. Any header not listed becomes a
                ' sheet custom property named by its original header text. For example, a "Drawn
                ' By" column with an empty cell gets `sc_defaultValue`.
                For j = si_sheets.GetLowerBound(1) To si_sheets.GetUpperBound(1)
                    Dim header As String = si_sheets(0, j).Trim.ToUpper
                    Dim cellValue As String = si_sheets(i, j).Trim

                    Select Case header
                        Case "SHEET NUMBER"
                            sheetNum = cellValue

                        Case "SHEET TITLE"
                            sheetTitle = cellValue

                        ' The XREF column is recognised but its value is not used here.
                        Case "XREF"

                        Case "FILE NAME"
                            sheetDrawingName = cellValue

                        Case "TEMPLATE"
                            sheetTemplate = cellValue

                        Case "TEMPLATE LAYOUT"
                            sheetTemplateLayout = cellValue

                        Case "LAYOUT NAME"
                            sheetLayoutName = cellValue

                        Case "SHEET DESCRIPTION"
                            ' The untrimmed cell is passed, so a non-blank value keeps its
                            ' surrounding spaces while a blank one takes the default.
                            si_sheetDesc = GetvalueOrDefault(si_sheets(i, j))

                        Case "SUBSET"
                            subsetName = cellValue

                        Case "SUBSET NEW SHEET LOCATION"
                            subsetLocation = cellValue
                            If subsetLocation <> "" Then
                                ' With `DirectoryOnly` True the missing folder chain is created
                                ' first. The existence check that follows catches a creation that
                                ' failed.
                                AddFullNameToPath(subsetLocation, True)
                                If Not IO.Directory.Exists(subsetLocation) Then
                                    MessageBoxShow("Sub Set New Sheet Location not found: " & subsetLocation)
                                    subsetLocation = ""
                                End If
                            End If

                        Case "REVISION NUMBER"
                            si_revisionnb = GetvalueOrDefault(si_sheets(i, j))

                        Case "REVISION DATE"
                            si_revisiondate = GetvalueOrDefault(si_sheets(i, j))

                        Case "PURPOSE"
                            si_purpose = GetvalueOrDefault(si_sheets(i, j))

                        Case "CATEGORY"
                            si_category = GetvalueOrDefault(si_sheets(i, j))

                        ' A header containing "XREF GROUP" supplies this row's tags for xref
                        ' insertion instead of becoming a property.
                        Case Else
                            'Custom Sheet Properties
                            If header.Contains("XREF GROUP") Then
                                sheetGroup = cellValue
                            Else
                                custPropSheet(customPropCount, 0) = si_sheets(0, j).Trim
                                custPropSheet(customPropCount, 1) = GetvalueOrDefault(si_sheets(i, j))
                                customPropCount += 1
                            End If
                    End Select
                Next

                'Create Subset

                Dim errMessage2 As String = ""
                ' The subset is reset for each row, so a row without a Subset cell puts its sheet
                ' at the sheet set root.
                subset = Nothing
                If subsetName <> "" Then
                    ' Without a usable folder and with the flat structure, the subset takes the
                    ' sheet set's new-sheet location. With the subset hierarchy on, the empty
                    ' location is passed as is.
                    If subsetLocation = "" OrElse Not IO.Directory.Exists(subsetLocation) Then
                        If subSetStructure = False Then
                            subsetLocation = currentSheetSet.GetSheetSet.GetNewSheetLocation.GetFileName
                        End If
                    End If

                    subset = currentSheetSet.CreateSubSet(subsetName, subsetLocation, errMessage2)
                    If errMessage2 <> "" Then MessageBoxShow(errMessage2)
                End If

                ' When no file name is given, it is built from the number and title. For example,
                ' "A-101" and "Plan" give "A-101 Plan", and ".dwg" is added below. A title alone
                ' gives "Plan".
                If sheetDrawingName = "" Then

                    If sheetNum = "" Then
                        sheetDrawingName = sheetTitle
                    Else
                        sheetDrawingName = sheetNum & " " & sheetTitle
                    End If
                End If

                Try
                    ' Only a row with an empty title and an empty derived file name lands here,
                    ' which means number and title are both blank. It creates no sheet. With a
                    ' Subset cell, its Template columns still set that subset's default template.
                    If sheetTitle = "" And sheetDrawingName = "" Then
                        rowCount -= 1

                        If subset IsNot Nothing Then
                            SetDefaultTemplateLayout(subset, sheetTemplate, sheetTemplateLayout, checkedTemplateLayouts)
                        End If

                    Else
                        ' A number without a title still produces a file name, so this case
                        ' throws. The Catch below collects the message, and the row's file is
                        ' never created.
                        If sheetTitle = "" Then
                            rowCount -= 1
                            Throw New AcadException(CType(338, ErrorStatus), "Sheet Title missing")
                        End If

                        ' The extension check is case-insensitive. AddSheet later removes exactly
                        ' 4 characters from the name.
                        If Not sheetDrawingName.ToUpper.EndsWith(".DWG") Then sheetDrawingName &= ".dwg"

                        'Add sheet

                        idx4 += 1

                        Dim ssSheetsLocation As String

                        ' The subset's own location is used only when its folder exists. Otherwise
                        ' the sheet set's new-sheet location is used. `idx4` has already counted
                        ' this row.
                        If subset IsNot Nothing AndAlso subset.GetNewSheetLocation IsNot Nothing Then
                            ssSheetsLocation = subset.GetNewSheetLocation.GetFileName
                            If Not Directory.Exists(ssSheetsLocation) Then ssSheetsLocation = currentSheetSet.GetSheetSet.GetNewSheetLocation.GetFileName
                        Else
                            ssSheetsLocation = currentSheetSet.GetSheetSet.GetNewSheetLocation.GetFileName
                        End If

                        ' Two rows that give the same path share one drawing. The first creates
                        ' it, and later rows add their layouts to it.
                        Dim dwgPath As String = ssSheetsLocation & "\" & sheetDrawingName

                        ' Rules for a drawing that already exists on disk. A path already created
                        ' in this run gets no prompt: AddSheet adds another layout to it. A path
                        ' marked with "-" was kept earlier in the run, so later rows for it are
                        ' skipped entirely.
                        If File.Exists(dwgPath) Then
                            If createdDwgPaths.Contains("-" & dwgPath) Then GoTo NextSheet
                            If Not createdDwgPaths.Contains(dwgPath) Then
                                Dim answer As frmMessages.YesNoToAll
                                ' The prompt appears only with dialogs enabled and no earlier "to
                                ' all" answer. In command-line runs the preset `_overwriteAnswer`
                                ' is used unchanged.
                                If Not SSCreator.bypass AndAlso Not (_overwriteAnswer = frmMessages.YesNoToAll.YesToAll Or _overwriteAnswer = frmMessages.YesNoToAll.NoToAll) Then
                                    Dim overwriteForm As New frmMessages
                                    overwriteForm.YesNoToAllMode("Drawing exists: " & ssSheetsLocation & "\" & sheetDrawingName & vbCrLf & "Do you want to overwrite it?")
                                    Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(overwriteForm)
                                    _overwriteAnswer = overwriteForm.res
                                End If

                                answer = _overwriteAnswer

                                ' Cancel stops all further rows and returns False. The progress
                                ' bar is already closed.
                                If answer = frmMessages.YesNoToAll.Cancel Then
                                    SetProgressW(100, "Canceled", True)
                                    Return False
                                ElseIf answer = frmMessages.YesNoToAll.NoToAll Or answer = frmMessages.YesNoToAll.No Then
' Keeping the file still goes on to CreateSheet. The "-" mark makes AddSheet attach the sheet to
' the existing drawing, adding the layout if it is missing, instead of creating a new drawing.
HaventOver:
                                    MessageBoxShow("Drawing file exists: " & sheetDrawingName)
                                    createdDwgPaths.Add("-" & dwgPath)
                                    GoTo CreateSheet
                                End If

                                Try
                                    ' The drawing is closed in the editor first, since an open
                                    ' document holds the file. If closing or deleting fails, the
                                    ' path jumps to `HaventOver` and the file is kept.
                                    CloseOpenDrawing(dwgPath)
                                    File.Delete(dwgPath)
                                    MessageBoxShow("Existing drawing file is overwritten: " & sheetDrawingName)
                                Catch ex As System.Exception
                                    MessageBoxShow("Can't overwrite drawing: " & sheetDrawingName & " >>>  Sheet creation skipped: " & sheetTitle)
                                    GoTo HaventOver
                                End Try
                            End If
                        End If
CreateSheet:
                        ' Progress runs from 15 to 90 over the rows. For example, `idx4 = 4` of
                        ' `rowCount = 10` gives 15 + 30 = 45, and the last row reaches 90,
                        ' matching the next stage.
                        SetProgressW(15 + CInt(75 * idx4 / rowCount), "Create sheets and subsets: " & vbCrLf & sheetNum & " - " & sheetTitle)

                        'Add Sheet----------------------------------------------------------
                        SetDefaultTemplateLayout(subset, sheetTemplate, sheetTemplateLayout, checkedTemplateLayouts)
                        ' Before this call, `SetDefaultTemplateLayout` applies the row's Template
                        ' and Template Layout to the subset, or to the set when there is no
                        ' subset. An empty Template keeps the earlier default.
                        Dim newSheet As ACSMCOMPONENTS25Lib.IAcSmComponent = AddSheet(subset, ssSheetsLocation)

                        ' With no subset, the call above set the sheet set's own default template
                        ' to this row's template. This restores the spreadsheet's Sheet Creation
                        ' Template, so later rows without a template use it again. Passing Nothing
                        ' for checkedTemplateLayouts skips the layout existence check.
                        If subset Is Nothing AndAlso sheetTemplate <> "" Then
                            SetDefaultTemplateLayout(Nothing, scTemplate, scTemplateLayout, Nothing)
                        End If

                        'Add Custom Sheet Properties
                        If newSheet IsNot Nothing Then
                            ' Unused slots hold Nothing, which compares equal to "" here, so only
                            ' real column entries are written.
                            For j = 0 To custPropSheet.GetUpperBound(0)
                                Try
                                    If custPropSheet(j, 0) <> "" Then
                                        currentSheetSet.AddCustomProperty(custPropSheet(j, 0), custPropSheet(j, 1), newSheet, ACSMCOMPONENTS25Lib.PropertyFlags.CUSTOM_SHEET_PROP)
                                    End If
                                Catch ex As AcadException
                                    If SSCreator.bypass Then
                                        ed1.WriteMessage("Error adding Sheet Custom Property """ & custPropSheet(j, 0) & """" & vbCrLf & "with value """ & custPropSheet(j, 1) & """" & vbCrLf & ex.Message & vbCrLf)
                                    Else
                                        MsgBox("Error adding Sheet Custom Property """ & custPropSheet(j, 0) & """" & vbCrLf & "with value """ & custPropSheet(j, 1) & """" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                                    End If
                                End Try
                            Next
                        End If
                        newSheet = Nothing
                    End If

                Catch ex As AcadException
                    MessageBoxShow("Failed to create sheet """ & sheetTitle & """: " & ex.Message)
                End Try
NextSheet:
                ' After each row, the limit check stops the loop once 13 sheets are counted, when
                ' `cfgVeryified` is True and `cfgExist` is False.
                If Not cfgExist AndAlso (cfgVeryified And idx4 = 13) Then
                    MsgBox(vbCrLf & "Application is running in Trial Mode. Up to 13 sheets can be created. To generate more sheets, please contact Northwind Tools to purchase a license." & vbCrLf, MsgBoxStyle.ApplicationModal, "Northwind Tools")
                    Exit For
                End If
            Next
            Return True
        End Function
        ''' <summary>
        ''' Adds the current row's sheet and returns it, or Nothing on failure. The first time a
        ''' path is seen, the sheet set creates a new drawing from the default template layout. A
        ''' path already created or kept in this run is opened directly: the template layout is
        ''' copied in if missing, and the sheet is added pointing at that drawing. Group tags are
        ''' then recorded for xref insertion.
        ''' </summary>
        Private Function AddSheet(subset As ACSMCOMPONENTS25Lib.IAcSmSubset, targetLoc As String) As ACSMCOMPONENTS25Lib.IAcSmComponent
            'Add sheet
            Dim sheet As ACSMCOMPONENTS25Lib.IAcSmComponent = Nothing
            ' The layout name comes from the Layout Name column, or from the sheet title when that
            ' column is empty.
            Dim tempLayoutName As String = sheetTitle
            If sheetLayoutName <> "" Then tempLayoutName = sheetLayoutName

            'Find default layout
            Dim layoutToApply As ACSMCOMPONENTS25Lib.AcSmAcDbLayoutReference
            ' A subset whose default template reference is missing or has an empty file name falls
            ' back to the sheet set's default.
            If subset Is Nothing Then
                layoutToApply = currentSheetSet.GetSheetSet.GetDefDwtLayout
            Else
                layoutToApply = subset.GetDefDwtLayout
                If layoutToApply Is Nothing OrElse layoutToApply.GetFileName = "" Then
                    layoutToApply = currentSheetSet.GetSheetSet.GetDefDwtLayout
                End If
            End If

            Dim otherDB As Database = Nothing

            ' With no template reference, nothing is created and Nothing is returned after the
            ' message.
            If layoutToApply Is Nothing Then
                MessageBoxShow("Can't find template layout to create new sheet: " & sheetTitle)
            Else
                Dim moreLayoutsPath As String = layoutToApply.GetFileName
                Dim moreLayoutsName As String = layoutToApply.GetName

                Dim newDwgPath As String = targetLoc & "\" & sheetDrawingName

                'Check if the DWG is already added
                If Not createdDwgPaths.Contains(newDwgPath) AndAlso Not createdDwgPaths.Contains("-" & newDwgPath) Then
                    ' Removing 4 characters strips the ".dwg" that `AddSheets` guarantees; for
                    ' example, "A-101 Plan.dwg" gives "A-101 Plan". The empty last argument means
                    ' no existing drawing is referenced.
                    sheet = currentSheetSet.AddSheet(subset, sheetDrawingName.Remove(sheetDrawingName.Length - 4, 4), sheetTitle, sheetNum, si_sheetDesc, si_revisionnb, si_revisiondate, si_purpose, si_category, tempLayoutName, "")
                    createdDwgPaths.Add(newDwgPath)
                ElseIf layoutToApply Is Nothing Then
                    MessageBoxShow("Can't find layout to create new sheet: " & sheetTitle)
                Else
                    ' The drawing is closed in the editor so it can be opened with `NoShare` and
                    ' saved over.
                    CloseOpenDrawing(newDwgPath)
                    'Check if layout exists
                    Dim newDB As New Database(False, True)
                    ' The database is created before the Using block, so a read failure here
                    ' propagates to `AddSheets`.
                    newDB.ReadDwgFile(newDwgPath, FileOpenMode.OpenForReadAndWriteNoShare, True, "")

                    Using newDB
                        Dim exists As Boolean = False
                        Using trans1 As Transaction = newDB.TransactionManager.StartTransaction
                            Dim layoutdic As DBDictionary = trans1.GetObject(newDB.LayoutDictionaryId, OpenMode.ForRead)
                            If layoutdic.Contains(tempLayoutName) Then
                                exists = True
                            End If
                        End Using

                        ' The layout is copied only when the drawing lacks a layout of that name,
                        ' so a second row naming the same layout reuses it.
                        If Not exists Then
                            Try
                                otherDB = New Database(False, True)
                                otherDB.ReadDwgFile(moreLayoutsPath, FileOpenMode.OpenForReadAndAllShare, True, "")
                                otherDB.CloseInput(True)
                                CopyLayout(otherDB, newDB, moreLayoutsName, tempLayoutName)
                                ' `CloseInput(True)` loads everything and releases the file so
                                ' `SaveAs` can write to the same path.
                                newDB.CloseInput(True)
                                ' The drawing is saved in the larger of its original version and
                                ' the last supported save version.
                                newDB.SaveAs(newDB.Filename, Math.Max(newDB.OriginalFileVersion, newDB.GetSupportedSaveVersions.Last))
                            Catch ex As System.Exception
                                MessageBoxShow("Error Copy Layout: " & ex.Message)
                            Finally
                                Try
                                    ' `otherDB` is disposed here, while `newDB` is disposed by its
                                    ' Using block.
                                    If otherDB IsNot Nothing Then otherDB.Dispose()
                                Catch
                                End Try
                            End Try
                        End If
                    End Using

                    'Add sheet to subset
                    Try
                        ' Passing the full drawing path makes the sheet refer to the existing file
                        ' instead of creating a new one.
                        sheet = currentSheetSet.AddSheet(subset, sheetDrawingName.Remove(sheetDrawingName.Length - 4, 4), sheetTitle, sheetNum, si_sheetDesc, si_revisionnb, si_revisiondate, si_purpose, si_category, tempLayoutName, targetLoc & "\" & sheetDrawingName)
                    Catch ex As System.Exception
                        ed1.WriteMessage(vbNewLine & "Error at AddSheet to subset1: " & ex.Message)
                    End Try
                End If

                'For xref tag
                If sheet IsNot Nothing AndAlso sheetGroup <> "" Then
                    ' The key is lower-cased so rows naming the same drawing in different case
                    ' share one entry. Tags are appended, so rows tagged "A" then "B" give "A,B".
                    newDwgPath = newDwgPath.ToLower
                    If xrefGroupsByDrawing.ContainsKey(newDwgPath) Then
                        Dim existing1 = xrefGroupsByDrawing(newDwgPath)
                        sheetGroup = existing1 & "," & sheetGroup
                    End If
                    xrefGroupsByDrawing(newDwgPath) = sheetGroup
                End If
            End If
            Return sheet
        End Function
        ''' <summary>
        ''' Opens each drawing that has group tags and inserts its matching xrefs. Progress moves
        ''' from 80 to 90; for example, after 2 of 4 drawings it shows 85. An error in one drawing
        ''' is collected and the next drawing is still processed.
        ''' </summary>
        Private Sub InsertXrefsInDrawings()
            'Insert Xrefs in the appropriate layouts---------------------------------
            If xrefGroupsByDrawing.Count = 0 Then Exit Sub
            SetProgressW(80, "Populate Xrefs")
            Dim processed As Integer
            For Each dwgPath In xrefGroupsByDrawing.Keys
                Dim groupTags = xrefGroupsByDrawing(dwgPath)

                Try
                    LoadWriteDwg_InsertXrefs(dwgPath, groupTags)
                Catch ex As System.Exception
                    MessageBoxShow("Error when inserting xrefs:" & vbNewLine & "Drawing: " & dwgPath & vbNewLine & "Error: " & ex.Message)
                End Try

                processed += 1

                ' The fraction is scaled to the 10-point span before being added to 80.
                SetProgressW(CInt(80 + processed * 10 / xrefGroupsByDrawing.Count), "Populate Xrefs done")
            Next
            SetProgressW(90, "Populate Xrefs done")
        End Sub
        ''' <summary>
        ''' Inserts every xref from the xrefs tab that shares at least one group tag with groupTags.
        ''' Tags are compared trimmed and case-insensitively, so "A, b" matches an xref tagged
        ''' "B,C". With no match the drawing is left untouched.
        ''' </summary>
        Private Sub LoadWriteDwg_InsertXrefs(dwgPath As String, groupTags As String)
            ' An empty tag list means nothing to match, and the drawing is not opened.
            If groupTags = "" Then Exit Sub

            Dim xrefs As New List(Of Xref)

            ' Empty entries are dropped, so "A,,B" gives two tags.
            Dim tags = groupTags.Split(New String() {","}, System.StringSplitOptions.RemoveEmptyEntries)

            ' An xref is kept as soon as any one of its tags matches any drawing tag.
            For Each xr As Xref In xrefList
                Dim rXtags = xr.grouptags.Split(New String() {","}, System.StringSplitOptions.RemoveEmptyEntries)
                Dim match As Boolean = False
                For Each tag In tags
                    For Each xrefTag In rXtags
                        If tag.Trim.ToUpper = xrefTag.Trim.ToUpper Then
                            match = True
                            Exit For
                        End If
                    Next
                    If match = True Then Exit For
                Next
                If match Then xrefs.Add(xr)
            Next
            If xrefs.Count = 0 Then
                MessageBoxShow("Xref tags """ & groupTags & """ not found.")
                Exit Sub
            End If
            ' The drawing is closed in the editor before it is opened exclusively and saved over.
            CloseOpenDrawing(dwgPath)

            Dim db1 As New Database(False, True)
            db1.ReadDwgFile(dwgPath, FileOpenMode.OpenForReadAndWriteNoShare, True, "")

            Using db1
                Using trans1 As Transaction = db1.TransactionManager.StartTransaction
                    For Each xr As Xref In xrefs
                        InsertXrefBlock(db1, trans1, xr)
                    Next
                    ' The transaction is committed before `CloseInput` and `SaveAs`, so the
                    ' inserted references are part of the saved file.
                    trans1.Commit()
                End Using
                db1.CloseInput(True)
                ' The same version rule as in `AddSheet` applies, so the file is saved in the
                ' larger of its original version and the last supported save version.
                db1.SaveAs(db1.Filename, Math.Max(db1.OriginalFileVersion, db1.GetSupportedSaveVersions.Last))
            End Using
        End Sub
        ''' <summary>
        ''' Close dwgpath if opened
        ''' </summary>
        ''' <param name="dwgPath"></param>
        Public Sub CloseOpenDrawing(dwgPath As String)
            ' Both names are lower-cased, and unnamed drawings are skipped. Only the first match
            ' is closed, without saving, so unsaved edits in it are lost.
            dwgPath = dwgPath.ToLower
            For Each doc As Document In Core.Application.DocumentManager
                If doc.IsNamedDrawing AndAlso doc.Name.ToLower = dwgPath Then
                    DocumentExtension.CloseAndDiscard(doc)
                    ' Closing the last document leaves no active editor, so an empty document is
                    ' added. `ed1` is refreshed because its editor belonged to the closed
                    ' document.
                    If Core.Application.DocumentManager.Count = 0 Then
                        DocumentCollectionExtension.Add(Core.Application.DocumentManager, "")
                        ed1 = Core.Application.DocumentManager.MdiActiveDocument.Editor
                    End If
                    ' The loop exits right after the close, since the document collection has just
                    ' changed.
                    Exit For
                End If
            Next
        End Sub
        ''' <summary>
        ''' Inserts one xref into model space at (x, y, 0). An xref block already attached under the
        ''' file's base name is reused. If that block already has references, nothing is added, so
        ''' repeated runs do not stack copies. For example, "D:\X\Base.dwg" is matched against a
        ''' block named "Base" in any case.
        ''' </summary>
        Public Sub InsertXrefBlock(db As Database, trans As Transaction, xrefItem As Xref)
            Dim block As BlockTableRecord = Nothing
            Dim blocks As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)

            Dim xrefBlock As BlockTableRecord = Nothing

            'Scan model
            For Each id As ObjectId In blocks
                ' Errors reading a block are ignored so one unreadable record does not stop the
                ' scan.
                Try
                    block = trans.GetObject(id, OpenMode.ForRead)
                    Try
                        If block.XrefStatus <> XrefStatus.NotAnXref Then

                            ' The xref already attached under this file's name is used again.
                            If block.Name.Equals(Path.GetFileNameWithoutExtension(xrefItem.filepath), StringComparison.OrdinalIgnoreCase) Then xrefBlock = block
                        End If
                    Catch : End Try
                Catch : End Try
            Next

            'Attach Xrefs
            If xrefBlock IsNot Nothing Then
                ' Returns early when the xref is already placed in the drawing.
                If xrefBlock.GetBlockReferenceIds(False, False).Count > 0 Then Exit Sub
            Else
                ' The block name is the file's base name, the same name the scan above looks for.
                Dim xrefId As ObjectId = db.AttachXref(xrefItem.filepath, Path.GetFileNameWithoutExtension(xrefItem.filepath))
                ' An invalid id stops this xref after a message, and no reference is created.
                If Not xrefId.IsValid Then MessageBoxShow("Invalid Xref: " & xrefItem.filepath) : Exit Sub
                xrefBlock = trans.GetObject(xrefId, OpenMode.ForRead)

                If xrefItem.relativepath Then ChangePathToRelative(xrefBlock, db)
            End If

            ' The insertion point uses the X and Y cells from the Xrefs tab, with Z fixed at 0.
            Dim xrefReference As New BlockReference(New Point3d(xrefItem.x, xrefItem.y, 0), xrefBlock.Id)

            'Set layer
            If xrefItem.layer <> "" Then
                Dim layers As LayerTable = trans.GetObject(db.LayerTableId, OpenMode.ForRead)
                Dim layerId As ObjectId
                ' A missing layer is created with default properties. A name the layer table
                ' rejects is reported, and that xref is not placed.
                If layers.Has(xrefItem.layer) Then
                    layerId = layers(xrefItem.layer)
                Else
                    Try
                        Dim newLayer As New LayerTableRecord
                        newLayer.Name = xrefItem.layer
                        layers.UpgradeOpen()
                        layerId = layers.Add(newLayer)
                        trans.AddNewlyCreatedDBObject(newLayer, True)
                    Catch ex As System.Exception
                        MessageBoxShow("Invalid Xref layer: " & xrefItem.layer & " >>> " & ex.Message) : Exit Sub
                    End Try
                End If
                xrefReference.LayerId = layerId
            End If

            'Open model space to write xrefs into drawing
            Dim btrMS As BlockTableRecord = trans.GetObject(blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            ' Model space is opened for write only now, after all checks that can return early.
            btrMS.AppendEntity(xrefReference)
            trans.AddNewlyCreatedDBObject(xrefReference, True)
        End Sub
        ''' <summary>
        ''' Rewrites the xref's stored path relative to the host drawing's own file, using
        ''' `FilePathTool.FixPath2Relative` with the dot format. The block is upgraded to write if
        ''' needed.
        ''' </summary>
        Private Sub ChangePathToRelative(xrefBlock As BlockTableRecord, db As Database)
            If xrefBlock.IsWriteEnabled = False Then xrefBlock.UpgradeOpen()
            Dim fp1 = xrefBlock.PathName
            Dim f2 = db.Filename
            Dim relpath = FilePathTool.FixPath2Relative(fp1, f2, FilePathTool.RelativePathFormat.Dot)
            xrefBlock.PathName = relpath
        End Sub
        ''' <summary>
        ''' This sets the default template layout (SetDefDwtLayout) on the given subset, or on the
        ''' sheet set when subset is Nothing. An empty layoutFilename does nothing and keeps the
        ''' previous default.
        ''' </summary>
        Private Sub SetDefaultTemplateLayout(subset As ACSMCOMPONENTS25Lib.IAcSmSubset, layoutFilename As String, layoutname As String, ByRef checkedTemplateLayouts As List(Of String))
            ' The file name is resolved against the spreadsheet folder. `layoutFilename` is passed
            ' ByVal, so the caller's string is unchanged.
            If Not layoutFilename = "" Then
                AddFullNameToPath(layoutFilename)

                If subset Is Nothing Then subset = currentSheetSet.GetSheetSet
                Dim exists = False

                ' checkedTemplateLayouts caches checked pairs as "PATH|LAYOUT" in upper case, for
                ' example "C:\TPL\A1.DWT|LAYOUT1". A "-" prefix marks a failed pair. The cache avoids
                ' reopening the template and repeating the error on every row. Nothing skips the
                ' check entirely.
                If checkedTemplateLayouts Is Nothing Then
                    exists = True
                ElseIf checkedTemplateLayouts IsNot Nothing AndAlso checkedTemplateLayouts.Contains("-" & layoutFilename.ToUpper & "|" & layoutname.ToUpper) Then
                    exists = False
                ElseIf checkedTemplateLayouts IsNot Nothing AndAlso checkedTemplateLayouts.Contains(layoutFilename.ToUpper & "|" & layoutname.ToUpper) Then
                    exists = True
                ElseIf File.Exists(layoutFilename) Then
                    ' An unreadable template makes `ListLayoutsInDWG` throw a `System.Exception`.
                    ' `AddSheets` catches only `AcadException`, so this ends the run through
                    ' `RunSheetSetCreation`'s handler.
                    If ListLayoutsInDWG(layoutFilename).Contains(layoutname.ToUpper) Then
                        exists = True
                        checkedTemplateLayouts.Add(layoutFilename.ToUpper & "|" & layoutname.ToUpper)
                    Else
                        checkedTemplateLayouts.Add("-" & layoutFilename.ToUpper & "|" & layoutname.ToUpper)
                        MessageBoxShow("Error in Sheets >> Template Layout """ & layoutname & """ does not exist in template drawing """ & layoutFilename & """")
                    End If
                Else
                    checkedTemplateLayouts.Add("-" & layoutFilename.ToUpper & "|" & layoutname.ToUpper)
                    MessageBoxShow("File does not exist: " & layoutFilename)
                End If

                'Set the default template layout if it exists
                If exists Then
                    ' The default template layout is written between `LockDatabase` and
                    ' `UnlockDatabase` on the sheet set wrapper.
                    currentSheetSet.LockDatabase()
                    Dim layout As New ACSMCOMPONENTS25Lib.AcSmAcDbLayoutReference
                    ' The new layout reference is initialised with `subset` as its owner before
                    ' its name and file are set.
                    layout.InitNew(subset)
                    layout.SetName(layoutname)
                    layout.SetFileName(layoutFilename)
                    subset.SetDefDwtLayout(layout)
                    currentSheetSet.UnlockDatabase()
                End If
            End If
        End Sub
        ''' <summary>
        ''' A blank or whitespace-only value gives `sc_defaultValue`. Anything else is returned
        ''' untrimmed.
        ''' </summary>
        Private Function GetvalueOrDefault(value1 As String) As String
            If value1.Trim = "" Then Return sc_defaultValue
            Return value1
        End Function

        ''' <summary>
        ''' Updates the progress bar and echoes the step to the command line, for example "In
        ''' progress ... 45/100 : Add properties ...". With `close` True it prints the message again
        ''' and closes the bar. `pbar1` must already exist.
        ''' </summary>
        Private Sub SetProgressW(value1 As Integer, message As String, Optional close As Boolean = False)
            'Do progress
            For Each x As Control In pbar1.DisplayForm.Controls
                ' The two labels are hidden on every call, so only the message and the bar show.
                If x.Name = "lbTime" Then
                    x.Visible = False
                ElseIf x.Name = "Label1" Then
                    x.Visible = False
                End If
            Next

            pbar1.Running(message, value1)
            ' The editor is fetched again each time, because `CloseOpenDrawing` may have replaced
            ' the active document.
            Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
            ed.WriteMessage(vbCr & "In progress ... " & value1.ToString & "/100 : " & message & vbCrLf)

            'Close prog bar
            If close Then
                ' The final message is written on its own line before the bar closes.
                ed.WriteMessage(message & vbCrLf)
                pbar1.Close()
            End If
        End Sub
        ''' <summary>
        ''' Resolves a path against the spreadsheet folder. With currentPath "D:\Proj": "." gives
        ''' "D:\Proj"; ".\S", "\S" and "S" all give "D:\Proj\S"; drive and UNC paths, and rooted paths
        ''' of a Unix host ("/home/..."), are unchanged; empty stays empty.
        ''' </summary>
        Private Sub AddFullNameToPath(ByRef filePath1 As String, Optional DirectoryOnly As Boolean = False)
            ' The tests run from most specific to least; ".\*" is tested before "\*" so ".\S"
            ' loses only its dot.
            If filePath1 Like "?:\*" OrElse filePath1 Like "\\*" OrElse filePath1 Like "/*" Then
            ElseIf filePath1 = "." Then
                filePath1 = currentPath
            ElseIf filePath1 Like ".\*" Then
                filePath1 = currentPath & filePath1.Substring(1)
            ElseIf filePath1 Like "\*" Then
                filePath1 = currentPath & filePath1
            ElseIf filePath1 <> "" Then
                filePath1 = currentPath & "\" & filePath1
            End If
            ' Only subset locations ask for the folder to be created. Other paths are only
            ' resolved.
            If DirectoryOnly AndAlso filePath1 <> "" AndAlso Not Directory.Exists(filePath1) Then
                CreateDirectoryIfNotExists(filePath1)
            End If
        End Sub

        ''' <summary>
        ''' Walks up from `dir2Create` until an existing folder is found, noting each missing name,
        ''' then creates them from the top down. For example, with only "D:\Proj" present,
        ''' "D:\Proj\A\B" creates "D:\Proj\A" then "D:\Proj\A\B". When no ancestor exists, the loop
        ''' reaches "" and nothing is created.
        ''' </summary>
        Private Sub CreateDirectoryIfNotExists(dir2Create As String)
            Dim missingDir As String = dir2Create
            Dim lastFoundDir As String = ""
            Dim dirs2Create As New List(Of String)
            ' At a drive root `GetDirectoryName` returns Nothing, which compares equal to "" and
            ' ends the walk.
            Do
                If missingDir = "" Then Exit Sub
                If Directory.Exists(missingDir) Then
                    lastFoundDir = missingDir
                    Exit Do
                Else
                    dirs2Create.Add(Path.GetFileName(missingDir))
                    missingDir = Path.GetDirectoryName(missingDir)
                End If
            Loop
            ' The names were collected deepest first, so they are reversed to create parents
            ' before children.
            dirs2Create.Reverse()
            For Each dirname In dirs2Create
                lastFoundDir = Path.Combine(lastFoundDir, dirname)
                Try
                    Directory.CreateDirectory(lastFoundDir)
                Catch ex As System.Exception
                    ' Creation stops at the first failure, leaving any deeper folders uncreated.
                    Exit Sub
                End Try
            Next
        End Sub


        ''' <summary>
        ''' Lists the choices numbered from 1 and returns the typed number minus one. The input box
        ''' suggests "1". Cancel or text without a leading number gives 0 from `Val`, so the result
        ''' is -1. For example, "2" gives 1 and "2x" also gives 1.
        ''' </summary>
        Public Function PromptLayoutIndex(options As List(Of String), msg As String) As Integer
            msg &= vbCrLf
            Dim count As Integer
            For Each o In options
                count += 1
                msg &= vbCrLf & count.ToString & ". " & o & vbCrLf
            Next
            ' `Val` reads only the leading numeric part, so trailing text is ignored.
            Return CInt(Val(InputBox(msg, "Northwind Tools", "1"))) - 1
        End Function
    End Class

    ''' <summary>
    ''' One usable row of the Xrefs tab, built by `SetXrefs` and read by `InsertXrefBlock`.
    ''' </summary>
    Public Class Xref
        Public filepath As String
        Public layer As String
        ''' <summary>
        ''' `x` and `y` are the model-space insertion coordinates; Z is always 0.
        ''' </summary>
        Public x As Double
        Public y As Double
        ''' <summary>
        ''' `grouptags` holds comma-separated tags, matched trimmed and case-insensitively against
        ''' the tags gathered for each drawing. `relativepath` True makes `InsertXrefBlock` store
        ''' the path relative to the host drawing, and only when it attaches the xref.
        ''' </summary>
        Public grouptags As String
        Public relativepath As Boolean
    End Class
End Class
End Namespace
