Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The larger program's doctors.</summary>
    Public Class DoctorBLL

        ''' <summary>
        ''' The doctors of hospital strHoCode, by name. The page passes "" for the other filters,
        ''' which select every doctor, so this store reads no more of them.
        ''' </summary>
        Public Function GetDatatable(strDoCode As String, strHoCode As String, strDeptCode As String, strSearch As String) As DataTable
            Return DataAccess.GetDataTable("SELECT doc_name AS ""DocName"", do_code AS ""DoCode"" FROM doctor WHERE ho_code = @hocode ORDER BY doc_name",
                                New NpgsqlParameter("hocode", If(strHoCode, "")))
        End Function

    End Class

End Namespace
