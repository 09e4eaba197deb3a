Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The larger program's lab bills with their results.</summary>
    Public Class LabResultBLL

        ''' <summary>The patient's billed tests, with any result, billed on the days datFrom to datTo, whole days.</summary>
        Public Function GetLabResultsBillDetails(strPtNo As String, datFrom As Date, datTo As Date) As DataTable
            Return GetDataTable("SELECT b.pd_code, r.tsc_pdcodesub, b.bmd_date, b.bmd_coll, r.tsc_checked, r.tsc_result, r.tsn_result " &
                                "FROM lab_bill b LEFT JOIN lab_result r ON r.bmd_slno = b.bmd_slno " &
                                "WHERE b.pt_no = @ptno AND b.bmd_date::date BETWEEN @from AND @to ORDER BY b.bmd_date DESC",
                                New NpgsqlParameter("ptno", If(strPtNo, "")),
                                New NpgsqlParameter("from", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = datFrom.Date},
                                New NpgsqlParameter("to", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = datTo.Date})
        End Function

    End Class

End Namespace
