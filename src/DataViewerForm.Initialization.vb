' Sets up the data viewer's toolbar and chart-scroll panels and loads settings when the form is
' built, but waits for the embedded WebView2 map to finish starting before loading any data. Once
' WebView2 is ready, map tile requests to OpenStreetMap get a custom user agent and Referer
' header. The viewer then fetches the imported files for the same device serial number, finds the
' open file by name, sets the navigation buttons and fills the grid in virtual mode. The file
' list, current index and data point list are form fields, so the index must be found before
' SetupNavigation and LoadData use it.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms.DataVisualization.Charting
Imports Microsoft.Web.WebView2.Core

Partial Public Class DataViewerForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Set as the Referer header on every intercepted OpenStreetMap tile request in
	''' ConfigureCoreWebView2ForOsm.
	''' </summary>
	Private Const OsmTileReferer As String = "https://selneto.example/"


	#Region "Form Mode Setting and Navigation Enabling"

	Private isLoaded As Boolean = False
	Private isProgrammaticSelection As Boolean = False
	''' <summary>
	''' Starts as Temperature; only the field initializer sets it here.
	''' </summary>
	Private secondaryYAxisMode As SecondaryYAxisModes = SecondaryYAxisModes.Temperature

	''' <summary>
	''' Stores the file id, name, helper and serial number first, because the data load triggered
	''' later by WebView2 initialization reads these fields. LoadSettings runs before
	''' ApplyDataViewerLayout.
	''' </summary>
	Public Sub New(ByVal fileId As Long, ByVal fileName As String, ByVal databaseHelper As DatabaseHelper, ByVal deviceSerialNumber As String)
		InitializeComponent()
		logFileId = fileId
		Me.fileName = fileName
		dbHelper = databaseHelper
		currentDeviceSerialNumber = deviceSerialNumber
		Me.Text = $"Data Viewer - {fileName}"
		Me.MinimumSize = New Size(800, 600)

		chartToolbarFlowPanel = New FlowLayoutPanel()
		chartToolbarFlowPanel.Name = "controlsFlowPanel"
		chartToolbarFlowPanel.FlowDirection = FlowDirection.TopDown
		chartToolbarFlowPanel.WrapContents = False
		chartToolbarFlowPanel.AutoSize = False
		chartToolbarFlowPanel.AutoScroll = True
		' With top-down flow and no wrapping, only vertical scrolling is allowed.
		chartToolbarFlowPanel.HorizontalScroll.Enabled = False
		chartToolbarFlowPanel.Padding = New Padding(4, 6, 4, 8)
		chartToolbarFlowPanel.Margin = Padding.Empty

		chartScrollHostPanel = New Panel()
		chartScrollHostPanel.Name = "chartScrollHostPanel"
		chartScrollHostPanel.Dock = DockStyle.Bottom
		' The scroll host starts hidden with zero height, so it takes no space until something
		' here or elsewhere resizes and shows it.
		chartScrollHostPanel.Height = 0
		chartScrollHostPanel.Visible = False
		chartScrollHostPanel.Margin = Padding.Empty
		chartScrollHostPanel.Padding = New Padding(12, 6, 12, 6)
		chartScrollHostPanel.BackColor = Color.FromArgb(248, 249, 251)
		EnsureChartAreaHostStructure()
		chartAltitude.Dock = DockStyle.Fill

		LoadSettings()
		ApplyDataViewerLayout()
	End Sub

	Private Sub DataViewerForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
	End Sub

	''' <summary>
	''' If initialization fails, the handler reports the error and returns before the navigation
	''' handler is attached or any data is loaded, so the grid and navigation stay empty.
	''' </summary>
	Private Sub WebView2_InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
		If Not e.IsSuccess Then
			Dim errorMessage = "An unknown error occurred."
			If e.InitializationException IsNot Nothing Then
				errorMessage = e.InitializationException.Message
			End If
			MessageBox.Show($"WebView2 could not be initialized. Is the WebView2 runtime installed? Error: {errorMessage}", "Map Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return
		End If

		AddHandler webView2Map.NavigationCompleted, AddressOf WebView2_NavigationCompleted
		ConfigureCoreWebView2ForOsm(webView2Map.CoreWebView2)

		' All loading runs inside Invoke on the form's thread, and any exception from it is shown
		' in a message box instead of escaping the handler.
		Me.Invoke(Sub()
					  Try
						  Console.WriteLine("=== DataViewer Debug ===")
						  Console.WriteLine($"Current device serial number: {currentDeviceSerialNumber}")

						  If dbHelper Is Nothing Then
							  MessageBox.Show("Database helper is null. Cannot load data.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
							  Return
						  End If

						  allLogFiles = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber)
						  Console.WriteLine($"Files loaded for device {currentDeviceSerialNumber}: {If(allLogFiles IsNot Nothing, allLogFiles.Count, 0)}")

						  ' A null result becomes an empty list. With zero files the index is 0,
						  ' so the label reads "File 1 of 0" and both buttons are disabled.
						  If allLogFiles Is Nothing Then allLogFiles = New List(Of LogFileInfo)()
						  For Each file In allLogFiles
							  Console.WriteLine($"  - {file.FileName} (SN: {file.SerialNumber})")
						  Next

						  ' This must run before SetupNavigation, which reads currentFileIndex to
						  ' build the label and set the buttons.
						  currentFileIndex = FindCurrentFileIndex()
						  Console.WriteLine($"Current file index: {currentFileIndex}")
						  Console.WriteLine("=== End DataViewer Debug ===")
						  SetupNavigation()
						  LoadData()
						  UpdateColumnHeaders()
					  Catch ex As Exception
						  MessageBox.Show($"Error during data initialization: {ex.Message}", "Initialization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
					  End Try
				  End Sub)
	End Sub

	Private Sub ConfigureCoreWebView2ForOsm(core As CoreWebView2)
		Dim appVer = Assembly.GetExecutingAssembly().GetName().Version
		' If the assembly has no version, the user-agent token becomes "0".
		Dim verToken = If(appVer IsNot Nothing, appVer.ToString(), "0")
		core.Settings.UserAgent = $"SelneTo/{verToken} (Windows; SelneTo; WebView2; contact via app publisher)"
		' Two filters cover the bare tile host and any subdomain. The handler checks the URI again
		' and only sets the Referer on matching requests.
		core.AddWebResourceRequestedFilter("https://tile.openstreetmap.org/*", CoreWebView2WebResourceContext.All)
		core.AddWebResourceRequestedFilter("https://*.tile.openstreetmap.org/*", CoreWebView2WebResourceContext.All)
		AddHandler core.WebResourceRequested,
			Sub(sender As Object, e As CoreWebView2WebResourceRequestedEventArgs)
				Dim uri = e.Request.Uri
				If uri.StartsWith("https://tile.openstreetmap.org/", StringComparison.OrdinalIgnoreCase) OrElse
				   uri.IndexOf(".tile.openstreetmap.org/", StringComparison.OrdinalIgnoreCase) >= 0 Then
					e.Request.Headers.SetHeader("Referer", OsmTileReferer)
				End If
			End Sub
	End Sub

	''' <summary>
	''' Compares names with VB equality and falls back to 0 when there is no list or no match. For
	''' example, with three files where the second matches, it returns 1, giving "File 2 of 3" with
	''' both buttons enabled.
	''' </summary>
	Private Function FindCurrentFileIndex() As Integer
		If allLogFiles Is Nothing OrElse allLogFiles.Count = 0 Then Return 0
		For i As Integer = 0 To allLogFiles.Count - 1
			If allLogFiles(i).FileName = fileName Then Return i
		Next
		Return 0
	End Function

	Private Sub SetupNavigation()
		If allLogFiles Is Nothing Then
			lblFileInfo.Text = "File 1 of 1"
			btnPrevious.Enabled = False
			btnNext.Enabled = False
			Return
		End If
		lblFileInfo.Text = $"File {currentFileIndex + 1} of {allLogFiles.Count}"
		btnPrevious.Enabled = currentFileIndex > 0
		btnNext.Enabled = currentFileIndex < allLogFiles.Count - 1
	End Sub

	Private Sub LoadData()
		' Removing the handler before adding it keeps exactly one subscription, however often
		' LoadData runs.
		RemoveHandler dgvData.SelectionChanged, AddressOf DataGrid_SelectionChanged
		AddHandler dgvData.SelectionChanged, AddressOf DataGrid_SelectionChanged
		LoadDataForFile(logFileId)
	End Sub

	Private Sub UpdateColumnHeaders()
		If dgvData Is Nothing Then Return
		If dgvData.Columns.Contains("colTime") Then dgvData.Columns("colTime").HeaderText = "Time"
		If dgvData.Columns.Contains("colAltitude") Then dgvData.Columns("colAltitude").HeaderText = $"Altitude ({GetAltitudeUnit()})"
		If dgvData.Columns.Contains("colRateOfClimb") Then dgvData.Columns("colRateOfClimb").HeaderText = $"ROC ({GetROCUnit()})"
		If dgvData.Columns.Contains("colAmbientTemp") Then dgvData.Columns("colAmbientTemp").HeaderText = $"Amb Temp ({GetTemperatureUnit()})"
		If dgvData.Columns.Contains("colBalloonTemp") Then dgvData.Columns("colBalloonTemp").HeaderText = $"Top Temp ({GetTemperatureUnit()})"
		If dgvData.Columns.Contains("colSOG") Then dgvData.Columns("colSOG").HeaderText = $"SOG ({GetSpeedUnit()})"
		If dgvData.Columns.Contains("colCOG") Then dgvData.Columns("colCOG").HeaderText = "COG (°)"
	End Sub

	''' <summary>
	''' Rows are cleared and the grid reconfigured before any data is bound. Null input leaves an
	''' empty grid and does not touch VirtualMode. Otherwise dgvDataPoints backs the rows, and
	''' RowCount equals the number of points.
	''' </summary>
	Private Sub PopulateDataGrid(ByVal dataPoints As List(Of LogDataPoint))
		If dgvData Is Nothing Then Return
		dgvData.SuspendLayout()
		dgvData.Rows.Clear()
		ConfigureDataGridView()
		If dataPoints Is Nothing Then
			dgvData.ResumeLayout()
			Return
		End If
		' Use virtual mode for better performance with large datasets
		dgvData.VirtualMode = True
		dgvDataPoints = dataPoints
		dgvData.RowCount = dataPoints.Count
		dgvData.ResumeLayout()
	End Sub

	Private Function GetFormattedTime(ByVal timestamp As DateTime) As String
		Return timestamp.ToString("HH:mm:ss")
	End Function

	Private Sub ConfigureDataGridView()
		If dgvData Is Nothing Then Return
		dgvData.RowTemplate.Height = 25
		dgvData.AllowUserToResizeRows = False
		dgvData.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
		dgvData.SelectionMode = DataGridViewSelectionMode.FullRowSelect
		dgvData.MultiSelect = True
		' Hide row headers (left index column)
		dgvData.RowHeadersVisible = False

		' Ensure header selection doesn't change appearance (no highlight/change)
		dgvData.ColumnHeadersDefaultCellStyle.SelectionBackColor =
			dgvData.ColumnHeadersDefaultCellStyle.BackColor
		dgvData.ColumnHeadersDefaultCellStyle.SelectionForeColor =
			dgvData.ColumnHeadersDefaultCellStyle.ForeColor
		dgvData.EnableHeadersVisualStyles = False

		' Columns get equal widths only when there are at least ten. For example, a 1017-pixel
		' client width with a 17-pixel scrollbar leaves 1000, which gives ten columns of 100 each.
		' Any remainder from the integer division is left unused.
		If dgvData.Columns.Count >= 10 Then
			Dim totalWidth = dgvData.ClientSize.Width - SystemInformation.VerticalScrollBarWidth
			Dim columnWidth As Integer = totalWidth \ dgvData.Columns.Count
			For Each column As DataGridViewColumn In dgvData.Columns
				column.Width = columnWidth
			Next
		End If
	End Sub

	''' <summary>
	''' The time base comes from the first data point, else the current file's StartDateTime, else
	''' the current time. The index is bounds-checked before the file list is read.
	''' </summary>
	Private Function GetChartElapsedTimeBase(dataPoints As List(Of LogDataPoint)) As Date
		If dataPoints IsNot Nothing AndAlso dataPoints.Count > 0 Then Return dataPoints(0).Timestamp
		If allLogFiles IsNot Nothing AndAlso currentFileIndex >= 0 AndAlso currentFileIndex < allLogFiles.Count Then
			Dim st = allLogFiles(currentFileIndex).StartDateTime
			If st.HasValue Then Return st.Value
		End If
		Return DateTime.Now
	End Function


	#End Region
End Class
