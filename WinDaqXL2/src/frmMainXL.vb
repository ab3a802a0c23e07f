' Declares the export form's controls and the shared state its code works on: Windows Forms
' controls, a hosted ActiveX control, a BackgroundWorker, a Process component, Excel interop
' objects, a Wdq reader, cell buffers, and progress, cancellation and formatting settings. Control
' fields are WithEvents, so Handles clauses can attach event handlers to them. The constructor
' builds every control through InitializeComponent before any field is used. Dispose releases the
' component container before the base form tears down its window.
Imports Pribero.Files.Wdq
Imports System.io
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMainXL
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Assigning a new instance to a WithEvents field detaches Handles-clause handlers from the old
    ''' instance and attaches them to the new one, so replacing these fields moves their event
    ''' wiring.
    ''' </summary>
    Friend WithEvents tabOptions As System.Windows.Forms.TabPage
    Friend WithEvents tabExport As System.Windows.Forms.TabControl
    Friend WithEvents openExistingWorksheet As System.Windows.Forms.OpenFileDialog
    Friend WithEvents groupImport As System.Windows.Forms.GroupBox
    Friend WithEvents rdEntireFile As System.Windows.Forms.RadioButton
    Friend WithEvents rdCursor As System.Windows.Forms.RadioButton
    Friend WithEvents rdTMCursor As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' The generated Ax wrapper makes this ActiveX control behave as an ordinary Windows Forms
    ''' control, so it belongs to the UI thread like the other controls.
    ''' </summary>
    Friend WithEvents WWB1 As AxWWBLib.AxWWB
    Friend WithEvents tabComments As System.Windows.Forms.TabPage
    Friend WithEvents grpComments As System.Windows.Forms.GroupBox
    Friend WithEvents tabTimeStamp As System.Windows.Forms.TabPage
    Friend WithEvents groupTimeStamp As System.Windows.Forms.GroupBox
    Friend WithEvents chkRelativeTimeStamp As System.Windows.Forms.CheckBox
    Friend WithEvents chkDateTime As System.Windows.Forms.CheckBox
    Friend WithEvents grpHeader As System.Windows.Forms.GroupBox
    Friend WithEvents chkFileName As System.Windows.Forms.CheckBox
    Friend WithEvents chkSampleRate As System.Windows.Forms.CheckBox
    Friend WithEvents chkEU As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnnotation As System.Windows.Forms.CheckBox
    Friend WithEvents chkComment1 As System.Windows.Forms.CheckBox
    Friend WithEvents txtComment2 As System.Windows.Forms.TextBox
    Friend WithEvents txtComment1 As System.Windows.Forms.TextBox
    Friend WithEvents chkComment2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkTimeOnly As System.Windows.Forms.CheckBox
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdStop As System.Windows.Forms.Button
    ''' <summary>
    ''' DoWork runs on a thread-pool thread and must not touch controls directly; ProgressChanged
    ''' and RunWorkerCompleted are raised on the UI thread when the worker is started from it.
    ''' </summary>
    Friend WithEvents WWB_BackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents tabEventMarkers As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbEventMarkers As System.Windows.Forms.ComboBox
    Friend WithEvents chkEventMarker As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optEMChannel As System.Windows.Forms.RadioButton
    Friend WithEvents optEMAll As System.Windows.Forms.RadioButton
    Friend WithEvents lblWarning As System.Windows.Forms.Label
    Friend WithEvents grpTimeZone As System.Windows.Forms.GroupBox
    Friend WithEvents optLocalTime As System.Windows.Forms.RadioButton
    Friend WithEvents optUTC As System.Windows.Forms.RadioButton
    Friend WithEvents tabWorksheet As System.Windows.Forms.TabPage
    Friend WithEvents txtRowsToFill As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtStartCell As System.Windows.Forms.TextBox
    Friend WithEvents lblStartCell As System.Windows.Forms.Label
    Friend WithEvents chkWorksheetName As System.Windows.Forms.CheckBox
    Friend WithEvents txtWorksheetName As System.Windows.Forms.TextBox
    Friend WithEvents optEMNone As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblShowMeEMCursor As System.Windows.Forms.LinkLabel
    Friend WithEvents lblShowMeAfterCursor As System.Windows.Forms.LinkLabel
    Friend WithEvents HelpExport As System.Windows.Forms.PictureBox
    Friend WithEvents HelpTimeStamp As System.Windows.Forms.PictureBox
    Friend WithEvents HelpEM As System.Windows.Forms.PictureBox
    Friend WithEvents HelpWorksheet As System.Windows.Forms.PictureBox
    Friend WithEvents HelpComments As System.Windows.Forms.PictureBox
    Friend WithEvents chkHighlightEM As System.Windows.Forms.CheckBox
    Friend WithEvents ColorDialogEM As System.Windows.Forms.ColorDialog
    Friend WithEvents cmdSelectColor As System.Windows.Forms.Button
    Friend WithEvents xlProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents tabAbout As System.Windows.Forms.TabPage
    Friend WithEvents lblAbout As System.Windows.Forms.Label
    Friend WithEvents lblURL As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents chkExistingSheet As System.Windows.Forms.CheckBox
    Friend WithEvents txtExistingSheet As System.Windows.Forms.TextBox
    Friend WithEvents tabBack As System.Windows.Forms.TabPage
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents grpBackButton As System.Windows.Forms.GroupBox
    Friend WithEvents optNewWSinCurrentExcel As System.Windows.Forms.RadioButton
    Friend WithEvents optBackOverwriteWS As System.Windows.Forms.RadioButton
    Friend WithEvents optBackNewWS As System.Windows.Forms.RadioButton
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents picShowMeAfterCursor As System.Windows.Forms.PictureBox
    Friend WithEvents picShowMeTMCursor As System.Windows.Forms.PictureBox
    Friend WithEvents lblOverwriteWarning As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents panOverwriteWarning As System.Windows.Forms.Panel
    Friend WithEvents lblBack2 As System.Windows.Forms.Label
    Friend WithEvents picBack2 As System.Windows.Forms.PictureBox
    Friend WithEvents cmbDateTimeFormat As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTimeOnly As System.Windows.Forms.ComboBox
    Friend WithEvents lblTimeFormat As System.Windows.Forms.Label
    Friend WithEvents lblDateFormat As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblRevision As System.Windows.Forms.Label
    Friend WithEvents lnkTicket As System.Windows.Forms.LinkLabel
    Friend WithEvents lblQuestions As System.Windows.Forms.Label
    ''' <summary>
    ''' The Exited event of a WithEvents Process fires only after EnableRaisingEvents is set to
    ''' True.
    ''' </summary>
    Friend WithEvents ProcessWWB As System.Diagnostics.Process
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbBeforeAfterCursor As System.Windows.Forms.ComboBox

    Private FileName As String   ' name of WDQ file
    Private scs As String        'array location of the sampled channel within the full wdq read file
    Private StartCell As String
    Private RangeStr As String
    'global variables - need to preserve between background worker re-starts
    Public maxc As Integer
    ''' <summary>
    ''' Row counts use Long, which is 64-bit in VB.NET, while maxc is a 32-bit Integer.
    ''' </summary>
    Public maxr As Long
    Public maxPossibleRows As Long
    Public RowsToFill As Long
    Private numRows As Integer = 0
    Private numColumns As Integer = 0

    'decimating variables
    Private wdqReadFile As Wdq
    Private extraColumns As Short
    Private extraRows As Short
    ''' <summary>
    ''' Declared without bounds, so it stays Nothing until a ReDim sizes it.
    ''' </summary>
    Private dt1() As Double
    ''' <summary>
    ''' A two-dimensional Object array has the shape Excel's Range.Value accepts. A block of 100
    ''' rows by 4 columns can therefore be written in one interop call instead of 400 per-cell
    ''' calls, with numbers and text mixed in one block.
    ''' </summary>
    Private tempArray(,) As Object
    Private tempHeaderArray(,) As Object
    Private numSamples As Long      'equal to maxr - the actual number of samples in the wdq file
    Public oldcurpos As Long
    Public curposMoved As Boolean
    ''' <summary>
    ''' Typed Object, so an assigned value type is boxed, and member access is late-bound when
    ''' Option Strict is Off.
    ''' </summary>
    Public curpos As Object
    Public timpos As Object
    Public CancelOverwrite1 As Boolean = False   'True if the user doesn't want to overwrite the worksheet
    Private Wnd_name As String = "No file"       'tracks the filename for filename change in EM data entry
    Public ShowOverwriteMessage As Boolean
    Private stopClicked As Boolean = False       'track whether stop button is clicked
    Private backClicked As Boolean = False       'track whether back button is clicked
    Private backClicked_keepForm As Boolean = False   'used to set form visible or not visible at end of task
    Private WWBConnectionError As Short = 0          'track whether connection terminated abnormally
    Private WWBTimePointer As Double
    Private WWBTimePointerIncrement As Double
    Private WWBTimePointerIncrementAdj As Double
    Private sci As Integer
    Private m_CountTo As Integer = 0             'progress bar variables
    Public currentProgressBarMax As Integer
    Private EntireFileDone As Boolean = False

    'Global variables for timestamp and event markers information

    Private EventMarkerChannelOnly As String    'name of the channel for the EM
    Private sDateTimeFormat As String                'conversion format for datetime
    Private sTimeOnly As String                     'conversion format for time only
    Private EMAll As Boolean                    'all the event marker enabled
    Private EMOneChannel As Boolean             'event markers for One channel only
    Private EMComment As Boolean                'EM in comment
    Private EMHighlight As Boolean              'Highlight the EM

    ''' <summary>
    ''' Each Excel Range, Workbook, Worksheet or Application field holds a runtime callable wrapper
    ''' over a COM object. While such references stay alive, Excel can keep running.
    ''' Marshal.ReleaseComObject, from the imported InteropServices namespace, releases them
    ''' explicitly.
    ''' </summary>
    Public WdqRange As Microsoft.Office.Interop.Excel.Range
    Public WdqRange1 As Microsoft.Office.Interop.Excel.Range

    'Declare new Excel application
    Private xlsApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' The references chain from application to workbook to worksheet to range, and an inner object
    ''' is usable only while the Excel objects above it remain open.
    ''' </summary>
    Private xlsWB As Microsoft.Office.Interop.Excel.Workbook
    Private xlsSheet As Microsoft.Office.Interop.Excel.Worksheet
    Private xlsCell As Microsoft.Office.Interop.Excel.Range

    'Help window navigation setup
    Private WindaqTitle As New StringBuilder(256)
    ''' <summary>
    ''' TopicId makes Help.ShowHelp read its parameter as a numeric topic ID in a compiled help file
    ''' rather than as a keyword.
    ''' </summary>
    Private navigator As HelpNavigator = HelpNavigator.TopicId
    Private lTemp As Long
    Private iTemp As Integer

    ''' <summary>
    ''' Auto marshals strings as Unicode on NT-based Windows, which binds the call to
    ''' GetLongPathNameW. The buffer size is counted in characters and must not exceed the
    ''' StringBuilder's capacity: with a capacity of 256, up to 255 characters fit plus the
    ''' terminator. The call returns the copied length, or the required size when the buffer is too
    ''' small, or 0 on failure.
    ''' </summary>
    Public Declare Auto Function GetLongPathName Lib "kernel32.dll" (ByVal lpszShortPath As String, ByVal lpszLongPath As StringBuilder, ByVal ByValcchBuffer As Integer) As Integer

    ''' <summary>
    ''' InitializeComponent creates and lays out the controls, and until it returns the control
    ''' fields are Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base form's Dispose run even if disposing the container throws.
        Try
            ' The container is released only on an explicit Dispose, because on the finalizer path
            ' (disposing False) its managed objects may already be finalized. The Nothing check
            ' covers a container that was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
