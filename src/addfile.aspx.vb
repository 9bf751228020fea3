Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports DbUtilsModule

''' <summary>
''' Page that adds a new media record or, when the query string has Action=1, edits an existing one.
''' It saves an uploaded video into the application's mediafiles folder and writes rows to the
''' mediaplayer and mediashoplink tables inside one transaction per button click.
''' </summary>
Public Class MediaPlayer_Media_AddFile
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents txtMediaName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator6 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtStartDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ImStartDate As Global.System.Web.UI.WebControls.Image
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtEndDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ImEndDate As Global.System.Web.UI.WebControls.Image
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents myFile1 As Global.System.Web.UI.WebControls.FileUpload
    Protected WithEvents StrErrFileUpload As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents msgResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btSaveNews As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnUpdate As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hdmediafile As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents mediaplayer As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents MediaFileName As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' One connection per request: Page_Load opens it, the click handlers run their transactions on
    ''' it, and Page_Unload closes it. ASP.NET raises Load before postback events, so the connection
    ''' is ready before any handler runs.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySqlConnection

    ''' <summary>
    ''' Dates are written as dd/MM/yyyy with the invariant culture so the separator is always '/',
    ''' which is the character the click handlers split on when they read the text boxes back.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture

#Region "Default Web Form"
    Protected Shadows ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected Shadows ReadOnly Property ApplicationInstance() As ASP.GlobalParam
        Get
            Return CType(Context.ApplicationInstance, ASP.GlobalParam)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs on every request. In edit mode the record is read on each request, but the controls are
    ''' filled only on the first load, so the user's edits survive postbacks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        objCnn = objDB.EstablishConnection


        ' Any value that does not compare equal to 1 takes the add-mode branch below.
        If Request.QueryString("Action") = 1 Then
            Dim dt As DataTable
            Dim mediaID As Integer = 0
            btnUpdate.Visible = True
            btSaveNews.Visible = False
            mediaID = CInt(Request.QueryString("mediaID"))
            dt = ListMediaFile(objCnn, objDB, mediaID)

            If Not Page.IsPostBack Then
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0).Item("filename")) Then
                        txtMediaName.Text = CStr(dt.Rows(0).Item("filename"))
                    End If
                    ' IsDate is false for DBNull, so a NULL date leaves its text box empty. For
                    ' example, a StartDate of 5 March 2024 is shown as "05/03/2024".
                    If IsDate(dt.Rows(0).Item("StartDate")) Then
                        Dim sDate As Date = CDate(dt.Rows(0).Item("StartDate"))
                        txtStartDate.Text = sDate.ToString("dd/MM/yyyy", InvC)
                    End If
                    If IsDate(dt.Rows(0).Item("EndDate")) Then
                        Dim eDate As Date = CDate(dt.Rows(0).Item("EndDate"))
                        txtEndDate.Text = eDate.ToString("dd/MM/yyyy", InvC)
                    End If
                    ' The hidden field carries the stored file name across postbacks, so
                    ' btnUpdate_Click can keep it when no new file is uploaded.
                    If Not IsDBNull(dt.Rows(0).Item("mediafilename")) Then
                        hdmediafile.Value = CStr(dt.Rows(0).Item("mediafilename"))
                    End If
                End If
            End If

        Else
            btnUpdate.Visible = False
            btSaveNews.Visible = True
            If Not Page.IsPostBack Then
                ' A new entry starts with no stored file and today's date as the start date.
                hdmediafile.Value = ""
                txtStartDate.Text = Date.Now.ToString("dd/MM/yyyy", InvC)
            End If
        End If



    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Order of steps: read the shop list, begin a serializable transaction, take the next media
    ''' id, parse the dates, validate and save the file, insert the media row plus one link per
    ''' shop, then commit.
    ''' </summary>
    Protected Sub btSaveNews_Click(sender As Object, e As EventArgs) Handles btSaveNews.Click
        Dim objTrans As MySqlTransaction
        Dim dt As DataTable
        Dim maxID As Integer = 0

        ' The shop list is read before the transaction begins.
        dt = ListShop()

        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        ' The next id is the largest mediaid plus one. It serves both as the new key and as the
        ' prefix for a colliding file name.
        maxID = ListMaxID()
        Try

            Dim dateStr() As String
            Dim strSDate As String
            Dim sDate As Date
            Dim FileName As String
            Dim strPhy As String
            Dim Extfile As String
            Dim eDate As Date
            Dim strEDate As String

            ' The text must be dd/MM/yyyy. For example, "05/03/2024" splits into
            ' {"05","03","2024"} and becomes Date(2024, 3, 5). Text in any other shape throws
            ' here, and the Catch rolls back.
            dateStr = txtStartDate.Text.Split("/"c)
            sDate = New Date(CInt(dateStr(2)), CInt(dateStr(1)), CInt(dateStr(0)))
            strSDate = DbUtils.FormatDate(sDate)

            If txtEndDate.Text <> "" Then
                dateStr = txtEndDate.Text.Split("/"c)
                ' The end time 23:59 keeps the media active through the whole last day. An empty
                ' end date becomes the bare SQL word NULL, which InsertMedia places unquoted in
                ' the statement.
                eDate = New Date(CInt(dateStr(2)), CInt(dateStr(1)), CInt(dateStr(0)), 23, 59, 0)
                strEDate = DbUtils.FormatDateTime(eDate)
            Else
                strEDate = "NULL"
            End If


            StrErrFileUpload.InnerHtml = ""
            FileName = System.IO.Path.GetFileName(myFile1.FileName)
            Extfile = System.IO.Path.GetExtension(FileName).ToLower()
            ' The extension check applies only when a file was posted. An empty upload is caught
            ' at the HasFile test further down, and both paths return before any database write.
            If myFile1.HasFile AndAlso CheckFile(Extfile) = False Then
                StrErrFileUpload.InnerHtml = "คุณเลือกไฟล์ไม่ถูกต้อง "
                Exit Sub
            End If

            strPhy = Request.PhysicalApplicationPath
            strPhy = strPhy & "\mediafiles\"
            If myFile1.HasFile = True Then
                ' A name clash gets the new id as a prefix, so "clip.avi" becomes "12_clip.avi"
                ' when the id is 12. The file is written before the insert, and the rollback in
                ' the Catch undoes only database work.
                If System.IO.File.Exists(strPhy & FileName) Then FileName = maxID & "_" & FileName
                strPhy = strPhy & FileName
                myFile1.SaveAs(strPhy)
            Else
                StrErrFileUpload.InnerHtml = "คุณยังไม่ได้เลือกไฟล์รูปภาพ "
                Exit Sub
            End If

            ' The saved disk name goes to the mediafilename column and the text-box name to the
            ' filename column. The session StaffID fills both inputby and updateby.
            InsertMedia(objCnn, objDB, objTrans, maxID, FileName, txtMediaName.Text, strSDate, strEDate, CInt(Session("StaffID")), CInt(Session("StaffID")))

            ' One link row per active shop ties the new media to every shop that ListShop
            ' returned.
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    InsertMediaShopLink(objCnn, objDB, objTrans, maxID, CInt(dt.Rows(i).Item("ProductLevelID")))
                Next
            End If
            objTrans.Commit()
            msgResult.InnerHtml = "บันทึกข้อมูลเรียบร้อยแล้ว"
            txtMediaName.Text = ""

        Catch ex As Exception
            objTrans.Rollback()
            msgResult.InnerHtml = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Allow-list of four video extensions. The argument must be lower case and include the dot,
    ''' the form GetExtension(...).ToLower() gives.
    ''' </summary>
    Function CheckFile(ExtFile As String) As Boolean
        Dim Result As Boolean
        Select Case ExtFile
            Case ".avi"
                Result = True
            Case ".mpeg"
                Result = True
            Case ".wmv"
                Result = True
            Case ".mpg"
                Result = True
            Case Else
                Result = False
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Maps an extension to a MIME type. It returns an empty string for ".mpg" and for any
    ''' extension not listed.
    ''' </summary>
    Function CheckFileVideo(ExtFile As String) As String
        Dim Result As String = ""
        Select Case ExtFile
            Case ".avi"
                Result = "video/x-msvideo"
            Case ".mpeg"
                Result = "video/mpeg"
            Case ".wmv"
                Result = "video/x-ms-wmv"
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Only the two file names are sent as parameters. The dates are concatenated as-is, so they
    ''' must already be SQL literals from DbUtils.FormatDate/FormatDateTime or the word NULL.
    ''' insertdate and updatedate both get the current time.
    ''' </summary>
    Private Sub InsertMedia(objCnn As MySqlConnection, objDB As POSMySQL.POSControl.CDBUtil, objTrans As MySqlTransaction, mediaid As Integer, mediafilename As String,
                            filename As String, startdate As String, enddate As String, Inputby As Integer, updateby As Integer)
        Dim strSQL As String = ""

        strSQL = "INSERT INTO mediaplayer(mediaid,mediafilename,filename,startdate,enddate,inputby,updateby,insertdate,updatedate)VALUES(" _
                & mediaid & "," _
                & "@mediafilename," _
                & "@filename," _
                & startdate & "," _
                & enddate & "," _
                & Inputby & "," _
                & updateby & "," _
                & DbUtils.FormatDateTime(Date.Now) & "," _
                & DbUtils.FormatDateTime(Date.Now) & ")"

        Dim objCmd As New MySqlCommand(strSQL, objCnn, objTrans)
        objCmd.Parameters.AddWithValue("@mediafilename", mediafilename)
        objCmd.Parameters.AddWithValue("@filename", filename)
        objCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Leaves inputby and insertdate untouched. If no row has this mediaid, the statement changes
    ''' nothing and raises no error.
    ''' </summary>
    Private Sub Updatemedia(objCnn As MySqlConnection, objDB As POSMySQL.POSControl.CDBUtil, objTrans As MySqlTransaction, mediaid As Integer, mediafilename As String,
                            filename As String, startdate As String, enddate As String, updateby As Integer)
        Dim strSQL As String = ""

        strSQL = "UPDATE mediaplayer SET mediafilename=@mediafilename," _
            & "filename=@filename," _
            & "startdate=" & startdate & "," _
            & "enddate=" & enddate & "," _
            & "updateby=" & updateby & "," _
            & "updatedate=" & DbUtils.FormatDateTime(Date.Now) & " " _
            & "WHERE mediaid=" & mediaid

        Dim objCmd As New MySqlCommand(strSQL, objCnn, objTrans)
        objCmd.Parameters.AddWithValue("@mediafilename", mediafilename)
        objCmd.Parameters.AddWithValue("@filename", filename)
        objCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Writes through objDB.sqlExecute with the same transaction, so the links commit or roll back
    ''' together with the media row.
    ''' </summary>
    Private Sub InsertMediaShopLink(objCnn As MySqlConnection, objDB As POSMySQL.POSControl.CDBUtil, objTrans As MySqlTransaction, mediaid As Integer, ShopID As Integer)
        Dim strSQL As String = ""

        strSQL = "INSERT INTO mediashoplink(mediaid,shopid)VALUES(" _
                & mediaid & "," _
                & ShopID & ")"

        objDB.sqlExecute(strSQL, objCnn, objTrans)
    End Sub

    Private Function ListShop() As DataTable
        ' Shops are productlevel rows flagged IsShop=1 and not marked deleted.
        Return objDB.List("SELECT ProductLevelID,ProductLevelCode,ProductLevelName FROM productlevel WHERE IsShop=1 AND Deleted=0", objCnn)
    End Function

    ''' <summary>
    ''' With MAX(mediaid) = 7 this returns 8. On an empty table MAX yields NULL, and the result is
    ''' 1.
    ''' </summary>
    Private Function ListMaxID() As Integer
        Dim dt As DataTable
        Dim maxID As Integer = 0
        dt = objDB.List("SELECT MAX(mediaid)as ID FROM mediaplayer", objCnn)
        If IsDBNull(dt.Rows(0).Item("id")) Then
            maxID = 1
        Else
            ' The alias is "ID" but the lookup uses "id". DataRow column lookup by name falls back
            ' to a case-insensitive match, so this still finds the column.
            maxID = CInt(dt.Rows(0).Item("id") + 1)
        End If
        Return maxID
    End Function

    ''' <summary>
    ''' Returns every column of the matching row, or an empty table when no row has that id.
    ''' </summary>
    Private Function ListMediaFile(objCnn As MySqlConnection, objDB As POSMySQL.POSControl.CDBUtil, mediaID As Integer) As DataTable
        Dim strSQL As String
        strSQL = "SELECT * FROM mediaplayer WHERE mediaid=" & mediaID
        Return objDB.List(strSQL, objCnn)
    End Function


    ''' <summary>
    ''' Updates only the media row; shop links are left as they are. The query-string key lookup
    ''' ignores case, so "mediaid" here reads the same value as "mediaID" in Page_Load.
    ''' </summary>
    Protected Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim objTrans As MySqlTransaction
        Dim dt As DataTable
        Dim mediaID As Integer = 0

        dt = ListShop()
        mediaID = CInt(Request.QueryString("mediaid"))

        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Try

            Dim dateStr() As String
            Dim strSDate As String
            Dim sDate As Date
            Dim FileName As String
            Dim strPhy As String
            Dim Extfile As String
            Dim eDate As Date
            Dim strEDate As String

            dateStr = txtStartDate.Text.Split("/"c)
            sDate = New Date(CInt(dateStr(2)), CInt(dateStr(1)), CInt(dateStr(0)))
            strSDate = DbUtils.FormatDate(sDate)

            If txtEndDate.Text <> "" Then
                dateStr = txtEndDate.Text.Split("/"c)
                eDate = New Date(CInt(dateStr(2)), CInt(dateStr(1)), CInt(dateStr(0)), 23, 59, 0)
                strEDate = DbUtils.FormatDateTime(eDate)
            Else
                strEDate = "NULL"
            End If

            Extfile = ""
            StrErrFileUpload.InnerHtml = ""


            strPhy = Request.PhysicalApplicationPath
            strPhy = strPhy & "\mediafiles\"
            If myFile1.HasFile = True Then
                FileName = System.IO.Path.GetFileName(myFile1.FileName)
                Extfile = System.IO.Path.GetExtension(FileName).ToLower()
                If CheckFile(Extfile) = False Then
                    StrErrFileUpload.InnerHtml = "คุณเลือกไฟล์ไม่ถูกต้อง "
                    Exit Sub
                End If
                ' On a clash the existing id is the prefix, so "clip.wmv" for media 5 is saved as
                ' "5_clip.wmv".
                If System.IO.File.Exists(strPhy & FileName) Then FileName = mediaID & "_" & FileName
                strPhy = strPhy & FileName
                myFile1.SaveAs(strPhy)
            Else
                ' With no upload, the stored name carried in the hidden field is written back
                ' unchanged.
                Extfile = System.IO.Path.GetExtension(hdmediafile.Value).ToLower()
                FileName = hdmediafile.Value
            End If

            ' As in the insert, the disk name goes to mediafilename and the text-box name to
            ' filename.
            Updatemedia(objCnn, objDB, objTrans, mediaID, FileName, txtMediaName.Text, strSDate, strEDate, CInt(Session("StaffID")))

            objTrans.Commit()
            msgResult.InnerHtml = "บันทึกแก้ไขเรียบร้อยแล้ว"
            ' Keeps the hidden field in step with the saved name, so a later update without an
            ' upload preserves it.
            hdmediafile.Value = FileName

        Catch ex As Exception
            objTrans.Rollback()
            msgResult.InnerHtml = ex.ToString

        End Try
    End Sub

    ''' <summary>
    ''' Leaves for the setup page without saving anything.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("Media_Setup.aspx")
    End Sub
End Class
