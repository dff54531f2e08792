Imports System.IO
Imports Xunit

Public Class INIReaderTests

    <Fact>
    Public Sub GetXMLSection_GivesItemValue_AndEmptyWhenAbsent()
        Dim path As String = IO.Path.GetTempFileName()
        ' An XML comment sits among the DEVICELIST items. Lookups go by each item's key attribute
        ' and return its value attribute.
        File.WriteAllText(path, "<DEVICE_TABLE><DEVICELIST><!-- devices --><item key=""1"" value=""Dev1"" />" & _
                                "<item key=""2"" value=""none"" /></DEVICELIST><Dev1><item key=""port"" value=""COM3"" /></Dev1></DEVICE_TABLE>")
        Dim reader As New INIXMLReader.INIReader(path)
        Assert.Equal("Dev1", reader.GetXMLSection("DEVICELIST", "1"))
        Assert.Equal("none", reader.GetXMLSection("DEVICELIST", "2"))
        ' The parameterless reader takes the file as a third argument instead of at construction.
        Assert.Equal("COM3", New INIXMLReader.INIReader().GetXMLSection("Dev1", "port", path))
        ' A missing key, or a whole missing section, gives an empty string rather than an error.
        Assert.Equal("", reader.GetXMLSection("DEVICELIST", "3"))
        Assert.Equal("", reader.GetXMLSection("Dev2", "port"))
    End Sub
End Class
