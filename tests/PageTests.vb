Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The page's jobs, over HTTP against the site that the start command serves.</summary>
Public Class PageTests

    ' Visits of P1: V3 by D1 today, V2 by D2 ten days ago, V1 by D1 forty days ago.
    Private Const Visits As String = "INSERT INTO op_visit VALUES ('V1', 'P1', 'D1', current_date - 40), ('V2', 'P1', 'D2', current_date - 10), ('V3', 'P1', 'D1', current_date);"

    ''' <summary>
    ''' Finds one parameter's grid row by its data-slno and returns the inner HTML of each cell
    ''' after the first, one for each visit column in header order; no such row gives an empty
    ''' array.
    ''' </summary>
    Private Shared Function Cell(strPage As String, intParameter As Integer) As String()
        Dim strRow As String = Regex.Match(strPage, "<tr data-slno='" & intParameter & "'>.*?</tr>", RegexOptions.Singleline).Value
        Return Regex.Matches(strRow, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)().Skip(1).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Joins each visit column header's text before the break with the doctor name after "Dr.", in
    ''' page order.
    ''' </summary>
    Private Shared Function Headers(strPage As String) As String()
        Return Regex.Matches(strPage, "<th nowrap class='tbldiabeticHead' style=''>([^<]*)<br />.*?>Dr\.([^<]*)</span>").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Sub Job1_GridShowsEachVisitsWindow()
        ' The lab bills get serials 1 to 4 in insert order, so the results attach to the 5-day
        ' HbA1c, the 12-day lipid profile and the 30-day HbA1c, while the 40-day microalbumin has
        ' none.
        ResetDatabase(Visits &
            "INSERT INTO lab_bill (pt_no, pd_code, bmd_date, bmd_coll) VALUES ('P1', 'HBA1C', current_date - 5, current_date - 5)," &
            "('P1', 'LIPID', current_date - 12, current_date - 12), ('P1', 'UMA', current_date - 40, NULL), ('P1', 'HBA1C', current_date - 30, current_date - 30);" &
            "INSERT INTO lab_result VALUES (1, 'HBA1C', 'Y', NULL, 7.2), (2, 'LIPID', 'J', 'normal', NULL), (4, 'HBA1C', 'N', NULL, 9.9);" &
            "INSERT INTO vitals (pt_no, vsd_date, sbp, dbp) VALUES ('P1', current_date - 10, 130, 85);" &
            "INSERT INTO dp_details (dpn_slno, vsc_slno, do_code, pt_no, ddc_textvalue, ddd_datevalue) VALUES (5, 'V2', 'D2', 'P1', 'less rice', NULL), (7, 'V3', 'D1', 'P1', 'Y', NULL);")
        Using client As HttpClient = SignedIn()
            Dim strPage As String = GetPage(client, "pt_no=P1&DoCode=D1&EditVisit=1")
            ' D1 has no selection, so all three of P1's visits are shown, newest first.
            Assert.Equal({DateText(0) & " Asha Rao", DateText(10) & " Ben Kim", DateText(40) & " Asha Rao"}, Headers(strPage))
            ' Only the 5-day HbA1c value shows, under today's visit; the 30-day one, checked N,
            ' shows under no visit.
            Assert.Equal({"7.2", "", ""}, Cell(strPage, 1))
            Dim strTick As String = "<span class='checkmark'><div class='checkmark_stem'></div><div class='checkmark_tick'></div></span>"
            ' The lipid profile, which has result type R, shows a tick instead of its text, under
            ' the visit ten days back.
            Assert.Equal({"", strTick, ""}, Cell(strPage, 2))
            ' The microalbumin has no result row, yet it ticks under the 40-day visit, where it
            ' was billed.
            Assert.Equal({"", "", strTick}, Cell(strPage, 3))
            ' The blood pressure row reads systolic/diastolic from the vitals of ten days back.
            Assert.Equal({"", "130/85", ""}, Cell(strPage, 4))
            ' The diet advice cells: V2's entry, saved by D2, comes out disabled for D1, while
            ' D1's own visit today stays editable.
            Dim arrDiet() As String = Cell(strPage, 5)
            Assert.Contains("value='less rice'", arrDiet(1))
            Assert.Contains("disabled='disabled'", arrDiet(1))
            Assert.DoesNotContain("disabled", arrDiet(0))
            ' The date parameter renders a read-only datepicker input.
            Assert.Contains("readonly class='clsdatepicker txtField'", Cell(strPage, 6)(0))
            ' The stored Y of the checkbox parameter renders as checked.
            Assert.Contains("checked='checked'", Cell(strPage, 7)(0))

            ' Entries go first because they reference the parameters; with no parameters left, the
            ' page shows the notice instead of a grid.
            Execute("DELETE FROM dp_details; DELETE FROM dp_parameter")
            Assert.Contains("<div class='cssNoContent'>Diabetic Settings Not Found.</div>", GetPage(client, "pt_no=P1&DoCode=D1"))
        End Using
    End Sub

    <Fact>
    Public Sub Job2_DoctorListIsCheckedPerSelection()
        ResetDatabase("INSERT INTO dp_doctor VALUES ('D1', 'D2')")
        Using client As HttpClient = SignedIn()
            ' Only H1's doctors are listed, so D3 of H2 is absent; D2 is checked because D1
            ' selected it, and the checkbox ids count from 1 in name order.
            Dim strDoctors As String = Regex.Match(GetPage(client, "pt_no=P1&DoCode=D1"), "<div id=""divDoctor"".*?</table>", RegexOptions.Singleline).Value
            Assert.Contains("class='ChkAll'", strDoctors)
            Assert.Contains("<td>Asha Rao</td>" & vbLf & "  <td><input type='checkbox' id='chkDoctor1' class='chkDoctor' data-docode='D1' />", strDoctors)
            Assert.Contains("<td>Ben Kim</td>" & vbLf & "  <td><input type='checkbox' id='chkDoctor2' checked='checked' class='chkDoctor' data-docode='D2' />", strDoctors)
            Assert.DoesNotContain("Cy Lee", strDoctors)
        End Using
    End Sub

    <Fact>
    Public Sub Job3_SaveDetailsInsertsThenUpdatesAndThePageShowsIt()
        ResetDatabase(Visits)
        ' Rows are split by "~" and fields by commas: parameter, field type, value, visit, doctor,
        ' patient and serial, where 0 inserts; the date uses the same day/month/year text that the
        ' page shows.
        Assert.Equal("Success", SaveDetails("5,T,less rice,V3,D1,P1,0~6,D,04/03/2027,V3,D1,P1,0~7,C,Y,V3,D1,P1,0"))
        Using client As HttpClient = SignedIn()
            Dim strPage As String = GetPage(client, "pt_no=P1&DoCode=D1")
            ' The three inserts got serials 1 to 3 in order, and each input carries its serial as
            ' data-ddnslno for the next save.
            Assert.Contains("value='less rice' data-ddnslno='1'", Cell(strPage, 5)(0))
            Assert.Contains("value='04/03/2027' data-ddnslno='2'", Cell(strPage, 6)(0))
            Assert.Contains("checked='checked'", Cell(strPage, 7)(0))

            ' Serials 1 and 2 make these rows updates of the entries just inserted.
            Assert.Equal("Success", SaveDetails("5,T,walks daily,V3,D1,P1,1~,6,D,,V3,D1,P1,2~"))
            strPage = GetPage(client, "pt_no=P1&DoCode=D1")
            Assert.Contains("value='walks daily' data-ddnslno='1'", Cell(strPage, 5)(0))
            Assert.Contains("value='' data-ddnslno='0'", Cell(strPage, 6)(0))
        End Using
    End Sub

    <Fact>
    Public Sub Job3_And7_BadInputAnswersErrorAndIsLogged()
        ResetDatabase(Visits)
        ' Deleting the log first means the assertions see only this test's lines; AddToLogFile
        ' creates the directory and the file again on append.
        File.Delete(LogFile)
        ' A row of three fields is too short, so the method answers the plain "Error" and logs the
        ' exception under its own name.
        Assert.Equal("Error", SaveDetails("5,T,no visit"))
        Assert.Contains("Method : SaveDetails , Exception: Index was outside the bounds of the array.", File.ReadAllText(LogFile))
        ' A paramData without DiabeticDetails also ends in "Error" and a log line.
        Assert.Equal("Error", CallPageMethod("SaveDoctorSettings", "{""paramData"":{},""docode"":""D1""}"))
        Assert.Contains("Method : SaveDoctorSettings , Exception:", File.ReadAllText(LogFile))
        ' A well-formed row with parameter 99 reaches the database, and the foreign-key message
        ' comes back as the answer in place of "Error".
        Assert.Contains("dp_details_dpn_slno_fkey", SaveDetails("99,T,x,V3,D1,P1,0"))
    End Sub

    <Fact>
    Public Sub Job4_SavedDoctorSelectionDecidesTheVisits()
        ResetDatabase(Visits)
        Assert.Equal("Success", CallPageMethod("SaveDoctorSettings", "{""paramData"":{""DiabeticDetails"":""D2""},""docode"":""D1""}"))
        Using client As HttpClient = SignedIn()
            ' D1's page now lists only the visits of the doctors it selected.
            Assert.Equal({DateText(10) & " Ben Kim"}, Headers(GetPage(client, "pt_no=P1&DoCode=D1")))
            ' D2 has no selection of its own, so it still sees all three visits.
            Assert.Equal(3, Headers(GetPage(client, "pt_no=P1&DoCode=D2")).Length)
            ' An empty DiabeticDetails clears D1's selection.
            Assert.Equal("Success", CallPageMethod("SaveDoctorSettings", "{""paramData"":{""DiabeticDetails"":""""},""docode"":""D1""}"))
            Assert.Equal({DateText(0) & " Asha Rao", DateText(40) & " Asha Rao"}, Headers(GetPage(client, "pt_no=P1&DoCode=D1&DrWise=Y")))
        End Using
    End Sub

    <Fact>
    Public Sub Job5_LoadPostbackRendersTheGridAgain()
        ResetDatabase(Visits)
        Using client As HttpClient = SignedIn()
            Dim strPage As String = GetPage(client, "pt_no=P1&DoCode=D1")
            ' The row is inserted after the first render, so only a fresh read on the postback can
            ' show it.
            Execute("INSERT INTO dp_details (dpn_slno, vsc_slno, do_code, pt_no, ddc_textvalue) VALUES (5, 'V3', 'D1', 'P1', 'saved since')")
            Dim dicForm As New Dictionary(Of String, String) From {{"__EVENTTARGET", "btnLoad"}, {"__EVENTARGUMENT", ""}}
            ' The postback carries the rendered view state and event validation fields back,
            ' decoded from their HTML attribute text, as a browser would post them.
            For Each strField As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
                dicForm(strField) = Net.WebUtility.HtmlDecode(Regex.Match(strPage, "id=""" & strField & """ value=""([^""]*)""").Groups(1).Value)
            Next
            Dim strReloaded As String = client.PostAsync("/EMR/DiabeticPassport.aspx?pt_no=P1&DoCode=D1", New FormUrlEncodedContent(dicForm)).Result.Content.ReadAsStringAsync().Result
            Assert.Contains("value='saved since'", Cell(strReloaded, 5)(0))
            ' The doctor list is built again on the postback as well.
            Assert.Contains("data-docode='D2'", Regex.Match(strReloaded, "<div id=""divDoctor"".*?</table>", RegexOptions.Singleline).Value)
        End Using
    End Sub

    <Fact>
    Public Sub Job6_NoSignedInHospitalShowsNoPatientData()
        ResetDatabase(Visits)
        File.Delete(LogFile)
        ' This client skipped sign-in, so its session holds no HoCode and CheckSession throws.
        Using client As New HttpClient With {.BaseAddress = New Uri(BaseUrl)}
            Dim strPage As String = GetPage(client, "pt_no=P1&DoCode=D1")
            ' GetPage still requires a 200 answer; the page holds no grid and no doctor name, and
            ' the exception is logged under Page_Load.
            Assert.DoesNotContain("tbldiabetic", strPage)
            Assert.DoesNotContain("Asha Rao", strPage)
        End Using
        Assert.Contains("Method : Page_Load , Exception: Session expired", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub Job8_QueryValuesSitInTheScriptAndEveryReferencedUrlIsServed()
        ResetDatabase(Visits)
        Using client As HttpClient = SignedIn()
            Dim strPage As String = GetPage(client, "pt_no=P%27s&DoCode=D1&TableExpand=Y&DrWise=Y&popup=Y")
            ' Each flag is written into the script as a quoted literal, and the expected text
            ' spells out the line ending that each block uses.
            Assert.Contains("if ('Y' == 'Y') {" & vbCrLf & "                SetDatatableExpand();", strPage)
            Assert.Contains("if ('Y' == 'Y') {" & vbCrLf & "                $("".clsDr"").hide();", strPage)
            Assert.Contains("if ('Y' == 'Y') {" & vbLf & "                // Opened as a popup", strPage)
            Assert.Contains("if ('Y' != 'Y') {" & vbLf & "                    SetDatatable();", strPage)
            Assert.Contains("if (e.which == 27 && 'Y' == 'Y') {", strPage)
            Assert.Contains("objField.attr('data-docode'), 'P\u0027s', objField.attr('data-ddnslno')]", strPage)
            Assert.Contains("docode: 'D1' });" & vbLf & "        }" & vbLf & "    </script>", strPage)
            Assert.Contains("<div class=""divGrid"">", strPage)
            Assert.Contains("<div class=""divFooter"">", strPage)

            ' Each src or href value without a "#" is resolved against the page's own path, as a
            ' browser resolves a relative link, and must answer with a success status.
            Dim pageUri As New Uri(client.BaseAddress, "/EMR/DiabeticPassport.aspx")
            For Each m As Match In Regex.Matches(strPage, "(?:src|href)=""([^""#]+)""")
                Dim strUrl As String = Net.WebUtility.HtmlDecode(m.Groups(1).Value)
                Assert.True(client.GetAsync(New Uri(pageUri, strUrl)).Result.IsSuccessStatusCode, strUrl)
            Next
        End Using
    End Sub

End Class
