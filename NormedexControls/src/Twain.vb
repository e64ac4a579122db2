' Acquires one image from a TWAIN scanner through the twain_32 data source manager and returns it
' as a .NET Image. StartScan opens the manager and the source identified by m_tSrcID. When the
' source's own dialog is hidden, it sends capability settings before calling Scan. Scan enables
' the source, pumps Windows messages until the source reports a transfer, and then pulls a native
' DIB handle. DIBToImage turns that handle into an Image by prefixing a bitmap file header and
' decoding it, then draws red text over it. SelectSource lets the user choose the source that
' later scans open, and every capability call must run between OpenTwain and CloseTwain.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D


Public Class Twain

    ''' <summary>
    ''' These kernel32 memory routines handle the capability containers, the event buffer used by
    ''' Scan and the DIB handle returned by a native transfer.
    ''' </summary>
    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    Private Declare Function GlobalLock Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    Private Declare Function GlobalUnlock Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    Private Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As IntPtr
    Private Declare Sub RtlMoveMemory Lib "kernel32" (ByVal Destination As IntPtr, ByVal Source As IntPtr, ByVal Length&)
    ''' <summary>
    ''' The message pump used by Scan's loop; each message is also offered to the source before it
    ''' is translated and dispatched.
    ''' </summary>
    Private Declare Function GetMessage Lib "user32" Alias "GetMessageA" (ByRef lpMsg As MSG, ByVal hwnd As Integer, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer) As Integer
    Private Declare Function TranslateMessage Lib "user32" (ByRef lpMsg As MSG) As Integer
    Private Declare Function DispatchMessage Lib "user32" Alias "DispatchMessageA" (ByRef lpMsg As MSG) As Integer

    ''' <summary>
    ''' Every DSM_Entry declaration binds ordinal 1 of twain_32.dll and differs only in the type of
    ''' its last argument, so each call picks the overload whose pData matches its DAT code. The ID
    ''' and IntPtr0 forms pass the destination as Integer 0, for requests addressed to the manager
    ''' itself.
    ''' </summary>
    Private Declare Function DSM_EntryCAP Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByRef pDest As TW_IDENTITY, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As TW_CAPABILITY) As Short
    Private Declare Function DSM_EntryIML Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByRef pDest As TW_IDENTITY, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As TW_IMAGELAYOUT) As Short
    Private Declare Function DSM_EntryUI Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByRef pDest As TW_IDENTITY, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As TW_USERINTERFACE) As Short
    Private Declare Function DSM_EntryEVT Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByRef pDest As TW_IDENTITY, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As TW_EVENT) As Short
    Private Declare Function DSM_EntryPXF Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByRef pDest As TW_IDENTITY, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As TW_PENDINGXFERS) As Short
    Private Declare Function DSM_EntryID Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByVal pDest As Integer, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As TW_IDENTITY) As Short
    Private Declare Function DSM_EntryIntPtr Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByRef pDest As TW_IDENTITY, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As IntPtr) As Short
    Private Declare Function DSM_EntryIntPtr0 Lib "twain_32.dll" Alias "#1" (ByRef pOrigin As TW_IDENTITY, ByVal pDest As Integer, ByVal DG As Integer, ByVal DAT As Integer, ByVal MSG As Integer, ByRef pData As IntPtr) As Short

    ''' <summary>
    ''' Holds the last acquired image; DIBToImage replaces it after each converted transfer.
    ''' </summary>
    Private m_Image As Image
    ''' <summary>
    ''' This is indexed by TWAIN_CLASS_COLOURTYPE: 1 bit for BW, 8 for grey and 24 for RGB.
    ''' </summary>
    Private BITDEPTH() As Short = {1, 8, 24}
    ''' <summary>
    ''' The S suffix makes these Short literals, widened to Integer here; they are passed unchanged
    ''' as DG, DAT, MSG and capability codes or compared with DSM return codes.
    ''' </summary>
    Private Const TW_SUCCESS As Integer = &H0
    Private Const GHND As Integer = &H42
    Private Const SRCCOPY As Integer = &HCC0020
    Private Const DIB_RGB_COLORS As Integer = 0
    Private Const S_MANUFACTURER As String = "Sample Imaging Works"
    Private Const S_PRODUCTFAMILY As String = "TwainClass"
    Private Const DG_CONTROL As Integer = &H1S
    Private Const DG_IMAGE As Integer = &H2S
    Private Const MSG_GET As Integer = &H1S
    Private Const MSG_SET As Integer = &H6S
    Private Const MSG_XFERREADY As Integer = &H101S
    Private Const MSG_CLOSEDSREQ As Integer = &H102S
    Private Const MSG_OPENDSM As Integer = &H301S
    Private Const MSG_CLOSEDSM As Integer = &H302S
    Private Const MSG_OPENDS As Integer = &H401S
    Private Const MSG_CLOSEDS As Integer = &H402S
    Private Const MSG_USERSELECT As Integer = &H403S
    Private Const MSG_DISABLEDS As Integer = &H501S
    Private Const MSG_ENABLEDS As Integer = &H502S
    Private Const MSG_PROCESSEVENT As Integer = &H601S
    Private Const MSG_ENDXFER As Integer = &H701S
    Private Const DAT_CAPABILITY As Integer = &H1S
    Private Const DAT_EVENT As Integer = &H2S
    Private Const DAT_IDENTITY As Integer = &H3S
    Private Const DAT_PARENT As Integer = &H4S
    Private Const DAT_PENDINGXFERS As Integer = &H5S
    Private Const DAT_USERINTERFACE As Integer = &H9S
    Private Const DAT_IMAGELAYOUT As Integer = &H102S
    Private Const DAT_IMAGEMEMXFER As Integer = &H103S
    Private Const DAT_IMAGENATIVEXFER As Integer = &H104S
    Private Const TWRC_DSEVENT As Integer = 4
    Private Const TWRC_NOTDSEVENT As Integer = 5
    Private Const TWRC_XFERDONE As Integer = 6
    Private Const TWLG_ENG As Integer = 13
    Private Const TWCY_ENGLISH As Integer = 1
    Private Const TWON_PROTOCOLMAJOR As Integer = 1
    Private Const TWON_ONEVALUE As Integer = 5
    Private Const TWON_PROTOCOLMINOR As Integer = 9
    Private Const ICAP_PIXELTYPE As Integer = &H101S
    Private Const ICAP_UNITS As Integer = &H102S
    Private Const ICAP_PHYSICALWIDTH As Integer = &H1111S
    Private Const ICAP_PHYSICALHEIGHT As Integer = &H1112S
    Private Const ICAP_XRESOLUTION As Integer = &H1118S
    Private Const ICAP_YRESOLUTION As Integer = &H1119S
    Private Const ICAP_BITDEPTH As Integer = &H112BS
    Private Const TWUN_INCHES As Integer = 0
    Private Const TWUN_CENTIMETERS As Integer = 1
    Private Const TWUN_PICAS As Integer = 2
    Private Const TWUN_POINTS As Integer = 3
    Private Const TWUN_TWIPS As Integer = 4
    Private Const TWUN_PIXELS As Integer = 5
    Private Const CAP_XFERCOUNT As Integer = &H1S
    Private Const CAP_INDICATORS As Integer = &H100BS
    Private Const CAP_UICONTROLLABLE As Integer = &H100EI
    Private Const TWPT_BW As Integer = 0
    Private Const TWPT_GRAY As Integer = 1
    Private Const TWPT_RGB As Integer = 2
    Private Const TWBD_BW As Integer = 1
    Private Const TWBD_GRAY As Integer = 8
    Private Const TWBD_RGB As Integer = 24
    Private Const TWTY_INT16 As Integer = &H1S
    Private Const TWTY_UINT16 As Integer = &H4S
    Private Const TWTY_BOOL As Integer = &H6S
    Private Const TWTY_FIX32 As Integer = &H7S

    ''' <summary>
    ''' Item1 and Item2 follow ItemType in memory; for TWTY_FIX32, Item1 carries the whole part and
    ''' Item2 the fraction, and for 16-bit types the value sits in Item1 with Item2 set to 0.
    ''' </summary>
    Private Structure TW_ONEVALUE
        Public ItemType As Short
        Public Item1 As Short
        Public Item2 As Short

        Friend Sub New(ByVal ItemTypeValue As Short, ByVal Item1Value As Short, ByVal Item2Value As Short)
            Me.ItemType = ItemTypeValue
            Me.Item1 = Item1Value
            Me.Item2 = Item2Value
        End Sub
    End Structure

    ''' <summary>
    ''' The three name strings marshal as fixed 34-character ANSI fields, so longer text is
    ''' truncated; the manager fills id for a source once it is opened or selected.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8, CharSet:=CharSet.Ansi)> _
    Public Structure TW_IDENTITY
        Public id As System.IntPtr
        Public Version As TW_VERSION
        Public ProtocolMajor As Short
        Public ProtocolMinor As Short
        Public SupportedGroups1 As Short
        Public SupportedGroups2 As Short
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> _
        Public Manufacturer As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> _
        Public ProductFamily As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> _
        Public ProductName As String
    End Structure

    ''' <summary>
    ''' The values 0, 1 and 2 equal TWPT_BW, TWPT_GRAY and TWPT_RGB, so SetColor sends the enum
    ''' value directly as the pixel type and StartScan uses it as an index into BITDEPTH.
    ''' </summary>
    Public Enum TWAIN_CLASS_COLOURTYPE
        twBW
        twGREY
        twRGB
    End Enum

    ''' <summary>
    ''' The values 0 to 5 line up with TWUN_INCHES through TWUN_PIXELS, so SetMaxImageSize passes
    ''' the enum straight through as the ICAP_UNITS value.
    ''' </summary>
    Public Enum TWAIN_CLASS_UNIT
        twINCHES
        twCENTIMETERS
        tw_PICAS
        twPOINTS
        twTWIPS
        twPIXELS
    End Enum
    Private Structure BITMAPINFOHEADER
        Public biSize As Integer
        Public biWidth As Integer
        Public biHeight As Integer
        Public biPlanes As Short
        Public biBitCount As Short
        Public biCompression As Integer
        Public biSizeImage As Integer
        Public biXPelsPerMeter As Integer
        Public biYPelsPerMeter As Integer
        Public biClrUsed As Integer
        Public biClrImportant As Integer

        ''' <summary>
        ''' Writes the eleven fields in declaration order as little-endian values, 40 bytes in all.
        ''' </summary>
        Friend Sub Write(ByRef bw As BinaryWriter)
            With bw
                .Write(biSize)
                .Write(biWidth)
                .Write(biHeight)
                .Write(biPlanes)
                .Write(biBitCount)
                .Write(biCompression)
                .Write(biSizeImage)
                .Write(biXPelsPerMeter)
                .Write(biYPelsPerMeter)
                .Write(biClrUsed)
                .Write(biClrImportant)
            End With
        End Sub
    End Structure

    Private Structure BITMAPFILEHEADER
        Public bfType As Short
        Public bfSize As Integer
        Public bfReserved1 As Short
        Public bfReserved2 As Short
        Public bfOffBits As Integer

        ''' <summary>
        ''' Writes the 14-byte file header in field order; DIBToImage puts it ahead of the copied
        ''' DIB so Image.FromStream sees a complete bitmap file.
        ''' </summary>
        Friend Sub Write(ByRef bw As BinaryWriter)
            With bw
                .Write(bfType)
                .Write(bfSize)
                .Write(bfReserved1)
                .Write(bfReserved2)
                .Write(bfOffBits)
            End With
        End Sub
    End Structure

    Private Structure BITMAPINFO
        Public bmiHeader As BITMAPINFOHEADER
        Public bmiColors As RGBQUAD
    End Structure

    ''' <summary>
    ''' GetMessage fills this structure, and Scan copies each one into unmanaged memory so the
    ''' source can examine it.
    ''' </summary>
    Private Structure MSG
        Public hwnd As Integer
        Public message As Integer
        Public wParam As Integer
        Public lParam As Integer
        Public time As Integer
        Public pt As POINTAPI
    End Structure

    Private Structure PICBMPBASE
        Public Size As Integer
        Public type As Integer
        Public hBmp As IntPtr
    End Structure

    Private Structure PICTDESC
        Public cbSizeOfStruct As Integer
        Public picType As Integer
        Public hgdiObj As Integer
        Public hPalOrXYExt As Integer
    End Structure

    Private Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure

    Private Structure RGBQUAD
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure

    Private Structure TGUID
        Public Data1 As Integer
        Public Data2 As Short
        Public Data3 As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> _
        Public Data4() As Byte
    End Structure

    ''' <summary>
    ''' pEvent points at the unmanaged copy of the current MSG, and the source writes TWMessage back
    ''' during MSG_PROCESSEVENT.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure TW_EVENT
        Public pEvent As IntPtr
        Public TWMessage As Short
    End Structure

    Private Structure TW_EVENTEX
        Public MsgEvent As MSG
        Public TWMessage As Short
    End Structure

    Private Structure TW_FIX32
        Public Whole As Short
        Public Frac As Short

        ''' <summary>
        ''' Adds the fraction scaled by 1/65536 and converts the sum to Int64; for example, Whole 3
        ''' and Frac 16384 give 3.25, which becomes 3.
        ''' </summary>
        Friend Function ToInt64() As Int64
            Return (Whole + (Frac / 65536))
        End Function

        ''' <summary>
        ''' Integer input always leaves Frac at 0, because iValue minus Whole is zero; for example,
        ''' 8 gives Whole 8 and Frac 0.
        ''' </summary>
        Friend Sub FromInt64(ByVal iValue As Int64)
            Whole = CShort(Int(iValue))
            Frac = CType((iValue - Whole) * 65536, Short)
        End Sub
    End Structure

    Private Structure TW_FRAME
        Public Left As TW_FIX32
        Public Top As TW_FIX32
        Public Right As TW_FIX32
        Public Bottom As TW_FIX32
    End Structure

    ''' <summary>
    ''' SetMaxImageSize reads this with MSG_GET and sends it back with MSG_SET, so the document,
    ''' page and frame numbers round-trip unchanged.
    ''' </summary>
    Private Structure TW_IMAGELAYOUT
        Public Frame As TW_FRAME
        Public DocumentNumber As Integer
        Public PageNumber As Integer
        Public FrameNumber As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Structure TW_CAPABILITY
        Public Cap As Short
        Public ConType As Short
        Public hContainer As IntPtr

        ''' <summary>
        ''' Reads the one-value container that the source returned, then unlocks and frees
        ''' hContainer, so the caller must not call FreeHContainer afterwards; only Item1 is
        ''' returned.
        ''' </summary>
        Friend Function GetValue() As Short
            Dim pContainer As IntPtr
            Dim TW As TW_ONEVALUE
            pContainer = GlobalLock(hContainer)
            TW = CType(Marshal.PtrToStructure(pContainer, GetType(TW_ONEVALUE)), TW_ONEVALUE)
            GlobalUnlock(hContainer)
            GlobalFree(hContainer)
            Return TW.Item1
        End Function

        ''' <summary>
        ''' Allocates unmanaged memory the size of TW_ONEVALUE, writes the value into it and stores
        ''' the handle in hContainer; the caller must call FreeHContainer after the DSM call that
        ''' uses it.
        ''' </summary>
        Friend Sub AllocHContainer(ByVal ItemType As Short, ByVal Item1 As Short, ByVal Item2 As Short)
            Dim hPointer As IntPtr
            Dim pContainer As IntPtr
            Dim TW As TW_ONEVALUE

            TW = New TW_ONEVALUE(ItemType, Item1, Item2)

            hPointer = Marshal.AllocHGlobal(Len(TW))
            pContainer = GlobalLock(hPointer)
            Marshal.StructureToPtr(TW, pContainer, True)
            GlobalUnlock(hPointer)
            hContainer = hPointer
        End Sub

        ''' <summary>
        ''' Pairs with AllocHContainer. The set methods call it after their DSM call whatever that
        ''' call returned, so the container never outlives a single request.
        ''' </summary>
        Friend Sub FreeHContainer()
            Marshal.FreeHGlobal(hContainer)
        End Sub

    End Structure

    ''' <summary>
    ''' Passed with MSG_ENDXFER after each transfer attempt in Scan.
    ''' </summary>
    Private Structure TW_PENDINGXFERS
        Public Count As Short
        Public Reserved1 As Short
        Public Reserved2 As Short
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure TW_VERSION
        Public MajorNum As Short
        Public MinorNum As Short
        Public Language As Short
        Public Country As Short
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=34)> _
        Public Info As String
    End Structure

    ''' <summary>
    ''' ShowUI and ModalUI take 1 or 0, and hParent is the window passed to the constructor.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure TW_USERINTERFACE
        Public ShowUI As Short
        Public ModalUI As Short
        Public hParent As IntPtr
    End Structure

    Private m_lHndMsgWin As IntPtr   'handle of window to receive messages
    Private m_tAppID As TW_IDENTITY  'twain identifier for client application
    Private m_tSrcID As TW_IDENTITY  'twain identifier for scanner
    Private b_CancelScanning As Boolean 'cancel scan operation

    ''' <summary>
    ''' The hWnd passed here becomes the parent for both the manager and the source's dialogs, and
    ''' the same handle is reused for every open and close.
    ''' </summary>
    Public Sub New(ByVal hWnd As IntPtr)
        m_lHndMsgWin = hWnd

        m_tAppID = New TW_IDENTITY
        m_tAppID.id = IntPtr.Zero
        m_tAppID.Version.MajorNum = 1
        m_tAppID.Version.MinorNum = 0
        m_tAppID.Version.Language = TWLG_ENG
        m_tAppID.Version.Country = TWCY_ENGLISH
        m_tAppID.Version.Info = System.Windows.Forms.Application.ProductVersion
        m_tAppID.ProtocolMajor = TWON_PROTOCOLMAJOR
        m_tAppID.ProtocolMinor = TWON_PROTOCOLMINOR
        ' DG_IMAGE Or DG_CONTROL is 2 Or 1, giving 3.
        m_tAppID.SupportedGroups1 = DG_IMAGE Or DG_CONTROL
        m_tAppID.Manufacturer = S_MANUFACTURER
        m_tAppID.ProductFamily = S_PRODUCTFAMILY
        m_tAppID.ProductName = System.Windows.Forms.Application.ProductName

        ' The source identity starts with id zero, and OpenTwain sends it like that until
        ' SelectSource fills it.
        m_tSrcID = New TW_IDENTITY
        m_tSrcID.id = IntPtr.Zero

    End Sub

    ''' <summary>
    ''' Only clears fields and makes no TWAIN calls; StartScan and SelectSource close the source and
    ''' manager themselves before returning.
    ''' </summary>
    Public Sub Dispose()
        'make sure resources are released
        m_tAppID = Nothing
        m_tSrcID = Nothing
        m_Image = Nothing
    End Sub


#Region "   Image rectangle    "


    ''' <summary>
    ''' The rectangle values are read in UnitType units and are sent only when ShowInterface is
    ''' False and both Right and Bottom are above 0.
    ''' </summary>
    <Description("Left position for image rectangle.")> _
    Public Property Left() As Integer
        Get
            Return m_Left
        End Get
        Set(ByVal Value As Integer)
            m_Left = Value
        End Set
    End Property
    Dim m_Left As Integer = 0

    <Description("Right position form image rectangle.")> _
    Public Property Right() As Integer
        Get
            Return m_Right
        End Get
        Set(ByVal Value As Integer)
            m_Right = Value
        End Set
    End Property
    Dim m_Right As Integer = 0

    <Description("Top position form image rectangle.")> _
    Public Property Top() As Integer
        Get
            Return m_Top
        End Get
        Set(ByVal Value As Integer)
            m_Top = Value
        End Set
    End Property
    Dim m_Top As Integer = 0

    <Description("Bottom position for image rectangle.")> _
    Public Property Bottom() As Integer
        Get
            Return m_Bottom
        End Get
        Set(ByVal Value As Integer)
            m_Bottom = Value
        End Set
    End Property
    Dim m_Bottom As Integer = 0

    ''' <summary>
    ''' Sent as ICAP_UNITS before the layout request, so the frame edges are interpreted in this
    ''' unit.
    ''' </summary>
    <Description("Unit type for image rectangle.")> _
    Public Property UnitType() As TWAIN_CLASS_UNIT
        Get
            Return m_Unit
        End Get
        Set(ByVal Value As TWAIN_CLASS_UNIT)
            m_Unit = value
        End Set
    End Property
    Dim m_Unit As TWAIN_CLASS_UNIT = TWAIN_CLASS_UNIT.twINCHES


#End Region

    ''' <summary>
    ''' Default 75 DPI; StartScan sends it only when the interface is hidden and the value is at
    ''' least 72.
    ''' </summary>
    Dim iRes As Short = 75
    <Description("DPI to be used for acquiring operation.")> _
    Public Property Resolution() As Short
        Get
            Return iRes
        End Get
        Set(ByVal Value As Short)
            iRes = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to RGB, which maps to 24 bits through BITDEPTH.
    ''' </summary>
    Dim iColorType As TWAIN_CLASS_COLOURTYPE = TWAIN_CLASS_COLOURTYPE.twRGB
    <Description("Colors to be used for acquiring operation.")> _
    Public Property ColorType() As TWAIN_CLASS_COLOURTYPE
        Get
            Return iColorType
        End Get
        Set(ByVal Value As TWAIN_CLASS_COLOURTYPE)
            iColorType = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only when the interface is hidden; False switches CAP_INDICATORS off, while True leaves
    ''' the source's own setting.
    ''' </summary>
    Dim bProgress As Boolean = True
    <Description("Show progress dialog.")> _
    Public Property ShowProgress() As Boolean
        Get
            Return bProgress
        End Get
        Set(ByVal Value As Boolean)
            bProgress = Value
        End Set
    End Property

    ''' <summary>
    ''' True skips all capability setup and also becomes ShowUI in Scan.
    ''' </summary>
    Dim bInterface As Boolean = True
    <Description("Show standard interface.")> _
    Public Property ShowInterface() As Boolean
        Get
            Return bInterface
        End Get
        Set(ByVal Value As Boolean)
            bInterface = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by DIBToImage after a converted transfer, with the overlay text already drawn in.
    ''' </summary>
    <Description("Return the image acquired.")> _
    Public Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal Value As Image)
            m_Image = Value
        End Set
    End Property

    ''' <summary>
    ''' TW_IDENTITY is a structure, so callers get a copy, and changing it does not affect the
    ''' identity this class uses.
    ''' </summary>
    <Description("Return the current twain source identifier.")> _
    Public ReadOnly Property SourceID() As TW_IDENTITY
        Get
            Return m_tSrcID
        End Get
    End Property


#Region "   Public interface    "


    ''' <summary>
    ''' Returns 0 or the first nonzero DSM or helper code. Every failure after a successful
    ''' OpenTwain calls CloseTwain first, so the manager is not left open.
    ''' </summary>
    <Description("Start a scanning.")> _
    Public Function StartScan() As Integer
        Dim iChildError As Integer

        ' OpenTwain already closes the manager when the source fails to open, so no CloseTwain is
        ' needed here.
        iChildError = OpenTwain()
        If iChildError <> 0 Then Return iChildError

        If Not bInterface Then
            ' Returns 1 when the source reports it cannot run without its own dialog, which ends
            ' the hidden-interface path.
            iChildError = IsUIControllable()
            If iChildError Then
                CloseTwain()
                Return iChildError
            End If

            If Not bProgress Then
                ' The result is not checked, so a source that rejects this setting still scans.
                Call DoNotShowIndicators()
            End If

            'define rectangle using current unit
            If m_Right > 0 And m_Bottom > 0 Then
                iChildError = SetMaxImageSize(m_Left, m_Top, m_Right, m_Bottom, m_Unit)
                If iChildError Then
                    CloseTwain()
                    Return iChildError
                End If
            End If

            ' A value below 72 skips the request, leaving the source's own resolution; for
            ' example, 150 sets both X and Y to 150.
            If iRes >= 72 Then
                iChildError = SetResolution(iRes)
                If iChildError Then
                    CloseTwain()
                    Return iChildError
                End If
            End If

            iChildError = SetColor(iColorType)
            If iChildError Then
                CloseTwain()
                Return iChildError
            End If

            ' BITDEPTH is indexed by the color type; for example, twGREY (1) gives 8 bits.
            ' SetColor runs first because the bit depth depends on the pixel type.
            iChildError = SetBitDepth(BITDEPTH(iColorType))
            If iChildError Then
                CloseTwain()
                Return iChildError
            End If

            ' Asks for a single image, matching Scan's one native transfer per call.
            iChildError = SetNumberOfImages(1)
            If iChildError Then
                CloseTwain()
                Return iChildError
            End If
        End If

        ' In VB CInt(True) is -1, and Scan takes its absolute value, so ShowUI becomes 1; False
        ' gives 0.
        iChildError = Scan(CInt(bInterface))
        If iChildError Then
            CloseTwain()
            Return iChildError
        End If

        ' The close result is returned, so a failure to close the manager is reported even after a
        ' successful scan.
        iChildError = CloseTwain()
        If iChildError Then Return iChildError

        Return TW_SUCCESS

    End Function

    <Description("Select TWAIN source.")> _
    Public Function SelectSource() As Integer

        Dim iChildError As Integer

        iChildError = OpenTwain()
        If iChildError Then Return iChildError


        ' OpenTwain opened the default source; it is closed while its identity is still at hand.
        DSM_EntryID(m_tAppID, 0, DG_CONTROL, DAT_IDENTITY, MSG_CLOSEDS, m_tSrcID)
        '   clear any previous source
        m_tSrcID = Nothing
        m_tSrcID = New TW_IDENTITY
        m_tSrcID.id = IntPtr.Zero
        ' The selection dialog writes the chosen identity into m_tSrcID, which stays in the field,
        ' so the next StartScan opens that source.
        iChildError = DSM_EntryID(m_tAppID, 0, DG_CONTROL, DAT_IDENTITY, MSG_USERSELECT, m_tSrcID)

        ' On a nonzero result the manager is closed and reopened, and the CloseTwain below closes
        ' it again; the selection result is what the method returns.
        If iChildError Then
            Call CloseTwain()
            Call OpenTwain()
        End If
        CloseTwain()

        Return iChildError

    End Function

    <Description("Cancel scanning operation")> _
    Public Sub CancelOperation()
        b_CancelScanning = True
    End Sub

#End Region

#Region "   Private interface   "

    ''' <summary>
    ''' Opens the manager with the parent window and then the source named by m_tSrcID, returning 0
    ''' on success or the failing call's code.
    ''' </summary>
    Private Function OpenTwain() As Integer

        Dim iChildError As Integer

        ' For DAT_PARENT, the window handle itself is the data and is passed by reference.
        iChildError = DSM_EntryIntPtr0(m_tAppID, 0, DG_CONTROL, DAT_PARENT, MSG_OPENDSM, m_lHndMsgWin)

        If iChildError Then Return iChildError
        iChildError = DSM_EntryID(m_tAppID, 0, DG_CONTROL, DAT_IDENTITY, MSG_OPENDS, m_tSrcID)

        ' If the source fails to open, the manager is closed again so it is not left open between
        ' calls, and the source's error is returned.
        If iChildError Then DSM_EntryIntPtr0(m_tAppID, 0, DG_CONTROL, DAT_PARENT, MSG_CLOSEDSM, m_lHndMsgWin)

        Return iChildError

    End Function

    ''' <summary>
    ''' Closes the source and then the manager; the source-close result is ignored and the
    ''' manager-close result is returned.
    ''' </summary>
    Private Function CloseTwain() As Integer

        DSM_EntryID(m_tAppID, 0, DG_CONTROL, DAT_IDENTITY, MSG_CLOSEDS, m_tSrcID)
        Return DSM_EntryIntPtr0(m_tAppID, 0, DG_CONTROL, DAT_PARENT, MSG_CLOSEDSM, m_lHndMsgWin)

    End Function

    ''' <summary>
    ''' Sets CAP_INDICATORS to a Boolean 0 and frees the container whatever the call returned.
    ''' </summary>
    Private Function DoNotShowIndicators() As Integer
        Dim capability As TW_CAPABILITY
        Dim iChildError As Integer
        capability.ConType = TWON_ONEVALUE
        capability.Cap = CAP_INDICATORS
        capability.AllocHContainer(TWTY_BOOL, 0, 0)
        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        Return iChildError

    End Function

    ''' <summary>
    ''' Zeroing the structure sends a null hContainer with MSG_GET; GetValue then reads and frees
    ''' the container the source returned, which is why no FreeHContainer follows.
    ''' </summary>
    Private Function IsUIControllable() As Integer
        Dim capability As TW_CAPABILITY
        Dim iChildError As Integer
        capability = Nothing
        capability.ConType = TWON_ONEVALUE
        capability.Cap = CAP_UICONTROLLABLE

        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_GET, capability)
        If iChildError Then Return iChildError

        If capability.GetValue() <> 1 Then Return 1

        Return TW_SUCCESS

    End Function

    ''' <summary>
    ''' Sets the unit first so the layout is read and written in that unit, then reads the current
    ''' layout, overwrites the frame edges and sends it back. For example, Left 1, Top 1, Right 5
    ''' and Bottom 7 in inches give a frame of those whole values with no fraction.
    ''' </summary>
    Private Function SetMaxImageSize(ByVal iLeft As Integer, _
                                      ByVal iTop As Integer, _
                                      ByVal iRight As Integer, _
                                      ByVal iBottom As Integer, _
                                      ByVal iUnits As Integer) As Integer

        Dim iChildError As Integer
        Dim capability As TW_CAPABILITY
        'let's select current unit
        capability.ConType = TWON_ONEVALUE
        capability.Cap = ICAP_UNITS
        capability.AllocHContainer(TWTY_UINT16, iUnits, 0)
        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        If iChildError Then Return iChildError

        Dim imagedim As TW_IMAGELAYOUT
        iChildError = DSM_EntryIML(m_tAppID, m_tSrcID, DG_IMAGE, DAT_IMAGELAYOUT, MSG_GET, imagedim)
        If iChildError Then Return iChildError

        ' Right and Bottom overwrite the source's values only when positive; Left and Top are
        ' always written, including 0.
        If iRight > 0 Then imagedim.Frame.Right.FromInt64(iRight)
        If iBottom > 0 Then imagedim.Frame.Bottom.FromInt64(iBottom)

        imagedim.Frame.Left.FromInt64(iLeft)
        imagedim.Frame.Top.FromInt64(iTop)

        iChildError = DSM_EntryIML(m_tAppID, m_tSrcID, DG_IMAGE, DAT_IMAGELAYOUT, MSG_SET, imagedim)
        ' A return code of 2 is accepted as success, the same as 0.
        If iChildError = 2 Then iChildError = 0
        Return iChildError

    End Function

    ''' <summary>
    ''' Sends the same DPI for X and Y as FIX32, with the whole part in Item1 and fraction 0; for
    ''' example, 300 becomes whole 300 and fraction 0. If X fails, Y is not attempted.
    ''' </summary>
    Private Function SetResolution(ByVal iRes As Short) As Integer

        Dim iChildError As Integer
        Dim capability As TW_CAPABILITY
        capability.ConType = TWON_ONEVALUE
        capability.Cap = ICAP_XRESOLUTION
        capability.AllocHContainer(TWTY_FIX32, iRes, 0)
        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        If iChildError Then Return iChildError

        ' The capability variable is reused; AllocHContainer stores a fresh handle after the
        ' previous one was freed.
        capability.ConType = TWON_ONEVALUE
        capability.Cap = ICAP_YRESOLUTION
        capability.AllocHContainer(TWTY_FIX32, iRes, 0)
        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        Return iChildError

    End Function

    ''' <summary>
    ''' The enum value is narrowed to Short and sent directly as the pixel type.
    ''' </summary>
    Private Function SetColor(ByVal iColorType As Short) As Integer

        Dim iChildError As Integer
        Dim capability As TW_CAPABILITY

        capability.Cap = ICAP_PIXELTYPE
        capability.ConType = TWON_ONEVALUE
        capability.AllocHContainer(TWTY_UINT16, iColorType, 0)
        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        Return iChildError

    End Function

    Private Function SetBitDepth(ByVal iBitDepth As Short) As Integer

        Dim iChildError As Integer
        Dim capability As TW_CAPABILITY

        '*** BITDEPTH MUST BE SET AFTER PIXELTYPE ***
        capability.Cap = ICAP_BITDEPTH
        capability.ConType = TWON_ONEVALUE
        capability.AllocHContainer(TWTY_UINT16, iBitDepth, 0)
        iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        Return iChildError

    End Function

    ''' <summary>
    ''' The container is allocated even when iNum is 0 or less; no request is sent in that case, 0
    ''' is returned and the container is still freed.
    ''' </summary>
    Private Function SetNumberOfImages(ByVal iNum As Short) As Integer

        Dim iChildError As Integer
        Dim capability As TW_CAPABILITY
        capability.Cap = CAP_XFERCOUNT
        capability.ConType = TWON_ONEVALUE
        capability.AllocHContainer(TWTY_INT16, iNum, 0)
        iChildError = 0
        If iNum > 0 Then iChildError = DSM_EntryCAP(m_tAppID, m_tSrcID, DG_CONTROL, DAT_CAPABILITY, MSG_SET, capability)
        capability.FreeHContainer()
        Return iChildError

    End Function

    ''' <summary>
    ''' Enables the source, waits for transfer-ready in a message loop, takes a native DIB, ends the
    ''' transfer, converts the image and disables the source. Each exit frees the event buffer and
    ''' any DIB handle still held, and most exits return the disable call's result.
    ''' </summary>
    Private Function Scan(ByVal ShowInterface As Integer) As Integer
        Dim iChildError As Integer
        Dim hBmp As IntPtr
        Dim uImage As TW_USERINTERFACE
        Dim tEvent As MSG
        Dim pxfers As TW_PENDINGXFERS
        Dim hInterface As System.IntPtr
        Dim twEvent As TW_EVENT

        ' Cleared here so a CancelOperation from an earlier scan does not stop this one.
        b_CancelScanning = False
        uImage.ShowUI = CType(System.Math.Abs(ShowInterface), Short)
        uImage.ModalUI = 1
        uImage.hParent = m_lHndMsgWin

        iChildError = DSM_EntryUI(m_tAppID, m_tSrcID, DG_CONTROL, DAT_USERINTERFACE, MSG_ENABLEDS, uImage)
        If iChildError Then Return iChildError

        ' One unmanaged buffer the size of MSG is reused for every message; it stays locked for
        ' the whole loop and is freed on each exit path below.
        hInterface = Marshal.AllocHGlobal(Len(tEvent))
        twEvent.pEvent = GlobalLock(hInterface)
        ' GetMessage returns 0 on a quit message, which also ends the loop.
        Do While GetMessage(tEvent, 0, 0, 0)
            ' Cleared so a TWMessage left from the previous message is not acted on.
            twEvent.TWMessage = 0
            Marshal.StructureToPtr(tEvent, twEvent.pEvent, True)
            ' The return code is not checked, because only TWMessage steers the loop; messages are
            ' translated and dispatched whether or not the source claimed them.
            iChildError = DSM_EntryEVT(m_tAppID, m_tSrcID, DG_CONTROL, DAT_EVENT, MSG_PROCESSEVENT, twEvent)
            Select Case twEvent.TWMessage
                ' Transfer-ready leaves the loop before that message is dispatched.
                Case MSG_XFERREADY
                    Exit Do
                ' A close request skips the transfer and goes straight to disabling the source.
                Case MSG_CLOSEDSREQ
                    GoTo CloseSource
            End Select
            Call TranslateMessage(tEvent)
            Call DispatchMessage(tEvent)
            ' Checked after dispatch, so CancelOperation takes effect only when called from code
            ' that this loop dispatches on the same thread.
            If b_CancelScanning Then Exit Do
        Loop

        ' Leaving by cancel or by a quit message also reaches this request. The DIB handle comes
        ' back in hBmp, and only TWRC_XFERDONE (6) counts as a completed transfer.
        iChildError = DSM_EntryIntPtr(m_tAppID, m_tSrcID, DG_IMAGE, DAT_IMAGENATIVEXFER, MSG_GET, hBmp)
        '   check the return value
        If iChildError <> TWRC_XFERDONE Then
            '   cleanup any image
            If Not System.Object.Equals(hBmp, IntPtr.Zero) Then
                ' On a failed transfer, any returned handle is freed, the pending transfer is
                ' ended, the buffer is released and the disable call's result is returned.
                GlobalFree(hBmp)
            End If
            '   signal we are finished with the acquisition
            DSM_EntryPXF(m_tAppID, m_tSrcID, DG_CONTROL, DAT_PENDINGXFERS, MSG_ENDXFER, pxfers)
            GlobalUnlock(hInterface)
            Marshal.FreeHGlobal(hInterface)
            Return DSM_EntryUI(m_tAppID, m_tSrcID, DG_CONTROL, DAT_USERINTERFACE, MSG_DISABLEDS, uImage)
        End If

        '   we need to finish the acquisition
        iChildError = DSM_EntryPXF(m_tAppID, m_tSrcID, DG_CONTROL, DAT_PENDINGXFERS, MSG_ENDXFER, pxfers)

        '   This is the point in the sequence where you put the image somewhere...
        If iChildError Then
            ' If ending the transfer fails, the image is discarded with the same cleanup.
            If Not System.Object.Equals(hBmp, IntPtr.Zero) Then
                GlobalFree(hBmp)
            End If
            GlobalUnlock(hInterface)
            Marshal.FreeHGlobal(hInterface)
            Return DSM_EntryUI(m_tAppID, m_tSrcID, DG_CONTROL, DAT_USERINTERFACE, MSG_DISABLEDS, uImage)
        End If

        '   Acquisition is done.. Let's convert the image

        If DIBToImage(hBmp) Then
            ' A nonzero result means conversion failed; the handle is freed here only if
            ' DIBToImage did not already free it and zero it.
            If Not System.Object.Equals(hBmp, IntPtr.Zero) Then
                GlobalFree(hBmp)
            End If
            GlobalUnlock(hInterface)
            Marshal.FreeHGlobal(hInterface)
            Return DSM_EntryUI(m_tAppID, m_tSrcID, DG_CONTROL, DAT_USERINTERFACE, MSG_DISABLEDS, uImage)
        End If

' Reached after a converted image or a close request. hBmp is freed here only if disabling fails
' and the handle is nonzero; after a conversion DIBToImage has zeroed it, and on a close request
' it was never assigned.
CloseSource:
        iChildError = DSM_EntryUI(m_tAppID, m_tSrcID, DG_CONTROL, DAT_USERINTERFACE, MSG_DISABLEDS, uImage)
        If iChildError Then
            If Not System.Object.Equals(hBmp, IntPtr.Zero) Then
                GlobalFree(hBmp)
            End If
        End If
        GlobalUnlock(hInterface)
        Marshal.FreeHGlobal(hInterface)
        Return iChildError
    End Function

    ''' <summary>
    ''' Returns 2 when the handle cannot be locked, Err.Number when decoding throws, and 0
    ''' otherwise. hBmp is ByRef so Scan sees it zeroed once freed.
    ''' </summary>
    Private Function DIBToImage(ByRef hBmp As IntPtr) As Integer

        Dim pImage As IntPtr
        Dim bmpColor As RGBQUAD
        Dim DataSize As Integer
        Dim pBinary() As Byte

        pImage = GlobalLock(hBmp)
        If System.Object.Equals(pImage, IntPtr.Zero) Then
            Return 2
        End If

        Dim bmpInHeader As BITMAPINFOHEADER
        bmpInHeader = CType(Marshal.PtrToStructure(pImage, GetType(BITMAPINFOHEADER)), BITMAPINFOHEADER)

        With bmpInHeader
            ' A biClrUsed of 0 at 8 bits or fewer stands for the full palette of 2^biBitCount entries.
            If .biClrUsed = 0 And .biBitCount <= 8 Then .biClrUsed = 1 << .biBitCount
            ' Each row is rounded up to a whole number of 32-bit words. For example, 100 pixels at
            ' 24 bits with height 50 gives ((2400+31)\32)*4 = 300 bytes per row, 15000 bytes of
            ' pixels, 40 bytes of header and no palette, so 15040 in total.
            DataSize = Len(bmpInHeader) + ((.biClrUsed * Len(bmpColor))) + ((((.biWidth * .biBitCount) + 31) \ 32) * 4 * .biHeight)

            ' The copy length comes from the header fields rather than from the handle's size.
            ReDim pBinary(DataSize - 1)
            Marshal.Copy(pImage, pBinary, 0, DataSize)
        End With

        Dim BMPHeader As BITMAPFILEHEADER

        With BMPHeader
            ' bfSize covers the file header plus the copied DIB, and bfOffBits skips the file
            ' header, the info header and the palette; a 1-bit image adds 2 entries of 4 bytes
            ' each.
            .bfType = 19778
            .bfSize = Len(BMPHeader) + (DataSize)
            .bfOffBits = Len(BMPHeader) + Len(bmpInHeader) + (bmpInHeader.biClrUsed * Len(bmpColor))
        End With
        Dim bwOut As BinaryWriter
        Dim msOut As MemoryStream
        Dim imgIn As Image
        Try
            ' The writer puts the header at the start of the stream and the DIB bytes follow it;
            ' the position is rewound so decoding starts at the header.
            msOut = New MemoryStream(Len(BMPHeader) + pBinary.Length)

            bwOut = New BinaryWriter(msOut)
            BMPHeader.Write(bwOut)
            msOut.Write(pBinary, 0, pBinary.Length)
            msOut.Position = 0
            imgIn = Image.FromStream(msOut)
            ' 1-bit images go through ConvertPaletteBW; every other format is kept as decoded.
            If imgIn.PixelFormat = PixelFormat.Format1bppIndexed Then
                m_Image = ConvertPaletteBW(CType(imgIn, Bitmap))
            Else
                m_Image = imgIn
            End If
        Catch Ex As Exception
            ' The Finally block still closes the streams and unlocks and frees the handle before
            ' this value is returned.
            Return Err.Number
        Finally
            If Not IsNothing(bwOut) Then
                bwOut.Close()
            End If
            If Not IsNothing(msOut) Then
                msOut.Close()
            End If
            GlobalUnlock(hBmp)
            ' GlobalFree returns zero on success, and only then is hBmp zeroed, so Scan does not
            ' free it again.
            If System.Object.Equals(GlobalFree(hBmp), IntPtr.Zero) Then
                hBmp = IntPtr.Zero
            End If
        End Try

        ' The overlay is drawn on a 32-bit ARGB copy because Graphics.FromImage cannot draw onto
        ' indexed formats such as the 1-bit result.
        Dim iWidth As Long = m_Image.Width
        Dim iHeight As Long = m_Image.Height

        ' The font height is 10% of the image height; for example, a 1000-pixel image gets
        ' 100-pixel text.
        Dim fntWatermark As Font = New Font("Arial", CType(iHeight * 0.1, Single), FontStyle.Bold, GraphicsUnit.Pixel)
        Dim brText As Brush = New SolidBrush(Color.Red)
        Dim btmp As Bitmap = New Bitmap(CType(iWidth, Integer), CType(iHeight, Integer), PixelFormat.Format32bppArgb)
        Dim gfx As Graphics = Graphics.FromImage(btmp)

        gfx.DrawImage(m_Image, 0, 0, iWidth, iHeight)

        gfx.TranslateTransform(0, 0)
        ' The angle scales with the aspect ratio: 800 wide by 1000 high gives 45 degrees, and 1000
        ' wide by 800 high gives 28.8 degrees.
        gfx.RotateTransform(CType(36 * (iHeight / iWidth), Single))
        gfx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ' The text starts a third of the way across the top edge, measured in the rotated
        ' coordinates.
        gfx.DrawString(DVER, fntWatermark, brText, CType(iWidth / 3, Single), 0, StringFormat.GenericTypographic)
        gfx.Dispose()
        ' The clone becomes the result so that the working bitmap, font and brush can be disposed
        ' afterwards.
        m_Image = CType(btmp.Clone(), Image)
        fntWatermark.Dispose()
        brText.Dispose()
        btmp.Dispose()

        Return 0
    End Function

    ''' <summary>
    ''' DIBToImage draws this text onto every converted image.
    ''' </summary>
    Private DVER As String = "DEMO VERSION" 'burn text

    ''' <summary>
    ''' Puts the palette entry with the higher ARGB value at index 0, swapping the two entries and
    ''' inverting every bit so each pixel keeps its color. With black at 0 and white at 1, the
    ''' entries become white and black, and a byte &amp;B11110000 becomes &amp;B00001111.
    ''' </summary>
    Private Function ConvertPaletteBW(ByVal bmpImage As Bitmap) As Bitmap
        Dim bData As BitmapData
        Dim pPalette As ColorPalette
        Dim pBlack As Object
        Dim pWhite As Object

        ' Any other pixel format is returned unchanged.
        If bmpImage.PixelFormat <> PixelFormat.Format1bppIndexed Then
            Return bmpImage
        End If

        ' A missing palette is replaced by one taken from a temporary 1-bit bitmap.
        If IsNothing(bmpImage.Palette) Then
            Dim tmp As New Bitmap(1, 1, PixelFormat.Format1bppIndexed)
            tmp.Palette.Entries.SetValue(Color.Black, 0)
            tmp.Palette.Entries.SetValue(Color.White, 1)
            bmpImage.Palette = tmp.Palette
            tmp.Dispose()
        End If

        pPalette = bmpImage.Palette
        With pPalette
            pBlack = .Entries.GetValue(0)
            pWhite = .Entries.GetValue(1)
            ' ToArgb values are signed, with black -16777216 and white -1, so black at index 0
            ' fails this test and triggers the swap, while white at index 0 returns at once. The
            ' check is late-bound because the entries are held as Object.
            If pBlack.ToArgb > pWhite.ToArgb Then
                Return bmpImage
            End If
            .Entries.SetValue(pWhite, 0)
            .Entries.SetValue(pBlack, 1)
            ' The Palette getter returns a copy, so the modified palette must be assigned back.
            bmpImage.Palette = pPalette
        End With
        ' Locks the whole bitmap for reading and writing in its own 1-bit format, so Stride and
        ' Scan0 describe the packed rows.
        bData = bmpImage.LockBits(New Rectangle(0, 0, bmpImage.Width, bmpImage.Height), ImageLockMode.ReadWrite, PixelFormat.Format1bppIndexed)

        For iH As Integer = 0 To bmpImage.Height - 1
            ' Runs over every byte of Stride, padding included, and XOR &HFF flips all eight pixel
            ' indexes in each byte to match the swapped palette.
            For iW As Integer = 0 To bData.Stride - 1
                Marshal.WriteByte(bData.Scan0, (iH * bData.Stride) + iW, CByte(Marshal.ReadByte(bData.Scan0, (iH * bData.Stride) + iW) Xor &HFF))
            Next
        Next
        bmpImage.UnlockBits(bData)

        Return bmpImage
    End Function

#End Region

End Class
