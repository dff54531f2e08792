Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the SQL Server stand-in (stubs/sqlserver/start.sh: port 1433, instance SQLEXPRESS,
''' Kerberos for integrated security) once for the test run unless it is running already, and stops
''' the one it started when the run ends.
''' </summary>
Public Module SqlStandIn
    Private ReadOnly StartLock As New Object
    Private mStarted As Boolean

    Public Sub Start()
        SyncLock StartLock
            If mStarted Then Return
            mStarted = True
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            While Not File.Exists(Path.Combine(dir, "stubs", "sqlserver", "start.sh"))
                dir = Path.GetDirectoryName(dir)
            End While
            Dim info As New ProcessStartInfo("bash", """" & Path.Combine(dir, "stubs", "sqlserver", "start.sh") & """")
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            Using p As Process = Process.Start(info)
                Dim started As Match = Regex.Match(p.StandardOutput.ReadToEnd(), "pid (\d+)")
                p.WaitForExit()
                If started.Success Then
                    Dim pid As Integer = CInt(started.Groups(1).Value)
                    Dim stopIt As EventHandler = Sub(sender, e)
                                                     Try
                                                         Process.GetProcessById(pid).Kill()
                                                     Catch ex As Exception
                                                     End Try
                                                 End Sub
                    AddHandler AppDomain.CurrentDomain.DomainUnload, stopIt
                    AddHandler AppDomain.CurrentDomain.ProcessExit, stopIt
                End If
            End Using
        End SyncLock
    End Sub

    ''' <summary>Runs a batch on a database of the stand-in, as .\SQLEXPRESS with integrated security.</summary>
    Public Sub Execute(ByVal database As String, ByVal sql As String)
        Using connection As New SqlConnection("Data Source=.\SQLEXPRESS;Integrated Security=True;database=" & database)
            connection.Open()
            Call New SqlCommand(sql, connection).ExecuteNonQuery()
        End Using
    End Sub
End Module
