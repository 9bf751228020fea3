Imports MySql.Data.MySqlClient

Public Class MediaPlayer_Media_Setup
    Inherits System.Web.UI.Page

    Protected WithEvents gvMedia As Global.System.Web.UI.WebControls.GridView

    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Starts as an unopened connection so Page_Unload has an object to close even if Page_Load
    ''' never replaced it.
    ''' </summary>
    Dim objCnn As New MySqlConnection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A connection is opened on every request, postbacks included, and closed again in
        ' Page_Unload.
        objCnn = objDB.EstablishConnection
        gvMedia.DataSource = objDB.List("SELECT * FROM mediaplayer ORDER BY mediaid", objCnn)
        gvMedia.DataBind()
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
End Class
