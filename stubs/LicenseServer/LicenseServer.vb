' Stand-in for the maker's licence server, which is not to be had here: it refuses every activation,
' whatever the e-mail, product key or product.
Namespace SelteRenLicenseServer
    Public NotInheritable Class LicenseServer
        Public Shared Function Activate(product As String, email As String, productKey As String, ByRef message As String) As Boolean
            message = "The licence server refused the activation of " & product & " for " & email & "."
            Return False
        End Function
    End Class
End Namespace
