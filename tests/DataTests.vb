Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Xunit

''' <summary>The rules of the data classes that the page's jobs rest on, on rows inserted by hand.</summary>
Public Class DataTests

    ''' <summary>
    ''' Reads one column of each row as text, in row order, so a whole column can be compared with a
    ''' string array; DBNull gives "".
    ''' </summary>
    Private Shared Function Column(dt As DataTable, strName As String) As String()
        Return dt.AsEnumerable().Select(Function(dr) dr.Item(strName).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub VisitsFollowDaysDoctorAndLabFlagNewestFirst()
        ' P1 has visits 400, 40, 10 and 0 days back, and V5 belongs to P2, so it must never show;
        ' D1 has selected D2.
        ResetDatabase("INSERT INTO op_visit VALUES ('V1', 'P1', 'D1', current_date - 400), ('V2', 'P1', 'D1', current_date - 40)," &
                      "('V3', 'P1', 'D2', current_date - 10), ('V4', 'P1', 'D1', current_date), ('V5', 'P2', 'D1', current_date);" &
                      "INSERT INTO dp_doctor VALUES ('D1', 'D2')")
        Dim objOPT As New OpConsultBLL
        ' Doctor "" lets every doctor's visits through, and the 365-day window keeps V2 at 40 days
        ' but drops V1 at 400.
        Dim dtAll As DataTable = objOPT.GetAllOpVisitsDetails("P1", "", 365, "N")
        Assert.Equal({"V4", "V3", "V2"}, Column(dtAll, "VisitSlNo"))
        Assert.Equal({"Asha Rao", "Ben Kim", "Asha Rao"}, Column(dtAll, "Doctor"))
        ' Row 1 is V3, by D2, ten days back.
        Assert.Equal(Today.AddDays(-10), dtAll.Rows(1).Item("VisitDate"))
        Assert.Equal("D2", dtAll.Rows(1).Item("DoCODE"))
        ' A 500-day window brings V1 back in at the end, as the oldest.
        Assert.Equal({"V4", "V3", "V2", "V1"}, Column(objOPT.GetAllOpVisitsDetails("P1", "", 500, "N"), "VisitSlNo"))
        ' With flag "N", D1 gets only its own visits.
        Assert.Equal({"V4", "V2"}, Column(objOPT.GetAllOpVisitsDetails("P1", "D1", 365, "N"), "VisitSlNo"))
        ' With flag "Y", D1 gets the visits of the doctors it selected, here D2's V3 only, and its
        ' own visits drop out.
        Assert.Equal({"V3"}, Column(objOPT.GetAllOpVisitsDetails("P1", "D1", 365, "Y"), "VisitSlNo"))
    End Sub

    <Fact>
    Public Sub EntriesAreInsertedThenUpdatedAndAnUnsetDateIsNull()
        ResetDatabase()
        Dim objOPT As New OpConsultBLL
        Dim lstDetails As New List(Of DiabeticPassportDetails) From {
            New DiabeticPassportDetails With {.DPN_SLNO = 5, .DDC_TEXTVALUE = "less rice", .VSC_SLNO = "V1", .DO_CODE = "D1", .PT_NO = "P1"},
            New DiabeticPassportDetails With {.DPN_SLNO = 6, .DDD_DATEVALUE = #3/4/2027#, .VSC_SLNO = "V1", .DO_CODE = "D1", .PT_NO = "P1"},
            New DiabeticPassportDetails With {.DPN_SLNO = 6, .VSC_SLNO = "V2", .DO_CODE = "D1", .PT_NO = "P1"}}
        ' Each entry has DDN_SLNO 0 and so is inserted; the third sets no date, so Date.MinValue
        ' goes in as null.
        Assert.Equal(True, objOPT.SaveDiabeticPassportDetails(lstDetails, 0))
        Dim dtSaved As DataTable = objOPT.GetDiabeticPassportDetails("V1", "P1")
        ' Newest serial first puts parameter 6 before parameter 5; DataRow lookup falls back to a
        ' case-insensitive match, so the lowercase columns answer to these names.
        Assert.Equal({"6", "5"}, Column(dtSaved, "DPN_SLNO"))
        Assert.Equal(#3/4/2027#, dtSaved.Rows(0).Item("DDD_DATEVALUE"))
        Assert.Equal("less rice", dtSaved.Rows(1).Item("DDC_TEXTVALUE"))
        Assert.True(IsDBNull(objOPT.GetDiabeticPassportDetails("V2", "P1").Rows(0).Item("DDD_DATEVALUE")))

        lstDetails = New List(Of DiabeticPassportDetails) From {
            New DiabeticPassportDetails With {.DPN_SLNO = 5, .DDC_TEXTVALUE = "walks daily", .DDN_SLNO = dtSaved.Rows(1).Item("DDN_SLNO")}}
        Assert.Equal(True, objOPT.SaveDiabeticPassportDetails(lstDetails, 0))
        dtSaved = objOPT.GetDiabeticPassportDetails("", "P1")
        ' Still three rows across all of P1's visits, so the update added none.
        Assert.Equal(3, dtSaved.Rows.Count)
        Assert.Equal("walks daily", dtSaved.Select("DPN_SLNO = 5")(0).Item("DDC_TEXTVALUE"))

        ' One entry that the store refuses leaves the others of the save unwritten, and its message is the answer.
        lstDetails.Add(New DiabeticPassportDetails With {.DPN_SLNO = 99, .VSC_SLNO = "V1", .DO_CODE = "D1", .PT_NO = "P1"})
        ' Parameter 99 is not among the seven that ResetDatabase sets up.
        lstDetails(0).DDC_TEXTVALUE = "never stored"
        Assert.Contains("dp_details_dpn_slno_fkey", CStr(objOPT.SaveDiabeticPassportDetails(lstDetails, 0)))
        Assert.Equal("walks daily", objOPT.GetDiabeticPassportDetails("V1", "P1").Select("DPN_SLNO = 5")(0).Item("DDC_TEXTVALUE"))
    End Sub

    <Fact>
    Public Sub DoctorSelectionIsReplaced()
        ' D1 has selected D1 and D3, and D2 has selected D1.
        ResetDatabase("INSERT INTO dp_doctor VALUES ('D1', 'D1'), ('D1', 'D3'), ('D2', 'D1')")
        Dim objSettings As New SettingsBLL
        Dim lstDoctors As New List(Of DiabeticPassportDetails) From {New DiabeticPassportDetails With {.DO_CODE = "D2"}}
        ' Only D1's pairs are replaced, because the delete filters on ddr_docode, so D2's
        ' selection must come through unchanged.
        Assert.Equal(True, objSettings.SaveDiabeticPassportDoctor(lstDoctors, "D1"))
        Assert.Equal({"D2"}, Column(objSettings.GetDiabeticPassportDoctorSettings("D1"), "DO_CODE"))
        Assert.Equal({"D1"}, Column(objSettings.GetDiabeticPassportDoctorSettings("D2"), "DO_CODE"))
    End Sub

    <Fact>
    Public Sub LabRowsCoverWholeDays()
        ' With identities restarted, bill B gets serial 2, which the lab_result row joins to; A, C
        ' and D lie a minute or a midnight outside the window's two ends.
        ResetDatabase("INSERT INTO lab_bill (pt_no, pd_code, bmd_date, bmd_coll) VALUES " &
                      "('P1', 'A', current_date - 11 + time '23:59', NULL), ('P1', 'B', current_date - 10, current_date - 10 + time '08:00')," &
                      "('P1', 'C', current_date - 5 + time '23:59', NULL), ('P1', 'D', current_date - 4, NULL), ('P2', 'E', current_date - 5, NULL);" &
                      "INSERT INTO lab_result VALUES (2, 'B1', 'Y', NULL, 6.5)")
        ' Both times are dropped, so the window runs from day -10 to day -5 inclusive: B at
        ' midnight of the first day (before 15:00) and C at 23:59 of the last day (after 09:00)
        ' are kept, while A and D fall out.
        Dim dtLab As DataTable = New LabResultBLL().GetLabResultsBillDetails("P1", Today.AddDays(-10).AddHours(15), Today.AddDays(-5).AddHours(9))
        ' Newest bill first; E belongs to P2.
        Assert.Equal({"C", "B"}, Column(dtLab, "pd_code"))
        Assert.Equal("B1", dtLab.Rows(1).Item("tsc_pdcodesub"))
        Assert.Equal("Y", dtLab.Rows(1).Item("TSC_CHECKED"))
        Assert.Equal(6.5D, dtLab.Rows(1).Item("Tsn_Result"))
        Assert.Equal(Today.AddDays(-10).AddHours(8), dtLab.Rows(1).Item("bmd_coll"))
    End Sub

End Class
