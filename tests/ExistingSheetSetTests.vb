Imports System.Windows.Forms
Imports SheetSetVBDotNet

''' <summary>Runs on a sheet set that exists already, merging, xrefs and the interactive command.</summary>
Public Class ExistingSheetSetTests
    ''' <summary>The sample after one scripted run of the creator.</summary>
    Private Shared Function Created() As SheetSetSample
        ' Each test that needs an existing set builds it with one scripted run, and fails early
        ' unless the creator reports that it finished.
        Dim sample As New SheetSetSample
        Assert.Contains("Sheet Set Creation Done.", sample.Run("-PELREDEXSheetSetCreator"))
        Return sample
    End Function

    Private Shared Function SheetNumbers(sample As SheetSetSample) As String()
        ' The .dst is read as XML, so the numbers are the Number values of every AcSmSheet in
        ' document order, which follows the nesting of subsets and sheets.
        Return (From n As XmlNode In LoadXml(sample.Dst).SelectNodes("//AcSmSheet/AcSmProp[@propname='Number']") Select n.InnerText).ToArray()
    End Function

    Private Shared Function DrawingFile(sample As SheetSetSample, name As String) As String
        ' Single fails the test when the drawing is missing, or when it is found in more than one
        ' folder under Sheets.
        Return Directory.GetFiles(Path.Combine(sample.Folder, "Sheets"), name & ".dwg", SearchOption.AllDirectories).Single()
    End Function

    Private Shared Sub RemoveSheetRow(sample As SheetSetSample, row As Integer)
        ' Row 6 of the Sheets tab holds S-102: after removing it, Overwrite gives five numbers
        ' without S-102, and Merge2 brings S-102 back.
        sample.Edit(Sub(tabs) tabs("Sheets").DeleteRow(row))
    End Sub

    <Fact>
    Public Sub SkipLeavesTheExistingSheetSetUntouched()
        Dim sample = Created()
        Dim before = IO.File.ReadAllBytes(sample.Dst)
        ' Two Skip answers must leave the .dst byte for byte as it was.
        Assert.Contains("The process is cancelled by user", sample.Run("-PELREDEXSheetSetCreator2", "Skip", "Skip"))
        Assert.Equal(before, IO.File.ReadAllBytes(sample.Dst))
    End Sub

    <Fact>
    Public Sub OverwriteRebuildsTheSheetSetAndReplacesDrawings()
        Dim sample = Created()
        ' Blocks.dwg contains ViewLabel and a rebuilt sheet drawing does not. So ViewLabel missing
        ' afterwards proves that A-101's drawing was replaced; when the copy is kept with Skip,
        ' ViewLabel is still there.
        IO.File.Copy(Path.Combine(sample.Folder, "Blocks.dwg"), DrawingFile(sample, "A-101 Ground Floor Plan"), True)
        RemoveSheetRow(sample, 6)
        Dim output = sample.Run("-PELREDEXSheetSetCreator2", "Overwrite", "Overwrite")
        Assert.Contains("Existing drawing file is overwritten: A-101 Ground Floor Plan.dwg", output)
        Assert.Equal({"A-101", "A-102", "A-201", "S-101", "G-001"}, SheetNumbers(sample))
        Assert.DoesNotContain("ViewLabel", IO.File.ReadAllText(DrawingFile(sample, "A-101 Ground Floor Plan")))
        ' No second .dst may remain beside the set after the run.
        Assert.False(IO.File.Exists(Path.Combine(sample.Folder, "Sample Project2.dst")))
    End Sub

    <Fact>
    Public Sub KeptDrawingGetsItsSheetAndTheMissingLayout()
        Dim sample = Created()
        Dim kept = DrawingFile(sample, "A-101 Ground Floor Plan")
        IO.File.Copy(Path.Combine(sample.Folder, "Blocks.dwg"), kept, True)
        ' The first answer overwrites the set and the second keeps the drawing. The kept drawing
        ' then gets GROUND FLOOR PLAN after its own LAYOUT1, and A-101 stays in the set.
        Assert.Contains("Drawing file exists: A-101 Ground Floor Plan.dwg", sample.Run("-PELREDEXSheetSetCreator2", "Overwrite", "Skip"))
        Assert.Contains("ViewLabel", IO.File.ReadAllText(kept))
        Assert.Equal({"LAYOUT1", "GROUND FLOOR PLAN"}, SSCreator.ListLayoutsInDWG(kept))
        Assert.Contains("A-101", SheetNumbers(sample))
    End Sub

    <Fact>
    Public Sub MergeAddsTheNewSetToTheExistingOne()
        Dim sample = Created()
        ' The first sheet's ID is noted so the test can show that merging leaves existing sheets
        ' in place rather than recreating them with new IDs.
        Dim existingId = LoadXml(sample.Dst).SelectSingleNode("//AcSmSheet").Attributes("ID").Value
        sample.Edit(Sub(tabs)
                        ' Row 8 adds A-301 to Architecture. That subset then has 4 sheets (A-101,
                        ' A-102, A-201, A-301), out of 7 in all.
                        tabs("Sheets").Cells("A8").Value = "Architecture"
                        tabs("Sheets").Cells("C8").Value = "A-301"
                        tabs("Sheets").Cells("D8").Value = "Elevations"
                    End Sub)
        sample.Run("-PELREDEXSheetSetCreator2", "Merge", "Skip")
        Dim dst = LoadXml(sample.Dst)
        Assert.Equal(4, dst.SelectNodes("//AcSmSubset[AcSmProp='Architecture']/AcSmSheet").Count)
        Assert.Equal(7, dst.SelectNodes("//AcSmSheet").Count)
        Assert.Equal(existingId, dst.SelectSingleNode("//AcSmSheet").Attributes("ID").Value)
        ' Merging keeps a .bak of the old .dst and leaves no other file whose name starts with
        ' Sample Project.
        Assert.True(IO.File.Exists(sample.Dst & ".bak"))
        Assert.Equal({"Sample Project.dst", "Sample Project.dst.bak"}, Directory.GetFiles(sample.Folder, "Sample Project*").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Merge2MergesTheExistingSetBackIntoTheRebuiltOne()
        Dim sample = Created()
        RemoveSheetRow(sample, 6)
        sample.Run("-PELREDEXSheetSetCreator2", "Merge2", "Skip")
        ' S-102, gone from the workbook, is merged back from the old set and sits after S-101,
        ' ahead of G-001.
        Assert.Equal({"A-101", "A-102", "A-201", "S-101", "S-102", "G-001"}, SheetNumbers(sample))
        Assert.False(IO.File.Exists(Path.Combine(sample.Folder, "Sample Project2.dst")))
    End Sub

    <Fact>
    Public Sub XrefsAreAttachedByGroupOnTheirLayerAtTheirPosition()
        Dim sample = Created()
        ' refs lists the block references in a sheet drawing's *Model_Space block, read as XML;
        ' xrefPath gives the XrefPath of the named block.
        Dim refs = Function(name As String) XDocument.Load(DrawingFile(sample, name)).Descendants("BlockReference").Where(Function(r) r.Parent.Attribute("Name").Value = "*Model_Space").ToList()
        Dim xrefPath = Function(name As String, block As String) XDocument.Load(DrawingFile(sample, name)).Descendants("Block").Single(Function(b) b.Attribute("Name").Value = block).Attribute("XrefPath").Value

        Dim grid = refs("A-101 Ground Floor Plan").Single()
        Assert.Equal({"Grid", "X-GRID", "0", "0"}, {"Block", "Layer", "X", "Y"}.Select(Function(a) grid.Attribute(a).Value))
        ' The two xrefs are stored in different path forms: Grid as a relative path with
        ' backslashes, and Base as the sample folder with a forward-slash tail. Both strings are
        ' checked exactly.
        Assert.Equal("..\..\Xrefs\Grid.dwg", xrefPath("A-101 Ground Floor Plan", "Grid"))
        Assert.Equal({"Grid", "Base"}, refs("A-201 Sections").Select(Function(r) r.Attribute("Block").Value))
        Dim base = refs("S-101 Foundation Plan").Single()
        Assert.Equal({"Base", "0", "100", "50"}, {"Block", "Layer", "X", "Y"}.Select(Function(a) base.Attribute(a).Value))
        Assert.Equal(sample.Folder & "\Xrefs/Base.dwg", xrefPath("S-101 Foundation Plan", "Base"))
        ' S-102 gets no xref at all.
        Assert.Empty(refs("S-102 Roof Framing"))
    End Sub

    <Fact>
    Public Sub XrefWhoseFileIsMissingIsReportedAndDropped()
        Dim sample As New SheetSetSample
        sample.Edit(Sub(tabs) tabs("Xrefs").Cells("B2").Value = "Missing.dwg")
        Dim dialogs = 0
        ' This run takes the workbook path directly and must show exactly one form, answered with
        ' OK, when the Grid xref's file is missing.
        Dim output = RunInHost(Sub() Call New SSCreator().RunSSC_NoDialogs(), sample.Workbook,
                               Function(form)
                                   dialogs += 1
                                   Return Press(form, "OK")
                               End Function)
        Assert.Contains("1 valid xrefs found.", output)
        Assert.Equal(1, dialogs)
        ' Only the xref whose file is missing is dropped: Grid is gone from A-101, while Base
        ' still reaches S-101.
        Assert.DoesNotContain("Block=""Grid""", IO.File.ReadAllText(DrawingFile(sample, "A-101 Ground Floor Plan")))
        Assert.Contains("Block=""Base""", IO.File.ReadAllText(DrawingFile(sample, "S-101 Foundation Plan")))
    End Sub

    <Fact>
    Public Sub InteractiveRunAnswersItsDialogs()
        Dim sample = Created()
        sample.Edit(Sub(tabs) tabs("Sheet Set Properties").Cells("B12").Value = "A2 Sheet")
        Dim titles As New List(Of String)
        Dim output = RunInHost(Sub() Call New SSCreator().RunSSC(), "",
            Function(form)
                ' Each title is kept once, in order of first appearance, so the first three give
                ' the order of the prompts.
                If Not titles.Contains(form.Text) Then titles.Add(form.Text)
                Select Case form.Text
                    Case "Select Excel spreadsheet"
                        ' The workbook path is typed into the first combo box with DropDown style,
                        ' which accepts free text.
                        AllControls(form).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sample.Workbook
                        Return Press(form, "Open")
                    Case "Northwind Tools"
                        AllControls(form).OfType(Of TextBox)().First().Text = "2"
                        Return Press(form, "OK")
                End Select
                ' Any other form is answered with the first of these buttons that works, since
                ' OrElse stops at the first Press call that returns True. The label with two
                ' spaces must match the button's text exactly.
                Return Press(form, "Yes,  Overwrite") OrElse Press(form, "Yes To All") OrElse Press(form, "OK")
            End Function)
        Assert.Equal({"Select Excel spreadsheet", "SheetSet DST File Exists", "Northwind Tools"}, titles.Take(3))
        Assert.Contains("Sheet Set Creation Done.", output)
        Assert.Contains("Existing drawing file is overwritten: A-101 Ground Floor Plan.dwg", output)
        Assert.Contains("TitleBlock A3", IO.File.ReadAllText(DrawingFile(sample, "A-101 Ground Floor Plan")))
    End Sub

    <Fact>
    Public Sub OverwriteQuestionShowsEveryButtonInsideTheFormAndClearOfTheText()
        Using form As New frmMessages
            ' The question mode gets two lines of text. The test then requires five visible
            ' buttons, each inside the client area and none overlapping txText.
            form.YesNoToAllMode("Drawing exists: /p/Sheets\A-101.dwg" & vbCrLf & "Do you want to overwrite it?")
            form.Show()
            ' DoEvents lets the shown form handle its pending messages, so the buttons' bounds are
            ' read after layout.
            Windows.Forms.Application.DoEvents()
            Dim buttons = AllControls(form).OfType(Of Button)().Where(Function(b) b.Visible).ToList()
            Assert.Equal(5, buttons.Count)
            For Each button In buttons
                Assert.True(form.ClientRectangle.Contains(button.Bounds), button.Text & " lies outside the form")
                Assert.False(button.Bounds.IntersectsWith(form.txText.Bounds), button.Text & " lies under the text")
            Next
        End Using
    End Sub
End Class
