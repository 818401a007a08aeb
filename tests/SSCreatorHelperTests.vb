Imports Autodesk.AutoCAD.DatabaseServices
Imports OfficeOpenXml
Imports SheetSetVBDotNet

''' <summary>
''' Tests of helpers called directly on SSCreator, each using in-memory or sample drawings instead
''' of a full creator run.
''' </summary>
Public Class SSCreatorHelperTests
    <Fact>
    Public Sub XrecordIsWrittenAndReadBackWithTheDefaultForAMissingOne()
        ' A database built with its defaults already has the named objects dictionary that the
        ' xrecord helpers write into, so no drawing file is needed.
        Dim db As New Database(True, True)
        Dim creator As New SSCreator
        Using tr = db.TransactionManager.StartTransaction()
            Assert.True(creator.addNODXrecordString(db, tr, "SSC", "Version", "2"))
            ' The write is committed before a second transaction reads it back; without the
            ' commit, the record would be discarded when the first transaction ends.
            tr.Commit()
        End Using
        Using tr = db.TransactionManager.StartTransaction()
            Assert.Equal("2", creator.getNODXrecordString(db, tr, "SSC", "Version", "none"))
            ' A missing entry name and a missing dictionary name both fall back to the supplied
            ' default rather than failing.
            Assert.Equal("none", creator.getNODXrecordString(db, tr, "SSC", "Missing", "none"))
            Assert.Equal("none", creator.getNODXrecordString(db, tr, "Other", "Version", "none"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyLayoutCopiesContentAndPageSetupIntoAnotherDrawing()
        Dim templateFile = Path.Combine(Samples, "SheetSet/Template.dwt")
        ' Layout names come back upper-cased, yet CopyLayout below is given "A3 Sheet" in mixed
        ' case and still finds it.
        Assert.Equal({"A1 SHEET", "A3 SHEET"}, SSCreator.ListLayoutsInDWG(templateFile))
        Dim template As New Database(False, True)
        template.ReadDwgFile(templateFile, FileOpenMode.OpenForReadAndAllShare, True, "")
        Dim dest As New Database(True, True)
        Assert.True(SSCreator.CopyLayout(template, dest, "A3 Sheet", "Cover"))
        ' A layout the template lacks gives False rather than an exception and adds nothing, as
        ' the single COVER layout listed after saving shows.
        Assert.False(SSCreator.CopyLayout(template, dest, "A0 Sheet", "Other"))

        Dim file = Path.Combine(NewFolder(), "copy.dwg")
        dest.SaveAs(file, DwgVersion.Current)
        Assert.Equal({"COVER"}, SSCreator.ListLayoutsInDWG(file))
        ' The saved drawing is read as text and searched for its block reference and named page
        ' setup, proving the copy carried content and plot settings, not only an empty layout.
        Dim text = IO.File.ReadAllText(file)
        Assert.Contains("<BlockReference Block=""TitleBlock A3""", text)
        Assert.Contains("<PlotSettings Handle=", text)
        Assert.Contains("Name=""A3 PDF""", text)
    End Sub

    <Fact>
    Public Sub ValidCadVersionAcceptsUpToTheGivenVersion()
        Assert.True(SSCreator.ValidCadVersion(25.1))
        Assert.False(SSCreator.ValidCadVersion(24.3))
    End Sub

    <Fact>
    Public Sub ReadSheetBlanksHiddenRowsAndTrimsUnlessAsked()
        Using package As New ExcelPackage()
            Dim sheet = package.Workbook.Worksheets.Add("T")
            sheet.Cells("A1").Value = " a "
            sheet.Cells("B2").Value = 2
            ' Row 2 holds a value but is hidden, so the whole row comes back as empty strings.
            sheet.Row(2).Hidden = True
            sheet.Cells("A3").Value = "c"
            Dim grid = SSCreator.readSheet(sheet)
            ' The grid is 3 rows by 2 columns, flattened row by row: " a " trimmed to "a", the
            ' hidden row's two blanks, then "c" and an empty cell.
            Assert.Equal({"a", "", "", "", "c", ""}, grid.Cast(Of String)())
            ' Passing True keeps the surrounding spaces of the same cell.
            Assert.Equal(" a ", SSCreator.readSheet(sheet, True)(0, 0))
        End Using
    End Sub
End Class
