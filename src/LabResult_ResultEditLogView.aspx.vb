' Shows the edit log of a lab result by loading an HTML template and replacing its bracketed
' placeholders with patient details and the fields of one log row, then placing the finished
' markup in PrintAreaDiv. Page_Load runs only on the first request and picks a drawing routine
' from the ResultType query value. PatientInformation fills the patient placeholders first, and
' the caller then fills the rest. The hidCount field keeps the rownum of the row on display, and
' ViewState("DATA") keeps the fetched table across postbacks.
Imports System.Data
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Text
Partial Public Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents hidHideResultRight As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCancelReasonParam As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region
    ''' <summary>
    ''' Shared helper for the session check, date formatting, error logging and client script in
    ''' this page.
    ''' </summary>
    Private _genFun As New GenFunction

#Region "Page Load"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ObjHdrData As New HospitalDto
        ' Called on every load, postbacks included, before any query value is read.
        _genFun.CheckSession()
        If Not Page.IsPostBack Then
            ' ToUpper lets lower-case codes match the cases below. Codes whose branch is empty, or
            ' that match no case, render nothing.
            Select Case Request.Item("ResultType").ToUpper
                Case "N", "X", "I"
                    DrawLog_NormalValueEdit(Request.Item("BmcSlno"))
                Case "A", "B"
                Case "D"
                    DrawDlogPrint(Request.Item("BmcSlno"), Request.Item("BmcCnt"), Request.Item("TestPdCode"))
                Case "F"
                    DrawFlogPrint(Request.Item("BmcSlno"), Request.Item("BmcCnt"), Request.Item("TestPdCode"))
                Case "G"
                Case "H", "K", "J"
                    ' These routines also take EditDate, unlike the D, F, U and E routines.
                    DrawHistopathologyresult(Request.Item("BmcSlno"), Request.Item("EditDate"), Request.Item("BmcCnt"), Request.Item("TestPdCode"))
                Case "M", "L", "P", "C"
                    DrawMLPClogPrint(Request.Item("BmcSlno"), Request.Item("EditDate"), Request.Item("BmcCnt"), Request.Item("TestPdCode"))
                Case "P"
                Case "R"
                Case "S"
                Case "U"
                    DrawUlogPrint(Request.Item("BmcSlno"), Request.Item("BmcCnt"), Request.Item("TestPdCode"))
                Case "Y"
                Case "E"
                    DrawElogPrint(Request.Item("BmcSlno"), Request.Item("BmcCnt"), Request.Item("TestPdCode"))
                Case "T"
            End Select
        End If
    End Sub
#End Region
#Region "Replace Patient Name,age,dr name"
    ''' <summary>
    ''' _FileData is ByRef, so the caller gets back the template with [PatientNo], [InvoiceNo],
    ''' [Name] and [InvoiceDate] replaced from the first patient row. With no rows the tokens are
    ''' blanked. If the lookup returns Nothing, they stay in the text. An exception is logged and
    ''' swallowed, so the string may come back only partly replaced.
    ''' </summary>
    Private Sub PatientInformation(ByVal bmcslno As String, ByRef _FileData As String)
        Dim dtPatient As Object = New LabResultBLL().GetPatientInfoForEditLog(bmcslno)
        Try
            If Not IsNothing(dtPatient) Then

                If dtPatient.Rows.Count > 0 Then

                    ' Values are HTML-encoded before they go into markup. A null PT_NO becomes an
                    ' empty string.
                    _FileData = _FileData.Replace("[PatientNo]", Server.HtmlEncode(IIf(Not IsDBNull(dtPatient.Rows(0).Item("PT_NO")), dtPatient.Rows(0).Item("PT_NO"), "")))
                    _FileData = _FileData.Replace("[InvoiceNo]", Server.HtmlEncode(dtPatient.Rows(0).Item("BM_NO")))
                    _FileData = _FileData.Replace("[Name]", Server.HtmlEncode(dtPatient.Rows(0).Item("ptc_name")))
                    ' The date goes through the shared formatter rather than HtmlEncode, as a
                    ' 12-hour time with an AM/PM marker.
                    _FileData = _FileData.Replace("[InvoiceDate]", _genFun.GetDateString(dtPatient.Rows(0).Item("BMD_DATE"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[PatientNo]", (""))
                    _FileData = _FileData.Replace("[InvoiceNo]", "")
                    _FileData = _FileData.Replace("[Name]", "")
                    _FileData = _FileData.Replace("[InvoiceDate]", "")
                End If
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub
#End Region
#Region "NormalValueEdit"
    ''' <summary>
    ''' Renders one row of the normal value edit log for the BmcSlno passed in. TestPdCode,
    ''' MainPdCode, BmcCnt and EditDate come from the query string.
    ''' </summary>
    Private Sub DrawLog_NormalValueEdit(ByVal BmcSlno As String)
        Dim _dt As New DataTable
        Dim _FileData As String = ""
        Dim _genFile As New GenFunction

        Dim objReader As StreamReader
        Try

            ' The template path is fixed under the site root's LabResult\html\Logs folder.
            Dim _FolderPath As String = Server.MapPath("~") & "\LabResult\html\Logs\"
            Dim _oFileInfo As New FileInfo(_FolderPath & "Log_NormalValueEdit.html")
            objReader = _oFileInfo.OpenText

            ' The template is decoded before any values go in, so the encoded values inserted
            ' later are not decoded again.
            _FileData = Server.HtmlDecode(objReader.ReadToEnd())
            objReader.Close()
            ' Patient tokens are filled first. The row tokens below then act on the returned
            ' string.
            PatientInformation(BmcSlno, _FileData)

            Dim _testcode As String = Request.Item("TestPdCode")
            Dim _maincde As String = Request.Item("MainPdCode")
            Dim _bmccnt As String = Request.Item("BmcCnt")
            Dim _strdate As String = Request.Item("EditDate")
            Dim _date As Date
            _genFile.ConvertToDate(_strdate, _date)

            _dt = New LabResultBLL().getNormalValueEditResult(BmcSlno, _testcode, _maincde, _bmccnt, _date)
            ' Kept in ViewState so later postbacks can use the same table without querying again.
            ViewState("DATA") = _dt

            Dim _row() As DataRow
            ' On the first display hidCount is empty, so the row is matched by edit time inside a
            ' one-second window. For example, 14:07:09 selects rows from 14:07:09 inclusive to
            ' 14:07:10 exclusive, which catches stored fractions of that second. Invariant-culture
            ' MM/dd/yyyy is the format DataTable.Select expects inside # date literals.
            If hidCount.Value.Trim.Length <= 0 Then
                _row = _dt.Select("[TSD_EDDATE]>=#" & _date.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "# AND [TSD_EDDATE]<#" & _date.AddSeconds(1).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#")
            Else
                ' Otherwise the row is taken by the rownum held in hidCount. For example, " 3 "
                ' trims to "3", Val gives 3, and the filter compares against '3'.
                _row = _dt.Select("[rownum]='" & Val(hidCount.Value.Trim) & "'")
            End If

            ' Only the first matching row is shown. Its rownum goes into hidCount so the same row
            ' can be found again without the time filter.
            If _row.Count > 0 Then
                hidCount.Value = _row(0).Item("rownum")
                ' The numeric result TSN_RESULT wins when present; otherwise the text result
                ' TSC_RESULT is used.
                If IsDBNull(_row(0).Item("TSN_RESULT")) Then
                    _FileData = _FileData.Replace("[Result]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("TSC_RESULT")), "", _row(0).Item("TSC_RESULT"))))
                Else
                    _FileData = _FileData.Replace("[Result]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("TSN_RESULT")), "", _row(0).Item("TSN_RESULT"))))
                End If
                ' The normal value follows the same choice as the result: TSN_NORMAL goes with a
                ' numeric result, TSC_NORMAL with a text one, and it is blank when both results
                ' are null.
                If IsDBNull(_row(0).Item("TSN_RESULT")) And IsDBNull(_row(0).Item("TSC_RESULT")) Then
                    _FileData = _FileData.Replace("[NorMalValue]", "")
                Else
                    If IsDBNull(_row(0).Item("TSN_RESULT")) Then
                        _FileData = _FileData.Replace("[NorMalValue]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("TSC_NORMAL")), "", (_row(0).Item("TSC_NORMAL")))))
                    Else
                        _FileData = _FileData.Replace("[NorMalValue]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("TSN_NORMAL")), "", _row(0).Item("TSN_NORMAL"))))
                    End If
                End If
                _FileData = _FileData.Replace("[PanicValue]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("Panic")), "", _row(0).Item("Panic"))))

                _FileData = _FileData.Replace("[EnterdBy]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("EntredUser")), "", _row(0).Item("EntredUser"))))
                If Not IsDBNull(_row(0).Item("TSD_ENTDATE")) Then
                    _FileData = _FileData.Replace("[EnterdDate]", _genFile.GetDateString(_row(0).Item("TSD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[EnterdDate]", "")
                End If

                _FileData = _FileData.Replace("[ChkedBy]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("ChkUser")), "", _row(0).Item("ChkUser"))))
                If Not IsDBNull(_row(0).Item("TSD_CHECKDATE")) Then
                    _FileData = _FileData.Replace("[ChkedDate]", _genFile.GetDateString(_row(0).Item("TSD_CHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[ChkedDate]", "")
                End If

                _FileData = _FileData.Replace("[PriChkedBy]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("FChkUser")), "", _row(0).Item("FChkUser"))))
                If Not IsDBNull(_row(0).Item("TSD_FCHECKDATE")) Then
                    _FileData = _FileData.Replace("[PriChkedDate]", _genFile.GetDateString(_row(0).Item("TSD_FCHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    _FileData = _FileData.Replace("[PriChkedDate]", "")
                End If

                ' The cancel date is filled only when the action is Cancel, and blanked otherwise.
                If _row(0).Item("ActionName").ToString() = "Cancel" Then
                    If Not IsDBNull(_row(0).Item("TSD_EDDATE")) Then
                        _FileData = _FileData.Replace("[CanceDate]", _genFile.GetDateString(_row(0).Item("TSD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                    Else
                        _FileData = _FileData.Replace("[CanceDate]", "")
                    End If
                End If
                ' Runs for every row. When the Cancel branch has already replaced the token,
                ' nothing is left for this call to change.
                _FileData = _FileData.Replace("[CanceDate]", "")

                _FileData = _FileData.Replace("[User]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("Edituser")), "", _row(0).Item("Edituser"))))
                _FileData = _FileData.Replace("[Action]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("ActionName")), "", _row(0).Item("ActionName"))))
                _FileData = _FileData.Replace("[Reason]", Server.HtmlEncode(IIf(IsDBNull(_row(0).Item("TSC_REASON")), "", _row(0).Item("TSC_REASON"))))
            Else
                ' With no matching row, every row token is blanked so no raw placeholder shows on
                ' the page.
                _FileData = _FileData.Replace("[Result]", "")
                _FileData = _FileData.Replace("[NorMalValue]", "")
                _FileData = _FileData.Replace("[PanicValue]", "")
                _FileData = _FileData.Replace("[EnterdBy]", "")
                _FileData = _FileData.Replace("[EnterdDate]", "")
                _FileData = _FileData.Replace("[ChkedBy]", "")
                _FileData = _FileData.Replace("[ChkedDate]", "")
                _FileData = _FileData.Replace("[PriChkedBy]", "")
                _FileData = _FileData.Replace("[PriChkedDate]", "")
                _FileData = _FileData.Replace("[CanceDate]", "")
                _FileData = _FileData.Replace("[User]", "")
                _FileData = _FileData.Replace("[Action]", "")
                _FileData = _FileData.Replace("[Reason]", "")
                ' The navigation buttons are disabled because there is no current row to move
                ' from.
                btnMoveFirst.Disabled = True : btnMoveLast.Disabled = True : btnMoveNext.Disabled = True : btnMovePrev.Disabled = True
            End If
            ' Assigned only after all replacements succeed. If an exception is thrown earlier,
            ' PrintAreaDiv keeps whatever it held before.
            PrintAreaDiv.InnerHtml = _FileData
        Catch ex As Exception
            ' The user sees a generic error message through client script, while the full details
            ' go to the log file.
            _genFun.RunScript(Me, "ShowError('Error','Error on loading list');")
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub

#End Region

End Class
