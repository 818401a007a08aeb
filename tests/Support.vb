Imports System.Diagnostics
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: the checkout's samples, the console stand-in and the host in this process.</summary>
Public Module Support
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly Samples As String = Path.Combine(Root, "stubs", "samples")

    Private Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "samples"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>A new empty folder.</summary>
    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ssc-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A copy of the sheet set sample (workbook, template, blocks, xrefs) in a new folder.</summary>
    Public Function CopySample() As String
        Dim dir = NewFolder()
        Dim source = Path.Combine(Samples, "SheetSet")
        For Each file In {"Sample.xlsx", "Template.dwt", "Blocks.dwg", "Xrefs/Grid.dwg", "Xrefs/Base.dwg", "Views/Site.dwg"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(dir, file)))
            IO.File.Copy(Path.Combine(source, file), Path.Combine(dir, file))
        Next
        Return dir
    End Function

    ''' <summary>Runs the console stand-in on the script (and drawing) and returns what it printed.</summary>
    Public Function RunConsole(script As String, Optional drawing As String = "") As String
        Dim scr = Path.Combine(NewFolder(), "test.scr")
        IO.File.WriteAllText(scr, script & vbLf)
        Dim psi As New ProcessStartInfo("mono", $"""{Path.Combine(Root, "stubs/AcCoreConsole/bin/Debug/net48/accoreconsole.exe")}"" {If(drawing = "", "", $"/i ""{drawing}""")} /s ""{scr}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using proc = Process.Start(psi)
            Dim output = proc.StandardOutput.ReadToEndAsync()
            Assert.True(proc.WaitForExit(120000), "The console did not finish")
            Return output.Result
        End Using
    End Function

    Public Function NetLoad(plugin As String) As String
        Return "NETLOAD " & Path.Combine(Root, plugin)
    End Function
    Public ReadOnly BrimeBexDll As String = "BrimeBex/src/bin/Debug/net48/BrimeBex.dll"
    Public ReadOnly AppDll As String = "SheetSetVBDotNet/src/bin/Debug/net48/App.dll"

    ''' <summary>
    ''' Runs a command in this process as the host does: on an active document, with the answers as
    ''' the command line's input, and each dialog that opens answered by answer. Returns the command line.
    ''' </summary>
    Public Function RunInHost(command As Action, answers As String, Optional answer As Func(Of Form, Boolean) = Nothing) As String
        Dim manager = Core.Application.DocumentManager
        If manager.MdiActiveDocument Is Nothing Then DocumentCollectionExtension.Add(manager, "")
        CommandInput.Current = New CommandInput(answers & vbLf)
        Dim output As New StringWriter
        Dim saved = Console.Out
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each form In Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
                                       If form.Modal AndAlso form.Visible AndAlso answer IsNot Nothing Then answer(form)
                                   Next
                               End Sub
        Console.SetOut(output)
        timer.Start()
        Try
            command()
        Finally
            timer.Stop()
            Console.SetOut(saved)
            CommandInput.Current = Nothing
        End Try
        Return output.ToString()
    End Function

    ''' <summary>Presses the button of the form with that text.</summary>
    Public Function Press(form As Form, text As String) As Boolean
        Dim button = AllControls(form).OfType(Of Button)().FirstOrDefault(Function(b) b.Visible AndAlso b.Text.Replace("&", "") = text)
        If button Is Nothing Then Return False
        button.PerformClick()
        Return True
    End Function

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Function LoadXml(file As String) As XmlDocument
        Dim xml As New XmlDocument
        xml.Load(file)
        Return xml
    End Function
End Module

''' <summary>The sheet set sample in a folder of its own, to change and to run the creator on.</summary>
Public Class SheetSetSample
    Public ReadOnly Folder As String = CopySample()
    Public ReadOnly Property Workbook As String
        Get
            Return Path.Combine(Folder, "Sample.xlsx")
        End Get
    End Property
    Public ReadOnly Property Dst As String
        Get
            Return Path.Combine(Folder, "Sample Project.dst")
        End Get
    End Property

    ''' <summary>Changes the workbook: change gets its tabs by name.</summary>
    Public Sub Edit(change As Action(Of OfficeOpenXml.ExcelWorksheets))
        Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(Workbook))
            change(package.Workbook.Worksheets)
            package.Save()
        End Using
    End Sub

    ''' <summary>Runs the scripted creator command in the console with these answers after it.</summary>
    Public Function Run(command As String, ParamArray answers As String()) As String
        Return RunConsole(NetLoad(AppDll) & vbLf & command & vbLf & String.Join(vbLf, answers.Concat({Workbook})))
    End Function

    Public Function Drawings() As String()
        Dim sheets = Path.Combine(Folder, "Sheets")
        Return If(Directory.Exists(sheets), Directory.GetFiles(sheets, "*.dwg", SearchOption.AllDirectories), {})
    End Function
End Class
