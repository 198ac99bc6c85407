Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Paths and state shared by the tests: the sample logs, the program's data folder under the tests'
''' own HOME, and a reset of the logbook, the trial and the settings before each test.
''' </summary>
Public Module TestSupport

    Public ReadOnly Property SampleLogs As String
        Get
            Dim folder = Path.GetDirectoryName(GetType(TestSupport).Assembly.Location)
            While Not Directory.Exists(Path.Combine(folder, "src")) OrElse Not Directory.Exists(Path.Combine(folder, "tests"))
                folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
            End While
            Return Path.Combine(Path.GetDirectoryName(folder), "shared", "sample-logs")
        End Get
    End Property

    Public ReadOnly Property DataFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SelneTo")
        End Get
    End Property

    Public ReadOnly Property Downloads As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        End Get
    End Property

    ''' <summary>
    ''' An empty logbook and data folder, a trial started today, default settings and no open forms.
    ''' </summary>
    Public Sub ResetState()
        Ui.CloseAll()
        If Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
        Directory.CreateDirectory(DataFolder)
        If Directory.Exists(Downloads) Then Directory.Delete(Downloads, True)
        Environment.SetEnvironmentVariable("MEDIADEVICES_ROOT", Nothing)
        TrialManager.ResetTrialToCurrentDate()
        With SelneTo.My.MySettings.Default
            .Altitude = "" : .Temperature = "" : .SpeedUnit = "" : .MapView = "" : .LastSelectedSerialNumber = ""
            .KmlViewerWindowBounds = "" : .KmlViewerUseEsri = False : .KmlViewerFullColourTrack = False
            .Save()
        End With
        Ui.Dialogs.Clear()
    End Sub

    ''' <summary>The main window, started as the program starts it.</summary>
    Public Function OpenMain() As Form1
        Return Ui.Run(Function()
                          Dim main As New Form1()
                          main.Show()
                          Return main
                      End Function)
    End Function

    ''' <summary>A copy of the sample logs (or of the named ones) in a new folder.</summary>
    Public Function CopyOfSampleLogs(ParamArray names As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "selneto-logs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each file In Directory.GetFiles(SampleLogs, "*.log")
            If names.Length = 0 OrElse names.Contains(Path.GetFileName(file)) Then IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Return folder
    End Function

    ''' <summary>Imports the sample logs into the data folder and cleans, as Add Log Files does.</summary>
    Public Function ImportSamples() As DatabaseHelper
        Dim db As New DatabaseHelper()
        Dim scanner As New LogFileScanner(db)
        For Each file In Directory.GetFiles(SampleLogs, "*.log")
            IO.File.Copy(file, Path.Combine(DataFolder, Path.GetFileName(file)), True)
        Next
        scanner.ScanFolder(DataFolder, Nothing)
        db.CleanInvalidData()
        Return db
    End Function

    ''' <summary>A private field or property of the program, for what no control shows.</summary>
    Public Function Peek(Of T)(target As Object, name As String) As T
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        Dim field = target.GetType().GetField(name, flags)
        If field IsNot Nothing Then Return CType(field.GetValue(target), T)
        Return CType(target.GetType().GetProperty(name, flags).GetValue(target), T)
    End Function

    ''' <summary>
    ''' A folder on PATH with an xdg-open that records what the program hands to the desktop.
    ''' </summary>
    Public Function FakeDesktop() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "selneto-desktop-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim log = Path.Combine(folder, "opened.txt")
        Dim script = Path.Combine(folder, "xdg-open")
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & log & "'" & vbLf)
        Process.Start("chmod", "+x '" & script & "'").WaitForExit()
        Dim others = Environment.GetEnvironmentVariable("PATH").Split(":"c).Where(Function(p) Not p.Contains("selneto-desktop-"))
        Environment.SetEnvironmentVariable("PATH", String.Join(":", {folder}.Concat(others)))
        Return log
    End Function

    ''' <summary>
    ''' What the program handed to the desktop or, where Mono's shell execute does not reach xdg-open
    ''' (Debian's Mono 6.8 does not), the error dialog the program showed for it.
    ''' </summary>
    Public Function DesktopHandOff(opened As String, errorCaption As String) As String
        Dim until = DateTime.Now.AddSeconds(10)
        While Not IO.File.Exists(opened) AndAlso Not Ui.Dialogs.Any(Function(d) d.StartsWith(errorCaption)) AndAlso DateTime.Now < until
            Thread.Sleep(50)
        End While
        If IO.File.Exists(opened) Then Return IO.File.ReadAllText(opened).Trim()
        Return Ui.Dialogs.First(Function(d) d.StartsWith(errorCaption))
    End Function
End Module
