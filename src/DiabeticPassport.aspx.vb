Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.Services
Imports System.Web.Script.Serialization

Partial Public Class EMR_DiabeticPassport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request but builds the two grids only on the first GET; postbacks triggered by
    ''' btnLoad rebuild them in btnLoad_ServerClick, so the page never renders the grids twice in
    ''' one request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objFun As New GenFunction
        Try
            ' The session check comes first, so neither grid is built for a request that fails it.
            ' Any exception it raises is caught below and only logged.
            objFun.CheckSession()
            If IsPostBack = False Then
                LoadDiabeticPassport()
                LoadDoctors()
            End If
        Catch ex As Exception
            ' Errors are logged with the method name and the raw URL, then swallowed, so the page
            ' still renders with whatever markup was set before the failure.
            objFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds the passport grid as one HTML string. There is one column per outpatient visit,
    ''' headed by date and doctor, and one row per configured parameter. Each cell is filled from
    ''' lab results, vitals or saved passport entries inside a date window tied to that visit. The
    ''' result goes into divDetails. All inputs come from Request, which in ASP.NET searches query
    ''' string, form, cookies and server variables in that order, so a postback form field can
    ''' supply them too.
    ''' </summary>
    Public Sub LoadDiabeticPassport()
        Dim objFun As New GenFunction
        Try
            Dim strDetails As New Text.StringBuilder
            Dim dtDiabeticDetails As New DataTable
            Dim dtOpDetails As New DataTable
            Dim objSettings As New SettingsBLL
            Dim objOPT As New OpConsultBLL
            Dim objLabRes As New LabResultBLL
            Dim objVit As New VitalsBLL
            ' Parameter rows come back grouped by DGC_DESC. The group header logic below only
            ' works if rows of one group are consecutive.
            dtDiabeticDetails = objSettings.GetDiabeticPassportSettings()
            Dim strGroup As String = ""
            Dim dtViewLab As New DataTable
            Dim dtViewvitals As New DataTable
            Dim dtViewSavedDiabetic As New DataTable
            ' Default look-back for visits. VisitPeriod overrides it through Val, so a non-numeric
            ' value yields 0.
            Dim intVisitPeriod As Integer = 365 'for a year
            Dim strHistVisitSlno As String = ""
            Dim strDisable As String = ""
            ' Number of leading visit columns, counted from the first column, whose input fields
            ' stay editable. EditVisit overrides it, again through Val.
            Dim intEditVisitPeriod As Integer = 2
            Dim intCount As Integer = 0
            Dim dtdrSettings As New DataTable
            Dim strLab As String = "N"
            ' The doctor code passed to the visit query comes from DoCode when DrWise is Y. It is
            ' also set whenever doctor settings exist for that code, and in that case strLab
            ' becomes Y as well.
            If Request("DrWise") = "Y" Then
                strHistVisitSlno = Request("DoCode")
            End If
            If Len(Request("VisitPeriod")) > 0 Then
                intVisitPeriod = Val(Request("VisitPeriod"))
            End If
            If Len(Request("EditVisit")) > 0 Then
                intEditVisitPeriod = Val(Request("EditVisit"))
            End If
            dtdrSettings = objSettings.GetDiabeticPassportDoctorSettings(Request("DoCode"))
            If dtdrSettings.Rows.Count > 0 Then
                strHistVisitSlno = Request("DoCode")
                strLab = "Y"
            End If
            ' Without any parameter settings no table is produced and only the "not found" message
            ' is shown.
            If dtDiabeticDetails.Rows.Count > 0 Then
                'get op details
                dtOpDetails = objOPT.GetAllOpVisitsDetails(Request("pt_no"), strHistVisitSlno, intVisitPeriod, strLab)
                ' All previously saved passport values for the patient are loaded once. Each input
                ' cell then looks its value up by visit and parameter number instead of querying
                ' per cell.
                dtViewSavedDiabetic = objOPT.GetDiabeticPassportDetails("", Request("pt_no"))
                'get lab test details
                If dtOpDetails.Rows.Count > 0 Then
                    ' Lab results are fetched for the span between the last visit row's date and
                    ' the first row's date. The per-cell windows below assume the rows run from
                    ' newest to oldest.
                    dtViewLab = objLabRes.GetLabResultsBillDetails(Request("pt_no"), dtOpDetails.Rows(dtOpDetails.Rows.Count - 1).Item("VisitDate"), dtOpDetails.Rows(0).Item("VisitDate"))
                    dtViewvitals = objVit.RetrieveByVisitDate(Request("pt_no"), 10, Date.MinValue, "", "N")
                End If
                strDetails.AppendLine("<table id='tbldiabetic' border='1' rules='All' class='FS12 TableDataHover' cellspacing='0' cellpadding='5' style='width:100%'>")
                strDetails.AppendLine("<thead>")
                strDetails.AppendLine(" <tr>")
                strDetails.AppendLine("  <th style='width:20%;text-align:left;' class='tbldiabeticHead'>Date</th>")
                ' One header cell per visit. Only the doctor name is HTML-encoded here.
                For Each dr As DataRow In dtOpDetails.Rows
                    Dim strDoctorName As String = System.Web.HttpUtility.HtmlEncode(dr.Item("Doctor").ToString())
                    strDetails.AppendLine("  <th nowrap class='tbldiabeticHead' style=''>" & objFun.GetDateString(dr.Item("VisitDate"), "dd/MM/yyyy") & "<br /><span class='spnPatientName clsDr' style='max-width:150px;' title='Dr." & strDoctorName & "'>Dr." & strDoctorName & "</span></th>")
                Next
                strDetails.AppendLine(" </tr>")
                strDetails.AppendLine("</thead>")
                strDetails.AppendLine("<tbody>")
                ' Counter for group headers, used to emit DiabeticGroup1, DiabeticGroup2 and so on
                ' as CSS classes.
                Dim sgroup As Integer = 0
                For Each drDetails As DataRow In dtDiabeticDetails.Rows
                    strDisable = ""
                    ' A header row is emitted only when the group text changes from the previous
                    ' parameter row. strGroup starts empty, so the first parameter row always
                    ' opens a group.
                    If strGroup <> drDetails.Item("DGC_DESC") Then
                        sgroup = sgroup + 1
                        strDetails.AppendLine(" <tr>")
                        ' The header row carries one cell spanning Count+1 columns plus Count
                        ' hidden cells. Every row therefore has the same number of td elements as
                        ' the header has th elements.
                        strDetails.AppendLine("  <td colspan='" & dtOpDetails.Rows.Count + 1 & "'><div class='DiabeticGroup DiabeticGroup" & sgroup & "'>" & drDetails.Item("DGC_DESC").ToString() & "<div></td>")
                        For intOp As Integer = 0 To dtOpDetails.Rows.Count - 1
                            strDetails.AppendLine("  <td style='display:none;'></span></td>")
                        Next
                        strDetails.AppendLine(" </tr>")
                    End If
                    ' data-slno holds the parameter number (DPN_SLNO) that saved entries and
                    ' inputs are keyed on.
                    strDetails.AppendLine(" <tr data-slno='" & drDetails.Item("DPN_SLNO").ToString() & "'>")
                    strDetails.AppendLine("  <td>" & drDetails.Item("DPC_DESC").ToString() & "</td>")
                    ' intCount tracks the visit column index within this parameter row. It drives
                    ' both the edit cut-off and the choice of date window.
                    intCount = 0
                    For Each drOp As DataRow In dtOpDetails.Rows
                        ' strDisable is reset only per parameter row, so once the cut-off is
                        ' reached every later column in the row stays disabled. With the default
                        ' of 2, columns 0 and 1 are editable and column 2 onward are not.
                        If intCount >= intEditVisitPeriod Then
                            strDisable = "disabled='disabled'"
                        End If
                        Dim strPalDate As String = ""
                        Dim blnIsBetweenDate As Boolean = False
                        Dim datFrom As DateTime
                        Dim datTo As DateTime
                        ' Each cell's window ends at 11:59:59 PM on its own visit day. For a
                        ' middle column it starts the day after the next older visit. For example,
                        ' with visits on 20/03, 10/03 and 01/03, column 1 covers 02/03 through
                        ' 10/03.
                        If intCount > 0 Then

                            ' On the last, oldest column there is no older visit. intCount is
                            ' stepped back so Rows(intCount + 1) is the column's own row, and the
                            ' window becomes that single day.
                            If intCount >= dtOpDetails.Rows.Count - 1 Then
                                intCount = intCount - 1
                                blnIsBetweenDate = True
                            End If
                            strPalDate = objFun.GetDateString(dtOpDetails.Rows(intCount + 1).Item("VisitDate"), "dd/MM/yyyy") & " 00:00:00 AM"
                            objFun.ConvertToDate(strPalDate, datFrom, "dd/MM/yyyy hh:mm:ss tt")
                            ' The extra day keeps a result dated on the older visit's day from
                            ' being counted in both that column and this one.
                            If blnIsBetweenDate = False Then
                                datFrom = datFrom.AddDays(1)
                            End If
                        Else
                            ' First, newest column: the start is this visit's date shifted by the
                            ' day difference to the second row, plus one. With 20/03 and 10/03 the
                            ' difference is -10, plus 1 gives -9, so the window starts 11/03.
                            strPalDate = objFun.GetDateString(drOp.Item("VisitDate"), "dd/MM/yyyy") & " 00:00:00 AM"
                            objFun.ConvertToDate(strPalDate, datFrom, "dd/MM/yyyy hh:mm:ss tt")
                            Dim intDiff As Integer = 0
                            If dtOpDetails.Rows.Count > 1 Then
                                intDiff = DateDiff("d", datFrom, dtOpDetails.Rows(1).Item("VisitDate"))
                            Else
                                ' With a single visit the window reaches back 29 days. The value
                                ' -30 becomes -29 after the +1, so a visit on 30/03 covers 01/03
                                ' through 30/03.
                                intDiff = -30
                            End If
                            intDiff = intDiff + 1
                            datFrom = datFrom.AddDays(intDiff)
                        End If
                        strPalDate = objFun.GetDateString(drOp.Item("VisitDate"), "dd/MM/yyyy") & " 11:59:59 PM"
                        objFun.ConvertToDate(strPalDate, datTo, "dd/MM/yyyy hh:mm:ss tt")
                        ' Restores the column index. On the last column the earlier decrement and
                        ' this increment cancel out, which is harmless because no column follows.
                        intCount = intCount + 1
                        ' A parameter row is treated as a lab test if pd_code is set, as a vital
                        ' if DPC_VITALFIELD is set, and otherwise as an entry field if
                        ' DPC_FIELDTYPE is set. Only the first of these that is non-null is used.
                        If IsDBNull(drDetails.Item("pd_code")) = False Then
                            ' A lab result matches if either its main code or its sub-test code
                            ' equals the parameter's code, and its bmd_date falls inside the
                            ' cell's window. With no match the cell is blank, whatever the result
                            ' type.
                            If dtViewLab.Select("(pd_code='" & drDetails.Item("pd_code") & "' or tsc_pdcodesub='" & drDetails.Item("pd_code") & "') and [bmd_date] >= #" & datFrom & "# AND [bmd_date] <= #" & datTo & "# ", "bmd_date desc").Length > 0 Then
                                ' For result type V the cell shows a value. Only results with
                                ' TSC_CHECKED of Y or J count, they are filtered on bmd_coll
                                ' rather than bmd_date, and the newest comes first.
                                If drDetails.Item("DPC_ResultType").ToString = "V" Then
                                    Dim dtCheck As New DataTable
                                    If dtViewLab.Select("(pd_code='" & drDetails.Item("pd_code") & "' or tsc_pdcodesub='" & drDetails.Item("pd_code") & "') and TSC_CHECKED in ('Y','J') and [bmd_coll] >= #" & datFrom & "# AND [bmd_coll] <= #" & datTo & "# ", "bmd_coll desc").Length > 0 Then
                                        dtCheck = dtViewLab.Select("(pd_code='" & drDetails.Item("pd_code") & "' or tsc_pdcodesub='" & drDetails.Item("pd_code") & "') and TSC_CHECKED in ('Y','J')  and [bmd_coll] >= #" & datFrom & "# AND [bmd_coll] <= #" & datTo & "# ", "bmd_coll desc").CopyToDataTable
                                        ' Shows Tsc_Result, falling back to Tsn_Result when
                                        ' Tsc_Result is empty. IIf evaluates both arguments, which
                                        ' is fine here because both are plain column reads.
                                        strDetails.AppendLine("  <td style='text-align:left;'>" & IIf(dtCheck.Rows(0).Item("Tsc_Result").ToString = "", dtCheck.Rows(0).Item("Tsn_Result").ToString, dtCheck.Rows(0).Item("Tsc_Result").ToString) & "</td>")
                                    Else
                                        strDetails.AppendLine("  <td style='text-align:left;'></td>")
                                    End If

                                ElseIf drDetails.Item("DPC_ResultType").ToString = "R" Then
                                    ' Type R shows only a tick, and only when a result with
                                    ' TSC_CHECKED of Y or J was collected in the window.
                                    If dtViewLab.Select("(pd_code='" & drDetails.Item("pd_code") & "' or tsc_pdcodesub='" & drDetails.Item("pd_code") & "') and TSC_CHECKED in ('Y','J')  and [bmd_coll] >= #" & datFrom & "# AND [bmd_coll] <= #" & datTo & "# ", "bmd_coll desc").Length > 0 Then
                                        strDetails.AppendLine("  <td style='text-align:left;'><span class='checkmark'><div class='checkmark_stem'></div><div class='checkmark_tick'></div></span></td>")
                                    Else
                                        strDetails.AppendLine("  <td style='text-align:left;'></td>")
                                    End If
                                ElseIf drDetails.Item("DPC_ResultType").ToString = "B" Then
                                    ' Type B ticks on any billed entry in the window, with no
                                    ' TSC_CHECKED condition.
                                    If dtViewLab.Select("(pd_code='" & drDetails.Item("pd_code") & "' or tsc_pdcodesub='" & drDetails.Item("pd_code") & "') and [bmd_date] >= #" & datFrom & "# AND [bmd_date] <= #" & datTo & "#", "bmd_date desc").Length > 0 Then
                                        strDetails.AppendLine("  <td style='text-align:left;'><span class='checkmark'><div class='checkmark_stem'></div><div class='checkmark_tick'></div></span></td>")
                                    Else
                                        strDetails.AppendLine("  <td style='text-align:left;'></td>")
                                    End If
                                Else
                                    ' Any other result type ticks as soon as the billed-date match
                                    ' above succeeded.
                                    strDetails.AppendLine("  <td style='text-align:left;'><span class='checkmark'><div class='checkmark_stem'></div><div class='checkmark_tick'></div></span></td>")
                                End If
                            Else
                                strDetails.AppendLine("  <td style='text-align:left;'></td>")
                            End If
                        ElseIf IsDBNull(drDetails.Item("DPC_VITALFIELD")) = False Then
                            ' Maps the configured vital label to the column name in the vitals
                            ' table. Most labels map to themselves, but several, such as Head Circ
                            ' to HEADC and WC to WaistC, do not. A label outside this list leaves
                            ' strVitalField empty.
                            Dim dtVitalCheck As New DataTable
                            Dim strVitalField As String = ""
                            If drDetails.Item("DPC_VITALFIELD").ToString = "Temperature" Then
                                strVitalField = "Temperature"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Pulse" Then
                                strVitalField = "Pulse"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Respiration" Then
                                strVitalField = "Respiration"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "SBP" Then
                                strVitalField = "SBP"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "DBP" Then
                                strVitalField = "DBP"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Weight" Then
                                strVitalField = "Weight"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Height" Then
                                strVitalField = "Height"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "BMI" Then
                                strVitalField = "BMI"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "BSA" Then
                                strVitalField = "BSA"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "HR" Then
                                strVitalField = "HR"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Head Circ" Then
                                strVitalField = "HEADC"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Birth Weight" Then
                                strVitalField = "BirthWeight"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "WC" Then
                                strVitalField = "WaistC"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "EWS" Then
                                strVitalField = "EWS"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Hip Circ" Then
                                strVitalField = "HIPC"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Mid Arm Circ" Then
                                strVitalField = "MIDARMC"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "Headneck Circ" Then
                                strVitalField = "HEADNECKC"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "CRT" Then
                                strVitalField = "CRT"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "SPO2" Then
                                strVitalField = "SPO2"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "BG LEVEL" Then
                                strVitalField = "BGLEVEL"
                            ElseIf drDetails.Item("DPC_VITALFIELD").ToString = "PAIN SCORE" Then
                                strVitalField = "PAINSCORE"
                            End If
                            ' Vitals must be recorded on the visit's exact calendar date, not
                            ' within the lab window. The date is written as MM/dd/yyyy because
                            ' DataTable filter literals between # marks are read in invariant
                            ' culture, month first.
                            If dtViewvitals.Select(strVitalField & " is not null and VSD_DATE=#" & objFun.GetDateString(drOp.Item("VisitDate"), "MM/dd/yyyy") & "#", "").Length > 0 Then
                                ' Sorting the vital descending means the highest reading of that
                                ' day is shown when several exist.
                                dtVitalCheck = dtViewvitals.Select(strVitalField & " is not null and VSD_DATE=#" & objFun.GetDateString(drOp.Item("VisitDate"), "MM/dd/yyyy") & "#", strVitalField & " desc").CopyToDataTable
                                ' BMI shows its value, or nothing when Val gives 0, whatever the
                                ' result type.
                                If strVitalField = "BMI" Then
                                    strDetails.AppendLine("  <td style='text-align:left;'>" & IIf(Val(dtVitalCheck.Rows(0).Item(strVitalField).ToString) = 0, "", dtVitalCheck.Rows(0).Item(strVitalField).ToString) & "</td>")
                                ElseIf strVitalField = "SBP" Or strVitalField = "DBP" Then
                                    ' A row configured for either SBP or DBP shows both as
                                    ' "SBP/DBP", for example 130/85, as long as either side is
                                    ' above zero.
                                    If Val(dtVitalCheck.Rows(0).Item("SBP").ToString) > 0 Or Val(dtVitalCheck.Rows(0).Item("DBP").ToString) > 0 Then
                                        strDetails.AppendLine("  <td style='text-align:left;'>" & dtVitalCheck.Rows(0).Item("SBP").ToString & "/" & dtVitalCheck.Rows(0).Item("DBP").ToString & "</td>")
                                    Else
                                        strDetails.AppendLine("  <td style='text-align:left;'></td>")
                                    End If
                                ElseIf drDetails.Item("DPC_ResultType").ToString = "V" Then
                                    ' For type V, other vitals show their raw value, including
                                    ' zero.
                                    strDetails.AppendLine("  <td style='text-align:left;'>" & dtVitalCheck.Rows(0).Item(strVitalField).ToString & "</td>")
                                ElseIf Val(dtVitalCheck.Rows(0).Item(strVitalField).ToString) > 0 And strVitalField <> "BMI" Then
                                    ' Other vitals with a positive numeric value show a tick; zero
                                    ' or non-numeric values leave the cell blank.
                                    strDetails.AppendLine("  <td style='text-align:left;'><span class='checkmark'><div class='checkmark_stem'></div><div class='checkmark_tick'></div></span></td>")
                                Else
                                    strDetails.AppendLine("  <td style='text-align:left;'></td>")
                                End If
                            Else
                                strDetails.AppendLine("  <td style='text-align:left;'></td>")
                            End If
                        ElseIf IsDBNull(drDetails.Item("DPC_FIELDTYPE")) = False Then
                            ' Field types T, D and C render editable inputs. Their data-
                            ' attributes carry the parameter number, field type, visit number,
                            ' doctor code and saved record number (data-ddnslno), which are among
                            ' the fields SaveDetails reads from each record.
                            If drDetails.Item("DPC_FIELDTYPE").ToString = "T" Then
                                Dim strSavedTxtValue As String = ""
                                Dim intTxtValue As Integer = 0
                                ' A saved entry is found by the visit's VisitSlNo and the
                                ' parameter number. When none exists, data-ddnslno stays 0.
                                If dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "").Length > 0 Then
                                    strSavedTxtValue = dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDC_TEXTVALUE").ToString
                                    intTxtValue = Val(dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDN_SLNO").ToString)
                                End If
                                ' The text value is HTML-encoded so a saved apostrophe or angle
                                ' bracket cannot break the value attribute.
                                strDetails.AppendLine("  <td style='text-align:left;'><input type='text' maxlength='500' " & strDisable & " value='" & System.Web.HttpUtility.HtmlEncode(strSavedTxtValue) & "' data-ddnslno='" & intTxtValue & "'")
                                strDetails.AppendLine("   data-slno='" & drDetails.Item("DPN_SLNO").ToString() & "' data-visitslno='" & drOp.Item("VisitSlNo").ToString & "' ")
                                strDetails.AppendLine(" data-docode='" & drOp.Item("DoCODE").ToString & "' data-type='" & drDetails.Item("DPC_FIELDTYPE").ToString & "' ")
                                strDetails.AppendLine(" id='txt_" & drDetails.Item("DPN_SLNO").ToString() & "_" & drOp.Item("VisitSlNo").ToString & "' class='txtField' /></td>")
                            ElseIf drDetails.Item("DPC_FIELDTYPE").ToString = "D" Then
                                Dim strDate As String = ""
                                Dim intDateSlno As Integer = 0
                                If dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "").Length > 0 Then
                                    ' A saved row with a null date leaves both the date and its
                                    ' record number empty or zero.
                                    If IsDBNull(dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDD_DATEVALUE")) = False Then
                                        strDate = objFun.GetDateString(dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDD_DATEVALUE"), "dd/MM/yyyy")
                                        intDateSlno = Val(dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDN_SLNO").ToString)
                                    End If
                                End If
                                ' The date is written as dd/MM/yyyy, the same format SaveDetails
                                ' uses to parse type D values.
                                strDetails.AppendLine("  <td style='text-align:left;'><input type='text' " & strDisable & " value='" & strDate & "' data-ddnslno='" & intDateSlno & "' ")
                                strDetails.AppendLine("  data-slno='" & drDetails.Item("DPN_SLNO").ToString() & "' data-visitslno='" & drOp.Item("VisitSlNo").ToString & "' ")
                                strDetails.AppendLine("  data-docode='" & drOp.Item("DoCODE").ToString & "' data-type='" & drDetails.Item("DPC_FIELDTYPE").ToString & "' ")
                                ' The readonly attribute means the date can only be changed
                                ' through whatever the clsdatepicker class attaches.
                                strDetails.AppendLine("  id='txt_" & drDetails.Item("DPN_SLNO").ToString() & "_" & drOp.Item("VisitSlNo").ToString & "' readonly class='clsdatepicker txtField'  />")
                                strDetails.AppendLine("  </td>")
                            ElseIf drDetails.Item("DPC_FIELDTYPE").ToString = "C" Then
                                Dim strChecked As String = ""
                                Dim intChkValue As Integer = 0
                                Dim strChkValue As String = ""
                                If dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "").Length > 0 Then
                                    ' The checkbox is checked only when the saved text value is
                                    ' exactly Y.
                                    If dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDC_TEXTVALUE").ToString = "Y" Then
                                        strChkValue = "checked='checked'"
                                    End If
                                    intChkValue = Val(dtViewSavedDiabetic.Select("VSC_SLNO='" & drOp.Item("VisitSlNo").ToString & "' and DPN_SLNO=" & Val(drDetails.Item("DPN_SLNO").ToString) & "", "")(0).Item("DDN_SLNO").ToString)
                                End If
                                strDetails.AppendLine("  <td style='text-align:left;'><input type='checkbox' " & strChkValue & " " & strDisable & " data-ddnslno='" & intChkValue & "'")
                                strDetails.AppendLine("   data-slno='" & drDetails.Item("DPN_SLNO").ToString() & "' data-visitslno='" & drOp.Item("VisitSlNo").ToString & "' ")
                                strDetails.AppendLine(" data-docode='" & drOp.Item("DoCODE").ToString & "' data-type='" & drDetails.Item("DPC_FIELDTYPE").ToString & "' ")
                                strDetails.AppendLine(" id='txt_" & drDetails.Item("DPN_SLNO").ToString() & "_" & drOp.Item("VisitSlNo").ToString & "' class='txtField' /></td>")
                            Else
                                strDetails.AppendLine("  <td style='text-align:left;'></td>")
                            End If
                        Else
                            strDetails.AppendLine("  <td style='text-align:left;'></td>")
                        End If
                    Next
                    strDetails.AppendLine(" </tr>")
                    ' Remembering the group text here is what lets the next parameter row decide
                    ' whether a new group header is needed.
                    strGroup = drDetails.Item("DGC_DESC")
                Next
                strDetails.AppendLine("</tbody>")
                strDetails.AppendLine(" </table>")
                ' The markup is assigned in one step at the end, so an exception partway through
                ' leaves divDetails unchanged for this request.
                divDetails.InnerHtml = strDetails.ToString
            Else
                divDetails.InnerHtml = "<div class='cssNoContent'>Diabetic Settings Not Found.</div>"
            End If
        Catch ex As Exception
            ' Same logging as Page_Load; the grid is simply missing when this fires.
            objFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Page method called from the client. It takes passport entries as a flat string under the key
    ''' DiabeticDetails and returns Success, Failure, Error, or whatever non-Boolean value the save
    ''' call returns, as text.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function SaveDetails(paramData As Dictionary(Of String, String)) As String
        Dim strResponse As String
        Dim objFun As New GenFunction
        Try
            Dim intVisit As Integer = 0
            Dim lstDetails As New List(Of DiabeticPassportDetails)
            Dim intDisSLNo As Integer = 0
            ' A missing DiabeticDetails key throws a KeyNotFoundException, which ends up as the
            ' Error response below.
            Dim json As String = paramData("DiabeticDetails").ToString
            ' Records are separated by ~ and empty pieces are dropped, so leading, trailing or
            ' doubled separators are tolerated.
            Dim arrDetails() As String = json.Split("~"c)
            Dim arrRows As New ArrayList
            For Each strRowDetails As String In arrDetails
                If strRowDetails <> "" Then
                    arrRows.Add(strRowDetails)
                End If
            Next
            For Each strRows As Object In arrRows
                intDisSLNo = intDisSLNo + 1
                ' Records may start with a comma, which is removed before splitting. Empty records
                ' were filtered out above, so Substring(0, 1) always has a character to read.
                Dim strComma As String = strRows.ToString.Substring(0, 1)
                If strComma = "," Then
                    strRows = strRows.ToString.Remove(0, 1)

                End If

                ' Fields are read by position: 0 parameter number, 1 type, 2 value, 3 visit, 4
                ' doctor, 5 patient, 6 saved record number. For example ",12,T,ok,345,D01,P9,0"
                ' yields parameter 12, text "ok", visit 345 and record 0. A record with fewer than
                ' seven fields throws and returns Error.
                Dim arrRowFields() As String = strRows.Split(",")
                Dim disDetails As New DiabeticPassportDetails
                disDetails.DPN_SLNO = arrRowFields(0)
                If arrRowFields(1) = "T" Then
                    ' Apostrophes are stripped from text values before saving; other characters
                    ' pass through unchanged.
                    disDetails.DDC_TEXTVALUE = arrRowFields(2).Replace("'", "")
                ElseIf arrRowFields(1) = "D" Then
                    If arrRowFields(2).ToString.Trim <> "" Then
                        ' A blank date leaves DDD_DATEVALUE at whatever the new object holds,
                        ' rather than calling the converter.
                        objFun.ConvertToDate(arrRowFields(2), disDetails.DDD_DATEVALUE, "dd/MM/yyyy")
                    End If
                ElseIf arrRowFields(1) = "C" Then
                    disDetails.DDC_TEXTVALUE = arrRowFields(2)
                End If
                disDetails.VSC_SLNO = arrRowFields(3)
                disDetails.DO_CODE = arrRowFields(4)
                disDetails.PT_NO = arrRowFields(5)
                disDetails.DDN_SLNO = arrRowFields(6)
                ' After the loop, intVisit holds the seventh field of the last record only. A
                ' non-numeric value fails the implicit conversion to Integer and the method
                ' returns Error.
                intVisit = arrRowFields(6)
                lstDetails.Add(disDetails)
            Next

            Dim objResult As New Object
            Dim objApp As New OpConsultBLL
            ' All records are saved in a single call. An empty payload still reaches this call
            ' with an empty list and intVisit 0.
            objResult = objApp.SaveDiabeticPassportDetails(lstDetails, intVisit)
            If TypeOf (objResult) Is Boolean Then
                If CBool(objResult) = True Then
                    strResponse = "Success"
                Else
                    strResponse = "Failure"
                End If
            Else
                ' A non-Boolean result, for example a message from the save layer, is passed back
                ' to the caller as its string form.
                strResponse = objResult
            End If
        Catch ex As Exception
            objFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            strResponse = "Error"
        End Try
        Return strResponse
    End Function
    ''' <summary>
    ''' Rebuilds both grids on postback, reading the same request values as the first load.
    ''' </summary>
    Protected Sub btnLoad_ServerClick(sender As Object, e As EventArgs) Handles btnLoad.ServerClick
        LoadDiabeticPassport()
        LoadDoctors()
    End Sub
    ''' <summary>
    ''' Builds the doctor selection table for the hospital in Session("HoCode"). Each doctor's box
    ''' is pre-checked if that doctor appears in the passport settings stored for the requesting
    ''' DoCode.
    ''' </summary>
    Public Sub LoadDoctors()
        Dim objFun As New GenFunction
        Try
            Dim strDoctor As New StringBuilder
            Dim dtDoctorList As New DataTable
            Dim dtDiabeticDetails As New DataTable
            Dim dtdrSettings As New DataTable
            Dim objDr As New DoctorBLL
            Dim objSettings As New SettingsBLL
            'Get selected doctors
            dtDiabeticDetails = objSettings.GetDiabeticPassportDoctorSettings(Request("DoCode"))
            'Get doctor list
            dtDoctorList = objDr.GetDatatable("", Session("HoCode"), "", "")
            ' An empty doctor list shows the same "not found" text used by the passport grid.
            If dtDoctorList.Rows.Count > 0 Then
                strDoctor.AppendLine("<table id='tbldiabeticDr' border='1' rules='All' class='FS12 TableDataHover' cellspacing='0' cellpadding='5' style='width:100%'>")
                strDoctor.AppendLine("<thead>")
                strDoctor.AppendLine(" <tr>")
                strDoctor.AppendLine("  <th style='width:5%;text-align:left;' class='tbldiabeticHead'>Sl#</th>")
                strDoctor.AppendLine("  <th style='width:80%;text-align:left;' class='tbldiabeticHead'>Doctor</th>")
                strDoctor.AppendLine("  <th style='width:15%;text-align:left;' class='tbldiabeticHead'><input type='checkbox' class='ChkAll' style='margin-right:3px;'  />Select</th>")
                strDoctor.AppendLine(" </tr>")
                strDoctor.AppendLine("</thead>")
                strDoctor.AppendLine("<tbody>")
                Dim intSlno As Integer = 0
                For Each dr As DataRow In dtDoctorList.Rows
                    intSlno = intSlno + 1
                    strDoctor.AppendLine(" <tr>")
                    strDoctor.AppendLine("  <td>" & intSlno & "</td>")
                    strDoctor.AppendLine("  <td>" & System.Web.HttpUtility.HtmlEncode(dr.Item("DocName").ToString()) & "</td>")
                    ' The match compares DO_CODE as text, so the codes must agree exactly.
                    If dtDiabeticDetails.Select("DO_CODE='" & dr.Item("DoCode") & "'", "").Length > 0 Then
                        ' data-docode carries the doctor code that SaveDoctorSettings later reads
                        ' as field 0 of each record.
                        strDoctor.AppendLine("  <td><input type='checkbox' id='chkDoctor" & intSlno & "' checked='checked' class='chkDoctor' data-docode='" & dr.Item("DoCode") & "' /></td>")
                    Else
                        strDoctor.AppendLine("  <td><input type='checkbox' id='chkDoctor" & intSlno & "' class='chkDoctor' data-docode='" & dr.Item("DoCode") & "' /></td>")
                    End If
                    strDoctor.AppendLine(" </tr>")
                Next
                strDoctor.AppendLine("</tbody>")
                strDoctor.AppendLine(" </table>")
                ' Like the passport grid, the markup is set only once the whole table is built.
                divDoctor.InnerHtml = strDoctor.ToString
            Else
                divDoctor.InnerHtml = "<div class='cssNoContent'>Diabetic Settings Not Found.</div>"
            End If
        Catch ex As Exception
            objFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Page method that saves the chosen doctors for docode. It uses the same ~-separated,
    ''' comma-field format as SaveDetails but reads only the first field of each record.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function SaveDoctorSettings(paramData As Dictionary(Of String, String), docode As String) As String
        Dim strResponse As String
        Dim objFun As New GenFunction
        Try
            Dim intVisit As Integer = 0
            Dim lstDetails As New List(Of DiabeticPassportDetails)
            Dim intDisSLNo As Integer = 0
            Dim json As String = paramData("DiabeticDetails").ToString
            Dim arrDetails() As String = json.Split("~"c)
            Dim arrRows As New ArrayList
            For Each strRowDetails As String In arrDetails
                If strRowDetails <> "" Then
                    arrRows.Add(strRowDetails)
                End If
            Next
            For Each strRows As Object In arrRows
                intDisSLNo = intDisSLNo + 1
                Dim strComma As String = strRows.ToString.Substring(0, 1)
                If strComma = "," Then
                    strRows = strRows.ToString.Remove(0, 1)

                End If

                ' Any extra fields after the first are ignored. A record like ",D01" becomes
                ' doctor D01.
                Dim arrRowFields() As String = strRows.Split(",")
                Dim disDetails As New DiabeticPassportDetails
                disDetails.DO_CODE = arrRowFields(0)
                lstDetails.Add(disDetails)
            Next

            Dim objResult As New Object
            Dim objSett As New SettingsBLL
            ' The save receives the full list in one call. The reply follows the same Success,
            ' Failure, text or Error rules as SaveDetails.
            objResult = objSett.SaveDiabeticPassportDoctor(lstDetails, docode)
            If TypeOf (objResult) Is Boolean Then
                If CBool(objResult) = True Then
                    strResponse = "Success"
                Else
                    strResponse = "Failure"
                End If
            Else
                strResponse = objResult
            End If
        Catch ex As Exception
            objFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            strResponse = "Error"
        End Try
        Return strResponse
    End Function
End Class
