' Declares nested data types for the Loginscript form: a small class describing an installed
' printer, structures whose field names follow Win32 printer and recycle-bin records, and two
' small records. Apart from the PrinterDetails constructor, these are plain field holders with no
' logic. PRINTER_DEFAULTS embeds a whole DEVMODE.
Imports Microsoft.Win32
Imports Microsoft.Win32.TaskScheduler
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Management
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Partial Public Class Loginscript
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Holds one printer's name, port and default flag; every field stays public and writable after
    ''' construction.
    ''' </summary>
    Public Class PrinterDetails
        Public Name As String
        Public Port As String
        Public isDefault As Boolean
        ''' <summary>
        ''' Me. is required because each parameter shares its field's name; without it each
        ''' assignment would copy a parameter onto itself and leave the fields empty.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Port As String, ByVal isDefault As Boolean)
            Me.Name = Name
            Me.Port = Port
            Me.isDefault = isDefault
        End Sub
    End Class

    'Things we need to do printer map the user
    <StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure DEVMODE
        Public dmDeviceName As String
        Public dmSpecVersion As Integer
        Public dmDriverVersion As Integer
        Public dmSize As Integer
        Public dmDriverExtra As Integer
        ''' <summary>
        ''' In VB, Long is 64-bit and Integer is 32-bit, so each field's width follows the type
        ''' chosen here.
        ''' </summary>
        Public dmFields As Long
        ' union fields: We will flatten the union
        Public dmOrientation As Integer
        Public dmPaperSize As Integer
        Public dmPaperLength As Integer
        Public dmPaperWidth As Integer
        Public dmScale As Integer
        Public dmCopies As Integer
        Public dmDefaultSource As Integer
        Public dmPrintQuality As Integer
        ' Unions merging
        Public dmColor As Integer
        Public dmDuplex As Integer
        Public dmYResolution As Integer
        Public dmTTOption As Integer
        Public dmCollate As Integer
        Public dmFormName As String
        Public dmUnusedPadding As Integer
        Public dmBitsPerPel As Long
        Public dmPelsWidth As Long
        Public dmPelsHeight As Long
        Public dmDisplayFlags As Long
        Public dmDisplayFrequency As Long
    End Structure

    Public Structure PRINTER_DEFAULTS
        Public pDatatype As String
        ''' <summary>
        ''' Carries a full DEVMODE value inline, whereas PRINTER_INFO_2.pDevMode is only an IntPtr
        ''' address.
        ''' </summary>
        Public pDevMode As DEVMODE
        Public DesiredAccess As Long
    End Structure
    Private Structure PRINTER_INFO_2
        Public pServerName As String
        Public pPrinterName As String
        Public pShareName As String
        Public pPortName As String
        Public pDriverName As String
        Public pComment As String
        Public pLocation As String
        ''' <summary>
        ''' These IntPtr fields hold addresses whose target data must be read separately.
        ''' </summary>
        Public pDevMode As IntPtr
        Public pSepFile As String
        Public pPrintProcessor As String
        Public pDatatype As String
        Public pParameters As String
        Public pSecurityDescriptor As IntPtr
        Public Attributes As Integer
        Public Priority As Integer
        Public DefaultPriority As Integer
        Public StartTime As Integer
        Public UntilTime As Integer
        Public Status As Integer
        Public cJobs As Integer
        Public AveragePPM As Integer
    End Structure


    ''' <summary>
    ''' By Win32 convention, cbSize must hold the structure's byte size before the record is passed
    ''' to a recycle-bin query.
    ''' </summary>
    Private Structure SHQUERYRBINFO
        Public cbSize As Integer
        Public i64Size As Long
        Public i64NumItems As Long
    End Structure

    ''' <summary>
    ''' Splits a 64-bit unsigned value into two 32-bit halves: value = HighPart × 2^32 + LowPart, so
    ''' HighPart 1 with LowPart 0 gives 4294967296.
    ''' </summary>
    Private Structure ULARGE_INTEGER
        Dim LowPart As Integer
        Dim HighPart As Integer
    End Structure

    Private Structure cfg
        Public height As Integer
        Public Width As Integer
        Public color As String
    End Structure


    ''' <summary>
    ''' The size is kept as a String, so any formatting happens before it is stored.
    ''' </summary>
    Private Structure details
        Public numberOFitems As Integer
        Public itemsSize As String
    End Structure

End Class
