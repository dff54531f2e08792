' Reads a whole SQL Server table into a DataTable and writes a DataTable's changes back, using
' Windows authentication against an instance on the local machine. Both methods build the
' connection string from the instance chosen in the constructor and the given database, and select
' every column of the quoted table. They return "Success" or the exception text rather than
' throwing.
Imports System.Data.SqlClient

Public Class clsDataConnection
    Private dataSource As String = "Data Source=.\SQLExpress"

    Public Sub New(ByVal Servername As String)
        ' An empty name keeps the SQLExpress default, e.g. "SQL2" gives "Data Source=.\SQL2".
        If Servername <> "" Then
            dataSource = "Data Source=.\" & Servername
        End If
    End Sub

    Private Shared Function QuoteTableName(ByVal TableName As String) As String
        Dim parts() As String = TableName.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            ' Brackets each dotted part and doubles inner closing brackets, so "dbo.Orders"
            ' becomes "[dbo].[Orders]" and "a]b" becomes "[a]]b]".
            parts(i) = "[" & parts(i).Trim().TrimStart("["c).TrimEnd("]"c).Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' dt is filled in place; rows already in it are kept or merged by key.
    ''' </summary>
    Public Function GetDb(ByRef dt As DataTable, ByVal DBName As String, ByVal TableName As String) As String
        Dim mySqlDA As SqlDataAdapter
        Dim myConnection As SqlConnection = Nothing
        Try
            myConnection = New SqlConnection(dataSource & ";Integrated security=True;database=" & DBName)
            myConnection.Open()
            mySqlDA = New SqlDataAdapter("SELECT * FROM " & QuoteTableName(TableName), myConnection)
            mySqlDA.SelectCommand.CommandTimeout = 1000
            mySqlDA.Fill(dt)
            myConnection.Close()
            GetDb = "Success"
        Catch ex As Exception
            If (Not myConnection Is Nothing) Then
                If (myConnection.State = ConnectionState.Open) Then
                    myConnection.Close()
                End If
            End If
            GetDb = ex.ToString
        End Try
    End Function


    Public Function UpdateDb(ByVal dt As DataTable, ByVal DBName As String, ByVal TableName As String) As String
        Dim myConnection As SqlConnection = Nothing
        Dim mySqlDA As SqlDataAdapter
        Dim mySqlCB As SqlCommandBuilder
        Dim dtTemp As DataTable
        Try
            myConnection = New SqlConnection(dataSource & ";Integrated security=True;database=" & DBName)
            myConnection.Open()
            mySqlDA = New SqlDataAdapter("SELECT * FROM " & QuoteTableName(TableName), myConnection)
            ' Update and delete commands are derived from the select, so the table needs a primary
            ' key or unique column.
            mySqlCB = New SqlCommandBuilder(mySqlDA)
            mySqlDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            mySqlDA.SelectCommand.CommandTimeout = 1000
            dtTemp = New DataTable(TableName)
            mySqlDA.Fill(dtTemp)
            ' Only rows of dt marked added, modified or deleted are sent.
            mySqlDA.Update(dt)
            myConnection.Close()
            UpdateDb = "Success"
        Catch ex As Exception
            ' Closes the connection only if it was opened before the failure.
            If (Not myConnection Is Nothing) Then
                If (myConnection.State = ConnectionState.Open) Then
                    myConnection.Close()
                End If
            End If
            UpdateDb = ex.ToString
        End Try
    End Function
End Class
