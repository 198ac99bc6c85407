Imports System.ComponentModel
Imports System.Windows.Forms.DataVisualization.Charting
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Drawing.Drawing2D

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class DataViewerForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the component container
        ' throws.
        Try
            ' Components are released only on an explicit Dispose; when disposing is False, other
            ' managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Height constraints for the object list / chart split.
    ''' </summary>
    Private Const MinDataTopRowHeight As Integer = 280
    ''' <summary>
    ''' The top row height is meant to stay within 280 to 620, so MinDataTopRowHeight must not
    ''' exceed this value.
    ''' </summary>
    Private Const MaxDataTopRowHeight As Integer = 620
    Private Const SummaryCardCornerRadius As Integer = 40
    Private Const SummaryLabelColumnWidth As Integer = 200
    Private Const ChartToolbarControlHeight As Integer = 38
    Private Const ChartScrollHostExpandedHeight As Integer = 46
    Private Const ChartSideToolbarWidth As Integer = 228

    Private logFileId As Long
    ''' <summary>
    ''' fileName follows the log shown, as logFileId and currentFileIndex do. The two ReadOnly fields
    ''' below are set only by a constructor and stay fixed for the life of the form.
    ''' </summary>
    Private fileName As String
    Private ReadOnly dbHelper As DatabaseHelper
    Private ReadOnly currentDeviceSerialNumber As String
    Private allLogFiles As List(Of LogFileInfo)
    Private currentFileIndex As Integer
    Private webView2Map As WebView2
    Private chartToolbarFlowPanel As FlowLayoutPanel
    Private panelChartPlotHost As Panel
    Private chartSideToolbarHost As Panel
    Private panelChartAreaHost As Panel
    Private chartScrollHostPanel As Panel
    Private chartScrollBar As HScrollBar
    Private controlsTable As TableLayoutPanel
    Private kmlViewerForm As Form
    Private kmlViewerWebView As WebView2
    Private dgvDataPoints As List(Of LogDataPoint)

    Private scrollUpdateTimer As Timer

    Private btnMaxTopTRef As Button
    Private btnPeakSOGRef As Button

End Class
