Public Class Commands
    Public Shared Function GetAccorePath() As String
        Dim liAccores As List(Of String) = InitAllProducts()
        ' The first path is taken in registry enumeration order. With none found, Nothing is
        ' returned and RunAccore reports that the console was not found.
        If liAccores.Count = 0 Then Return Nothing

        ' Return the first one
        Return liAccores(0)
    End Function


    ''' <summary>
    ''' Run accoreconsole.exe with the given script
    ''' This will return a list of strings, each string is a line of the output
    ''' The output file is hardcoded as output.json
    ''' </summary>
    ''' <param name="dwgpath"></param>
    ''' <param name="script"></param>
    ''' <returns></returns>
    Private Shared Function RunAccore(dwgpath As String, script As String) As List(Of String)
        If IO.File.Exists(dwgpath) = False Then
            If dwgpath = "" Then Throw New System.Exception("Drawing path is empty")
            Throw New System.Exception("Drawing not found: " & dwgpath)
        End If

        Dim accorepath As String = GetAccorePath()
        If IO.File.Exists(accorepath) = False Then
            Throw New System.Exception("Accoreconsole not found")
        End If

        Dim myAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Backslashes would act as escape characters inside the LISP string, so forward slashes
        ' are used.
        myAssembly = myAssembly.Replace("\", "/")

        Dim scriptcode As String
        ' The last command runs only when its line is ended.
        If script.EndsWith(vbCrLf) Then
            'OK
        Else
            script = script & vbCrLf
        End If
        ' Secure loading is turned off so that NETLOAD of this assembly is not blocked, and then
        ' the previous value is restored.
        scriptcode = $"(setq temp (getvar 'secureload))(setvar 'secureload 0)(command ""._netload"" ""{myAssembly}"")(setvar 'secureload temp)"

        ' Create a process start info object
        Dim psi As New ProcessStartInfo(accorepath, "")
        ' The script and output.json are shared fixed files in the add-in folder and are
        ' overwritten on every run.
        Dim tmpScriptPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "script.scr")
        IO.File.WriteAllText(tmpScriptPath, scriptcode & vbCrLf & script)

        With psi
            .UseShellExecute = False
            .CreateNoWindow = True
            .WindowStyle = ProcessWindowStyle.Hidden
            .Arguments = $"/i ""{dwgpath}"" /s ""{tmpScriptPath}"""
        End With

        Dim outputPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "output.json")
        IO.File.WriteAllText(outputPath, "")
        ' If there is an output file, delete it
        If IO.File.Exists(outputPath) Then
            IO.File.Delete(outputPath)
        End If
        ' Start the process
        Try
            Using proc As Process = Process.Start(psi)
                ' Waits at most 60000 ms. The output file is read afterwards whether or not the
                ' console has exited.
                proc.WaitForExit(60000) 'Wait for 60 seconds
            End Using

            ' Read the output file contains a json array
            If IO.File.Exists(outputPath) Then
                Dim res = IO.File.ReadAllText(outputPath)
                Dim li As New List(Of String)
                If res = "" Then
                    Return li
                End If
                ' Lines are split on CRLF and empty entries are dropped, so a trailing newline
                ' adds no item.
                li.AddRange(res.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries))
                Return li
            Else
                Throw New System.Exception("Accoreconsole doesn't return output")
            End If
        Catch ex As System.Exception
            ' Every failure is wrapped in this message, including a missing output file.
            Throw New System.Exception("Accoreconsole return error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get list of block definitions in the drawing
    ''' Use Hardcoded output.json file
    ''' </summary>
    ''' <param name="dwgpath"></param>
    ''' <returns></returns>
    Public Shared Function GetBlockDefinitions(dwgpath As String) As List(Of String)
        Dim script = "OUTPUTBLOCKNAMES"
        Return RunAccore(dwgpath, script)
    End Function


    ''' <summary>
    ''' Get block definition handle
    ''' Use Hardcoded output.json file
    ''' </summary>
    ''' <param name="dwgpath"></param>
    ''' <param name="Bname"></param>
    ''' <returns></returns>
    Public Shared Function GetBlockDefinitionHandle(dwgpath As String, Bname As String) As String
        ' The name is placed inside a quoted script argument. A quote would end the argument, and
        ' a line break would end the script line.
        If Bname IsNot Nothing Then Bname = Bname.Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
        Dim script = "OUTPUTBLOCKHANDLE """ & Bname & """"
        Dim result As List(Of String) = RunAccore(dwgpath, script)

        ' An empty output file gives an empty list, and indexing it throws.
        Return result(0)
    End Function

    ''' <summary>
    ''' Get list of layouts in the drawing
    ''' Use Hardcoded output.json file
    ''' </summary>
    ''' <param name="dwgpath"></param>
    ''' <returns></returns>
    Public Shared Function GetLayouts(dwgpath As String) As List(Of String)
        Dim script As String =
          "OUTPUTLAYOUTS"
        Return RunAccore(dwgpath, script)
    End Function

    ''' <summary>
    ''' Get all accorepath of installed products
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function InitAllProducts() As List(Of String)
        Dim accorePaths As New List(Of String)

        Dim hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Dim keyLocation As String = "Software\Autodesk\AutoCAD\"
        Dim rootKey As Microsoft.Win32.RegistryKey = hklm.OpenSubKey(keyLocation, False)
        If rootKey IsNot Nothing Then

            Dim verNames As String() = rootKey.GetSubKeyNames()

            For Each verName As String In verNames
                ' The expected layout is Software\Autodesk\AutoCAD\<version>\<product>, opened
                ' read-only.
                Dim verKey As Microsoft.Win32.RegistryKey = rootKey.OpenSubKey(verName, False)
                If verKey IsNot Nothing Then
                    Dim prodNames As String() = verKey.GetSubKeyNames()

                    For Each prodName As String In prodNames
                        Dim prodKey As Microsoft.Win32.RegistryKey = verKey.OpenSubKey(prodName, False)

                        If prodKey IsNot Nothing Then
                            ' A product key that fails is skipped, so one bad entry does not stop
                            ' the search.
                            Try
                                Dim accorepath As String = AutoCADProduct(prodKey)
                                ' In VB, Nothing compares equal to "", so products with no path
                                ' are not added.
                                If accorepath <> "" Then accorePaths.Add(accorepath)
                            Catch ex As Exception
                            End Try
                            prodKey.Close()
                        End If
                    Next
                    verKey.Close()
                End If
            Next
            rootKey.Close()
        Else
            Console.WriteLine("Can't access HKLM registry!")
            accorePaths.Add("E:\Program Files\Autodesk\AutoCAD 2022\accoreconsole.exe")
        End If
        Return accorePaths
    End Function

    ''' <summary>
    ''' Return Accoreconsole path, Using InstallationFolder & ProductName
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <returns></returns>
    Private Shared Function AutoCADProduct(Key As Microsoft.Win32.RegistryKey) As String
        ' GetValue returns Nothing for a missing value, which compares equal to "" and gives
        ' Nothing.
        Dim keyValue As String = Key.GetValue("AcadLocation")

        If keyValue <> "" Then
            Dim instDir = keyValue

            ' A product counts only when ProductName is also present. The path is built from
            ' AcadLocation alone.
            keyValue = Key.GetValue("ProductName")
            If keyValue <> "" Then
                Dim path As String = System.IO.Path.Combine(instDir, "accoreconsole.exe")
                Return path
            End If
        End If
        Return Nothing
    End Function

End Class
