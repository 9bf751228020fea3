Imports System.Configuration
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ''' <summary>
        ''' Opens a new connection from the POS connection string on every call; the caller owns it
        ''' and must close it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' Fill opens a closed connection itself and closes it again afterwards, so an already open
        ''' connection is left open.
        ''' </summary>
        Public Function List(strSQL As String, objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Dim objAdapter As New MySqlDataAdapter(strSQL, objCnn)
            objAdapter.Fill(dt)
            Return dt
        End Function

        Public Sub sqlExecute(strSQL As String, objCnn As MySqlConnection, objTrans As MySqlTransaction)
            Dim objCmd As New MySqlCommand(strSQL, objCnn, objTrans)
            objCmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
