' Builds edit-history displays for a lab result page. DrawElogPrint fetches log serial rows for a
' sample, count and test. When the first row has a serial, it stores the table in ViewState under
' SerialsDts, puts the requested row index in hidCurrentSel, and calls DrawElogInfo. DrawDlogInfo
' reads that same ViewState key and hidden field, loads the log rows for the serial, and fills an
' HTML template of ten cell counts plus audit fields into PrintAreaDiv. hidCurrentSel and
' hidLastSel carry the chosen row and the last valid index between requests, so the lookup step
' must run before a display step.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports Cylaza.Sysatro.CAS.Domain

Partial Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

    Private Sub DrawDlogInfo(ByVal BmcSlno As String)

        ' Fills the Log_Dtype.html template with one edit-log row, picked by the index in
        ' hidCurrentSel, and writes it into PrintAreaDiv. Any exception shows the error popup, is
        ' logged, and leaves PrintAreaDiv unchanged.
        Try
            Dim slno As String = ""
            Dim strhtml As String = ""
            Dim sb As New StringBuilder
            Dim resultLR As DataTable
            Dim SerialDt As New DataTable
            Dim Fname As FileInfo
            Dim path As String
            ' The path is built from the application root, so the template must sit under
            ' LabResult\html\Logs in the site folder; a missing file throws in OpenText and ends
            ' in the Catch.
            path = Server.MapPath("~") & "\LabResult\html\Logs\"
            Fname = New FileInfo(path & "Log_Dtype.html")
            Dim tr As StreamReader = Fname.OpenText
            ' The template is HTML-decoded first, so placeholders such as [TestName] must appear
            ' literally in the decoded text for the Replace calls below to match.
            strhtml = Server.HtmlDecode(tr.ReadToEnd)
            tr.Close()
            PatientInformation(BmcSlno, strhtml)

            ' Reads the table that DrawDlogPrint stores. If it is not in ViewState, Rows(0) throws
            ' and ends in the Catch.
            SerialDt = Me.ViewState("SerialsDts")
            ' Only the first row's DCC_SLNO is used; a DBNull becomes an empty string and is still
            ' passed to GetDCLogDetails.
            slno = If(IsDBNull(SerialDt.Rows(0).Item("DCC_SLNO")), "", SerialDt.Rows(0).Item("DCC_SLNO"))
            resultLR = New LabResultBLL().GetDCLogDetails(slno)
            ' With no log rows the block is skipped: hidLastSel keeps its old value and the
            ' template is written with its placeholders left as literal text.
            If IsNothing(resultLR) = False AndAlso resultLR.Rows.Count > 0 Then
                ' hidLastSel holds the highest valid row index, for example 2 when three log rows
                ' come back, so a selection from 0 to 2 is in range and anything larger makes
                ' Rows() throw.
                hidLastSel.Value = resultLR.Rows.Count - 1
                ' The trimmed hidCurrentSel string is converted to an integer index by late
                ' binding; " 1" selects the second row, while an empty or non-numeric value
                ' throws.
                strhtml = strhtml.Replace("[TestName]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("TESTNAME")))
                ' The ten header cells must stay in the same order as the ten value cells below,
                ' and the spacer and Others rows use colspan 10 to span them, so adding a count
                ' needs a header, a value cell and a new colspan.
                sb.Append("<table style='margin-top: 5px;width:98%;'   cellspacing='0' cellpadding='0' >")
                sb.Append("<thead>")
                sb.Append("<tr>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Nuetro</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Lymph</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Eosin</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Mono</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Baso</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Blast</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>P.Myelo</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Myelo</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>M.Myelo</th>")
                sb.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Stab</th>")
                sb.Append("</tr>")
                sb.Append("</thead>")
                sb.Append("<tbody>")
                sb.Append("<tr>")
                sb.Append("<td colspan='10' nowrap style='height:10px;border-bottom:1px solid #ccc;'></td>")
                sb.Append("</tr>")
                sb.Append("<tr>")
                sb.Append("<td colspan='10' nowrap style='height:10px;'></td>")
                sb.Append("</tr>")
                sb.Append("<tr>")
                ' Every value cell reads the same selected row and passes its column through
                ' HtmlText before concatenating it into the markup.
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_NEUTRO")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_LYMPH")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_EOSIN")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_MONO")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_BASO")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_BLAST")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_PMYELO")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_MYELO")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_MMYELO")) & "</td>")
                sb.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_STAB")) & "</td>")
                sb.Append("</tr>")
                sb.Append("<tr>")
                sb.Append("<td colspan='10' nowrap style='height:20px;'></td>")
                sb.Append("</tr>")
                sb.Append("<tr>")
                sb.Append("<td colspan='10'  style='font-size: 12px;text-align:left;'>Others : " & HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DCC_OTHERS")) & "</td>")
                sb.Append("</tr>")
                sb.Append("</tbody>")
                sb.Append("</table>")
                ' The whole table fills one placeholder, and each audit field after it fills its
                ' own, all from the selected row.
                strhtml = strhtml.Replace("[LabresultData]", sb.ToString)
                strhtml = strhtml.Replace("[Doneby]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("DONEBY")))
                strhtml = strhtml.Replace("[EditDate]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("EDDATE")))
                strhtml = strhtml.Replace("[EnteredDate]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("ETDATE")))
                strhtml = strhtml.Replace("[CheckDate]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("CHKDATE")))
                strhtml = strhtml.Replace("[EditedBy]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("EDUSCODE")))
                strhtml = strhtml.Replace("[EnteredBy]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("ENUSCODE")))
                strhtml = strhtml.Replace("[CheckedBy]", HtmlText(resultLR.Rows(Trim(hidCurrentSel.Value)).Item("CHKUSCODE")))
            End If
            ' This runs whether or not rows were found, so the panel is always replaced unless an
            ' exception occurred.
            PrintAreaDiv.InnerHtml = strhtml
        Catch ex As Exception
            _genFun.RunScript(Me, "ShowError('Error','Error on loading list');")
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Unlike DrawDlogInfo, its Catch only logs and shows no popup, and the two warnings come from
    ''' a local GenFunction rather than the _genFun field.
    ''' </summary>
    Private Sub DrawElogPrint(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal TestPdCode As String)
        Dim dtELogDetails As New DataTable
        Dim genFun As New GenFunction
        Try
            Dim slno As String = ""
            dtELogDetails = New LabResultBLL().GetSEMENANALYSISLogSerail(BmcSlno, TestPdCode, BmcCnt)
            If dtELogDetails.Rows.Count > 0 Then
                ' Only the first row's SMN_SLNO decides whether history is shown; a DBNull counts
                ' as empty and leads to the warning below.
                slno = If(IsDBNull(dtELogDetails.Rows(0).Item("SMN_SLNO")), "", dtELogDetails.Rows(0).Item("SMN_SLNO"))
                If Len(slno) > 0 Then
                    ' Request("slno") is looked up across query string, form and cookies, so the
                    ' caller must supply it; it becomes the row index the display step reads.
                    hidCurrentSel.Value = Request("slno")
                    ' Both values are set before DrawElogInfo runs; the table rides in ViewState
                    ' with the page across postbacks, under the key DrawDlogInfo reads.
                    Me.ViewState("SerialsDts") = dtELogDetails
                    DrawElogInfo(BmcSlno)
                Else
                    genFun.RunScript(Me, "ShowError('Warning','Unable to access edit history');", False)
                End If
            Else
                genFun.RunScript(Me, "ShowError('Warning','No edit history found');", False)
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
