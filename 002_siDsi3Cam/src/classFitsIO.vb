' Reads and writes single-plane FITS images with 16-bit pixels, keeps their header cards, and
' renders the pixels as a grayscale bitmap. Header cards live in four count-plus-array lists:
' keyword cards, COMMENT, HISTORY and blank-tag cards. ReadFits parses the header through
' ReadFitsHeader on the same open stream, then decodes the following big-endian pixel data into
' plane one and records the lowest and highest values. CreateBitmap works only after a successful
' ReadFits. WriteFits writes the stored cards through WriteFitsHeader and then packs plane one
' into 2880-byte records, and every block reader and writer shares the one m_FitsRecord buffer.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class classFitsIO

    '----------------------------------------
    ' Shared, constant and types
    '----------------------------------------
    Public Enum FitsDataType
        Unknown
        Integer16
        Floating32
    End Enum

    ''' <summary>
    ''' One FITS block: 36 header cards of 80 bytes, or 1440 pixels at two bytes each when pixel
    ''' data is written.
    ''' </summary>
    Public Const FITS_RECORD_LEN As Integer = 2880
    ''' <summary>
    ''' Used in both directions between card bytes and strings; one byte maps to one character, so
    ''' an 80-byte card becomes an 80-character string.
    ''' </summary>
    Public Shared ReadOnly CodePage1252 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

    '----------------------------------------
    ' Private variables
    '----------------------------------------
    Private m_sFilename As String
    ''' <summary>
    ''' Number of live cards in m_sHeaderData; growth uses ReDim Preserve to this count, so the
    ''' array always keeps one spare Nothing slot after the live cards, which the lookups skip.
    ''' </summary>
    Private m_nHeaderRecords As Integer
    ''' <summary>
    ''' Each entry is a card string: the tag padded to eight characters, "=" at position 8, then the
    ''' value from position 9; the lookups cut the tag and value at those positions.
    ''' </summary>
    Private m_sHeaderData(1) As String
    Private m_nCommentRecords As Integer
    ''' <summary>
    ''' COMMENT, HISTORY and blank cards use the same count-plus-array pattern; their Clear methods
    ''' reset only the count, so entries past the count can be old strings.
    ''' </summary>
    Private m_sCommentRecords(1) As String
    Private m_nHistoryRecords As Integer
    Private m_sHistoryRecords(1) As String
    Private m_nBlankRecords As Integer
    Private m_sBlankRecords(1) As String

    ''' <summary>
    ''' Declared with upper bound FITS_RECORD_LEN, giving 2881 bytes; reads and writes use only the
    ''' first 2880, and the extra byte is never sent to a file.
    ''' </summary>
    Private m_FitsRecord(FITS_RECORD_LEN) As Byte
    ''' <summary>
    ''' Filled from the BITPIX card; ReadFits decodes pixels only when it is 16.
    ''' </summary>
    Private m_nBitPix As Integer
    ''' <summary>
    ''' These defaults serve a freshly built object; InitVars sets the axes to zero before any
    ''' header is parsed.
    ''' </summary>
    Private m_nAxes As Integer = 2
    Private m_nAxis1 As Integer = 1
    Private m_nAxis2 As Integer = 1
    Private m_dScale As Double = 1.0
    Private m_dZero As Double = 0.0
    Private m_dBias As Double = 0.0
    ''' <summary>
    ''' Recomputed from the two axes by ReadFitsHeader and by WriteFits; it bounds the pixel loops
    ''' in ReadFits and CopyIntPixel.
    ''' </summary>
    Private m_nTotalPixels As Integer = 0 ' NAxis1 * NAxis2 
    Private m_nPlanes As Integer = 1
    Private m_nCurrentPlane As Integer = 0
    Private m_dExposure As Double = 0
    Private m_nXBinning As Integer = 1
    Private m_nYBinning As Integer = 1
    ''' <summary>
    ''' Filled by ReadFits and used as the default black and white points of CreateBitmap.
    ''' </summary>
    Private m_dLow As Double = 0
    Private m_dHigh As Double = 0

    Private m_FitsDataType As FitsDataType

    ' Data Array
    Private m_bImageArrayValid As Boolean = False
    ''' <summary>
    ''' Only plane one is filled by ReadFits and written by WriteFits; the starting two-element
    ''' arrays keep the conversions and plane getters from ever returning Nothing.
    ''' </summary>
    Private m_nDataArray1(1) As Integer
    Private m_nDataArray2(1) As Integer
    Private m_nDataArray3(1) As Integer
    ''' <summary>
    ''' The floating planes are filled only by ConvertDataToFloating.
    ''' </summary>
    Private m_dDataArray1(1) As Single
    Private m_dDataArray2(1) As Single
    Private m_dDataArray3(1) As Single

    '----------------------------------------
    ' Properties
    '----------------------------------------
    ' Fits filename
    Public Property Filename() As String
        Get
            Return m_sFilename
        End Get
        Set(ByVal value As String)
            m_sFilename = value
        End Set
    End Property

    ' Number of Fits data axes
    Public Property Axes() As Integer
        Get
            Return m_nAxes
        End Get
        Set(ByVal Value As Integer)
            m_nAxes = Value
        End Set
    End Property

    ' Fits axis one
    Public Property Width() As Integer
        Get
            Return m_nAxis1
        End Get
        Set(ByVal Value As Integer)
            m_nAxis1 = Value
        End Set
    End Property

    ' Fits axis two
    Public Property Height() As Integer
        Get
            Return m_nAxis2
        End Get
        Set(ByVal Value As Integer)
            m_nAxis2 = Value
        End Set
    End Property

    ' Fits scale
    Public Property Scale() As Double
        Get
            Return m_dScale
        End Get
        Set(ByVal value As Double)
            m_dScale = value
        End Set
    End Property

    ' Fits zero
    Public Property Zero() As Double
        Get
            Return m_dZero
        End Get
        Set(ByVal value As Double)
            m_dZero = value
        End Set
    End Property

    ' Fits bias
    Public Property Bias() As Double
        Get
            Return m_dBias
        End Get
        Set(ByVal value As Double)
            m_dBias = value
        End Set
    End Property

    ' Fits exposure time
    Public Property ExposureTime() As Double
        Get
            Return m_dExposure
        End Get
        Set(ByVal value As Double)
            m_dExposure = value
        End Set
    End Property

    ' Fits x binning
    Public Property XBinning() As Integer
        Get
            Return m_nXBinning
        End Get
        Set(ByVal value As Integer)
            m_nXBinning = value
        End Set
    End Property

    ' Fits y binning
    Public Property YBinning() As Integer
        Get
            Return m_nYBinning
        End Get
        Set(ByVal value As Integer)
            m_nYBinning = value
        End Set
    End Property

    ' Fits data type, Integer16 or Floating32
    Public Property DataType() As FitsDataType
        Get
            Return m_FitsDataType
        End Get
        Set(ByVal value As FitsDataType)
            m_FitsDataType = value
        End Set
    End Property

    ' Fits data, pixel count
    Public ReadOnly Property DataLen() As Integer
        Get
            Return m_nTotalPixels
        End Get
    End Property

    ' Fits numbers of planes
    Public Property Planes() As Integer
        Get
            Return m_nPlanes
        End Get
        Set(ByVal Value As Integer)
            ' Accepts 1 to 3, matching the three stored planes; anything else throws and keeps the
            ' old count.
            If (Value >= 1) And Value <= 3 Then
                m_nPlanes = Value
            Else
                Throw New Exception("sFitsIO.Planes: Invalid number of planes: " & CStr(Value))
            End If
        End Set
    End Property

    ' Fits current data plane
    Public Property Plane() As Integer
        Get
            Return m_nCurrentPlane
        End Get
        Set(ByVal Value As Integer)
            ' Stored without a range check; the file and bitmap code always use plane one whatever
            ' this holds.
            m_nCurrentPlane = Value
        End Set
    End Property

    ' Lowest pixel value
    Public ReadOnly Property LowPixel() As Double
        Get
            Return m_dLow
        End Get
    End Property

    ' Highest pixel value
    Public ReadOnly Property HighPixel() As Double
        Get
            Return m_dHigh
        End Get
    End Property

    ' Total number of header records including comment, history and blank
    Public ReadOnly Property TotalHeaderRecordCount() As Integer
        Get
            ' Used by WriteFitsHeader to size its card list, to which it adds the END card.
            Return m_nHeaderRecords + m_nCommentRecords + m_nHistoryRecords + m_nBlankRecords
        End Get
    End Property

    ' Number of comment records
    Public ReadOnly Property CommentRecordCount() As Integer
        Get
            Return m_nCommentRecords
        End Get
    End Property

    ' Number of history records
    Public ReadOnly Property HistoryRecordCount() As Integer
        Get
            Return m_nHistoryRecords
        End Get
    End Property

    ' Number of blank records
    Public ReadOnly Property BlankRecordCount() As Integer
        Get
            Return m_nBlankRecords
        End Get
    End Property

    ' Integer data array
    Default Public ReadOnly Property IntegerDataArray(ByVal nPlane As Integer) As Integer()
        Get
            ' Default property, so obj(n) returns the live array for plane n, 0 to 2; changes made
            ' through it change the stored pixels.
            Select Case nPlane
                Case 0
                    Return m_nDataArray1
                Case 1
                    Return m_nDataArray2
                Case 2
                    Return m_nDataArray3
                Case Else
                    Throw New Exception("sFitsIO.IntegerDataArray: Invalid plane number: " & CStr(nPlane))
            End Select
        End Get
    End Property

    ' Floating data array
    Public ReadOnly Property FloatingDataArray(ByVal nPlane As Integer) As Single()
        Get
            Select Case nPlane
                Case 0
                    Return m_dDataArray1
                Case 1
                    Return m_dDataArray2
                Case 2
                    Return m_dDataArray3
                Case Else
                    Throw New Exception("sFitsIO.FloatingDataArray: Invalid plane number: " & CStr(nPlane))
            End Select
        End Get
    End Property

    Public Property PixelInt(ByVal x As Integer, ByVal y As Integer) As Integer
        Get
            ' Row-major index: with Width 100, pixel (3, 2) is element 2 * 100 + 3 = 203; only the
            ' array's own bounds are checked.
            Return m_nDataArray1(y * m_nAxis1 + x)
        End Get
        Set(ByVal value As Integer)
            m_nDataArray1(y * m_nAxis1 + x) = value
        End Set
    End Property

    Public Property PixelFloat(ByVal x As Integer, ByVal y As Integer) As Single
        Get
            ' Same row-major layout over the floating plane one.
            Return m_dDataArray1(y * m_nAxis1 + x)
        End Get
        Set(ByVal value As Single)
            m_dDataArray1(y * m_nAxis1 + x) = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub InitArray()
        ' Gives plane one Width * Height + 1 elements; call it after setting Width and Height and
        ' before PixelInt or WriteFits.
        m_nDataArray1 = New Integer((m_nAxis1 * m_nAxis2)) {}
    End Sub

    ''' <summary>
    ''' Sets each plane's floating array from its integer array.
    ''' </summary>
    Public Sub ConvertDataToFloating()
        ' ConvertAll builds new arrays of the same lengths; Single holds integers exactly only up
        ' to 16777216, which covers the 16-bit range used here.
        m_dDataArray1 = Array.ConvertAll(m_nDataArray1, Function(n) CSng(n))
        m_dDataArray2 = Array.ConvertAll(m_nDataArray2, Function(n) CSng(n))
        m_dDataArray3 = Array.ConvertAll(m_nDataArray3, Function(n) CSng(n))
    End Sub

    ''' <summary>
    ''' Sets each plane's integer array from its floating array, rounded to the nearest integer.
    ''' </summary>
    Public Sub ConvertDataToInteger()
        ' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4, and throws
        ' OverflowException outside the Integer range.
        m_nDataArray1 = Array.ConvertAll(m_dDataArray1, Function(d) CInt(d))
        m_nDataArray2 = Array.ConvertAll(m_dDataArray2, Function(d) CInt(d))
        m_nDataArray3 = Array.ConvertAll(m_dDataArray3, Function(d) CInt(d))
    End Sub

    ''' <summary>
    ''' Any exception, such as a bad index, the Nothing spare slot or a card under nine characters,
    ''' gives False; the value is everything after the "=" column, so a card read from a file keeps
    ''' its quotes and any "/ comment".
    ''' </summary>
    Public Function GetFitsHeaderRecord(ByVal nIndex As Integer, ByRef sTag As String, ByRef sValue As String) As Boolean
        Try
            sTag = m_sHeaderData(nIndex).Substring(0, 8).Trim
            sValue = m_sHeaderData(nIndex).Substring(9).Trim
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ' Get the value for a supplied header parameter/tag
    Public Function GetFitsHeaderRecord(ByVal sTag As String) As String
        ' Case-insensitive, first match wins; a missing tag and an empty value both give "".
        sTag = sTag.ToUpper
        Dim sRecord As String
        Dim sTempTag As String

        For Each sRecord In m_sHeaderData
            If sRecord IsNot Nothing Then
                sTempTag = sRecord.Substring(0, 8).Trim.ToUpper
                If sTag = sTempTag Then
                    Return sRecord.Substring(9).Trim
                End If
            End If
        Next
        Return ""
    End Function

    ' Get the value for a supplied header parameter/tag, tag index is returned
    Public Function GetFitsHeaderRecord(ByVal sTag As String, ByRef sValue As String) As Integer
        ' Returns the array index of the first matching card, or -1 with sValue set to "".
        sTag = sTag.ToUpper
        Dim nIndex As Integer = 0
        Dim sRecord As String
        Dim sTempTag As String

        For Each sRecord In m_sHeaderData
            If sRecord IsNot Nothing Then
                sTempTag = sRecord.Substring(0, 8).Trim.ToUpper
                If sTag = sTempTag Then
                    sValue = sRecord.Substring(9).Trim
                    Return nIndex
                End If
            End If
            nIndex += 1
        Next
        sValue = ""
        Return -1
    End Function

    Public Function DeleteFitsHeaderRecord(ByVal nIndex As Integer, Optional ByVal nCount As Integer = 1) As Boolean
        ' Each pass shifts every later entry down one slot and drops the count, so live cards stay
        ' contiguous at the front. Example: 5 cards, delete at 3 with nCount 5 removes two cards
        ' and stops when index 3 reaches the count of 3. The result is always True.
        Do While (nCount >= 1) And (nIndex < m_nHeaderRecords)
            For index As Integer = nIndex To m_sHeaderData.Length - 2
                m_sHeaderData(index) = m_sHeaderData(index + 1)
            Next
            nCount -= 1
            m_nHeaderRecords -= 1
        Loop
        Return True
    End Function

    ' Set the value for a supplied header parameter/tag
    Public Function SetFitsHeaderRecord(ByVal sTag As String, ByVal sValue As String) As Boolean
        Dim nIndex As Integer

        ' Tags are compared in upper case; keep them to eight characters, as only the first eight
        ' of a stored card are compared.
        sTag = sTag.ToUpper

        ' Handle comments, history and blank entries appropriately
        If sTag = "HISTORY" Then
            ' HISTORY, COMMENT and empty tags always append to their own lists instead of
            ' replacing a keyword card.
            Return AddHistoryRecord(sValue)
        ElseIf sTag = "COMMENT" Then
            Return AddCommentRecord(sValue)
        ElseIf sTag = "" Then
            Return AddBlankRecord(sValue)
        End If

        ' Check if the tag already exists
        For nIndex = 0 To m_nHeaderRecords - 1
            ' An existing tag is rewritten in place, so a card keeps its position in the written
            ' header.
            If m_sHeaderData(nIndex).Substring(0, 8).Trim.ToUpper = sTag Then
                ' "= " plus a value padded to 70 makes at least 80 characters; WriteFitsHeader
                ' reformats the card before writing.
                m_sHeaderData(nIndex) = sTag.PadRight(8) & "= " & sValue.PadRight(70)
                Return True
            End If
        Next

        ' Tag didn't exist so add new tag/value pair
        m_nHeaderRecords += 1
        ' Grows to count + 1 slots, keeping the spare Nothing slot after the new card.
        ReDim Preserve m_sHeaderData(m_nHeaderRecords)
        m_sHeaderData(m_nHeaderRecords - 1) = sTag.PadRight(8) & "= " & sValue.PadRight(70)
        Return True
    End Function

    ' Clear Fits header records
    Public Sub ClearHeaderRecords()
        m_nHeaderRecords = 0
        ' Leaves two Nothing slots, so lookups find nothing until cards are added again.
        ReDim m_sHeaderData(1)
    End Sub

    ' Clear all Fits header records
    Public Sub ClearAllHeaderRecords()
        ' Empties all four card lists, which InitSimpleHeader relies on before adding its fresh
        ' cards.
        ClearHeaderRecords()
        ClearCommentRecords()
        ClearBlankRecords()
        ClearHistoryRecords()
    End Sub

    ' Add History Fits header record
    Public Function AddHistoryRecord(ByVal sValue As String) As Boolean
        Dim sTag As String = "HISTORY"

        ' Cards get the same layout as keyword cards, tag "HISTORY" padded to eight, so the writer
        ' can reformat them alike.
        m_nHistoryRecords += 1
        ReDim Preserve m_sHistoryRecords(m_nHistoryRecords)
        m_sHistoryRecords(m_nHistoryRecords - 1) = sTag.PadRight(8) & "= " & sValue.PadRight(70)
        Return True
    End Function

    ' Clear Fits history records
    Public Sub ClearHistoryRecords()
        ' Only the count is reset; later adds overwrite the old strings from the start of the
        ' array.
        m_nHistoryRecords = 0
    End Sub

    ' Return all Fits history records
    Public Function GetHistoryRecords() As String()
        ' Returns the backing array itself, longer than the count and possibly holding cleared
        ' entries; bound reads by HistoryRecordCount.
        Return m_sHistoryRecords
    End Function

    ' Add Comment Fits header record
    Public Function AddCommentRecord(ByVal svalue As String) As Boolean
        Dim sTag As String = "COMMENT"

        m_nCommentRecords += 1
        ReDim Preserve m_sCommentRecords(m_nCommentRecords)
        m_sCommentRecords(m_nCommentRecords - 1) = sTag.PadRight(8) & "= " & svalue.PadRight(70)
        Return True
    End Function

    ' Clear Comment Fits header records
    Public Sub ClearCommentRecords()
        m_nCommentRecords = 0
    End Sub

    ' Return all Fits comment records
    Public Function GetCommentRecords() As String()
        ' Same as the history list: bound reads by CommentRecordCount.
        Return m_sCommentRecords
    End Function

    ' Add Blank Fits header record
    Public Function AddBlankRecord(ByVal svalue As String) As Boolean
        Dim sTag As String = ""

        m_nBlankRecords += 1
        ReDim Preserve m_sBlankRecords(m_nBlankRecords)
        ' The padded empty tag gives eight spaces before "=", and the reader files an empty tag
        ' back into this list.
        m_sBlankRecords(m_nBlankRecords - 1) = sTag.PadRight(8) & "= " & svalue.PadRight(70)
        Return True
    End Function

    Public Sub ClearBlankRecords()
        m_nBlankRecords = 0
    End Sub

    ' Return all Fits blank records
    Public Function GetBlankRecords() As String()
        ' Bound reads by BlankRecordCount.
        Return m_sBlankRecords
    End Function

    ' Initialize the FITS header with standard values
    Public Sub InitSimpleHeader()
        ' Clear all header records
        ClearAllHeaderRecords()

        ' Add Standard record
        SetFitsHeaderRecord("SIMPLE", "T/siFitsIO")

        ' Add data information records
        SetFitsHeaderRecord("BITPIX", "16")
        ' Values come from the current fields, so set Width, Height, Scale and the rest before
        ' calling; BITPIX is fixed at 16, matching the two bytes per pixel WriteFits packs.
        SetFitsHeaderRecord("NAXIS", m_nAxes.ToString)
        SetFitsHeaderRecord("NAXIS1", m_nAxis1.ToString)
        SetFitsHeaderRecord("NAXIS2", m_nAxis2.ToString)
        SetFitsHeaderRecord("BSCALE", m_dScale.ToString)
        SetFitsHeaderRecord("BZERO", m_dZero.ToString)

        ' Add Photometric information records
        SetFitsHeaderRecord("EXPTIME", m_dExposure.ToString) ' ASCOM/Java standard
        ' Both exposure keywords are written from one field; the reader accepts either, and the
        ' last one read wins.
        SetFitsHeaderRecord("EXPOSURE", m_dExposure.ToString) ' Old ASCOM
        SetFitsHeaderRecord("XBINNING", m_nXBinning.ToString)
        SetFitsHeaderRecord("YBINNING", m_nYBinning.ToString)
    End Sub

    ' Clear FitsRecord
    Private Sub ClearFitsRecord()
        Dim nIndex As Integer

        ' Zeroes all 2881 bytes, so the unused tail of the last data record is written as zero
        ' padding.
        For nIndex = 0 To FITS_RECORD_LEN
            m_FitsRecord(nIndex) = 0
        Next
    End Sub

    ' Copy int pixel to FitsRecord
    Private Function CopyIntPixel(ByVal nIndex As Integer, ByRef nFitsRecordIndex As Integer) As Boolean
        ' Reads from plane one only, clamps to 0..65535 and stores the high byte first; for 40000
        ' that gives 156 then 64, which ReadFits rebuilds as 156 * 256 + 64 = 40000.
        Dim nPixelValue As Integer

        Try
            nPixelValue = m_nDataArray1(nIndex)
            If nPixelValue > 65535 Then
                nPixelValue = 65535
            ElseIf nPixelValue < 0 Then
                nPixelValue = 0
            End If
            m_FitsRecord(nFitsRecordIndex) = CByte(Int(nPixelValue / 256))
            m_FitsRecord(nFitsRecordIndex + 1) = CByte(nPixelValue Mod 256)
            nFitsRecordIndex += 2
            ' True only while the record has room and pixels remain, so the caller's loop stops at
            ' a full record or the last pixel; the pixel is already stored when False comes back.
            If (nFitsRecordIndex < FITS_RECORD_LEN) And (nIndex + 1 < m_nTotalPixels) Then Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return False
    End Function

    ' Write the whole FITS file to disk
    Public Function WriteFits(ByVal sFilename As String) As Boolean
        Dim fStream As IO.FileStream
        Dim nPixels As Integer
        Dim nFitsRecordIndex As Integer
        Dim nPixel As Integer

        Try
            ' FileMode.Create truncates any existing file.
            fStream = New IO.FileStream(sFilename, IO.FileMode.Create)
            ' The header comes from the stored cards, not the current Width and Height, so refresh
            ' the cards with InitSimpleHeader or SetFitsHeaderRecord after changing dimensions.
            WriteFitsHeader(fStream)
            m_nTotalPixels = m_nAxis1 * m_nAxis2
            ' Each pass writes exactly one record of 1440 pixels; 100 x 100 = 10000 pixels gives
            ' seven records, the last holding 1360 pixels (2720 bytes) and 160 zero bytes.
            For nPixels = 0 To m_nTotalPixels - 1 Step (FITS_RECORD_LEN \ 2)
                nPixel = 0
                nFitsRecordIndex = 0
                ' Clear FitsRecord
                ClearFitsRecord()

                ' The call stores a pixel even when it returns False, so the record's last pixel
                ' is written although nPixel stops one short.
                Do While CopyIntPixel(nPixels + nPixel, nFitsRecordIndex)
                    nPixel += 1
                Loop
                fStream.Write(m_FitsRecord, 0, FITS_RECORD_LEN)
            Next
            fStream.Close()
            Return True
        Catch ex As Exception
            MsgBox("WriteFits Error: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Parses the header only, with no pixels; failure to open throws to the caller, while the
    ''' stream is closed in every other case.
    ''' </summary>
    Public Function ReadFitsHeader(ByVal sFilename As String) As Boolean
        Dim fStream As IO.FileStream

        fStream = New IO.FileStream(sFilename, IO.FileMode.Open)
        Try
            Return ReadFitsHeader(fStream)
        Finally
            fStream.Close()
        End Try
    End Function

    Public Function WriteFitsHeader(Optional ByVal sFilename As String = "") As Boolean
        Dim fStream As IO.FileStream

        ' OpenOrCreate does not truncate, so bytes of a longer existing file remain after the
        ' header; the empty default name makes FileStream throw.
        fStream = New IO.FileStream(sFilename, IO.FileMode.OpenOrCreate)
        WriteFitsHeader(fStream)
        fStream.Close()
        Return True
    End Function

    Private Function WriteFitsHeader(ByVal sw As IO.FileStream) As Boolean
        Dim nIndex As Integer = 0
        ' The card array has TotalHeaderRecordCount + 2 slots, room for every card plus the END
        ' card.
        Dim nRecordCount As Integer = TotalHeaderRecordCount + 1
        Dim sRecord(nRecordCount) As String
        Dim nRecord As Integer
        Dim nHeaderRecord As Integer
        Dim nCommentRecord As Integer
        Dim nHistoryRecord As Integer
        Dim nBlankRecord As Integer

        'Header
        For nHeaderRecord = 0 To m_nHeaderRecords - 1
            ' A stored END card, such as the one ReadFitsHeader keeps, is dropped; only the END
            ' appended below is written.
            If m_sHeaderData(nHeaderRecord).Trim.ToUpper <> "END" Then
                sRecord(nIndex) = m_sHeaderData(nHeaderRecord)
                nIndex += 1
            Else
                nRecordCount -= 1
            End If
        Next

        ' Comments
        For nCommentRecord = 0 To m_nCommentRecords - 1
            sRecord(nIndex) = m_sCommentRecords(nCommentRecord)
            nIndex += 1
        Next

        ' History
        For nHistoryRecord = 0 To m_nHistoryRecords - 1
            sRecord(nIndex) = m_sHistoryRecords(nHistoryRecord)
            nIndex += 1
        Next

        ' Blanks
        For nBlankRecord = 0 To m_nBlankRecords - 1
            sRecord(nIndex) = m_sBlankRecords(nBlankRecord)
            nIndex += 1
        Next

        ' Padded to 80 characters so the byte conversion always finds enough characters to copy.
        sRecord(nIndex) = "END".PadRight(80)
        ' From here nRecordCount is the index of the END card, the last one to place.
        nRecordCount = nIndex
        nIndex = 0

        Do
            nHeaderRecord = 0
            ' Blank array
            For nRecord = 0 To m_FitsRecord.Length - 1
                ' Header blocks are filled with space characters, not zeros, so unused card slots
                ' after END are blank.
                m_FitsRecord(nRecord) = Asc(" ")
            Next

            For nHeaderRecord = 0 To FITS_RECORD_LEN - 1 Step 80
                ConvertStringtoBytes(sRecord(nIndex), m_FitsRecord, nHeaderRecord, 80)
                nIndex += 1
                ' Leaves as soon as END is placed, so the partial block goes out through the write
                ' after the loop. Example: 10 cards put END at index 10 and one block is written;
                ' 36 cards fill a full block inside the loop and END goes out in a second one.
                If nIndex > nRecordCount Then Exit Do
            Next

            sw.Write(m_FitsRecord, 0, FITS_RECORD_LEN)

        Loop
        sw.Write(m_FitsRecord, 0, FITS_RECORD_LEN)

        Return True
    End Function

    ' Convert a byte array into the supplied string.
    Private Sub ConvertByteArray(ByVal byteArray As Byte(), ByRef stringResult As String, ByVal nStartIndex As Integer, ByVal nLen As Integer)
        ' Reads nLen bytes from nStartIndex; one character per byte.
        stringResult = CodePage1252.GetString(byteArray, nStartIndex, nLen)
    End Sub

    ' Convert a string to bytes to be written to file. Byte array must be at least 80 chars long.
    Private Sub ConvertStringtoBytes(ByVal stringToConvert As String, ByRef byteArray As Byte(), ByVal nStartIndex As Integer, ByVal nLen As Integer)

        ' The END card passes through unchanged; every other card is rebuilt in the fixed layout.
        If stringToConvert.Trim.ToUpper <> "END" Then

            ' The first nine characters, the tag and the "=" in position 8, are kept as they are,
            ' and the value is right-aligned in 20 characters after a space, so it ends at
            ' character 30. Example: NAXIS1 with value 100 gives "NAXIS1  = " followed by 17
            ' spaces and "100".
            Dim sName As String = stringToConvert.Substring(0, 9)
            Dim sValueComment As String = stringToConvert.Substring(9).Trim
            ' The comment starts at the first "/" after a quoted string value, so a slash inside
            ' the quotes stays in the value and the comment keeps any slashes of its own.
            Dim nQuoteEnd As Integer = If(sValueComment.StartsWith("'"), sValueComment.IndexOf("'"c, 1) + 1, 0)
            ' Example: for 'a/b' / note the closing quote is at 4, so nQuoteEnd is 5 and only " /
            ' note" is split, giving value 'a/b' and comment note. A quote left unclosed gives
            ' IndexOf -1, so nQuoteEnd is 0 and the text is split like an unquoted value.
            Dim sValue As String() = sValueComment.Substring(nQuoteEnd).Split(New Char() {"/"c}, 2)
            sValue(0) = sValueComment.Substring(0, nQuoteEnd) & sValue(0)
            stringToConvert = sName & " " & sValue(0).Trim.PadLeft(20)
            If sValue.Length > 1 Then
                stringToConvert = stringToConvert & " / " & sValue(1).Trim
            End If
            stringToConvert = stringToConvert.PadRight(80)
        End If

        ' Copies exactly nLen characters; a rebuilt card longer than 80 characters is cut at that
        ' length.
        CodePage1252.GetBytes(stringToConvert, 0, nLen, byteArray, nStartIndex)
    End Sub

    ' Initialize class variables
    Private Sub InitVars()
        ' Resetting the counts means a new read overwrites the card arrays from index 0 without
        ' reallocating them.
        m_nBlankRecords = 0
        m_nCommentRecords = 0
        m_nHistoryRecords = 0
        m_nHeaderRecords = 0

        m_nBitPix = 0
        ' Axes start at zero, so a header without NAXIS1 or NAXIS2 yields zero pixels.
        m_nAxes = 0
        m_nAxis1 = 0
        m_nAxis2 = 0
        m_dScale = 1
        m_dZero = 0.0
        m_dBias = 0
        m_dExposure = 0.0
        m_nXBinning = 1
        m_nYBinning = 1

        m_nTotalPixels = 0
    End Sub

    ' Read the FITS header from the supplied stream.
    Private Function ReadFitsHeader(ByVal sr As IO.FileStream) As Boolean
        Dim nCardsRead As Integer = 0
        Dim bFitsFile As Boolean = False
        Dim bFinished As Boolean = False

        ' Initialize all class variables
        Call InitVars()

        While Not bFinished
            Dim nBytesRead As Integer
            Dim nHeaderRecord As Integer
            Dim sHeaderRecord As String
            Dim sHeaderTag As String
            Dim sHeaderValue As String
            Dim bDoAddHeaderRecord As Boolean

            ' Whole blocks are read, so when the header ends the stream sits at the next block
            ' boundary, where ReadFits expects the pixel data.
            nBytesRead = sr.Read(m_FitsRecord, 0, FITS_RECORD_LEN)
            Console.WriteLine("Bytes read = " & CStr(nBytesRead))
            ' An empty read ends the header loop, and the result is still True.
            If nBytesRead <= 0 Then Exit While
            ' If record is not set by fits then end of file.
            For nHeaderRecord = 0 To nBytesRead - 1 Step 80
                ' A zero byte at the start of a card also ends the header; after END the loop
                ' leaves at the next card or, if END was the block's last card, through the While
                ' condition.
                If m_FitsRecord(nHeaderRecord) = 0 Or bFinished = True Then
                    Exit While
                End If

                sHeaderRecord = ""
                ConvertByteArray(m_FitsRecord, sHeaderRecord, nHeaderRecord, 80)
                sHeaderTag = sHeaderRecord.Substring(0, 8).Trim
                ' Skips the "= " in positions 8 and 9; the value keeps any "/ comment", which Val
                ' ignores. Example: "16 / bits" gives 16, while a non-numeric value such as T
                ' gives 0.
                sHeaderValue = sHeaderRecord.Substring(10).Trim
                bDoAddHeaderRecord = True

                Select Case sHeaderTag.ToUpper
                    Case "SIMPLE"
                        bFitsFile = True
                    Case "BITPIX"
                        m_nBitPix = CInt(Val(sHeaderValue))
                    Case "NAXIS"
                        m_nAxes = CInt(Val(sHeaderValue))
                    Case "NAXIS1"
                        m_nAxis1 = CInt(Val(sHeaderValue))
                    Case "NAXIS2"
                        m_nAxis2 = CInt(Val(sHeaderValue))
                    Case "BSCALE"
                        m_dScale = Val(sHeaderValue)
                    Case "BZERO"
                        m_dZero = Val(sHeaderValue)
                    Case "BIAS"
                        m_dBias = Val(sHeaderValue)
                    Case "EXPOSURE" ' Old ASCOM
                        m_dExposure = Val(sHeaderValue)
                    Case "EXPTIME"  ' ASCOM/Java standard
                        m_dExposure = Val(sHeaderValue)
                    Case "XBINNING"
                        m_nXBinning = CInt(Val(sHeaderValue))
                    Case "YBINNING"
                        m_nYBinning = CInt(Val(sHeaderValue))
                    Case "HISTORY"
                        ' HISTORY, COMMENT and blank-tag cards go to their own lists, not the
                        ' keyword cards.
                        AddHistoryRecord(sHeaderValue)
                        bDoAddHeaderRecord = False
                    Case "COMMENT"
                        AddCommentRecord(sHeaderValue)
                        bDoAddHeaderRecord = False
                    Case ""
                        AddBlankRecord(sHeaderValue)
                        bDoAddHeaderRecord = False
                    Case "END"
                        ' The END card is still stored as a keyword card; WriteFitsHeader later
                        ' skips it.
                        bFinished = True
                    ' Unknown keywords are stored as they are; a repeated known keyword leaves its
                    ' last value in the field.
                    Case Else
                        ' OK Leave it in
                End Select

                ' Not a FITS file without a SIMPLE record
                If nCardsRead >= 0 Then
                    ' nCardsRead starts at zero and only grows, so this runs for every card: the
                    ' first card must be SIMPLE, or the read stops with False after one block.
                    If Not bFitsFile Then Return False
                End If

                If bDoAddHeaderRecord Then
                    m_nHeaderRecords += 1
                    ReDim Preserve m_sHeaderData(m_nHeaderRecords)
                    m_sHeaderData(m_nHeaderRecords - 1) = sHeaderRecord
                End If
                nCardsRead += 1
            Next
        End While
        ' DataLen and the pixel loop of ReadFits take their size from here.
        m_nTotalPixels = m_nAxis1 * m_nAxis2
        Return True
    End Function

    ' Read a FITS file and place in the default data array provided
    Public Function ReadFits(ByVal sFile As String) As Boolean
        Dim nBytesReadTotal As Integer
        Dim nPixelsRead As Integer
        Dim nBytesRead As Integer

        m_bImageArrayValid = False
        Using sr As New IO.FileStream(sFile, IO.FileMode.Open)

            ' The header result is not checked; the BITPIX and size test below decides whether
            ' pixels are read.
            ReadFitsHeader(sr)
            nBytesReadTotal = 0

            ' BITPIX 16 gives 2 bytes per pixel, the only depth read here. Another depth, negative
            ' axes or fewer data bytes than the pixels need end the read before any allocation.
            Dim nBytesPerPixel As Integer = CInt(m_nBitPix / 8)
            If m_nBitPix <> 16 OrElse m_nAxis1 < 0 OrElse m_nAxis2 < 0 OrElse
                CLng(m_nAxis1) * CLng(m_nAxis2) * nBytesPerPixel > sr.Length - sr.Position Then
                Return False
            End If

            Console.WriteLine("Pix = " & CStr(m_nTotalPixels))
            Console.WriteLine("Bytes to read = " & CStr(m_nTotalPixels * m_nBitPix / 8))
            ' ReDim takes an upper bound, giving pixel count + 1 elements.
            ReDim m_nDataArray1(m_nAxis1 * m_nAxis2)
            nPixelsRead = 0
            Do
                nBytesRead = sr.Read(m_FitsRecord, 0, FITS_RECORD_LEN)
                If nBytesRead <= 0 Then Exit Do

                Dim nByte As Integer
                Dim nPixelValue As Integer

                For nByte = 0 To nBytesRead - 1 Step nBytesPerPixel
                    ' Calc pixel value (most significant byte first)
                    ' Pixel values are twos complement
                    nPixelValue = (m_FitsRecord(nByte) * 256 + m_FitsRecord(nByte + 1))
                    ' Multiplies by BSCALE and subtracts BZERO: with BZERO 32768, raw 40000 gives
                    ' 7232, while raw 100 gives -32668, which the next line moves to 32868.
                    nPixelValue = CInt((nPixelValue * m_dScale) - m_dZero)
                    If nPixelValue < 0 Then nPixelValue += 65536
                    ' The first pixel sets both limits; with ElseIf, each later value can move
                    ' only one of them.
                    If nPixelsRead = 0 Then
                        m_dLow = nPixelValue
                        m_dHigh = m_dLow
                    ElseIf nPixelValue > m_dHigh Then
                        m_dHigh = nPixelValue
                    ElseIf nPixelValue < m_dLow Then
                        m_dLow = nPixelValue
                    End If
                    m_nDataArray1(nPixelsRead) = nPixelValue
                    nPixelsRead += 1
                    ' Leaves the block loop once every pixel is stored, so padding after the data
                    ' in the last block is never decoded.
                    If nPixelsRead >= m_nTotalPixels Then Exit Do
                Next
                nBytesReadTotal += nBytesRead
            Loop
            Console.WriteLine("Total Data Bytes read = " & CStr(nBytesReadTotal) & ", Pix=" & nPixelsRead)
        End Using

        ' Reached only after the size test, so the stream held enough bytes for every pixel.
        m_bImageArrayValid = True
        Return True
    End Function

    Public Function CreateBitmap() As Bitmap
        ' Fully opaque, stretched between the lowest and highest pixels of the last read.
        Return CreateBitmap(255, m_dLow, m_dHigh, False)
    End Function

    ''' <summary>
    ''' Maps each 16-bit value through a 256-level lookup table to gray, with dMin as black and dMax
    ''' as white. When dMax equals dMin the gain is infinite, so CInt throws and the outer Catch
    ''' returns Nothing.
    ''' </summary>
    Public Function CreateBitmap(ByVal nTransparency As Byte, ByVal dMin As Double, ByVal dMax As Double, Optional ByVal bInvert As Boolean = False) As Bitmap
        Dim bData() As Byte
        Dim bValues() As Byte
        Dim nIndex As Integer
        Dim nAbsolute As Integer
        Dim dGain As Double
        Dim nData() As Integer
        Dim nByte As Integer
        Dim nRow As Integer
        Dim nColumn As Integer
        Dim nPixel As Integer
        Dim nByteIndex As Integer
        Dim nValue As Integer
        Dim nStride As Integer

        If m_bImageArrayValid Then
            Try
                ' Sized from the current Width and Height, which must match the plane-one array
                ' filled by ReadFits.
                Dim bmp As Bitmap = New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
                If bmp IsNot Nothing Then

                    dGain = 255.0 / (dMax - dMin)
                    ' Copying out the new bitmap's bytes also supplies the row stride used to step
                    ' through them.
                    bData = BmpToBytes32(bmp, nStride)
                    ReDim bValues(65535)    ' Pixel values are 16 bit.


                    For nIndex = 0 To 65535
                        ' Example: dMin 1000 and dMax 3000 give a gain of 0.1275, so value 2000
                        ' gives 127.5, which CInt rounds to even as 128; values below dMin clamp
                        ' to 0 and above dMax to 255.
                        nAbsolute = CInt(dGain * (nIndex - dMin))
                        If nAbsolute < 0 Then
                            nAbsolute = 0
                        ElseIf nAbsolute > 255 Then
                            nAbsolute = 255
                        End If
                        ' IIf evaluates both branches, and both stay within 0..255 after the clamp
                        ' above.
                        bValues(nIndex) = IIf(Not bInvert, CByte(nAbsolute), CByte(255 - nAbsolute))
                    Next

                    nByte = 0
                    nPixel = 0
                    nData = m_nDataArray1

                    Try
                        For nRow = 0 To Height - 1
                            nByteIndex = nByte
                            For nColumn = 0 To Width - 1
                                ' Pixels are read row-major from plane one; the clamp keeps the
                                ' table index within 0..65535.
                                nValue = nData(nPixel)
                                If nValue < 0 Then
                                    nValue = 0
                                ElseIf nValue > 65535 Then
                                    nValue = 65535
                                End If
                                ' nIndex is reused here for the gray level from the table.
                                nIndex = bValues(nValue)
                                ' In a locked Format32bppArgb bitmap the bytes run blue, green,
                                ' red, alpha, so three equal bytes give gray and the fourth sets
                                ' the alpha.
                                bData(nByteIndex) = CByte(nIndex)
                                bData(nByteIndex + 1) = CByte(nIndex)
                                bData(nByteIndex + 2) = CByte(nIndex)
                                bData(nByteIndex + 3) = nTransparency
                                nByteIndex += 4
                                nPixel += 1
                            Next
                            ' Rows start at multiples of the stride, not of Width * 4, so any row
                            ' padding is stepped over.
                            nByte += nStride
                        Next
                    Catch ex As Exception
                        ' An error partway through shows a message and still returns the bitmap as
                        ' far as it was filled.
                        MsgBox("!" & ex.Message)
                    End Try

                    BytesToBmp32(bmp, bData, Width, Height)
                    Return bmp
                End If
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    Private Function BmpToBytes32(ByVal bmp As Bitmap, ByRef nStride As Integer) As Byte()
        Dim bmData As BitmapData = bmp.LockBits(New Rectangle(New Point(), bmp.Size), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

        nStride = bmData.Stride
        Dim len As Integer = bmData.Stride * bmp.Height
        ' The upper bound len gives len + 1 bytes; only len are copied from the locked bits.
        Dim rgbValues(len) As Byte

        System.Runtime.InteropServices.Marshal.Copy(bmData.Scan0, rgbValues, 0, len)

        bmp.UnlockBits(bmData)
        Return rgbValues
    End Function

    Private Function BytesToBmp32(ByRef bmp As Bitmap, ByVal bmpBytes As Byte(), ByVal nWidth As Integer, ByVal nHeight As Integer) As Bitmap
        Dim bmData As BitmapData = bmp.LockBits(New Rectangle(New Point(), bmp.Size), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)

        ' Length - 1 equals the len bytes locked in BmpToBytes32, so the copy fits the bitmap's
        ' buffer exactly.
        System.Runtime.InteropServices.Marshal.Copy(bmpBytes, 0, bmData.Scan0, bmpBytes.Length - 1)

        bmp.UnlockBits(bmData)
        Return bmp
    End Function

End Class
