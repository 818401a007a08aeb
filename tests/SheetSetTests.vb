Imports Autodesk.AutoCAD.DatabaseServices
Imports Microsoft.Win32
Imports SheetSetVBDotNet

Public Class SheetSetTests
    ''' <summary>
    ''' Returns Nothing when the node has no property of that name, so a missing value fails an
    ''' equality check instead of throwing.
    ''' </summary>
    Private Shared Function Prop(node As XmlNode, name As String) As String
        Return node.SelectSingleNode($"AcSmProp[@propname='{name}']")?.InnerText
    End Function
    Private Shared Function CustomProp(node As XmlNode, name As String) As String
        ' Custom properties sit one level down, in the bag's value element, whose own Value
        ' property holds the text.
        Return Prop(node.SelectSingleNode($"AcSmCustomPropertyBag/AcSmCustomPropertyValue[@propname='{name}']"), "Value")
    End Function
    Private Shared Function Sheet(dst As XmlDocument, number As String) As XmlNode
        ' Searches the whole file, so a sheet is found by its Number whether or not it sits in a
        ' subset.
        Return dst.SelectSingleNode($"//AcSmSheet[AcSmProp[@propname='Number']='{number}']")
    End Function

    <Fact>
    Public Sub ScriptedRunCreatesTheSheetSetAndItsDrawings()
        Dim sample As New SheetSetSample
        ' The command is answered only with the workbook path, which Run appends after any given
        ' answers.
        Dim output = sample.Run("-PELREDEXSheetSetCreator")
        ' The trial banner with its 13-sheet cap is printed even though this run creates fewer
        ' sheets than that.
        Assert.Contains("Application is running in Trial Mode. Up to 13 sheets can be created.", output)
        Assert.Contains("Sheet Set Creation Done.", output)
        Assert.Contains("Sheet set: Sample Project", output)
        Assert.Contains("Sheet A-101 Ground Floor Plan", output)

        Dim dst = LoadXml(sample.Dst)
        Dim sheetSet = dst.SelectSingleNode("/AcSmDatabase/AcSmSheetSet")
        Assert.Equal({"Architecture", "Structure"}, From s As XmlNode In sheetSet.SelectNodes("AcSmSubset") Select Prop(s, "Name"))
        Assert.Equal(3, sheetSet.SelectNodes("AcSmSubset[1]/AcSmSheet").Count)
        Dim a101 = Sheet(dst, "A-101")
        ' Property names and expected values are paired by position, so each sheet field from the
        ' workbook is checked in its own AcSmProp.
        Assert.Equal({"Ground Floor Plan", "Plan of the ground floor", "1", "2026-12-01", "For approval", "Plans"},
                     {"Title", "Desc", "RevisionNumber", "RevisionDate", "IssuePurpose", "Category"}.Select(Function(n) Prop(a101, n)))
        Assert.Equal({"ACME Ltd", "6", "-"}, {"Client", "Total Sheets", "Checked By"}.Select(Function(n) CustomProp(sheetSet, n)))
        Assert.Equal({"AB", "1:50"}, {CustomProp(a101, "Drawn By"), CustomProp(a101, "Scale")})
        ' "Drawn By" is kept per sheet: A-101 carries its own value while A-102 reads "-".
        Assert.Equal("-", CustomProp(Sheet(dst, "A-102"), "Drawn By"))
        ' The label block is found through the reference's DefLabelBlk propname, while callout
        ' blocks sit in their own container.
        Assert.Equal("ViewLabel", Prop(sheetSet.SelectSingleNode("AcSmAcDbBlockRecordReference[@propname='DefLabelBlk']"), "Name"))
        Assert.Equal("Callout", Prop(sheetSet.SelectSingleNode("AcSmCalloutBlocks/AcSmAcDbBlockRecordReference"), "Name"))
        Assert.EndsWith("Views", Prop(sheetSet.SelectSingleNode("AcSmResources/AcSmFileReference"), "FileName"))

        ' Every layout reference must name a layout that really exists in its drawing; names are
        ' upper-cased because ListLayoutsInDWG returns them that way.
        For Each layout As XmlNode In dst.SelectNodes("//AcSmSheet/AcSmAcDbLayoutReference")
            Assert.Contains(Prop(layout, "Name").ToUpper, SSCreator.ListLayoutsInDWG(Prop(layout, "FileName")))
        Next
        ' A sheet in a subset is stored in a folder named after the subset, its file named by
        ' number and title, while G-001 sits directly under Sheets.
        Assert.True(IO.File.Exists(Path.Combine(sample.Folder, "Sheets/Architecture/A-101 Ground Floor Plan.dwg")))
        Assert.Contains("PlotSettings=""A3 PDF""", IO.File.ReadAllText(Path.Combine(sample.Folder, "Sheets/G-001 Cover Sheet.dwg")))
    End Sub

    <Fact>
    Public Sub PathErrorStopsTheRunBeforeAnythingIsWritten()
        Dim sample As New SheetSetSample
        ' Three settings are broken at once: a template that does not exist and two folders placed
        ' beneath the workbook file, which cannot be created.
        sample.Edit(Sub(tabs)
                        tabs("Sheet Set Properties").Cells("B11").Value = "Missing.dwt"
                        tabs("Sheet Set Properties").Cells("B4").Value = "Sample.xlsx\Sets"
                        tabs("Sheet Set Properties").Cells("B10").Value = "Sample.xlsx\Sheets"
                    End Sub)
        Dim output = sample.Run("-PELREDEXSheetSetCreator")
        ' All three problems are reported in one run, and neither the sheet set file nor any
        ' drawing is written.
        Assert.Contains("Sheet Creation Template doesn't exist", output)
        Assert.Contains("DST folder could not be created", output)
        Assert.Contains("Sheet Storage Location could not be created", output)
        Assert.False(IO.File.Exists(sample.Dst))
        Assert.Empty(sample.Drawings())
    End Sub

    <Fact>
    Public Sub MissingTabStopsTheRunWithItsName()
        Dim sample As New SheetSetSample
        ' Removing one required tab stops the run before the sheet set file is written, and the
        ' message quotes the tab's name.
        sample.Edit(Sub(tabs) tabs.Delete("Sheet Custom Properties"))
        Assert.Contains("""Sheet Custom Properties"" tab not found", sample.Run("-PELREDEXSheetSetCreator"))
        Assert.False(IO.File.Exists(sample.Dst))
    End Sub

    <Fact>
    Public Sub WorkbookWithoutXrefsTabAndWithOnlyNumberTitleAndFileColumnsCreatesItsSheets()
        Dim sample As New SheetSetSample
        sample.Edit(Sub(tabs)
                        tabs.Delete("Xrefs")
                        ' Columns F to P are removed before A and B so that the first deletion
                        ' does not shift the positions of the second; the old columns C to E
                        ' remain.
                        tabs("Sheets").DeleteColumn(6, 11)
                        tabs("Sheets").DeleteColumn(1, 2)
                    End Sub)
        Assert.Contains("Sheet Set Creation Done.", sample.Run("-PELREDEXSheetSetCreator"))
        ' Both counts match the full sample's six sheets, so the Xrefs tab and the removed columns
        ' are optional.
        Assert.Equal(6, LoadXml(sample.Dst).SelectNodes("//AcSmSheet").Count)
        Assert.Equal(6, sample.Drawings().Length)
    End Sub

    <Fact>
    Public Sub SheetTemplateThatIsNoDrawingFailsTheRunAndSaysWhy()
        Dim sample As New SheetSetSample
        IO.File.WriteAllText(Path.Combine(sample.Folder, "Broken.dwt"), "not a drawing")
        ' One sheet row is pointed at a file that exists but holds plain text instead of a
        ' drawing.
        sample.Edit(Sub(tabs) tabs("Sheets").Cells("K7").Value = "Broken.dwt")
        Dim output = sample.Run("-PELREDEXSheetSetCreator")
        Assert.Contains("Failed to create sheetset", output)
        ' The drawing read error is passed on after the general failure line.
        Assert.Contains("Can't read drawing file: ", output)
    End Sub

    <Fact>
    Public Sub InvalidCharacterInASheetTitleCancelsTheRun()
        Dim sample As New SheetSetSample
        ' Column D holds the titles, and a slash cannot appear in the file name built from a
        ' title, so the whole run is cancelled before any drawing exists and the offending title
        ' is echoed.
        sample.Edit(Sub(tabs) tabs("Sheets").Cells("D3").Value = "First/Second Floor")
        Dim output = sample.Run("-PELREDEXSheetSetCreator")
        Assert.Contains("First/Second Floor", output)
        Assert.Contains("*THE SSC PROCESS IS CANCELLED*", output)
        Assert.Empty(sample.Drawings())
    End Sub

    Private Shared Function TrialFirstUse(Optional value As Object = Nothing) As Object
        ' Reads the trial's FirstUse value, writes a new one when given, and returns the old one
        ' so the caller can put it back.
        Using key = Registry.CurrentUser.OpenSubKey("Software\Northwind Tools\Sheet Set Creator", True)
            Dim old = key.GetValue("FirstUse")
            If value IsNot Nothing Then key.SetValue("FirstUse", value)
            Return old
        End Using
    End Function

    <Fact>
    Public Sub ExpiredTrialStopsTheRun()
        Dim cfgExist, cfgVerified As Boolean
        StartUp_Class_1.A(cfgExist, cfgVerified)
        ' A first-use date 31 days back is enough for the run to report expiry; the Finally block
        ' restores the earlier value.
        Dim firstUse = TrialFirstUse(Date.Today.AddDays(-31).ToString("yyyy-MM-dd"))
        Try
            Dim sample As New SheetSetSample
            Assert.Contains("Trial Mode has expired", sample.Run("-PELREDEXSheetSetCreator"))
            Assert.False(IO.File.Exists(sample.Dst))
        Finally
            TrialFirstUse(firstUse)
        End Try
    End Sub

    <Fact>
    Public Sub TrialCreatesAtMost13Sheets()
        Dim sample As New SheetSetSample
        sample.Edit(Sub(tabs)
                        ' Rows 9 to 17 add nine sheets, numbers in column 3 and titles in column
                        ' 4, taking the sample's six to fifteen, above the cap.
                        For row = 9 To 17
                            tabs("Sheets").Cells(row, 3).Value = "X-" & row
                            tabs("Sheets").Cells(row, 4).Value = "Extra " & row
                        Next
                    End Sub)
        Dim capMessage = ""
        ' The run is made in this process rather than the console so that the cap's dialog can be
        ' seen: each modal form's caption is collected and its OK button pressed.
        RunInHost(Sub() Call New SSCreator().RunSSC_NoDialogs(), sample.Workbook,
                  Function(form)
                      capMessage &= form.Text
                      Return Press(form, "OK")
                  End Function)
        ' The collected text equals a single caption, so exactly one dialog opened, and the sheet
        ' set stops at 13 sheets.
        Assert.Equal("Northwind Tools", capMessage)
        Assert.Equal(13, LoadXml(sample.Dst).SelectNodes("//AcSmSheet").Count)
    End Sub
End Class
