' A Windows Forms user control that keeps the working state for a device tool page: device
' records, a USB communication object, a device list with a selected index, port-control records,
' display formats, pending-command and timer flags, and byte buffers that mirror the data text
' boxes. It also declares a constructor that builds the controls through InitializeComponent, a
' Dispose override, and WithEvents fields for the tabs, buttons, text boxes, radio buttons and
' process-data timer that the control's event handlers work with.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ucDT_USBIOL
    Inherits System.Windows.Forms.UserControl

#Region " Component MY ucDT_USBIOL"

    Private d, dio As clsProject.s_Device
    Private CSInterface As New ClsTopMasterUSB

    Private MC As New clsMasterCommon
    ''' <summary>
    ''' In Visual Basic the 3 is the upper bound, so this array has four slots, indexed 0 to 3, and
    ''' each slot is Nothing until a page is stored in it.
    ''' </summary>
    Private tabs(3) As TabPage
    Private IsOpen As Boolean = False
    Public IsOnline As Boolean

    Private DoNothing As Boolean = False
    Private TimerProcessDataStop As Boolean = False

    Private USBIOLDevices() As s_USBIOLDevice
    ''' <summary>
    ''' No array index is -1, so this starting value can stand for no entry of USBIOLDevices being
    ''' chosen; check it before using it as an index.
    ''' </summary>
    Private USBIOLDevice As Integer = -1

    ''' <summary>
    ''' Declared with no bounds, so the array is Nothing until it is sized; reading an element
    ''' before then throws.
    ''' </summary>
    Private IOLPCtrl() As clsMasterCommon.s_IOLPortControls
    Private cAnzPorts As Integer = 4

    Private PortState As e_PortState

    ''' <summary>
    ''' Both the parameter data and the process data start out shown in hexadecimal.
    ''' </summary>
    Private VarDataFormat As e_DataFormat = e_DataFormat.hex
    Private PDDataFormat As e_DataFormat = e_DataFormat.hex

    ''' <summary>
    ''' These buffers start as Nothing rather than as empty arrays, so code that reads them must
    ''' test for Nothing before it uses Length or an index.
    ''' </summary>
    Private DPP0() As Byte = Nothing 'DevicePortParameters of MasterPort1
    Private vtbInputs() As Byte = Nothing 'contents of inputs textbox
    Private vtbOutputsR() As Byte = Nothing 'contents of outputs read textbox
    Private vtbOutputsW() As Byte = Nothing 'contents of outputs write textbox
    Private vtbDataR() As Byte = Nothing 'contents of read data textbox
    Private vtbDataW() As Byte = Nothing 'contents of write data textbox

    Private FirstReset As Boolean = True

    ''' <summary>
    ''' No command is pending until something sets another e_Commands value.
    ''' </summary>
    Private CommandQueue As e_Commands = e_Commands.None

#End Region

#Region "Component Designer generated code"

    ''' <summary>
    ''' InitializeComponent must run first, because every WithEvents control field below stays
    ''' Nothing until it creates them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes MyBase.Dispose run even if disposing the components container
        ' throws.
        Try
            ' When disposing is False, managed components are left alone and only the base cleanup
            ' runs; components can also be Nothing if no non-visual components were ever added.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Designer variable used to keep track of non-visual components.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets event handlers attach to these controls with Handles clauses, and they are
    ''' rewired automatically whenever a field is assigned a new control.
    ''' </summary>
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents Common As System.Windows.Forms.TabPage
    Friend WithEvents DevTool_Manual As System.Windows.Forms.TabPage
    Friend WithEvents lbl_ComPort As System.Windows.Forms.Label
    Friend WithEvents tb_VendorName As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Vendor As System.Windows.Forms.Label
    Friend WithEvents PbVendor As System.Windows.Forms.PictureBox
    Friend WithEvents PbDevice As System.Windows.Forms.PictureBox
    Friend WithEvents tb_DeviceName As System.Windows.Forms.TextBox
    Friend WithEvents PbBusType As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_Device As System.Windows.Forms.Label
    Friend WithEvents cmdCheckConfig As System.Windows.Forms.Button
    Friend WithEvents cb_COMPort As System.Windows.Forms.ComboBox
    Friend WithEvents DevTool_Mandatory As System.Windows.Forms.TabPage
    Friend WithEvents DevTool_DeviceParameter As System.Windows.Forms.TabPage
    Friend WithEvents DevTool_ProcessData As System.Windows.Forms.TabPage
    Friend WithEvents GBoxTrace As System.Windows.Forms.GroupBox
    Friend WithEvents RBTraceOn As System.Windows.Forms.RadioButton
    Friend WithEvents RBTraceOff As System.Windows.Forms.RadioButton
    Friend WithEvents tbTrace As System.Windows.Forms.TextBox
    Friend WithEvents GBoxProcessData As System.Windows.Forms.GroupBox
    Friend WithEvents cmdPDRead As System.Windows.Forms.Button
    Friend WithEvents tbOutputsR As System.Windows.Forms.TextBox
    Friend WithEvents tbInputs As System.Windows.Forms.TextBox
    Friend WithEvents lblOutputs As System.Windows.Forms.Label
    Friend WithEvents lblInputs As System.Windows.Forms.Label
    Friend WithEvents GBoxParameters As System.Windows.Forms.GroupBox
    Friend WithEvents cmdWrite As System.Windows.Forms.Button
    Friend WithEvents tbDataW As System.Windows.Forms.TextBox
    Friend WithEvents lblDataW As System.Windows.Forms.Label
    Friend WithEvents tbSubIndexW As System.Windows.Forms.TextBox
    Friend WithEvents tbIndexW As System.Windows.Forms.TextBox
    Friend WithEvents lblSubIndexW As System.Windows.Forms.Label
    Friend WithEvents lblIndexW As System.Windows.Forms.Label
    Friend WithEvents cmdRead As System.Windows.Forms.Button
    Friend WithEvents tbDataR As System.Windows.Forms.TextBox
    Friend WithEvents lblDataR As System.Windows.Forms.Label
    Friend WithEvents tbSubIndexR As System.Windows.Forms.TextBox
    Friend WithEvents tbIndexR As System.Windows.Forms.TextBox
    Friend WithEvents lblSubIndexR As System.Windows.Forms.Label
    Friend WithEvents lblIndexR As System.Windows.Forms.Label
    Friend WithEvents GBoxPortConfig As System.Windows.Forms.GroupBox
    Friend WithEvents tbMs As System.Windows.Forms.Label
    Friend WithEvents tbCycleTime As System.Windows.Forms.TextBox
    Friend WithEvents lblCycleTime As System.Windows.Forms.Label
    Friend WithEvents cbOutputsValid As System.Windows.Forms.CheckBox
    Friend WithEvents cmdFallBack As System.Windows.Forms.Button
    Friend WithEvents cmdSIOinput As System.Windows.Forms.Button
    Friend WithEvents cmdConnect As System.Windows.Forms.Button
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    ''' <summary>
    ''' A System.Windows.Forms.Timer raises Tick on the UI thread, so its handler can update these
    ''' controls directly, and it fires only when Enabled is True.
    ''' </summary>
    Friend WithEvents TimerProcessData As System.Windows.Forms.Timer
    Friend WithEvents cmd_Close As System.Windows.Forms.Button
    Friend WithEvents RBchr As System.Windows.Forms.RadioButton
    Friend WithEvents RBdec As System.Windows.Forms.RadioButton
    Friend WithEvents RBhex As System.Windows.Forms.RadioButton
    Friend WithEvents lblPDHexDec As System.Windows.Forms.Label
    Friend WithEvents RBPDChr As System.Windows.Forms.RadioButton
    Friend WithEvents RBPDDec As System.Windows.Forms.RadioButton

#End Region

End Class
