Imports siDsi3Cam
Imports Xunit

Public Class FitsIOTests
    ''' <summary>
    ''' Sets size, axes and exposure before InitArray and InitSimpleHeader, then fills each pixel
    ''' with 1000 * x + y, so every value names its own column and row: (39, 2) holds 39002 and (7,
    ''' 1) holds 7001.
    ''' </summary>
    Private Shared Function Image() As classFitsIO
        Dim fits As New classFitsIO()
        fits.Width = 40
        fits.Height = 3
        fits.Axes = 2
        fits.ExposureTime = 2.5
        fits.InitArray()
        fits.InitSimpleHeader()
        For x As Integer = 0 To 39
            For y As Integer = 0 To 2
                fits.PixelInt(x, y) = 1000 * x + y
            Next
        Next
        Return fits
    End Function

    <Fact>
    Public Sub WritesAndReadsBackASixteenBitImage()
        Dim fits As classFitsIO = Image()
        Dim file As String = TestEnv.File("made.fits")
        Assert.True(fits.WriteFits(file))
        Dim back As New classFitsIO()
        Assert.True(back.ReadFits(file))
        Assert.Equal(40, back.Width)
        Assert.Equal(3, back.Height)
        Assert.Equal(2.5, back.ExposureTime)
        Assert.Equal(39002, back.PixelInt(39, 2))
        ' IntegerDataArray(0) holds the one plane row by row, so pixel (7, 1) sits at index 1 * 40
        ' + 7 = 47; a plane index of 3 lies past the image and throws.
        Assert.Equal(back.PixelInt(7, 1), back.IntegerDataArray(0)(1 * 40 + 7))
        Assert.Throws(Of Exception)(Function() back.IntegerDataArray(3))
        back.ConvertDataToFloating()
        Assert.Equal(39002.0F, back.PixelFloat(39, 2))
        Assert.Equal(7001.0F, back.FloatingDataArray(0)(1 * 40 + 7))
        ' Converting back to integers rounds, so 12.6 becomes 13, not 12.
        back.PixelFloat(0, 0) = 12.6F
        back.ConvertDataToInteger()
        Assert.Equal(13, back.PixelInt(0, 0))
        Assert.Equal(39002, back.PixelInt(39, 2))
        Assert.Equal(0.0, back.LowPixel)
        Assert.Equal(39002.0, back.HighPixel)
        ' The bitmap stretches LowPixel..HighPixel onto 0..255: 39002 gives 255, 13 gives 0, and
        ' column 20, value 20000, gives 20000 * 255 / 39002, about 130.8, shown as 131.
        Dim shown As Drawing.Bitmap = back.CreateBitmap()
        Assert.Equal(40, shown.Width)
        Assert.Equal(0, CInt(shown.GetPixel(0, 0).R))
        Assert.Equal(255, CInt(shown.GetPixel(39, 2).R))
        Assert.Equal(131, CInt(shown.GetPixel(20, 0).R))
    End Sub

    <Fact>
    Public Sub SetsReadsAndDeletesHeaderRecords()
        Dim fits As classFitsIO = Image()
        Assert.True(fits.SetFitsHeaderRecord("OBSERVER", "'Me'"))
        Assert.True(fits.SetFitsHeaderRecord("HISTORY", "made by a test"))
        Assert.True(fits.SetFitsHeaderRecord("COMMENT", "flat field"))
        Assert.Equal(1, fits.HistoryRecordCount)
        Dim value As String = ""
        ' The key matches regardless of case, and the returned index is what
        ' DeleteFitsHeaderRecord takes.
        Dim index As Integer = fits.GetFitsHeaderRecord("observer", value)
        Assert.Equal("'Me'", value)
        Dim count As Integer = fits.TotalHeaderRecordCount
        Assert.True(fits.DeleteFitsHeaderRecord(index))
        Assert.Equal(count - 1, fits.TotalHeaderRecordCount)
        ' Without an out argument, a missing key reads as an empty string.
        Assert.Equal("", fits.GetFitsHeaderRecord("OBSERVER"))
        Assert.True(fits.SetFitsHeaderRecord("TELESCOP", "'LX200'"))
        ' A key in another case replaces the existing record instead of adding a second one, so
        ' only 'LX90' reads back.
        Assert.True(fits.SetFitsHeaderRecord("telescop", "'LX90'"))
        ' Text after the quoted value, slashes included, stays part of the value through a write
        ' and a read.
        Assert.True(fits.SetFitsHeaderRecord("DATE-OBS", "'2026/12/15' / local / UTC-5"))
        Dim file As String = TestEnv.File("header.fits")
        Assert.True(fits.WriteFits(file))
        Dim back As New classFitsIO()
        Assert.True(back.ReadFits(file))
        Assert.Equal("'LX90'", back.GetFitsHeaderRecord("TELESCOP"))
        Assert.Equal("'2026/12/15' / local / UTC-5", back.GetFitsHeaderRecord("DATE-OBS"))
        Assert.Equal(1, back.HistoryRecordCount)
        Assert.Equal(1, back.CommentRecordCount)
        Assert.True(back.WriteFitsHeader(file))
        ' Only 16-bit data is read: a file that says 8 bits a pixel is refused.
        Assert.True(back.SetFitsHeaderRecord("BITPIX", "8"))
        Assert.True(back.WriteFitsHeader(file))
        Assert.False(back.ReadFits(file))
    End Sub
End Class
