Imports System.IO
Imports siDsi3Cam

' Takes an image with the first camera (the DSI stand-in here) and saves it as a FITS file in the
' folder given (default: the temporary folder).
Module Program
    Sub Main(ByVal args As String())
        Dim settings As New Valvinex.UserSettings()
        settings.RemoteOn = True
        Dim file As String = Path.Combine(If(args.Length > 0, args(0), Path.GetTempPath()), "camera.fits")
        Dim cam As New Camera()
        Dim width, height As Integer
        Dim ccd As String = "", model As String = "", name As String = ""
        If cam.NumCameras = 0 OrElse Not cam.GetCCDInfo(0, width, height, ccd, model, name) Then
            Console.WriteLine("no camera")
            Return
        End If
        Console.WriteLine("{0}: {1}, CCD {2}, {3} x {4}", name, model, ccd, width, height)
        cam.Connect(0)
        cam.TakeRawImage(0.5)
        Do While Not cam.ImageReady()
            Threading.Thread.Sleep(50)
        Loop
        Console.WriteLine("pixel at the centre: {0}", cam.Pixel(width \ 2, height \ 2))
        cam.StartX = 0
        cam.StartY = 0
        cam.NumX = width
        cam.NumY = height
        cam.SaveImage(file, 0.5)
        Console.WriteLine("saved " & file)
        cam.Disconnect()
    End Sub
End Module
