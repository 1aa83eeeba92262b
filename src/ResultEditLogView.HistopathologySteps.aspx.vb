Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web.Configuration
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.Script.Serialization
Imports System.Text


Partial Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Renders one entry of a histopathology result's edit log into PrintAreaDiv by stepping
    ''' through the DataTable kept in ViewState("DATA"), whose rownum column numbers the entries
    ''' from 1. The type argument picks the move: "MF" goes to the first entry, "ML" to the last,
    ''' "MN" to the next and "MP" to the previous one. The hidden field hidCount carries the current
    ''' rownum between postbacks, so MN and MP step from it. Each branch reads the HTML template
    ''' from disk, decodes it and passes it to PatientInformation, then replaces bracketed
    ''' placeholders with HTML-encoded row values or blanks, using the rows of
    ''' GetHistopathologySettings to show or hide optional sections. The branches then enable or
    ''' disable the navigation buttons to match the new position, and any exception is logged and
    ''' reported through a ShowError script.
    ''' </summary>
    Private Sub DrawHistopathologyresult(ByVal BmcSlno As String, ByVal EditDateString As String, ByVal BmcCnt As String, ByVal TestPdCode As String, ByVal type As String)
        ' genfun is created before the Try so the Catch can use it to report and log failures. Its
        ' own construction is outside the error handling.
        Dim genfun As New GenFunction
        Try
            ' Only these four type values are handled. Any other value falls through the Select
            ' without effect, so PrintAreaDiv, hidCount and the buttons keep their current state.
            Select Case type
                ' MF targets the entry with rownum 1 and puts the buttons into their start-of-list
                ' state.
                Case "MF"

                    ' The DataTable created here is replaced a few lines below by the table held
                    ' in ViewState, so only that stored table matters.
                    Dim dtTemp As New DataTable
                    Dim Str As String = ""
                    ' Server.MapPath("~") gives the application's physical root. The rest of the
                    ' path is joined with plain backslashes, so the template must sit under
                    ' LabResult\html\Logs beneath that root.
                    Dim dataPath = Server.MapPath("~") & "\LabResult\html\Logs\"
                    Dim file As System.IO.FileInfo
                    file = New System.IO.FileInfo(dataPath & "Log_Histopathology.html")
                    ' FileInfo.OpenText reads the template as UTF-8. A missing or unreadable file
                    ' throws here, and the Catch turns that into the error message and a log entry
                    ' before anything is rendered.
                    Dim sr As System.IO.StreamReader = file.OpenText()
                    ' HtmlDecode turns entity-encoded markup stored in the template back into live
                    ' HTML, so for example "&lt;td&gt;" becomes "<td>". Decoding happens before
                    ' any placeholder is filled, so row values, which are encoded later, are never
                    ' decoded.
                    Str = Server.HtmlDecode(sr.ReadToEnd())
                    sr.Close()

                    ' The patient header part of the template is handed to PatientInformation
                    ' together with the BmcSlno value read from the current request. This happens
                    ' before the log-entry placeholders below are replaced.
                    PatientInformation(Request("BmcSlno"), Str)

                    ' ViewState("DATA") must hold the log DataTable with a rownum column. If
                    ' nothing was stored, dtTemp becomes Nothing, the Rows access on the next line
                    ' throws, and the Catch reports the failure.
                    dtTemp = ViewState("DATA")
                    If dtTemp.Rows.Count > 0 Then
                        ' hidCount is the position memory across postbacks. MN and MP read it back
                        ' to compute where to go, so each successful branch ends by writing the
                        ' rownum actually shown.
                        hidCount.Value = "1"
                        Dim drXray() As DataRow
                        ' DataTable.Select converts the quoted literal to the type of the rownum
                        ' column, so this filter finds entry 1 whether rownum is stored as a
                        ' number or as text.
                        drXray = dtTemp.Select("[rownum]='" & "1" & "'")
                        ' An empty match means the table has rows but none is numbered 1. The Else
                        ' branch then blanks every placeholder and disables all four buttons.
                        If drXray.Count > 0 Then
                            hidCount.Value = drXray(0)("rownum")
                            Dim dttsett As New DataTable
                            Dim BLL As New LabResultBLL()

                            ' The settings table is read by position. Rows 0 and 2 through 7 each
                            ' control one report section through HPC_STATUS and HPC_DISPNAME, so
                            ' the table needs at least eight rows. A shorter table makes the
                            ' indexing throw into the Catch.
                            dttsett = BLL.GetHistopathologySettings()
                            ' Each plain field follows the same pattern: a non-null column is
                            ' HTML-encoded and substituted, and a DBNull column blanks its
                            ' placeholder so the token does not show on the page. For example, a
                            ' value "A & B" is inserted as "A &amp; B" and displays as typed.
                            ' String.Replace fills every occurrence of the token.
                            If IsDBNull(drXray(0)("HPC_DOCTOR")) = False Then
                                Str = Str.Replace("[RefDoc]", HttpUtility.HtmlEncode(drXray(0)("HPC_DOCTOR").ToString()))
                            Else
                                Str = Str.Replace("[RefDoc]", "")
                            End If
                            ' HDC_HOSP fills the [Hospital] token with the same encode-or-blank
                            ' rule.
                            If IsDBNull(drXray(0)("HDC_HOSP")) = False Then
                                Str = Str.Replace("[Hospital]", HttpUtility.HtmlEncode(drXray(0)("HDC_HOSP").ToString()))
                            Else
                                Str = Str.Replace("[Hospital]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_RECVD")) = False Then
                                ' Date columns go through GenFunction.GetDateString with a
                                ' day-first pattern using a 12-hour clock, seconds and an AM/PM
                                ' marker. The returned text is inserted without HTML encoding.
                                Str = Str.Replace("[RecvOn]", New GenFunction().GetDateString(drXray(0)("HPD_RECVD"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[RecvOn]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_REPORTON")) = False Then
                                ' HPD_REPORTON uses the same date pattern as HPD_RECVD, so both
                                ' dates render in one format.
                                Str = Str.Replace("[ReportOn]", New GenFunction().GetDateString(drXray(0)("HPD_REPORTON"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[ReportOn]", "")
                            End If
                            ' LAB_NO is inserted as encoded text, so any characters it holds are
                            ' shown literally.
                            If IsDBNull(drXray(0)("LAB_NO")) = False Then
                                Str = Str.Replace("[LabNo]", HttpUtility.HtmlEncode(drXray(0)("LAB_NO").ToString()))
                            Else
                                Str = Str.Replace("[LabNo]", "")
                            End If
                            ' An HPC_STATUS of "Y" turns the specimen section on. Its heading
                            ' token receives the configured display name followed by three
                            ' non-breaking spaces and a colon, so a display name "Specimen" yields
                            ' "Specimen&nbsp;&nbsp;&nbsp;:". Any other status, including a blank
                            ' one, takes the Else path and hides the section.
                            If dttsett.Rows(0)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[NoOfSpecimenHead]", "" & dttsett.Rows(0)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_SPECIMEN")) = True Then
                                    Str = Str.Replace("[NoOfSpecimen]", "")
                                Else
                                    Str = Str.Replace("[NoOfSpecimen]", HttpUtility.HtmlEncode(drXray(0)("HPC_SPECIMEN").ToString()))
                                End If
                            Else
                                ' When the section is off, the [specimen] style token becomes
                                ' display:none;, which hides the template element that carries it.
                                ' The heading and value tokens are blanked as well. Because the
                                ' style token and the value tokens have different names, a
                                ' template change has to keep all three in step.
                                Str = Str.Replace("[specimen]", "display:none;")
                                Str = Str.Replace("[NoOfSpecimen]", "")
                                Str = Str.Replace("[NoOfSpecimenHead]", "")
                            End If
                            ' Settings row 2 controls the clinical-history section, which is
                            ' filled from HPC_HISTORY. Settings row 1 is not read anywhere in this
                            ' method.
                            If dttsett.Rows(2)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalHistoryHead]", "" & dttsett.Rows(2)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_HISTORY")) = True Then
                                    Str = Str.Replace("[ClinicalHistory]", "")
                                Else
                                    Str = Str.Replace("[ClinicalHistory]", HttpUtility.HtmlEncode(drXray(0)("HPC_HISTORY").ToString()))
                                End If
                            Else
                                ' [ClinicalH] is the style token for the history section. Replace
                                ' matches tokens exactly and with case, so it must be spelled
                                ' exactly as in the template.
                                Str = Str.Replace("[ClinicalH]", "display:none;")
                                Str = Str.Replace("[ClinicalHistory]", "")
                                Str = Str.Replace("[ClinicalHistoryHead]", "")
                            End If
                            ' Settings row 3 controls the clinical-impression section, which takes
                            ' its value from HPC_CLINICAL and is hidden through the [ClinicalI]
                            ' token.
                            If dttsett.Rows(3)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalImpressionHead]", "" & dttsett.Rows(3)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_CLINICAL")) = True Then
                                    Str = Str.Replace("[ClinicalImpression]", "")
                                Else
                                    Str = Str.Replace("[ClinicalImpression]", HttpUtility.HtmlEncode(drXray(0)("HPC_CLINICAL").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalI]", "display:none;")
                                Str = Str.Replace("[ClinicalImpression]", "")
                                Str = Str.Replace("[ClinicalImpressionHead]", "")
                            End If
                            ' Settings row 4 controls the gross-description section. It is filled
                            ' from HPC_MACROSCOPIC, and its style token is spelled [GrosDesc],
                            ' which must match the template character for character.
                            If dttsett.Rows(4)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[GrossDescriptionHead]", "" & dttsett.Rows(4)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MACROSCOPIC")) = True Then
                                    Str = Str.Replace("[GrossDescription]", "")
                                Else
                                    Str = Str.Replace("[GrossDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MACROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[GrosDesc]", "display:none;")
                                Str = Str.Replace("[GrossDescription]", "")
                                Str = Str.Replace("[GrossDescriptionHead]", "")
                            End If
                            ' Settings row 5 controls the microscopic section, which is filled
                            ' from HPC_MICROSCOPIC and hidden through [MicroD].
                            If dttsett.Rows(5)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[MicroDescriptionHead]", "" & dttsett.Rows(5)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MICROSCOPIC")) = True Then
                                    Str = Str.Replace("[MicroDescription]", "")
                                Else
                                    Str = Str.Replace("[MicroDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MICROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[MicroD]", "display:none;")
                                Str = Str.Replace("[MicroDescription]", "")
                                Str = Str.Replace("[MicroDescriptionHead]", "")
                            End If
                            ' Settings row 6 controls the diagnosis section, filled from
                            ' HPC_DIAGNOSIS. The tokens are spelled [DaignosisHead] and
                            ' [Daignosis], and because Replace is an exact match, the template
                            ' must use those same spellings.
                            If dttsett.Rows(6)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[DaignosisHead]", "" & dttsett.Rows(6)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_DIAGNOSIS")) = True Then
                                    Str = Str.Replace("[Daignosis]", "")
                                Else
                                    Str = Str.Replace("[Daignosis]", HttpUtility.HtmlEncode(drXray(0)("HPC_DIAGNOSIS").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[DiagH]", "display:none;")
                                Str = Str.Replace("[Daignosis]", "")
                                Str = Str.Replace("[DaignosisHead]", "")
                            End If
                            ' Settings row 7 works differently from the others. No heading is
                            ' built from HPC_DISPNAME. When the section is on, two value tokens,
                            ' [Comment] and [CommentDetl], are filled. When it is off, the [Comen]
                            ' style token gets display:none;.
                            If dttsett.Rows(7)("HPC_STATUS") = "Y" Then
                                If IsDBNull(drXray(0)("HDC_COMMENT")) = False Then
                                    Str = Str.Replace("[Comment]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENT").ToString()))
                                Else
                                    Str = Str.Replace("[Comment]", "")
                                End If
                                If IsDBNull(drXray(0)("HDC_COMMENTDETL")) = False Then
                                    Str = Str.Replace("[CommentDetl]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENTDETL").ToString()))
                                Else
                                    Str = Str.Replace("[CommentDetl]", "")
                                End If
                            Else
                                Str = Str.Replace("[Comen]", "display:none;")
                                Str = Str.Replace("[Comment]", "")
                                Str = Str.Replace("[CommentDetl]", "")
                            End If
                            ' The additional comments, done-by, edit date and edited-by fields
                            ' have no switch in the settings table. They are always filled from
                            ' the row, or blanked when the column is DBNull.
                            If IsDBNull(drXray(0)("HDC_ADDITIONAL")) = False Then
                                Str = Str.Replace("[AditionalCommets]", HttpUtility.HtmlEncode(drXray(0)("HDC_ADDITIONAL").ToString()))
                            Else
                                Str = Str.Replace("[AditionalCommets]", "")
                            End If
                            ' DONE_BY and EDUSNAME are inserted as encoded text, while HPD_EDDATE
                            ' below is formatted with the same date pattern as the received and
                            ' report dates.
                            If IsDBNull(drXray(0)("DONE_BY")) = False Then
                                Str = Str.Replace("[DoneBy]", HttpUtility.HtmlEncode(drXray(0)("DONE_BY").ToString()))
                            Else
                                Str = Str.Replace("[DoneBy]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_EDDATE")) = False Then
                                Str = Str.Replace("[EditDate]", New GenFunction().GetDateString(drXray(0)("HPD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[EditDate]", "")
                            End If
                            If IsDBNull(drXray(0)("EDUSNAME")) = False Then
                                Str = Str.Replace("[EditBy]", HttpUtility.HtmlEncode(drXray(0)("EDUSNAME").ToString()))
                            Else
                                Str = Str.Replace("[EditBy]", "")
                            End If
                            ' The matched row's rownum is written back to the hidden field, which
                            ' is 1 in this branch. The field value is converted to a string
                            ' implicitly.
                            hidCount.Value = drXray(0)("rownum")
                            ' At the first entry, Next and Last are enabled and Previous and First
                            ' disabled. With a one-row table Next still stays enabled. Pressing it
                            ' leads into the MN range check, which resets the position to 1
                            ' without redrawing the report.
                            btnMoveLast.Disabled = False
                            btnMoveNext.Disabled = False
                            btnMovePrev.Disabled = True
                            btnMoveFirst.Disabled = True
                        Else
                            ' The table has rows but none numbered 1. Every value and heading
                            ' placeholder is blanked, including the [SiteTypeSpecimen] pair, which
                            ' the found branch does not fill. The section style tokens are not
                            ' replaced on this path.
                            Str = Str.Replace("[AditionalCommets]", "")
                            Str = Str.Replace("[LabNo]", "")
                            Str = Str.Replace("[RecvOn]", "")
                            Str = Str.Replace("[ReportOn]", "")
                            Str = Str.Replace("[RefDoc]", "")
                            Str = Str.Replace("[Hospital]", "")
                            Str = Str.Replace("[NoOfSpecimenHead]", "")
                            Str = Str.Replace("[NoOfSpecimen]", "")
                            Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                            Str = Str.Replace("[SiteTypeSpecimen]", "")
                            Str = Str.Replace("[ClinicalHistoryHead]", "")
                            Str = Str.Replace("[ClinicalHistory]", "")
                            Str = Str.Replace("[ClinicalImpressionHead]", "")
                            Str = Str.Replace("[ClinicalImpression]", "")
                            Str = Str.Replace("[GrossDescriptionHead]", "")
                            Str = Str.Replace("[GrossDescription]", "")
                            Str = Str.Replace("[MicroDescriptionHead]", "")
                            Str = Str.Replace("[MicroDescription]", "")
                            Str = Str.Replace("[DaignosisHead]", "")
                            Str = Str.Replace("[Daignosis]", "")
                            Str = Str.Replace("[Comment]", "")
                            Str = Str.Replace("[CommentDetl]", "")
                            Str = Str.Replace("[DoneBy]", "")
                            Str = Str.Replace("[EditDate]", "")
                            Str = Str.Replace("[EditBy]", "")
                            ' With no entry to show, all four navigation buttons are disabled, so
                            ' the user cannot step from this state.
                            btnMoveFirst.Disabled = True
                            btnMoveLast.Disabled = True
                            btnMoveNext.Disabled = True
                            btnMovePrev.Disabled = True
                        End If
                    Else
                        ' ViewState holds an empty table. The placeholders are blanked the same
                        ' way, but the buttons are not touched here, so they keep whatever state
                        ' they had from the markup or an earlier postback.
                        Str = Str.Replace("[AditionalCommets]", "")
                        Str = Str.Replace("[LabNo]", "")
                        Str = Str.Replace("[RecvOn]", "")
                        Str = Str.Replace("[ReportOn]", "")
                        Str = Str.Replace("[RefDoc]", "")
                        Str = Str.Replace("[Hospital]", "")
                        Str = Str.Replace("[NoOfSpecimenHead]", "")
                        Str = Str.Replace("[NoOfSpecimen]", "")
                        Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                        Str = Str.Replace("[SiteTypeSpecimen]", "")
                        Str = Str.Replace("[ClinicalHistoryHead]", "")
                        Str = Str.Replace("[ClinicalHistory]", "")
                        Str = Str.Replace("[ClinicalImpressionHead]", "")
                        Str = Str.Replace("[ClinicalImpression]", "")
                        Str = Str.Replace("[GrossDescriptionHead]", "")
                        Str = Str.Replace("[GrossDescription]", "")
                        Str = Str.Replace("[MicroDescriptionHead]", "")
                        Str = Str.Replace("[MicroDescription]", "")
                        Str = Str.Replace("[DaignosisHead]", "")
                        Str = Str.Replace("[Daignosis]", "")
                        Str = Str.Replace("[Comment]", "")
                        Str = Str.Replace("[CommentDetl]", "")
                        Str = Str.Replace("[DoneBy]", "")
                        Str = Str.Replace("[EditDate]", "")
                        Str = Str.Replace("[EditBy]", "")
                    End If
                    ' The finished string is assigned to PrintAreaDiv as raw HTML, replacing its
                    ' earlier content. This line runs only when the branch completed without an
                    ' exception.
                    PrintAreaDiv.InnerHtml = Str
                ' ML targets the last entry. It differs from MF only in the rownum it looks up and
                ' the button states it sets at the end.
                Case "ML"
                    ' The template loading and PatientInformation call repeat the MF branch step
                    ' for step, so a change to the template path or header handling has to be made
                    ' in all four branches.
                    Dim dtTemp As New DataTable
                    Dim Str As String = ""
                    Dim dataPath = Server.MapPath("~") & "\LabResult\html\Logs\"
                    Dim file As System.IO.FileInfo
                    file = New System.IO.FileInfo(dataPath & "Log_Histopathology.html")
                    Dim sr As System.IO.StreamReader = file.OpenText()
                    Str = Server.HtmlDecode(sr.ReadToEnd())
                    sr.Close()

                    PatientInformation(Request("BmcSlno"), Str)

                    ' The same ViewState table is used, so a missing table throws into the Catch
                    ' exactly as in MF.
                    dtTemp = ViewState("DATA")
                    If dtTemp.Rows.Count > 0 Then


                        ' hidCount first receives the row count and is then overwritten by the
                        ' matched rownum.
                        hidCount.Value = dtTemp.Rows.Count
                        Dim drXray() As DataRow
                        ' The last entry is found by looking up rownum equal to the row count,
                        ' which assumes rownum runs from 1 to N without gaps. With four rows the
                        ' filter looks for '4'. If no row carries that number, the Else branch
                        ' below blanks the report and disables every button.
                        drXray = dtTemp.Select("[rownum]='" & dtTemp.Rows.Count & "'")
                        If drXray.Count > 0 Then
                            hidCount.Value = drXray(0)("rownum")
                            Dim dttsett As New DataTable
                            Dim BLL As New LabResultBLL()

                            ' The settings are fetched again on every navigation click, so each
                            ' move makes its own GetHistopathologySettings call through a fresh
                            ' LabResultBLL.
                            dttsett = BLL.GetHistopathologySettings()
                            ' The field substitution from here down is a separate copy of the MF
                            ' block. A renamed column or placeholder has to be changed in all four
                            ' copies, or one navigation direction will render differently.
                            If IsDBNull(drXray(0)("HPC_DOCTOR")) = False Then
                                Str = Str.Replace("[RefDoc]", HttpUtility.HtmlEncode(drXray(0)("HPC_DOCTOR").ToString()))
                            Else
                                Str = Str.Replace("[RefDoc]", "")
                            End If
                            If IsDBNull(drXray(0)("HDC_HOSP")) = False Then
                                Str = Str.Replace("[Hospital]", HttpUtility.HtmlEncode(drXray(0)("HDC_HOSP").ToString()))
                            Else
                                Str = Str.Replace("[Hospital]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_RECVD")) = False Then
                                Str = Str.Replace("[RecvOn]", New GenFunction().GetDateString(drXray(0)("HPD_RECVD"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[RecvOn]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_REPORTON")) = False Then
                                Str = Str.Replace("[ReportOn]", New GenFunction().GetDateString(drXray(0)("HPD_REPORTON"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[ReportOn]", "")
                            End If
                            If IsDBNull(drXray(0)("LAB_NO")) = False Then
                                Str = Str.Replace("[LabNo]", HttpUtility.HtmlEncode(drXray(0)("LAB_NO").ToString()))
                            Else
                                Str = Str.Replace("[LabNo]", "")
                            End If
                            ' The section switches use the same settings row positions as in MF: 0
                            ' specimen, 2 history, 3 impression, 4 gross, 5 microscopic, 6
                            ' diagnosis and 7 comments.
                            If dttsett.Rows(0)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[NoOfSpecimenHead]", "" & dttsett.Rows(0)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_SPECIMEN")) = True Then
                                    Str = Str.Replace("[NoOfSpecimen]", "")
                                Else
                                    Str = Str.Replace("[NoOfSpecimen]", HttpUtility.HtmlEncode(drXray(0)("HPC_SPECIMEN").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[specimen]", "display:none;")
                                Str = Str.Replace("[NoOfSpecimen]", "")
                                Str = Str.Replace("[NoOfSpecimenHead]", "")
                            End If
                            If dttsett.Rows(2)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalHistoryHead]", "" & dttsett.Rows(2)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_HISTORY")) = True Then
                                    Str = Str.Replace("[ClinicalHistory]", "")
                                Else
                                    Str = Str.Replace("[ClinicalHistory]", HttpUtility.HtmlEncode(drXray(0)("HPC_HISTORY").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalH]", "display:none;")
                                Str = Str.Replace("[ClinicalHistory]", "")
                                Str = Str.Replace("[ClinicalHistoryHead]", "")
                            End If
                            If dttsett.Rows(3)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalImpressionHead]", "" & dttsett.Rows(3)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_CLINICAL")) = True Then
                                    Str = Str.Replace("[ClinicalImpression]", "")
                                Else
                                    Str = Str.Replace("[ClinicalImpression]", HttpUtility.HtmlEncode(drXray(0)("HPC_CLINICAL").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalI]", "display:none;")
                                Str = Str.Replace("[ClinicalImpression]", "")
                                Str = Str.Replace("[ClinicalImpressionHead]", "")
                            End If
                            If dttsett.Rows(4)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[GrossDescriptionHead]", "" & dttsett.Rows(4)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MACROSCOPIC")) = True Then
                                    Str = Str.Replace("[GrossDescription]", "")
                                Else
                                    Str = Str.Replace("[GrossDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MACROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[GrosDesc]", "display:none;")
                                Str = Str.Replace("[GrossDescription]", "")
                                Str = Str.Replace("[GrossDescriptionHead]", "")
                            End If
                            If dttsett.Rows(5)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[MicroDescriptionHead]", "" & dttsett.Rows(5)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MICROSCOPIC")) = True Then
                                    Str = Str.Replace("[MicroDescription]", "")
                                Else
                                    Str = Str.Replace("[MicroDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MICROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[MicroD]", "display:none;")
                                Str = Str.Replace("[MicroDescription]", "")
                                Str = Str.Replace("[MicroDescriptionHead]", "")
                            End If
                            If dttsett.Rows(6)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[DaignosisHead]", "" & dttsett.Rows(6)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_DIAGNOSIS")) = True Then
                                    Str = Str.Replace("[Daignosis]", "")
                                Else
                                    Str = Str.Replace("[Daignosis]", HttpUtility.HtmlEncode(drXray(0)("HPC_DIAGNOSIS").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[DiagH]", "display:none;")
                                Str = Str.Replace("[Daignosis]", "")
                                Str = Str.Replace("[DaignosisHead]", "")
                            End If
                            ' The comment section again fills two tokens and has no heading token,
                            ' matching the MF copy.
                            If dttsett.Rows(7)("HPC_STATUS") = "Y" Then
                                If IsDBNull(drXray(0)("HDC_COMMENT")) = False Then
                                    Str = Str.Replace("[Comment]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENT").ToString()))
                                Else
                                    Str = Str.Replace("[Comment]", "")
                                End If
                                If IsDBNull(drXray(0)("HDC_COMMENTDETL")) = False Then
                                    Str = Str.Replace("[CommentDetl]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENTDETL").ToString()))
                                Else
                                    Str = Str.Replace("[CommentDetl]", "")
                                End If
                            Else
                                Str = Str.Replace("[Comen]", "display:none;")
                                Str = Str.Replace("[Comment]", "")
                                Str = Str.Replace("[CommentDetl]", "")
                            End If
                            ' The ungated fields are filled the same way here regardless of
                            ' settings.
                            If IsDBNull(drXray(0)("HDC_ADDITIONAL")) = False Then
                                Str = Str.Replace("[AditionalCommets]", HttpUtility.HtmlEncode(drXray(0)("HDC_ADDITIONAL").ToString()))
                            Else
                                Str = Str.Replace("[AditionalCommets]", "")
                            End If
                            If IsDBNull(drXray(0)("DONE_BY")) = False Then
                                Str = Str.Replace("[DoneBy]", HttpUtility.HtmlEncode(drXray(0)("DONE_BY").ToString()))
                            Else
                                Str = Str.Replace("[DoneBy]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_EDDATE")) = False Then
                                Str = Str.Replace("[EditDate]", New GenFunction().GetDateString(drXray(0)("HPD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[EditDate]", "")
                            End If
                            If IsDBNull(drXray(0)("EDUSNAME")) = False Then
                                Str = Str.Replace("[EditBy]", HttpUtility.HtmlEncode(drXray(0)("EDUSNAME").ToString()))
                            Else
                                Str = Str.Replace("[EditBy]", "")
                            End If
                            ' The matched rownum, equal to the row count here, becomes the current
                            ' position for later MN and MP clicks.
                            hidCount.Value = drXray(0)("rownum")
                            ' At the last entry, Next and Last are disabled and Previous and First
                            ' enabled. With a one-row table Previous stays reachable, and pressing
                            ' it reaches the MP check that resets the position to 1.
                            btnMoveLast.Disabled = True
                            btnMoveNext.Disabled = True
                            btnMovePrev.Disabled = False
                            btnMoveFirst.Disabled = False
                        Else
                            ' No row carries rownum equal to the row count. Everything is blanked
                            ' and navigation is locked, as in the matching MF branch.
                            Str = Str.Replace("[AditionalCommets]", "")
                            Str = Str.Replace("[LabNo]", "")
                            Str = Str.Replace("[RecvOn]", "")
                            Str = Str.Replace("[ReportOn]", "")
                            Str = Str.Replace("[RefDoc]", "")
                            Str = Str.Replace("[Hospital]", "")
                            Str = Str.Replace("[NoOfSpecimenHead]", "")
                            Str = Str.Replace("[NoOfSpecimen]", "")
                            Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                            Str = Str.Replace("[SiteTypeSpecimen]", "")
                            Str = Str.Replace("[ClinicalHistoryHead]", "")
                            Str = Str.Replace("[ClinicalHistory]", "")
                            Str = Str.Replace("[ClinicalImpressionHead]", "")
                            Str = Str.Replace("[ClinicalImpression]", "")
                            Str = Str.Replace("[GrossDescriptionHead]", "")
                            Str = Str.Replace("[GrossDescription]", "")
                            Str = Str.Replace("[MicroDescriptionHead]", "")
                            Str = Str.Replace("[MicroDescription]", "")
                            Str = Str.Replace("[DaignosisHead]", "")
                            Str = Str.Replace("[Daignosis]", "")
                            Str = Str.Replace("[Comment]", "")
                            Str = Str.Replace("[CommentDetl]", "")
                            Str = Str.Replace("[DoneBy]", "")
                            Str = Str.Replace("[EditDate]", "")
                            Str = Str.Replace("[EditBy]", "")
                            btnMoveFirst.Disabled = True
                            btnMoveLast.Disabled = True
                            btnMoveNext.Disabled = True
                            btnMovePrev.Disabled = True
                        End If
                    Else
                        ' Empty table: the placeholders are blanked and the button states are left
                        ' unchanged.
                        Str = Str.Replace("[AditionalCommets]", "")
                        Str = Str.Replace("[LabNo]", "")
                        Str = Str.Replace("[RecvOn]", "")
                        Str = Str.Replace("[ReportOn]", "")
                        Str = Str.Replace("[RefDoc]", "")
                        Str = Str.Replace("[Hospital]", "")
                        Str = Str.Replace("[NoOfSpecimenHead]", "")
                        Str = Str.Replace("[NoOfSpecimen]", "")
                        Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                        Str = Str.Replace("[SiteTypeSpecimen]", "")
                        Str = Str.Replace("[ClinicalHistoryHead]", "")
                        Str = Str.Replace("[ClinicalHistory]", "")
                        Str = Str.Replace("[ClinicalImpressionHead]", "")
                        Str = Str.Replace("[ClinicalImpression]", "")
                        Str = Str.Replace("[GrossDescriptionHead]", "")
                        Str = Str.Replace("[GrossDescription]", "")
                        Str = Str.Replace("[MicroDescriptionHead]", "")
                        Str = Str.Replace("[MicroDescription]", "")
                        Str = Str.Replace("[DaignosisHead]", "")
                        Str = Str.Replace("[Daignosis]", "")
                        Str = Str.Replace("[Comment]", "")
                        Str = Str.Replace("[CommentDetl]", "")
                        Str = Str.Replace("[DoneBy]", "")
                        Str = Str.Replace("[EditDate]", "")
                        Str = Str.Replace("[EditBy]", "")
                    End If
                    ' The rendered last entry replaces the printed area.
                    PrintAreaDiv.InnerHtml = Str
                ' MN steps one entry forward from the rownum held in hidCount.
                Case "MN"

                    Dim dtTemp As New DataTable
                    Dim Str As String = ""
                    Dim dataPath = Server.MapPath("~") & "\LabResult\html\Logs\"
                    Dim file As System.IO.FileInfo
                    file = New System.IO.FileInfo(dataPath & "Log_Histopathology.html")
                    Dim sr As System.IO.StreamReader = file.OpenText()
                    Str = Server.HtmlDecode(sr.ReadToEnd())
                    sr.Close()

                    PatientInformation(Request("BmcSlno"), Str)


                    dtTemp = ViewState("DATA")
                    If dtTemp.Rows.Count > 0 Then
                        ' Val reads the leading number from the hidden field and returns 0 for a
                        ' blank or non-numeric value. So "3" steps to 4, and a blank field steps
                        ' to 1.
                        hidCount.Value = Val(hidCount.Value.Trim()) + 1

                        Dim drXray() As DataRow
                        ' The lookup uses the incremented value and runs before the range check
                        ' below. A value past the end simply matches nothing before the check
                        ' returns.
                        drXray = dtTemp.Select("[rownum]='" & Val(hidCount.Value.Trim) & "'")

                        ' This handles stepping past the end. With four rows and hidCount at 4,
                        ' the step gives 5, and 4 < 5 holds. Next and Last are disabled, hidCount
                        ' goes back to 4, and the method returns without assigning PrintAreaDiv.
                        If dtTemp.Rows.Count < Val(hidCount.Value.Trim) Then
                            btnMoveNext.Disabled = True
                            btnMoveLast.Disabled = True
                            btnMovePrev.Disabled = False
                            btnMoveFirst.Disabled = False
                            hidCount.Value = dtTemp.Rows.Count
                            Exit Sub
                        End If
                        ' Inside the range, the stepped rownum matched a row and the entry is
                        ' rendered.
                        If drXray.Count > 0 Then
                            hidCount.Value = drXray(0)("rownum")
                            Dim dttsett As New DataTable
                            Dim BLL As New LabResultBLL()

                            ' The settings and field substitution repeat the MF copy. The section
                            ' row positions and token names must stay identical across the
                            ' branches.
                            dttsett = BLL.GetHistopathologySettings()
                            If IsDBNull(drXray(0)("HPC_DOCTOR")) = False Then
                                Str = Str.Replace("[RefDoc]", HttpUtility.HtmlEncode(drXray(0)("HPC_DOCTOR").ToString()))
                            Else
                                Str = Str.Replace("[RefDoc]", "")
                            End If
                            If IsDBNull(drXray(0)("HDC_HOSP")) = False Then
                                Str = Str.Replace("[Hospital]", HttpUtility.HtmlEncode(drXray(0)("HDC_HOSP").ToString()))
                            Else
                                Str = Str.Replace("[Hospital]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_RECVD")) = False Then
                                Str = Str.Replace("[RecvOn]", New GenFunction().GetDateString(drXray(0)("HPD_RECVD"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[RecvOn]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_REPORTON")) = False Then
                                Str = Str.Replace("[ReportOn]", New GenFunction().GetDateString(drXray(0)("HPD_REPORTON"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[ReportOn]", "")
                            End If
                            If IsDBNull(drXray(0)("LAB_NO")) = False Then
                                Str = Str.Replace("[LabNo]", HttpUtility.HtmlEncode(drXray(0)("LAB_NO").ToString()))
                            Else
                                Str = Str.Replace("[LabNo]", "")
                            End If
                            ' Specimen section switch, settings row 0, with the same heading
                            ' format of display name, three non-breaking spaces and a colon.
                            If dttsett.Rows(0)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[NoOfSpecimenHead]", "" & dttsett.Rows(0)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_SPECIMEN")) = True Then
                                    Str = Str.Replace("[NoOfSpecimen]", "")
                                Else
                                    Str = Str.Replace("[NoOfSpecimen]", HttpUtility.HtmlEncode(drXray(0)("HPC_SPECIMEN").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[specimen]", "display:none;")
                                Str = Str.Replace("[NoOfSpecimen]", "")
                                Str = Str.Replace("[NoOfSpecimenHead]", "")
                            End If
                            If dttsett.Rows(2)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalHistoryHead]", "" & dttsett.Rows(2)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_HISTORY")) = True Then
                                    Str = Str.Replace("[ClinicalHistory]", "")
                                Else
                                    Str = Str.Replace("[ClinicalHistory]", HttpUtility.HtmlEncode(drXray(0)("HPC_HISTORY").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalH]", "display:none;")
                                Str = Str.Replace("[ClinicalHistory]", "")
                                Str = Str.Replace("[ClinicalHistoryHead]", "")
                            End If
                            If dttsett.Rows(3)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalImpressionHead]", "" & dttsett.Rows(3)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_CLINICAL")) = True Then
                                    Str = Str.Replace("[ClinicalImpression]", "")
                                Else
                                    Str = Str.Replace("[ClinicalImpression]", HttpUtility.HtmlEncode(drXray(0)("HPC_CLINICAL").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalI]", "display:none;")
                                Str = Str.Replace("[ClinicalImpression]", "")
                                Str = Str.Replace("[ClinicalImpressionHead]", "")
                            End If
                            If dttsett.Rows(4)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[GrossDescriptionHead]", "" & dttsett.Rows(4)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MACROSCOPIC")) = True Then
                                    Str = Str.Replace("[GrossDescription]", "")
                                Else
                                    Str = Str.Replace("[GrossDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MACROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[GrosDesc]", "display:none;")
                                Str = Str.Replace("[GrossDescription]", "")
                                Str = Str.Replace("[GrossDescriptionHead]", "")
                            End If
                            If dttsett.Rows(5)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[MicroDescriptionHead]", "" & dttsett.Rows(5)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MICROSCOPIC")) = True Then
                                    Str = Str.Replace("[MicroDescription]", "")
                                Else
                                    Str = Str.Replace("[MicroDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MICROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[MicroD]", "display:none;")
                                Str = Str.Replace("[MicroDescription]", "")
                                Str = Str.Replace("[MicroDescriptionHead]", "")
                            End If
                            If dttsett.Rows(6)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[DaignosisHead]", "" & dttsett.Rows(6)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_DIAGNOSIS")) = True Then
                                    Str = Str.Replace("[Daignosis]", "")
                                Else
                                    Str = Str.Replace("[Daignosis]", HttpUtility.HtmlEncode(drXray(0)("HPC_DIAGNOSIS").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[DiagH]", "display:none;")
                                Str = Str.Replace("[Daignosis]", "")
                                Str = Str.Replace("[DaignosisHead]", "")
                            End If
                            ' Comments are gated by settings row 7 with two value tokens, as in
                            ' the other branches.
                            If dttsett.Rows(7)("HPC_STATUS") = "Y" Then
                                If IsDBNull(drXray(0)("HDC_COMMENT")) = False Then
                                    Str = Str.Replace("[Comment]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENT").ToString()))
                                Else
                                    Str = Str.Replace("[Comment]", "")
                                End If
                                If IsDBNull(drXray(0)("HDC_COMMENTDETL")) = False Then
                                    Str = Str.Replace("[CommentDetl]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENTDETL").ToString()))
                                Else
                                    Str = Str.Replace("[CommentDetl]", "")
                                End If
                            Else
                                Str = Str.Replace("[Comen]", "display:none;")
                                Str = Str.Replace("[Comment]", "")
                                Str = Str.Replace("[CommentDetl]", "")
                            End If
                            ' These ungated fields are always written from the row regardless of
                            ' settings.
                            If IsDBNull(drXray(0)("HDC_ADDITIONAL")) = False Then
                                Str = Str.Replace("[AditionalCommets]", HttpUtility.HtmlEncode(drXray(0)("HDC_ADDITIONAL").ToString()))
                            Else
                                Str = Str.Replace("[AditionalCommets]", "")
                            End If
                            If IsDBNull(drXray(0)("DONE_BY")) = False Then
                                Str = Str.Replace("[DoneBy]", HttpUtility.HtmlEncode(drXray(0)("DONE_BY").ToString()))
                            Else
                                Str = Str.Replace("[DoneBy]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_EDDATE")) = False Then
                                Str = Str.Replace("[EditDate]", New GenFunction().GetDateString(drXray(0)("HPD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[EditDate]", "")
                            End If
                            If IsDBNull(drXray(0)("EDUSNAME")) = False Then
                                Str = Str.Replace("[EditBy]", HttpUtility.HtmlEncode(drXray(0)("EDUSNAME").ToString()))
                            Else
                                Str = Str.Replace("[EditBy]", "")
                            End If
                            ' The matched rownum becomes the new current position.
                            hidCount.Value = drXray(0)("rownum")
                            ' Only First and Previous are enabled here. Next and Last keep their
                            ' earlier state, so landing on the final entry does not disable them
                            ' by itself; the next MN click goes through the reset above.
                            btnMoveFirst.Disabled = False
                            btnMovePrev.Disabled = False
                        Else
                            ' Rows exist but none has the stepped rownum, which can happen when
                            ' rownums have gaps. The report is blanked and all buttons are
                            ' disabled.
                            Str = Str.Replace("[AditionalCommets]", "")
                            Str = Str.Replace("[LabNo]", "")
                            Str = Str.Replace("[RecvOn]", "")
                            Str = Str.Replace("[ReportOn]", "")
                            Str = Str.Replace("[RefDoc]", "")
                            Str = Str.Replace("[Hospital]", "")
                            Str = Str.Replace("[NoOfSpecimenHead]", "")
                            Str = Str.Replace("[NoOfSpecimen]", "")
                            Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                            Str = Str.Replace("[SiteTypeSpecimen]", "")
                            Str = Str.Replace("[ClinicalHistoryHead]", "")
                            Str = Str.Replace("[ClinicalHistory]", "")
                            Str = Str.Replace("[ClinicalImpressionHead]", "")
                            Str = Str.Replace("[ClinicalImpression]", "")
                            Str = Str.Replace("[GrossDescriptionHead]", "")
                            Str = Str.Replace("[GrossDescription]", "")
                            Str = Str.Replace("[MicroDescriptionHead]", "")
                            Str = Str.Replace("[MicroDescription]", "")
                            Str = Str.Replace("[DaignosisHead]", "")
                            Str = Str.Replace("[Daignosis]", "")
                            Str = Str.Replace("[Comment]", "")
                            Str = Str.Replace("[CommentDetl]", "")
                            Str = Str.Replace("[DoneBy]", "")
                            Str = Str.Replace("[EditDate]", "")
                            Str = Str.Replace("[EditBy]", "")
                            btnMoveLast.Disabled = True
                            btnMoveNext.Disabled = True
                            btnMoveFirst.Disabled = True
                            btnMovePrev.Disabled = True
                        End If
                    Else
                        ' Empty table: blanking only, with the buttons left as they were.
                        Str = Str.Replace("[AditionalCommets]", "")
                        Str = Str.Replace("[LabNo]", "")
                        Str = Str.Replace("[RecvOn]", "")
                        Str = Str.Replace("[ReportOn]", "")
                        Str = Str.Replace("[RefDoc]", "")
                        Str = Str.Replace("[Hospital]", "")
                        Str = Str.Replace("[NoOfSpecimenHead]", "")
                        Str = Str.Replace("[NoOfSpecimen]", "")
                        Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                        Str = Str.Replace("[SiteTypeSpecimen]", "")
                        Str = Str.Replace("[ClinicalHistoryHead]", "")
                        Str = Str.Replace("[ClinicalHistory]", "")
                        Str = Str.Replace("[ClinicalImpressionHead]", "")
                        Str = Str.Replace("[ClinicalImpression]", "")
                        Str = Str.Replace("[GrossDescriptionHead]", "")
                        Str = Str.Replace("[GrossDescription]", "")
                        Str = Str.Replace("[MicroDescriptionHead]", "")
                        Str = Str.Replace("[MicroDescription]", "")
                        Str = Str.Replace("[DaignosisHead]", "")
                        Str = Str.Replace("[Daignosis]", "")
                        Str = Str.Replace("[Comment]", "")
                        Str = Str.Replace("[CommentDetl]", "")
                        Str = Str.Replace("[DoneBy]", "")
                        Str = Str.Replace("[EditDate]", "")
                        Str = Str.Replace("[EditBy]", "")
                    End If
                    ' The next entry's HTML replaces the printed area.
                    PrintAreaDiv.InnerHtml = Str
                ' MP steps one entry back from the rownum held in hidCount.
                Case "MP"

                    Dim dtTemp As New DataTable
                    Dim Str As String = ""
                    Dim dataPath = Server.MapPath("~") & "\LabResult\html\Logs\"
                    Dim file As System.IO.FileInfo
                    file = New System.IO.FileInfo(dataPath & "Log_Histopathology.html")
                    Dim sr As System.IO.StreamReader = file.OpenText()
                    Str = Server.HtmlDecode(sr.ReadToEnd())
                    sr.Close()

                    PatientInformation(Request("BmcSlno"), Str)
                    dtTemp = ViewState("DATA")
                    If dtTemp.Rows.Count > 0 Then
                        ' Val of the hidden field minus one: "3" becomes 2, and a blank field
                        ' becomes -1.
                        hidCount.Value = Val(hidCount.Value.Trim()) - 1

                        Dim drXray() As DataRow
                        drXray = dtTemp.Select("[rownum]='" & Val(hidCount.Value.Trim) & "'")

                        ' This handles stepping before the start. From hidCount 1 the step gives
                        ' 0, and a blank field gives -1. Either is below 1, so Next and Last are
                        ' enabled, Previous and First disabled, hidCount is reset to 1, and the
                        ' method returns without redrawing PrintAreaDiv.
                        If Val(hidCount.Value.Trim) < 1 Then
                            btnMoveNext.Disabled = False
                            btnMoveLast.Disabled = False
                            btnMovePrev.Disabled = True
                            btnMoveFirst.Disabled = True
                            hidCount.Value = 1
                            Exit Sub
                        End If


                        ' Inside the range, a row with the stepped rownum exists and is rendered.
                        If drXray.Count > 0 Then
                            hidCount.Value = drXray(0)("rownum")
                            Dim dttsett As New DataTable
                            Dim BLL As New LabResultBLL()

                            ' The settings-driven section rules here repeat the MF copy exactly.
                            dttsett = BLL.GetHistopathologySettings()
                            If IsDBNull(drXray(0)("HPC_DOCTOR")) = False Then
                                Str = Str.Replace("[RefDoc]", HttpUtility.HtmlEncode(drXray(0)("HPC_DOCTOR").ToString()))
                            Else
                                Str = Str.Replace("[RefDoc]", "")
                            End If
                            If IsDBNull(drXray(0)("HDC_HOSP")) = False Then
                                Str = Str.Replace("[Hospital]", HttpUtility.HtmlEncode(drXray(0)("HDC_HOSP").ToString()))
                            Else
                                Str = Str.Replace("[Hospital]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_RECVD")) = False Then
                                Str = Str.Replace("[RecvOn]", New GenFunction().GetDateString(drXray(0)("HPD_RECVD"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[RecvOn]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_REPORTON")) = False Then
                                Str = Str.Replace("[ReportOn]", New GenFunction().GetDateString(drXray(0)("HPD_REPORTON"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[ReportOn]", "")
                            End If
                            If IsDBNull(drXray(0)("LAB_NO")) = False Then
                                Str = Str.Replace("[LabNo]", HttpUtility.HtmlEncode(drXray(0)("LAB_NO").ToString()))
                            Else
                                Str = Str.Replace("[LabNo]", "")
                            End If
                            ' The specimen section switch and heading format are the same as in
                            ' the other branches.
                            If dttsett.Rows(0)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[NoOfSpecimenHead]", "" & dttsett.Rows(0)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_SPECIMEN")) = True Then
                                    Str = Str.Replace("[NoOfSpecimen]", "")
                                Else
                                    Str = Str.Replace("[NoOfSpecimen]", HttpUtility.HtmlEncode(drXray(0)("HPC_SPECIMEN").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[specimen]", "display:none;")
                                Str = Str.Replace("[NoOfSpecimen]", "")
                                Str = Str.Replace("[NoOfSpecimenHead]", "")
                            End If
                            If dttsett.Rows(2)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalHistoryHead]", "" & dttsett.Rows(2)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_HISTORY")) = True Then
                                    Str = Str.Replace("[ClinicalHistory]", "")
                                Else
                                    Str = Str.Replace("[ClinicalHistory]", HttpUtility.HtmlEncode(drXray(0)("HPC_HISTORY").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalH]", "display:none;")
                                Str = Str.Replace("[ClinicalHistory]", "")
                                Str = Str.Replace("[ClinicalHistoryHead]", "")
                            End If
                            If dttsett.Rows(3)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[ClinicalImpressionHead]", "" & dttsett.Rows(3)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_CLINICAL")) = True Then
                                    Str = Str.Replace("[ClinicalImpression]", "")
                                Else
                                    Str = Str.Replace("[ClinicalImpression]", HttpUtility.HtmlEncode(drXray(0)("HPC_CLINICAL").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[ClinicalI]", "display:none;")
                                Str = Str.Replace("[ClinicalImpression]", "")
                                Str = Str.Replace("[ClinicalImpressionHead]", "")
                            End If
                            If dttsett.Rows(4)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[GrossDescriptionHead]", "" & dttsett.Rows(4)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MACROSCOPIC")) = True Then
                                    Str = Str.Replace("[GrossDescription]", "")
                                Else
                                    Str = Str.Replace("[GrossDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MACROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[GrosDesc]", "display:none;")
                                Str = Str.Replace("[GrossDescription]", "")
                                Str = Str.Replace("[GrossDescriptionHead]", "")
                            End If
                            If dttsett.Rows(5)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[MicroDescriptionHead]", "" & dttsett.Rows(5)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_MICROSCOPIC")) = True Then
                                    Str = Str.Replace("[MicroDescription]", "")
                                Else
                                    Str = Str.Replace("[MicroDescription]", HttpUtility.HtmlEncode(drXray(0)("HPC_MICROSCOPIC").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[MicroD]", "display:none;")
                                Str = Str.Replace("[MicroDescription]", "")
                                Str = Str.Replace("[MicroDescriptionHead]", "")
                            End If
                            If dttsett.Rows(6)("HPC_STATUS") = "Y" Then
                                Str = Str.Replace("[DaignosisHead]", "" & dttsett.Rows(6)("HPC_DISPNAME") & "&nbsp;&nbsp;&nbsp;:" & "")
                                If IsDBNull(drXray(0)("HPC_DIAGNOSIS")) = True Then
                                    Str = Str.Replace("[Daignosis]", "")
                                Else
                                    Str = Str.Replace("[Daignosis]", HttpUtility.HtmlEncode(drXray(0)("HPC_DIAGNOSIS").ToString()))
                                End If
                            Else
                                Str = Str.Replace("[DiagH]", "display:none;")
                                Str = Str.Replace("[Daignosis]", "")
                                Str = Str.Replace("[DaignosisHead]", "")
                            End If
                            ' Comment section, gated by settings row 7, with no heading token.
                            If dttsett.Rows(7)("HPC_STATUS") = "Y" Then
                                If IsDBNull(drXray(0)("HDC_COMMENT")) = False Then
                                    Str = Str.Replace("[Comment]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENT").ToString()))
                                Else
                                    Str = Str.Replace("[Comment]", "")
                                End If
                                If IsDBNull(drXray(0)("HDC_COMMENTDETL")) = False Then
                                    Str = Str.Replace("[CommentDetl]", HttpUtility.HtmlEncode(drXray(0)("HDC_COMMENTDETL").ToString()))
                                Else
                                    Str = Str.Replace("[CommentDetl]", "")
                                End If
                            Else
                                Str = Str.Replace("[Comen]", "display:none;")
                                Str = Str.Replace("[Comment]", "")
                                Str = Str.Replace("[CommentDetl]", "")
                            End If
                            ' The ungated fields are filled from the row regardless of settings.
                            If IsDBNull(drXray(0)("HDC_ADDITIONAL")) = False Then
                                Str = Str.Replace("[AditionalCommets]", HttpUtility.HtmlEncode(drXray(0)("HDC_ADDITIONAL").ToString()))
                            Else
                                Str = Str.Replace("[AditionalCommets]", "")
                            End If
                            If IsDBNull(drXray(0)("DONE_BY")) = False Then
                                Str = Str.Replace("[DoneBy]", HttpUtility.HtmlEncode(drXray(0)("DONE_BY").ToString()))
                            Else
                                Str = Str.Replace("[DoneBy]", "")
                            End If
                            If IsDBNull(drXray(0)("HPD_EDDATE")) = False Then
                                Str = Str.Replace("[EditDate]", New GenFunction().GetDateString(drXray(0)("HPD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                Str = Str.Replace("[EditDate]", "")
                            End If
                            If IsDBNull(drXray(0)("EDUSNAME")) = False Then
                                Str = Str.Replace("[EditBy]", HttpUtility.HtmlEncode(drXray(0)("EDUSNAME").ToString()))
                            Else
                                Str = Str.Replace("[EditBy]", "")
                            End If
                            ' The matched rownum becomes the current position, so a following MN
                            ' or MP click steps from here.
                            hidCount.Value = drXray(0)("rownum")
                            ' Only Next and Last are re-enabled. Previous and First keep their
                            ' earlier state, so at rownum 1 they remain enabled until the next MP
                            ' click is turned back by the check above.
                            btnMoveLast.Disabled = False
                            btnMoveNext.Disabled = False
                        Else
                            ' No row carries the stepped rownum. The report is blanked and every
                            ' button is disabled.
                            Str = Str.Replace("[AditionalCommets]", "")
                            Str = Str.Replace("[LabNo]", "")
                            Str = Str.Replace("[RecvOn]", "")
                            Str = Str.Replace("[ReportOn]", "")
                            Str = Str.Replace("[RefDoc]", "")
                            Str = Str.Replace("[Hospital]", "")
                            Str = Str.Replace("[NoOfSpecimenHead]", "")
                            Str = Str.Replace("[NoOfSpecimen]", "")
                            Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                            Str = Str.Replace("[SiteTypeSpecimen]", "")
                            Str = Str.Replace("[ClinicalHistoryHead]", "")
                            Str = Str.Replace("[ClinicalHistory]", "")
                            Str = Str.Replace("[ClinicalImpressionHead]", "")
                            Str = Str.Replace("[ClinicalImpression]", "")
                            Str = Str.Replace("[GrossDescriptionHead]", "")
                            Str = Str.Replace("[GrossDescription]", "")
                            Str = Str.Replace("[MicroDescriptionHead]", "")
                            Str = Str.Replace("[MicroDescription]", "")
                            Str = Str.Replace("[DaignosisHead]", "")
                            Str = Str.Replace("[Daignosis]", "")
                            Str = Str.Replace("[Comment]", "")
                            Str = Str.Replace("[CommentDetl]", "")
                            Str = Str.Replace("[DoneBy]", "")
                            Str = Str.Replace("[EditDate]", "")
                            Str = Str.Replace("[EditBy]", "")
                            btnMoveFirst.Disabled = True
                            btnMoveLast.Disabled = True
                            btnMoveNext.Disabled = True
                            btnMovePrev.Disabled = True
                        End If
                    Else
                        ' Empty table: the placeholders are blanked and the buttons keep their
                        ' state.
                        Str = Str.Replace("[AditionalCommets]", "")
                        Str = Str.Replace("[LabNo]", "")
                        Str = Str.Replace("[RecvOn]", "")
                        Str = Str.Replace("[ReportOn]", "")
                        Str = Str.Replace("[RefDoc]", "")
                        Str = Str.Replace("[Hospital]", "")
                        Str = Str.Replace("[NoOfSpecimenHead]", "")
                        Str = Str.Replace("[NoOfSpecimen]", "")
                        Str = Str.Replace("[SiteTypeSpecimenHead]", "")
                        Str = Str.Replace("[SiteTypeSpecimen]", "")
                        Str = Str.Replace("[ClinicalHistoryHead]", "")
                        Str = Str.Replace("[ClinicalHistory]", "")
                        Str = Str.Replace("[ClinicalImpressionHead]", "")
                        Str = Str.Replace("[ClinicalImpression]", "")
                        Str = Str.Replace("[GrossDescriptionHead]", "")
                        Str = Str.Replace("[GrossDescription]", "")
                        Str = Str.Replace("[MicroDescriptionHead]", "")
                        Str = Str.Replace("[MicroDescription]", "")
                        Str = Str.Replace("[DaignosisHead]", "")
                        Str = Str.Replace("[Daignosis]", "")
                        Str = Str.Replace("[Comment]", "")
                        Str = Str.Replace("[CommentDetl]", "")
                        Str = Str.Replace("[DoneBy]", "")
                        Str = Str.Replace("[EditDate]", "")
                        Str = Str.Replace("[EditBy]", "")
                    End If
                    ' The previous entry's HTML replaces the printed area.
                    PrintAreaDiv.InnerHtml = Str
            End Select
        Catch ex As Exception
            ' Any failure in the branches ends here, such as a missing template, a null ViewState
            ' table, a settings table with fewer than eight rows or an absent column. The user is
            ' shown the ShowError script through RunScript. Changes made before the exception,
            ' such as a new hidCount value or button states, are not rolled back.
            genfun.RunScript(Me, "ShowError('Error','Error on loading list');", True)
            ' The log entry carries the method name from reflection, the exception message and the
            ' raw URL of the request, and the exception object is also passed on, so the failing
            ' navigation can be traced.
            genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
