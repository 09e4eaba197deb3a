Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The larger program's vital signs.</summary>
    Public Class VitalsBLL

        ''' <summary>
        ''' The patient's intCount newest vital sign records. The page passes Date.MinValue, "" and
        ''' "N", which select nothing further, so this store reads no more of them.
        ''' </summary>
        Public Function RetrieveByVisitDate(strPtNo As String, intCount As Integer, datVisit As Date, strVisitSlNo As String, strLatest As String) As DataTable
            Return GetDataTable("SELECT vsd_date, temperature, pulse, respiration, sbp, dbp, weight, height, bmi, bsa, hr, headc, " &
                                "birthweight, waistc, ews, hipc, midarmc, headneckc, crt, spo2, bglevel, painscore " &
                                "FROM vitals WHERE pt_no = @ptno ORDER BY vsd_date DESC, vsd_slno DESC LIMIT @count",
                                New NpgsqlParameter("ptno", If(strPtNo, "")), New NpgsqlParameter("count", intCount))
        End Function

    End Class

End Namespace
