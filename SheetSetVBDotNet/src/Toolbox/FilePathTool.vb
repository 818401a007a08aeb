Namespace Toolbox
Public Class FilePathTool
    Public Enum RelativePathFormat
        ''' <summary>.\sub\file.dwg</summary>
        Dot
    End Enum

    ''' <summary>
    ''' The path of filePath relative to the folder of basePath (a file), with "\" separators, such as
    ''' "..\Xrefs\Base.dwg". A path on another drive or share is returned unchanged.
    ''' </summary>
    Public Shared Function FixPath2Relative(filePath As String, basePath As String, format As RelativePathFormat) As String
        Dim target = filePath.Replace("\", "/").Split("/"c)
        Dim baseFolder = basePath.Replace("\", "/").Split("/"c)
        baseFolder = baseFolder.Take(baseFolder.Length - 1).ToArray()
        Dim common = 0
        Do While common < Math.Min(target.Length - 1, baseFolder.Length) AndAlso String.Equals(target(common), baseFolder(common), StringComparison.OrdinalIgnoreCase)
            common += 1
        Loop
        If common = 0 Then Return filePath
        Dim parts = Enumerable.Repeat("..", baseFolder.Length - common).Concat(target.Skip(common))
        Dim relative = String.Join("\", parts)
        If format = RelativePathFormat.Dot AndAlso Not relative.StartsWith("..") Then relative = ".\" & relative
        Return relative
    End Function
End Class
End Namespace
