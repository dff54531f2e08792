Imports System.IO
Imports Xunit

Public Class ConfigReaderTests

    ''' <summary>
    ''' ipAttr names the address attribute, so one XML body serves UCConfigRdr (IPADDRESS) and
    ''' UCTCPConfigRdr (IPADDR). PV carries WRITEABLE "false" and SP carries "TRUE", so both
    ''' spellings of the flag are read. SP also has no UPDATERATE.
    ''' </summary>
    Private Shared Function WriteConfig(ByVal ipAttr As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, _
            "<DEVICE_CONFIG><DEVITEM DEVICENAME=""Bio1"" DEVICEID=""3"" MODBUSID=""7"" TCPPORT=""1001"" " & ipAttr & "=""127.0.0.1"" COMMPORT=""COM4""/>" & _
            "<OPCLoop LOOPNAME=""Temp""><OPCItem NAME=""PV"" BASEREG=""100"" NUMREGS=""2"" DATATYPE=""FLOAT"" UPDATERATE=""500"" WRITEABLE=""false""/>" & _
            "<OPCItem NAME=""SP"" BASEREG=""102"" NUMREGS=""2"" DATATYPE=""FLOAT"" WRITEABLE=""TRUE""/></OPCLoop></DEVICE_CONFIG>")
        Return path
    End Function

    <Fact>
    Public Sub UCConfigRdr_ReadsControllersLoopsAndItems()
        Dim rdr As New UCConfigRdr.clsCfgRdr(WriteConfig("IPADDRESS"))
        Assert.True(rdr.ReadCfgFile())
        ' The lookup key is DEVICEID 3; MODBUSID 7 is a separate value checked below.
        Dim uc As UCConfigRdr.clsUnivController = rdr.GetUController(3)
        Assert.Equal("Bio1", uc.ControllerName)
        Assert.Equal(7, uc.ModbusID)
        Assert.Equal(1001, uc.TCPPort)
        Assert.Equal("127.0.0.1", uc.IPAddress)
        Assert.Equal("COM4", uc.CommPort)
        Dim pv = uc.GetLoopByName("Temp").GetUCItem("PV")
        Assert.Equal(100, pv.BaseRegister)
        Assert.Equal("FLOAT", pv.DataType)
        ' Lower-case "false" must read as not writeable, while the upper-case "TRUE" on SP below
        ' reads as writeable.
        Assert.False(pv.Writeable)
        Assert.True(uc.GetLoopByName("Temp").GetUCItem("SP").Writeable)
    End Sub

    <Fact>
    Public Sub UCTCPConfigRdr_ReadsItsOwnFormAndReturnsTrue()
        Dim rdr As New UCTCPConfigRdr.clsCfgRdr(WriteConfig("IPADDR"))
        Assert.True(rdr.ReadCfgFile())
        Dim uc As UCTCPConfigRdr.clsUnivController = rdr.GetUController(3)
        Assert.Equal("127.0.0.1", uc.IPAddress)
        ' SP's BASEREG of 102 shows the TCP reader maps items the same way.
        Assert.Equal(102, uc.GetLoopByName("Temp").GetUCItem("SP").BaseRegister)
    End Sub

    <Fact>
    Public Sub ReadCfgFile_NonNumericPortOrMalformedXmlReturnsFalse()
        Dim sPath As String = WriteConfig("IPADDRESS")
        Dim sText As String = File.ReadAllText(sPath)
        ' A non-numeric TCPPORT must make ReadCfgFile return False rather than throw.
        File.WriteAllText(sPath, sText.Replace("TCPPORT=""1001""", "TCPPORT=""tcp"""))
        Assert.False(New UCConfigRdr.clsCfgRdr(sPath).ReadCfgFile())
        ' sText still holds the valid text, so each broken file differs from it by one change.
        ' Here that change is dropping </OPCLoop>, which leaves the XML unbalanced.
        File.WriteAllText(sPath, sText.Replace("</OPCLoop>", ""))
        Assert.False(New UCConfigRdr.clsCfgRdr(sPath).ReadCfgFile())
        ' The same two breakages are repeated for UCTCPConfigRdr on a fresh IPADDR file.
        sPath = WriteConfig("IPADDR")
        sText = File.ReadAllText(sPath)
        File.WriteAllText(sPath, sText.Replace("TCPPORT=""1001""", "TCPPORT=""tcp"""))
        Assert.False(New UCTCPConfigRdr.clsCfgRdr(sPath).ReadCfgFile())
        File.WriteAllText(sPath, sText.Replace("</OPCLoop>", ""))
        Assert.False(New UCTCPConfigRdr.clsCfgRdr(sPath).ReadCfgFile())
    End Sub

    <Fact>
    Public Sub UCTCPConfigRdr_MissingFileReturnsFalse()
        ' A missing file gives False, not an exception.
        Assert.False(New UCTCPConfigRdr.clsCfgRdr(Path.Combine(Path.GetTempPath(), "no-such-uc.xml")).ReadCfgFile())
    End Sub
End Class
