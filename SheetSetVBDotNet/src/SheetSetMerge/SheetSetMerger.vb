' Merges sheet set data from several DST files into one destination DST by working on XML copies.
' MergeFiles has DSTvsXML convert each file and then loads the XML beside it. It folds every
' source document into the destination document in memory, writes that XML back, backs up the DST
' and converts the XML back into it. The merge walks both AcSmSheetSet trees together: children
' that IsSameNode treats as the same item are paired, container kinds are merged recursively, and
' unmatched source subtrees are imported. ID collisions are resolved with new GUID IDs, and
' AcDbObjectReference values in the source follow every ID change.
Option Explicit On

Imports System.IO
Imports System.Xml
Imports SheetSetVBDotNet

Namespace SheetSetMerge
Friend Class SheetSetMerger

    ''' <summary>
    ''' Element names that are matched but not recursed into; an entry written as Parent\Child
    ''' matches that child only under a parent with that name.
    ''' </summary>
    Private Shared mvarChildIDList As List(Of String)
    ''' <summary>
    ''' ID values found in the master sheet set plus each GUID ID issued during insertion; nodes
    ''' without an ID contribute an empty string, which RenameDuplicateIds ignores.
    ''' </summary>
    Private Shared mvarIDList As List(Of String)
    Private Shared mvarRefPathList As List(Of String)
    Private Shared mvarAttribList As List(Of String)
    ''' <summary>
    ''' Container element names that are matched and then merged recursively, child by child.
    ''' </summary>
    Private Shared mvarGuidNode As List(Of String)
    Private Shared mobjReplaceList As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' AcDbObjectReference nodes of the source document being merged; RetargetReference rewrites
    ''' their referencedobject values.
    ''' </summary>
    Private Shared mobjAcDbObjectReferenceList As List(Of XmlNode)

    ''' <summary>
    ''' Returns False when a conversion fails, when the merged XML cannot be saved or when
    ''' converting back fails; an exception while merging one source is only logged and the loop
    ''' goes on. LogResult gathers one block per source, and failure messages are put in front of
    ''' it.
    ''' </summary>
    Public Shared Function MergeFiles(ByVal DstFile As String, _
                                      ByVal xmlAddTo As String(), _
                                      Optional ByRef LogResult As String = "") As Boolean

        Dim xmlAddToTemp As String = ""
        Dim xmlAddToTemp_orig As String
        Dim xmlFromFile As String
        Dim Result As String = ""

        'Convert dstAddTo to xml bk file
        xmlFromFile = DstFile.Substring(0, DstFile.Length - 3) & "xml"
        ' Remembered so that an XML file produced only by this run is deleted at the end, while
        ' one that already existed is left in place.
        Dim xmlAddtoExists As Boolean = FileIO.FileSystem.FileExists(xmlFromFile)

        If DSTvsXML.ConvertDST(DstFile,
                               LogResult,
                               False) = False Then
            Return False
        Else
            'Do merge
            Dim xmlFrom As XmlDocument = New XmlDocument()
            ' Every source is merged into this single in-memory document, which is written back
            ' once after the loop.
            xmlFrom.Load(xmlFromFile)
            Dim xmlTempExists As Boolean
            For Each xmlAddToTemp In xmlAddTo

                ' Same derivation for each source, e.g. Other.dst becomes Other.xml.
                xmlAddToTemp_orig = xmlAddToTemp.Substring(0, xmlAddToTemp.Length - 3) & "xml"
                xmlTempExists = FileIO.FileSystem.FileExists(xmlAddToTemp_orig)

                If DSTvsXML.ConvertDST(xmlAddToTemp, LogResult, False) = False Then
                    Return False
                Else
                    'Do merge
                    Try
                        ' MergeXMLtoXML never writes to its log argument, so Result stays OK
                        ' unless it throws.
                        Result = "OK"
                        MergeXMLtoXML(xmlFrom,
                                      xmlAddToTemp_orig,
                                      Result)
                    Catch ex As Exception
                        Result = "Error: " & ex.Message
                        LogResult = LogResult & vbCrLf & Result
                    End Try
                End If

                Try
                    ' Removes the source XML only if this run's conversion created it; a failed
                    ' delete is ignored.
                    If xmlTempExists = False Then
                        FileIO.FileSystem.DeleteFile(xmlAddToTemp_orig)
                    End If
                Catch ex As Exception

                End Try

                LogResult = LogResult &
                            "Merge " & ControlChars.Quote & FileIO.FileSystem.GetName(xmlAddToTemp) & ControlChars.Quote & ":" & vbNewLine &
                            "----------" & vbNewLine &
                            Result & vbNewLine & vbNewLine
            Next

            'Save xml file
            Try
                ' Written as compact XML with no declaration and no indentation.
                Dim settings As New XmlWriterSettings()
                settings.Indent = False
                settings.OmitXmlDeclaration = True
                settings.NewLineOnAttributes = False
                Using writer As XmlWriter = XmlWriter.Create(xmlFromFile, settings)
                    xmlFrom.Save(writer)
                End Using

            Catch ex As Exception
                LogResult = "Fails to save xml at: " & FileIO.FileSystem.GetName(xmlFromFile) & vbNewLine &
                            "-------------------" & vbNewLine &
                            LogResult
                Return False
            End Try

            ' The backup keeps the full DST name, e.g. Project.dst becomes Project.dst.bak, and
            ' replaces an earlier backup; a failed copy is logged but does not stop the merge.
            Dim dstBakFile As String = DstFile & ".bak"
            Try
                FileIO.FileSystem.CopyFile(DstFile, dstBakFile, overwrite:=True)
                Result = "Destination DST file backup: " & FileIO.FileSystem.GetName(dstBakFile)
            Catch ex As Exception
                Result = "Failed to create destination DST file backup: " & FileIO.FileSystem.GetName(dstBakFile)
            End Try

            LogResult = LogResult &
                        "-----------------" & vbNewLine &
                        Result & vbNewLine &
                        vbNewLine

            'Convert merged xml to dst
            Try
                ' XMLtoDST reports failure by returning a non-empty message; an empty string means
                ' the DST was rewritten.
                Dim temp As String = DSTvsXML.XMLtoDST(xmlFromFile, DstFile)
                If temp <> "" Then
                    LogResult = "Fails to convert merged xml to dst: " & temp & vbNewLine &
                                "-------------------" & vbNewLine &
                                LogResult
                    Return False
                End If
            Catch ex As Exception
                LogResult = "Fails to convert merged xml to dst." & vbNewLine &
                            "-------------------" & vbNewLine &
                            LogResult
                Return False
            End Try

            Try
                ' The same cleanup rule as for the sources: only an XML file this run created is
                ' removed.
                If xmlAddtoExists = False Then FileIO.FileSystem.DeleteFile(xmlFromFile)
            Catch ex As Exception

            End Try

            Return True

        End If


    End Function

#Region "Merge"

    ''' <summary>
    ''' Returns the text of the first AcSmProp child whose markup starts with propname="PropName" as
    ''' its first attribute, so attribute order and double quotes matter. Returns an empty string
    ''' when no property matches.
    ''' </summary>
    Private Shared Function GetPropertyValue(ByVal node As XmlNode,
                                             Optional ByVal PropName As String = "Name") As String
        Dim PropList As XmlNodeList = node.SelectNodes("AcSmProp")

        If PropList Is Nothing Then
            Return Nothing
        Else
            For Each pNode As XmlNode In PropList

                If pNode.OuterXml Like String.Format("<AcSmProp propname=""{0}""*", PropName) Then
                    Return pNode.InnerText
                End If

            Next
            Return ""
        End If

    End Function
    Public Shared Function GetPropertyName(ByVal node As XmlNode) As String
        Return AttributeValue(node, "propname")
    End Function

    ''' <summary>
    ''' Returns the attribute's value from before any change, or an empty string when the node has
    ''' no attributes or lacks this one, because the failed lookup lands in the Catch. A value is
    ''' written only when NewValue is non-empty, since VB compares Nothing and an empty string as
    ''' equal, so this cannot set an attribute to empty.
    ''' </summary>
    Public Shared Function AttributeValue(ByVal node As XmlNode,
                                          ByVal PropName As String,
                                          Optional ByVal NewValue As String = Nothing) As String
        Dim CurrentValue As String

        If node.Attributes Is Nothing Then
            Return ""
        Else
            Try
                Dim PropOriginal As XmlAttribute = node.Attributes(PropName)
                CurrentValue = PropOriginal.Value

                If NewValue <> Nothing Then
                    PropOriginal.Value = NewValue
                End If
            Catch
                Return ""
            End Try
            Return CurrentValue
        End If

    End Function
    ''' <summary>
    ''' Given only the node, it reads the ID; given a third argument, it also replaces the ID and
    ''' still returns the previous value.
    ''' </summary>
    Public Shared Function GetOrSetId(ByVal node As XmlNode,
                                      Optional ByVal PropName As String = "ID",
                                      Optional ByVal NewValue As String = Nothing) As String
        Return AttributeValue(node, PropName, NewValue)
    End Function

    ''' <summary>
    ''' Sheets match only when both Number and Title are equal, compared without lowering case; two
    ''' sheets lacking both properties compare equal because each value is empty.
    ''' </summary>
    Private Shared Function IsSameNode_Sheet(ByVal node1 As XmlNode,
                                             ByVal node2 As XmlNode) As Boolean
        Dim value1 As String = GetPropertyValue(node1, "Number")
        Dim value2 As String

        value2 = GetPropertyValue(node2, "Number")
        If value1 <> value2 Then Return False

        value1 = GetPropertyValue(node1, "Title")
        value2 = GetPropertyValue(node2, "Title")

        If value1 <> value2 Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Loads one source XML, rebuilds the shared lookup lists and merges its sheet set into the
    ''' master document's. Because the lists are reset on each call, the reference list reflects
    ''' only this source, and the ID list reflects the master including whatever earlier sources
    ''' added. Always returns True; failures surface as exceptions.
    ''' </summary>
    Private Shared Function MergeXMLtoXML(ByVal xmlMasterDocument As XmlDocument,
                                          ByVal xmlAddToTemp As String,
                                          Optional ByRef LogResult As String = "") As Boolean
        Dim xmlDocument As New XmlDocument()

        xmlDocument.Load(xmlAddToTemp)

        mvarAttribList = New List(Of String)(New String() {
                                             "AcSmSheet",
                                             "AcSmSheetView"
                                             })

        mvarGuidNode = New List(Of String)(New String() {
                                           "AcSmViewCategories",
                                           "AcSmCustomPropertyBag",
                                           "AcSmCalloutBlocks",
                                           "AcSmResources",
                                           "AcSmSubset",
                                           "AcSmSheet",
                                           "AcSmSheetViews"
                                           })

        mvarChildIDList = New List(Of String)(New String() {
                                              "AcSmViewCategory",
                                              "AcSmSheetView",
                                              "AcSmCustomPropertyValue",
                                              "AcSmCalloutBlocks\AcSmAcDbBlockRecordReference",
                                              "AcSmResources\AcSmFileReference"
                                              })

        mvarRefPathList = New List(Of String)(New String() {
                                              "AcSmObjectReference",
                                              "AcSmFileReference",
                                              "AcSmAcDbLayoutReference",
                                              "AcSmAcDbBlockRecordReference"
                                              })


        'Find Sheetset tag node
        Dim xmlSheetSetMaster As XmlNode
        Dim xmlSheetSet As XmlNode

        ' The leading // searches the whole document, so the first AcSmSheetSet under any
        ' AcSmDatabase is taken.
        xmlSheetSetMaster = xmlMasterDocument.DocumentElement.SelectSingleNode("//AcSmDatabase/AcSmSheetSet")
        xmlSheetSet = xmlDocument.DocumentElement.SelectSingleNode("//AcSmDatabase/AcSmSheetSet")

        'Create empty list
        mobjAcDbObjectReferenceList = New List(Of XmlNode)()
        'Fill AcDbObjectReference nodes
        CollectObjectReferences(xmlSheetSet)

        'Create ID list
        mvarIDList = New List(Of String)()

        'Go through all node to populate existing ID list
        CollectIds(xmlSheetSetMaster)

        ' Order matters: source references must be collected and master IDs listed first, since
        ' matching retargets references and insertion checks IDs against that list.
        MergeNodes(xmlSheetSetMaster,
                   xmlSheetSet)

        Return True

    End Function

    ''' <summary>
    ''' Depth-first walk that collects each AcDbObjectReference node; it does not descend into a
    ''' collected node, so a reference nested inside another is not listed.
    ''' </summary>
    Public Shared Sub CollectObjectReferences(ByVal xmlMasterNode As XmlNode)
        Try
            For Each xmlNode As XmlNode In xmlMasterNode.ChildNodes
                If xmlNode.Name = "AcDbObjectReference" Then
                    mobjAcDbObjectReferenceList.Add(xmlNode)
                Else
                    CollectObjectReferences(xmlNode)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' In each collected reference only the first AcSmProp whose propname is referencedobject, in
    ''' any case, is examined; its text becomes newPath when it equals oldPath exactly. With
    ''' references to g1 and g2, a call with newPath g9 and oldPath g1 changes only the first to g9.
    ''' </summary>
    Public Shared Sub RetargetReference(ByVal newPath As String,
                                        ByVal oldPath As String)

        Try
            For Each xmlNode As XmlNode In mobjAcDbObjectReferenceList
                Dim xmlNodeList As XmlNodeList = xmlNode.SelectNodes("AcSmProp")

                For Each xmlAcSmProp As XmlNode In xmlNodeList
                    If AttributeValue(xmlAcSmProp, "propname").ToLower = "referencedobject" Then
                        If xmlAcSmProp.InnerText <> oldPath Then
                            Exit For
                        End If
                        xmlAcSmProp.InnerText = newPath
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Container and child-ID names match on their own, while Parent\Child entries also check the
    ''' parent, so an AcSmFileReference counts only under AcSmResources. Other children, such as
    ''' AcSmProp, are never compared or copied for a matched node, so the master's versions stay.
    ''' </summary>
    Public Shared Function GetMatchingChildren(ByVal xmlMasterNode As XmlNode) As List(Of XmlNode)
        Try
            Dim children As New List(Of XmlNode)

            For Each childNode As XmlNode In xmlMasterNode.ChildNodes
                If mvarGuidNode.Contains(childNode.Name) Then
                    children.Add(childNode)
                ElseIf mvarChildIDList.Contains(childNode.Name) Then
                    children.Add(childNode)

                ElseIf mvarChildIDList.Contains(childNode.ParentNode.Name & "\" & childNode.Name) Then
                    children.Add(childNode)
                End If
            Next

            Return children
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Adds the ID of every node in the subtree, the start node included; nodes without an ID
    ''' attribute, text nodes among them, add an empty string, and duplicates are kept.
    ''' </summary>
    Public Shared Sub CollectIds(ByVal xmlMasterNode As XmlNode)
        Try
            Dim sID As String = GetOrSetId(xmlMasterNode)
            mvarIDList.Add(sID)

            For Each xmlNode As XmlNode In xmlMasterNode.ChildNodes
                CollectIds(xmlNode)
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Each matchable source child is paired with the first master child that IsSameNode accepts,
    ''' and that master child then leaves the candidate list, so it pairs at most once. The
    ''' candidate list is built before any insertion, so nodes imported here are never candidates
    ''' for later source siblings.
    ''' </summary>
    Private Shared Sub MergeNodes(ByVal xmlMasterNode As XmlNode,
                                  ByVal xmlAddToNode As XmlNode)
        Dim Children_MasterNode As List(Of XmlNode) = GetMatchingChildren(xmlMasterNode)
        Dim Children_AddToNode As List(Of XmlNode) = GetMatchingChildren(xmlAddToNode)

        For Each addToNode As XmlNode In Children_AddToNode
            Dim MasterNode_Match As XmlNode = Nothing
            For Each masterNode As XmlNode In Children_MasterNode
                If IsSameNode(masterNode,
                              addToNode) = True Then

                    MasterNode_Match = masterNode

                    Dim oldID As String = GetOrSetId(masterNode)
                    Dim newID As String = GetOrSetId(addToNode)

                    ' Arguments go master ID first, then source ID: source references naming the
                    ' source node's ID are rewritten to the master's ID, the node that survives.
                    ' E.g. master gA and source gB turn references to gB into gA.
                    If oldID <> newID Then
                        RetargetReference(oldID, newID)
                    End If

                    ' Only container kinds are merged further; a matched leaf such as
                    ' AcSmSheetView keeps the master's version unchanged.
                    If mvarGuidNode.Contains(masterNode.Name) Then
                        MergeNodes(masterNode,
                                   addToNode)
                    End If
                    Exit For
                End If
            Next

            ' An unpaired source child is imported with its whole subtree under the master parent.
            If MasterNode_Match Is Nothing Then
                'Add node - addToNode
                InsertNode(xmlMasterNode,
                           addToNode)

            Else
                'Remove node
                Children_MasterNode.Remove(MasterNode_Match)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the whole source subtree before import. Each ID already in the master list gets g
    ''' followed by a new GUID, references to the old ID follow it, and the new ID joins the list so
    ''' later checks see it. IDs without a collision stay as they are and are not added.
    ''' </summary>
    Public Shared Sub RenameDuplicateIds(ByVal xmlNode As XmlNode)
        Dim sID As String
        Dim sNewID As String

        Try
            sID = GetOrSetId(xmlNode)
            If sID <> "" AndAlso mvarIDList.Contains(sID) Then
                'Change child ID
                sNewID = "g" & Guid.NewGuid.ToString

                GetOrSetId(xmlNode, "ID", sNewID)

                RetargetReference(sNewID, sID)

                mvarIDList.Add(sNewID)
            End If

            For Each xmlChild As XmlNode In xmlNode.ChildNodes
                RenameDuplicateIds(xmlChild)
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Sub InsertNode(ByVal xmlMasterNode As XmlNode,
                                 ByVal xmlAddToNode As XmlNode)

        Try
            ' IDs are renamed in the source tree before the deep import, so the imported copy
            ' already carries the new IDs and retargeted references.
            RenameDuplicateIds(xmlAddToNode)
            Dim objNode As XmlNode = xmlMasterNode.OwnerDocument.ImportNode(xmlAddToNode, True)

            ' A property bag goes after AcSmCalloutBlocks, else after AcSmFileReference, else
            ' after the first child; with no children it is appended. Every other node is appended
            ' after the existing children.
            If objNode.Name = "AcSmCustomPropertyBag" Then
                Dim objNextNode As XmlNode

                objNextNode = xmlMasterNode.SelectSingleNode("AcSmCalloutBlocks")

                If objNextNode Is Nothing Then objNextNode = xmlMasterNode.SelectSingleNode("AcSmFileReference")
                If objNextNode Is Nothing Then
                    Try
                        objNextNode = xmlMasterNode.ChildNodes(0)
                    Catch

                    End Try
                End If

                If objNextNode Is Nothing Then
                    xmlMasterNode.AppendChild(objNode)
                Else
                    xmlMasterNode.InsertAfter(objNode, objNextNode)
                End If
            Else
                xmlMasterNode.AppendChild(objNode)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' The comparison is chosen by the master node's name. Subsets and view categories compare
    ''' their Name property and sheet views their Number, ignoring case. Any other name matches
    ''' whenever both element names are equal, which pairs single containers such as AcSmResources.
    ''' </summary>
    Private Shared Function IsSameNode(ByVal node1 As XmlNode,
                                       ByVal node2 As XmlNode) As Boolean
        Select Case node1.Name
            Case "AcSmSheet"
                Return IsSameNode_Sheet(node1,
                                        node2)
            Case "AcSmSubset"
                Return GetPropertyValue(node1).ToLower = GetPropertyValue(node2).ToLower
            Case "AcSmSheetView"
                Return GetPropertyValue(node1, "Number").ToLower = GetPropertyValue(node2, "Number").ToLower
            Case "AcSmViewCategory"
                Return GetPropertyValue(node1).ToLower = GetPropertyValue(node2).ToLower
            Case "AcSmCustomPropertyValue"
                ' Custom property values match on their propname attribute, compared as written.
                Return node2.Attributes("propname").Value = node1.Attributes("propname").Value
            Case "AcSmFileReference", "AcSmAcDbBlockRecordReference"
                ' Properties are compared by position. Extra properties on node2 are not checked, and
                ' a property that node2 lacks makes the nodes differ.
                Dim CheckCount As Integer = -1
                Dim Propitem1 As XmlNodeList = node1.SelectNodes("AcSmProp")
                Dim Propitem2 As XmlNodeList = node2.SelectNodes("AcSmProp")
                Dim node2Temp As XmlNode
                ' E.g. master properties [a, b] match source [a, b, c], but against source [a]
                ' they differ because the second lookup yields Nothing.
                For Each node1Temp As XmlNode In Propitem1
                    CheckCount += 1
                    node2Temp = Propitem2(CheckCount)
                    If node2Temp Is Nothing OrElse node1Temp.InnerText <> node2Temp.InnerText Then
                        Return False
                    End If
                Next
                Return True

            Case Else
                Return node1.Name = node2.Name
        End Select
    End Function

#End Region
End Class
End Namespace
