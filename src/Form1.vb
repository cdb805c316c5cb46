' Declares the state of the main WinForms window, split into a partial class: designer controls,
' button-state codes, shared lookup tables, device and remote-link objects, and flags that persist
' between calls. Picture boxes serve as the clickable buttons and LEDs, and several are grouped
' into arrays so one routine can handle a whole family such as bands, attenuators, steps, memories
' or antennas. Many fields are Shared, so there is one copy per process rather than one per form.
' Main starts the program by running the default form instance on a single-threaded apartment
' thread.
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Security.AccessControl
Imports System.Security


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents OpenDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents lblFr As System.Windows.Forms.Label
    Friend WithEvents tunNum As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.PictureBox
    Friend WithEvents ImageBands As System.Windows.Forms.ImageList
    Friend WithEvents ImageMemBand As System.Windows.Forms.ImageList
    Friend WithEvents ctrMem As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ImageKnob As System.Windows.Forms.ImageList
    Friend WithEvents ctrKnob As System.Windows.Forms.PictureBox
    Friend WithEvents btnAbout As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' WithEvents lets a Tick handler bind to each of these timers through a Handles clause; each
    ''' timer does nothing until it is enabled.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblPTT As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents TmrStart As System.Windows.Forms.Timer
    Friend WithEvents pbBandC As System.Windows.Forms.PictureBox
    Friend WithEvents pbBandD As System.Windows.Forms.PictureBox
    Friend WithEvents pbBandE As System.Windows.Forms.PictureBox
    Friend WithEvents pbBandByPass As System.Windows.Forms.PictureBox
    Friend WithEvents pbMem1 As System.Windows.Forms.PictureBox
    Friend WithEvents pbMem2 As System.Windows.Forms.PictureBox
    Friend WithEvents pbMem3 As System.Windows.Forms.PictureBox
    Friend WithEvents pbMem4 As System.Windows.Forms.PictureBox
    Friend WithEvents pbMem5 As System.Windows.Forms.PictureBox
    Friend WithEvents pbStep10 As System.Windows.Forms.PictureBox
    Friend WithEvents pbStep5 As System.Windows.Forms.PictureBox
    Friend WithEvents pbStep2 As System.Windows.Forms.PictureBox
    Friend WithEvents pbStep1 As System.Windows.Forms.PictureBox
    Friend WithEvents pbBE As System.Windows.Forms.PictureBox
    Friend WithEvents pbBD As System.Windows.Forms.PictureBox
    Friend WithEvents pbBC As System.Windows.Forms.PictureBox
    Friend WithEvents pbBB As System.Windows.Forms.PictureBox
    Friend WithEvents pbBA As System.Windows.Forms.PictureBox
    Friend WithEvents pbBF As System.Windows.Forms.PictureBox
    Friend WithEvents pbBandB As System.Windows.Forms.PictureBox
    Friend WithEvents pbBandA As System.Windows.Forms.PictureBox
    Friend WithEvents pbBandF As System.Windows.Forms.PictureBox
    Friend WithEvents pbAtt0 As System.Windows.Forms.PictureBox
    Friend WithEvents pbAtt6 As System.Windows.Forms.PictureBox
    Friend WithEvents pbAtt18 As System.Windows.Forms.PictureBox
    Friend WithEvents pbAtt12 As System.Windows.Forms.PictureBox
    Friend WithEvents pbAnt1 As System.Windows.Forms.PictureBox
    Friend WithEvents pbAnt2 As System.Windows.Forms.PictureBox
    Friend WithEvents pbPreAmpl As System.Windows.Forms.PictureBox
    Friend WithEvents pbLedBand As System.Windows.Forms.PictureBox
    Friend WithEvents pbLedAtt As System.Windows.Forms.PictureBox
    Friend WithEvents pbLedAnt As System.Windows.Forms.PictureBox
    Friend WithEvents pbLedAmp As System.Windows.Forms.PictureBox
    Friend WithEvents pbRecall As System.Windows.Forms.PictureBox
    Friend WithEvents pbStore As System.Windows.Forms.PictureBox
    Friend WithEvents pbClear As System.Windows.Forms.PictureBox
    Friend WithEvents mnContext As System.Windows.Forms.ContextMenuStrip

    Friend WithEvents SetFrequencyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents I2CSlavesAddressesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WriteTablesIntoHwToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogfileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FirmwareUpdateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BindingSource1 As System.Windows.Forms.BindingSource
    Friend WithEvents PicsDataSet11 As Tiny_CAT.picsDataSet1
    Friend WithEvents mnClient As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnServer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents mnCATcmd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnMinimize As System.Windows.Forms.PictureBox

    '-- Estados de los botones
    Const mn_left = 0
    ''' <summary>
    ''' The two state groups use different values (0 to 2 and 4 to 6), so a single variable can hold
    ''' either kind of code without one being mistaken for the other.
    ''' </summary>
    Const mn_right = 1
    Const mn_pushed = 2
    Const sintonia_pushed = 4
    Const sintonia_left = 5
    Const sintonia_right = 6

    ''' <summary>
    ''' WinForms and the common file dialogs declared above need a single-threaded apartment;
    ''' without this attribute, opening OpenDialog or SaveFileDialog1 can fail.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Uses the My.Forms default instance, so the message loop runs until that same instance
        ' closes.
        Application.Run(My.Forms.Form1)
    End Sub

    ''' <summary>
    ''' An upper bound of -1 makes a zero-length array rather than Nothing, so Length checks work at
    ''' once, but the table must be ReDim'd or assigned before any element is indexed.
    ''' </summary>
    Public Shared tblFr(-1)()() As Decimal
    ''' <summary>
    ''' New String(4) gives indices 0 through 4, one slot for each of the five initializers; adding
    ''' a name means raising the bound too.
    ''' </summary>
    Public Shared tblFrNoms() As String = New String(4) {"table_BAND_A.txt", "table_BAND_B.txt", "table_BAND_C.txt", "table_BAND_D.txt", "table_BAND_E.txt"}
    ''' <summary>
    ''' Starts as an empty jagged array, like tblFr, and must be filled before it is indexed.
    ''' </summary>
    Public Shared tblIniFin(-1)() As Double
    Public help1 As Help
    ''' <summary>
    ''' These control arrays stay Nothing until they are assigned, so any loop over them before then
    ''' throws.
    ''' </summary>
    Public vpbBands() As PictureBox
    Public vpbAtt() As PictureBox
    Public vpbStep() As PictureBox
    Public vpbMem() As PictureBox
    Public vpbAnt() As PictureBox
    Public pbKnob As PictureBox           'La imagen del Knob
    ''' <summary>
    ''' Shared, so the flag is read and written process-wide rather than per form.
    ''' </summary>
    Public Shared bIsConnected As Boolean = False
    Public state As estado
    Public maxKnobImgs As Integer
    Private KnobPos As Point
    ''' <summary>
    ''' Starts True, so the first comparison with a new standby reading sees a change whenever that
    ''' reading is False.
    ''' </summary>
    Public Shared oldStandby As Boolean = True
    Private iCurMem As Integer
    Private bAllowStockMem As Boolean
    Private Shared initLoad As Boolean = False
    Public Shared enUsoBtn As Boolean = False
    Public Shared prueba As Boolean = False
    Public Shared bStopPaso_x_1 As Boolean = False
    Public Shared curTab As Integer = 0
    Public Shared curTab2 As Integer = 0
    ''' <summary>
    ''' ShowWindow command values and the WS_MINIMIZE window-style bit as defined by the Win32 API.
    ''' </summary>
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_SHOWMINIMIZED As Integer = 2
    Private Const SW_SHOWMAXIMIZED As Integer = 3
    Private Const WS_MINIMIZE As Integer = &H20000000
    Public Shared bError1 As Boolean = False
    ''' <summary>
    ''' Shared, so every caller in the process uses one serial-port object.
    ''' </summary>
    Public Shared rs As RS232
    Private USBPort As xjjh.USBClass
    Public DP As xjjh.USBClass.DeviceProperties
    Public Shared bNeedsToClose As Boolean = False

    '-- Buttons Bands Macros Definitions:
    '--------------------------------------------------
    Public bmpFr As Bitmap
    Public bmpC As Bitmap
    Private Panel2 As C_Panel
    Private tbMem1 As ZBobb.AlphaBlendTextBox
    Private tbMem2 As ZBobb.AlphaBlendTextBox
    Private tbMem3 As ZBobb.AlphaBlendTextBox
    Private tbMem4 As ZBobb.AlphaBlendTextBox
    Private tbMem5 As ZBobb.AlphaBlendTextBox
    Private DT1 As DataTable
    Private np1012 As Boolean
    Private np1216 As Boolean
    Private txt, tCodes As String
    Private tCode() As String
    Private zona As String
    Private devId As String
    Private extra As String
    Private rutaExe As String
    Public devStatus As formDevStatus
    Public srv As RemoteServer
    Public cli As RemoteClient
    Public Shared bSrv As Boolean
    Public Shared bCli As Boolean
    Public Shared bPTT As Boolean = False
    Public Shared PTTmsg As String = ""
    Public Shared enUsoBtns As Boolean = False
    ''' <summary>
    ''' Created signaled, so the first WaitOne returns at once and resets the event; after that,
    ''' each Set releases exactly one waiting thread.
    ''' </summary>
    Public Shared autoTimer1 As New AutoResetEvent(True)

    Private Shared isReprogram As Boolean = False
    Private Shared bConnLost As Boolean = False
    Private l As Long
    Private w As Long
    ''' <summary>
    ''' 255 is the largest value a byte can hold.
    ''' </summary>
    Private Const maxByte As Integer = 255
    ''' <summary>
    ''' Shared reference to a form instance, reachable from Shared members that have no Me.
    ''' </summary>
    Public Shared mi As Form1
    ''' <summary>
    ''' -1 matches no zero-based band index, so the first band compared against it always counts as
    ''' a change.
    ''' </summary>
    Private Shared oldBand As Integer = -1
    Private Shared oldCValue As Integer = 0
    Private Shared oldAttValue As Integer = 0

End Class
