' Signs users in and registers them against a _Users table that holds each username with a salted
' SHA-256 hash and its salt. To log in, logUser reads the stored salt, hashes the typed password
' followed by that salt, and counts rows matching name and hash. A count of exactly 1 sets the
' forms-authentication cookie and redirects. To register, InsertUser skips names that already
' exist, makes a new salt, and stores the hash and salt. HashString and GenerateSalt both go
' through EncrypString.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.Security

Public Class login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Connection string for every database call in this page.
    ''' </summary>
    Dim cnn As String = ConfigurationManager.AppSettings("cnx").ToString
    Dim PilotRating As String = ConfigurationManager.AppSettings("pilotratings").ToString
    Dim pr As tpcrating = Nothing


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If IsPostBack = False Then

        End If

    End Sub

    Private Sub btnlogin_Click(sender As Object, e As EventArgs) Handles btnlogin.Click

        Dim Success As Integer = 0

        Success = logUser(txtuser.Text, txtpassword.Text)

        ' Success is the matching row count, so zero rows and any count above one both leave the
        ' user on the page.
        If Success = 1 Then
            FormsAuthentication.SetAuthCookie(txtuser.Text, True)
            FormsAuthentication.RedirectFromLoginPage(txtuser.Text, True)
            Response.Redirect("PilotScores")

        End If

    End Sub

    Private Shared Function OpenSqlConn(cnx As SqlConnection) As Boolean

        Try

            cnx.Open()

        Catch ex As Exception

        End Try

        Return True

    End Function
    ''' <summary>
    ''' Example: password "abc" with stored salt "S" is checked as the hash of "abcS". If no row
    ''' matches the name, salt stays Nothing, the hash covers the password alone, and the count
    ''' query then finds no row.
    ''' </summary>
    Public Function logUser(user As String, pwd As String) As Integer
        Dim salt As String = Nothing
        Dim Success As Integer

        Using cnx As New SqlConnection(cnn)
            Dim strsql = "SELECT * from _Users where Username=@user"
            Dim cmdsql As New SqlCommand(strsql, cnx)
            cmdsql.Parameters.AddWithValue("@user", txtuser.Text)

            If OpenSqlConn(cnx) Then

                Dim reader As SqlDataReader = cmdsql.ExecuteReader()

                ' If several rows shared a name, the salt of the last row read would be used;
                ' InsertUser's duplicate check keeps names single.
                While reader.Read()
                    salt = reader("salt").ToString
                End While
                reader.Close()


                Dim hashedPwd As String = HashString($"{pwd}{salt}")
                Dim query As String = "SELECT count(*) FROM _USERS WHERE Username=@User and pwd=@pwd"
                Dim cmd As New SqlCommand(query, cnx)
                cmd.Parameters.AddWithValue("@User", user)
                cmd.Parameters.AddWithValue("@pwd", hashedPwd)

                Success = Convert.ToInt32(cmd.ExecuteScalar())

            End If

            cnx.Close()
        End Using
        Return Success

    End Function
    ''' <summary>
    ''' Returns True when at least one row has that username; it stays False if the count is zero or
    ''' the query does not run.
    ''' </summary>
    Public Function CheckDuplicateUser(username As String) As Boolean
        Dim Success As Boolean = False

        Using cnx As New SqlConnection(cnn)

            Dim cmd As New SqlCommand("SELECT Count(*) from _Users where Username=@User", cnx)
            cmd.Parameters.AddWithValue("@User", username)

            If OpenSqlConn(cnx) Then

                Dim count = Convert.ToInt32(cmd.ExecuteScalar())
                If count > 0 Then
                    Success = True
                Else
                    'user doesn't exist
                    Success = False
                End If
            End If

            cnx.Close()
        End Using

        Return Success
    End Function

    ''' <summary>
    ''' A duplicate name inserts nothing, with no message, and the method returns True either way.
    ''' The salt is stored in plain form next to the hash so that logUser can recompute it.
    ''' </summary>
    Public Function InsertUser(username As String, password As String)


        'Check for duplicate username
        If CheckDuplicateUser(username) Then

            'Duplicate user

        Else

            Dim salt As String = GenerateSalt()
            Dim hashedPwd As String = HashString($"{password}{salt}")

            Using cnx As New SqlConnection(cnn)

                Dim strsql = "insert into _users(Username,Pwd,salt) values(@user,@pwd,@salt)"
                Dim cmdsql As New SqlCommand(strsql, cnx)
                cmdsql.Parameters.AddWithValue("@user", username)
                cmdsql.Parameters.AddWithValue("@pwd", hashedPwd)
                cmdsql.Parameters.AddWithValue("@salt", salt)

                If OpenSqlConn(cnx) Then
                    cmdsql.ExecuteNonQuery()
                    cnx.Close()
                End If

            End Using

        End If
        Return True

    End Function

    Public Shared Function HashString(str As String) As String

        Return EncrypString(str)

    End Function
    ''' <summary>
    ''' A SHA-256 of a new GUID's text, so each salt is a 44-character Base64 string.
    ''' </summary>
    Public Shared Function GenerateSalt() As String

        Return EncrypString(Guid.NewGuid().ToString)

    End Function
    ''' <summary>
    ''' Encodes the text as ASCII, hashes it with SHA-256 into 32 bytes, and returns those as 44
    ''' Base64 characters.
    ''' </summary>
    Public Shared Function EncrypString(str As String) As String

        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(str)
        Dim hash() As Byte = System.Security.Cryptography.SHA256.Create().ComputeHash(bytes)
        Return Convert.ToBase64String(hash)

    End Function


    ''' <summary>
    ''' Registers with the same two text boxes used for login and gives no feedback on the result.
    ''' </summary>
    Private Sub btncreate_Click(sender As Object, e As EventArgs) Handles btncreate.Click

        InsertUser(txtuser.Text, txtpassword.Text)

    End Sub
End Class
