' Stand-in for the MediaDevices library (MTP devices such as the DBI3 instrument), which no
' registry serves. The devices are the subfolders of the folder named by the environment variable
' MEDIADEVICES_ROOT; a subfolder's name is that device's friendly name. Device paths are '\'
' separated, empty parts are ignored, and they resolve inside the device's folder. Without the
' variable there are no devices.
Imports System.IO

Namespace MediaDevices

    Public Class MediaDevice
        Private ReadOnly rootFolder As String
        Private connected As Boolean

        Private Sub New(folder As String)
            rootFolder = folder
            FriendlyName = Path.GetFileName(folder)
        End Sub

        Public ReadOnly Property FriendlyName As String

        Public Shared Function GetDevices() As IEnumerable(Of MediaDevice)
            Dim root = Environment.GetEnvironmentVariable("MEDIADEVICES_ROOT")
            If String.IsNullOrEmpty(root) OrElse Not Directory.Exists(root) Then Return New List(Of MediaDevice)()
            Return Directory.GetDirectories(root).OrderBy(Function(d) d).Select(Function(d) New MediaDevice(d)).ToList()
        End Function

        Public Sub Connect()
            connected = True
        End Sub

        Public Sub Disconnect()
            connected = False
        End Sub

        Public Function DirectoryExists(devicePath As String) As Boolean
            Return Directory.Exists(Resolve(devicePath))
        End Function

        ''' <summary>
        ''' Device paths of the files directly in the folder, '\' separated like the folder path.
        ''' </summary>
        Public Function EnumerateFiles(devicePath As String) As IEnumerable(Of String)
            Dim folder = Resolve(devicePath)
            Dim parts = SplitPath(devicePath)
            Return Directory.GetFiles(folder).OrderBy(Function(f) f).
                Select(Function(f) "\" & String.Join("\", parts.Concat({Path.GetFileName(f)}))).ToList()
        End Function

        Public Sub DownloadFile(sourcePath As String, destinationPath As String)
            Using source = File.OpenRead(Resolve(sourcePath)), target = File.Create(destinationPath)
                source.CopyTo(target)
            End Using
        End Sub

        Private Shared Function SplitPath(devicePath As String) As String()
            Return devicePath.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Private Function Resolve(devicePath As String) As String
            If Not connected Then Throw New InvalidOperationException("The device is not connected.")
            Return SplitPath(devicePath).Aggregate(rootFolder, Function(folder, part) Path.Combine(folder, part))
        End Function
    End Class

End Namespace
