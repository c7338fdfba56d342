Imports System.IO
Imports System.Net
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data
Imports Newtonsoft
Public Class VatAuthentication
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The connection string is read once per page instance and shared by the SELECT, INSERT and
    ''' UPDATE in VatsimLinked.
    ''' </summary>
    Dim cnn As String = ConfigurationManager.AppSettings("cnx").ToString
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Runs only when the OAuth server has redirected back with a code and the session
            ' still holds the DiscordId that SendAuthentication stored; otherwise the page does
            ' nothing.
            If IsNothing(Request.QueryString("code")) = False And IsNothing(Session("DiscordId")) = False Then
                VatsimLinked(Session("DiscordId"))
            End If

        End If
    End Sub
    ''' <summary>
    ''' Completes the authorization-code exchange and links the two accounts. It posts the code to
    ''' the token endpoint, uses the access token to fetch the user's profile, then makes sure a
    ''' STATS row exists for the returned cid and updates that row. Exceptions raised inside the Try
    ''' are kept only as a message in errormsg.
    ''' </summary>
    Private Function VatsimLinked(ByVal DisId As String)
        Dim errormsg As String = Nothing
        Dim response As System.Net.HttpWebResponse = Nothing

        Dim resp As HttpWebResponse = Nothing
        Dim sr As StreamReader
        Dim jsonresponse As String

        Dim rqBuilder As String
        rqBuilder = "grant_type=authorization_code"
        rqBuilder = rqBuilder & "&client_id=YOUR_CLIENT_ID"
        rqBuilder = rqBuilder & "&client_secret=YOUR_CLIENT_SECRET"
        ' Built from the same siteurl setting plus VatAuthentication as in SendAuthentication,
        ' because OAuth requires the redirect_uri in the token request to match the one used at
        ' authorization.
        rqBuilder = rqBuilder & "&redirect_uri=" & ConfigurationManager.AppSettings("siteurl") & "VatAuthentication"
        rqBuilder = rqBuilder & "&code=" & Request.QueryString("code")

        Dim wr As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimauth") & "oauth/token")
        wr.Method = "POST"
        wr.ContentType = "application/x-www-form-urlencoded"
        ' The form body is written and the stream closed before GetResponse sends the request.
        ' This part lies outside the Try, so a failure here propagates to Page_Load.
        Dim sw As StreamWriter = New StreamWriter(wr.GetRequestStream)
        sw.Write(rqBuilder)
        sw.Close()


        Try

            resp = wr.GetResponse()
            If IsNothing(resp) Then
                errormsg = Nothing
            Else
                sr = New StreamReader(resp.GetResponseStream())
                jsonresponse = sr.ReadToEnd()
                sr.Close()
                wr.GetResponse.Close()
                Dim jsonobj As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonresponse)
                ' The access token is used both as the Bearer credential for the profile request
                ' and as the value stored in the TKN column.
                Dim token As String = CType(jsonobj.Item("access_token"), String)

                Dim request As HttpWebRequest = WebRequest.Create(ConfigurationManager.AppSettings("vatsimauth") & "api/user")
                request.Method = "GET"
                request.ContentType = "application/x-www-form-urlencoded"
                request.Accept = "application/json"
                request.Headers.Add("Authorization", "Bearer " & token)
                response = request.GetResponse()

                sr = New StreamReader(response.GetResponseStream())

                Dim info = sr.ReadToEnd()

                sr.Close()

                request.GetResponse().Close()

                Dim jsonobj1 As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(info)
                ' The profile is read from data.cid, data.personal and
                ' data.vatsim.rating/pilotrating. If an intermediate object is missing, the
                ' indexer chain throws, and the outer Catch records that error.
                Dim cid As String = CType(jsonobj1.Item("data")("cid"), String)
                Dim nombre As String = CType(jsonobj1.Item("data")("personal")("name_full"), String)
                Dim email As String = CType(jsonobj1.Item("data")("personal")("email"), String)

                ' Values are converted to text, so a numeric rating id of 5 is stored as "5".
                Dim ratingId = CType(jsonobj1.Item("data")("vatsim")("rating")("id"), String)
                Dim ratingLong = CType(jsonobj1.Item("data")("vatsim")("rating")("long"), String)
                Dim ratingShort = CType(jsonobj1.Item("data")("vatsim")("rating")("short"), String)
                Dim pilotratingId = CType(jsonobj1.Item("data")("vatsim")("pilotrating")("id"), String)
                Dim pilotratingLong = CType(jsonobj1.Item("data")("vatsim")("pilotrating")("long"), String)
                Dim pilotratingShort = CType(jsonobj1.Item("data")("vatsim")("pilotrating")("short"), String)
                Dim VatSearchDsCID As String = String.Empty
                VatSearchDsCID = "SELECT ID FROM STATS WHERE VATID=@VatId"
                Dim dtvatsearchDsCID As System.Data.DataTable = New System.Data.DataTable
                Dim dtAdapterVatSearchDsCID As SqlDataAdapter = New SqlDataAdapter(VatSearchDsCID, cnn)
                dtAdapterVatSearchDsCID.SelectCommand.Parameters.AddWithValue("@VatId", If(cid, String.Empty))
                dtvatsearchDsCID.Clear()
                Try
                    dtAdapterVatSearchDsCID.Fill(dtvatsearchDsCID)

                    ' When no row exists for this cid yet, one is inserted first so that the
                    ' UPDATE below always has a row to change. A cid that is already linked keeps
                    ' its row and takes the new DiscordId, so linking again moves the cid to
                    ' whichever DiscordId signed in last.
                    If dtvatsearchDsCID.Rows.Count <= 0 Then

                        'INSERT VALUE
                        VatSearchDsCID = "INSERT INTO STATS(DISCORD_ID,VATID) values(@DiscordId,@VatId)"
                        Dim dtvatInsert As System.Data.DataTable = New System.Data.DataTable
                        Dim dtAdapterInsert As SqlDataAdapter = New SqlDataAdapter(VatSearchDsCID, cnn)
                        dtAdapterInsert.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DisId, String.Empty))
                        dtAdapterInsert.SelectCommand.Parameters.AddWithValue("@VatId", If(cid, String.Empty))
                        dtvatInsert.Clear()
                        ' Fill runs the INSERT through the SelectCommand and leaves the table
                        ' empty.
                        dtAdapterInsert.Fill(dtvatInsert)
                        'INSERT VALUE
                    End If

                    ' Runs for both new and existing rows, overwriting every listed column with
                    ' the latest profile values, the authorization code and the token.
                    VatSearchDsCID = "UPDATE STATS SET DISCORD_ID=@DiscordId,VATRAT_ID=@RatingId,VATRAT_LONG=@RatingLong, VATRAT_SHORT=@RatingShort,PILOTRAT_ID=@PilotRatingId,PILOTRAT_LONG=@PilotRatingLong, PILOTRAT_SHORT=@PilotRatingShort,CODE=@Code,TKN=@Token WHERE VATID=@VatId"
                    Dim dtvatupdate As System.Data.DataTable = New System.Data.DataTable
                    Dim dtAdapterUpdate As SqlDataAdapter = New SqlDataAdapter(VatSearchDsCID, cnn)
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@DiscordId", If(DisId, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@RatingId", If(ratingId, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@RatingLong", If(ratingLong, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@RatingShort", If(ratingShort, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@PilotRatingId", If(pilotratingId, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@PilotRatingLong", If(pilotratingLong, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@PilotRatingShort", If(pilotratingShort, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@Code", If(Me.Request.QueryString("code"), String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@Token", If(token, String.Empty))
                    dtAdapterUpdate.SelectCommand.Parameters.AddWithValue("@VatId", If(cid, String.Empty))
                    dtvatupdate.Clear()
                    ' Failures in the UPDATE, in the lookup or INSERT, and in the HTTP and JSON
                    ' steps are caught at successively outer levels, and each keeps only its
                    ' message in errormsg.
                    Try
                        dtAdapterUpdate.Fill(dtvatupdate)

                    Catch x As Exception
                        errormsg = x.Message
                    End Try

                Catch ex As Exception
                    errormsg = ex.Message
                End Try

            End If
        Catch xd As Exception
            errormsg = xd.Message
        Finally
            ' Closes both responses even when a step in between threw.
            If Not IsNothing(resp) Then resp.Close()
            If Not IsNothing(response) Then response.Close()
        End Try

        If IsNothing(errormsg) = True Then
        End If
        Return True
    End Function

End Class
