Imports System.IO
Imports System.Xml

Namespace SheetSetVBDotNet
''' <summary>
''' Moves a sheet set between its .dst file and the sheet set XML (AcSmDatabase/AcSmSheetSet) that
''' SheetSetMerger edits. The .dst is taken as the Sheet Set Manager saved it: here the stand-in's
''' unencoded XML (see stubs/README.md).
''' </summary>
Public Class DSTvsXML
    ''' <summary>The XML path beside the .dst: "Plans.dst" gives "Plans.xml".</summary>
    Private Shared Function XmlPath(dstFile As String) As String
        Return dstFile.Substring(0, dstFile.Length - 3) & "xml"
    End Function

    Private Shared Function LoadSheetSet(file As String) As XmlDocument
        Dim xml As New XmlDocument
        xml.Load(file)
        If xml.SelectSingleNode("/AcSmDatabase/AcSmSheetSet") Is Nothing Then Throw New InvalidDataException("Not a sheet set: " & file)
        Return xml
    End Function

    ''' <summary>
    ''' Writes the sheet set of dstFile to its XML path. On failure returns False with the reason
    ''' added to log. closeSheetSet first closes the sheet set where the manager has it open.
    ''' </summary>
    Public Shared Function ConvertDST(dstFile As String, ByRef log As String, closeSheetSet As Boolean) As Boolean
        Try
            If closeSheetSet Then UnlockDstFile(dstFile)
            LoadSheetSet(dstFile).Save(XmlPath(dstFile))
            Return True
        Catch ex As Exception
            log &= "Fails to convert " & Path.GetFileName(dstFile) & " to xml: " & ex.Message & vbNewLine
            Return False
        End Try
    End Function

    ''' <summary>Writes the sheet set XML to dstFile, closing it in the manager first. Returns "" or the error.</summary>
    Public Shared Function XMLtoDST(xmlFile As String, dstFile As String) As String
        Try
            Dim xml = LoadSheetSet(xmlFile)
            UnlockDstFile(dstFile)
            xml.Save(dstFile)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Closes the sheet set where the Sheet Set Manager has it open, so its file can change.</summary>
    Public Shared Sub UnlockDstFile(dstFile As String)
        Dim manager As New ACSMCOMPONENTS25Lib.AcSmSheetSetMgr
        Dim db = manager.FindOpenDatabase(dstFile)
        If db IsNot Nothing Then manager.Close(db)
    End Sub
End Class
End Namespace
