Imports Cylaza.Mediware.CAS.Domain
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Outpatient visits and the passport entries saved against them.</summary>
    Public Class OpConsultBLL

        ''' <summary>
        ''' The patient's visits of the last intDays days, newest first. strDoCode "" gives every
        ''' doctor's visits; else strLab "Y" gives the visits with the doctors that strDoCode
        ''' selected, any other value strDoCode's own visits.
        ''' </summary>
        Public Function GetAllOpVisitsDetails(strPtNo As String, strDoCode As String, intDays As Integer, strLab As String) As DataTable
            Return GetDataTable("SELECT v.visit_date AS ""VisitDate"", d.doc_name AS ""Doctor"", v.vsc_slno AS ""VisitSlNo"", v.do_code AS ""DoCODE"" " &
                                "FROM op_visit v LEFT JOIN doctor d ON d.do_code = v.do_code " &
                                "WHERE v.pt_no = @ptno AND v.visit_date >= current_date - @days AND (@docode = '' " &
                                "OR (@lab = 'Y' AND v.do_code IN (SELECT do_code FROM dp_doctor WHERE ddr_docode = @docode)) " &
                                "OR (@lab <> 'Y' AND v.do_code = @docode)) ORDER BY v.visit_date DESC, v.vsc_slno DESC",
                                New NpgsqlParameter("ptno", If(strPtNo, "")), New NpgsqlParameter("days", intDays),
                                New NpgsqlParameter("docode", If(strDoCode, "")), New NpgsqlParameter("lab", If(strLab, "")))
        End Function

        ''' <summary>The patient's saved entries, newest first, of one visit, or of all when strVisitSlNo is "".</summary>
        Public Function GetDiabeticPassportDetails(strVisitSlNo As String, strPtNo As String) As DataTable
            Return GetDataTable("SELECT vsc_slno, dpn_slno, ddn_slno, ddc_textvalue, ddd_datevalue FROM dp_details " &
                                "WHERE pt_no = @ptno AND (@visit = '' OR vsc_slno = @visit) ORDER BY ddn_slno DESC",
                                New NpgsqlParameter("ptno", If(strPtNo, "")), New NpgsqlParameter("visit", If(strVisitSlNo, "")))
        End Function

        ''' <summary>
        ''' Inserts the entries whose DDN_SLNO is 0 and updates the others, in one transaction.
        ''' Each entry names its own visit, so intVisit is not needed here.
        ''' </summary>
        Public Function SaveDiabeticPassportDetails(lstDetails As List(Of DiabeticPassportDetails), intVisit As Integer) As Object
            Dim lstCommands As New List(Of NpgsqlCommand)
            For Each objDetails As DiabeticPassportDetails In lstDetails
                Dim cmd As NpgsqlCommand
                If objDetails.DDN_SLNO = 0 Then
                    cmd = New NpgsqlCommand("INSERT INTO dp_details (dpn_slno, vsc_slno, do_code, pt_no, ddc_textvalue, ddd_datevalue) " &
                                            "VALUES (@dpnslno, @visit, @docode, @ptno, @text, @date)")
                    cmd.Parameters.AddWithValue("dpnslno", objDetails.DPN_SLNO)
                    cmd.Parameters.AddWithValue("visit", objDetails.VSC_SLNO)
                    cmd.Parameters.AddWithValue("docode", objDetails.DO_CODE)
                    cmd.Parameters.AddWithValue("ptno", objDetails.PT_NO)
                Else
                    cmd = New NpgsqlCommand("UPDATE dp_details SET ddc_textvalue = @text, ddd_datevalue = @date WHERE ddn_slno = @ddnslno")
                    cmd.Parameters.AddWithValue("ddnslno", objDetails.DDN_SLNO)
                End If
                cmd.Parameters.AddWithValue("text", If(CObj(objDetails.DDC_TEXTVALUE), DBNull.Value))
                cmd.Parameters.Add("date", NpgsqlTypes.NpgsqlDbType.Date).Value = If(objDetails.DDD_DATEVALUE = Date.MinValue, DBNull.Value, CObj(objDetails.DDD_DATEVALUE))
                lstCommands.Add(cmd)
            Next
            Return ExecuteInTransaction(lstCommands)
        End Function

    End Class

End Namespace
