Imports System.Drawing
Imports System.Runtime.CompilerServices

Namespace SelteRenCommons_License.SelteRen
    Public NotInheritable Class SelteRen_License
        ''' <summary>
        ''' Validates a licence: the offline licence is encrypted and has no decoder here, so it
        ''' confirms nothing; online activation sends the e-mail and product key to the licence server.
        ''' </summary>
        Public Shared Function Validate(product As String, email As String, productKey As String, encryptedOfflineLicense As String, ByRef message As String) As Boolean
            message = If(String.IsNullOrEmpty(encryptedOfflineLicense), "", "The offline licence cannot be read. ")
            If String.IsNullOrEmpty(email) OrElse String.IsNullOrEmpty(productKey) Then
                message &= "No activation e-mail and product key are set."
                Return False
            End If
            Dim answer As String = ""
            Dim activated = SelteRenLicenseServer.LicenseServer.Activate(product, email, productKey, answer)
            message &= answer
            Return activated
        End Function
    End Class

    Public Module SelteRen_DotNetExtensions
        ''' <summary>Rounds to the nearest multiple of stepValue: RoundTo(12.34, 0.1) = 12.3.</summary>
        <Extension()>
        Public Function RoundTo(value As Double, stepValue As Double) As Double
            Return Math.Round(value / stepValue) * stepValue
        End Function
    End Module

    Public NotInheritable Class SelteRen_DotNetFunctions
        ''' <summary>Replaces the caller's bitmap by a copy drawn at the given size.</summary>
        Public Shared Sub ResizeBitmap(ByRef bitmap As Bitmap, width As Integer, height As Integer)
            Dim resized As New Bitmap(width, height)
            Using g = Graphics.FromImage(resized)
                g.DrawImage(bitmap, 0, 0, width, height)
            End Using
            bitmap.Dispose()
            bitmap = resized
        End Sub
    End Class
End Namespace
