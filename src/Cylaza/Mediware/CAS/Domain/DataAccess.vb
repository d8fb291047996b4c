Imports System.Configuration
Imports MySqlConnector

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Runs the business classes' SQL on the database named by the "CAS" connection string in
    ''' web.config. Values go in as parameters @p0, @p1, ... in the order given.
    ''' </summary>
    Friend Module DataAccess

        Private Function NewCommand(ByVal Sql As String, ByVal Values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(Sql, New MySqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString))
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Return cmd
        End Function

        Friend Function GetTable(ByVal Sql As String, ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using cmd As MySqlCommand = NewCommand(Sql, Values), con As MySqlConnection = cmd.Connection
                Call New MySqlDataAdapter(cmd).Fill(dt)
            End Using
            Return dt
        End Function

        Friend Function Execute(ByVal Sql As String, ParamArray Values() As Object) As Integer
            Using cmd As MySqlCommand = NewCommand(Sql, Values), con As MySqlConnection = cmd.Connection
                con.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Module

End Namespace
