Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports BrimeBex
Imports Microsoft.Win32

''' <summary>
''' Each test runs BrimeBex commands on Sample.dwg. The assertions expect that drawing to hold the
''' blocks Door and Window, with handles 22 and 23, and the layouts Plan and Details.
''' </summary>
Public Class BrimeBexTests
    Private ReadOnly sample As String = Path.Combine(Samples, "Sample.dwg")
    ''' <summary>
    ''' The commands write their results to this file, and the tests read it after each run.
    ''' </summary>
    Private ReadOnly outputJson As String = Path.Combine(Root, "BrimeBex/src/bin/Debug/net48/output.json")

    Private Function RunBrimeBex(ParamArray lines As String()) As String
        ' Deleting the file first stops a file left by an earlier run from passing a check. It
        ' also means a command that writes nothing can be detected by the file being absent.
        If IO.File.Exists(outputJson) Then IO.File.Delete(outputJson)
        ' The script holds the line that NetLoad gives for the plug-in, then the commands, joined
        ' with LF. It runs against the sample drawing, and the console's text is returned.
        Return RunConsole(NetLoad(BrimeBexDll) & vbLf & String.Join(vbLf, lines), sample)
    End Function

    <Fact>
    Public Sub TestAccoreQueryPrintsConsolePathBlocksAndLayouts()
        Dim output = RunBrimeBex("TESTACCOREQUERY")
        Assert.Contains("accorepath = " & Path.Combine(Root, "stubs/AcCoreConsole/bin/Debug/net48/accoreconsole.exe"), output)
        Assert.Contains("Block name = Door", output)
        Assert.Contains("Block name = Window", output)
        Assert.Contains("Layout name = Plan", output)
        Assert.Contains("Layout name = Details", output)
    End Sub

    <Fact>
    Public Sub OutputBlockNamesWritesOnlyNamedBlocks()
        RunBrimeBex("OUTPUTBLOCKNAMES")
        ' Splitting on both CRLF and LF and dropping empty entries accepts either line ending and
        ' a trailing newline, yet still requires exactly Door, then Window.
        Assert.Equal({"Door", "Window"}, IO.File.ReadAllText(outputJson).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub OutputBlockHandleWritesTheHandleAndNothingForAnUnknownName()
        RunBrimeBex("OUTPUTBLOCKHANDLE Door")
        Assert.Equal("22", IO.File.ReadAllText(outputJson))
        Dim output = RunBrimeBex("OUTPUTBLOCKHANDLE Roof")
        Assert.Contains("Block not found: Roof", output)
        ' An unknown block name writes no file at all, not an empty one.
        Assert.False(IO.File.Exists(outputJson))
    End Sub

    <Fact>
    Public Sub OutputLayoutsWritesPaperSpaceLayouts()
        RunBrimeBex("OUTPUTLAYOUTS")
        Assert.Equal({"Plan", "Details"}, IO.File.ReadAllText(outputJson).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub PublicCallsQueryADrawingOnDiskThroughTheConsole()
        Assert.Equal({"Door", "Window"}, Commands.GetBlockDefinitions(sample))
        Assert.Equal("23", Commands.GetBlockDefinitionHandle(sample, "Window"))
        Assert.Equal({"Plan", "Details"}, Commands.GetLayouts(sample))
        ' Bad input surfaces as exceptions with exact messages: an empty path, a file that does
        ' not exist, and a block for which the console gives no output.
        Assert.Equal("Drawing path is empty", Assert.ThrowsAny(Of Exception)(Function() Commands.GetLayouts("")).Message)
        Assert.Equal("Drawing not found: /nowhere/x.dwg", Assert.ThrowsAny(Of Exception)(Function() Commands.GetLayouts("/nowhere/x.dwg")).Message)
        Assert.Contains("Accoreconsole doesn't return output", Assert.ThrowsAny(Of Exception)(Function() Commands.GetBlockDefinitionHandle(sample, "Roof")).Message)
        ' For one call, AcadLocation under the console's registry key points at a folder with no
        ' console. The Finally puts the old value back even when the assertion fails, so later
        ' tests still find the console.
        Using key = Registry.LocalMachine.OpenSubKey(AcCoreConsole.Program.RegistryKey, True)
            Dim location = key.GetValue("AcadLocation")
            key.SetValue("AcadLocation", "/nowhere")
            Try
                Assert.Equal("Accoreconsole not found", Assert.ThrowsAny(Of Exception)(Function() Commands.GetLayouts(sample)).Message)
            Finally
                key.SetValue("AcadLocation", location)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RegisteredConsoleIsFoundAndAProductWithoutNameSkipped()
        ' A product key with only AcadLocation and no product name is added, so InitAllProducts
        ' must skip it. DeleteSubKeyTree in the Finally removes the whole R99.0 key again.
        Const testKey As String = "Software\Autodesk\AutoCAD\R99.0"
        Using key = Registry.LocalMachine.CreateSubKey(testKey & "\TEST-0000")
            key.SetValue("AcadLocation", "/opt/no-product-name")
        End Using
        Try
            Dim paths = Commands.InitAllProducts()
            Assert.Contains(Path.Combine(Root, "stubs/AcCoreConsole/bin/Debug/net48/accoreconsole.exe"), paths)
            Assert.DoesNotContain("/opt/no-product-name/accoreconsole.exe", paths)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(testKey)
        End Try
    End Sub

    <Fact>
    Public Sub OpenDwgAsHiddenDatabaseReadsDwgAndDxfOrReturnsTheOpenDocument()
        Dim dxf = Path.Combine(NewFolder(), "Sample.dxf")
        ' The .dxf is a byte copy of the .dwg, so the loop checks that both extensions are read.
        ' doc stays Nothing because neither file is open as a document.
        IO.File.Copy(sample, dxf)
        For Each file In {sample, dxf}
            Dim doc As Document = Nothing
            Dim db = Commons6.OpenDwgAsHiddenDatabase(file, doc)
            Assert.Null(doc)
            Using tr = db.TransactionManager.StartTransaction()
                Assert.True(New AcadDrawing(db, tr).Blocks().Has("Door"))
            End Using
        Next

        ' Once the file is open as a document, the call must return that document's own database
        ' and set doc to that document.
        Dim opened = DocumentCollectionExtension.Open(Core.Application.DocumentManager, dxf)
        Try
            Dim doc As Document = Nothing
            Assert.Same(opened.Database, Commons6.OpenDwgAsHiddenDatabase(dxf, doc))
            Assert.Same(opened, doc)
        Finally
            DocumentExtension.CloseAndDiscard(opened)
        End Try
    End Sub

    <Fact>
    Public Sub OpenDwgAsHiddenDatabaseRaisesError2411ForABadFile()
        Dim bad = Path.Combine(NewFolder(), "bad.dwg")
        IO.File.WriteAllText(bad, "not a drawing")
        Try
            Commons6.OpenDwgAsHiddenDatabase(bad)
            Assert.Fail("No error raised")
        Catch ex As Exception
            ' Both checks run inside Catch, where Err still holds the raised error: the number
            ' 2411 and the exact message.
            Assert.Equal(2411, Err.Number)
            Assert.Equal("Can not read drawing file.", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Worked cases from the header values: model space, not annotative, gives 2.5 times Dimscale 2
    ''' = 5; annotative in model space gives 2.5 / Cannoscale 0.02 = 125; annotative in paper space
    ''' stays at 2.5; a text style height of 3.5 is used as it stands.
    ''' </summary>
    <Theory>
    <InlineData(True, "False", 0, 5)>
    <InlineData(True, "True", 0, 125)>
    <InlineData(False, "True", 0, 2.5)>
    <InlineData(True, "False", 3.5, 3.5)>
    Public Sub CurrentDimTextSizeFollowsSpaceAnnotationAndFixedHeight(modelSpace As Boolean, annotative As String, fixedHeight As Double, expected As Double)
        Dim file = Path.Combine(NewFolder(), "dims.dwg")
        ' InvariantCulture keeps 3.5 from being written as 3,5 under a culture with a decimal
        ' comma. Tilemode 1 selects model space and 0 selects paper space.
        IO.File.WriteAllText(file, $"<Drawing><Header Tilemode=""{If(modelSpace, 1, 0)}"" Cannoscale=""0.02"" Dimscale=""2"" Dimtxt=""2.5"" Dimstyle=""D"" Dimtxsty=""T"" />" &
                                   $"<TextStyle Name=""T"" TextSize=""{fixedHeight.ToString(Globalization.CultureInfo.InvariantCulture)}"" /><DimStyle Name=""D"" Annotative=""{annotative}"" />" &
                                   "<Block Name=""*Model_Space"" /><Layout Name=""Model"" Block=""*Model_Space"" /></Drawing>")
        Dim db = Commons6.OpenDwgAsHiddenDatabase(file)
        Using tr = db.TransactionManager.StartTransaction()
            ' Comparing to 6 decimal places lets 2.5 / 0.02 pass despite floating-point error.
            Assert.Equal(expected, New AcadDrawing(db, tr).CurrentDimTextSize(), 6)
        End Using
    End Sub
End Class
