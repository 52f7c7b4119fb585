' Declares one part of a Windows Forms form: constant packet, size and address limits, class-level
' state for the loading process, and the form's controls, each held WithEvents so methods of the
' class can bind their events through Handles clauses.
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 5100 fits in the UInt16 range (0 to 65535) of g_RecvLen and g_ParamOffset, so lengths and
    ''' offsets up to this packet size can be stored without overflow.
    ''' </summary>
    Const LOADER_PKT_LEN As Integer = 5100
    Const LOADER_CMD_OFFSET As Integer = 16
    Const HANDSHAKE_BAUD As Integer = 512000

    ''' <summary>
    ''' Both size limits equal 2 × 1024 × 1024 = 2097152, well inside Integer's maximum of about 2.1
    ''' × 10^9.
    ''' </summary>
    Const LOADER_FILE_SIZE_MAX As Integer = 2097152
    Const LOADER_DATA_SIZE_MAX As Integer = 2097152
    ''' <summary>
    ''' 26624 is 0x6800 in hexadecimal.
    ''' </summary>
    Const BOOT_START_ADDR As Integer = 26624

    ''' <summary>
    ''' Class-level Dim fields are private to the form and start at zero.
    ''' </summary>
    Dim g_RecvLen As UInt16

    Dim g_ParamOffset As UInt16

    '最后一个数据区的地址是哪个？可以知道总共有多少有效数据。
    Dim g_LoaderEndAddr As UInt32

    Dim g_PelretiaBus As PelretiaBus


    ''' <summary>
    ''' Until it is first assigned, this holds DateTime.MinValue, so any elapsed time measured
    ''' against it is very large.
    ''' </summary>
    Dim g_RichTextBoxLastTick As DateTime

    '搜索超时时间
    Private SEARCH_TIMEROUT As UInt16
    '升级超时时间
    Private g_UpgradeTimerout As UInt16

    '重试次数
    Dim g_maxRetry As UInt16

    'Required by the Windows Form Designer
    Private components As IContainer

    ''' <summary>
    ''' WithEvents lets methods use Handles clauses, and assigning a new control to one of these
    ''' fields moves those bindings to it.
    ''' </summary>
    Friend WithEvents Label3 As Label
    Friend WithEvents Cbo_BusType As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents tb_CustomeProtocol_JumpToBl As TextBox
    Friend WithEvents tb_CustomeProtocol_Serach As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents lab_HexLastModifyDate As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents lab_HexDataCks As Label
    Friend WithEvents btn_Reload As Button
    Friend WithEvents lab_HexDataLenght As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents TabPage5 As TabPage
    Friend WithEvents Label19 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Cbo_ProType As ComboBox
    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column6 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Column5 As DataGridViewTextBoxColumn
    Friend WithEvents Column10 As DataGridViewTextBoxColumn
    Friend WithEvents Column7 As DataGridViewTextBoxColumn
    ''' <summary>
    ''' Unlike the other columns, this one shows its cells as buttons, and their clicks arrive
    ''' through the grid's CellContentClick event.
    ''' </summary>
    Friend WithEvents Column8 As DataGridViewButtonColumn
    Friend WithEvents Column9 As DataGridViewTextBoxColumn
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents opt_ProtocolTextMode As RadioButton
    Friend WithEvents opt_ProtocolHexMode As RadioButton
    Friend WithEvents Label10 As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents TabPage6 As TabPage
    Friend WithEvents Label17 As Label
    Friend WithEvents Chk_BackupUpgrade As CheckBox
    Friend WithEvents Chk_LogicFile As CheckBox
    Friend WithEvents Label18 As Label
    Friend WithEvents Button2 As Button
End Class
