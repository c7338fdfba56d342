' On first load, downloads the live pilot JSON from the base address in the "vatsimdata" app
' setting and looks for the pilot with callsign "DAL2163". That pilot's fields go into a
' GenMapData object, and its position, aircraft type and a coarse heading are copied into hidden
' fields, along with fixed departure and arrival endpoints for the client-side map. Any failure
' while fetching or parsing is absorbed, so the page still renders with whatever the hidden fields
' already held.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports System.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Partial Public Class FMap
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Postbacks skip the fetch, so the hidden fields keep what the first render sent.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If (Not IsPostBack) Then

            TestearValores()

        End If
    End Sub

    ''' <summary>
    ''' Returns True on every path, even after a caught exception, so the result says nothing about
    ''' success.
    ''' </summary>
    Private Function TestearValores()
        ' The setting must end with a slash, because the path is appended directly.
        Dim strURL_web_Data = ConfigurationManager.AppSettings("vatsimdata") & "v3/vatsim-data.json"
        Dim resp As HttpWebResponse = Nothing
        Dim req_web_Data As HttpWebRequest = WebRequest.Create(strURL_web_Data)

        Dim streamReader As StreamReader
        Dim responseData As String

        Try
            resp = req_web_Data.GetResponse()
            If Not IsNothing(resp) Then
                streamReader = New StreamReader(resp.GetResponseStream)
                responseData = streamReader.ReadToEnd()
                streamReader.Close()
                'Obtener valores vivos
                'Cuantos items
                Dim x_cuenta As Integer = (System.Linq.Enumerable.Count(JObject.Parse(responseData)("pilots")) - 1)
                ' x_cuenta is the last index: 50 pilots gives 49, and an empty array gives -1, so
                ' the loop runs zero times. A missing "pilots" key makes Count throw, which ends
                ' in the Catch.
                Dim x As Integer = 0
                While x <= x_cuenta
                    Dim p_vuelo As New GenMapData


                    'Obtiene la posición de los pilotos
                    If JObject.Parse(responseData)("pilots")(x)("callsign") = "DAL2163" Then
                        With p_vuelo
                            .Nm = JObject.Parse(responseData)("pilots")(x)("name")
                            .CID = JObject.Parse(responseData)("pilots")(x)("cid")
                            .latitud = JObject.Parse(responseData)("pilots")(x)("latitude")
                            .longitud = JObject.Parse(responseData)("pilots")(x)("longitude")
                            .altitude = JObject.Parse(responseData)("pilots")(x)("altitude")
                            .speed = JObject.Parse(responseData)("pilots")(x)("groundspeed")
                            .squack = JObject.Parse(responseData)("pilots")(x)("transponder")
                            .heading = JObject.Parse(responseData)("pilots")(x)("heading")

                            'Flight plan
                            .Callsign = JObject.Parse(responseData)("pilots")(x)("callsign")
                            ' A pilot without a flight plan makes this indexing throw, and the
                            ' Catch absorbs it before any hidden field below is set.
                            .fplan_rule = JObject.Parse(responseData)("pilots")(x)("flight_plan")("flight_rules")
                            .departure = JObject.Parse(responseData)("pilots")(x)("flight_plan")("departure")
                            .arrival = JObject.Parse(responseData)("pilots")(x)("flight_plan")("arrival")
                            .alternate = JObject.Parse(responseData)("pilots")(x)("flight_plan")("alternate")
                            .fplan_aircraft = JObject.Parse(responseData)("pilots")(x)("flight_plan")("aircraft")
                            .fplan_aircraftshort = JObject.Parse(responseData)("pilots")(x)("flight_plan")("aircraft_short")
                            .fplan_faa = JObject.Parse(responseData)("pilots")(x)("flight_plan")("aircraft_faa")
                            .plan_altitude = JObject.Parse(responseData)("pilots")(x)("flight_plan")("altitude")
                            .plan_route = JObject.Parse(responseData)("pilots")(x)("flight_plan")("route")
                            .remarks = JObject.Parse(responseData)("pilots")(x)("flight_plan")("remarks")

                            ' These endpoints are fixed and do not come from .departure or
                            ' .arrival. Numbers are written with a dot as the decimal separator,
                            ' whatever the current culture.
                            frommylat.Value = "37.62"
                            frommylong.Value = "-122.37"
                            frommylbl.Value = "KSFO"

                            tomylat.Value = "28.43"
                            tomylong.Value = "-81.31"
                            tolbl.Value = "KMCO"

                            ' Invariant culture keeps a dot as the decimal separator, for example
                            ' 37.62 rather than 37,62, so client script can parse it.
                            plane_latitud.Value = .latitud.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            plane_longitud.Value = .longitud.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            plane_info.Value = .fplan_aircraftshort
                            ' Snaps the heading up to a quadrant boundary: 45 gives 90, 135 gives
                            ' 180 and 200 gives 270, while anything above 270 or below 0, such as
                            ' 300, gives 0.
                            Select Case p_vuelo.heading
                                Case 0 To 90
                                    plane_hdg.Value = 90
                                Case 91 To 180
                                    plane_hdg.Value = 180
                                Case 181 To 270
                                    plane_hdg.Value = 270
                                Case Else
                                    plane_hdg.Value = 0
                            End Select

                        End With

                    End If
                    x = x + 1
                End While

            End If
        Catch ex As Exception

        Finally
            ' Runs even after an exception, so the response is released whether or not reading
            ' succeeded.
            If Not IsNothing(resp) Then resp.Close()
        End Try

        Return True
    End Function


    'Agrega pines al arreglo del mapa

    Private Function PonPines()
        ' Places one pin at fixed coordinates by calling the client function putbranchzips on the
        ' map variable mapa.
        Dim myScript As String = "putbranchzips(mapa,37.62,-122.37,'KSFO');"
        ' Registering again with the key "mp_1" and this page type in the same request adds the
        ' script only once.
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "mp_1", myScript, True)
        Return True
    End Function
End Class

''' <summary>
''' Plain holder for one pilot's values. Assignments from JSON tokens go through JToken's
''' conversions, so a value that cannot convert to Double or Integer throws.
''' </summary>
Public Class GenMapData
    Public CID As String
    Public Nm As String
    Public Callsign As String
    Public latitud As Double
    Public longitud As Double
    Public altitude As Integer
    Public speed As Integer
    Public squack As Integer
    Public heading As Integer
    Public fplan_rule As String
    Public fplan_aircraft As String
    Public fplan_faa As String
    Public fplan_aircraftshort As String
    Public departure As String
    Public arrival As String
    Public alternate As String
    Public plan_altitude As String
    Public plan_speed As String
    Public plan_route As String
    Public remarks As String
End Class
