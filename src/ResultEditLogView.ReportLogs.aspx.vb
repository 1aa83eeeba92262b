Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.UI
Imports System.IO
Imports System.Text

Partial Public Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders one free-form edit-log entry into PrintAreaDiv. It depends on DrawFlogPrint having
    ''' first stored the serial table in ViewState and set hidCurrentSel to the row to show. It
    ''' fills the template's bracketed tokens from that row of the log details.
    ''' </summary>
    Private Sub DrawFlogInfo(BmcSlno As String)
        Try
            Dim slno As String = ""
            Dim htmlDiv As String = ""
            Dim SerialsDt As New DataTable
            Dim logsPath As String
            ' The template folder is built from the application root, so Log_Ftype.html must sit
            ' under LabResult\html\Logs in the deployed site.
            logsPath = Server.MapPath("~") + "\LabResult\html\Logs\"
            Dim templateFile As New FileInfo(logsPath & "Log_Ftype.html")
            Dim sr As StreamReader = templateFile.OpenText
            ' The file content is HTML-decoded before any token is replaced, so entity-encoded
            ' markup in the file becomes literal markup in the output.
            htmlDiv = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            ' PatientInformation is handed the decoded template before the log tokens below are
            ' substituted.
            PatientInformation(BmcSlno, htmlDiv)
            ' This is the table that DrawFlogPrint saved. Calling this method without that step
            ' leaves SerialsDt as Nothing, and reading Rows throws into the Catch.
            SerialsDt = ViewState("SerialsDts")
            ' Only the first serial row is used. A DBNull serial becomes an empty string, which is
            ' then passed to the details query.
            slno = If(IsDBNull(SerialsDt.Rows(0).Item("RPC_SLNO")), "", SerialsDt.Rows(0).Item("RPC_SLNO"))
            Dim htmlLogDetails As DataTable = (New LabResultBLL).GetFreeFormLogDetails(slno)
            ' If the details table is Nothing or has no rows, the template is still rendered
            ' below, with its log tokens left unreplaced.
            If (Not IsNothing(htmlLogDetails)) AndAlso htmlLogDetails.Rows.Count > 0 Then
                ' Stores the highest valid row index. For example, 3 log rows give 2.
                hidLastSel.Value = htmlLogDetails.Rows.Count - 1
                ' The trimmed hidCurrentSel text is converted to an integer row index, so "1"
                ' selects the second log row. An empty value, a non-numeric value or a value above
                ' hidLastSel throws and ends in the Catch. String.Replace swaps every occurrence
                ' of the token, not just the first.
                htmlDiv = htmlDiv.Replace("[TestName]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("TESTNAME")))
                htmlDiv = htmlDiv.Replace("[Report]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("DFC_DESC")))
                htmlDiv = htmlDiv.Replace("[Heading]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("REPORTHEAD")))
                htmlDiv = htmlDiv.Replace("[Details]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("RESULTDETAIL")))
                htmlDiv = htmlDiv.Replace("[Doneby]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("DONEBY")))
                htmlDiv = htmlDiv.Replace("[EditDate]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("EDDATE")))
                htmlDiv = htmlDiv.Replace("[EnteredDate]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("ETDATE")))
                htmlDiv = htmlDiv.Replace("[CheckDate]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("CHKDATE")))
                htmlDiv = htmlDiv.Replace("[EditedBy]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("EDUSCODE")))
                htmlDiv = htmlDiv.Replace("[EnteredBy]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("ENUSCODE")))
                htmlDiv = htmlDiv.Replace("[CheckedBy]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("CHKUSCODE")))
            End If
            ' The output is assigned even when no details were found, so the page always shows the
            ' template with patient information.
            PrintAreaDiv.InnerHtml = htmlDiv
        Catch ex As Exception
            ' Any failure, including a missing template or a bad row index, shows a generic error
            ' to the user and is then logged with the method name and the request URL.
            _genFun.RunScript(Me, "ShowError('Error','Error on loading list');")
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for free-form logs. It looks up the log serials for the given sample, test and
    ''' count, validates the first serial, then stores state and hands off to DrawFlogInfo.
    ''' </summary>
    Private Sub DrawFlogPrint(BmcSlno As String, BmcCnt As String, TestPdCode As String)
        Dim slnos As New DataTable

        Dim _objGen As New GenFunction

        Try
            Dim slno As String = ""
            slnos = (New LabResultBLL).GetFreeFormLogSerail(BmcSlno, TestPdCode, BmcCnt)
            ' An empty result stops with a warning, so DrawFlogInfo never runs without serials in
            ' ViewState.
            If slnos.Rows.Count <= 0 Then
                _objGen.RunScript(Me, "ShowError('Warning','No edit history found');", False)
                Exit Sub
            End If

            ' A DBNull serial is mapped to an empty string so that the length check below rejects
            ' it.
            slno = If(IsDBNull(slnos.Rows(0).Item("RPC_SLNO")), "", slnos.Rows(0).Item("RPC_SLNO"))
            If Len(slno) <= 0 Then
                _objGen.RunScript(Me, "ShowError('Warning','Unable to access edit history');", False)
                Exit Sub
            End If
            ' The selected row index comes straight from the "slno" request value. DrawFlogInfo
            ' later uses it as a row number into the log details, not as a serial.
            hidCurrentSel.Value = Request("slno")
            ' Both this ViewState write and the hidCurrentSel assignment must happen before
            ' DrawFlogInfo, which reads both of them. ViewState also keeps the table across
            ' postbacks.
            ViewState("SerialsDts") = slnos
            DrawFlogInfo(BmcSlno)
        Catch ex As Exception
            ' Exceptions here are only logged, and no message is shown to the user.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as DrawFlogPrint, but for urine microscopy logs. Serials come from
    ''' GetUrineMicroLogSerail and are keyed by URC_SLNO.
    ''' </summary>
    Private Sub DrawUlogPrint(BmcSlno As String, BmcCnt As String, TestPdCode As String)
        Dim slnos As New DataTable

        Dim _objGen As New GenFunction

        Try
            Dim slno As String = ""
            slnos = (New LabResultBLL).GetUrineMicroLogSerail(BmcSlno, TestPdCode, BmcCnt)
            If slnos.Rows.Count <= 0 Then
                _objGen.RunScript(Me, "ShowError('Warning','No edit history found');", False)
                Exit Sub
            End If

            ' Must read the same URC_SLNO column that DrawUlogInfo reads from the stored table, or
            ' the two methods would disagree on the serial.
            slno = If(IsDBNull(slnos.Rows(0).Item("URC_SLNO")), "", slnos.Rows(0).Item("URC_SLNO"))
            If Len(slno) <= 0 Then
                _objGen.RunScript(Me, "ShowError('Warning','Unable to access edit history');", False)
                Exit Sub
            End If
            hidCurrentSel.Value = Request("slno")
            ViewState("SerialsDts") = slnos
            DrawUlogInfo(BmcSlno)
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Renders one urine microscopy log entry. Instead of one token per field, it builds an HTML
    ''' table of the six cell counts plus remarks and inserts it at [LabresultData].
    ''' </summary>
    Private Sub DrawUlogInfo(BmcSlno As String)
        Try
            Dim slno As String = ""
            Dim htmlDiv As String = ""
            Dim dvTww As New StringBuilder
            Dim SerialsDt As New DataTable
            Dim logsPath As String
            logsPath = Server.MapPath("~") + "\LabResult\html\Logs\"
            Dim templateFile As New FileInfo(logsPath & "Log_Utype.html")
            Dim sr As StreamReader = templateFile.OpenText
            htmlDiv = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            PatientInformation(BmcSlno, htmlDiv)
            SerialsDt = ViewState("SerialsDts")
            ' Reads the table stored by DrawUlogPrint, using the URC_SLNO column of its first row.
            slno = If(IsDBNull(SerialsDt.Rows(0).Item("URC_SLNO")), "", SerialsDt.Rows(0).Item("URC_SLNO"))
            Dim htmlLogDetails As DataTable = (New LabResultBLL).GetUrineMicroLogDetails(slno)
            If (Not IsNothing(htmlLogDetails)) AndAlso htmlLogDetails.Rows.Count > 0 Then
                ' Same bound as in DrawFlogInfo: 4 rows give a last index of 3.
                hidLastSel.Value = htmlLogDetails.Rows.Count - 1
                htmlDiv = htmlDiv.Replace("[TestName]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("TESTNAME")))
                ' The table's layout assumes six columns. Every full-width row uses colspan='6',
                ' and the remarks row uses 1 label cell plus colspan='5'. Adding or removing a
                ' count column means changing all of these spans.
                dvTww.Append("<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >")
                dvTww.Append("<thead>")
                dvTww.Append("<tr>")
                dvTww.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Pus Cells</th>")
                dvTww.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>RBC Cells</th>")
                dvTww.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Epith Cells</th>")
                dvTww.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Crystal Cells</th>")
                dvTww.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Cast Cells</th>")
                dvTww.Append("<th nowrap width='1%' style='text-align:center;font-size:10pt;'>Parasite Cells</th>")
                dvTww.Append("</tr>")
                dvTww.Append("</thead>")
                dvTww.Append("<tbody>")
                dvTww.Append("<tr>")
                ' An empty row with a bottom border separates the header from the values, followed
                ' by an empty spacer row.
                dvTww.Append("<td colspan='6' nowrap style='height:10px;border-bottom:1px solid #ccc;'></td>")
                dvTww.Append("</tr>")
                dvTww.Append("<tr>")
                dvTww.Append("<td colspan='6' nowrap style='height:10px;'></td>")
                dvTww.Append("</tr>")
                dvTww.Append("<tr>")
                ' Every value cell reads the same hidCurrentSel row, so all six counts and the
                ' remarks come from one log entry.
                dvTww.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("URC_PUS")) & "</td>")
                dvTww.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("URC_RBC")) & "</td>")
                dvTww.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("URC_EPITH")) & "</td>")
                dvTww.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("URC_CRYSTAL")) & "</td>")
                dvTww.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("URC_CAST")) & "</td>")
                dvTww.Append("<td nowrap width='1%' style='text-align:center;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("URC_PARASITE")) & "</td>")
                dvTww.Append("</tr>")
                dvTww.Append("<tr>")
                dvTww.Append("<td colspan='6' nowrap style='height:20px;'></td>")
                dvTww.Append("</tr>")
                dvTww.Append("<tr>")
                dvTww.Append("<td nowrap style='width:1px;'>Remarks:</td>")
                dvTww.Append("<td colspan='5'  style='font-size: 12px;text-align:left;'>" & HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("REMARKS")) & "</td>")
                dvTww.Append("</tr>")
                dvTww.Append("</tbody>")
                dvTww.Append("</table>")
                ' The table is inserted before the remaining tokens are replaced. Its own text is
                ' therefore also searched by the later Replace calls.
                htmlDiv = htmlDiv.Replace("[LabresultData]", dvTww.ToString)
                htmlDiv = htmlDiv.Replace("[Doneby]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("DONEBY")))
                htmlDiv = htmlDiv.Replace("[EditDate]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("EDDATE")))
                htmlDiv = htmlDiv.Replace("[EnteredDate]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("ETDATE")))
                htmlDiv = htmlDiv.Replace("[CheckDate]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("CHKDATE")))
                htmlDiv = htmlDiv.Replace("[EditedBy]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("EDUSCODE")))
                htmlDiv = htmlDiv.Replace("[EnteredBy]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("ENUSCODE")))
                htmlDiv = htmlDiv.Replace("[CheckedBy]", HtmlText(htmlLogDetails.Rows(Trim(hidCurrentSel.Value)).Item("CHKUSCODE")))
            End If
            ' As in DrawFlogInfo, the template is rendered even when no log details exist.
            PrintAreaDiv.InnerHtml = htmlDiv
        Catch ex As Exception
            _genFun.RunScript(Me, "ShowError('Error','Error on loading list');")
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the other Print methods, for DC logs. Serials come from GetDCLogSerail and are
    ''' validated on the DCC_SLNO column before DrawDlogInfo runs.
    ''' </summary>
    Private Sub DrawDlogPrint(BmcSlno As String, BmcCnt As String, TestPdCode As String)
        Dim slnos As New DataTable
        Dim _objGen As New GenFunction
        Try
            Dim slno As String = ""
            slnos = (New LabResultBLL).GetDCLogSerail(BmcSlno, TestPdCode, BmcCnt)
            If slnos.Rows.Count <= 0 Then
                _objGen.RunScript(Me, "ShowError('Warning','No edit history found');", False)
                Exit Sub
            End If

            slno = If(IsDBNull(slnos.Rows(0).Item("DCC_SLNO")), "", slnos.Rows(0).Item("DCC_SLNO"))
            If Len(slno) <= 0 Then
                _objGen.RunScript(Me, "ShowError('Warning','Unable to access edit history');", False)
                Exit Sub
            End If
            ' The row index and serial table are set before DrawDlogInfo is called, in the same
            ' order as the other Print methods.
            hidCurrentSel.Value = Request("slno")
            ViewState("SerialsDts") = slnos
            DrawDlogInfo(BmcSlno)
        Catch ex As Exception
            ' Failures are logged without a message to the user, matching the other Print methods.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
