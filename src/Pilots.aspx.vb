Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Pilots
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Read once per page instance from the "cnx" app setting. Every adapter and the save
    ''' transaction open their own connection from this string.
    ''' </summary>
    Private cnn As String = ConfigurationManager.AppSettings("cnx").ToString
    ''' <summary>
    ''' URL template for the stats web service. GetHrsStats and CheckVatsimIdExist replace the
    ''' "{PilotId}" placeholder with the pilot's ID before each request.
    ''' </summary>
    Private PilotRating As String = ConfigurationManager.AppSettings("pilotratings").ToString
    ''' <summary>
    ''' Filled by CheckVatsimIdExist and read by btnupdatedetails_Click when it inserts the saved
    ''' row. The check must therefore run earlier in the same request, because the field is not kept
    ''' across postbacks.
    ''' </summary>
    Private pr As tpcrating = Nothing

    ''' <summary>
    ''' On the first request only, this refreshes stored hours, sets the default sort to total hours
    ''' descending and binds the grid. Postbacks rebind through the grid and button handlers
    ''' instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        If Not Page.IsPostBack Then
            Read()

            Session("sortexp") = "TTL HRS"
            Session("sortorder") = "DESC"
            PullGrid()
        End If

        ' Runs on every request so the bound header row is rendered inside a thead section rather
        ' than as an ordinary body row.
        If GridView1.HeaderRow IsNot Nothing Then
            GridView1.HeaderRow.TableSection = TableRowSection.TableHeader
        End If

    End Sub

    ''' <summary>
    ''' Loads every STATS row, sorts it through the table's default view and binds the grid. It
    ''' returns True whether or not it succeeds; a failure only raises a browser alert.
    ''' </summary>
    Private Function PullGrid()
        Dim dt As New DataTable
        Dim sSQL As String = String.Empty
        ' The column aliases are the sort keys, so grid sort expressions and the session default
        ' must use these names. For example "TTL HRS" sorts on hrs_pilot+hrs_atc, which SQL
        ' computes per row.
        sSQL = "select ID," &
               "CALLSIGN," &
               "FULLNAME as [FULL NAME]," &
               "VATID as [VATSIM ID]," &
               "hrs_pilot as [PILOT HRS]," &
               "hrs_atc as [ATC HRS]," &
               "hrs_pilot+hrs_atc as [TTL HRS],DISCORD from [dbo].[STATS] "


        Dim dataAdapter As New Data.SqlClient.SqlDataAdapter(sSQL, cnn)
        dt.Clear()
        Try
            dataAdapter.Fill(dt)
            Dim dv As DataView = dt.DefaultView
            ' Joins the session values into a sort string such as "TTL HRS DESC". Page_Load sets
            ' those values on first load and GridView1_Sorting changes them afterwards.
            dv.Sort = "" & Session("sortexp") & " " & Session("sortorder")

            GridView1.DataSource = dv
            GridView1.DataBind()

            ' Counts every row returned, not just the rows on the grid's current page.
            lblttlmembers.Text = "Total Members Registerd in Club: " & dt.Rows.Count
        Catch ex As Exception
            ' The exception message is JavaScript-string-encoded so quotes inside it stay within
            ' the alert's string literal.
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "alerta", "alert('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Refreshes each pilot's hours from the stats service, but only when the first row's
    ''' LAST_UPDATE is more than one hour old by DateDiff. For example, a stamp three hours old
    ''' gives a difference above 1 and triggers the refresh, while data under an hour old is left
    ''' alone. The method always returns True.
    ''' </summary>
    Public Function Read()

        Dim dt As New DataTable
        Dim sstr As String = "SELECT ID,VATID,LAST_UPDATE FROM STATS"
        Dim dba As New SqlDataAdapter(sstr, cnn)
        dt.Clear()
        Try
            dba.Fill(dt)
            If dt.Rows.Count > 0 Then
                If DateDiff(DateInterval.Hour, dt.Rows(0)("LAST_UPDATE"), Now) > 1 Then
                    ' Stamps every row before the per-pilot fetches begin, so a request arriving
                    ' meanwhile sees a fresh time and skips the refresh. Fill executes the UPDATE
                    ' even though no rows come back.
                    sstr = "UPDATE STATS SET LAST_UPDATE=GETDATE()"
                    Dim dts As New DataTable
                    Dim dbas As New SqlDataAdapter(sstr, cnn)
                    dts.Clear()
                    dbas.Fill(dts)


                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim prt As New tpcrating
                        ' Rows with an empty VATID are skipped without any web call.
                        If dt.Rows(i)("vatid").ToString.Length > 0 Then
                            prt = GetHrsStats(dt.Rows(i)("vatid"))
                            ' GetHrsStats returns Nothing on any failure, and in that case the
                            ' pilot's stored hours are left unchanged.
                            If IsNothing(prt) = False Then
                                sstr = "update stats set hrs_pilot=@hrspilot,hrs_atc=@hrsatc where vatid=@vatid"

                                Dim dt1 As New DataTable
                                Dim dba1 As New SqlDataAdapter(sstr, cnn)
                                dba1.SelectCommand.Parameters.AddWithValue("@hrspilot", prt.hrspilot.ToString)
                                ' A missing atc value is stored as an empty string.
                                dba1.SelectCommand.Parameters.AddWithValue("@hrsatc", If(prt.hrsatc, ""))
                                dba1.SelectCommand.Parameters.AddWithValue("@vatid", dt.Rows(i)("vatid").ToString)
                                dt1.Clear()
                                ' This inner Try lets one failed update raise its alert without
                                ' stopping the loop over the remaining pilots.
                                Try
                                    dba1.Fill(dt1)
                                Catch ex As Exception
                                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "alerta", "alert('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
                                End Try
                            End If
                        End If
                    Next

                End If
            End If

        Catch ex As Exception
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "alerta", "alert('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
        End Try


        Return True
    End Function
    ''' <summary>
    ''' Requests one pilot's stats and reads the "pilot" and "atc" fields of the JSON body into a
    ''' tpcrating. Any exception returns Nothing, including the WebException that GetResponse raises
    ''' for a non-success HTTP status.
    ''' </summary>
    Private Function GetHrsStats(IdPilot As String) As tpcrating
        Dim response As HttpWebResponse = Nothing
        Dim prt As tpcrating = Nothing
        Dim webrequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(PilotRating.Replace("{PilotId}", IdPilot)), HttpWebRequest)

        Try

            response = DirectCast(webrequest.GetResponse(), HttpWebResponse)
            If IsNothing(response) = True Then
                prt = Nothing
            Else
                Dim sr As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
                Dim site = sr.ReadToEnd
                ' The body is parsed once for each field; a field that is absent yields Nothing.
                Dim hrspilot As String = Newtonsoft.Json.Linq.JObject.Parse(site)("pilot")
                Dim hrsatc As String = Newtonsoft.Json.Linq.JObject.Parse(site)("atc")
                prt = New tpcrating With {.hrspilot = hrspilot, .hrsatc = hrsatc}
                sr.Close()
            End If

        Catch ex As Exception
            prt = Nothing
        Finally
            ' Closing the response in Finally releases it on both the success path and the failure
            ' path.
            If Not IsNothing(response) Then response.Close()
        End Try

        Return prt
    End Function

    ''' <summary>
    ''' The grid must be rebound here because its data comes from a DataView built in code, not from
    ''' a data source control.
    ''' </summary>
    Private Sub GridView1_PageIndexChanging(sender As Object, e As GridViewPageEventArgs) Handles GridView1.PageIndexChanging
        GridView1.PageIndex = e.NewPageIndex
        PullGrid()
    End Sub

    ''' <summary>
    ''' The direction toggles on every click, whichever column is clicked. From the default DESC,
    ''' clicking CALLSIGN gives "CALLSIGN ASC", and clicking it again gives "CALLSIGN DESC".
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
    ''' Both commands take the row's ID from CommandArgument.
    ''' </summary>
    Private Sub GridView1_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles GridView1.RowCommand
        Select Case e.CommandName
            Case "DeletePilot"
                ' Fill executes the DELETE. On success the grid is rebound; on failure the error
                ' modal opens and the grid stays as it was.
                Dim sSQL As String = "delete from [stats] where id=@id"
                Dim dt As New DataTable
                Dim dba As New SqlDataAdapter(sSQL, cnn)
                dba.SelectCommand.Parameters.AddWithValue("@id", e.CommandArgument.ToString)
                dt.Clear()

                Try
                    dba.Fill(dt)
                    PullGrid()
                Catch ex As Exception
                    errtext.InnerText = "The pilot could not be deleted. Please try again... "
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                End Try

            Case "EditPilot"
                ' btnupdatedetails_Click deletes the row with this stored ID and compares it
                ' against its uniqueness lookups.
                Session("ID") = e.CommandArgument.ToString()

                ' Shows at most the last 12 characters of the ID; a shorter ID is shown whole.
                lblid.Text = "(Db Id - " & Right(e.CommandArgument.ToString, 12) & ")"

                Dim dt As DataTable = New DataTable()
                Dim dba As SqlDataAdapter = New SqlDataAdapter("SELECT * from STATS WHERE Id=@id", cnn)
                dba.SelectCommand.Parameters.AddWithValue("@id", e.CommandArgument.ToString)
                dt.Clear()

                Try
                    dba.Fill(dt)
                    If dt.Rows.Count > 0 Then
                        With dt.Rows(0)
                            txtvatid.Text = IIf(.Item("VATID") Is DBNull.Value, "", .Item("VATID"))
                            ' Strips the fixed callsign prefix so only the suffix is edited. The
                            ' save handler prepends the prefix again.
                            txtcallsign.Text = IIf(.Item("CALLSIGN") Is DBNull.Value, "", .Item("CALLSIGN").ToString.Replace("JALTETOR", ""))
                            txtdiscord.Text = IIf(.Item("DISCORD") Is DBNull.Value, "", .Item("DISCORD"))
                            txtname.Text = IIf(.Item("FULLNAME") Is DBNull.Value, "", .Item("FULLNAME"))
                            txtemail.Text = IIf(.Item("EMAIL") Is DBNull.Value, "", .Item("EMAIL"))
                        End With
                    End If
                Catch ex As Exception

                End Try

                ' Lookup errors above are swallowed, so the edit modal still opens with whatever
                ' values the fields already held.
                ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#editingproperties').modal({backdrop: 'static', keyboard: false});$('#editingproperties').modal('show');", True)

        End Select

    End Sub

    ''' <summary>
    ''' Hides the edit dialog on the client only; nothing is saved or reset on the server.
    ''' </summary>
    Private Sub btncancel_Click(sender As Object, e As EventArgs) Handles btncancel.Click
        Dim closedialog As String = "$('#editingproperties').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "dialog", closedialog, True)
    End Sub

    ''' <summary>
    ''' Sends the same request as GetHrsStats but also stores the hours in pr for the save. It
    ''' returns True only when the body was read and parsed without an exception.
    ''' </summary>
    Private Function CheckVatsimIdExist(IDPilot As String) As Boolean
        CheckVatsimIdExist = False
        Dim response As HttpWebResponse = Nothing
        Dim webrequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(PilotRating.Replace("{PilotId}", IDPilot)), HttpWebRequest)

        Try
            response = DirectCast(webrequest.GetResponse(), HttpWebResponse)

            If IsNothing(response) = True Then
                pr = Nothing
                CheckVatsimIdExist = False
            Else
                Dim sr As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
                Dim site = sr.ReadToEnd
                Dim hrspilot As String = Newtonsoft.Json.Linq.JObject.Parse(site)("pilot")
                Dim hrsatc As String = Newtonsoft.Json.Linq.JObject.Parse(site)("atc")

                pr = New tpcrating With {.hrspilot = hrspilot, .hrsatc = hrsatc}

                sr.Close()
                CheckVatsimIdExist = True
            End If

        Catch ex As Exception
            pr = Nothing
            CheckVatsimIdExist = False
        Finally
            If Not IsNothing(response) Then response.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validates the form, confirms the VATID with the stats service, and checks VATID, email,
    ''' callsign and lower-cased email against other rows, in that order. It then replaces the
    ''' edited row by a delete and an insert inside one transaction. The first failed check shows
    ''' the error modal and stops.
    ''' </summary>
    Private Sub btnupdatedetails_Click(sender As Object, e As EventArgs) Handles btnupdatedetails.Click
        Dim serror As String = String.Empty
        Dim iserror As Boolean = False
        Dim ssql As String = String.Empty
        'check for empties
        If txtname.Text.Length < 2 Then
            iserror = True
            serror += "Full Name can not be blank. "
        End If
        If txtdiscord.Text.Length < 2 Then
            iserror = True
            serror += "Discord ID can not be blank. "
        End If
        If txtemail.Text.Length < 2 Then
            iserror = True
            serror += "Email address can not be blank. "
        Else
            Try
                ' The MailAddress constructor throws on malformed text, so it serves only as a
                ' parse check here.
                Dim oemail As New System.Net.Mail.MailAddress(txtemail.Text)

            Catch ex As Exception
                iserror = True
                serror += "Invalid Email Address."
            End Try
        End If

        ' The callsign is validated only while its textbox is enabled.
        If txtcallsign.Enabled = True Then
            If txtcallsign.Text.Length < 2 Then
                iserror = True
                serror += "Callsign must be between 2 and 4 characters."
            End If
        End If


        If iserror = True Then
            errtext.InnerText = serror
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
            Exit Sub
        End If

        If CheckVatsimIdExist(txtvatid.Text) = False Then
            errtext.InnerHtml = "The VATSIM ID entered does not exist.<br/>Please enter a valid VATSIM Id to proceede with the application... "
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
            Exit Sub
        End If

        'check for registration with vatid
        ssql = "SELECT ID FROM STATS WHERE VATID=@vatid"

        Dim dtvatid As DataTable = New DataTable()
        Dim dbavatid As SqlDataAdapter = New SqlDataAdapter(ssql, cnn)
        dbavatid.SelectCommand.Parameters.AddWithValue("@vatid", txtvatid.Text)
        dtvatid.Clear()

        Try
            dbavatid.Fill(dtvatid)
            If dtvatid.Rows.Count > 0 Then
                ' A match counts as a conflict only when it belongs to a row other than the one
                ' being edited. Only the first matching row is compared, and the comparison is
                ' done as strings against Session("ID").
                If dtvatid.Rows(0)("ID").ToString <> Session("ID") Then
                    errtext.InnerHtml = "The VATSIM ID entered is already registered in our Database.<br/>Please enter a non registered and a valid VATSIM Id to proceede with the update... "
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                    Exit Sub
                End If

            End If
        Catch ex As Exception

        End Try

        ssql = "SELECT ID FROM STATS WHERE email=@email"

        Dim dtemail As DataTable = New DataTable()
        Dim dbademail As SqlDataAdapter = New SqlDataAdapter(ssql, cnn)
        dbademail.SelectCommand.Parameters.AddWithValue("@email", txtemail.Text)
        dtemail.Clear()

        Try
            dbademail.Fill(dtemail)
            If dtemail.Rows.Count > 0 Then
                If dtemail.Rows(0)("ID").ToString <> Session("ID") Then
                    errtext.InnerHtml = "The email address is already registered in our Database.<br/>Please enter a non registered email address to proceede with update... "
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                    Exit Sub
                End If

            End If
        Catch ex As Exception

        End Try

        ssql = "SELECT ID FROM STATS WHERE callsign=@callsign"
        Dim dtcallsign As DataTable = New DataTable()
        Dim dbaCallsign As SqlDataAdapter = New SqlDataAdapter(ssql, cnn)
        ' Adds the same prefix as the insert so the query matches the stored form of the callsign.
        dbaCallsign.SelectCommand.Parameters.AddWithValue("@callsign", "JALTETOR" & txtcallsign.Text)
        dtcallsign.Clear()

        Try
            dbaCallsign.Fill(dtcallsign)
            If dtcallsign.Rows.Count > 0 Then
                If dtcallsign.Rows(0)("ID").ToString <> Session("ID") Then
                    errtext.InnerHtml = "The callsign is already registered in our Database.<br/>Please enter a non registered callsign to proceede with update... "
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                    Exit Sub
                End If

            End If
        Catch ex As Exception

        End Try

        ssql = "SELECT ID FROM STATS WHERE lower(email)=@email"
        Dim dtemailx As DataTable = New DataTable()
        Dim dbaemailx As SqlDataAdapter = New SqlDataAdapter(ssql, cnn)
        dbaemailx.SelectCommand.Parameters.AddWithValue("@email", LCase(txtemail.Text))
        dtemailx.Clear()

        dbaemailx.Fill(dtemailx)
        If dtemailx.Rows.Count > 0 Then
            If dtemailx.Rows(0)("ID").ToString <> Session("ID") Then
                errtext.InnerHtml = "The email address entered is already registered in our Database.<br/>Please enter a non registered email adddress to proceede with the application... "
                ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
                Exit Sub
            End If

        End If


        ' The delete and insert share one transaction, so if the insert fails the rollback
        ' restores the deleted row. The insert lists no ID column, so the new row's ID comes from
        ' the table, not from Session("ID").
        ssql = "delete from stats where ID=@id"

        Dim oCmd As New SqlCommand
        Dim cnndb As New SqlConnection(cnn)
        Dim oTran As SqlTransaction = Nothing
        ' A timeout of zero lets the commands wait with no time limit.
        oCmd.CommandTimeout = 0
        oCmd.CommandText = ssql
        oCmd.Connection = cnndb
        oCmd.CommandType = Data.CommandType.Text
        oCmd.Parameters.AddWithValue("@id", Convert.ToString(Session("ID")))
        Try
            cnndb.Open()
            oTran = cnndb.BeginTransaction()
            oCmd.Transaction = oTran
            oCmd.ExecuteNonQuery()
            'insert new record
            ssql = "insert into stats(CALLSIGN,FULLNAME,VATID,EMAIL,HRS_PILOT,HRS_ATC,DISCORD) " &
                    "values(@callsign,@fullname,@vatid,@email,@hrspilot,@hrsatc,@discord)"
            oCmd.CommandText = ssql
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("@callsign", "JALTETOR" & txtcallsign.Text)
            oCmd.Parameters.AddWithValue("@fullname", txtname.Text)
            oCmd.Parameters.AddWithValue("@vatid", txtvatid.Text)
            oCmd.Parameters.AddWithValue("@email", txtemail.Text)
            ' pr was set by CheckVatsimIdExist earlier in this handler; missing hour values become
            ' empty strings.
            oCmd.Parameters.AddWithValue("@hrspilot", If(pr.hrspilot, ""))
            oCmd.Parameters.AddWithValue("@hrsatc", If(pr.hrsatc, ""))
            oCmd.Parameters.AddWithValue("@discord", txtdiscord.Text)
            oCmd.ExecuteNonQuery()
            oTran.Commit()
            PullGrid()

            Dim closedialog As String = "$('#errores').modal('hide');$('#editingproperties').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "dialog", closedialog, True)
        Catch ex As Exception
            ' oTran is still Nothing if Open or BeginTransaction failed, so there is nothing to
            ' roll back in that case.
            If Not IsNothing(oTran) Then oTran.Rollback()
            errtext.InnerText = "The pilot details could not be saved. Please try again... "
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "myscript", "$('#errores').modal({backdrop: 'static', keyboard: false});$('#errores').modal('show');", True)
        Finally
            cnndb.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Clears the error label and closes both modals, removing any leftover backdrop and the body's
    ''' modal-open class.
    ''' </summary>
    Private Sub btncloseerror_Click(sender As Object, e As EventArgs) Handles btncloseerror.Click
        lblerrormessage.Text = String.Empty
        lblerrormessage.Visible = False
        Dim closedialog As String = "$('#errores').modal('hide');$('#editingproperties').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "dialog", closedialog, True)
    End Sub


End Class
