Option Compare Text
Imports System.Net.WebRequestMethods
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Mail
Imports System.IO
Imports System.Web.UI

Public Class CallSignRequest
    Inherits Page

    ''' <summary>
    ''' Connection string from the cnx app setting, read when the page object is created; every
    ''' query below builds its own adapter or connection from it.
    ''' </summary>
    Dim cnn As String = System.Configuration.ConfigurationManager.AppSettings("cnx").ToString
    ''' <summary>
    ''' URL template for the rating lookup; CheckVatsimIdExist replaces its {PilotId} placeholder
    ''' with the entered VATSIM ID.
    ''' </summary>
    Dim PilotRating As String = System.Configuration.ConfigurationManager.AppSettings("pilotratings").ToString
    ''' <summary>
    ''' Filled by CheckVatsimIdExist with the pilot and atc tokens of a successful lookup and set to
    ''' Nothing when the lookup fails; the insert in btnrequest_Click reads it, so the lookup must
    ''' run earlier in the same request.
    ''' </summary>
    Dim pr As tpcrating = Nothing
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only on the first load is the division section shown to signed-in users and hidden from
        ' others; postbacks leave its visibility as it was.
        If Not IsPostBack Then
            If User.Identity.IsAuthenticated Then
                division.Visible = True
            Else
                division.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the form, rejects an email already on file, then picks or checks a callsign. It
    ''' confirms the VATSIM ID through CheckVatsimIdExist, then either updates the row already
    ''' holding that VATSIM ID or inserts a new one. Finally it mails both parties and locks the
    ''' form. Each failed check sets the modal text, turns the close button red and exits, so
    ''' nothing is written until every check has passed.
    ''' </summary>
    Private Sub btnrequest_Click(sender As Object, e As EventArgs) Handles btnrequest.Click
        Dim StringError As String = String.Empty

        Dim ExistErrors As Boolean = False
        Dim RequestCallsign As String = String.Empty
        Dim sqlstring As String = String.Empty

        ' Errors are appended to one string so a single modal lists every problem at once;
        ' txtfirstname carries the full name and txtlastname the Discord ID, as the messages and
        ' the insert columns show.
        If txtfirstname.Text.Length < 2 Then ExistErrors = True : StringError &= "Full Name cannot be blank. "
        If txtlastname.Text.Length < 2 Then ExistErrors = True : StringError &= "Discord ID cannot be blank. "
        If txtemail.Text.Length < 2 Then
            ExistErrors = True
            StringError &= "Email address cannot be blank. "
        Else
            Try
                ' The MailAddress constructor serves only as a format check; it throws on an
                ' unparseable address and the object is then discarded.
                Dim obj As New MailAddress(txtemail.Text)
            Catch ex As Exception
                ExistErrors = True
                StringError &= "Invalid Email Address."

            End Try
        End If
        ' A disabled box means the toggle asked for a random callsign, so the manual callsign
        ' checks are skipped.
        If txtcallsign.Enabled = True Then
            If txtcallsign.Text.Length < 2 Or txtcallsign.Text.Length > 4 Then
                ExistErrors = True
                StringError &= "Callsign requested must be between 2 and 4 characters."
            ElseIf Not Integer.TryParse(txtcallsign.Text, Nothing) OrElse CInt(txtcallsign.Text) < 11 Then
                ExistErrors = True
                StringError &= "Requested Callsign is reserved, must be between 2 and 4 characters and greater than 10."
            Else
                Try
                    Dim mm As Integer = CInt(txtcallsign.Text)
                    ' Round-tripping catches leading zeros: '0123' parses to 123, whose text has 3
                    ' characters against the 4 typed, so it is rejected; a sign or surrounding
                    ' space that TryParse accepts fails the same way.
                    If mm.ToString.Length <> txtcallsign.Text.Length Then
                        ExistErrors = True
                        StringError &= "Call sign cannot start with 0."
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        If ExistErrors Then
            btnclosedialog.CssClass = btnclosedialog.CssClass & " btn-danger"
            btnclosedialog.Text = "Try Again"
            ptextmodal.Text = StringError
            ' Opens the Bootstrap modal with a static backdrop and no keyboard close, so the user
            ' has to press the close button, which posts back to btnclosedialog_Click.
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "myscript", "$('#modalalerts').modal({backdrop: 'static', keyboard: false});$('#modalalerts').modal('show');", True)
            Exit Sub
        Else
            ' The email is lowercased on both sides, so an address differing only in case still
            ' counts as already registered.
            sqlstring = "SELECT ID FROM STATS WHERE lower(email)=@email"

            Dim dt As New DataTable
            Dim daex As New SqlClient.SqlDataAdapter(sqlstring, cnn)
            daex.SelectCommand.Parameters.AddWithValue("@email", LCase(txtemail.Text))
            dt.Clear()
            daex.Fill(dt)
            If dt.Rows.Count > 0 Then
                btnclosedialog.CssClass = btnclosedialog.CssClass & " btn-danger"
                btnclosedialog.Text = "Try Again"
                ptextmodal.Text = "The email address entered is already registered in our Database." & _
                    "Please enter a non registered email adddress to proceede with the application... "
                ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "myscript", "$('#modalalerts').modal({backdrop: 'static', keyboard: false});$('#modalalerts').modal('show');", True)
                Exit Sub
            Else

                If txtcallsign.Enabled = False Then


                    Randomize()
                    Dim numero As New Random
                    Dim randomnumber As Integer
                    Dim dt1 As DataTable
                    Do
                        ' Next's upper bound is exclusive, so draws run from 11 through 9998, and
                        ' the loop repeats until no STATS row holds the prefixed number; for
                        ' example, 42 is kept unless a row with the prefix plus 42 exists.
                        randomnumber = numero.Next(11, 9999)
                        RequestCallsign = randomnumber.ToString
                        sqlstring = "SELECT ID FROM STATS WHERE CALLSIGN='JALTETOR" & RequestCallsign & "'"
                        dt1 = New DataTable
                        Dim daex1 As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                        dt1.Clear()
                        daex1.Fill(dt1)
                    Loop While dt1.Rows.Count > 0
                    ' Writes the drawn number back into the disabled box so the user sees it after
                    ' the postback.
                    txtcallsign.Text = RequestCallsign

                Else
                    RequestCallsign = txtcallsign.Text
                    sqlstring = "SELECT ID FROM STATS WHERE CALLSIGN=@callsign"
                    Dim dtc As New DataTable
                    Dim daexc As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                    ' Manual requests are stored with the same fixed prefix, so the lookup must
                    ' use the prefixed value.
                    daexc.SelectCommand.Parameters.AddWithValue("@callsign", "JALTETOR" & RequestCallsign)
                    daexc.Fill(dtc)
                    If dtc.Rows.Count > 0 Then
                        btnclosedialog.CssClass = btnclosedialog.CssClass & " btn-danger"
                        btnclosedialog.Text = "Try Again"
                        ptextmodal.Text = "The Callsign requested is already assigned to a member. " & _
                            "Please request another callsign to proceede with the application... "
                        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "myscript", "$('#modalalerts').modal({backdrop: 'static', keyboard: false});$('#modalalerts').modal('show');", True)
                        Exit Sub
                    End If
                End If


                ' Besides answering yes or no, CheckVatsimIdExist fills pr, which the insert below
                ' needs for the hour columns.
                If Not CheckVatsimIdExist(txtvatsimid.Text) Then
                    btnclosedialog.CssClass = btnclosedialog.CssClass & " btn-danger"
                    btnclosedialog.Text = "Try Again"
                    ptextmodal.Text = "The VATSIM ID entered does not exist. " & _
                        "Please enter a valid VATSIM Id to proceede with the application... "
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "myscript", "$('#modalalerts').modal({backdrop: 'static', keyboard: false});$('#modalalerts').modal('show');", True)
                    Exit Sub
                Else
                    ' A row with this VATSIM ID is reused: its callsign, name and email are
                    ' overwritten instead of a second row being added.
                    sqlstring = "SELECT ID FROM STATS WHERE VATID=@vatid"
                    Dim dtv As New DataTable
                    Dim daexv As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                    daexv.SelectCommand.Parameters.AddWithValue("@vatid", txtvatsimid.Text)
                    dtv.Clear()
                    Try
                        ' If the lookup or update throws, the exception is ignored and control
                        ' falls through to the insert path.
                        daexv.Fill(dtv)
                        If dtv.Rows.Count > 0 Then
                            sqlstring = "UPDATE STATS SET CALLSIGN=@callsign, FULLNAME=@fullname,EMAIL=@email " & _
                            "WHERE ID=@id"
                            Dim dt1 As New DataTable
                            Dim daex1 As New SqlClient.SqlDataAdapter(sqlstring, cnn)
                            daex1.SelectCommand.Parameters.AddWithValue("@callsign", "JALTETOR" & RequestCallsign)
                            daex1.SelectCommand.Parameters.AddWithValue("@fullname", txtfirstname.Text)
                            daex1.SelectCommand.Parameters.AddWithValue("@email", txtemail.Text)
                            daex1.SelectCommand.Parameters.AddWithValue("@id", dtv.Rows(0)("id").ToString)
                            dt1.Clear()
                            ' Fill runs the UPDATE through the adapter's select command; no rows
                            ' come back, and only the statement's side effect matters.
                            daex1.Fill(dt1)


                            lblmessage.Text = "Congratulation! Your application for a JALTETOR Callsign have been approved. Your call sign on TorveVia is <br/>" & _
                        "<strong>JALTETOR" & RequestCallsign & "</strong><br/>Your free to use this call sign for fly on the VATSIM Network and Identify yourself with other Members and Staff at torvevia.example. " & _
                        "While flying with your callsign on the VATSIM Netwrok remember to mantain the VATSIM code of conduct and professionality."

                            ' Jumps past the insert to the shared success steps, so a member that
                            ' was just updated is not inserted again.
                            GoTo Valkata
                        End If
                    Catch ex As Exception

                    End Try


                    ' The text is set now, but the label only becomes visible once the insert
                    ' succeeds and the shared success steps run.
                    lblmessage.Text = "Congratulation! Your application for a JALTETOR Callsign have been approved. Your call sign on TorveVia is <br/>" & _
                    "<strong>JALTETOR" & RequestCallsign & "</strong><br/>Your free to use this call sign for fly on the VATSIM Network and Identify yourself with other Members and Staff at torvevia.example. " & _
                    "While flying with your callsign on the VATSIM Netwrok remember to mantain the VATSIM code of conduct and professionality."

                    sqlstring = "insert into stats(CALLSIGN,FULLNAME,VATID,EMAIL,HRS_PILOT,HRS_ATC,DISCORD) " & _
                        "values(@callsign,@fullname,@vatid,@email,@hrspilot,@hrsatc,@discord)"
                    Dim cmd As New SqlClient.SqlCommand
                    Dim con As New SqlClient.SqlConnection(cnn)
                    ' A timeout of zero lets the insert wait without limit.
                    cmd.CommandTimeout = 0
                    cmd.CommandText = sqlstring
                    cmd.Connection = con
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("@callsign", "JALTETOR" & RequestCallsign)
                    cmd.Parameters.AddWithValue("@fullname", txtfirstname.Text)
                    cmd.Parameters.AddWithValue("@vatid", txtvatsimid.Text)
                    cmd.Parameters.AddWithValue("@email", txtemail.Text)
                    ' The binary If turns a Nothing token into an empty string before it is bound
                    ' as a parameter.
                    cmd.Parameters.AddWithValue("@hrspilot", If(pr.hrspilot, String.Empty))
                    cmd.Parameters.AddWithValue("@hrsatc", If(pr.hrsatc, String.Empty))
                    cmd.Parameters.AddWithValue("@discord", txtlastname.Text)

                    Try
                        con.Open()
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        btnclosedialog.CssClass = btnclosedialog.CssClass & " btn-danger"
                        btnclosedialog.Text = "Try Again"
                        ptextmodal.Text = "Your application could not be stored. Please try again later... "
                        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "myscript", "$('#modalalerts').modal({backdrop: 'static', keyboard: false});$('#modalalerts').modal('show');", True)
                        Exit Sub
                    Finally
                        ' Runs after success and after the failure exit alike, so the connection
                        ' is closed either way.
                        con.Close()
                    End Try

                End If
' Reached after a successful insert or by the jump from the update branch.
Valkata:
                lblmessage.Visible = True
                ' Mail goes out only after the row is written, and send errors are swallowed
                ' inside EmailTeamAndUser, so they do not undo the approval.
                EmailTeamAndUser(RequestCallsign)
                ' Hiding the button and disabling the inputs and toggle keeps the same page from
                ' being submitted a second time.
                btnrequest.Visible = False
                txtcallsign.Enabled = False
                txtemail.Enabled = False
                txtfirstname.Enabled = False
                txtvatsimid.Enabled = False
                lnkcheked.Enabled = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Closes the modal on the client and removes the backdrop and body class Bootstrap leaves
    ''' behind. It also strips every ' btn-danger' the error paths appended, so the class does not
    ''' pile up across attempts.
    ''' </summary>
    Private Sub btnclosedialog_Click(sender As Object, e As EventArgs) Handles btnclosedialog.Click
        Dim hidedialog = "$('#modalalerts').modal('hide');$('body').removeClass('modal-open');$('.modal-backdrop').remove();"
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "dialog", hidedialog, True)
        btnclosedialog.CssClass = btnclosedialog.CssClass.Replace(" btn-danger", "")
    End Sub

    ''' <summary>
    ''' Switches between random and manual callsign. When ' fa-toggle-off' is present it turns the
    ''' toggle on and empties and disables the box, so btnrequest_Click draws a random number;
    ''' otherwise it re-enables the box for manual entry. Option Compare Text makes the InStr test
    ''' ignore case.
    ''' </summary>
    Private Sub lnkcheked_Click(sender As Object, e As EventArgs) Handles lnkcheked.Click
        If InStr(lnkcheked.CssClass, " fa-toggle-off") > 0 Then
            lnkcheked.CssClass = lnkcheked.CssClass & " fa-toggle-on"
            lnkcheked.CssClass = lnkcheked.CssClass.Replace(" fa-toggle-off", "")
            txtcallsign.Text = String.Empty
            txtcallsign.Attributes("placeholder") = String.Empty
            txtcallsign.Enabled = False
        Else
            lnkcheked.CssClass = lnkcheked.CssClass & " fa-toggle-off"
            lnkcheked.CssClass = lnkcheked.CssClass.Replace(" fa-toggle-on", "")
            txtcallsign.Text = String.Empty
            txtcallsign.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the rating service answers and its body parses as a JSON object; as a
    ''' side effect it sets pr from the 'pilot' and 'atc' tokens, or to Nothing on any failure.
    ''' </summary>
    Private Function CheckVatsimIdExist(ByVal IDPilot As String) As Boolean
        Dim res = False
        Dim response As HttpWebResponse = Nothing
        Dim request As HttpWebRequest = Net.HttpWebRequest.Create(PilotRating.Replace("{PilotId}", IDPilot))

        Try
            ' GetResponse throws a WebException for error status codes such as 404, so an unknown
            ' ID lands in the Catch and yields False.
            response = request.GetResponse

            If IsNothing(response) Then
                pr = Nothing
                res = False
            Else
                Dim reader As StreamReader = New IO.StreamReader(response.GetResponseStream)
                Dim responseFromServer As String = reader.ReadToEnd
                ' The body is parsed once per token; a missing key gives Nothing for that token
                ' rather than an error.
                Dim pilotratinghrs As JToken = JObject.Parse(responseFromServer)("pilot")
                Dim atcratingshrs As JToken = JObject.Parse(responseFromServer)("atc")
                pr = New tpcrating With {.hrspilot = pilotratinghrs, .hrsatc = atcratingshrs}
                reader.Close()
                res = True
            End If

        Catch ex As Exception
            pr = Nothing
            res = False
        End Try
        Return res

    End Function


    ''' <summary>
    ''' Builds a notice with the applicant's details for the support inbox and a confirmation for
    ''' the applicant, blind-copied to support. Both are sent through an SmtpClient configured from
    ''' the application's mail settings; send errors are ignored and the function returns True
    ''' whenever it reaches its end.
    ''' </summary>
    Private Function EmailTeamAndUser(ByVal callsign As String)
        Dim msg As New MailMessage
        msg.IsBodyHtml = True
        msg.Subject = "TorveVia Callsign Created!"
        msg.From = New MailAddress("no-reply@torvevia.example", "TorveVia")
        With msg
            .To.Add(New MailAddress("support@torvevia.example"))
            .Body = "A New Callsign request has been automatically approved by <a href='https://www.torvevia.example'>torvevia.example</a><br/>"
            ' User-supplied values are HTML-encoded because both bodies are sent as HTML.
            .Body &= "Callsign Information<br/><br/>Callsign: <strong>JALTETOR" & WebUtility.HtmlEncode(callsign) & "</strong>"
            .Body &= "VATSIM ID: " & WebUtility.HtmlEncode(txtvatsimid.Text) & "<br/>"
            .Body &= "Discord ID: " & WebUtility.HtmlEncode(txtlastname.Text) & "<br/>"
            .Body &= "Full Name: " & WebUtility.HtmlEncode(txtfirstname.Text) & "<br/>"
            .Body &= "Email Address: " & WebUtility.HtmlEncode(txtemail.Text) & "<br/>"
        End With

        Dim msg1 As New MailMessage
        msg1.IsBodyHtml = True
        msg1.Subject = "TorveVia Callsign Approved!"
        msg1.From = New MailAddress("no-reply@torvevia.example", "TorveVia")
        With msg1
            ' The applicant address parses here because btnrequest_Click checked it with the same
            ' constructor before any write.
            .To.Add(New MailAddress(txtemail.Text))
            .Bcc.Add(New MailAddress("support@torvevia.example"))
            .Body = "Congratulations!<br/> Your callsign request has been approved by <a href='https://www.torvevia.example'>torvevia.example</a><br/>"
            .Body &= "Your callsign is <strong>JALTETOR" & WebUtility.HtmlEncode(callsign) & "</strong>"
        End With

        Dim Smtp_Server As New SmtpClient
        Try
            ' Both sends share one Try, so if the first throws the second is skipped.
            Smtp_Server.Send(msg)
            Smtp_Server.Send(msg1)
        Catch ex As Exception
        Finally
            ' Disposing releases the client's connection whether or not sending succeeded.
            Smtp_Server.Dispose()
        End Try

        Return True
    End Function

End Class
