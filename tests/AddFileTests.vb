Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports Xunit

' Drives the running site (bash start.sh) as a browser would, and checks the database and mediafiles/.
Public Class AddFileTests
    ''' <summary>
    ''' The tests need the site already running at this address; every request goes here.
    ''' </summary>
    Const Site As String = "http://127.0.0.1:8080/"
    Shared ReadOnly Client As New HttpClient()
    ''' <summary>
    ''' Climbs from the test output directory to src/mediafiles, where the page writes uploaded
    ''' files.
    ''' </summary>
    Shared ReadOnly MediaFiles As String = Path.Combine(AppContext.BaseDirectory, "../../../../src/mediafiles")

    Private Shared Function Db(sql As String, ParamArray values() As Object) As DataTable
        Dim cmd As New MySqlCommand(sql, New MySqlConnection("server=127.0.0.1;database=pos;uid=pos;pwd=pos;SslMode=None"))
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Dim dt As New DataTable
        Call New MySqlDataAdapter(cmd).Fill(dt)
        Return dt
    End Function

    ' A stored media row with the given name, start 02/01/2026, end 04/03/2026 and file old.avi; returns its mediaid.
    Private Shared Function NewMedia(name As String) As Integer
        ' The new id is one above the largest stored id, or 1 on an empty table; the end date
        ' carries a 23:59 time while the start date has none.
        Db("INSERT INTO mediaplayer(mediaid,mediafilename,filename,startdate,enddate) " &
           "SELECT IFNULL(MAX(mediaid),0)+1,'old.avi',@p0,'2026-01-02','2026-03-04 23:59' FROM mediaplayer", name)
        ' The row is looked up by name, taking the first match.
        Return CInt(Db("SELECT mediaid FROM mediaplayer WHERE filename=@p0", name).Rows(0)(0))
    End Function

    Private Shared Function Open(url As String) As String
        Return Client.GetStringAsync(Site & url).Result
    End Function

    ' Loads the page, then posts its form back: its hidden fields, the given name/value pairs and a file.
    Private Shared Function Post(url As String, fields() As String, Optional fileName As String = Nothing) As HttpResponseMessage
        Dim form As New MultipartFormDataContent()
        ' Fetches the page fresh and replays every hidden input, HTML-decoded, so the postback
        ' carries the state fields the page rendered.
        For Each input As Match In Regex.Matches(Open(url), "<input[^>]*type=""hidden""[^>]*>")
            form.Add(New StringContent(WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)),
                     Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value)
        Next
        ' fields holds name/value pairs at even and odd indexes, so its length must be even.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(New StringContent(fields(i + 1)), fields(i))
        Next
        ' The uploaded part holds three bytes under the field myFile1, named by fileName.
        If fileName IsNot Nothing Then form.Add(New ByteArrayContent({1, 2, 3}), "myFile1", fileName)
        Return Client.PostAsync(Site & url, form).Result
    End Function

    Private Shared Function PostText(url As String, fields() As String, Optional fileName As String = Nothing) As String
        Return Post(url, fields, fileName).Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub AddModeShowsSaveAndToday()
        Dim page As String = Open("addfile.aspx")
        Assert.Contains("id=""btSaveNews""", page)
        Assert.DoesNotContain("id=""btnUpdate""", page)
        ' A fresh add form defaults the start date to today in dd/MM/yyyy.
        Assert.Contains("value=""" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & """ name=""txtStartDate""", page)
    End Sub

    <Fact>
    Public Sub EditModeFillsTheFormFromTheRow()
        Dim id As Integer = NewMedia("แก้ไข edit")
        Dim page As String = Open("addfile.aspx?Action=1&mediaID=" & id)
        Assert.Contains("id=""btnUpdate""", page)
        Assert.DoesNotContain("id=""btSaveNews""", page)
        Assert.Contains("value=""แก้ไข edit"" name=""txtMediaName""", page)
        ' Stored dates come back as dd/MM/yyyy: 2026-01-02 shows as 02/01/2026, and 2026-03-04
        ' 23:59 shows as 04/03/2026 with the time dropped.
        Assert.Contains("value=""02/01/2026"" name=""txtStartDate""", page)
        Assert.Contains("value=""04/03/2026"" name=""txtEndDate""", page)
        Assert.Contains("id=""hdmediafile"" type=""hidden"" value=""old.avi""", page)
    End Sub

    <Fact>
    Public Sub SaveStoresTheFileTheRowAndALinkToEachShop()
        ' Clears the tables and seeds four levels: 1 is a live shop, 2 a deleted shop, 3 not a
        ' shop and 4 a live shop, so links are expected for 1 and 4 only.
        Db("DELETE FROM mediashoplink; DELETE FROM mediaplayer; DELETE FROM productlevel;" &
           "INSERT INTO productlevel(ProductLevelID,IsShop,Deleted) VALUES (1,1,0),(2,1,1),(3,0,0),(4,1,0)")
        ' Removing the file first means the final File.Exists check proves this save wrote it.
        File.Delete(Path.Combine(MediaFiles, "save.avi"))
        Dim page As String = PostText("addfile.aspx", {"txtMediaName", "โฆษณา", "txtStartDate", "01/12/2026", "txtEndDate", "31/12/2026", "btSaveNews", "Save"}, "save.avi")
        Assert.Contains("บันทึกข้อมูลเรียบร้อยแล้ว", page)
        Dim rows As DataRowCollection = Db("SELECT * FROM mediaplayer").Rows
        Assert.Equal(1, rows.Count)
        ' The emptied table makes the new id 1.
        Assert.Equal(1, CInt(rows(0)("mediaid")))
        Assert.Equal("save.avi", CStr(rows(0)("mediafilename")))
        Assert.Equal("โฆษณา", CStr(rows(0)("filename")))
        Assert.Equal(New Date(2026, 12, 1), CDate(rows(0)("startdate")))
        ' The end date 31/12/2026 is stored at 23:59 of that day.
        Assert.Equal(New Date(2026, 12, 31, 23, 59, 0), CDate(rows(0)("enddate")))
        Assert.IsType(Of Date)(rows(0)("insertdate"))
        Assert.IsType(Of Date)(rows(0)("updatedate"))
        Assert.Equal("1,4", CStr(Db("SELECT GROUP_CONCAT(shopid ORDER BY shopid) FROM mediashoplink WHERE mediaid=1").Rows(0)(0)))
        Assert.Equal(2, CInt(Db("SELECT COUNT(*) FROM mediashoplink").Rows(0)(0)))
        Assert.True(File.Exists(Path.Combine(MediaFiles, "save.avi")))
    End Sub

    <Fact>
    Public Sub UpdateWithANewFileTakesItsName()
        Dim id As Integer = NewMedia("update with file")
        File.Delete(Path.Combine(MediaFiles, "new.wmv"))
        ' A new upload replaces the stored file name.
        Dim page As String = PostText("addfile.aspx?Action=1&mediaID=" & id, {"txtMediaName", "renamed", "txtStartDate", "05/12/2026", "txtEndDate", "06/12/2026", "btnUpdate", "Update"}, "new.wmv")
        Assert.Contains("บันทึกแก้ไขเรียบร้อยแล้ว", page)
        Dim row As DataRow = Db("SELECT * FROM mediaplayer WHERE mediaid=@p0", id).Rows(0)
        Assert.Equal("new.wmv", CStr(row("mediafilename")))
        Assert.Equal("renamed", CStr(row("filename")))
        Assert.Equal(New Date(2026, 12, 5), CDate(row("startdate")))
        Assert.Equal(New Date(2026, 12, 6, 23, 59, 0), CDate(row("enddate")))
        Assert.True(File.Exists(Path.Combine(MediaFiles, "new.wmv")))
    End Sub

    <Fact>
    Public Sub UpdateWithoutAFileKeepsTheStoredOne()
        Dim id As Integer = NewMedia("update without file")
        ' With no file posted, the stored old.avi stays, and an empty end date is stored as NULL.
        Dim page As String = PostText("addfile.aspx?Action=1&mediaID=" & id, {"txtMediaName", "kept", "txtStartDate", "05/12/2026", "txtEndDate", "", "btnUpdate", "Update"})
        Assert.Contains("บันทึกแก้ไขเรียบร้อยแล้ว", page)
        Dim row As DataRow = Db("SELECT * FROM mediaplayer WHERE mediaid=@p0", id).Rows(0)
        Assert.Equal("old.avi", CStr(row("mediafilename")))
        Assert.Equal("kept", CStr(row("filename")))
        Assert.IsType(Of DBNull)(row("enddate"))
    End Sub

    <Fact>
    Public Sub AnotherFileTypeIsRefused()
        File.Delete(Path.Combine(MediaFiles, "notes.txt"))
        ' Counting rows before and after shows the refused upload adds no row.
        Dim count As Object = Db("SELECT COUNT(*) FROM mediaplayer").Rows(0)(0)
        ' The .txt extension is refused, so neither a row nor a file may result.
        Dim page As String = PostText("addfile.aspx", {"txtMediaName", "text", "txtStartDate", "01/12/2026", "btSaveNews", "Save"}, "notes.txt")
        Assert.Contains("<span id=""StrErrFileUpload"">คุณเลือกไฟล์ไม่ถูกต้อง </span>", page)
        Assert.Equal(count, Db("SELECT COUNT(*) FROM mediaplayer").Rows(0)(0))
        Assert.False(File.Exists(Path.Combine(MediaFiles, "notes.txt")))
    End Sub

    <Fact>
    Public Sub CancelLeadsToTheMediaListWithEditLinks()
        Dim id As Integer = NewMedia("listed")
        ' HttpClient follows the Cancel redirect, so RequestMessage holds the address of the final
        ' list page.
        Dim response As HttpResponseMessage = Post("addfile.aspx", {"btnCancel", "Cancel"})
        Assert.Equal("/Media_Setup.aspx", response.RequestMessage.RequestUri.AbsolutePath)
        ' The list links each name to its edit URL, with & encoded as &amp; in the markup.
        Assert.Contains("<a href=""addfile.aspx?Action=1&amp;mediaID=" & id & """>listed</a>", response.Content.ReadAsStringAsync().Result)
    End Sub
End Class
