Imports System.IO
Imports siDsi3Cam
Imports Xunit

Public Class XmlProxyTests
    <Fact>
    Public Sub ReadsChangesAndWritesSettings()
        Dim file As String = TestEnv.File("settings.xml")
        ' The file mixes a declaration, a comment, an empty element and two categories; Comment
        ' returns that comment's text, trimmed here of its spaces.
        IO.File.WriteAllText(file, "<?xml version=""1.0""?>" & vbLf & "<!-- camera settings -->" & vbLf &
            "<Settings><Empty/><Camera><Gain>0.5</Gain><Offset>0.25</Offset></Camera><Site><Name>Home</Name></Site></Settings>")
        Dim xml As New classXmlProxy(file)
        Assert.True(xml.Read())
        Assert.Equal("camera settings", xml.Comment.Trim())
        ' Category and key match regardless of case.
        Assert.Equal("0.5", xml.ReadSetting("camera", "GAIN"))
        Assert.Equal("Home", xml.ReadSetting("Site", "Name"))
        Assert.True(xml.SetSetting("Camera", "Gain", "0.75"))
        ' Setting a category that is not in the file adds it.
        Assert.True(xml.SetSetting("Scope", "Port", "COM3"))
        ' A default given for a missing key is returned and also stored, which is why copy.xml
        ' later holds Baud 9600.
        Assert.Equal("9600", xml.ReadSetting("Scope", "Baud", "9600"))
        Dim copy As String = TestEnv.File("copy.xml")
        Assert.True(xml.Write(copy))

        Dim back As New classXmlProxy(copy)
        ' Root gives the root element's name in lower case.
        Assert.Equal("settings", back.Root)
        Assert.Equal("0.75", back.ReadSetting("Camera", "Gain"))
        Assert.Equal("0.25", back.ReadSetting("Camera", "Offset"))
        Assert.Equal("COM3", back.ReadSetting("Scope", "Port"))
        Assert.Equal("9600", back.ReadSetting("Scope", "Baud"))
    End Sub

    <Fact>
    Public Sub AMissingFileGivesTheDefaultsThatAWriteKeeps()
        ' With no file, Read fails, yet ReadSetting still records each default; nothing reaches
        ' disk until Write, which with no argument uses the path given to the constructor.
        Dim xml As New classXmlProxy(TestEnv.File("none.xml"))
        Assert.False(xml.Read())
        Assert.Equal("1.0", xml.ReadSetting("Camera", "Gain", "1.0"))
        Assert.False(File.Exists(TestEnv.File("none.xml")))
        ' The defaults written out read back, a category left with no value among them.
        Assert.Equal("", xml.ReadSetting("Site", "Name"))
        Assert.Equal("COM1", xml.ReadSetting("Mount", "Port", "COM1"))
        Assert.True(xml.Write())
        Dim back As New classXmlProxy(TestEnv.File("none.xml"))
        Assert.True(back.Read())
        Assert.Equal("1.0", back.ReadSetting("Camera", "Gain"))
        Assert.Equal("COM1", back.ReadSetting("Mount", "Port"))
    End Sub
End Class
