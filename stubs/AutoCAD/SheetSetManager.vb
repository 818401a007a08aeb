' Stand-in for AutoCAD's Sheet Set Manager (ACSMCOMPONENTS25Lib): the members that the sheet set
' creator and the console stand-in call. A sheet set database is the sheet set XML document
' (AcSmDatabase/AcSmSheetSet, objects with an ID attribute, values as <AcSmProp propname="...">
' children). AutoCAD encodes that XML in the .dst file; this stand-in writes it unencoded.
Imports System.Runtime.InteropServices

Namespace ACSMCOMPONENTS25Lib
    Public Enum PropertyFlags
        EMPTY = 0
        CUSTOM_SHEETSET_PROP = 1
        CUSTOM_SHEET_PROP = 2
        IS_CHILD = 4
    End Enum

    ''' <summary>An object kept as one element of the sheet set XML.</summary>
    Public MustInherit Class AcSmPersist
        Friend Element As XmlElement

        Friend Shared Function NewElement(doc As XmlDocument, name As String) As XmlElement
            Dim e = doc.CreateElement(name)
            e.SetAttribute("ID", "g" & Guid.NewGuid().ToString())
            Return e
        End Function
        Friend Shared Function Wrap(Of T As {AcSmPersist, New})(e As XmlElement) As T
            If e Is Nothing Then Return Nothing
            Return New T With {.Element = e}
        End Function

        ''' <summary>Makes the object in the sheet set of owner; a Set... call of the owner attaches it.</summary>
        Public Sub InitNew(owner As Object)
            Element = NewElement(CType(owner, AcSmPersist).Element.OwnerDocument, Me.GetType().Name)
        End Sub

        ''' <summary>The child element with that propname: a value (AcSmProp) or an object.</summary>
        Private Function Find(propname As String, isValue As Boolean) As XmlElement
            Return Element.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) (e.Name = "AcSmProp") = isValue AndAlso e.GetAttribute("propname") = propname)
        End Function
        Friend Function GetProp(name As String) As String
            Dim p = Find(name, True)
            Return If(p Is Nothing, "", p.InnerText)
        End Function
        Friend Sub SetProp(name As String, value As String)
            Dim p = Find(name, True)
            If p Is Nothing Then
                p = Element.OwnerDocument.CreateElement("AcSmProp")
                p.SetAttribute("propname", name)
                Element.AppendChild(p)
            End If
            p.InnerText = value
        End Sub
        Friend Function Child(propname As String) As XmlElement
            Return Find(propname, False)
        End Function
        ''' <summary>Attaches obj as the child named propname, in place of the one there.</summary>
        Friend Sub SetChild(propname As String, obj As AcSmPersist)
            Dim old = Child(propname)
            If old IsNot Nothing Then Element.RemoveChild(old)
            obj.Element.SetAttribute("propname", propname)
            Element.AppendChild(obj.Element)
        End Sub
        Friend Function GetOrAddChild(Of T As {AcSmPersist, New})(propname As String) As T
            If Child(propname) Is Nothing Then
                Dim e = NewElement(Element.OwnerDocument, GetType(T).Name)
                e.SetAttribute("propname", propname)
                Element.AppendChild(e)
            End If
            Return Wrap(Of T)(Child(propname))
        End Function
    End Class

    Public Class AcSmFileReference
        Inherits AcSmPersist
        Public Function GetFileName() As String
            Return GetProp("FileName")
        End Function
        Public Sub SetFileName(fileName As String)
            SetProp("FileName", fileName)
        End Sub
    End Class

    ''' <summary>A named object (a layout or a block) in a drawing file.</summary>
    Public MustInherit Class AcSmAcDbObjectReference
        Inherits AcSmFileReference
        Public Function GetName() As String
            Return GetProp("Name")
        End Function
        Public Sub SetName(name As String)
            SetProp("Name", name)
        End Sub
    End Class
    Public Class AcSmAcDbLayoutReference
        Inherits AcSmAcDbObjectReference
    End Class
    Public Class AcSmAcDbBlockRecordReference
        Inherits AcSmAcDbObjectReference
    End Class

    Public Class AcSmObjectList
        Inherits AcSmPersist
        Public Sub Add(item As AcSmPersist)
            Element.AppendChild(item.Element)
        End Sub
    End Class
    Public Class AcSmCalloutBlocks
        Inherits AcSmObjectList
    End Class
    Public Class AcSmResources
        Inherits AcSmObjectList
    End Class

    Public Class AcSmCustomPropertyValue
        Inherits AcSmPersist
        Public Function GetValue() As Object
            Return GetProp("Value")
        End Function
        Public Sub SetValue(value As Object)
            SetProp("Value", CStr(value))
        End Sub
        Public Function GetFlags() As PropertyFlags
            Return CType(CInt("0" & GetProp("Flags")), PropertyFlags)
        End Function
        Public Sub SetFlags(flags As PropertyFlags)
            SetProp("Flags", CInt(flags).ToString())
        End Sub
    End Class

    Public Class AcSmCustomPropertyBag
        Inherits AcSmPersist
        Public Function GetProperty(name As String) As AcSmCustomPropertyValue
            Return Wrap(Of AcSmCustomPropertyValue)(Child(name))
        End Function
        Public Sub SetProperty(name As String, value As AcSmCustomPropertyValue)
            SetChild(name, value)
        End Sub
        Public Function GetPropertyNames() As List(Of String)
            Return (From e As XmlElement In Element.SelectNodes("AcSmCustomPropertyValue") Select e.GetAttribute("propname")).ToList()
        End Function
    End Class

    Public Interface IAcSmComponent
        Function GetName() As String
        Sub SetName(name As String)
        Sub SetDesc(desc As String)
        Function GetCustomPropertyBag() As AcSmCustomPropertyBag
    End Interface

    Public Interface IAcSmSheet
        Inherits IAcSmComponent
        Function GetNumber() As String
        Sub SetNumber(number As String)
        Function GetTitle() As String
        Sub SetTitle(title As String)
        Sub SetRevisionNumber(number As String)
        Sub SetRevisionDate(revisionDate As String)
        Sub SetIssuePurpose(purpose As String)
        Sub SetCategory(category As String)
    End Interface

    Public Interface IAcSmSubset
        Inherits IAcSmComponent
        Function CreateSubset(name As String, desc As String) As IAcSmSubset
        Function GetNewSheetLocation() As AcSmFileReference
        Sub SetNewSheetLocation(location As AcSmFileReference)
        Function GetDefDwtLayout() As AcSmAcDbLayoutReference
        Sub SetDefDwtLayout(layout As AcSmAcDbLayoutReference)
        ''' <summary>A new sheet for a layout; InsertComponent puts it in the subset.</summary>
        Function ImportSheet(layout As AcSmAcDbLayoutReference) As IAcSmSheet
        Sub InsertComponent(newComponent As IAcSmComponent, beforeComponent As IAcSmComponent)
        ''' <summary>The sheets here and in every subset below, in order.</summary>
        Function GetSheets() As List(Of IAcSmSheet)
    End Interface

    Public Interface IAcSmSheetSet
        Inherits IAcSmSubset
        Sub SetProjectName(name As String)
        Sub SetProjectNumber(number As String)
        Sub SetProjectPhase(phase As String)
        Sub SetProjectMilestone(milestone As String)
        Sub SetAltPageSetups(file As AcSmFileReference)
        Sub SetDefaultOutputdir(folder As String)
        Sub SetDefLabelBlk(block As AcSmAcDbBlockRecordReference)
        Function GetCalloutBlocks() As AcSmCalloutBlocks
        Function GetResources() As AcSmResources
    End Interface

    ''' <summary>The sheet set, a subset or a sheet, by its element's name.</summary>
    Public Class AcSmComponent
        Inherits AcSmPersist
        Implements IAcSmSheetSet, IAcSmSheet
        Friend Sub New(e As XmlElement)
            Element = e
        End Sub

        Public Function GetName() As String Implements IAcSmComponent.GetName
            Return GetProp("Name")
        End Function
        Public Sub SetName(name As String) Implements IAcSmComponent.SetName
            SetProp("Name", name)
        End Sub
        Public Sub SetDesc(desc As String) Implements IAcSmComponent.SetDesc
            SetProp("Desc", desc)
        End Sub
        Public Function GetCustomPropertyBag() As AcSmCustomPropertyBag Implements IAcSmComponent.GetCustomPropertyBag
            Return GetOrAddChild(Of AcSmCustomPropertyBag)("CustomPropertyBag")
        End Function

        Public Function GetNumber() As String Implements IAcSmSheet.GetNumber
            Return GetProp("Number")
        End Function
        Public Sub SetNumber(number As String) Implements IAcSmSheet.SetNumber
            SetProp("Number", number)
        End Sub
        Public Function GetTitle() As String Implements IAcSmSheet.GetTitle
            Return GetProp("Title")
        End Function
        Public Sub SetTitle(title As String) Implements IAcSmSheet.SetTitle
            SetProp("Title", title)
        End Sub
        Public Sub SetRevisionNumber(number As String) Implements IAcSmSheet.SetRevisionNumber
            SetProp("RevisionNumber", number)
        End Sub
        Public Sub SetRevisionDate(revisionDate As String) Implements IAcSmSheet.SetRevisionDate
            SetProp("RevisionDate", revisionDate)
        End Sub
        Public Sub SetIssuePurpose(purpose As String) Implements IAcSmSheet.SetIssuePurpose
            SetProp("IssuePurpose", purpose)
        End Sub
        Public Sub SetCategory(category As String) Implements IAcSmSheet.SetCategory
            SetProp("Category", category)
        End Sub

        Public Function CreateSubset(name As String, desc As String) As IAcSmSubset Implements IAcSmSubset.CreateSubset
            Dim subset As New AcSmComponent(NewElement(Element.OwnerDocument, "AcSmSubset"))
            subset.SetName(name)
            subset.SetDesc(desc)
            Element.AppendChild(subset.Element)
            Return subset
        End Function
        Public Function GetNewSheetLocation() As AcSmFileReference Implements IAcSmSubset.GetNewSheetLocation
            Return Wrap(Of AcSmFileReference)(Child("NewSheetLocation"))
        End Function
        Public Sub SetNewSheetLocation(location As AcSmFileReference) Implements IAcSmSubset.SetNewSheetLocation
            SetChild("NewSheetLocation", location)
        End Sub
        Public Function GetDefDwtLayout() As AcSmAcDbLayoutReference Implements IAcSmSubset.GetDefDwtLayout
            Return Wrap(Of AcSmAcDbLayoutReference)(Child("DefDwtLayout"))
        End Function
        Public Sub SetDefDwtLayout(layout As AcSmAcDbLayoutReference) Implements IAcSmSubset.SetDefDwtLayout
            SetChild("DefDwtLayout", layout)
        End Sub
        Public Function ImportSheet(layout As AcSmAcDbLayoutReference) As IAcSmSheet Implements IAcSmSubset.ImportSheet
            Dim sheet As New AcSmComponent(NewElement(Element.OwnerDocument, "AcSmSheet"))
            sheet.SetChild("Layout", layout)
            Return sheet
        End Function
        Public Sub InsertComponent(newComponent As IAcSmComponent, beforeComponent As IAcSmComponent) Implements IAcSmSubset.InsertComponent
            Element.InsertBefore(CType(newComponent, AcSmComponent).Element, If(beforeComponent Is Nothing, Nothing, CType(beforeComponent, AcSmComponent).Element))
        End Sub
        Public Function GetSheets() As List(Of IAcSmSheet) Implements IAcSmSubset.GetSheets
            Return (From e As XmlElement In Element.SelectNodes(".//AcSmSheet") Select CType(New AcSmComponent(e), IAcSmSheet)).ToList()
        End Function

        Public Sub SetProjectName(name As String) Implements IAcSmSheetSet.SetProjectName
            SetProp("ProjectName", name)
        End Sub
        Public Sub SetProjectNumber(number As String) Implements IAcSmSheetSet.SetProjectNumber
            SetProp("ProjectNumber", number)
        End Sub
        Public Sub SetProjectPhase(phase As String) Implements IAcSmSheetSet.SetProjectPhase
            SetProp("ProjectPhase", phase)
        End Sub
        Public Sub SetProjectMilestone(milestone As String) Implements IAcSmSheetSet.SetProjectMilestone
            SetProp("ProjectMilestone", milestone)
        End Sub
        Public Sub SetAltPageSetups(file As AcSmFileReference) Implements IAcSmSheetSet.SetAltPageSetups
            SetChild("AltPageSetups", file)
        End Sub
        Public Sub SetDefaultOutputdir(folder As String) Implements IAcSmSheetSet.SetDefaultOutputdir
            SetProp("DefaultOutputdir", folder)
        End Sub
        Public Sub SetDefLabelBlk(block As AcSmAcDbBlockRecordReference) Implements IAcSmSheetSet.SetDefLabelBlk
            SetChild("DefLabelBlk", block)
        End Sub
        Public Function GetCalloutBlocks() As AcSmCalloutBlocks Implements IAcSmSheetSet.GetCalloutBlocks
            Return GetOrAddChild(Of AcSmCalloutBlocks)("CalloutBlocks")
        End Function
        Public Function GetResources() As AcSmResources Implements IAcSmSheetSet.GetResources
            Return GetOrAddChild(Of AcSmResources)("Resources")
        End Function
    End Class

    Public Interface IAcSmDatabase
        Function GetSheetSet() As IAcSmSheetSet
        Sub LockDb(owner As Object)
        ''' <summary>Unlocking with commit saves the .dst file.</summary>
        Sub UnlockDb(owner As Object, Optional commit As Boolean = True)
    End Interface

    Public Class AcSmDatabase
        Implements IAcSmDatabase
        Friend ReadOnly Document As New XmlDocument With {.PreserveWhitespace = True}
        Friend FileName As String
        Private locks As Integer

        Public Function GetSheetSet() As IAcSmSheetSet Implements IAcSmDatabase.GetSheetSet
            Return New AcSmComponent(CType(Document.DocumentElement.SelectSingleNode("AcSmSheetSet"), XmlElement))
        End Function
        Public Sub LockDb(owner As Object) Implements IAcSmDatabase.LockDb
            ' LockDb always succeeds in this stub: it ignores owner, and no method checks the lock
            ' count before an edit. AutoCAD's sheet set database refuses changes that are made
            ' without a lock.
            locks += 1
        End Sub
        Public Sub UnlockDb(owner As Object, Optional commit As Boolean = True) Implements IAcSmDatabase.UnlockDb
            ' In this stub, an unlock with commit False keeps the edits in Document, and the next
            ' committed unlock saves them; AutoCAD discards the changes of a lock that ends
            ' without commit.
            locks = Math.Max(0, locks - 1)
            If commit Then Document.Save(FileName)
        End Sub
    End Class

    Public Interface IAcSmSheetSetMgr
        Function CreateDatabase(filename As String, Optional templatefilename As String = "", Optional alwaysCreate As Boolean = True) As IAcSmDatabase
        Function OpenDatabase(filename As String, Optional failIfAlreadyOpen As Boolean = True) As IAcSmDatabase
        Function FindOpenDatabase(filename As String) As IAcSmDatabase
        Sub Close(db As IAcSmDatabase)
    End Interface

    ''' <summary>Every manager made in one session shares the same open sheet set databases.</summary>
    Public Class AcSmSheetSetMgr
        Implements IAcSmSheetSetMgr
        Private Shared ReadOnly openDatabases As New List(Of AcSmDatabase)

        ''' <summary>
        ''' This stub ignores templatefilename, so each new database holds only an empty
        ''' AcSmSheetSet; AutoCAD builds the new sheet set from that template .dst.
        ''' </summary>
        Public Function CreateDatabase(filename As String, Optional templatefilename As String = "", Optional alwaysCreate As Boolean = True) As IAcSmDatabase Implements IAcSmSheetSetMgr.CreateDatabase
            filename = Path.GetFullPath(filename)
            If FindOpenDatabase(filename) IsNot Nothing Then Throw New COMException("The sheet set is open: " & filename)
            If File.Exists(filename) AndAlso Not alwaysCreate Then Throw New COMException("The sheet set exists: " & filename)
            Dim db As New AcSmDatabase With {.FileName = filename}
            Dim root = AcSmPersist.NewElement(db.Document, "AcSmDatabase")
            db.Document.AppendChild(root)
            root.AppendChild(AcSmPersist.NewElement(db.Document, "AcSmSheetSet"))
            db.Document.Save(filename)
            openDatabases.Add(db)
            Return db
        End Function

        Public Function OpenDatabase(filename As String, Optional failIfAlreadyOpen As Boolean = True) As IAcSmDatabase Implements IAcSmSheetSetMgr.OpenDatabase
            Dim db = CType(FindOpenDatabase(filename), AcSmDatabase)
            If db IsNot Nothing Then
                If failIfAlreadyOpen Then Throw New COMException("The sheet set is open: " & filename)
                Return db
            End If
            db = New AcSmDatabase With {.FileName = Path.GetFullPath(filename)}
            db.Document.Load(db.FileName)
            openDatabases.Add(db)
            Return db
        End Function

        Public Function FindOpenDatabase(filename As String) As IAcSmDatabase Implements IAcSmSheetSetMgr.FindOpenDatabase
            filename = Path.GetFullPath(filename)
            Return openDatabases.FirstOrDefault(Function(d) String.Equals(d.FileName, filename, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Closing does not save.</summary>
        Public Sub Close(db As IAcSmDatabase) Implements IAcSmSheetSetMgr.Close
            openDatabases.Remove(CType(db, AcSmDatabase))
        End Sub
    End Class
End Namespace
