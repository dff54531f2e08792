Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Registers a serial of a CSV serial list through the SQL stand-in (.\SQLEXPRESS) with TestMode
''' off, and prints the activation key, the tier and the message. The fourth run for one serial is
''' refused.
''' </summary>
Module Program
    Sub Main()
        Using connection As New SqlConnection("Data Source=.\SQLEXPRESS;Integrated Security=True")
            connection.Open()
            Try
                Call New SqlCommand("CREATE DATABASE Activations", connection).ExecuteNonQuery()
                connection.ChangeDatabase("Activations")
                Call New SqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Registrations.sql")), connection).ExecuteNonQuery()
            Catch ex As SqlException When ex.Number = 1801
            End Try
        End Using
        File.WriteAllLines("serials.csv", New String() {"""Serial_Number"",""Product_Name""", """SN1001"",""M1326-0010"""})

        Dim act As New BCActivator.clsActivator()
        act.TestMode = False
        act.SpreadsheetFilePath = "serials.csv"
        act.SerialNumber = "SN1001"
        act.ServerName = "SQLEXPRESS"
        act.DatabaseName = "Activations"
        act.DataTableName = "Registrations"
        act.FirstName = "Ada"
        act.LastName = "Lovelace"
        act.Organization = "Lab"
        Console.WriteLine("key:     " & act.CalculateActivationKey("REG-ABC"))
        Console.WriteLine("tier:    " & act.LicenseVersion)
        Console.WriteLine("message: " & act.ErrorDescription)
    End Sub
End Module
