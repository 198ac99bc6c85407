' Shows a flight summary report as generated HTML in a WebView2 control, and lets the user jump
' from a personal record to its log file in the main window. The constructor stores the report and
' helpers, then starts the asynchronous WebView2 setup. That setup builds either the report page
' or an error page and raises ReportLoaded. Each record in the page posts its file name back
' through window.chrome.webview.postMessage. WebView2_WebMessageReceived resolves that name to a
' database id, and LocateAndHighlightFile passes the id to the main form and closes this form.
' LoadSummaryData and RefreshReport redraw the page later and rely on CoreWebView2 already
' existing.
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.IO
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Text

Public Class SummaryReportForm
    ''' <summary>
    ''' Replaced as a whole by LoadSummaryData. Every page build reads its totals, record values and
    ''' record files from this field.
    ''' </summary>
    Private report As SummaryReport
    ''' <summary>
    ''' The constructor parameter is optional, so this may be Nothing. GenerateReportHtml still
    ''' calls it for every record file that is present, and the message handler calls it on every
    ''' click.
    ''' </summary>
    Private dbHelper As DatabaseHelper
    ''' <summary>
    ''' Passed to GetAllImportedFiles so that a clicked file name is matched only among the imported
    ''' files for this serial number.
    ''' </summary>
    Private currentDeviceSerialNumber As String
    ''' <summary>
    ''' Optional. When Nothing, LoadSummaryData keeps the current report, and a clicked record
    ''' closes this form without highlighting anything.
    ''' </summary>
    Private mainForm As Form1

    ''' <summary>
    ''' Raised by InitializeWebViewAndLoadReport on each of its outcomes: report page, error page or
    ''' failed setup. RefreshReport does not raise it.
    ''' </summary>
    Public Event ReportLoaded As EventHandler

    ''' <summary>
    ''' Redraws the page from the current report field. It needs the CoreWebView2 that
    ''' InitializeWebViewAndLoadReport creates. Before that exists, NavigateToString is called on
    ''' Nothing, the exception ends in the empty Catch, and the page stays as it was.
    ''' </summary>
    Public Sub RefreshReport()
        Try
            If report.HasError Then
                lblTitle.Text = "Summary Report - Error"
                lblTitle.ForeColor = Color.Red

                ' Set error content in WebView
                Dim errorHtml As String = GenerateErrorHtml(report.ErrorMessage)
                webView.CoreWebView2.NavigateToString(errorHtml)
            Else
                lblTitle.Text = "Flight Summary Report"

                ' Set WebView content
                Dim htmlContent As String = GenerateReportHtml()
                webView.CoreWebView2.NavigateToString(htmlContent)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stores every argument before starting the WebView2 setup, because the page build reads them.
    ''' InitializeWebViewAndLoadReport is an Async Sub, so the constructor returns at its first
    ''' Await and the page appears later on the UI thread.
    ''' </summary>
    Public Sub New(ByVal summaryReport As SummaryReport, Optional databaseHelper As DatabaseHelper = Nothing, Optional deviceSerialNumber As String = Nothing, Optional mainFormReference As Form1 = Nothing)
        InitializeComponent()
        report = summaryReport
        dbHelper = databaseHelper
        currentDeviceSerialNumber = deviceSerialNumber
        mainForm = mainFormReference

        ' Placeholder title, shown until InitializeWebViewAndLoadReport sets the final title.
        Me.lblTitle.Text = "🎈 Loading Flight Summary Report..."

        ' Initialize WebView2 and load the report
        InitializeWebViewAndLoadReport()
    End Sub
    Private Sub ShowLoadingScreen()
    End Sub

    ''' <summary>
    ''' The figures were converted when the report was made, so a unit change rebuilds it through
    ''' the main form and redraws it.
    ''' </summary>
    Public Sub LoadSummaryData()
        ' Without a main form the existing report is redrawn unchanged, so only the unit labels,
        ' read fresh from My.Settings, can differ.
        If mainForm IsNot Nothing Then report = mainForm.CurrentSummaryReport
        RefreshReport()
    End Sub

    'reports version 1
    Private Function GenerateReportHtml() As String
        ' Builds the whole page as a single string for NavigateToString, with styles and script
        ' inline. A record block is emitted only when its file is not Nothing. A report with no
        ' record files therefore shows the two totals and an empty Personal Records section.
        Dim sb As New StringBuilder()

        sb.AppendLine("<!DOCTYPE html>")
        sb.AppendLine("<html lang='en'>")
        sb.AppendLine("<head>")
        sb.AppendLine("    <meta charset='UTF-8'>")
        sb.AppendLine("    <title>Flight Summary Report</title>")
        sb.AppendLine("    <style>")
        sb.AppendLine("        body {")
        sb.AppendLine("            font-family: 'Segoe UI', Arial, sans-serif;")
        sb.AppendLine("            background: linear-gradient(135deg, #667eea 0%, #764ba2 100%);")
        sb.AppendLine("            margin: 0;")
        sb.AppendLine("            padding: 20px;")
        sb.AppendLine("            color: #333;")
        sb.AppendLine("        }")
        sb.AppendLine("        .container {")
        sb.AppendLine("            max-width: 800px;")
        sb.AppendLine("            margin: 0 auto;")
        sb.AppendLine("            background: white;")
        sb.AppendLine("            border-radius: 15px;")
        sb.AppendLine("            box-shadow: 0 10px 30px rgba(0,0,0,0.2);")
        sb.AppendLine("            overflow: hidden;")
        sb.AppendLine("        }")
        sb.AppendLine("        .header {")
        sb.AppendLine("            background: linear-gradient(135deg, #1a4a7a 0%, #2d5a8b 100%);")
        sb.AppendLine("            color: white;")
        sb.AppendLine("            padding: 30px;")
        sb.AppendLine("            text-align: center;")
        sb.AppendLine("        }")
        sb.AppendLine("        .header h1 {")
        sb.AppendLine("            margin: 0;")
        sb.AppendLine("            font-size: 28px;")
        sb.AppendLine("            font-weight: 300;")
        sb.AppendLine("        }")
        sb.AppendLine("        .content {")
        sb.AppendLine("            padding: 30px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .summary-stats {")
        sb.AppendLine("            display: flex;")
        sb.AppendLine("            justify-content: space-around;")
        sb.AppendLine("            margin-bottom: 30px;")
        sb.AppendLine("            padding: 20px;")
        sb.AppendLine("            background: #f8f9fa;")
        sb.AppendLine("            border-radius: 10px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .summary-item {")
        sb.AppendLine("            text-align: center;")
        sb.AppendLine("        }")
        sb.AppendLine("        .summary-icon {")
        sb.AppendLine("            font-size: 24px;")
        sb.AppendLine("            margin-bottom: 5px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .summary-value {")
        sb.AppendLine("            font-size: 20px;")
        sb.AppendLine("            font-weight: bold;")
        sb.AppendLine("            color: #1a4a7a;")
        sb.AppendLine("        }")
        sb.AppendLine("        .summary-label {")
        sb.AppendLine("            font-size: 12px;")
        sb.AppendLine("            color: #666;")
        sb.AppendLine("        }")
        sb.AppendLine("        .records-section {")
        sb.AppendLine("            background: #f8f9fa;")
        sb.AppendLine("            border-radius: 10px;")
        sb.AppendLine("            padding: 25px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .records-title {")
        sb.AppendLine("            font-size: 20px;")
        sb.AppendLine("            font-weight: bold;")
        sb.AppendLine("            color: #1a4a7a;")
        sb.AppendLine("            margin-bottom: 20px;")
        sb.AppendLine("            text-align: center;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-item {")
        sb.AppendLine("            margin-bottom: 15px;")
        sb.AppendLine("            transition: all 0.3s ease;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-line {")
        sb.AppendLine("            display: flex;")
        sb.AppendLine("            align-items: center;")
        sb.AppendLine("            padding: 10px 15px;")
        sb.AppendLine("            background: white;")
        sb.AppendLine("            border-radius: 8px;")
        sb.AppendLine("            border-left: 4px solid #1a4a7a;")
        sb.AppendLine("            transition: all 0.3s ease;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-icon {")
        sb.AppendLine("            font-size: 20px;")
        sb.AppendLine("            margin-right: 15px;")
        sb.AppendLine("            min-width: 30px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-description {")
        sb.AppendLine("            flex: 1;")
        sb.AppendLine("            font-weight: 500;")
        sb.AppendLine("            color: #333;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-value {")
        sb.AppendLine("            font-size: 18px;")
        sb.AppendLine("            font-weight: bold;")
        sb.AppendLine("            color: #1a4a7a;")
        sb.AppendLine("            margin-left: 15px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .file-name {")
        sb.AppendLine("            font-weight: bold;")
        sb.AppendLine("            color: #1a4a7a;")
        sb.AppendLine("        }")
        sb.AppendLine("        .clickable .record-line {")
        sb.AppendLine("            /* No pointer, no hover effect */")
        sb.AppendLine("            position: relative;")
        sb.AppendLine("        }")
        sb.AppendLine("        .footer {")
        sb.AppendLine("            background: #f8f9fa;")
        sb.AppendLine("            padding: 20px;")
        sb.AppendLine("            text-align: center;")
        sb.AppendLine("            color: #666;")
        sb.AppendLine("            font-size: 12px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .file-link a {")
        sb.AppendLine("            color: #1976d2;")
        sb.AppendLine("            text-decoration: underline;")
        sb.AppendLine("            font-weight: bold;")
        sb.AppendLine("        }")
        sb.AppendLine("        .file-link {")
        sb.AppendLine("            font-size: 12px;")
        sb.AppendLine("            color: #666;")
        sb.AppendLine("            margin-left: 60px;")
        sb.AppendLine("            margin-bottom: 10px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-item.clickable {")
        sb.AppendLine("            cursor: pointer;")
        sb.AppendLine("            transition: all 0.2s ease;")
        sb.AppendLine("            border: 2px solid transparent;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-item.clickable:hover {")
        sb.AppendLine("            background: #f8f9fa;")
        sb.AppendLine("            border-color: #1a4a7a;")
        sb.AppendLine("            transform: translateY(-2px);")
        sb.AppendLine("            box-shadow: 0 4px 12px rgba(26, 74, 122, 0.15);")
        sb.AppendLine("        }")
        ' This second .file-link rule comes later in the sheet, so its font-size and color
        ' override the earlier rule. The margin-left and margin-bottom from the first rule still
        ' apply, and margin-top is added.
        sb.AppendLine("        .file-link {")
        sb.AppendLine("            font-size: 0.9em;")
        sb.AppendLine("            color: #1a4a7a;")
        sb.AppendLine("            margin-top: 8px;")
        sb.AppendLine("            font-weight: 500;")
        sb.AppendLine("        }")
        sb.AppendLine("        .record-item.clickable:hover .file-link {")
        sb.AppendLine("            color: #0d2b4a;")
        sb.AppendLine("            text-decoration: underline;")
        sb.AppendLine("        }")
        sb.AppendLine("    </style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine("    <div class='container'>")
        sb.AppendLine("        <div class='header'>")
        sb.AppendLine("            <h1>📊 Flight Summary Report</h1>")
        sb.AppendLine("            <p>Overview of your flight data and records</p>")
        sb.AppendLine("        </div>")

        sb.AppendLine("        <div class='content'>")
        sb.AppendLine("            <div class='summary-stats'>")
        sb.AppendLine("                <div class='summary-item'>")
        sb.AppendLine("                    <div class='summary-icon'>📊</div>")
        ' TotalLogs uses default formatting. TotalHours uses F1, so 12.46 hours shows as 12.5.
        sb.AppendLine($"                    <div class='summary-value'>{report.TotalLogs}</div>")
        sb.AppendLine("                    <div class='summary-label'>Total Log Files</div>")
        sb.AppendLine("                </div>")
        sb.AppendLine("                <div class='summary-item'>")
        sb.AppendLine("                    <div class='summary-icon'>⏱️</div>")
        sb.AppendLine($"                    <div class='summary-value'>{report.TotalHours:F1}</div>")
        sb.AppendLine("                    <div class='summary-label'>Total Flight Time (hours)</div>")
        sb.AppendLine("                </div>")
        sb.AppendLine("            </div>")

        sb.AppendLine("            <div class='records-section'>")
        sb.AppendLine("                <div class='records-title'>🏆 Personal Records</div>")
        ' Every record block follows the same pattern. The onclick passes the file name, encoded
        ' by JsStringAttribute, to openFile. The visible line shows the HTML-encoded name, the
        ' database id (or ? when GetLogFileId returns no value), and the start date and 24-hour
        ' start time.
        If report.MaxFlightDurationFile IsNot Nothing Then
            ' This id is only displayed. A click looks the file up again by name in
            ' WebView2_WebMessageReceived.
            Dim logFileId = dbHelper.GetLogFileId(report.MaxFlightDurationFile.FilePath)
            sb.AppendLine($"                <div class='record-item clickable' onclick='openFile(""{JsStringAttribute(report.MaxFlightDurationFile.FileName)}"")'>")
            sb.AppendLine("                    <div class='record-line'>")
            sb.AppendLine("                        <div class='record-icon'>⏱️</div>")
            sb.AppendLine("                        <div class='record-description'>Longest Flight Duration</div>")
            ' F1 rounds to one decimal, so a longest duration of 3.456 hours shows as 3.5 hours.
            sb.AppendLine($"                        <div class='record-value'>{report.MaxFlightDuration:F1} hours</div>")
            sb.AppendLine("                    </div>")
            sb.AppendLine($"                    <div class='file-link'>📁 {System.Net.WebUtility.HtmlEncode(report.MaxFlightDurationFile.FileName)} (ID: {If(logFileId.HasValue, logFileId.Value.ToString(), "?")}) • {report.MaxFlightDurationFile.StartDateTime:yyyy-MM-dd} at {report.MaxFlightDurationFile.StartDateTime:HH:mm}</div>")
            sb.AppendLine("                </div>")
        End If

        ' Show Maximum Altitude with correct unit
        If report.MaxAltitudeFile IsNot Nothing Then
            Dim altitudeLogFileId = dbHelper.GetLogFileId(report.MaxAltitudeFile.FilePath)
            sb.AppendLine($"                <div class='record-item clickable' onclick='openFile(""{JsStringAttribute(report.MaxAltitudeFile.FileName)}"")'>")
            sb.AppendLine("                    <div class='record-line'>")
            sb.AppendLine("                        <div class='record-icon'>📈</div>")
            sb.AppendLine("                        <div class='record-description'>Maximum Altitude</div>")
            ' The value is printed as stored. GetAltitudeUnit only picks the label from
            ' My.Settings and converts nothing.
            sb.AppendLine($"                        <div class='record-value'>{report.MaxAltitude:F1} {GetAltitudeUnit()}</div>")
            sb.AppendLine("                    </div>")
            sb.AppendLine($"                    <div class='file-link'>📁 {System.Net.WebUtility.HtmlEncode(report.MaxAltitudeFile.FileName)} (ID: {If(altitudeLogFileId.HasValue, altitudeLogFileId.Value.ToString(), "?")}) • {report.MaxAltitudeFile.StartDateTime:yyyy-MM-dd} at {report.MaxAltitudeFile.StartDateTime:HH:mm}</div>")
            sb.AppendLine("                </div>")
        End If

        ' Show Maximum Rate of Climb with correct unit
        If report.MaxRateOfClimbFile IsNot Nothing Then
            Dim rocLogFileId = dbHelper.GetLogFileId(report.MaxRateOfClimbFile.FilePath)
            sb.AppendLine($"                <div class='record-item clickable' onclick='openFile(""{JsStringAttribute(report.MaxRateOfClimbFile.FileName)}"")'>")
            sb.AppendLine("                    <div class='record-line'>")
            sb.AppendLine("                        <div class='record-icon'>🚀</div>")
            sb.AppendLine("                        <div class='record-description'>Maximum Rate of Climb</div>")
            ' Climb and descent both use GetROCUnit, so both follow the altitude setting: Feet
            ' gives ft/min and any other value gives m/s.
            sb.AppendLine($"                        <div class='record-value'>{report.MaxRateOfClimb:F1} {GetROCUnit()}</div>")
            sb.AppendLine("                    </div>")
            sb.AppendLine($"                    <div class='file-link'>📁 {System.Net.WebUtility.HtmlEncode(report.MaxRateOfClimbFile.FileName)} (ID: {If(rocLogFileId.HasValue, rocLogFileId.Value.ToString(), "?")}) • {report.MaxRateOfClimbFile.StartDateTime:yyyy-MM-dd} at {report.MaxRateOfClimbFile.StartDateTime:HH:mm}</div>")
            sb.AppendLine("                </div>")
        End If

        If report.MaxDescentRateFile IsNot Nothing Then
            Dim descentRateLogFileId = dbHelper.GetLogFileId(report.MaxDescentRateFile.FilePath)
            sb.AppendLine($"                <div class='record-item clickable' onclick='openFile(""{JsStringAttribute(report.MaxDescentRateFile.FileName)}"")'>")
            sb.AppendLine("                    <div class='record-line'>")
            sb.AppendLine("                        <div class='record-icon'>📉</div>")
            sb.AppendLine("                        <div class='record-description'>Maximum Descent Rate</div>")
            ' Math.Abs prints the descent as a positive number, so a stored -3.24 shows as 3.2.
            sb.AppendLine($"                        <div class='record-value'>{Math.Abs(report.MaxDescentRate):F1} {GetROCUnit()}</div>")
            sb.AppendLine("                    </div>")
            sb.AppendLine($"                    <div class='file-link'>📁 {System.Net.WebUtility.HtmlEncode(report.MaxDescentRateFile.FileName)} (ID: {If(descentRateLogFileId.HasValue, descentRateLogFileId.Value.ToString(), "?")}) • {report.MaxDescentRateFile.StartDateTime:yyyy-MM-dd} at {report.MaxDescentRateFile.StartDateTime:HH:mm}</div>")
            sb.AppendLine("                </div>")
        End If

        ' Show Maximum Balloon Temperature with correct unit
        If report.MaxTopTFile IsNot Nothing Then
            Dim topTLogFileId = dbHelper.GetLogFileId(report.MaxTopTFile.FilePath)
            sb.AppendLine($"                <div class='record-item clickable' onclick='openFile(""{JsStringAttribute(report.MaxTopTFile.FileName)}"")'>")
            sb.AppendLine("                    <div class='record-line'>")
            sb.AppendLine("                        <div class='record-icon'>🌡️</div>")
            sb.AppendLine("                        <div class='record-description'>Maximum Balloon Temperature</div>")
            ' The label comes from the Temperature setting; the number is printed as stored.
            sb.AppendLine($"                        <div class='record-value'>{report.MaxTopT:F1} {GetTemperatureUnit()}</div>")
            sb.AppendLine("                    </div>")
            sb.AppendLine($"                    <div class='file-link'>📁 {System.Net.WebUtility.HtmlEncode(report.MaxTopTFile.FileName)} (ID: {If(topTLogFileId.HasValue, topTLogFileId.Value.ToString(), "?")}) • {report.MaxTopTFile.StartDateTime:yyyy-MM-dd} at {report.MaxTopTFile.StartDateTime:HH:mm}</div>")
            sb.AppendLine("                </div>")
        End If

        If report.MaxSpeedOverGroundFile IsNot Nothing Then
            Dim maxSpeedOverGroundLogFileId = dbHelper.GetLogFileId(report.MaxSpeedOverGroundFile.FilePath)
            sb.AppendLine($"                <div class='record-item clickable' onclick='openFile(""{JsStringAttribute(report.MaxSpeedOverGroundFile.FileName)}"")'>")
            sb.AppendLine("                    <div class='record-line'>")
            sb.AppendLine("                        <div class='record-icon'>💨</div>")
            sb.AppendLine("                        <div class='record-description'>Maximum Speed Over Ground</div>")
            ' The label comes from the SpeedUnit setting; the number is printed as stored.
            sb.AppendLine($"                        <div class='record-value'>{report.MaxSpeedOverGround:F1} {GetSpeedUnit()}</div>")
            sb.AppendLine("                    </div>")
            sb.AppendLine($"                    <div class='file-link'>📁 {System.Net.WebUtility.HtmlEncode(report.MaxSpeedOverGroundFile.FileName)} (ID: {If(maxSpeedOverGroundLogFileId.HasValue, maxSpeedOverGroundLogFileId.Value.ToString(), "?")}) • {report.MaxSpeedOverGroundFile.StartDateTime:yyyy-MM-dd} at {report.MaxSpeedOverGroundFile.StartDateTime:HH:mm}</div>")
            sb.AppendLine("                </div>")
        End If

        sb.AppendLine("            </div>")
        sb.AppendLine("        </div>")

        sb.AppendLine("        <div class='footer'>")
        sb.AppendLine("            💡 Click on any record above to view the detailed flight data")
        sb.AppendLine("            <br><br>")
        ' Shows an alert, then posts the fixed message '1' through the same postMessage channel
        ' that openFile uses.
        sb.AppendLine("            <button onclick='testClick()' style='padding: 8px 16px; background: #1a4a7a; color: white; border: none; border-radius: 4px; cursor: pointer;'>Test Click</button>")
        sb.AppendLine("        </div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("    <script>")
        ' Sends the file name to the host. A string passed to postMessage arrives as a JSON string
        ' literal, which is why the host handler strips the quotes. A failure is only logged to
        ' the page console.
        sb.AppendLine("        function openFile(fileName) {")
        sb.AppendLine("            try {")
        sb.AppendLine("                window.chrome.webview.postMessage(fileName);")
        sb.AppendLine("            } catch (error) {")
        sb.AppendLine("                console.error('Error sending message:', error);")
        sb.AppendLine("            }")
        sb.AppendLine("        }")
        sb.AppendLine("        function testClick() {")
        sb.AppendLine("            alert('Test button clicked! Opening test file...');")
        sb.AppendLine("            try {")
        sb.AppendLine("                // Open a specific test file by ID")
        sb.AppendLine("                window.chrome.webview.postMessage('1');")
        sb.AppendLine("                console.log('Test file ID message sent');")
        sb.AppendLine("            } catch (error) {")
        sb.AppendLine("                console.error('Error sending test file message:', error);")
        sb.AppendLine("            }")
        sb.AppendLine("        }")
        sb.AppendLine("    </script>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Page used when report.HasError is set. The message is HTML-encoded, so text taken from an
    ''' exception shows as text and cannot add markup.
    ''' </summary>
    Private Function GenerateErrorHtml(ByVal errorMessage As String) As String
        Dim sb As New StringBuilder()

        sb.AppendLine("<!DOCTYPE html>")
        sb.AppendLine("<html lang='en'>")
        sb.AppendLine("<head>")
        sb.AppendLine("    <meta charset='UTF-8'>")
        sb.AppendLine("    <title>Error</title>")
        sb.AppendLine("    <style>")
        sb.AppendLine("        body {")
        sb.AppendLine("            font-family: 'Segoe UI', Arial, sans-serif;")
        sb.AppendLine("            background: #f8f9fa;")
        sb.AppendLine("            margin: 0;")
        sb.AppendLine("            padding: 40px;")
        sb.AppendLine("            color: #333;")
        sb.AppendLine("        }")
        sb.AppendLine("        .error-container {")
        sb.AppendLine("            max-width: 600px;")
        sb.AppendLine("            margin: 0 auto;")
        sb.AppendLine("            background: white;")
        sb.AppendLine("            border-radius: 10px;")
        sb.AppendLine("            padding: 40px;")
        sb.AppendLine("            text-align: center;")
        sb.AppendLine("            box-shadow: 0 5px 15px rgba(0,0,0,0.1);")
        sb.AppendLine("        }")
        sb.AppendLine("        .error-icon {")
        sb.AppendLine("            font-size: 48px;")
        sb.AppendLine("            margin-bottom: 20px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .error-title {")
        sb.AppendLine("            font-size: 24px;")
        sb.AppendLine("            color: #dc3545;")
        sb.AppendLine("            margin-bottom: 20px;")
        sb.AppendLine("        }")
        sb.AppendLine("        .error-message {")
        sb.AppendLine("            color: #666;")
        sb.AppendLine("            line-height: 1.6;")
        sb.AppendLine("        }")
        sb.AppendLine("    </style>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine("    <div class='error-container'>")
        sb.AppendLine("        <div class='error-icon'>⚠️</div>")
        sb.AppendLine("        <div class='error-title'>Error Generating Report</div>")
        sb.AppendLine($"        <div class='error-message'>{System.Net.WebUtility.HtmlEncode(errorMessage)}</div>")
        sb.AppendLine("    </div>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Two layers of encoding for a name placed inside openFile("...") within a single-quoted
    ''' onclick attribute. JavaScript encoding escapes quotes and backslashes for the string
    ''' literal, then HTML encoding protects the attribute. Example: a"b.csv becomes a\"b.csv and
    ''' then a\&amp;quot;b.csv. The browser decodes the attribute back to a\"b.csv, and the script
    ''' sees a"b.csv.
    ''' </summary>
    Private Shared Function JsStringAttribute(ByVal value As String) As String
        Return System.Net.WebUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(value))
    End Function

    ''' <summary>
    ''' Only the exact setting "Feet" gives ft; any other value, including Nothing, gives m.
    ''' </summary>
    Private Function GetAltitudeUnit() As String
        Dim altitudeDisplaySetting As String = My.Settings.Altitude
        Return If(altitudeDisplaySetting = "Feet", "ft", "m")
    End Function

    ''' <summary>
    ''' Compares the setting against three exact strings. Any other value, including Nothing, falls
    ''' back to km/h.
    ''' </summary>
    Private Function GetSpeedUnit() As String
        Dim speedUnit As String = My.Settings.SpeedUnit
        Select Case speedUnit
            Case "Km/h"
                Return "km/h"
            Case "Miles/h"
                Return "mph"
            Case "Knots"
                Return "knots"
            Case Else
                Return "km/h" ' Default fallback
        End Select
    End Function

    ''' <summary>
    ''' Follows the altitude setting rather than a separate one, so rates always use the same length
    ''' unit as altitudes.
    ''' </summary>
    Private Function GetROCUnit() As String
        Dim altitudeDisplaySetting As String = My.Settings.Altitude
        Return If(altitudeDisplaySetting = "Feet", "ft/min", "m/s")
    End Function

    ''' <summary>
    ''' Only the exact setting "Celsius" gives °C; any other value gives °F.
    ''' </summary>
    Private Function GetTemperatureUnit() As String
        Dim temperatureUnit As String = My.Settings.Temperature
        Return If(temperatureUnit = "Celsius", "°C", "°F")
    End Function

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Detaches the handler added in InitializeWebViewAndLoadReport. CoreWebView2 is Nothing if the
    ''' setup never finished, so the check avoids a NullReferenceException when the form closes
    ''' early.
    ''' </summary>
    Private Sub SummaryReportForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Clean up WebView2 event handler to prevent memory leaks
        If webView.CoreWebView2 IsNot Nothing Then
            RemoveHandler webView.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived
        End If
    End Sub

    ''' <summary>
    ''' Receives the file name posted by openFile and resolves it in two lookups: first name to
    ''' imported file, then file path to database id. Either lookup failing shows a message and
    ''' leaves this form open. Only a successful lookup reaches LocateAndHighlightFile, which closes
    ''' the form.
    ''' </summary>
    Private Sub WebView2_WebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)
        Try
            ' Example: openFile("flight_01.csv") arrives as the JSON text "flight_01.csv"
            ' including the quotes, and Trim leaves flight_01.csv.
            Dim message = e.WebMessageAsJson.Trim(""""c)
            Console.WriteLine($"WebView2 message received: {message}")

            ' Find the log file by its file name
            Dim logFile = dbHelper.GetAllImportedFiles("StartDateTime", currentDeviceSerialNumber).FirstOrDefault(Function(f) f.FileName = message)
            If logFile Is Nothing Then
                MessageBox.Show($"Could not find log file with name: {message}", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' The id comes from the matched file's path, not from the id printed in the page.
            Dim logFileId = dbHelper.GetLogFileId(logFile.FilePath)
            If Not logFileId.HasValue Then
                MessageBox.Show($"Could not find log file ID for file: {message}", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' CInt converts the id to the Integer parameter that LocateAndHighlightFile takes.
            LocateAndHighlightFile(CInt(logFileId.Value))

        Catch ex As Exception
            ' Any exception from the lookups or the highlight call is reported here in a message
            ' box.
            MessageBox.Show($"Error handling file selection: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The InvokeRequired check re-enters this method on the form's thread before it touches the
    ''' main form or closes this form.
    ''' </summary>
    Private Sub LocateAndHighlightFile(logFileId As Integer)
        ' Use Invoke to run on the UI thread
        If Me.InvokeRequired Then
            Me.Invoke(Sub() LocateAndHighlightFile(logFileId))
            Return
        End If

        Try
            ' Fetched for the log line and passed to the main form together with the id.
            Dim fileName = dbHelper.GetFileName(logFileId)
            Console.WriteLine($"[LocateAndHighlightFile] logFileId: {logFileId}, fileName: {fileName}, serial: {currentDeviceSerialNumber}")
            ' Without a main form nothing is highlighted, but the form still closes below.
            If mainForm IsNot Nothing Then
                ' Instead of reloading the tree, just highlight the file
                mainForm.LocateAndHighlightLogFile(logFileId, fileName)
            End If

            ' Close this form to reveal the main form
            Me.Close()

        Catch ex As Exception
            ' Handle any errors
            MessageBox.Show("Error locating file in main window: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub started from the constructor, so its continuations run on the UI thread after
    ''' construction. It repeats the branches of RefreshReport and additionally raises ReportLoaded
    ''' on every path.
    ''' </summary>
    Private Async Sub InitializeWebViewAndLoadReport()
        Try
            ' A fixed folder under the temp path, so every instance of this form uses the same
            ' WebView2 user data folder.
            Dim webView2UserDataFolder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "SelneTo_WebView2")
            ' Passing Nothing for the browser folder and for the options uses the installed
            ' WebView2 runtime with default settings.
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, webView2UserDataFolder, Nothing)
            ' After this Await, CoreWebView2 exists. The AddHandler, the NavigateToString calls
            ' here, RefreshReport and the FormClosing cleanup all depend on it.
            Await webView.EnsureCoreWebView2Async(env)

            ' Explicitly hook up the message handler
            AddHandler webView.CoreWebView2.WebMessageReceived, AddressOf WebView2_WebMessageReceived

            ' Add small delay on a background thread
            Await Task.Run(Sub() System.Threading.Thread.Sleep(500))

            ' Directly generate and show the report
            If report.HasError Then
                ' Same error branch as in RefreshReport, with ReportLoaded raised once the page
                ' has been set.
                Me.lblTitle.Text = "Summary Report - Error"
                Me.lblTitle.ForeColor = Color.Red
                Dim errorHtml As String = GenerateErrorHtml(report.ErrorMessage)
                webView.CoreWebView2.NavigateToString(errorHtml)
                RaiseEvent ReportLoaded(Me, EventArgs.Empty)
            Else
                ' Success branch: the title changes from the loading placeholder and the full
                ' report page is shown.
                Me.lblTitle.Text = "Flight Summary Report"
                Dim htmlContent As String = GenerateReportHtml()
                webView.CoreWebView2.NavigateToString(htmlContent)
                RaiseEvent ReportLoaded(Me, EventArgs.Empty)
            End If

        Catch ex As Exception
            ' Setup failures, such as a missing WebView2 runtime, end here. ReportLoaded is still
            ' raised so that a caller waiting for it is released.
            MessageBox.Show($"Error initializing report viewer: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            RaiseEvent ReportLoaded(Me, EventArgs.Empty)
        End Try
    End Sub


End Class
