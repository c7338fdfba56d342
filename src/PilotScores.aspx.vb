Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.IO
Imports System.Configuration
Imports Newtonsoft.Json.Linq

''' <summary>
''' Code-behind for a page that lists rows of the STATS table with pilot and ATC hours. It refreshes
''' those hours from a remote ratings endpoint and lets a signed-in user sort, page, edit or delete
''' pilots through modal dialogs.
''' </summary>
Public Class PilotScores
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents errtext As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btncloseerror As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtvatid As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtcallsign As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtdiscord As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtname As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtemail As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblerrormessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnupdatedetails As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btncancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents LoginStatus1 As Global.System.Web.UI.WebControls.LoginStatus
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents DropDownList1 As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents UpdateProgress1 As Global.System.Web.UI.UpdateProgress

    ''' <summary>
    ''' Both settings are read when the page object is constructed, so a missing "cnx" or
    ''' "pilotratings" key makes ToString throw on every request to this page.
    ''' </summary>
    Dim cnn As String = ConfigurationManager.AppSettings("cnx").ToString
    ''' <summary>
    ''' URL template whose "{PilotId}" token is replaced by a pilot ID in GetHrsStats and
    ''' CheckVatsimIdExist.
    ''' </summary>
    Dim PilotRating As String = ConfigurationManager.AppSettings("pilotratings").ToString
    ''' <summary>
    ''' Set by CheckVatsimIdExist and read by the insert in btnupdatedetails_Click. The page object
    ''' is rebuilt for each request, so the value only carries between calls made within the same
    ''' postback.
    ''' </summary>
    Dim pr As tpcrating = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Hour refresh and default sorting happen only on the first GET. On postbacks each event
        ' handler calls PullGrid itself to rebind.
        If Not IsPostBack Then
            ' Verify that the user is logged in.
            If User.Identity.IsAuthenticated Then
                'RESET STATS
                Read()

                ' The sort key must match a column alias produced in PullGrid, because
                ' DataView.Sort looks up columns by name.
                Session("sortexp") = "TTL HRS"
                Session("sortorder") = "DESC"
                ' Runs after Read so the grid shows any hours that Read has just written.
                PullGrid()
            Else
                Response.Redirect("Login.aspx")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reloads every STATS row on each call, sorts the rows in memory with the session sort key and
    ''' direction, then binds the DataView. Binding the full view lets the GridView page over it.
    ''' Any failure becomes a browser alert with the JavaScript-encoded message. The return value is
    ''' always True.
    ''' </summary>
    Private Function PullGrid()
        Dim dt As New DataTable
        Dim sqlstring As String = String.Empty
            ' The bracketed aliases become the grid headers and the keys that GridView1_Sorting
            ' stores in Session. TTL HRS is summed by SQL Server, so a NULL in either hours column
            ' gives a NULL total.
            sqlstring = "select ID,CALLSIGN,FULLNAME as [FULL NAME],VATID as [VATSIM ID],hrs_pilot as [PILOT HRS],hrs_atc as [ATC HRS],hrs_pilot+hrs_atc as [TTL HRS],DISCORD from [dbo].[STATS] "
        Dim da As New SqlClient.SqlDataAdapter(sqlstring, cnn)
        dt.Clear()
        Try
            da.Fill(dt)
            Dim dv As DataView = dt.DefaultView
            ' With the defaults this becomes "TTL HRS DESC".
            dv.Sort = "" & Session("sortexp") & " " & Session("sortorder")
            With GridView1
                .DataSource = dv
                .DataBind()
            End With
        Catch ex As Exception
            ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "alerta", "alert('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Refreshes stored hours at most once per stale period. Staleness is judged from the first
    ''' row's LAST_UPDATE only, and the stamp is written to every row before any remote call is
    ''' made. Each pilot with a non-empty ID is then fetched through GetHrsStats and updated by ID.
    ''' Failures are reported as alerts, and the method always returns True.
    ''' </summary>
    Public Function Read()
        Dim dt As New DataTable
        Dim sqlstring As String = "SELECT ID,VATID,LAST_UPDATE FROM STATS"
        Dim da As New SqlClient.SqlDataAdapter(sqlstring, cnn)
        dt.Clear()
        Dim pr As tpcrating
        Try
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' Example: a stamp three hours old gives DateDiff 3, which is above 1, so the
                ' refresh runs. A stamp from the current hour gives 0, so it is skipped.
                If (DateDiff(DateInterval.Hour, dt.Rows(0)("LAST_UPDATE"), Now)) > 1 Then

                    'UPDATING LAST UPDATE COLUMN
                    sqlstring = "UPDATE STATS SET LAST_UPDATE=GETDATE()"
                    Dim dtupdate As New DataTable
                    Dim daupdate As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                    dtupdate.Clear()
                    ' Fill is used only to execute the UPDATE; it returns no rows. Because the
                    ' stamp is written first, page loads that read it afterwards treat the data as
                    ' fresh.
                    daupdate.Fill(dtupdate)

                    'PULLING HRS STATS FOR EACH PILOT (VATID) IN DB FROM VATSIM 
                    For X As Integer = 0 To dt.Rows.Count - 1
                        pr = New tpcrating
                        ' A DBNull VATID converts to an empty string, so pilots with no ID are
                        ' skipped along with blank ones.
                        If dt.Rows(X)("vatid").ToString.Length > 0 Then
                            pr = GetHrsStats(dt.Rows(X)("vatid"))
                            ' Nothing means the remote call or the parse failed, and that pilot
                            ' keeps its previously stored hours.
                            If Not (IsNothing(pr)) Then
                                sqlstring = "update stats set hrs_pilot=@hrspilot,hrs_atc=@hrsatc where vatid=@vatid"
                                Dim dup As New DataTable
                                Dim dap As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                                dap.SelectCommand.Parameters.AddWithValue("@hrspilot", pr.hrspilot.ToString)
                                ' A missing "atc" value is written as an empty string instead of a
                                ' null parameter.
                                dap.SelectCommand.Parameters.AddWithValue("@hrsatc", If(pr.hrsatc, ""))
                                dap.SelectCommand.Parameters.AddWithValue("@vatid", dt.Rows(X)("vatid").ToString)
                                dup.Clear()
                                ' An error on one pilot's update is alerted, and the loop
                                ' continues with the next pilot.
                                Try
                                    dap.Fill(dup)
                                Catch exup As Exception
                                    ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "alerta", "alert('" & HttpUtility.JavaScriptStringEncode(exup.Message) & "');", True)
                                End Try
                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "alerta", "alert('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Performs a GET on the configured ratings URL for one pilot and reads the top-level "pilot"
    ''' and "atc" JSON values as strings. Any exception returns Nothing, including an error status
    ''' from GetResponse or invalid JSON.
    ''' </summary>
    Private Function GetHrsStats(ByVal IdPilot As String) As tpcrating
        Dim response As HttpWebResponse = Nothing
        Dim ratings As tpcrating = Nothing
        Dim request As HttpWebRequest = WebRequest.Create(PilotRating.Replace("{PilotId}", IdPilot))
        Try
            response = request.GetResponse
            If IsNothing(response) Then
                Return Nothing
            Else
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
                Dim strjson As String = sr.ReadToEnd()
                'so we have the result, hours in decimal!!
                Dim hrspilot As JToken = JObject.Parse(strjson)("pilot")
                Dim hrsatc As JToken = JObject.Parse(strjson)("atc")
                ' A key absent from the JSON yields a Nothing JToken, which becomes a Nothing
                ' string on the result.
                ratings = New tpcrating With {.hrspilot = CStr(hrspilot), .hrsatc = CStr(hrsatc)}
                sr.Close()
                Return ratings
            End If
        Catch ex As Exception
            'No data on vatsim about you!!
            ratings = Nothing
            Return ratings
        Finally
            ' Runs on every path, including the early returns, so the HTTP response is always
            ' released.
            If Not IsNothing(response) Then response.Close()
        End Try
    End Function
    Private Sub GridView1_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles GridView1.PageIndexChanging
        ' The data source is not kept across postbacks, so the page index is set and the rows are
        ' reloaded.
        GridView1.PageIndex = e.NewPageIndex
        PullGrid()
    End Sub
    ''' <summary>
    ''' Stores the clicked column as the sort key and flips a single shared direction, whichever
    ''' column was clicked. Example: after the default TTL HRS DESC, clicking CALLSIGN sorts
    ''' CALLSIGN ASC, and clicking it again sorts DESC.
    ''' </summary>
    Private Sub GridView1_Sorting(sender As Object, e As GridViewSortEventArgs) Handles GridView1.Sorting
        Session("sortexp") = e.SortExpression

        If Session("sortorder") = "ASC" Then
            Session("sortorder") = "DESC"
        Else
            Session("sortorder") = "ASC"
        End If
        PullGrid()
    End Sub

    ''' <summary>
    ''' The row's CommandArgument is used as the STATS ID for both commands.
    ''' </summary>
    Private Sub GridView1_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles GridView1.RowCommand
        Dim commandname As String = e.CommandName
        Select Case commandname
            Case "DeletePilot"
                Dim sqlstring As String = "delete from [stats] where id=@id"
                Dim dt As New DataTable
                Dim da As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                da.SelectCommand.Parameters.AddWithValue("@id", e.CommandArgument.ToString)
                dt.Clear()
                Try
                    ' Fill executes the DELETE, and the grid is reloaded only when the delete
                    ' succeeds.
                    da.Fill(dt)
                    PullGrid()
                Catch Exdelete As Exception
                    errtext.InnerText = "The pilot could not be deleted. Please try again... "
                    ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                End Try
            Case "EditPilot"
                ' Remembered so that btnupdatedetails_Click can exclude this row from the
                ' duplicate checks and delete it before reinserting.
                Session("ID") = e.CommandArgument.ToString
                ' Right returns the whole string when the ID is shorter than 12 characters.
                lblid.Text = "(Db Id - " & Right(e.CommandArgument.ToString, 12) & ")"
                Dim sqlstring As String = "SELECT * from STATS WHERE Id=@id"
                Dim dt As New DataTable
                Dim da As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                da.SelectCommand.Parameters.AddWithValue("@id", e.CommandArgument.ToString)
                dt.Clear()
                Try
                    da.Fill(dt)
                    If dt.Rows.Count > 0 Then
                        With dt.Rows(0)
                            txtvatid.Text = IIf(.Item("VATID") Is DBNull.Value, "", .Item("VATID"))
                            ' The stored callsign carries the "JALTETOR" prefix, which is removed
                            ' for editing and added back on save.
                            txtcallsign.Text = IIf(.Item("CALLSIGN") Is DBNull.Value, "", .Item("CALLSIGN").ToString.Replace("JALTETOR", ""))
                            txtdiscord.Text = IIf(.Item("DISCORD") Is DBNull.Value, "", .Item("DISCORD"))
                            txtname.Text = IIf(.Item("FULLNAME") Is DBNull.Value, "", .Item("FULLNAME"))
                            txtemail.Text = IIf(.Item("EMAIL") Is DBNull.Value, "", .Item("EMAIL"))
                        End With
                    End If
                Catch ex As Exception
                End Try
                ' The edit dialog opens even if the load failed, because the load exception is
                ' swallowed. In that case the textboxes keep whatever values they held before.
                ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#editingproperties').modal({backdrop: 'static', keyboard: false});$('#editingproperties').modal('show');", True)
        End Select
    End Sub

    Private Sub btncancel_Click(sender As Object, e As EventArgs) Handles btncancel.Click
        ' Besides hiding the dialog, this removes the modal-open class and any leftover backdrop,
        ' so the page stays clickable after the partial postback.
        Dim dialog As String = "$('#editingproperties').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
        ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "dialog", dialog, True)
    End Sub
    ''' <summary>
    ''' Makes the same request as GetHrsStats, but stores the parsed hours in the pr field instead
    ''' of returning them. It returns True only when a response was received and parsed. An empty ID
    ''' is still sent, with the token replaced by nothing.
    ''' </summary>
    Private Function CheckVatsimIdExist(ByVal IDPilot As String) As Boolean
        Dim response As HttpWebResponse = Nothing
        Dim vatsimstatus As Boolean = False
        Dim request As HttpWebRequest = WebRequest.Create(PilotRating.Replace("{PilotId}", IDPilot))
        Try
            response = request.GetResponse
            If IsNothing(response) Then
                pr = Nothing
                vatsimstatus = False
            Else
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream())
                Dim strjson As String = sr.ReadToEnd()
                'so we have the result, hours in decimal!!
                Dim hrspilot As JToken = JObject.Parse(strjson)("pilot")
                Dim hrsatc As JToken = JObject.Parse(strjson)("atc")
                pr = New tpcrating() With {.hrspilot = CStr(hrspilot), .hrsatc = CStr(hrsatc)}
                sr.Close()
                vatsimstatus = True
            End If
        Catch ex As Exception
            'No data on vatsim about you!!
            pr = Nothing
            vatsimstatus = False
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
        Return vatsimstatus
    End Function

    ''' <summary>
    ''' Saves the edit dialog. The steps run in this order: field checks, the remote ID check (which
    ''' also loads pr), duplicate VATID and callsign checks against other rows, then a delete and
    ''' reinsert inside one transaction. Each failed step shows the #errores modal and stops.
    ''' </summary>
    Private Sub btnupdatedetails_Click(sender As Object, e As EventArgs) Handles btnupdatedetails.Click
        Dim errormessage As String = String.Empty
        Dim iserror As Boolean = False
        Dim sqlstring As String = String.Empty


        ' A one-character or empty name fails.
        If txtname.Text.Length < 2 Then
            iserror = True
            errormessage = errormessage & "Full Name can not be blank. "
        End If

        Dim discordid As String = String.Empty
        Dim pilotemail As String = String.Empty
        ' Email and Discord are optional, and values shorter than two characters are saved as
        ' empty strings.
        If txtemail.Text.Length < 2 Then
            pilotemail = ""
        Else
            pilotemail = txtemail.Text
        End If
        If txtdiscord.Text.Length < 2 Then
            discordid = ""
        Else
            discordid = txtdiscord.Text
        End If
        ' The callsign is validated only while its textbox is enabled.
        If txtcallsign.Enabled = True Then
            If txtcallsign.Text.Length < 2 Then
                iserror = True
                errormessage = errormessage & "Callsign must be between 2 and 4 characters."
            End If
        End If
        If iserror Then
            errtext.InnerText = errormessage
            ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
            Exit Sub

        End If

        ' This must pass before the insert, because it is what fills pr with the hours that get
        ' saved.
        If CheckVatsimIdExist(txtvatid.Text) = False Then
            errtext.InnerText = "The VATSIM ID entered does not exist. Please enter a valid VATSIM Id to proceede with the application... "
            ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
            Exit Sub
        End If

        'CHECKING VATID IS NOT IN DB
        sqlstring = "SELECT ID FROM STATS WHERE VATID=@vatid"
        Dim dtvatid As New DataTable
        Dim davatid As New SqlClient.SqlDataAdapter(sqlstring, cnn)
        davatid.SelectCommand.Parameters.AddWithValue("@vatid", txtvatid.Text)
        dtvatid.Clear()
        Try
            davatid.Fill(dtvatid)
            If dtvatid.Rows.Count > 0 Then
                ' A match on the row being edited is allowed, so a pilot can keep their own ID.
                If dtvatid.Rows(0)("ID").ToString <> Session("ID") Then
                    errtext.InnerHtml = "The VATSIM ID entered is already registered in our Database.<br/>Please enter a non registered and a valid VATSIM Id to proceede with the update... "
                    ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                    Exit Sub
                End If

            End If
        Catch ex As Exception
        End Try

        'CHECKING EMAIL IS NOT IN DB
        sqlstring = "SELECT ID FROM STATS WHERE email=@email"
        Dim dtemail As New DataTable
        Dim daemail As New SqlClient.SqlDataAdapter(sqlstring, cnn)
        daemail.SelectCommand.Parameters.AddWithValue("@email", txtemail.Text)
        dtemail.Clear()
        Try
            daemail.Fill(dtemail)
            If dtemail.Rows.Count > 0 Then
                If dtemail.Rows(0)("ID").ToString <> Session("ID") Then
                End If

            End If
        Catch ex As Exception
        End Try

        'CHECKING CALLSIGN IS NOT IN DB
        sqlstring = "SELECT ID FROM STATS WHERE callsign=@callsign"
        Dim dtcallsign As New DataTable
        Dim dacallsign As New SqlClient.SqlDataAdapter(sqlstring, cnn)
        ' Matches the stored form, which includes the prefix.
        dacallsign.SelectCommand.Parameters.AddWithValue("@callsign", "JALTETOR" & txtcallsign.Text)
        dtcallsign.Clear()
        Try
            dacallsign.Fill(dtcallsign)
            If dtcallsign.Rows.Count > 0 Then
                If dtcallsign.Rows(0)("ID").ToString <> Session("ID") Then
                    errtext.InnerHtml = "The callsign is already registered in our Database.<br/>Please enter a non registered callsign to proceede with update... "
                    ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                    Exit Sub
                End If

            End If
        Catch ex As Exception
        End Try

        'CHECKING EMAIL IS DUPLICATED IN DB
        sqlstring = "SELECT ID FROM STATS WHERE lower(email)=@email"
        Dim dtlcemail As New DataTable
        Dim dalcemail As New SqlClient.SqlDataAdapter(sqlstring, cnn)
        dalcemail.SelectCommand.Parameters.AddWithValue("@email", LCase(txtemail.Text))
        dtlcemail.Clear()
        dalcemail.Fill(dtlcemail)
        If dtlcemail.Rows.Count > 0 Then
            If dtlcemail.Rows(0)("ID").ToString <> Session("ID") Then
            End If

        End If

        ' The row is replaced rather than updated. Both statements share one transaction, so if
        ' the insert fails the rollback restores the deleted row.
        sqlstring = "delete from stats where ID=@id"
        Dim cmd As SqlCommand = New SqlCommand
        Dim cn As SqlConnection = New SqlConnection(cnn)
        Dim tran As SqlTransaction = Nothing
        ' Zero disables the command timeout.
        cmd.CommandTimeout = 0
        cmd.CommandText = sqlstring
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        ' The ID comes from the session value set by the EditPilot command.
        cmd.Parameters.AddWithValue("@id", Convert.ToString(Session("ID")))
        Try
            cn.Open()
            tran = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.ExecuteNonQuery()

            sqlstring = "insert into stats(CALLSIGN,FULLNAME,VATID,EMAIL,HRS_PILOT,HRS_ATC,DISCORD) values(@callsign,@fullname,@vatid,@email,@hrspilot,@hrsatc,@discord)"
            cmd.CommandText = sqlstring
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@callsign", "JALTETOR" & txtcallsign.Text)
            cmd.Parameters.AddWithValue("@fullname", txtname.Text)
            cmd.Parameters.AddWithValue("@vatid", txtvatid.Text)
            cmd.Parameters.AddWithValue("@email", pilotemail)
            ' pr was populated by CheckVatsimIdExist earlier in this same postback.
            cmd.Parameters.AddWithValue("@hrspilot", If(pr.hrspilot, ""))
            cmd.Parameters.AddWithValue("@hrsatc", If(pr.hrsatc, ""))
            cmd.Parameters.AddWithValue("@discord", discordid)
            cmd.ExecuteNonQuery()
            tran.Commit()
            ' The grid is rebound before both dialogs are closed, so the updated row appears once
            ' the dialog disappears.
            PullGrid()
            Dim dialog As String = "$('#errores').modal('hide');$('#editingproperties').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
            ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "dialog", dialog, True)
        Catch ex As Exception
            ' tran is Nothing when opening the connection or starting the transaction failed, and
            ' in that case there is nothing to roll back.
            If Not IsNothing(tran) Then tran.Rollback()
            errtext.InnerText = "The pilot details could not be saved. Please try again... "
            ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
        Finally
            ' Closes the connection on success and on failure alike.
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Clears the error label and hides both modals together with their backdrop.
    ''' </summary>
    Private Sub btncloseerror_Click(sender As Object, e As EventArgs) Handles btncloseerror.Click
        lblerrormessage.Text = String.Empty
        lblerrormessage.Visible = False
        Dim dialog As String = "$('#errores').modal('hide');$('#editingproperties').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
        ScriptManager.RegisterClientScriptBlock(Me, [GetType](), "dialog", dialog, True)
    End Sub
    Private Sub DropDownList1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DropDownList1.SelectedIndexChanged
        ' SelectedValue must be an integer string, or CInt throws. The grid is reloaded so the new
        ' page size takes effect.
        GridView1.PageSize = CInt(DropDownList1.SelectedValue)
        PullGrid()
    End Sub

End Class
