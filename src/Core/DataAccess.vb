Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' The PostgreSQL database the passport reads and writes, named by the connection string
    ''' "Passport" of web.config.
    ''' </summary>
    Friend Module DataAccess

        Function OpenConnection() As NpgsqlConnection
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Passport").ConnectionString)
            con.Open()
            Return con
        End Function

        Function GetDataTable(strSql As String, ParamArray arrParams() As NpgsqlParameter) As DataTable
            Dim dtResult As New DataTable
            Using con As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand(strSql, con)
                cmd.Parameters.AddRange(arrParams)
                Using adp As New NpgsqlDataAdapter(cmd)
                    adp.Fill(dtResult)
                End Using
            End Using
            Return dtResult
        End Function

        ''' <summary>
        ''' Runs each command of one save in a single transaction: True when all of them ran, else
        ''' the database's message.
        ''' </summary>
        Function ExecuteInTransaction(lstCommands As List(Of NpgsqlCommand)) As Object
            Try
                Using con As NpgsqlConnection = OpenConnection(), trn As NpgsqlTransaction = con.BeginTransaction()
                    For Each cmd As NpgsqlCommand In lstCommands
                        cmd.Connection = con
                        cmd.Transaction = trn
                        cmd.ExecuteNonQuery()
                    Next
                    trn.Commit()
                End Using
                Return True
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

    End Module

End Namespace
