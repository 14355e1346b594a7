Imports System.Configuration
Imports System.Web
Imports MySqlConnector

Namespace Cylaza.Sysatro.CAS.Core

    ' Runs the BLL classes' SQL against the database that Web.config names EMR.
    Friend Class DataAccess

        ''' <summary>
        ''' Each call gives a new, unopened connection built from the EMR connection string; the
        ''' caller opens and disposes it, as GetDataTable and SavePatientImages do.
        ''' </summary>
        Public Shared Function Connection() As MySqlConnection
            Return New MySqlConnection(ConfigurationManager.ConnectionStrings("EMR").ConnectionString)
        End Function

        ''' <summary>
        ''' Fill opens and closes the connection itself. On any failure the error is logged with the
        ''' request's URL and the table is returned as far as it was filled, often empty, so callers
        ''' never see the exception.
        ''' </summary>
        Public Shared Function GetDataTable(ByVal Sql As String, ByVal ParamArray Params As MySqlParameter()) As DataTable
            Dim dt As New DataTable
            Try
                Using con As MySqlConnection = Connection()
                    Using cmd As New MySqlCommand(Sql, con)
                        cmd.Parameters.AddRange(Params)
                        Using da As New MySqlDataAdapter(cmd)
                            da.Fill(dt)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Dim _GenFn As New GenFunction
                _GenFn.AddToLogFile("Method : GetDataTable , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End Try
            Return dt
        End Function

    End Class

End Namespace
