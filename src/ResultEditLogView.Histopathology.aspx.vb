#Region " Imports "
Imports System.IO
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.Text

#End Region

#Region " Partial Class LabResult_ResultEditLogView "

Partial Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The four record-navigation buttons, which DrawHistopathologyresult disables together when no
    ''' version matches.
    ''' </summary>
    Protected WithEvents btnMoveFirst As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnMovePrev As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnMoveNext As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnMoveLast As Global.System.Web.UI.HtmlControls.HtmlInputButton

#Region "View Edit Histopathology Result Log"
    ''' <summary>
    ''' Shows one version of a histopathology result. On the first call, EditDateString picks the
    ''' version whose hpd_eddate falls in that second; after that, the row number kept in hidCount
    ''' picks it. The Log_Histopathology.html template is filled with that version's fields,
    ''' sections are shown or hidden from the histopathology settings, and the result goes into
    ''' PrintAreaDiv.
    ''' </summary>
    Private Sub DrawHistopathologyresult(ByVal BmcSlno As String, ByVal EditDateString As String, ByVal BmcCnt As String, ByVal TestPdCode As String)
        Dim dt As New DataTable
        Dim strhtml As String = ""
        Dim GenFun As New GenFunction
        Try
            Dim strPath As String = Server.MapPath("~") & "\LabResult\html\Logs\"
            Dim fInfo As IO.FileInfo
            fInfo = New FileInfo(strPath & "Log_Histopathology.html")
            Dim strstream As StreamReader
            strstream = fInfo.OpenText
            ' Only the template is HTML-decoded, before any data goes in. Each data value below is
            ' HTML-encoded, and decoding after that would undo the encoding.
            strhtml = Server.HtmlDecode(strstream.ReadToEnd)
            strstream.Close()
            PatientInformation(BmcSlno, strhtml)
            ' Request searches the query string, form, cookies and server variables in turn. A
            ' missing MainPdCode is Nothing, which Fill sends as NULL, so the query returns no
            ' rows and the empty-template branch runs.
            Dim MnPdCode As String = Request("MainPdCode")
            Dim dDateTime As DateTime
            ' The Boolean result is not checked. When the text does not match the format,
            ' TryParseExact leaves dDateTime at DateTime.MinValue, and the date filter below then
            ' finds no version.
            GenFun.ConvertToDate(EditDateString, dDateTime, "dd/MM/yyyy hh:mm:ss tt")
            dt = New LabResultBLL().GetHistopathologyEditDetails(BmcSlno, TestPdCode, MnPdCode, BmcCnt)
            ' The whole version table goes into ViewState under "DATA", which is kept in the page
            ' and comes back on postback.
            Me.ViewState("DATA") = dt

            Dim dr() As DataRow
            ' A blank hidCount means no version has been shown yet, so the version is found by
            ' date. Once a version is drawn, hidCount holds its rownum, and that is used instead.
            If hidCount.Value.Trim.Length <= 0 Then
                ' DataTable.Select reads #…# date literals in month-first invariant form, hence
                ' the reformat to MM/dd/yyyy HH:mm:ss. The window is one second wide because the
                ' edit date text has no fractions while the stored timestamp may have them. For
                ' example, an edit string ending 02:15:09 PM keeps rows from 14:15:09 up to, but
                ' not including, 14:15:10 of that day.
                dr = dt.Select("[HPD_EDDATE]>=#" & dDateTime.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "# AND [HPD_EDDATE]<#" & dDateTime.AddSeconds(1).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#")
            Else
                ' Val turns the trimmed text into a number, so non-numeric text gives 0, which
                ' matches no rownum because row_number starts at 1.
                dr = dt.Select("[rownum]='" & Val(hidCount.Value.Trim) & "'")
            End If

            ' If more than one row matched, dr(0), the first in table order, is the one shown.
            If dr.Count > 0 Then
                Dim dtSettings As New DataTable
                dtSettings = New LabResultBLL().GetHistopathologySettings()
                ' Text fields are HTML-encoded before they go into the template, and a DBNull
                ' field clears its placeholder so the bracketed name never shows.
                If Not IsDBNull(dr(0)("HPC_DOCTOR")) Then
                    strhtml = strhtml.Replace("[RefDoc]", HttpUtility.HtmlEncode(dr(0)("HPC_DOCTOR").ToString()))
                Else
                    strhtml = strhtml.Replace("[RefDoc]", "")
                End If

                If Not IsDBNull(dr(0)("HDC_HOSP")) Then
                    strhtml = strhtml.Replace("[Hospital]", HttpUtility.HtmlEncode(dr(0)("HDC_HOSP").ToString()))
                Else
                    strhtml = strhtml.Replace("[Hospital]", "")
                End If

                If Not IsDBNull(dr(0)("HPD_RECVD")) Then
                    ' Dates are written day-first with a 12-hour clock, for example 14:05 as
                    ' 02:05:00 PM, the same shape as the edit date text this method receives.
                    strhtml = strhtml.Replace("[RecvOn]", New GenFunction().GetDateString(dr(0)("HPD_RECVD"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    strhtml = strhtml.Replace("[RecvOn]", "")
                End If

                If Not IsDBNull(dr(0)("HPD_REPORTON")) Then
                    strhtml = strhtml.Replace("[ReportOn]", New GenFunction().GetDateString(dr(0)("HPD_REPORTON"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    strhtml = strhtml.Replace("[ReportOn]", "")
                End If

                If Not IsDBNull(dr(0)("LAB_NO")) Then
                    strhtml = strhtml.Replace("[LabNo]", HttpUtility.HtmlEncode(dr(0)("LAB_NO").ToString()))
                Else
                    strhtml = strhtml.Replace("[LabNo]", "")
                End If

                ' dtSettings rows are taken by position in hpc_order order: 0 for the specimen
                ' count, 2 for clinical history, 3 for clinical impression, 4 for gross
                ' description, 5 for microscopic description, 6 for diagnosis and 7 for comments.
                ' The table therefore needs at least eight rows, or the lookup throws and ends in
                ' the Catch. Status Y shows the section, with HPC_DISPNAME, three non-breaking
                ' spaces and a colon as its heading.
                If dtSettings.Rows(0)("HPC_STATUS") = "Y" Then
                    strhtml = strhtml.Replace("[NoOfSpecimenHead]", "" & dtSettings.Rows(0)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                    If IsDBNull(dr(0)("HPC_SPECIMEN")) Then
                        strhtml = strhtml.Replace("[NoOfSpecimen]", "")
                    Else
                        strhtml = strhtml.Replace("[NoOfSpecimen]", HttpUtility.HtmlEncode(dr(0)("HPC_SPECIMEN").ToString()))
                    End If
                Else
                    ' For any status other than Y, the section's style placeholder becomes
                    ' display:none, which hides it in the template, and its heading and value
                    ' placeholders are cleared.
                    strhtml = strhtml.Replace("[specimen]", "display:none;")
                    strhtml = strhtml.Replace("[NoOfSpecimen]", "")
                    strhtml = strhtml.Replace("[NoOfSpecimenHead]", "")
                End If

                If dtSettings.Rows(2)("HPC_STATUS") = "Y" Then
                    strhtml = strhtml.Replace("[ClinicalHistoryHead]", "" & dtSettings.Rows(2)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                    If IsDBNull(dr(0)("HPC_HISTORY")) Then
                        strhtml = strhtml.Replace("[ClinicalHistory]", "")
                    Else
                        strhtml = strhtml.Replace("[ClinicalHistory]", HttpUtility.HtmlEncode(dr(0)("HPC_HISTORY").ToString()))
                    End If
                Else
                    strhtml = strhtml.Replace("[ClinicalH]", "display:none;")
                    strhtml = strhtml.Replace("[ClinicalHistory]", "")
                    strhtml = strhtml.Replace("[ClinicalHistoryHead]", "")
                End If

                If dtSettings.Rows(3)("HPC_STATUS") = "Y" Then
                    strhtml = strhtml.Replace("[ClinicalImpressionHead]", "" & dtSettings.Rows(3)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                    If IsDBNull(dr(0)("HPC_CLINICAL")) Then
                        strhtml = strhtml.Replace("[ClinicalImpression]", "")
                    Else
                        strhtml = strhtml.Replace("[ClinicalImpression]", HttpUtility.HtmlEncode(dr(0)("HPC_CLINICAL").ToString()))
                    End If
                Else
                    strhtml = strhtml.Replace("[ClinicalI]", "display:none;")
                    strhtml = strhtml.Replace("[ClinicalImpression]", "")
                    strhtml = strhtml.Replace("[ClinicalImpressionHead]", "")
                End If

                If dtSettings.Rows(4)("HPC_STATUS") = "Y" Then
                    strhtml = strhtml.Replace("[GrossDescriptionHead]", "" & dtSettings.Rows(4)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                    If IsDBNull(dr(0)("HPC_MACROSCOPIC")) Then
                        strhtml = strhtml.Replace("[GrossDescription]", "")
                    Else
                        strhtml = strhtml.Replace("[GrossDescription]", HttpUtility.HtmlEncode(dr(0)("HPC_MACROSCOPIC").ToString()))
                    End If
                Else
                    strhtml = strhtml.Replace("[GrosDesc]", "display:none;")
                    strhtml = strhtml.Replace("[GrossDescription]", "")
                    strhtml = strhtml.Replace("[GrossDescriptionHead]", "")
                End If

                If dtSettings.Rows(5)("HPC_STATUS") = "Y" Then
                    strhtml = strhtml.Replace("[MicroDescriptionHead]", "" & dtSettings.Rows(5)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                    If IsDBNull(dr(0)("HPC_MICROSCOPIC")) Then
                        strhtml = strhtml.Replace("[MicroDescription]", "")
                    Else
                        strhtml = strhtml.Replace("[MicroDescription]", HttpUtility.HtmlEncode(dr(0)("HPC_MICROSCOPIC").ToString()))
                    End If
                Else
                    strhtml = strhtml.Replace("[MicroD]", "display:none;")
                    strhtml = strhtml.Replace("[MicroDescription]", "")
                    strhtml = strhtml.Replace("[MicroDescriptionHead]", "")
                End If

                If dtSettings.Rows(6)("HPC_STATUS") = "Y" Then
                    strhtml = strhtml.Replace("[DaignosisHead]", "" & dtSettings.Rows(6)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                    If IsDBNull(dr(0)("HPC_DIAGNOSIS")) Then
                        strhtml = strhtml.Replace("[Daignosis]", "")
                    Else
                        strhtml = strhtml.Replace("[Daignosis]", HttpUtility.HtmlEncode(dr(0)("HPC_DIAGNOSIS").ToString()))
                    End If
                Else
                    strhtml = strhtml.Replace("[DiagH]", "display:none;")
                    strhtml = strhtml.Replace("[Daignosis]", "")
                    strhtml = strhtml.Replace("[DaignosisHead]", "")
                End If

                ' The comments section has no heading placeholder, and its status governs both the
                ' comment and the comment detail.
                If dtSettings.Rows(7)("HPC_STATUS") = "Y" Then
                    If Not IsDBNull(dr(0)("HDC_COMMENT")) Then
                        strhtml = strhtml.Replace("[Comment]", HttpUtility.HtmlEncode(dr(0)("HDC_COMMENT").ToString()))
                    Else
                        strhtml = strhtml.Replace("[Comment]", "")
                    End If

                    If Not IsDBNull(dr(0)("HDC_COMMENTDETL")) Then
                        strhtml = strhtml.Replace("[CommentDetl]", HttpUtility.HtmlEncode(dr(0)("HDC_COMMENTDETL").ToString()))
                    Else
                        strhtml = strhtml.Replace("[CommentDetl]", "")
                    End If
                Else
                    strhtml = strhtml.Replace("[Comen]", "display:none;")
                    strhtml = strhtml.Replace("[Comment]", "")
                    strhtml = strhtml.Replace("[CommentDetl]", "")
                End If


                ' Additional comments, the done-by user and the edit details are filled whatever
                ' the settings say.
                If Not IsDBNull(dr(0)("HDC_ADDITIONAL")) Then
                    strhtml = strhtml.Replace("[AditionalCommets]", HttpUtility.HtmlEncode(dr(0)("HDC_ADDITIONAL").ToString()))
                Else
                    strhtml = strhtml.Replace("[AditionalCommets]", "")
                End If

                If Not IsDBNull(dr(0)("DONE_BY")) Then
                    strhtml = strhtml.Replace("[DoneBy]", HttpUtility.HtmlEncode(dr(0)("DONE_BY").ToString()))
                Else
                    strhtml = strhtml.Replace("[DoneBy]", "")
                End If

                If Not IsDBNull(dr(0)("HPD_EDDATE")) Then
                    strhtml = strhtml.Replace("[EditDate]", New GenFunction().GetDateString(dr(0)("HPD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                Else
                    strhtml = strhtml.Replace("[EditDate]", "")
                End If

                If Not IsDBNull(dr(0)("EDUSNAME")) Then
                    strhtml = strhtml.Replace("[EditBy]", HttpUtility.HtmlEncode(dr(0)("EDUSNAME").ToString()))
                Else
                    strhtml = strhtml.Replace("[EditBy]", "")
                End If

                ' Keeps the shown version's rownum, so the next call selects by number instead of
                ' by date.
                hidCount.Value = dr(0)("rownum")
            Else
                ' No version matched, so every value and heading placeholder is cleared, including
                ' the site-type specimen ones that the matched branch never touches. The section
                ' style placeholders are left as they are.
                strhtml = strhtml.Replace("[AditionalCommets]", "")
                strhtml = strhtml.Replace("[LabNo]", "")
                strhtml = strhtml.Replace("[RecvOn]", "")
                strhtml = strhtml.Replace("[ReportOn]", "")
                strhtml = strhtml.Replace("[RefDoc]", "")
                strhtml = strhtml.Replace("[Hospital]", "")
                strhtml = strhtml.Replace("[NoOfSpecimenHead]", "")
                strhtml = strhtml.Replace("[NoOfSpecimen]", "")
                strhtml = strhtml.Replace("[SiteTypeSpecimenHead]", "")
                strhtml = strhtml.Replace("[SiteTypeSpecimen]", "")
                strhtml = strhtml.Replace("[ClinicalHistoryHead]", "")
                strhtml = strhtml.Replace("[ClinicalHistory]", "")
                strhtml = strhtml.Replace("[ClinicalImpressionHead]", "")
                strhtml = strhtml.Replace("[ClinicalImpression]", "")
                strhtml = strhtml.Replace("[GrossDescriptionHead]", "")
                strhtml = strhtml.Replace("[GrossDescription]", "")
                strhtml = strhtml.Replace("[MicroDescriptionHead]", "")
                strhtml = strhtml.Replace("[MicroDescription]", "")
                strhtml = strhtml.Replace("[DaignosisHead]", "")
                strhtml = strhtml.Replace("[Daignosis]", "")
                strhtml = strhtml.Replace("[Comment]", "")
                strhtml = strhtml.Replace("[CommentDetl]", "")
                strhtml = strhtml.Replace("[DoneBy]", "")
                strhtml = strhtml.Replace("[EditDate]", "")
                strhtml = strhtml.Replace("[EditBy]", "")
                ' With no version to move from, the first, previous, next and last buttons are
                ' disabled.
                btnMoveFirst.Disabled = True
                btnMoveLast.Disabled = True
                btnMoveNext.Disabled = True
                btnMovePrev.Disabled = True
            End If

            ' Written in both branches, so an unmatched request still shows the template with
            ' blank result fields.
            PrintAreaDiv.InnerHtml = strhtml
        Catch ex As Exception
            ' Any exception, including a missing template file or a missing settings row, shows
            ' the error popup through the ScriptManager, is logged with the page URL, and leaves
            ' PrintAreaDiv as it was.
            GenFun.RunScript(Me, "ShowError('Error','Error on loading list');", True)
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class


#End Region
