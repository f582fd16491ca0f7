Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Opens the connection to the database named by the calling program's "LordeNix" connection
''' string (the connectionStrings entry of its .config).
''' </summary>
Public Class clsSQLConnection
    ''' <summary>
    ''' Returns cn opened, a new open connection when cn is Nothing, or Nothing when none can be
    ''' opened.
    ''' </summary>
    Public Function SimpleConnectToDB(ByVal cn As SqlConnection) As SqlConnection
        Try
            If cn Is Nothing Then
                cn = New SqlConnection(ConfigurationManager.ConnectionStrings("LordeNix").ConnectionString)
            End If
            If cn.State <> ConnectionState.Open Then
                cn.Close()
                cn.Open()
            End If
            Return cn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
