Imports Cylaza.Mediware.CAS.Domain
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The passport's set-up: its parameters under their groups, and each doctor's selection of doctors.</summary>
    Public Class SettingsBLL

        ''' <summary>
        ''' Rows are ordered by group serial and then parameter serial, so the parameters of one
        ''' group come together in that group's order, and each row repeats its group's description.
        ''' </summary>
        Public Function GetDiabeticPassportSettings() As DataTable
            Return GetDataTable("SELECT g.dgc_desc, p.dpn_slno, p.dpc_desc, p.pd_code, p.dpc_resulttype, p.dpc_vitalfield, p.dpc_fieldtype " &
                                "FROM dp_parameter p JOIN dp_group g ON g.dgn_slno = p.dgn_slno ORDER BY g.dgn_slno, p.dpn_slno")
        End Function

        ''' <summary>
        ''' A null strDoCode is sent as "", which matches only rows whose ddr_docode is empty.
        ''' </summary>
        Public Function GetDiabeticPassportDoctorSettings(strDoCode As String) As DataTable
            Return GetDataTable("SELECT do_code FROM dp_doctor WHERE ddr_docode = @docode ORDER BY do_code",
                                New NpgsqlParameter("docode", If(strDoCode, "")))
        End Function

        ''' <summary>Replaces the doctors that strDoCode selected by those of lstDetails.</summary>
        Public Function SaveDiabeticPassportDoctor(lstDetails As List(Of DiabeticPassportDetails), strDoCode As String) As Object
            Dim lstCommands As New List(Of NpgsqlCommand)
            ' The delete goes into the same list ahead of the inserts, so ExecuteInTransaction
            ' runs them together and a failing insert leaves the old selection in place.
            Dim cmd As New NpgsqlCommand("DELETE FROM dp_doctor WHERE ddr_docode = @docode")
            cmd.Parameters.AddWithValue("docode", strDoCode)
            lstCommands.Add(cmd)
            For Each objDetails As DiabeticPassportDetails In lstDetails
                ' Each doctor gets a new command with its own parameters; an empty lstDetails
                ' leaves only the delete, which clears strDoCode's selection.
                cmd = New NpgsqlCommand("INSERT INTO dp_doctor (ddr_docode, do_code) VALUES (@docode, @selected)")
                cmd.Parameters.AddWithValue("docode", strDoCode)
                cmd.Parameters.AddWithValue("selected", objDetails.DO_CODE)
                lstCommands.Add(cmd)
            Next
            Return ExecuteInTransaction(lstCommands)
        End Function

    End Class

End Namespace
