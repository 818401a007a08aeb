Imports SheetSetMerge

Public Class SheetSetMergerTests
    ''' <summary>
    ''' Turns alternating name and value arguments into AcSmProp elements: for ("Number", "A-1"),
    ''' index 0 opens the tag with the name and index 1 closes it after the value.
    ''' </summary>
    Private Shared Function Props(ParamArray values As String()) As String
        Return String.Concat(values.Select(Function(v, i) If(i Mod 2 = 0, $"<AcSmProp propname=""{v}"">", v & "</AcSmProp>")))
    End Function
    Private Shared Function Sheet(id As String, number As String, title As String, Optional inner As String = "") As String
        Return $"<AcSmSheet ID=""{id}"">{Props("Number", number, "Title", title)}{inner}</AcSmSheet>"
    End Function
    Private Shared Function CustomProperty(name As String, value As String) As String
        ' The ID joins name and value, so the two Client values in target and source get different
        ' IDs.
        Return $"<AcSmCustomPropertyValue ID=""{name}-{value}"" propname=""{name}"">{Props("Value", value)}</AcSmCustomPropertyValue>"
    End Function
    Private Shared Function WriteDst(folder As String, name As String, sheetSet As String) As String
        Dim file = Path.Combine(folder, name & ".dst")
        ' Only the database and sheet set wrappers are added around the given content, which is
        ' enough for the merger to accept the file.
        IO.File.WriteAllText(file, $"<AcSmDatabase ID=""db-{name}""><AcSmSheetSet ID=""set"">{sheetSet}</AcSmSheetSet></AcSmDatabase>")
        Return file
    End Function

    <Fact>
    Public Sub MergeMatchesSheetsSubsetsAndPropertiesAndRenamesClashingIds()
        Dim folder = NewFolder()
        Dim target = WriteDst(folder, "Target",
            $"<AcSmCustomPropertyBag ID=""bag"">{CustomProperty("Client", "ACME")}</AcSmCustomPropertyBag>" &
            $"<AcSmSubset ID=""plans"">{Props("Name", "Plans")}{Sheet("s1", "A-1", "Ground")}</AcSmSubset>" &
            $"<AcSmResources ID=""res""><AcSmFileReference ID=""views"">{Props("FileName", "Views", "Relative", "1")}</AcSmFileReference></AcSmResources>")
        ' The source is built to hit each merge case: a subset name differing only in case, a
        ' sheet equal in number and title to a target sheet, one with the same number but another
        ' title, one whose ID s1 clashes with a target sheet and is pointed at by its own
        ' reference, and one with an empty reference.
        Dim source = WriteDst(folder, "Source",
            $"<AcSmCustomPropertyBag ID=""bag2"">{CustomProperty("Client", "Other")}{CustomProperty("Phase", "Design")}</AcSmCustomPropertyBag>" &
            $"<AcSmSubset ID=""plans2"">{Props("Name", "PLANS")}{Sheet("t1", "A-1", "Ground")}{Sheet("t2", "A-1", "Upper")}" &
            Sheet("s1", "A-2", "First", $"<AcDbObjectReference ID=""r1"">{Props("ReferencedObject", "s1")}</AcDbObjectReference>") &
            Sheet("t3", "A-3", "Roof", $"<AcDbObjectReference ID=""r2"">{Props("ReferencedObject", "")}</AcDbObjectReference>") & "</AcSmSubset>" &
            $"<AcSmResources ID=""res2""><AcSmFileReference ID=""views2"">{Props("FileName", "Views")}</AcSmFileReference></AcSmResources>")

        Dim log = ""
        ' The log is filled by the merge and shown as the failure message if it returns False.
        Assert.True(SheetSetMerger.MergeFiles(target, {source}, log), log)
        Assert.DoesNotContain("Error", log)

        Dim merged = LoadXml(target).SelectSingleNode("/AcSmDatabase/AcSmSheetSet")
        ' The target keeps its own Client value and gains only the new Phase property, so the
        ' values read "ACME" then "Design".
        Assert.Equal({"ACME", "Design"}, From v As XmlNode In merged.SelectNodes("AcSmCustomPropertyBag/AcSmCustomPropertyValue/AcSmProp") Select v.InnerText)
        ' "Plans" and "PLANS" become one subset, matched without regard to case.
        Assert.Equal(1, merged.SelectNodes("AcSmSubset").Count)
        Dim sheets = merged.SelectNodes("AcSmSubset/AcSmSheet").Cast(Of XmlNode)().ToList()
        ' t1 is dropped as a duplicate of s1, while t2, same number but another title, is kept
        ' after the target's own sheet.
        Assert.Equal({"s1", "t2"}, sheets.Take(2).Select(Function(s) s.Attributes("ID").Value))
        Dim renamed = sheets(2).Attributes("ID").Value
        ' The clashing ID s1 is replaced by a new one starting with "g", and the reference inside
        ' that sheet that named s1 is rewritten to match.
        Assert.StartsWith("g", renamed)
        Assert.Equal(renamed, sheets(2).SelectSingleNode("AcDbObjectReference/AcSmProp").InnerText)
        ' An empty reference is left empty rather than renamed.
        Assert.Equal("", sheets(3).SelectSingleNode("AcDbObjectReference/AcSmProp").InnerText)
        ' The two file references are both kept, although their FileName values are equal.
        Assert.Equal(2, merged.SelectNodes("AcSmResources/AcSmFileReference").Count)
        ' The target is rewritten in place beside a .bak copy, and the file listing shows nothing
        ' else is left in the folder.
        Assert.True(IO.File.Exists(target & ".bak"))
        Assert.Equal({"Source.dst", "Target.dst", "Target.dst.bak"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub MergeFailsWithTheReasonForAFileThatIsNoSheetSet()
        Dim folder = NewFolder()
        Dim target = WriteDst(folder, "Target", "")
        Dim source = Path.Combine(folder, "Broken.dst")
        IO.File.WriteAllText(source, "<NotASheetSet />")
        Dim log = ""
        ' A source whose root is not a sheet set database fails the whole merge, and the log gives
        ' the reason.
        Assert.False(SheetSetMerger.MergeFiles(target, {source}, log))
        Assert.Contains("Not a sheet set", log)
    End Sub
End Class
