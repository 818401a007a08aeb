' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime and Autodesk.AutoCAD.Geometry namespaces:
' only the members that the plug-ins call. The console stand-in (stubs/AcCoreConsole) reads the
' command attributes and starts the extension applications.
Namespace Autodesk.AutoCAD.Runtime
    Public Enum ErrorStatus
        OK = 0
        KeyNotFound = 4
        NullObjectId = 5
        InvalidInput = 8
        FileAccessErr = 11
        DuplicateRecordName = 94
        InvalidDwgVersion = 112
    End Enum

    ''' <summary>The exception that AutoCAD throws, with its ErrorStatus.</summary>
    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            MyClass.New(status, status.ToString)
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
        Public Sub New(message As String)
            MyClass.New(ErrorStatus.InvalidInput, message)
        End Sub
    End Class

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    ''' <summary>A plug-in class that the host starts when it loads the plug-in.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure
End Namespace
