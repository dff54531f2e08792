Imports System.IO
Imports Xunit

Public Class ActivatorTests

    ''' <summary>
    ''' Each call writes a CSV with a GUID name, so tests never share one. The CSV has a header and
    ''' two rows: SN1001 under product M1326-0010 and SN2002 under X9999-0000.
    ''' </summary>
    Private Shared Function NewActivator(ByVal serial As String) As BCActivator.clsActivator
        Dim csv As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        File.WriteAllLines(csv, New String() { _
            """Serial_Number"",""Product_Name""", _
            """SN1001"",""M1326-0010""", _
            """SN2002"",""X9999-0000"""})
        Dim act As New BCActivator.clsActivator()
        act.TestMode = True
        act.SpreadsheetFilePath = csv
        act.SerialNumber = serial
        Return act
    End Function

    <Fact>
    Public Sub CalculateActivationKey_ListedSerialGivesKeyAndTier()
        Dim act = NewActivator("SN1001")
        Dim key As String = act.CalculateActivationKey("REG-ABC")
        ' The key is 20 upper-case letters or digits.
        Assert.Equal(20, key.Length)
        Assert.Matches("^[0-9A-Z]{20}$", key)
        Assert.Equal("Gold", act.LicenseVersion)
        ' A second activator over a different CSV file, given the same serial and registration
        ' code, must give the same key. So the key does not depend on the file's path or on
        ' earlier calls.
        Assert.Equal(key, NewActivator("SN1001").CalculateActivationKey("REG-ABC"))
    End Sub

    <Fact>
    Public Sub CalculateActivationKey_UnlistedOrForeignSerialGivesDemo()
        ' SN7777 is absent from the CSV, and SN2002 is listed under a product other than the
        ' M1326-0020 set below. Both must give an empty key, a non-empty error text and the Demo
        ' tier.
        For Each serial As String In New String() {"SN7777", "SN2002"}
            Dim act = NewActivator(serial)
            act.ProductNumber = "M1326-0020"
            Assert.Equal("", act.CalculateActivationKey("REG-ABC"))
            Assert.NotEqual("", act.ErrorDescription)
            Assert.Equal("Demo", act.LicenseVersion)
        Next
    End Sub

    <Fact>
    Public Sub CalculateActivationKey_RecordsTheRegistrationAndRefusesTheFourth()
        ' Each run creates a database with a random eight-character suffix and builds it from the
        ' Registrations.sql script beside the test binary. The registration count therefore starts
        ' from an empty table.
        SqlStandIn.Start()
        Dim database As String = "Activations" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SqlStandIn.Execute("master", "CREATE DATABASE [" & database & "]")
        SqlStandIn.Execute(database, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Registrations.sql")))
        ' The same serial is activated four times against one database. The first three must
        ' succeed and the fourth must be refused with the three-times message, falling back to
        ' Demo.
        For i As Integer = 1 To 4
            Dim act = NewActivator("SN1001")
            act.TestMode = False
            act.ServerName = "SQLEXPRESS"
            act.DatabaseName = database
            act.DataTableName = "Registrations"
            act.FirstName = "Ada"
            act.LastName = "Lovelace"
            act.Organization = "Lab"
            Dim key As String = act.CalculateActivationKey("REG-ABC")
            If i < 4 Then
                ' ErrorDescription is passed as the assertion message, so a failed activation
                ' shows its reason.
                Assert.True(key.Length = 20, act.ErrorDescription)
                Assert.Equal("Registration and Activation completed successfully.", act.ErrorDescription)
            Else
                Assert.Equal("", key)
                Assert.Equal("This serial number has already been registered three times.", act.ErrorDescription)
                Assert.Equal("Demo", act.LicenseVersion)
            End If
        Next
    End Sub
End Class
