''' <summary>
''' Holds the chosen altitude, speed and temperature units plus the last folder path, and persists
''' them as key=value lines in config.txt. Save writes the four lines with the enum values by name.
''' Load starts from defaults and overwrites each property whose key it recognises, so missing,
''' unknown or unparsable lines keep the defaults. A missing or unreadable file makes Load return
''' defaults, while Save logs and then rethrows.
''' </summary>
Public Enum AltitudeUnit
    Meters
    Feet
End Enum

Public Enum SpeedUnit
    MetersPerSecond
    FeetPerMinute
End Enum

Public Enum TemperatureUnit
    Celsius
    Fahrenheit
End Enum

Public Class UserSettings
    Public Property Altitude As AltitudeUnit
    Public Property Speed As SpeedUnit
    Public Property Temperature As TemperatureUnit
    Public Property LastFolderPath As String

    ' Default constructor
    Public Sub New()
        ' These are also the values Load leaves in place for any key that is absent from the file.
        Altitude = AltitudeUnit.Meters
        Speed = SpeedUnit.MetersPerSecond
        Temperature = TemperatureUnit.Celsius
        LastFolderPath = ""
    End Sub

    ' Save settings to file
    Public Sub Save()
        Try
            Console.WriteLine($"UserSettings.Save: About to save settings to: {FilePath}")
            Console.WriteLine($"UserSettings.Save: Current settings - Altitude: {Altitude}, Speed: {Speed}, Temperature: {Temperature}, LastFolderPath: {LastFolderPath}")

            ' Enums are written by name, for example "Speed=FeetPerMinute", which is the form
            ' Enum.TryParse reads back in Load.
            Dim lines As New List(Of String) From {
                $"Altitude={Altitude}",
                $"Speed={Speed}",
                $"Temperature={Temperature}",
                $"LastFolderPath={LastFolderPath}"
            }
            ' WriteAllLines replaces the whole file on every save, so nothing from an earlier file
            ' survives.
            System.IO.File.WriteAllLines(FilePath, lines)

            Console.WriteLine($"UserSettings.Save: Settings saved successfully to: {FilePath}")
            Console.WriteLine($"UserSettings.Save: File now exists: {System.IO.File.Exists(FilePath)}")
        Catch ex As Exception
            Console.WriteLine($"UserSettings.Save: Error saving settings: {ex.Message}")
            ' The error is rethrown after logging, so callers learn that the settings were not
            ' written.
            Throw
        End Try
    End Sub

    ' Load settings from file
    Public Shared Function Load() As UserSettings
        Console.WriteLine($"UserSettings.Load: Checking for settings file at: {FilePath}")

        If Not System.IO.File.Exists(FilePath) Then
            Console.WriteLine($"UserSettings.Load: Settings file not found, returning default settings.")
            Return New UserSettings()
        End If

        Try
            Console.WriteLine($"UserSettings.Load: Settings file found, attempting to load...")
            Dim settings As New UserSettings()
            Dim lines = System.IO.File.ReadAllLines(FilePath)

            For Each line In lines
                ' A limit of 2 splits only at the first '=', so "LastFolderPath=C:\a=b" gives the
                ' value "C:\a=b". Lines with no '=' give one part and are skipped.
                Dim parts = line.Split({"="c}, 2)
                If parts.Length = 2 Then
                    Dim key = parts(0).Trim()
                    ' Trimming drops leading and trailing spaces from the value, including any
                    ' that belong to a folder path.
                    Dim value = parts(1).Trim()

                    Select Case key
                        ' NameOf yields the same key strings that Save writes. When a key appears
                        ' twice, the later line wins.
                        Case NameOf(Altitude)
                            ' TryParse also accepts numeric text, so "1" gives Feet. On failure
                            ' the result becomes the enum's zero value, Meters, which is the same
                            ' as the default.
                            If [Enum].TryParse(value, settings.Altitude) Then
                                Console.WriteLine($"UserSettings.Load: Loaded Altitude = {settings.Altitude}")
                            End If
                        Case NameOf(Speed)
                            If [Enum].TryParse(value, settings.Speed) Then
                                Console.WriteLine($"UserSettings.Load: Loaded Speed = {settings.Speed}")
                            End If
                        Case NameOf(Temperature)
                            If [Enum].TryParse(value, settings.Temperature) Then
                                Console.WriteLine($"UserSettings.Load: Loaded Temperature = {settings.Temperature}")
                            End If
                        Case NameOf(LastFolderPath)
                            settings.LastFolderPath = value
                            Console.WriteLine($"UserSettings.Load: Loaded LastFolderPath = {settings.LastFolderPath}")
                    End Select
                End If
            Next

            Console.WriteLine($"UserSettings.Load: Successfully loaded settings - Altitude: {settings.Altitude}, Speed: {settings.Speed}, Temperature: {settings.Temperature}, LastFolderPath: {settings.LastFolderPath}")
            Return settings
        Catch ex As Exception
            Console.WriteLine($"Error loading settings: {ex.Message}")
            Return New UserSettings()
        End Try
    End Function

    ''' <summary>
    ''' The file sits in the application's base directory, so every user of that install reads and
    ''' writes the same file.
    ''' </summary>
    Private Shared ReadOnly FilePath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.txt")
End Class
