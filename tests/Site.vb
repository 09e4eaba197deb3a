Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Npgsql
Imports Xunit

' The tests share one database and one site, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The database and the site that the start command serves, as the tests reach them.</summary>
Friend Module Site

    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Public ReadOnly LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../src/App_Data/error.log")

    ''' <summary>
    ''' Empties every table, then sets up two doctors of the signed-in hospital H1 and one of H2,
    ''' and one passport parameter of each kind (DPN_SLNO 1 to 7), then runs strSql.
    ''' </summary>
    Sub ResetDatabase(Optional strSql As String = "")
        Execute("TRUNCATE dp_details, dp_doctor, dp_parameter, dp_group, doctor, op_visit, lab_result, lab_bill, vitals RESTART IDENTITY CASCADE;" &
                "INSERT INTO doctor VALUES ('D1', 'Asha Rao', 'H1'), ('D2', 'Ben Kim', 'H1'), ('D3', 'Cy Lee', 'H2');" &
                "INSERT INTO dp_group (dgc_desc) VALUES ('Investigations'), ('Care');" &
                "INSERT INTO dp_parameter (dgn_slno, dpc_desc, pd_code, dpc_resulttype, dpc_vitalfield, dpc_fieldtype) VALUES " &
                "(1, 'HbA1c', 'HBA1C', 'V', NULL, NULL), (1, 'Lipid profile', 'LIPID', 'R', NULL, NULL), (1, 'Microalbumin', 'UMA', 'B', NULL, NULL)," &
                "(1, 'Blood pressure', NULL, 'V', 'SBP', NULL), (2, 'Diet advice', NULL, NULL, NULL, 'T'), (2, 'Eye review', NULL, NULL, NULL, 'D')," &
                "(2, 'Foot check', NULL, NULL, NULL, 'C');" & strSql)
    End Sub

    Sub Execute(strSql As String)
        Using con As New NpgsqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Passport").ConnectionString),
              cmd As New NpgsqlCommand(strSql, con)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A client signed in through the sign-in stand-in, whose session holds hospital H1.</summary>
    Function SignedIn() As HttpClient
        Dim client As New HttpClient With {.BaseAddress = New Uri(BaseUrl)}
        client.GetAsync("/SignIn.aspx?ReturnUrl=/").Result.Dispose()
        Return client
    End Function

    Function GetPage(client As HttpClient, strQuery As String) As String
        Dim response As HttpResponseMessage = client.GetAsync("/EMR/DiabeticPassport.aspx?" & strQuery).Result
        Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Calls a page method as the page's script does and returns its answer.</summary>
    Function CallPageMethod(strMethod As String, strJson As String) As String
        Using client As New HttpClient(), content As New StringContent(strJson, Encoding.UTF8, "application/json")
            Dim strBody As String = client.PostAsync(BaseUrl & "/EMR/DiabeticPassport.aspx/" & strMethod, content).Result.Content.ReadAsStringAsync().Result
            Return Text.RegularExpressions.Regex.Match(strBody, "^\{""d"":""(.*)""\}$").Groups(1).Value
        End Using
    End Function

    Function SaveDetails(strRows As String) As String
        Return CallPageMethod("SaveDetails", "{""paramData"":{""DiabeticDetails"":""" & strRows & """}}")
    End Function

    Function DateText(intDaysAgo As Integer) As String
        Return Today.AddDays(-intDaysAgo).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
