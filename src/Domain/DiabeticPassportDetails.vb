Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' One entry of the passport for a visit, as SaveDetails reads it from the page and
    ''' SettingsBLL / OpConsultBLL store it. DDN_SLNO 0 is a new entry; an unset DDD_DATEVALUE
    ''' (Date.MinValue) is stored as null.
    ''' </summary>
    Public Class DiabeticPassportDetails
        Public Property DPN_SLNO As Integer
        Public Property DDC_TEXTVALUE As String
        Public Property DDD_DATEVALUE As Date
        Public Property VSC_SLNO As String
        Public Property DO_CODE As String
        Public Property PT_NO As String
        Public Property DDN_SLNO As Integer
    End Class

End Namespace
