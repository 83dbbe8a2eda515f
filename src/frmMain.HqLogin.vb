Imports System.IO
Imports System.Net
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Logs in to the head office service and fills the VAT area list from its reply. It reads the
    ''' outlet code and the host:port from the ftp_settings row with ptype 'H'. It posts the user
    ''' name and the hashed password through WRequest. On SUCCESS it keeps REQUESTID and AUTHTOKEN
    ''' in shared fields and swaps the login panel for the download panel. Any exception, such as an
    ''' unreachable database or a reply that is not JSON, is logged and the panels stay as they
    ''' were.
    ''' </summary>
    Function HQloginservice() As String
        Dim responseddata As String
        Dim md5string As String = ""
        md5obj = New MD5
        Try
            NTCONN = New classConnection("NetTrade")

            hqoutletid = NTCONN.GetValueFromTbl("select mycustcode from ftp_settings where ptype='H'", True, , 30)
            hqurl = NTCONN.GetValueFromTbl("select url+':'+cast(port as varchar) from ftp_settings where ptype='H'", True, , 30)

            Dim userdetails As List(Of user_details) = New List(Of user_details)
            Dim searchuser As user_details = New user_details

            ' Only this uppercased hex string from md5obj.DigestStrToHexStr goes into the request.
            ' The typed password text itself is not sent.
            md5string = UCase(md5obj.DigestStrToHexStr(txthqpassword.Text))
            searchuser.USERNAME = txthqusername.Text
            searchuser.PASSWORD = md5string
            searchuser.OUTLETID = hqoutletid
            userdetails.Add(searchuser)
            ' The list holds one entry. WRequest strips the outer brackets, so the server receives
            ' a single JSON object rather than an array.
            responseddata = WRequest("http://" & hqurl & "/AlreLin_HQ/rest/vatreport/login", JsonConvert.SerializeObject(userdetails), "POST")
            Dim responseobj As JObject = JObject.Parse(responseddata)

            ' Other STATUS values, or a missing STATUS, end up in the final Else and exit
            ' silently.
            If responseobj("STATUS") = "SUCCESS" Then

                ' loginreqid and loginauthtoken are shared form fields that later requests depend
                ' on. They are set only on success.
                loginreqid = responseobj("REQUESTID")
                loginauthtoken = responseobj("AUTHTOKEN")
                Dim searchdata As String = responseobj("VATAREADETAILS").ToString
                Dim searchresponseobj As JArray = JArray.Parse(searchdata)
                Dim i As Integer = 0
                ' dtvatarea gets one row per area and group pair. dtgroup gets one row per area.
                ' For example, area 10 with groups 1 and 2 gives two dtvatarea rows and one
                ' dtgroup row.
                dtvatarea.Columns.Add("VCODE", GetType(Integer))
                dtvatarea.Columns.Add("GCODE", GetType(Integer))
                dtvatarea.Columns.Add("VNAME", GetType(String))
                dtvatarea.Columns.Add("GNAME", GetType(String))
                Dim dtgroup As New DataTable
                dtgroup.Columns.Add("VCODE", GetType(Integer))
                dtgroup.Columns.Add("VNAME", GetType(String))
                Dim areaToken As JToken = searchresponseobj.First
                ' The inner While walks every area through the Next sibling links on the first
                ' pass. After that areaToken is Nothing, so later For passes add nothing.
                For i = 0 To searchresponseobj.Count - 1
                    While (areaToken IsNot Nothing)
                        ' The code text is converted implicitly to Integer. A non-numeric code
                        ' throws and is logged in the Catch below.
                        Dim vatareacode As Integer = areaToken.Item("VATAREACODE").ToString
                        Dim vatareaname As String = areaToken.Item("VATAREANAME").ToString
                        dtgroup.Rows.Add(vatareacode, vatareaname)
                        Dim groups As JArray = areaToken.Item("GROUPS")
                        Dim groupToken As JToken = groups.First
                        If areaToken.Item("VATAREACODE") = areaToken.Item("VATAREACODE").ToString Then
                            While (groupToken IsNot Nothing)
                                Dim VCODE As Integer = areaToken.Item("VATAREACODE").ToString
                                Dim VNAME As String = areaToken.Item("VATAREANAME").ToString
                                Dim GNAME As String = groupToken.Item("GROUPNAME").ToString
                                Dim GCODE As Integer = groupToken.Item("GROUPCODE").ToString
                                dtvatarea.Rows.Add(VCODE, GCODE, VNAME, GNAME)
                                groupToken = groupToken.Next
                            End While
                        End If

                        areaToken = areaToken.Next
                    End While
                Next

                ' Binding the data source and then setting SelectedIndex raises
                ' SelectedIndexChanged, which fills cmbgroup for the first area. An empty
                ' VATAREADETAILS array makes SelectedIndex = 0 throw, and the panels are not
                ' switched.
                With cmbvatarea
                    .DataSource = dtgroup
                    .DisplayMember = "VNAME"
                    .ValueMember = "VCODE"
                    .SelectedIndex = 0
                End With

                pnlhqlogin.Visible = False
                pnldownload.Visible = True
                cmbvatarea.Focus()

            ElseIf responseobj("STATUS") = "FAILURE" Then

                Dim msg As String = responseobj("MESSAGE")
                ' Only messages containing INVALID, in any case, clear both boxes so the user can
                ' retype the credentials. Other failure messages leave the entered text in place.
                If (msg.ToUpper.Contains("INVALID")) Then
                    MsgBox(responseobj("MESSAGE"), MsgBoxStyle.Information)
                    txthqusername.Text = ""
                    txthqpassword.Text = ""
                    txthqusername.Focus()
                    Exit Function
                Else

                    MsgBox(responseobj("MESSAGE"))
                    Exit Function

                End If
            Else
                Exit Function
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmMain", "HQloginservice", False, "")
        End Try
    End Function
    ''' <summary>
    ''' Sends one HTTP request. A POST returns the response body. A GET saves the reply as a zip
    ''' under apppath\HQ_Data and returns "Downloaded". Some errors return "Failed" or the
    ''' uppercased 503 body. Other errors end the whole process after a message.
    ''' </summary>
    Public Function WRequest(ByVal URL As String, ByVal POSTdata As String, Optional ByVal methodtype As String = "POST") As String
        Dim responseddata As String
        Dim request As WebRequest
        Dim responsed As WebResponse

        Try
            request = WebRequest.Create(URL)
            request.Method = methodtype
            ' This check runs before any traffic. With no network the process ends at once and
            ' nothing is returned to the caller.
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable = False Then
                MsgBox("Internet connection is not available. To generate the consolidated vat reporter Internet is mandatory.", MsgBoxStyle.Information)
                End
            End If
            If methodtype = "POST" Then
                Dim byteData() As Byte

                byteData = System.Text.Encoding.UTF8.GetBytes(POSTdata.TrimStart("["c).TrimEnd("]"c))
                request.ContentType = "application/json"
                ' ContentLength must be set before GetRequestStream opens the body. It is the
                ' UTF-8 byte count, not the character count.
                request.ContentLength = byteData.Length
                Dim Stream As Stream
                Stream = request.GetRequestStream()
                Stream.Write(byteData, 0, byteData.Length)
                Stream.Close()
                responsed = request.GetResponse()
                Stream = responsed.GetResponseStream()
                Dim sr As StreamReader = New StreamReader(Stream)
                responseddata = sr.ReadToEnd()

                sr.Close()
                Stream.Close()
                responsed.Close()
                WRequest = responseddata
                Exit Function
            ElseIf methodtype = "GET" Then
                request.ContentType = "application/zip"
                responsed = DirectCast(request.GetResponse(), HttpWebResponse)
                folderpath = apppath + "\HQ_Data"
                Directory.CreateDirectory(folderpath)
                ' The file name is built from both date pickers in day, three-letter month,
                ' four-digit year form, joined by an underscore. The same range therefore always
                ' maps to the same file.
                Dim zipfilePath As String = folderpath & "\" & Format(dtpFrom.Value, "ddMMMyyyy") & "_" & Format(dtpTo.Value, "ddMMMyyyy") & ".zip"
                ' The old file is deleted first because FileMode.OpenOrCreate does not truncate.
                ' Without this step, a shorter download would leave stale trailing bytes from a
                ' longer earlier file.
                If FileIO.FileSystem.FileExists(zipfilePath) Then
                    FileIO.FileSystem.DeleteFile(zipfilePath)
                End If
                Dim Receivestream As Stream = responsed.GetResponseStream
                Dim filelenght As System.Int64 = responsed.ContentLength
                ' A chunked reply has no length (-1): it is read to its end first.
                If filelenght < 0 Then
                    Dim whole As New MemoryStream
                    Receivestream.CopyTo(whole)
                    filelenght = whole.Length
                    Receivestream.Close()
                    ' Wrapping the copied bytes lets the read loop below treat chunked and sized
                    ' replies the same way.
                    Receivestream = New MemoryStream(whole.ToArray)
                End If
                ' A VB array bound is the upper index, so this holds filelenght + 1 bytes. For a
                ' length of 1000 the loop reads until Read returns 0, leaving i = 1000. Only those
                ' i bytes are written.
                Dim buffer(filelenght) As Byte
                Dim expfilesize As Int32 = buffer.Length
                Dim i As Int32 = 0
                Do While (expfilesize > 0)
                    Dim tempsize As Int32 = Receivestream.Read(buffer, i, expfilesize)
                    If (tempsize = 0) Then
                        Exit Do
                    End If
                    i = (i + tempsize)
                    expfilesize = (expfilesize - tempsize)
                Loop
                Dim fs As FileStream = New FileStream(zipfilePath, FileMode.OpenOrCreate, FileAccess.Write)
                fs.Write(buffer, 0, i)
                Receivestream.Close()
                fs.Close()

                WRequest = "Downloaded"
                Exit Function

            End If


        Catch ex As WebException
            ' Errors are told apart by the text of the exception message. A 503 body containing
            ' PROGRESS is returned uppercased so the caller can see that the server is still
            ' working. Any other 503 ends the process.
            If ex.Message.Contains("(503) Server Unavailable") Then
                Dim sr As StreamReader = New StreamReader(ex.Response.GetResponseStream)
                Dim s As String = sr.ReadToEnd
                sr.Close()
                ex.Response.Close()
                If (s.ToUpper.Contains("PROGRESS")) Then
                    WriteErrorLog(ex.Message, False, "frmMain", "WRequest", False, "")
                    WRequest = s.ToUpper
                    Exit Function
                Else
                    WriteErrorLog(ex.Message, False, "frmMain", "WRequest", False, "")
                    MsgBox(ex.Message, MsgBoxStyle.Critical)
                    End
                End If
            Else
                ' A 500 is not fatal. The caller receives "Failed" and decides what to do.
                If ex.Message.Contains("(500) Internal Server Error") Then
                    WriteErrorLog(ex.Message, False, "frmMain", "WRequest", False, "")
                    WRequest = "Failed"
                    Exit Function
                Else
                    If ex.Message.Contains("Unable to connect to the remote server") Then
                        WriteErrorLog(ex.Message, False, "frmMain", "WRequest", False, "")
                        MsgBox("Unable to connect the HQ", MsgBoxStyle.Critical)
                        End
                    Else
                        WriteErrorLog(ex.Message, False, "frmMain", "WRequest", False, "")
                        MsgBox(ex.Message, MsgBoxStyle.Critical)
                        End
                    End If
                End If

            End If
        End Try
    End Function

    Private Sub cmdhqlogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdhqlogin.Click
        Try

            ' Both boxes empty gives one combined prompt. Otherwise the first empty box gets
            ' focus. HQloginservice is called only when both boxes hold text.
            If txthqusername.Text = "" And txthqpassword.Text = "" Then
                MsgBox("Please enter the Username & Password", MsgBoxStyle.Information)
                txthqusername.Focus()
            ElseIf txthqusername.Text = "" Then
                MsgBox("Please enter the username", MsgBoxStyle.Information)
                txthqusername.Focus()
            ElseIf txthqpassword.Text = "" Then
                MsgBox("Please enter the Password", MsgBoxStyle.Information)
                txthqpassword.Focus()
            ElseIf txthqusername.Text <> "" And txthqpassword.Text <> "" Then
                Call HQloginservice()
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmmain", "cmdhqlogin_Click", False, "")
        End Try
    End Sub

    Private Sub txthqpassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txthqpassword.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Pressing Enter in the password box runs the same checks as the login button.
            Call cmdhqlogin_Click(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds cmbgroup from dtvatarea with the groups of the selected area. The matching is by
    ''' area name, not code, so areas that share a name would pool their groups.
    ''' </summary>
    Private Sub cmbvatarea_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbvatarea.SelectedIndexChanged
        Try
            Dim datatable As New DataTable
            ' The Text check skips the rebuild while the combo has no displayed item, for example
            ' during binding.
            If cmbvatarea.Text <> "" Then
                datatable.Clear()
                Dim i, groupcode As Integer
                Dim groupname As String
                datatable.Columns.Add("groupcode", System.Type.GetType("System.Int32"))
                datatable.Columns.Add("groupname", System.Type.GetType("System.String"))

                For i = 0 To dtvatarea.Rows.Count - 1
                    ' SelectedItem is a row view of dtgroup, whose column 1 is VNAME. The column
                    ' names here differ in case from the ones used when dtvatarea was built, and
                    ' DataRow lookups by name ignore case.
                    If dtvatarea.Rows.Item(i).Item("vname") = cmbvatarea.SelectedItem(1).ToString() Then
                        ' The value goes through ToString and back to Integer implicitly. A null
                        ' group code therefore throws, and the error is logged.
                        groupcode = dtvatarea.Rows(i).Item("gcode").ToString
                        groupname = dtvatarea.Rows(i).Item("gname").ToString
                        datatable.Rows.Add(groupcode, groupname)
                    End If
                Next
                With cmbgroup
                    .DataSource = datatable
                    .DisplayMember = "groupname"
                    .ValueMember = "groupcode"
                    .SelectedItem = 0
                End With
            End If

        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "frmmain", "cmbvatarea_SelectedIndexChanged_1", False, "")
        End Try
    End Sub

End Class
