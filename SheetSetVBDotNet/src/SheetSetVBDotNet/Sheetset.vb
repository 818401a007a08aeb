' Wraps a sheet set database opened through the sheet set manager and builds nested subsets from
' backslash-separated paths. OpenSheetSet fills in the database and the root sheet set.
' isInitialized checks both, and CreateSubSet starts from the root, so OpenSheetSet must run
' first. CreateSubSet reuses subsets already recorded in a shared collection under uppercase
' slash-joined keys and creates the missing ones. It may give each new subset a new sheet location
' folder, creating that folder on disk when it does not exist.
Imports System.Runtime
Imports System.IO

Namespace SheetSetVBDotNet
Partial Public Class Sheetset
    Private SmDeleteMe As Integer

    Private m_AcSmSheetSetMgr As ACSMCOMPONENTS25Lib.IAcSmSheetSetMgr
    Private m_SheetSet As ACSMCOMPONENTS25Lib.IAcSmSheetSet
    Private m_SheetSetDatabase As ACSMCOMPONENTS25Lib.IAcSmDatabase
    Private m_notificationHandler As EventHandler

    Private m_idDataChanged As Long
    Private m_idPrePublish As Long
    Private m_idPostPublish As Long

    Private m_viewReference As ACSMCOMPONENTS25Lib.AcSmAcDbLayoutReference
    Private m_blockReference As ACSMCOMPONENTS25Lib.AcSmFileReference

    Private _mCollection As Collection

    ''' <summary>
    ''' Returns True only when the manager, the opened database and its root sheet set are all set;
    ''' if any one is missing it returns False.
    ''' </summary>
    Public Function isInitialized() As Boolean
        Dim myDocument As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim edMy As Autodesk.AutoCAD.EditorInput.Editor = myDocument.Editor
        If m_AcSmSheetSetMgr Is Nothing Then
            Return False
        End If
        If m_SheetSet Is Nothing Then
            Return False
        End If
        If m_SheetSetDatabase Is Nothing Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Opening replaces the current database. The root sheet set is read between LockDatabase and
    ''' UnlockDatabase so that CreateSubSet has a parent to start from.
    ''' </summary>
    Public Sub OpenSheetSet(filename As String)
        m_SheetSetDatabase = m_AcSmSheetSetMgr.OpenDatabase(filename, True)

        LockDatabase()
        m_SheetSet = m_SheetSetDatabase.GetSheetSet()
        UnlockDatabase()
    End Sub

    ''' <summary>
    ''' Walks the path one level at a time, matching case-insensitively by uppercasing: "A\b\C"
    ''' looks up "A", then "A/B", then "A/B/C". Each found subset becomes the next parent, and any
    ''' missing one is created under the current parent. Returns the deepest subset, or Nothing on
    ''' failure. sub_errMsg keeps only the last message, so a later folder error replaces an earlier
    ''' one.
    ''' </summary>
    Public Function CreateSubSet(Subset As String, Optional lastsubsetNewSheetLocation As String = "", Optional ByRef sub_errMsg As String = "") As ACSMCOMPONENTS25Lib.IAcSmSubset
        sub_errMsg = ""
        Dim subsetList As String() = Subset.Split("\")

        Dim subset_element As String
        Dim parentSubset As ACSMCOMPONENTS25Lib.IAcSmSubset

        parentSubset = m_SheetSet
        Dim subset_parent As String = ""
        Dim subset_current As String = ""

        LockDatabase()
        Dim new_subset_location As String = ""
        Dim round As Integer = 0
        Try
            For Each subset_element In subsetList
                round = round + 1
                ' Only the last level receives the caller's location; earlier levels keep an empty
                ' one.
                If round = subsetList.Length Then
                    new_subset_location = lastsubsetNewSheetLocation
                End If

                If subset_parent = "" Then
                    subset_current = subset_element
                Else
                    subset_current = subset_parent & "/" & subset_element
                End If
                ' Check If subset already exists or not
                If _mCollection.Contains(subset_current.ToUpper()) Then
                    ' An existing subset becomes the parent. A location given for it is not
                    ' applied, only reported.
                    parentSubset = _mCollection(subset_current.ToUpper())
                    If new_subset_location <> "" Then
                        sub_errMsg = "Subset " & Subset & " is already created. Column ""Subset New Sheet Location"" is ignored."
                    End If
                Else
                    ' Read before CreateSubset replaces parentSubset, so this is the parent's
                    ' folder, which serves below as the base for the child's subfolder.
                    Dim parent_newSheetLocation As String = parentSubset.GetNewSheetLocation().GetFileName()

                    parentSubset = parentSubset.CreateSubset(subset_element, "")
                    ' Recording the new subset lets later calls with the same prefix reuse it
                    ' instead of creating a duplicate.
                    _mCollection.Add(Item:=parentSubset, Key:=subset_current.ToUpper())

                    If new_subset_location <> "" Then  ' Priority for setting Subset New Sheet Location
                        ' If new_subset_location is valid path, relative path is supported
                        If new_subset_location Like ".\*" Then
                            ' A leading ".\" is resolved against the sheet set's own new sheet
                            ' location: ".\Sheets" becomes that folder combined with "Sheets".
                            new_subset_location = Path.Combine(m_SheetSet.GetNewSheetLocation().GetFileName(), new_subset_location.Substring(2))
                        End If

                        Try
                            ' Create subset location if not exists
                            If Not Directory.Exists(new_subset_location) Then
                                Directory.CreateDirectory(new_subset_location)
                            End If
                        Catch ex As Exception
                            sub_errMsg = "Can not create folder: " & new_subset_location & vbCrLf & "Error: " & ex.Message
                            ' Clearing the location lets the ElseIf below fall back to a subfolder
                            ' of the parent when NewSheetLocatesInSubSetFolder is set.
                            new_subset_location = ""
                        End Try
                    End If

                    Dim new_subset_location_subfolder As String = ""
                    If (new_subset_location <> "") Then
                        new_subset_location_subfolder = new_subset_location
                    ElseIf (NewSheetLocatesInSubSetFolder) Then
                        ' Without an explicit location, the folder is named after the element and
                        ' placed inside the parent's folder; for "A\b", that is A's folder
                        ' combined with "b".
                        new_subset_location_subfolder = Path.Combine(parent_newSheetLocation, subset_element)
                        Try
                            ' Create subset location if not exists
                            If Not Directory.Exists(new_subset_location_subfolder) Then
                                Directory.CreateDirectory(new_subset_location_subfolder)
                            End If
                        Catch ex As Exception
                            sub_errMsg = "Can not create folder: " & new_subset_location_subfolder & vbCrLf & "Error: " & ex.Message
                            new_subset_location_subfolder = ""
                        End Try
                    End If

                    ' An empty value means no folder was chosen or it could not be created, and no
                    ' new sheet location is set on the subset.
                    If (new_subset_location_subfolder <> "") Then
                        Dim smNewSheetLocation As ACSMCOMPONENTS25Lib.AcSmFileReference
                        smNewSheetLocation = New ACSMCOMPONENTS25Lib.AcSmFileReference()
                        ' The reference is initialised against the sheet set before it receives
                        ' its path and is attached to the new subset.
                        smNewSheetLocation.InitNew(m_SheetSet)
                        smNewSheetLocation.SetFileName(new_subset_location_subfolder)
                        parentSubset.SetNewSheetLocation(smNewSheetLocation)
                    End If
                End If
                subset_parent = subset_current
            Next
        Catch ex As Exception
            Dim acDocu As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim ed As Autodesk.AutoCAD.EditorInput.Editor = acDocu.Editor
            ed.WriteMessage(System.Environment.NewLine & "Can not create subset.")
            sub_errMsg = "Can not create subset: " & Subset & vbCrLf & "Error: " & ex.Message
            ' Any failure returns Nothing, and the reason goes to sub_errMsg for the caller.
            parentSubset = Nothing
        End Try

        ' Runs after both success and failure, because the Try catches every exception raised
        ' inside the loop.
        UnlockDatabase()

        Return parentSubset
    End Function
    Public Function GetSheetSet() As ACSMCOMPONENTS25Lib.IAcSmSheetSet
        GetSheetSet = m_SheetSet
    End Function
    Public Sub New()
        Debug.Print("Sheetset: Create new")
    End Sub

    ''' <summary>
    ''' When True, new subsets with no explicit location get a folder under their parent's new sheet
    ''' location.
    ''' </summary>
    Public NewSheetLocatesInSubSetFolder As Boolean

End Class
End Namespace
