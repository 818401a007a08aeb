' Stand-in for the licence server that the sheet set creator asks at start-up. It always refuses:
' the product is not licensed and has no purchase trial, so the creator runs in its own trial.
Namespace Licensing
    Public Class License
        Public ReadOnly Property IsLicensed As Boolean
        Public ReadOnly Property IsPurchaseTrial As Boolean
    End Class

    Public NotInheritable Class LicenseServer
        Public Shared Function Check(productId As String) As License
            Return New License()
        End Function
    End Class
End Namespace
