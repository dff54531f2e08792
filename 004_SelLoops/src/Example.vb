Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Example start, in place of the main program that these dialogs are made for:
''' "SelLoops.exe Recipe NAME" or "SelLoops.exe Batch NAME" opens frmSelLoops for that recipe or
''' run, "SelLoops.exe AsgnEq NAME" opens frmAsgnEq for that recipe. The data a dialog needs is made
''' first when missing: the RecipeDatabase and its recipe, or the run's database with its first EFT
''' row, from the schema that DbSetup ships, on the server that DbSetup's connection setting names.
''' </summary>
Public Module Example
    Sub Main(ByVal Args As String())
        If Args.Length < 2 Then
            Console.Error.WriteLine("usage: SelLoops.exe Recipe|Batch|AsgnEq NAME")
            Environment.Exit(2)
        End If
        Application.Run(OpenDialog(Args(0), Args(1)))
    End Sub

    Public Function OpenDialog(ByVal Kind As String, ByVal Name As String) As Form
        If CreateDatabase("RecipeDatabase") Then Execute("RecipeDatabase", Schema("RecipeDatabase"))
        If Kind = "Batch" Then
            If CreateDatabase(Name) Then
                Execute(Name, Schema("RunDatabase"))
                Execute(Name, "INSERT INTO EFT (StartTime) VALUES (@p)", Now)
            End If
            Return New frmSelLoops(Name, "Batch")
        End If
        Dim arlRecipes As New ArrayList
        Dim bFound As Boolean = False
        Dim oDB As New DbSetup.DatabaseSetup(Nothing)
        oDB.GetDb(arlRecipes, "RecipeDatabase", "Recipe")
        For Each oRecipe As DbSetup.Recipe In arlRecipes
            If oRecipe.RecipeName = Name Then bFound = True
        Next
        If Not bFound Then Execute("RecipeDatabase", "INSERT INTO Recipe (RecipeName) VALUES (@p)", Name)
        If Kind = "AsgnEq" Then Return New frmAsgnEq(Name, "Recipe", Nothing)
        Return New frmSelLoops(Name, "Recipe")
    End Function

    ''' <summary>
    ''' False when the database is there already.
    ''' </summary>
    Private Function CreateDatabase(ByVal Name As String) As Boolean
        Try
            Execute("master", "CREATE DATABASE [" & Replace(Name, "]", "]]") & "]")
            Return True
        Catch ex As SqlException When ex.Number = 1801
            Return False
        End Try
    End Function

    Private Function Schema(ByVal Name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", Name & ".sql"))
    End Function

    Private Sub Execute(ByVal Database As String, ByVal Sql As String, Optional ByVal Value As Object = Nothing)
        Dim oBuilder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("DbSetup.Properties.Settings.RecipeDatabaseConnectionString").ConnectionString)
        oBuilder.InitialCatalog = Database
        Using oConn As New SqlConnection(oBuilder.ConnectionString)
            oConn.Open()
            Dim oCmd As New SqlCommand(Sql, oConn)
            If Value IsNot Nothing Then oCmd.Parameters.AddWithValue("@p", Value)
            oCmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
