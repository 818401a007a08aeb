Imports System.IO
Imports ACSMCOMPONENTS25Lib
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcadException = Autodesk.AutoCAD.Runtime.Exception
Imports ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus

Namespace SheetSetVBDotNet
''' <summary>
''' Creating a sheet set: the .dst and its settings, custom properties, sheets, label and callout
''' blocks and resource locations. Every change is made with the database locked, and unlocking
''' saves the .dst.
''' </summary>
Partial Public Class Sheetset
    ''' <summary>
    ''' Creates the .dst: dstLocation is a folder (the file is name.dst in it) or the full .dst path.
    ''' On failure the reason goes to the command line and GetSheetSet gives Nothing.
    ''' </summary>
    Public Sub CreateSheetSet(name As String, dstLocation As String, desc As String, milestone As String, projectName As String, projectNumber As String, phase As String,
                              pageSetupOverridesFile As String, templateFileName As String, templateFolder As String, templateLayout As String,
                              newSheetLocation As String, defaultPlotLocation As String)
        m_AcSmSheetSetMgr = New AcSmSheetSetMgr
        _mCollection = New Collection
        Dim dstFile As String = dstLocation
        If Not dstFile.ToUpper.EndsWith(".DST") Then dstFile = dstLocation & "\" & name & ".dst"
        Try
            m_SheetSetDatabase = m_AcSmSheetSetMgr.CreateDatabase(dstFile, "", True)
            m_SheetSet = m_SheetSetDatabase.GetSheetSet()
            LockDatabase()
            m_SheetSet.SetName(name)
            m_SheetSet.SetDesc(desc)
            m_SheetSet.SetProjectName(projectName)
            m_SheetSet.SetProjectNumber(projectNumber)
            m_SheetSet.SetProjectPhase(phase)
            m_SheetSet.SetProjectMilestone(milestone)
            If pageSetupOverridesFile <> "" Then m_SheetSet.SetAltPageSetups(NewFileReference(pageSetupOverridesFile))
            If defaultPlotLocation <> "" Then m_SheetSet.SetDefaultOutputdir(defaultPlotLocation)
            m_SheetSet.SetNewSheetLocation(NewFileReference(newSheetLocation))
            Dim layout As New AcSmAcDbLayoutReference
            layout.InitNew(m_SheetSet)
            layout.SetFileName(Path.Combine(templateFolder, templateFileName))
            layout.SetName(templateLayout)
            m_SheetSet.SetDefDwtLayout(layout)
            UnlockDatabase()
        Catch ex As Exception
            CleanUp("Can not create sheet set " & dstFile & ": " & ex.Message)
        End Try
    End Sub

    Public Sub LockDatabase()
        m_SheetSetDatabase.LockDb(m_SheetSetDatabase)
    End Sub

    Public Sub UnlockDatabase()
        m_SheetSetDatabase.UnlockDb(m_SheetSetDatabase, True)
    End Sub

    ''' <summary>Sets a custom property of owner, or of the sheet set when owner is Nothing.</summary>
    Public Sub AddCustomProperty(name As String, value As String, owner As IAcSmComponent, flags As PropertyFlags)
        If owner Is Nothing Then owner = m_SheetSet
        LockDatabase()
        Try
            Dim prop As New AcSmCustomPropertyValue
            prop.InitNew(owner)
            prop.SetFlags(flags)
            prop.SetValue(value)
            owner.GetCustomPropertyBag().SetProperty(name, prop)
        Finally
            UnlockDatabase()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a sheet for layoutName of a drawing to the subset, or to the sheet set when subset is
    ''' Nothing. With existingDwgPath empty, the drawing drawingName.dwg is made first in the new
    ''' sheet location, from the default template layout. The sheet gets the sheet set's sheet
    ''' properties with their values.
    ''' </summary>
    Public Function AddSheet(subset As IAcSmSubset, drawingName As String, title As String, number As String, desc As String, revisionNumber As String,
                             revisionDate As String, purpose As String, category As String, layoutName As String, existingDwgPath As String) As IAcSmComponent
        Dim owner As IAcSmSubset = If(subset, m_SheetSet)
        Dim dwgPath As String = existingDwgPath
        If dwgPath = "" Then
            Dim location As String = m_SheetSet.GetNewSheetLocation.GetFileName
            If subset IsNot Nothing AndAlso subset.GetNewSheetLocation IsNot Nothing AndAlso Directory.Exists(subset.GetNewSheetLocation.GetFileName) Then
                location = subset.GetNewSheetLocation.GetFileName
            End If
            Dim template As AcSmAcDbLayoutReference = owner.GetDefDwtLayout
            If template Is Nothing OrElse template.GetFileName = "" Then template = m_SheetSet.GetDefDwtLayout
            dwgPath = location & "\" & drawingName & ".dwg"
            Using templateDb As New Database(False, True), sheetDb As New Database(True, True)
                templateDb.ReadDwgFile(template.GetFileName, FileOpenMode.OpenForReadAndAllShare, True, "")
                templateDb.CloseInput(True)
                If Not SSCreator.CopyLayout(templateDb, sheetDb, template.GetName, layoutName) Then
                    Throw New AcadException(ErrorStatus.KeyNotFound, "Layout """ & template.GetName & """ not found in " & template.GetFileName)
                End If
                sheetDb.SaveAs(dwgPath, DwgVersion.Current)
            End Using
        End If

        LockDatabase()
        Try
            Dim layout As New AcSmAcDbLayoutReference
            layout.InitNew(owner)
            layout.SetFileName(dwgPath)
            layout.SetName(layoutName)
            Dim sheet As IAcSmSheet = owner.ImportSheet(layout)
            sheet.SetName(title)
            sheet.SetTitle(title)
            sheet.SetNumber(number)
            sheet.SetDesc(desc)
            sheet.SetRevisionNumber(revisionNumber)
            sheet.SetRevisionDate(revisionDate)
            sheet.SetIssuePurpose(purpose)
            sheet.SetCategory(category)
            owner.InsertComponent(sheet, Nothing)

            Dim sheetSetProps As AcSmCustomPropertyBag = m_SheetSet.GetCustomPropertyBag
            For Each propName In sheetSetProps.GetPropertyNames
                Dim prop As AcSmCustomPropertyValue = sheetSetProps.GetProperty(propName)
                If prop.GetFlags = PropertyFlags.CUSTOM_SHEET_PROP Then AddCustomProperty(propName, CStr(prop.GetValue), sheet, PropertyFlags.CUSTOM_SHEET_PROP)
            Next
            Return sheet
        Finally
            UnlockDatabase()
        End Try
    End Function

    Public Sub AddLabelBlock(blockName As String, dwgPath As String)
        LockDatabase()
        m_SheetSet.SetDefLabelBlk(NewBlockReference(blockName, dwgPath))
        UnlockDatabase()
    End Sub

    Public Sub AddCalloutBlock(blockName As String, dwgPath As String)
        LockDatabase()
        m_SheetSet.GetCalloutBlocks.Add(NewBlockReference(blockName, dwgPath))
        UnlockDatabase()
    End Sub

    ''' <summary>Adds a folder where the Sheet Set Manager looks for model views.</summary>
    Public Sub AddResourceFileLocation(folder As String)
        LockDatabase()
        m_SheetSet.GetResources.Add(NewFileReference(folder))
        UnlockDatabase()
    End Sub

    ''' <summary>Closes the sheet set in the manager without saving, so its file is free.</summary>
    Public Sub CleanUp(message As String)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbNewLine & message & vbNewLine)
        If m_SheetSetDatabase IsNot Nothing Then m_AcSmSheetSetMgr.Close(m_SheetSetDatabase)
        m_SheetSetDatabase = Nothing
        m_SheetSet = Nothing
    End Sub

    Private Function NewFileReference(fileName As String) As AcSmFileReference
        Dim file As New AcSmFileReference
        file.InitNew(m_SheetSet)
        file.SetFileName(fileName)
        Return file
    End Function

    Private Function NewBlockReference(blockName As String, dwgPath As String) As AcSmAcDbBlockRecordReference
        Dim block As New AcSmAcDbBlockRecordReference
        block.InitNew(m_SheetSet)
        block.SetFileName(dwgPath)
        block.SetName(blockName)
        Return block
    End Function
End Class
End Namespace
