' Wraps a native fingerprint reader library in a PictureBox that polls the sensor from the timer
' tmrCheck. A tick opens the driver, reads a raw image and checks presence, texture and finger
' position. It copies an accepted image to a backup, builds a template, then closes the driver and
' restarts the timer. Results reach callers through FingerIn, FingerOut and Errors, and the last
' code is kept in Status. InitializePB must run first, because it sizes the image and template
' buffers that the native calls write into. OnPaint draws the backup image, and VerifyFinger
' matches a caller's template against that same backup.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Drawing.Imaging

Namespace Controls
<ProgId("FingerPrintNET.FingerPrint"), _
ToolboxBitmapAttribute(GetType(Normedex.Controls.FingerPrint), "pfinger.bmp")> _
Public Class FingerPrint
    Inherits System.Windows.Forms.PictureBox

#Region " FingerPrint Control Functions "

#Region " Events "

    ''' <summary>
    ''' Raised when a scan passes every check and the previous status was not PBOK.
    ''' </summary>
    Public Event FingerIn()
    ''' <summary>
    ''' Raised once when the finger leaves, detected by comparing m_Bak with m_Finger.
    ''' </summary>
    Public Event FingerOut()
    ''' <summary>
    ''' Raised on each tick that fails, not only on a change, so a finger held badly repeats the
    ''' same error every Interval.
    ''' </summary>
    Public Event Errors(ByVal Number As Integer, ByVal Description As String)

#End Region

#Region " Properties "

    ''' <summary>
    ''' The polling period of tmrCheck, which sets how often tmrCheck_Tick probes the reader.
    ''' </summary>
    <Browsable(True)> Public Property Interval() As Integer
        Get
            Return tmrCheck.Interval
        End Get
        Set(ByVal Value As Integer)
            tmrCheck.Interval = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading or setting this reads or sets tmrCheck, so it starts and stops the whole scanning
    ''' loop.
    ''' </summary>
    <Browsable(True)> Public Property Enabled() As Boolean
        Get
            Return tmrCheck.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrCheck.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Values outside 0 to 127 are ignored without error and the old value stays. A scan whose
    ''' texture measure is below this is refused with PBNOBETTERQUALITY.
    ''' </summary>
    <Browsable(True)> Public Property Quality() As Integer
        Set(ByVal Value As Integer)
            If Value >= 0 And Value <= 127 Then m_Quality = Value
        End Set
        Get
            Quality = m_Quality
        End Get
    End Property

    ''' <summary>
    ''' Values outside 1 to 7 are ignored, and a lower number means stricter matching, per
    ''' SecurityLevelConstants. Validate pushes this to the driver before comparing.
    ''' </summary>
    <Browsable(True)> Public Property SecurityLevel() As Integer
        Set(ByVal Value As Integer)
            If Value >= 1 And Value <= 7 Then m_Security = Value
        End Set
        Get
            SecurityLevel = m_Security
        End Get
    End Property

    ''' <summary>
    ''' Last code set by a tick or by RaiseError. It is PBABSENT at start and after a finger leaves,
    ''' and PBOK after an accepted scan.
    ''' </summary>
    <Browsable(True)> ReadOnly Property Status() As Integer
        Get
            Status = m_Status
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy, so callers cannot alter the buffer pbEnroll writes into. aTemplate is
    ''' allocated only when InitializePB found a sensor; otherwise it is Nothing here.
    ''' </summary>
    <Browsable(False)> ReadOnly Property TemplateData() As Byte()
        Get
            Return CType(aTemplate.Clone, Byte())
        End Get
    End Property

#End Region

#Region " Constants "

    Enum SecurityLevelConstants
        PBHIGHSECURITY = 1
        PBNORMALSECURITY = 4
        PBLOWSECURITY = 7
    End Enum
    ''' <summary>
    ''' Thresholds for the texture measure returned by pbTextureQuality.
    ''' </summary>
    Enum QualityConstants
        PBLOWQUALITY = 0
        PBNORMALQUALITY = 64
        PMHIGHQUALITY = 127
    End Enum
    ''' <summary>
    ''' Driver calls return these codes, and tmrCheck_Tick also sets 9 to 14 and 254 itself from its
    ''' brightness, quality and position checks. 255 is used for a missing finger.
    ''' </summary>
    Enum ErrorsConstants
        PBOK = 0 ' Success
        PBNOREADER = 1 ' No reader connected
        PBNORESOURCES = 2 ' No resources available
        PBINVALID_PARAMETERS = 3 ' One or more of the parameters are not valid
        PBINVALID_TEMPLATE = 4 ' Invalid template
        PBCANCEL = 5 ' The cancel button was pressed
        PBNOSMARTCARD = 6 ' No smartcard inserted in the reader
        PBINVALID_SMARTCARD = 7 ' Invalid smartcard
        PBNOCOMMUNICATION = 8 ' No communication to the pc
        PBDARKIMAGE = 9 ' Too much pressure
        PBLITTLEPRESS = 10 ' Little pressure
        PBNOSENSOR = 15 ' No fingerprint sensor
        PBUP = 11 ' Finger too much low
        PBBOTTOM = 12 ' Finger too much up
        PBRIGHT = 14 ' Finger too much on the left
        PBLEFT = 13 ' Finger too much on the right
        PBNOBETTERQUALITY = 254 ' No better quality image
        PBABSENT = 255 ' No finger present
    End Enum

    ''' <summary>
    ''' Bit tested against the capabilities mask from pbGetCapabilities.
    ''' </summary>
    Const PBSENSOR As Short = 2 ' sensor type is fingerprint

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Holds the previous tick's m_Finger, so FingerOut fires once per transition.
    ''' </summary>
    Dim m_Bak As Integer = 0 ' Back finger; used to set the proper event
    ''' <summary>
    ''' Nonzero while pbFingerPresent reports a finger; OnPaint reads it to choose between clearing
    ''' and drawing.
    ''' </summary>
    Dim m_Finger As Integer = 0 ' Finger present ?
    ''' <summary>
    ''' Set by InitializePB from the sensor. It stays 0 when no sensor is found, which makes the
    ''' control size 0 by 0.
    ''' </summary>
    Dim m_ImageRow As Integer = 0 ' Image rows
    Dim m_ImageCol As Integer = 0 ' Image columns
    ''' <summary>
    ''' Rows times columns, with one byte per pixel in the raw buffers.
    ''' </summary>
    Dim m_RawImageSize As Integer = 0 ' Image size
    Dim m_TemplateSize As Integer = 0 ' Template size
    Dim m_Quality As Integer = QualityConstants.PBNORMALQUALITY ' Quality
    Dim m_Status As Integer = ErrorsConstants.PBABSENT ' Current Status
    Dim m_Security As Integer = SecurityLevelConstants.PBNORMALSECURITY ' Security level
    ''' <summary>
    ''' Overwritten by pbGetRawImage on every tick that reaches it.
    ''' </summary>
    Dim aRawImage() As Byte ' Image buffer
    ''' <summary>
    ''' Updated only after the position checks pass, so it holds the last well-placed image. OnPaint
    ''' and VerifyFinger both read it.
    ''' </summary>
    Dim aRawBackup() As Byte ' Image backup
    ''' <summary>
    ''' Written by pbEnroll; its length comes from pbGetTemplateSize.
    ''' </summary>
    Dim aTemplate() As Byte ' Template backup
    Dim encode As Encoding = Encoding.Unicode

#End Region

#Region " API Declarations "

    ''' <summary>
    ''' Each buffer argument is the first element of a managed array passed ByRef, so the library
    ''' receives its address and works on the whole buffer. The arrays must already have the sizes
    ''' InitializePB read. A return of 0 means PBOK.
    ''' </summary>
    Private Declare Function pbClose Lib "pb.dll" () As Integer
    Private Declare Function pbEnroll Lib "pb.dll" (ByRef template As Byte, ByRef image As Byte, ByRef valid As Integer) As Integer
    Private Declare Function pbFingerPosition Lib "pb.dll" (ByRef image As Byte, ByRef high As Integer, ByRef low As Integer, ByRef Left As Integer, ByRef Right As Integer) As Integer
    Private Declare Function pbFingerPresent Lib "pb.dll" (ByRef image As Byte, ByRef Present As Integer) As Integer
    Private Declare Function pbGetActualTemplateSize Lib "pb.dll" (ByRef template As Byte, ByRef size As Integer) As Integer
    Private Declare Function pbGetCapabilities Lib "pb.dll" (ByRef Capabilities As Integer) As Integer
    Private Declare Function pbGetRawImage Lib "pb.dll" (ByRef image As Byte) As Integer
    Private Declare Function pbGetRawImageSize Lib "pb.dll" (ByRef nof_row As Integer, ByRef nof_col As Integer) As Integer
    Private Declare Function pbGetSecurityLevel Lib "pb.dll" (ByRef security_level As Integer) As Integer
    Private Declare Function pbGetTemplateSize Lib "pb.dll" (ByRef size As Integer) As Integer
    Private Declare Function pbInitialize Lib "pb.dll" () As Integer
    Private Declare Function pbSetSecurityLevel Lib "pb.dll" (ByVal security_level As Integer) As Integer
    Private Declare Function pbTextureQuality Lib "pb.dll" (ByRef image As Byte, ByRef brightness As Integer, ByRef measure As Integer) As Integer
    Private Declare Function pbVerifyFingerprintEx Lib "pb.dll" (ByRef template As Byte, ByRef image As Byte, ByRef match As Integer) As Integer

#End Region

#Region " Methods "

#Region " Initialization Functions "

    ''' <summary>
    ''' The order matters: the driver is probed before InitializeComponent, and the size is applied
    ''' afterwards so the sensor's image dimensions replace any designer size.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Shows the about box modally, so construction waits until the user closes it.
        Call About()
        Call InitializePB()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Width is columns and height is rows, matching the bitmap OnPaint builds.
        Dim newSize As New Size(m_ImageCol, m_ImageRow)
        MyBase.Size = newSize
    End Sub

    ''' <summary>
    ''' Reads sensor geometry and template size, then allocates the three buffers. For example, 300
    ''' rows by 200 columns gives two 60000-byte image buffers. m_Security is replaced by the
    ''' driver's current level. The driver is closed again whatever happened.
    ''' </summary>
    Private Sub InitializePB()
        Dim Ret As Integer
        Dim Capabilities As Integer
        Ret = pbInitialize()

        If Ret = 0 Then
            Ret = pbGetCapabilities(Capabilities)
            ' If the sensor bit is clear, no buffers are allocated and the sizes stay 0.
            If (Capabilities And PBSENSOR) Then ' check for the fingerprint sensor
                ' get image size and (row, col) coordinates
                pbGetRawImageSize(m_ImageRow, m_ImageCol)
                ' get template size
                pbGetTemplateSize(m_TemplateSize)
                ' get image size from coordinates
                m_RawImageSize = m_ImageRow * m_ImageCol
                ReDim aRawImage(m_RawImageSize - 1)
                ReDim aRawBackup(m_RawImageSize - 1)
                ReDim aTemplate(m_TemplateSize - 1)
                ' get the security level
                pbGetSecurityLevel(m_Security)
            End If
        End If
        ' always close the driver
        pbClose()

    End Sub

#End Region

    ''' <summary>
    ''' Maps a code to a message. Codes with no case, such as PBOK or PBABSENT (255), give "Unknown
    ''' error code (255)".
    ''' </summary>
    Private Function GetPBErrorDescription(ByRef Number As Integer) As String
        ' Description of the error
        Select Case Number
            Case ErrorsConstants.PBNOREADER
                Return ("There is no reader connected.")
            Case ErrorsConstants.PBNORESOURCES
                Return ("We have no resources.")
            Case ErrorsConstants.PBINVALID_PARAMETERS
                Return ("The parameters are invalid.")
            Case ErrorsConstants.PBINVALID_TEMPLATE
                Return ("The template is invalid.")
            Case ErrorsConstants.PBCANCEL
                Return ("The user pressed cancel.")
            Case ErrorsConstants.PBNOSMARTCARD
                Return ("There is no smart card in the reader.")
            Case ErrorsConstants.PBINVALID_SMARTCARD
                Return ("The inserted smart card is invalid.")
            Case ErrorsConstants.PBNOCOMMUNICATION
                Return ("There is no device for Precise 100.")
            Case ErrorsConstants.PBNOSENSOR
                Return ("There is no sensor in the reader.")
            Case ErrorsConstants.PBDARKIMAGE
                Return ("Too much pressure.")
            Case ErrorsConstants.PBLITTLEPRESS
                Return ("Little pressure.")
            Case ErrorsConstants.PBNOBETTERQUALITY
                Return ("No better quality.")
            Case ErrorsConstants.PBUP
                Return ("Too much low.")
            Case ErrorsConstants.PBBOTTOM
                Return ("Too much up.")
            Case ErrorsConstants.PBRIGHT
                Return ("Too much on the left.")
            Case ErrorsConstants.PBLEFT
                Return ("Too much to right.")
            Case Else
                Return ("Unknown error code (" & Number & ")")
        End Select
    End Function

    ''' <summary>
    ''' Status is set before the event, so handlers that read Status see the new code.
    ''' </summary>
    Private Sub RaiseError(ByVal iErr As Integer)
        ' Set the status and raise the event
        m_Status = iErr
        RaiseEvent Errors(iErr, GetPBErrorDescription(iErr))
    End Sub

    ''' <summary>
    ''' Matches a template against a raw image under m_Security. A driver failure raises Errors and
    ''' returns False, and otherwise any nonzero match flag becomes True. A Nothing or empty array
    ''' throws when its first element is taken.
    ''' </summary>
    Private Function Validate(ByVal Template() As Byte, ByVal Raw() As Byte) As Boolean
        Dim Ret, Security, Confirm As Integer
        ' Validate the fingerprint template
        Ret = pbGetSecurityLevel(Security)
        ' If reading the level fails, the driver's level is left unchanged and the comparison
        ' still runs.
        If Ret = ErrorsConstants.PBOK Then
            ' set proper security level 
            If Security <> m_Security Then pbSetSecurityLevel(m_Security)
        End If
        ' Compare template
        Ret = pbVerifyFingerprintEx(Template(0), Raw(0), Confirm)
        If Ret <> ErrorsConstants.PBOK Then
            Call RaiseError(Ret)
            Validate = False
        Else
            Validate = CBool(Confirm)
        End If
    End Function

    ''' <summary>
    ''' Compares against aRawBackup, the last well-placed image, not a fresh scan. Before any
    ''' accepted tick that buffer is still all zeros from ReDim.
    ''' </summary>
    <System.Web.Services.WebMethod()> Public Function VerifyFinger(ByVal Template() As Byte) As Boolean
        Return Validate(Template, aRawBackup)
    End Function

    ''' <summary>
    ''' Disposing right after ShowDialog is needed because AboutForm's close button only hides it.
    ''' </summary>
    Public Overloads Sub About()
        Dim f As New AboutForm
        f.ShowDialog()
        f.Dispose()
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' The timer is stopped first so a slow driver call cannot start a second tick while this one
    ''' runs. The checks run in order, and the first failure raises Errors and skips the rest for
    ''' this tick.
    ''' </summary>
    Private Sub tmrCheck_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCheck.Tick
        tmrCheck.Stop()
        ' Set local variables
        Dim r, Left, Right, high, low As Integer
        Dim Brightness, Measure, Capabilities, Confirm As Integer

        ' Initialize the fingerprint reader
        r = pbInitialize
        ' Any nonzero code counts as failure. This exit and the one for a missing sensor skip
        ' tmrCheck.Start, so polling stays stopped until Enabled is set again.
        If r Then
            RaiseError(r)
            Exit Sub
        End If

        ' Check that the reader is connected !
        r = pbGetCapabilities(Capabilities)
        If r Then
            RaiseError(r)
        Else
            If (Capabilities And PBSENSOR) = 0 Then ' No fingerprint sensor
                RaiseError(ErrorsConstants.PBNOSENSOR)
                pbClose()
                Exit Sub
            Else
                ' Get the Raw Image (no processing) 
                r = pbGetRawImage(aRawImage(0))
                If r Then
                    RaiseError(r)
                Else
                    ' Saved before pbFingerPresent overwrites m_Finger, so the two can be compared
                    ' to detect a transition.
                    m_Bak = m_Finger
                    ' Check if the finger is present
                    r = pbFingerPresent(aRawImage(0), m_Finger)
                    If r Then
                        RaiseError(r)
                    Else
                        ' Invalidate makes OnPaint clear the control to BackColor now that
                        ' m_Finger is 0.
                        If m_Finger = 0 Then
                            Invalidate()
                            ' Generate the fingerout event
                            If m_Bak <> m_Finger Then
                                ' Setting PBABSENT ensures the next accepted scan finds a status
                                ' other than PBOK and raises FingerIn.
                                m_Status = ErrorsConstants.PBABSENT
                                RaiseEvent FingerOut()
                            End If
                        Else
                            ' Check image quality
                            r = pbTextureQuality(aRawImage(0), Brightness, Measure)
                            If r Then
                                RaiseError(r)
                            Else
                                ' Brightness -1 maps to too much pressure and 1 to too little. The
                                ' texture measure is compared with Quality.
                                If Brightness = -1 Then
                                    m_Status = ErrorsConstants.PBDARKIMAGE
                                    RaiseError(ErrorsConstants.PBDARKIMAGE)
                                ElseIf Brightness = 1 Then
                                    m_Status = ErrorsConstants.PBLITTLEPRESS
                                    RaiseError(ErrorsConstants.PBLITTLEPRESS)
                                ElseIf Measure < m_Quality Then
                                    m_Status = ErrorsConstants.PBNOBETTERQUALITY
                                    RaiseError(ErrorsConstants.PBNOBETTERQUALITY)
                                Else
                                    ' Check the finger's position
                                    r = pbFingerPosition(aRawImage(0), high, low, Left, Right)
                                    If r Then
                                        RaiseError(r)
                                    Else
                                        ' A zero edge value means the finger misses that side.
                                        ' Only the first failing test is reported, so with high
                                        ' and left both 0 the status is PBUP.
                                        If high = 0 Then
                                            m_Status = ErrorsConstants.PBUP
                                            RaiseError(ErrorsConstants.PBUP)
                                        ElseIf low = 0 Then
                                            m_Status = ErrorsConstants.PBBOTTOM
                                            RaiseError(ErrorsConstants.PBBOTTOM)
                                        ElseIf Right = 0 Then
                                            m_Status = ErrorsConstants.PBRIGHT
                                            RaiseError(ErrorsConstants.PBRIGHT)
                                        ElseIf (Left = 0) Then
                                            m_Status = ErrorsConstants.PBLEFT
                                            RaiseError(ErrorsConstants.PBLEFT)
                                        Else
                                            '  Backup current Raw Image
                                            aRawImage.CopyTo(aRawBackup, 0)
                                            ' Return the fingerprint template
                                            r = pbEnroll(aTemplate(0), aRawImage(0), Confirm)
                                            ' aRawBackup was overwritten just before enrolling, so
                                            ' it keeps this image even when pbEnroll fails or
                                            ' returns Confirm 0.
                                            If r Then
                                                RaiseError(r)
                                            ElseIf Confirm = 0 Then
                                                m_Status = ErrorsConstants.PBNOBETTERQUALITY
                                                RaiseError(ErrorsConstants.PBNOBETTERQUALITY)
                                            Else
                                                ' Repaints on every accepted tick; FingerIn fires
                                                ' when the last status was not OK, so also when an
                                                ' earlier scan of the same touch was refused.
                                                Invalidate()
                                                ' Generate the fingerin event
                                                If m_Status <> ErrorsConstants.PBOK Then
                                                    m_Status = ErrorsConstants.PBOK
                                                    RaiseEvent FingerIn()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Always close the driver
        Call pbClose()
        ' Reached on every path except the two early exits above, so the next tick waits a full
        ' Interval after this one ends.
        tmrCheck.Start()
    End Sub

#End Region

#Region " Overridden Functions "

    ''' <summary>
    ''' Draws aRawBackup rather than the current raw image, so the picture shows the last
    ''' well-placed scan while a finger is present.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' If no finger draw the backcolor
        If m_Finger = 0 Then
            e.Graphics.Clear(Me.BackColor)
            MyBase.OnPaint(e)
            Exit Sub
        End If

        Dim BackupImage As Bitmap
        Dim C, X, Y, B As Integer

        B = 0
        ' Initialize Backupimage fom Raw image
        BackupImage = New System.Drawing.Bitmap(m_ImageCol, m_ImageRow, PixelFormat.Format32bppArgb)
        ' The buffer is row-major, so index B equals Y times m_ImageCol plus X.
        For Y = 0 To m_ImageRow - 1
            For X = 0 To m_ImageCol - 1
                C = aRawBackup(B)
                ' In VB And binds tighter than Or. For a byte value C the two shifted terms round
                ' to 0, so C is unchanged: 200 divided by 4096 rounds to 0, leaving 200.
                C = CLng(C / 2 ^ 20) And &HFF Or CLng(C / 2 ^ 12) And &HFF Or C And &HFF
                ' Any value above 128 becomes 255. For example, 129 plus 128 is 257, which the
                ' next line brings down to 255; values of 128 and below keep their grey level.
                If C > 128 Then '... adjust image brightness
                    C = C + 128
                    If C > 255 Then C = C - (C - 255)
                End If
                BackupImage.SetPixel(X, Y, Color.FromArgb(C, C, C))
                B += 1
            Next
        Next


        ' StretchImage scales the bitmap to the control; every other SizeMode draws it at its
        ' native size from the top-left corner.
        If MyBase.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage Then
            ' Draw the image
            e.Graphics.DrawImage(BackupImage, 0, 0, Me.Width, Me.Height)
        Else
            ' Draw the image
            e.Graphics.DrawImage(BackupImage, 0, 0)
        End If
        ' Release the image from the memory
        BackupImage.Dispose()
        ' The base call still runs after the custom drawing, so Paint handlers fire.
        MyBase.OnPaint(e)
    End Sub

#End Region

#End Region

End Class
End Namespace
