' Stand-in for AutoCAD's console, accoreconsole.exe: "/i <drawing> /s <script>" opens the drawing as
' the active document (a new unnamed one without /i), runs the script and prints the command line.
' "/register" records the console in the registry the way AutoCAD's installer does. Commands run in
' an AppDomain of their own, as in AutoCAD's native host: there is no entry assembly there, so a
' plug-in's My.Application.Info names the plug-in itself.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Namespace AcCoreConsole
    Public Module Program
        Public Const RegistryKey As String = "Software\Autodesk\AutoCAD\R25.1\ACAD-9101:409"

        Public Function Main(args As String()) As Integer
            If args.Length > 0 AndAlso args(0).ToLower() = "/register" Then
                Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegistryKey)
                    key.SetValue("AcadLocation", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c))
                    key.SetValue("ProductName", "AutoCAD console stand-in")
                End Using
                Console.WriteLine("Registered HKLM\" & RegistryKey)
                Return 0
            End If
            Dim drawing = "", script = ""
            For i = 0 To args.Length - 2
                If args(i).ToLower() = "/i" Then drawing = args(i + 1)
                If args(i).ToLower() = "/s" Then script = args(i + 1)
            Next
            Dim domain = AppDomain.CreateDomain("AutoCAD", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
            Dim session = CType(domain.CreateInstanceFromAndUnwrap(GetType(Host).Assembly.Location, GetType(Host).FullName), Host)
            Return session.Run(drawing, script)
        End Function
    End Module

    ''' <summary>The command line of one console session: built-in and loaded commands, and LISP.</summary>
    Public Class Host
        Inherits MarshalByRefObject
        Private ReadOnly commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly instances As New Dictionary(Of Type, Object)
        Private lisp As Lisp

        Public Function Run(drawing As String, script As String) As Integer
            Dim manager = Core.Application.DocumentManager
            Try
                If drawing = "" Then DocumentCollectionExtension.Add(manager, "") Else DocumentCollectionExtension.Open(manager, drawing)
            Catch ex As System.Exception
                Console.WriteLine("Cannot open drawing " & drawing & ": " & ex.Message)
                Return 1
            End Try
            lisp = New Lisp(Me)
            CommandInput.Current = New CommandInput(If(script = "", "", File.ReadAllText(script)))
            Do
                Dim token = CommandInput.Current.NextToken()
                If token Is Nothing Then Exit Do
                If token = "" Then Continue Do
                If token.StartsWith("(") Then
                    lisp.Eval(token)
                Else
                    RunCommand(token)
                End If
            Loop
            For Each application In instances.Values.OfType(Of IExtensionApplication)()
                application.Terminate()
            Next
            Return 0
        End Function

        Public Sub RunCommand(name As String)
            ' A leading "." or "_" is simply dropped. In AutoCAD, "." picks the built-in command
            ' over a redefined one; here it has no such effect.
            name = name.TrimStart("."c, "_"c)
            Console.WriteLine(vbLf & "Command: " & name)
            Dim input = CommandInput.Current
            Try
                Select Case name.ToUpper()
                    Case "NETLOAD"
                        NetLoad(input.NextToken())
                    Case "-OPENSHEETSET"
                        OpenSheetSet(input.NextToken())
                    Case Else
                        If Not commands.ContainsKey(name) Then
                            Console.WriteLine("Unknown command """ & name.ToUpper() & """.")
                            Exit Select
                        End If
                        Dim method = commands(name)
                        method.Invoke(If(method.IsStatic, Nothing, InstanceOf(method.DeclaringType)), Nothing)
                End Select
            Catch ex As TargetInvocationException
                Console.WriteLine("Exception in " & name.ToUpper() & ": " & ex.InnerException.Message)
            Catch ex As System.Exception
                Console.WriteLine("Exception in " & name.ToUpper() & ": " & ex.Message)
            End Try
            ' What the command sent with SendStringToExecute runs next.
            For Each doc As Document In Core.Application.DocumentManager
                Do While doc.SentStrings.Count > 0
                    input.Insert(doc.SentStrings.Dequeue())
                Loop
            Next
        End Sub

        Private Function InstanceOf(type As Type) As Object
            ' Each type gets one object for the whole session, and the extension application and
            ' its commands share it. AutoCAD instead makes one instance per document for instance
            ' command methods.
            If Not instances.ContainsKey(type) Then instances(type) = Activator.CreateInstance(type)
            Return instances(type)
        End Function

        ''' <summary>Loads a plug-in, starts its extension applications and registers its commands.</summary>
        Private Sub NetLoad(path As String)
            Dim asm = Assembly.LoadFrom(path)
            For Each type In asm.GetTypes()
                If GetType(IExtensionApplication).IsAssignableFrom(type) AndAlso Not type.IsAbstract Then
                    CType(InstanceOf(type), IExtensionApplication).Initialize()
                End If
                ' Every type is searched. AutoCAD searches only the classes named by a
                ' CommandClass attribute when the assembly has one. Only GlobalName is registered,
                ' so a localized command name is not known here.
                For Each method In type.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    Dim attribute = method.GetCustomAttribute(Of CommandMethodAttribute)()
                    If attribute IsNot Nothing Then commands(attribute.GlobalName) = method
                Next
            Next
        End Sub

        ''' <summary>Opens the sheet set in the Sheet Set Manager and lists it.</summary>
        Private Sub OpenSheetSet(fileName As String)
            Dim db = New ACSMCOMPONENTS25Lib.AcSmSheetSetMgr().OpenDatabase(fileName, False)
            Dim sheetSet = db.GetSheetSet()
            Console.WriteLine("Sheet set: " & sheetSet.GetName())
            For Each sheet In sheetSet.GetSheets()
                Console.WriteLine("  Sheet " & sheet.GetNumber() & " " & sheet.GetTitle())
            Next
        End Sub
    End Class
End Namespace
