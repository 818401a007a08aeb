Imports Autodesk.AutoCAD.Runtime
Imports Microsoft.Win32

Namespace SheetSetVBDotNet
''' <summary>
''' Started by AutoCAD when the plug-in loads: asks the licence server for the licence. A is the
''' check that each run makes: licensed gives (True, False); unlicensed gives (False, True) while
''' the trial runs, 30 days from the first use recorded on this machine, and (False, False) after.
''' </summary>
Public Class StartUp_Class_1
    Implements IExtensionApplication

    Public Shared mLicense As Licensing.License
    Private Const TrialKey As String = "Software\Northwind Tools\Sheet Set Creator"
    Private Const TrialDays As Integer = 30

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        mLicense = Licensing.LicenseServer.Check("SheetSetCreator")
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    Public Shared Sub A(ByRef cfgExist As Boolean, ByRef cfgVeryified As Boolean)
        If mLicense Is Nothing Then mLicense = Licensing.LicenseServer.Check("SheetSetCreator")
        cfgExist = mLicense.IsLicensed
        cfgVeryified = False
        If cfgExist Then Return

        Dim firstUse As Date
        Using key = Registry.CurrentUser.CreateSubKey(TrialKey)
            If Not Date.TryParseExact(CStr(key.GetValue("FirstUse", "")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, firstUse) Then
                firstUse = Date.Today
                key.SetValue("FirstUse", firstUse.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
            End If
        End Using
        cfgVeryified = (Date.Today - firstUse).TotalDays <= TrialDays
    End Sub
End Class
End Namespace
