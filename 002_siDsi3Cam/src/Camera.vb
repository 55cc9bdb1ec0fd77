' Wraps the DSI camera library so a host program can list cameras, connect to one, expose a frame
' and read back or save its pixels. The constructor builds one imager per detected device. Connect
' then chooses the device, records its sensor size and hooks its new-image event. TakeRawImage
' starts GetImage on a worker thread, which pushes the chosen or default settings to the device,
' reads the two field buffers, fills both the bitmap image and the integer pixel buffer, and
' finally raises the ready flag. Callers poll ImageReady before they use Pixel, GetBitmap or
' SaveImage, and call Disconnect to unhook the event.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Valvinex.Imager
Imports Valvinex.Imaging

Public Class Camera
    Dim m_bIsColor As Boolean = False
    Dim m_util As Dsi.Util = Nothing
    Dim m_sDeviceList As String() ''List of cameras
    Dim m_DsiDevs As Valvinex.Imager.AImager() = Nothing 'Array of Dsi devices (should only be 1)
    ''' <summary>
    ''' Uses the VB True convention: 0 means no new frame and -1 means a frame is ready.
    ''' TakeRawImage clears it, and both GetImage and the device's new-image event set it.
    ''' </summary>
    Dim m_bImageReady As Integer = 0 'Has a new image arrived?
    Dim m_CurrentImage As Valvinex.Imaging.ValvinexImage
    Dim m_EvenPtr As IntPtr
    Dim m_OddPtr As IntPtr

    ''' <summary>
    ''' Holds only two entries until the first capture; each capture ReDims it to the sensor size,
    ''' so any earlier Pixel reads past these entries fail and give 0.
    ''' </summary>
    Dim m_imgBuffer As Integer() = New Integer(1) {}


    Dim m_dGain As Double = 1
    Dim m_dOffset As Double = 0
    Dim m_Fastmode As Boolean = True
    Dim m_nReadoutDelay As Integer = 2
    Dim m_bConnected As Boolean = False
    Dim m_nBinning As Integer = 1
    Dim m_nStartX As Integer = 0
    Dim m_nStartY As Integer = 0
    Dim m_nNumX As Integer = 100
    Dim m_nNumY As Integer = 100
    Dim m_nPixelsWidth As Integer = 100
    Dim m_nPixelsHeight As Integer = 100
    Dim m_bOverrideDefaultSettings As Boolean = False
    Dim m_bCcdVdd As Boolean = False
    Dim m_bCleanMode As Boolean = False

    ''' <summary>
    ''' Used only when OverrideDefaultSettings is True; otherwise GetImage sends its own fixed
    ''' choices and ignores these fields.
    ''' </summary>
    Dim m_nReadoutMode As Dsi.DsiReadoutMode = Dsi.DsiReadoutMode.ReadAhead
    Dim m_nReadoutSpeed As Dsi.DsiReadoutSpeed = Dsi.DsiReadoutSpeed.Fast
    Dim m_nVddMode As Dsi.DsiVddMode = Dsi.DsiVddMode.CcdVddOff
    Dim m_nFlushMode As Dsi.DsiFlushMode = Dsi.DsiFlushMode.RepeatedFlushVOff
    Dim m_nExposureMode As Dsi.DsiExposureMode = Dsi.DsiExposureMode.MechanicalShutter

    Dim m_nImagerCount As Integer = 0
    Dim m_Model As enumValvinexCameraType = enumValvinexCameraType.Unknown
    ''' <summary>
    ''' -1 means no camera is connected; any method that indexes m_DsiDevs with it throws, and its
    ''' own Catch turns that into False, "Error" or an early return.
    ''' </summary>
    Dim m_nCameraIndex As Integer = -1
    ''' <summary>
    ''' Handoff from TakeRawImage to the worker thread, because a thread start routine takes no
    ''' arguments.
    ''' </summary>
    Dim m_dDuration As Double = 0

    Private Enum enumValvinexCameraType As Integer
        Unknown = 0
        ColorDsi1 = 1
        ColorDsi2 = 2
        ColorDsi3 = 3
        ProDsi1 = 4
        ProDsi2 = 5
        ProDsi3 = 6
    End Enum

    Public Property OverrideDefaultSettings() As Boolean
        Get
            Return m_bOverrideDefaultSettings
        End Get
        Set(ByVal value As Boolean)
            m_bOverrideDefaultSettings = value
        End Set
    End Property
    Public ReadOnly Property DsiBusSpeed() As String
        Get
            Dim sBusSpeed As String = ""


            Try
                ' Any failure, including an unconnected index of -1, is caught and reported as the
                ' text "Error" rather than an exception.
                Dim device As Dsi.DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), Valvinex.Imager.DSI).dsi
                sBusSpeed = device.BusSpeed.ToString
            Catch
                Return "Error"
            End Try
            Return sBusSpeed

        End Get
    End Property
    Public Property DsiCcdVdd() As Boolean
        Get
            Return m_bCcdVdd
        End Get
        Set(ByVal value As Boolean)
            m_bCcdVdd = value
        End Set
    End Property
    Public Property DsiCleanMode() As Boolean
        Get
            Return m_bCleanMode
        End Get
        Set(ByVal value As Boolean)
            m_bCleanMode = value
        End Set
    End Property
    ''' <summary>
    ''' The integer is cast to the enum without a range check, so any value is stored and sent to
    ''' the device as it is; the same holds for the other mode setters below.
    ''' </summary>
    Public Property DsiReadoutMode() As Integer
        Get
            Return m_nReadoutMode
        End Get
        Set(ByVal value As Integer)
            m_nReadoutMode = CType(value, Dsi.DsiReadoutMode)
        End Set
    End Property
    Public ReadOnly Property GetReadoutModes() As String()
        Get
            ' Each entry is the enum name, then " = ", then its numeric value, so a caller can
            ' parse the number after the separator and pass it back to DsiReadoutMode.
            Dim sTemp(3) As String
            sTemp(0) = Dsi.DsiReadoutMode.LowNoise.ToString & " = " & Dsi.DsiReadoutMode.LowNoise
            sTemp(1) = Dsi.DsiReadoutMode.ReadAhead.ToString & " = " & Dsi.DsiReadoutMode.ReadAhead
            sTemp(2) = Dsi.DsiReadoutMode.Reserved.ToString & " = " & Dsi.DsiReadoutMode.Reserved
            sTemp(3) = Dsi.DsiReadoutMode.Unknown.ToString & " = " & Dsi.DsiReadoutMode.Unknown
            Return sTemp
        End Get
    End Property
    Public Property DsiReadoutSpeed() As Integer
        Get
            Return m_nReadoutSpeed
        End Get
        Set(ByVal value As Integer)
            m_nReadoutSpeed = CType(value, Dsi.DsiReadoutSpeed)
        End Set
    End Property
    Public ReadOnly Property GetReadoutSpeeds() As String()
        Get
            Dim sTemp(1) As String
            sTemp(0) = Dsi.DsiReadoutSpeed.Slow.ToString & " = " & Dsi.DsiReadoutSpeed.Slow
            sTemp(1) = Dsi.DsiReadoutSpeed.Fast.ToString & " = " & Dsi.DsiReadoutSpeed.Fast
            Return sTemp
        End Get
    End Property
    Public Property DsiVddMode() As Integer
        Get
            Return m_nVddMode
        End Get
        Set(ByVal value As Integer)
            m_nVddMode = CType(value, Dsi.DsiVddMode)
        End Set
    End Property
    Public ReadOnly Property GetVddModes() As String()
        Get
            Dim sTemp(2) As String
            sTemp(0) = Dsi.DsiVddMode.CcdVddOff.ToString & " = " & Dsi.DsiVddMode.CcdVddOff
            sTemp(1) = Dsi.DsiVddMode.CcdVddOn.ToString & " = " & Dsi.DsiVddMode.CcdVddOn
            sTemp(2) = Dsi.DsiVddMode.CcdVddEnhance.ToString & " = " & Dsi.DsiVddMode.CcdVddEnhance
            Return sTemp
        End Get
    End Property
    Public Property DsiFlushMode() As Integer
        Get
            Return m_nFlushMode
        End Get
        Set(ByVal value As Integer)
            m_nFlushMode = CType(value, Dsi.DsiFlushMode)
        End Set
    End Property
    Public ReadOnly Property GetFlushModes() As String()
        Get
            Dim sTemp(2) As String
            sTemp(0) = Dsi.DsiFlushMode.RepeatedFlushVOff.ToString & " = " & Dsi.DsiFlushMode.RepeatedFlushVOff
            sTemp(1) = Dsi.DsiFlushMode.RepeatedFlushVOn.ToString & " = " & Dsi.DsiFlushMode.RepeatedFlushVOn
            sTemp(2) = Dsi.DsiFlushMode.RepeatedFlushVNotInverted.ToString & " = " & Dsi.DsiFlushMode.RepeatedFlushVNotInverted
            Return sTemp
        End Get
    End Property
    Public Property DsiExposureMode() As Integer
        Get
            Return m_nExposureMode
        End Get
        Set(ByVal value As Integer)
            m_nExposureMode = CType(value, Dsi.DsiExposureMode)
        End Set
    End Property
    Public ReadOnly Property GetExposureModes() As String()
        Get
            Dim sTemp(2) As String
            ' The Unknown member is listed under the label "Not Used", not under its enum name.
            sTemp(0) = "Not Used = " & Dsi.DsiExposureMode.Unknown
            sTemp(1) = Dsi.DsiExposureMode.MechanicalShutter.ToString & " = " & Dsi.DsiExposureMode.MechanicalShutter
            sTemp(2) = Dsi.DsiExposureMode.StrobingReadoutMode.ToString & " = " & Dsi.DsiExposureMode.StrobingReadoutMode
            Return sTemp
        End Get
    End Property
    Public Property DsiReadoutDelay() As Integer
        Get
            Return m_nReadoutDelay
        End Get
        Set(ByVal nReadoutDelay As Integer)
            m_nReadoutDelay = nReadoutDelay
        End Set
    End Property
    ''' <summary>
    ''' Kept as a fraction of the device's full scale; GetImage multiplies it by 63 and
    ''' ReadDsiSettings divides by 63. For example, 0.5 gives CType(31.5) = 32, because VB rounds
    ''' halves to even.
    ''' </summary>
    Public Property DsiGain() As Double
        Get
            Return m_dGain
        End Get
        Set(ByVal dGain As Double)
            m_dGain = dGain
        End Set
    End Property
    ''' <summary>
    ''' Same scheme as gain but on a 0..255 scale: 0.5 gives 127.5, which rounds to 128.
    ''' </summary>
    Public Property DsiOffset() As Double
        Get
            Return m_dOffset
        End Get
        Set(ByVal dOffset As Double)
            m_dOffset = dOffset
        End Set
    End Property
    
    ''' <summary>
    ''' Stored and written into the FITS binning keywords only; MaxBin is fixed at 1 and capture
    ''' never reads this value.
    ''' </summary>
    Public Property Bin() As Integer
        Get
            Return m_nBinning
        End Get
        Set(ByVal nBin As Integer)
            m_nBinning = nBin
        End Set
    End Property
    Public Property StartX() As Integer
        Get
            Return m_nStartX
        End Get
        Set(ByVal nStartX As Integer)
            m_nStartX = nStartX
        End Set
    End Property
    Property StartY() As Integer
        Get
            Return m_nStartY
        End Get
        Set(ByVal nStartY As Integer)
            m_nStartY = nStartY
        End Set
    End Property
    Public Property NumX() As Integer
        ''' <summary>X dimension of image</summary>
        Get
            Return m_nNumX
        End Get
        Set(ByVal Value As Integer)
            m_nNumX = Value
        End Set
    End Property
    ''' <summary>Y dimension of image</summary>
    Public Property NumY() As Integer
        Get
            Return m_nNumY
        End Get
        Set(ByVal Value As Integer)
            m_nNumY = Value
        End Set
    End Property
    ''' <summary>Width of the Ccd chip in pixels</summary>
    Public ReadOnly Property CameraXSize() As Integer
        Get
            Return m_nPixelsWidth
        End Get
    End Property
    ''' <summary>Height of the Ccd chip in pixels</summary>
    Public ReadOnly Property CameraYSize() As Integer
        Get
            Return m_nPixelsHeight
        End Get
    End Property
    ''' <summary>Maximum binning in X and Y direction</summary>
    Public ReadOnly Property MaxBin() As Integer
        Get
            Return 1
        End Get
    End Property
    ''' <summary>
    ''' Row-major lookup on the sensor width: with a width of 100, Pixel(3, 2) reads entry 2 * 100 +
    ''' 3 = 203. An index outside the buffer is logged to the console, and the getter then falls
    ''' through and returns 0.
    ''' </summary>
    Default Public Property Pixel(ByVal nX As Integer, ByVal nY As Integer) As Integer
        ''' <summary>Return a Pixel value from the Ccd chip</summary>
        ''' <remarks>Pixel(x, y) refers to the ccd pixels NOT the image pixels</remarks>
        Get
            Try
                Return m_imgBuffer(nY * m_nPixelsWidth + nX)
            Catch ex As Exception
                Console.WriteLine("Valvinex Error Reading Camera.Pixel({0},{1}): {2}", nX, nY, ex.Message)
            End Try
        End Get
        ''' <summary>Set a Pixel value in the Ccd image</summary>
        ''' <remarks>Used in the taking image process</remarks>
        Set(ByVal Value As Integer)
            Try
                m_imgBuffer(nY * (m_nPixelsWidth) + nX) = Value
            Catch ex As Exception
                Console.WriteLine("Valvinex Error Writing Camera.Pixel({0},{1}): {2}", nX, nY, ex.Message)
            End Try
        End Set
    End Property
    Public ReadOnly Property NumCameras() As Integer
        Get
            Return m_nImagerCount
        End Get
    End Property
    Public Sub New()

        Try
            'Initialize the dispatch interface to the camera driver
            m_util = New Dsi.Util()

            Dim imager As Valvinex.Imager.DSI = New Valvinex.Imager.DSI()
            'Find out how many cameras are on the system
            m_sDeviceList = imager.ImagerList() '- DSI.ImagerList(): returns a string array with the number of cameras attached to the system
            m_nImagerCount = m_sDeviceList.Length
            ' The array gets its size only here; devices that appear later are not picked up until
            ' a new Camera is made.
            ReDim m_DsiDevs(m_nImagerCount)

            For ndx As Integer = 0 To m_nImagerCount - 1
                m_DsiDevs(ndx) = New Valvinex.Imager.DSI()
                m_DsiDevs(ndx).InitImager(m_sDeviceList(ndx))
            Next
        Catch ex As Exception
            ' Any failure during enumeration or InitImager is rethrown as a plain Exception
            ' carrying only the inner message, so construction either succeeds for all listed
            ' devices or fails.
            Throw New Exception("Error creating DSI device: " & ex.Message())
        End Try
    End Sub
    Public Function GetDeviceList(ByRef Devices() As String) As Boolean
        ' Returns with True if list is able to be populated. 
        Try
            ' Asks the library directly each time, independent of the list captured in the
            ' constructor; on failure a message box is shown and Devices keeps its old value.
            Devices = Dsi.Util.GetDeviceNames
            Return True
        Catch ex As Exception
            MsgBox("Error getting DSI device names: " & ex.Message)

        End Try
        Return False

    End Function
    Public Function GetCCDInfo(ByVal nCameraIndex As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer, ByRef sCCDType As String, ByRef sValvinexModel As String, ByRef sValvinexName As String) As Boolean

        'Returns with the CCD type and size
        Try
            ' An index at or above the count returns False without assigning sValvinexModel. A
            ' negative index throws inside the Try and also returns False.
            If nCameraIndex < m_nImagerCount Then
                Dim device As Dsi.DsiDevice = DirectCast(m_DsiDevs(nCameraIndex), Valvinex.Imager.DSI).dsi
                ' The model found below is also stored in m_Model.
                nWidth = device.ImgWidth
                nHeight = device.ImgHeight

                sCCDType = m_DsiDevs(nCameraIndex).CCDNumber
                sValvinexName = m_DsiDevs(nCameraIndex).Name

                ' Reset before matching, so a CCD that is not recognized leaves m_Model as Unknown
                ' rather than keeping a previous camera's model.
                m_Model = enumValvinexCameraType.Unknown
                Select Case sCCDType
                    Case "ICX404AK"
                        m_Model = enumValvinexCameraType.ColorDsi1
                        sValvinexModel = "Color DSI 1"
                    Case "ICX254AL"
                        m_Model = enumValvinexCameraType.ProDsi1
                        sValvinexModel = "DSI Pro 1"
                    Case "ICX285AQ"
                        m_Model = enumValvinexCameraType.ColorDsi3
                        sValvinexModel = "Color DSI 3"
                    Case "ICX285AL"
                        m_Model = enumValvinexCameraType.ProDsi3
                        sValvinexModel = "DSI Pro 3"
                    Case "ICX429AKL"
                        m_Model = enumValvinexCameraType.ColorDsi2
                        sValvinexModel = "Color DSI 2"
                    Case "ICX429ALL"
                        m_Model = enumValvinexCameraType.ProDsi2
                        sValvinexModel = "DSI Pro 2"
                    Case Else
                        sValvinexModel = "Unknown CCD " & sCCDType
                End Select

                Return True

            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    Public Function Connect(ByVal nIndex As Integer) As Boolean
        Try
            ' A negative index passes this test but throws at the array access, and the Catch then
            ' puts the index back to -1.
            If nIndex < m_sDeviceList.Length Then
                m_nCameraIndex = nIndex

                Dim device As Dsi.DsiDevice = DirectCast(m_DsiDevs(nIndex), Valvinex.Imager.DSI).dsi
                ' These dimensions set the Pixel stride and the SaveImage clamp limits; they stay
                ' at 100 by 100 until a successful Connect.
                m_nPixelsHeight = device.ImgHeight
                m_nPixelsWidth = device.ImgWidth

                ' Calling Connect twice without Disconnect adds the handler twice, so each frame
                ' event runs DsiNewImageEvent once per registration.
                AddHandler m_DsiDevs(nIndex).OnNewImage, AddressOf DsiNewImageEvent
                Return True
            End If
        Catch ex As Exception
            m_nCameraIndex = -1
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Raised by the imager for frames it produces itself; it replaces the current bitmap image,
    ''' marks the frame ready and then puts the device back into ReadAhead readout, ignoring any
    ''' error from that.
    ''' </summary>
    Private Sub DsiNewImageEvent(ByVal Imager As Object, ByVal image As Valvinex.Imager.ImageEventArgs)
        m_CurrentImage = image.theImage
        m_bImageReady = -1
    Try
      Dim device As Dsi.DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), Valvinex.Imager.DSI).dsi
      device.ReadoutMode = Dsi.DsiReadoutMode.ReadAhead ' = 1
    Catch ex As Exception
    End Try
  End Sub
    ''' <summary>
    ''' Returns Nothing until a frame has arrived, or after a capture whose GetImage call failed.
    ''' </summary>
    Public Function GetBitmap() As Bitmap
        If m_CurrentImage IsNot Nothing Then
            Return m_CurrentImage.TheBitmap
        Else
            Return Nothing
        End If
    End Function
    Public Sub Disconnect()
        ' Removes the handler with the same delegate target as Connect added, which is why Connect
        ' must have run on this index first.
        If m_nCameraIndex >= 0 Then RemoveHandler m_DsiDevs(m_nCameraIndex).OnNewImage, AddressOf DsiNewImageEvent
        m_nCameraIndex = -1

    End Sub


    Public Function TakeRawImage(ByVal dDuration As Double) As Boolean
        Try
            ' With no connection the index is -1, this access throws, and the function returns
            ' False.
            Dim DsiDevice As AImager = m_DsiDevs(m_nCameraIndex)

            ' Refuses to start while the imager reports any status other than Idle, so two
            ' captures cannot run at the same time.
            If DsiDevice.ImagerStatus <> AImager.ImagerStatusType.Idle Then
                Return False
            End If

            ' Cleared before the thread starts, so a poll that follows this call cannot see the
            ' ready flag left over from the last frame.
            m_bImageReady = 0
            m_dDuration = dDuration

            ' The worker shares m_CurrentImage, m_imgBuffer and the ready flag with the calling
            ' thread without locking, so callers must wait for ImageReady before they read pixels.
            Dim getImageThread As New Threading.Thread(AddressOf GetImage)
            getImageThread.Start()
            Return True

        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Does the reverse of GetImage's scaling, pulling the device's current values into the fields
    ''' so that a later override capture sends them back unchanged. On failure the out string
    ''' carries the exception message.
    ''' </summary>
    Public Function ReadDsiSettings(ByRef sDriverSettings As String) As Boolean
        Try

            sDriverSettings = "Error"
            Dim device As Dsi.DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), Valvinex.Imager.DSI).dsi
            m_dGain = device.Gain / 63.0
            m_dOffset = device.Offset / 255.0
            m_nReadoutDelay = device.NormalModeReadoutDelay
            m_nReadoutMode = device.ReadoutMode
            m_nReadoutSpeed = device.ReadoutSpeed
            m_nFlushMode = device.FlushMode
            m_nExposureMode = device.ExposureMode
            m_nVddMode = device.VddMode

            m_bCleanMode = (device.CleanMode <> 0)
            sDriverSettings = device.GetDriverSettings()

            Return True
        Catch ex As Exception
            sDriverSettings = ex.Message
        End Try
        Return False
    End Function
    Public Function ResetDsi() As Boolean

        Try
            Dim device As Dsi.DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), Valvinex.Imager.DSI).dsi
            device.ResetDevice()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Sub GetImage()
        'Start the camera by exposing it.
        Dim ccdExposure As UInteger = CType(m_dDuration * 10000, UInteger)
        Dim device As Dsi.DsiDevice

        Try
            device = DirectCast(m_DsiDevs(m_nCameraIndex), Valvinex.Imager.DSI).dsi
        Catch ex As Exception
            m_bImageReady = -1
            Return
        End Try


        Dim evenPtr As IntPtr
        Dim oddPtr As IntPtr
        Dim evenpixels As Integer
        Dim starteven As Integer
        Dim startodd As Integer
        Dim startHoriz As Integer
        Dim endHoriz As Integer
        Dim startVertical As Integer
        Dim endVert As Integer
        Dim ccdHeight As Integer
        Dim ccdWidth As Integer
        Dim nCcdWidth As Integer
        Dim nCcdHeight As Integer
        Dim k As Integer
        Dim jj As Integer
        Dim jk As Integer
        Dim pixStartLine As Integer
        Dim pixStartOffset As Integer
        Dim sSerial As String = ""
        Dim sCCDtype As String = ""
        Dim sValvinexModel As String = ""
        ' Called here for its side effect of refreshing m_Model; the width, height and names it
        ' returns are not used later.
        GetCCDInfo(m_nCameraIndex, nCcdWidth, nCcdHeight, sCCDtype, sValvinexModel, sSerial)

        ' Both branches send exposure, gain, offset and readout delay; only the override branch
        ' takes the modes from the fields, while the default branch picks them from the exposure
        ' length.
        If m_bOverrideDefaultSettings = True Then
            device.ExposureTime = ccdExposure
            device.Gain = CType(m_dGain * 63, UInteger)
            device.Offset = CType(m_dOffset * 255, UInteger)
            device.NormalModeReadoutDelay = CType(m_nReadoutDelay, UInt16)
            device.ReadoutMode = m_nReadoutMode
            device.ReadoutSpeed = m_nReadoutSpeed
            device.FlushMode = m_nFlushMode
            device.ExposureMode = m_nExposureMode
            device.VddMode = m_nVddMode
        Else
            device.ExposureTime = ccdExposure
            device.Gain = CType(m_dGain * 63, UInteger)
            device.Offset = CType(m_dOffset * 255, UInteger)
            device.NormalModeReadoutDelay = CType(m_nReadoutDelay, UInt16)

            ' With defaults, durations of one second or more read ahead and shorter ones use
            ' LowNoise; DsiNewImageEvent switches the device back to ReadAhead after each
            ' event-driven frame.
            If ccdExposure >= 10000 Then
                'Use read-ahead for long exposures
                device.ReadoutMode = Dsi.DsiReadoutMode.ReadAhead ' = 1
            Else
                device.ReadoutMode = Dsi.DsiReadoutMode.LowNoise ' = 0
            End If
            device.ReadoutSpeed = Dsi.DsiReadoutSpeed.Fast ' = 1
            device.VddMode = Dsi.DsiVddMode.CcdVddOn '= 1
            device.FlushMode = Dsi.DsiFlushMode.RepeatedFlushVOff '= 0
            device.ExposureMode = Dsi.DsiExposureMode.MechanicalShutter ' = 1
        End If

        ' A failure here is logged and leaves no frame: GetBitmap gives Nothing, the out values
        ' stay 0, so the short-exposure branch empties the pixel buffer, and the ready flag is
        ' still set at the end.
        Try
            device.GetImage(evenPtr, oddPtr, evenpixels, starteven, startodd, endHoriz, endVert, ccdHeight, ccdWidth, startHoriz, startVertical)
            ' GetBitmap shows this frame, converted from the same field buffers as the DSI imager
            ' does, on the DSI imager's 0..65535 stretch.
            m_CurrentImage = New ValvinexImage(m_nPixelsWidth, m_nPixelsHeight, m_nPixelsWidth)
            m_CurrentImage.ConvFromDSI(evenPtr, oddPtr, evenpixels, starteven, startHoriz, startVertical, m_bIsColor)
            m_CurrentImage.HiStretch = 65535

        Catch ex As Exception
            m_CurrentImage = Nothing
            Console.WriteLine("DSI GetImage Failed: " & ex.Message & ControlChars.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""))
        End Try

        ' The device reports a nonzero even-field line count only for the two-field readout;
        ' otherwise all lines come from the odd buffer in the Else branch.
        If starteven > 0 Then
            'Exposure time was over 100 ms (1 sec so far) use these arrays
            Try
                ' Sized at two bytes per pixel, with room for the vertical offset; only 2 *
                ' evenpixels * starteven bytes are copied in, so the rest stays zero.
                Dim bEvenBuf(2 * evenpixels * (starteven + startVertical + 1)) As Byte 'Even Pixels (1 exposure)
                Dim bOddBuf(2 * evenpixels * (startodd + startVertical + 1)) As Byte 'Odd Pixels (2 exposures)
                Dim iEvenBuf(evenpixels * (starteven + startVertical + 1)) As Integer
                Dim iOddBuf(evenpixels * (startodd + startVertical + 1)) As Integer

                ' Gives ccdHeight * (ccdWidth + 1) + 1 entries, since VB array bounds are
                ' inclusive, which covers the column-major writes below.
                ReDim m_imgBuffer(ccdHeight * (ccdWidth + 1))

                Marshal.Copy(evenPtr, bEvenBuf, 0, 2 * evenpixels * starteven)
                ' The device data arrives as big-endian 16-bit words and is converted to integers
                ' before indexing.
                SwapWords(bEvenBuf, iEvenBuf, evenpixels * starteven)

                Marshal.Copy(oddPtr, bOddBuf, 0, 2 * evenpixels * startodd)
                SwapWords(bOddBuf, iOddBuf, evenpixels * startodd)

                If Not m_bIsColor Then
                    'Note that these pointer pixel numbers are numbers of int's, NOT bytes.
                    Dim nCnt As Integer = Int(startVertical / 2)

                    ' Even columns come from the odd field and odd columns from the even field,
                    ' and each step moves one field line of evenpixels on. For example, with
                    ' startVertical 4, startHoriz 10 and evenpixels 800, column 0 starts at odd
                    ' index 1610, column 2 at 2410, and column 1 at even index 10 + 3 * 800 =
                    ' 2410.
                    For jj = 0 To ccdWidth - 1 Step 2
                        pixStartLine = jj * ccdHeight
                        pixStartOffset = startHoriz + (nCnt * evenpixels)         '/* Offset to beginning of even pixels for this line */

                        For jk = 0 To ccdHeight - 1
                            m_imgBuffer(jk + pixStartLine) = iOddBuf(jk + pixStartOffset)
                        Next
                        nCnt = nCnt + 1
                    Next

                    nCnt = CType(Int(startVertical / 2) + 1, Integer)
                    For jj = 1 To ccdWidth - 1 Step 2
                        pixStartLine = jj * ccdHeight
                        pixStartOffset = startHoriz + (nCnt * evenpixels)       '/* Offset to beginning of even pixels for this line */

                        For jk = 0 To ccdHeight - 1
                            m_imgBuffer(jk + pixStartLine) = iEvenBuf(jk + pixStartOffset)
                        Next
                        nCnt = nCnt + 1
                    Next
                End If

            Catch ex As Exception
                ' Reports the loop counters in a message box; whatever was filled so far is kept,
                ' and the ready flag is still set below.
                MsgBox(k & "," & jk & "," & jj & "," & pixStartOffset & "," & pixStartOffset & ": " & ex.Message)
            End Try
        Else ' exposure < .1
            Try
                ' Doubled here and halved again below, so nCnt starts at the original
                ' startVertical, and every column then takes a fresh line from the odd field.
                startVertical *= 2
                Dim oddByteBuf(2 * evenpixels * (startodd + startVertical + 1)) As Byte 'Odd Pixels (2 exposures)
                Dim oddIntBuf(evenpixels * (startodd + startVertical + 1)) As Integer

                ReDim m_imgBuffer(ccdHeight * (ccdWidth + 1))

                Marshal.Copy(oddPtr, oddByteBuf, 0, 2 * evenpixels * startodd)
                SwapWords(oddByteBuf, oddIntBuf, evenpixels * startodd)

                If Not m_bIsColor Then
                    Dim nCnt As Integer = CType(Int(startVertical / 2), Integer)
                    'Note that these pointer pixel numbers are numbers of int's, NOT bytes.

                    For jj = 0 To ccdWidth - 1
                        pixStartLine = jj * ccdHeight
                        pixStartOffset = startHoriz + (nCnt * evenpixels)         '/* Offset to beginning of even pixels for this line */

                        For jk = 0 To ccdHeight - 1
                            m_imgBuffer(jk + pixStartLine) = oddIntBuf(jk + pixStartOffset)
                        Next
                        nCnt = nCnt + 1
                    Next
                End If
            Catch ex As Exception
            End Try

        End If
        ' Set on every path that gets past the device lookup, including failed reads, so
        ' ImageReady signals that the capture has ended, not that it succeeded.
        m_bImageReady = -1
    End Sub
    ''' <summary>
    ''' Joins each byte pair with the first byte as the high byte: bytes 1 and 2 give 1 * 256 + 2 =
    ''' 258. obuf must hold at least len entries and buf at least 2 * len.
    ''' </summary>
    Private Sub SwapWords(ByVal buf() As Byte, ByRef obuf() As Integer, ByVal len As Integer)
        Dim ndx As Integer
        Dim lowerByte As Integer
        Dim upperByte As Integer

        For ndx = 0 To len - 1
            upperByte = buf(ndx * 2)
            lowerByte = buf(ndx * 2 + 1)
            obuf(ndx) = upperByte * 256 + lowerByte
        Next
    End Sub
    ''' <summary>
    ''' Widens each Short into an Integer slot, keeping the sign, so -1 stays -1 rather than
    ''' becoming 65535.
    ''' </summary>
    Private Sub CopyWords(ByVal buf() As Short, ByRef obuf() As Integer, ByVal len As Integer)

        Dim ndx As Integer

        For ndx = 0 To len - 1
            obuf(ndx) = buf(ndx)
        Next
    End Sub

    Public Function ImageReady() As Boolean
        ' Any nonzero value counts as ready, which matches the -1 that the worker and the event
        ' handler store.
        Return (m_bImageReady <> 0)
    End Function
    


    Public Function AbortTakeImage() As Boolean
        Return False

    End Function
    Public Function SaveImage(ByVal sSaveFileName As String) As Boolean
        Return False

    End Function
    Public Sub Dispose()

    End Sub

    ''' <summary>
    ''' Writes a 16-bit integer FITS file of NumX by NumY pixels, copied from the sensor buffer from
    ''' StartX, StartY; scale 1 and zero 0 keep the values as they are.
    ''' </summary>
    Public Function SaveImage(ByVal sSaveFileName As String, ByVal dExposureDuration As Double) As Boolean
        Dim fits As classFitsIO = New classFitsIO
        fits.XBinning = Bin
        fits.YBinning = Bin
        fits.Axes = 2
        fits.Width = NumX
        fits.Height = NumY
        fits.Scale = 1 'Amp flip
        fits.Zero = 0 'ImageZero
        fits.Bias = 0
        fits.ExposureTime = dExposureDuration
        fits.DataType = classFitsIO.FitsDataType.Integer16 ' Temp hack
        fits.Planes = 1
        fits.InitArray()
        fits.InitSimpleHeader()


        Dim nXstart As Integer = StartX
        Dim nXend As Integer
        Dim nYstart As Integer = StartY
        Dim nYend As Integer


        Dim fi As Integer
        Dim fj As Integer

        ' The start is clamped into the sensor and the end into its last pixel. With CameraXSize
        ' 100, StartX 90 and NumX 20, columns 90..99 go to FITS columns 0..9, and the rest of the
        ' array is left as InitArray set it; a negative StartX is treated as 0.
        Dim tx1 As Integer = Math.Max(0, nXstart)
        tx1 = Math.Min(CameraXSize - 1, tx1)
        nXend = Math.Min(CameraXSize - 1, tx1 + NumX - 1)
        Dim ty1 As Integer = Math.Max(0, nYstart)
        ty1 = Math.Min(CameraYSize - 1, ty1)
        nYend = Math.Min(CameraYSize - 1, ty1 + NumY - 1)

        For fi = tx1 To nXend
            For fj = ty1 To nYend
                ' Reads through the default Pixel property, so pixels that are out of range are
                ' logged and written as 0 instead of stopping the save.
                fits.PixelInt(fi - tx1, fj - ty1) = Pixel(fi, fj)
            Next
        Next

        fits.WriteFits(sSaveFileName)
        Return True
    End Function
End Class
