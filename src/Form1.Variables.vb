' Holds the form's constructor, disposal and the instance fields that its other partial-class code
' shares: lookup tables, knob-drag coordinates, USB identifiers and retry counters, button bitmap
' arrays, scale bounds, a dataset with a database file name, and a seeded random generator. Every
' field initializer runs once, when the form is constructed, before InitializeComponent.
Imports System.IO
Imports System.Threading
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The designer's components container is released only when disposing is true; the base form's
    ''' Dispose is called in both cases.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " VARIABLES DECLARATION "

#Region " paso de VB6 "
    ' International Usage    
    Private us As New CultureInfo("en-US")

    ''' <summary>
    ''' Four entries, so valid indices run from 0 to 3.
    ''' </summary>
    Private vPaso() As Integer = {1, 2, 5, 10}
    Private vAttn() As Integer = {0, 6, 12, 18}
    Private oldTunningValue As Integer = 1
#End Region

#Region " Knob tunning "
    Dim numKnobImg As Integer = 0
    Dim bKnobDrag As Boolean = False
    Private coordMouseOld As New Point(-1, -1)
    Private coordDif As New Point(-1, -1)
    Private coordSgnXOld As Integer = 0
    Private coordSgnYOld As Integer = 0
#End Region

#Region "Cerrar si estan desconectados "
    Private nCloseMe As Integer = 0
#End Region

#Region " Frequency variable "
    Dim bSetFr As Boolean = False
#End Region

#Region " interfase usb  "

    Dim nIntentos As Integer = 0
    Dim enUso As Integer = -1
    Public initiated As Boolean = False
    Private path As String = Application.ExecutablePath

    Public VID As UInt32 = &H6017 ' The Vendor ID
    Public PID As UInt32 = &H262B  ' The Product ID

    ''' <summary>
    ''' Captures the clock once, when the form instance is created, and is not refreshed afterwards.
    ''' </summary>
    Dim ts As New TimeSpan(Now.Ticks)

    Public dlgMsg1 As New dlgMsg
    Dim nIntentosGnral As Integer = 0
#End Region

#Region " Start form"
#End Region

#Region " Mag "
    ''' <summary>
    ''' In VB the number is the upper bound, so (6) holds seven bitmaps (indices 0 to 6) and (0)
    ''' holds one.
    ''' </summary>
    Dim bmpBtnBandOFF(6) As Bitmap
    Dim bmpBtnBandON(6) As Bitmap
    Dim bmpBtnAttOFF(3) As Bitmap
    Dim bmpBtnAttON(3) As Bitmap
    Dim bmpBtnAntOFF(1) As Bitmap
    Dim bmpBtnAntON(1) As Bitmap
    Dim bmpBtnAmpOFF(0) As Bitmap
    Dim bmpBtnAmpON(0) As Bitmap
    Dim bmpBtnMemOFF(2) As Bitmap
    Dim bmpBtnMemON(2) As Bitmap

    Public vpbTxt(6) As PictureBox
    Dim vtbTxtMem(4) As ZBobb.AlphaBlendTextBox

    Public scaleIni As Integer = 95
    Dim scaleFin As Integer = 690
    ''' <summary>
    ''' Computed once at construction as 690 - 95 = 595; assigning scaleIni later does not update
    ''' scaleW.
    ''' </summary>
    Public scaleW As Integer = scaleFin - scaleIni

#End Region

#Region " minimize "
    Dim bMinimize As New TimeSpan(0)
#End Region

#End Region

#Region " FUNCTIONS "
#Region " genrales "
#Region " FUNCTIONS TO PROGRAM VIA ICSP "

    'Variables Declaration
    Dim bCtrlBox As Boolean = False
    ''' <summary>
    ''' Starts unsignaled, so a WaitOne call blocks until Set is called.
    ''' </summary>
    Dim wait As New Threading.ManualResetEvent(False)
    Dim dtenuso As Boolean = False

    Dim nomPic As String = "18F4455"
    Dim pConfig As Integer = 0
    Dim potReprogramar As Boolean = True
    Dim Bulk As String = ""


#End Region

#End Region

#End Region

#Region " Data Base "

    Dim ds As New DataSet
    Dim db As String = "pics.mdb"

#End Region

#Region " FUNCTIONS TO FIND THE USB-ISS KIT "
    ' ------------------------------------------------

#End Region

#Region "Busy"
    ''' <summary>
    ''' Seed 1 makes the sequence identical on every run.
    ''' </summary>
    Private rnd As New Random(1)
    Private bPTTinit As Boolean = False
#End Region

#Region "HotKey"

    ''' <summary>
    ''' Base value of the Windows range for application-defined messages.
    ''' </summary>
    Public WM_USER As Int32 = &H400

#End Region

End Class
