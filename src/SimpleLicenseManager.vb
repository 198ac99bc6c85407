''' <summary>
''' Builds and checks license keys shaped name-hash, where the hash comes from the name joined to a
''' fixed secret. Validation splits on dashes, recomputes the hash from the first part and compares
''' it with the second; later parts are ignored, and a null key or any exception yields False. The
''' hash multiplies by 33 and adds each character code, modulo 2147483647, so a one-character input
''' "A" gives 65, formatted "00000041".
''' </summary>
Public Class SimpleLicenseManager

    Private Const SECRET_KEY As String = "YOUR_SECRET_KEY"

    Public Function GenerateLicenseKey(customerName As String) As String
        Dim plainKey As String = $"{customerName}-{SECRET_KEY}"
        Dim hash As String = ComputeSimpleHash(plainKey)

        Return FormatLicenseKey(hash, customerName)
    End Function

    Public Function ValidateLicenseKey(licenseKey As String) As Boolean
        Try
            Dim parts As String() = licenseKey.Split("-")

            If parts.Length < 2 Then
                Return False
            End If

            Dim customerName As String = parts(0)
            Dim providedHash As String = parts(1)
            Dim plainKey As String = $"{customerName}-{SECRET_KEY}"
            Dim expectedHash As String = ComputeSimpleHash(plainKey)

            Return providedHash = expectedHash
        Catch
            Return False
        End Try
    End Function

    Private Function ComputeSimpleHash(input As String) As String
        Dim hash As Long = 0

        For Each character As Char In input
            hash = ((hash << 5) + hash + Asc(character)) Mod 2147483647
        Next

        Return Math.Abs(hash).ToString("X8")
    End Function

    Private Function FormatLicenseKey(hash As String, customerName As String) As String
        Return $"{customerName}-{hash}"
    End Function

End Class
