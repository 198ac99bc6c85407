Imports System.Management
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Runs a 60-day trial tied to this machine. The start date, its hash and the machine id live under
''' HKCU\SOFTWARE\SelneTo, with the start date copied into My.Settings as a backup.
''' </summary>
Public Class TrialManager
    Private Const TRIAL_DURATION_DAYS As Integer = 60
    Private Const REGISTRY_KEY As String = "SOFTWARE\SelneTo"
    Private Const TRIAL_START_KEY As String = "TrialStartDate"
    Private Const TRIAL_HASH_KEY As String = "TrialHash"
    Private Const MACHINE_ID_KEY As String = "MachineID"

    ' Initialize trial on first run
    Public Shared Function InitializeTrial() As Boolean
        Try
            ' Check if trial already exists in registry
            Dim existingStartDate As String = GetTrialStartDateFromRegistry()

            If String.IsNullOrEmpty(existingStartDate) Then
                ' First run - create new trial in registry
                Dim newStartDate As String = DateTime.Now.ToString("yyyy-MM-dd")
                Dim machineId As String = GetMachineId()
                Dim trialHash As String = GenerateTrialHash(newStartDate, machineId)

                ' Store in registry
                SetRegistryValue(TRIAL_START_KEY, newStartDate)
                SetRegistryValue(TRIAL_HASH_KEY, trialHash)
                ' SetRegistryValue swallows failures. If any value is missing, the next
                ' VerifyTrialIntegrity returns False and the trial is reset.
                SetRegistryValue(MACHINE_ID_KEY, machineId)

                ' Also store in settings as backup
                My.Settings.TrialStartDate = newStartDate
                My.Settings.Save()

                ' True means a new trial was started on this call. False means an existing trial
                ' was found.
                Return True
            Else
                ' Trial already exists - verify integrity
                If Not VerifyTrialIntegrity() Then
                    ' Trial is corrupted - reset it
                    ResetTrial()
                    ' ResetTrial has deleted the values, so this call takes the first-run branch
                    ' and starts a new trial dated today.
                    Return InitializeTrial()
                End If

                ' Update settings with registry value
                My.Settings.TrialStartDate = existingStartDate
                My.Settings.Save()
                Return False
            End If
        Catch ex As Exception
            ' Fallback to settings-only approach if registry fails
            Return InitializeTrialFallback()
        End Try
    End Function

    ' Get trial start date from registry
    Private Shared Function GetTrialStartDateFromRegistry() As String
        Try
            Return GetRegistryValue(TRIAL_START_KEY)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Get trial start date (tries registry first, then settings)
    Private Shared Function GetTrialStartDate() As DateTime?
        Try
            Dim startDateString As String = GetTrialStartDateFromRegistry()

            ' The registry wins. Settings are read only when the registry value is absent or
            ' empty.
            If String.IsNullOrEmpty(startDateString) Then
                ' Try settings as fallback
                startDateString = My.Settings.TrialStartDate
            End If

            If String.IsNullOrEmpty(startDateString) Then
                Return Nothing
            End If

            Dim startDate As DateTime
            ' An unparseable string yields Nothing, which IsTrialExpired treats as expired.
            If DateTime.TryParse(startDateString, startDate) Then
                Return startDate
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Get unique machine identifier
    Private Shared Function GetMachineId() As String
        ' Joins the first CPU id, baseboard serial and BIOS serial, then hashes them. The result
        ' must stay stable between runs, because it is compared with the stored id.
        Try
            ' Use multiple hardware identifiers for uniqueness
            Dim machineId As String = ""

            ' Try to get CPU ID
            Using searcher As New ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
                For Each obj As ManagementObject In searcher.Get()
                    ' A null property throws here. The catch then replaces the whole id with the
                    ' name-based one instead of skipping just this part.
                    machineId += obj("ProcessorId").ToString()
                    ' Only the first instance is used, so machines with several processors still
                    ' give one value.
                    Exit For
                Next
            End Using

            ' Try to get motherboard serial
            Using searcher As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard")
                For Each obj As ManagementObject In searcher.Get()
                    machineId += obj("SerialNumber").ToString()
                    Exit For
                Next
            End Using

            ' Try to get BIOS serial
            Using searcher As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BIOS")
                For Each obj As ManagementObject In searcher.Get()
                    machineId += obj("SerialNumber").ToString()
                    Exit For
                Next
            End Using

            Return HashString(machineId)
        Catch ex As Exception
            ' Fallback to username + machine name
            Return HashString(Environment.MachineName & Environment.UserName)
        End Try
    End Function

    ' Generate trial hash for integrity verification
    Private Shared Function GenerateTrialHash(startDate As String, machineId As String) As String
        Try
            ' For example "yyyy-MM-dd|id|60". Because the duration is included, changing
            ' TRIAL_DURATION_DAYS invalidates every stored hash, and the next start resets the
            ' trial.
            Dim combined As String = startDate & "|" & machineId & "|" & TRIAL_DURATION_DAYS.ToString()
            Return HashString(combined)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Verify trial integrity (prevent tampering)
    Private Shared Function VerifyTrialIntegrity() As Boolean
        Try
            Dim startDate As String = GetTrialStartDateFromRegistry()
            Dim storedHash As String = GetRegistryValue(TRIAL_HASH_KEY)
            Dim storedMachineId As String = GetRegistryValue(MACHINE_ID_KEY)

            ' Any missing value counts as a failed check, and the caller resets the trial.
            If String.IsNullOrEmpty(startDate) OrElse String.IsNullOrEmpty(storedHash) OrElse
               String.IsNullOrEmpty(storedMachineId) Then
                Return False
            End If

            ' Check if machine ID matches
            Dim currentMachineId As String = GetMachineId()
            ' A different hardware id, or a switch to the name-based fallback, fails the check.
            If storedMachineId <> currentMachineId Then
                Return False
            End If

            ' Verify hash
            Dim expectedHash As String = GenerateTrialHash(startDate, currentMachineId)
            Return storedHash = expectedHash
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Hash a string using SHA256
    Private Shared Function HashString(input As String) As String
        Try
            Using sha256 As SHA256 = SHA256.Create()
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(input)
                Dim hash As Byte() = sha256.ComputeHash(bytes)
                ' SHA-256 gives 32 bytes, which is always 44 Base64 characters.
                Return Convert.ToBase64String(hash)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Registry helper methods
    Private Shared Sub SetRegistryValue(keyName As String, value As String)
        Try
            ' CreateSubKey opens the key or creates it. Being under CurrentUser, it is per user.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(REGISTRY_KEY)
                key.SetValue(keyName, value)
            End Using
        Catch ex As Exception
            ' Silently fail - we'll use settings as fallback
        End Try
    End Sub

    Private Shared Function GetRegistryValue(keyName As String) As String
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(REGISTRY_KEY)
                If key IsNot Nothing Then
                    Dim value As Object = key.GetValue(keyName)
                    If value IsNot Nothing Then
                        Return value.ToString()
                    End If
                End If
            End Using
            ' Nothing means either the key or the value does not exist.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Reset trial (for testing or if corrupted)
    Private Shared Sub ResetTrial()
        Try
            ' The key must be opened writable for DeleteValue. Passing False means absent values
            ' do not throw.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(REGISTRY_KEY, True)
                If key IsNot Nothing Then
                    key.DeleteValue(TRIAL_START_KEY, False)
                    key.DeleteValue(TRIAL_HASH_KEY, False)
                    key.DeleteValue(MACHINE_ID_KEY, False)
                End If
            End Using

            ' Also clear settings
            My.Settings.TrialStartDate = ""
            My.Settings.Save()
        Catch ex As Exception
            ' Silently fail
        End Try
    End Sub

    ' Fallback initialization (settings-only)
    Private Shared Function InitializeTrialFallback() As Boolean
        Try
            ' Touches settings only. True only when a new start date was recorded here.
            If String.IsNullOrEmpty(My.Settings.TrialStartDate) Then
                My.Settings.TrialStartDate = DateTime.Now.ToString("yyyy-MM-dd")
                My.Settings.Save()
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Get trial days remaining
    Public Shared Function GetDaysRemaining() As Integer?
        Try
            Dim startDate As DateTime? = GetTrialStartDate()
            If Not startDate.HasValue Then
                Return Nothing
            End If

            Dim expiryDate As DateTime = startDate.Value.AddDays(TRIAL_DURATION_DAYS)
            ' The start has no time of day, so it parses as midnight. On the first day at 10:00
            ' there are 59 days 14 hours left, and Days truncates that to 59.
            Dim daysRemaining As Integer = (expiryDate - DateTime.Now).Days
            ' Clamped so callers never see a negative count.
            Return Math.Max(0, daysRemaining)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Check if trial has expired
    Public Shared Function IsTrialExpired() As Boolean
        Try
            Dim daysRemaining As Integer? = GetDaysRemaining()
            ' An unknown start date counts as expired.
            Return Not daysRemaining.HasValue OrElse daysRemaining.Value <= 0
        Catch ex As Exception
            Return True ' Assume expired on error
        End Try
    End Function

    ' Get trial status for display
    Public Shared Function GetTrialStatusText() As String
        Try
            ' Check if software is licensed first
            Dim licenseChecker As New LicenseStorage()
            If licenseChecker.IsLicensed() Then
                Return "Licensed"
            End If

            Dim daysRemaining As Integer? = GetDaysRemaining()
            If Not daysRemaining.HasValue Then
                Return "Trial Error"
            End If

            If daysRemaining.Value <= 0 Then
                Return "Trial Expired"
            Else
                Return $"Trial - {daysRemaining.Value} days remaining"
            End If
        Catch ex As Exception
            ' On any error, return unknown status
            Return "Trial Error"
        End Try
    End Function

    ' Get trial expiry date
    Public Shared Function GetTrialExpiryDate() As DateTime?
        Try
            Dim startDate As DateTime? = GetTrialStartDate()
            If Not startDate.HasValue Then
                Return Nothing
            End If
            ' Midnight of the start date plus 60 days.
            Return startDate.Value.AddDays(TRIAL_DURATION_DAYS)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' ===== TESTING METHODS =====
    ' These methods allow you to manipulate the trial for testing purposes
    ' WARNING: Only use these for testing, not in production!

    ' Set trial start date (for testing)
    Public Shared Sub SetTrialStartDateForTesting(startDate As DateTime)
        Try
            ' The time of day is dropped, matching what InitializeTrial stores.
            Dim newStartDate As String = startDate.ToString("yyyy-MM-dd")
            Dim machineId As String = GetMachineId()
            ' The hash is recomputed for this machine, so the moved date passes
            ' VerifyTrialIntegrity.
            Dim trialHash As String = GenerateTrialHash(newStartDate, machineId)

            ' Store in registry
            SetRegistryValue(TRIAL_START_KEY, newStartDate)
            SetRegistryValue(TRIAL_HASH_KEY, trialHash)
            SetRegistryValue(MACHINE_ID_KEY, machineId)

            ' Also store in settings as backup
            My.Settings.TrialStartDate = newStartDate
            My.Settings.Save()
        Catch ex As Exception
            ' Silently fail
        End Try
    End Sub

    ' Reset trial to current date (for testing)
    Public Shared Sub ResetTrialToCurrentDate()
        SetTrialStartDateForTesting(DateTime.Now)
    End Sub

    ' Set trial to expire in specific number of days (for testing)
    Public Shared Sub SetTrialToExpireInDays(daysUntilExpiry As Integer)
        Dim expiryDate As DateTime = DateTime.Now.AddDays(daysUntilExpiry)
        ' For 7, the start is now minus 53 days. Because of the 60-day duration, the start is
        ' always placed daysUntilExpiry minus 60 days from now.
        SetTrialStartDateForTesting(expiryDate.AddDays(-TRIAL_DURATION_DAYS))
    End Sub

    ' Set trial to expired (for testing)
    Public Shared Sub SetTrialToExpired()
        ' The start becomes 61 days ago, so GetDaysRemaining clamps to 0.
        SetTrialToExpireInDays(-1) ' Expired yesterday
    End Sub
End Class
