Imports System.IO

Public Class LicenseStorage

    ''' <summary>
    ''' Set once in the constructor; RegistrationForm rebuilds the same path by hand when clearing,
    ''' so both must change together.
    ''' </summary>
    Private ReadOnly LICENSE_FILE As String

    Public Sub New()
        Dim appDataPath As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "SelneTo")

        ' Creating the folder here lets SaveLicense write without checking for it.
        If Not Directory.Exists(appDataPath) Then
            Directory.CreateDirectory(appDataPath)
        End If

        LICENSE_FILE = Path.Combine(appDataPath, "license.key")
    End Sub

    Public Sub SaveLicense(licenseKey As String)
        Try
            File.WriteAllText(LICENSE_FILE, licenseKey)
        Catch ex As Exception
            ' Wraps any write failure with the cause as InnerException.
            Throw New Exception("Failed to save license key", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trims the key and maps a missing or unreadable file to an empty string, so callers test only
    ''' for empty.
    ''' </summary>
    Public Function LoadLicense() As String
        Try
            If File.Exists(LICENSE_FILE) Then
                Return File.ReadAllText(LICENSE_FILE).Trim()
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    Public Function IsLicensed() As Boolean
        Dim licenseKey As String = LoadLicense()

        If String.IsNullOrEmpty(licenseKey) Then
            Return False
        End If

        Dim manager As New SimpleLicenseManager()
        Return manager.ValidateLicenseKey(licenseKey)
    End Function

End Class
