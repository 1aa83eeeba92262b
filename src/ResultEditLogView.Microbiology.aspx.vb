' Renders the edit-log view of one microbiology result into the page's print area by filling an
' HTML template. DrawMLPClogInfo loads the template file and passes it to PatientInformation. It
' then replaces bracketed placeholders with data from three LabResultBLL queries: the result
' header, the organisms with their growth, and the antibiotic sensitivities. The selected log
' entry comes from the DataTable kept in ViewState under SerialsDts, indexed by the trimmed value
' of hidCurrentSel, so both must be set before the call. HtmlText encodes database values before
' they enter the markup.
Imports System.IO
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain

Partial Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Receives the finished HTML. It is assigned only after every placeholder step has run without
    ''' an exception.
    ''' </summary>
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

#Region "private Methods"
    ''' <summary>
    ''' Turns a database value into HTML-safe text. Nothing and DBNull both give an empty string, so
    ''' an absent value blanks its placeholder instead of failing. Any other value goes through CStr
    ''' and is then HTML-encoded.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function

    ''' <summary>
    ''' Builds the markup in stages whose order matters: the antibiotic table shell, which holds a
    ''' [MicrobiologyResult] marker, is inserted first, and the rows replace that marker at the end.
    ''' BmcSlno, BmcCnt and TestPdCode select the header record, while organisms and antibiotics are
    ''' looked up by the serial row's MRC_SLNO and MRD_EDDATE.
    ''' </summary>
    Private Sub DrawMLPClogInfo(ByVal BmcSlno As String, ByVal EditDate As String, ByVal BmcCnt As String, ByVal TestPdCode As String)
        Try
            Dim strPath As String
            Dim DtSerials As DataTable
            Dim DtResult As DataTable
            Dim DtTests As DataTable
            Dim DtOrganisms As DataTable
            Dim DtAntibiotics As DataTable

            Dim strOrganism As String
            Dim strGrowth As String
            Dim rec As Integer
            Dim rec1 As Integer

            strPath = ""
            DtSerials = New DataTable()
            ' The template is read from LabResult\html\Logs under the application root. A missing
            ' file throws and ends up in the Catch.
            Dim strLogsPath As String = Server.MapPath("~") & "\LabResult\html\Logs\"
            Dim templateFile As New FileInfo(strLogsPath & "Log_MLPCtypes.html")
            Dim strmReader As StreamReader = templateFile.OpenText()
            ' Entities in the template file are decoded once here, before any data is inserted, so
            ' encoded values added later are not decoded again.
            strPath = Server.HtmlDecode(strmReader.ReadToEnd())
            strmReader.Close()

            PatientInformation(BmcSlno, strPath)

            ' Expects a DataTable already stored under SerialsDts. hidCurrentSel holds its row
            ' index as text, which is trimmed and converted wherever a row is read; for example, a
            ' value of " 2" reads the third row.
            DtSerials = ViewState("SerialsDts")

            DtTests = New DataTable

            ' The edit date passed to the query is the selected serial row's MRD_EDDATE. If the
            ' query returns Nothing, the template is still shown, with only the patient step
            ' applied.
            DtResult = New LabResultBLL().GetMLPClogDetail(BmcSlno, BmcCnt, TestPdCode, DtSerials.Rows(Trim(hidCurrentSel.Value))("MRD_EDDATE"))
            If Not IsNothing(DtResult) Then
                ' With zero rows the header placeholders stay in the output as written, but the
                ' organism and antibiotic sections below are still built.
                If DtResult.Rows.Count > 0 Then
                    DtTests = New DataView(DtResult).ToTable(True, "TESTGROUPNAME", "LT_CODE")

                    ' Header fields come from the first row only; any further rows do not change
                    ' them.
                    strPath = strPath.Replace("[TestName]", HtmlText(DtResult.Rows(0)("TESTNAME")))

                    strPath = strPath.Replace("[InvestigationName]", HtmlText(DtResult.Rows(0)("MIC_DESC")))

                    strPath = strPath.Replace("[SpecimenName]", HtmlText(DtResult.Rows(0)("SMC_DESC")))
                    ' When the smear value is DBNull, the label and colon placeholders are emptied
                    ' too, so the whole line disappears instead of showing a bare label. The fluid
                    ' type and remarks blocks follow the same pattern.
                    If Not IsDBNull(DtResult.Rows(0)("MRC_SMEAR")) Then
                        strPath = strPath.Replace("[GramStain]", FormatLesserGreaterSymbols(DtResult.Rows(0)("MRC_SMEAR")))
                        strPath = strPath.Replace("[tdsmear]", "Smear/Deposit")
                        strPath = strPath.Replace("[tdcolsmear]", ":")
                    Else
                        strPath = strPath.Replace("[GramStain]", "")
                        strPath = strPath.Replace("[tdsmear]", "")
                        strPath = strPath.Replace("[tdcolsmear]", "")
                    End If

                    If Not IsDBNull(DtResult.Rows(0)("MRC_FLUIDTYPE")) Then
                        strPath = strPath.Replace("[datafluidtype]", FormatLesserGreaterSymbols(DtResult.Rows(0)("MRC_FLUIDTYPE")))
                        strPath = strPath.Replace("[tdfluidtype]", "Fluid Type")
                        strPath = strPath.Replace("[tdcolfluidtype]", ":")
                    Else
                        strPath = strPath.Replace("[datafluidtype]", "")
                        strPath = strPath.Replace("[tdfluidtype]", "")
                        strPath = strPath.Replace("[tdcolfluidtype]", "")
                    End If
                    If Not IsDBNull(DtResult.Rows(0)("MRC_REMARKS")) Then
                        strPath = strPath.Replace("[Remarks]", HtmlText(DtResult.Rows(0)("MRC_REMARKS")))
                        strPath = strPath.Replace("[tdrmrks]", "Remarks")
                        strPath = strPath.Replace("[tdcolrmrks]", ":")
                    Else
                        strPath = strPath.Replace("[Remarks]", "")
                        strPath = strPath.Replace("[tdrmrks]", "")
                        strPath = strPath.Replace("[tdcolrmrks]", "")
                    End If
                    ' A TSC_CHECKED value of P appends the provisional marker to the group name;
                    ' any other value shows the name alone.
                    If (DtResult.Rows(0)("TSC_CHECKED") = "P") Then
                        strPath = strPath.Replace("[TestGroup]", HtmlText(DtResult.Rows(0)("TESTGROUPNAME")) & "(PROVISIONAL RESULT)")
                    Else
                        strPath = strPath.Replace("[TestGroup]", HtmlText(DtResult.Rows(0)("TESTGROUPNAME")))

                    End If
                    ' Audit dates and user names pass through HtmlText, so a null value gives an
                    ' empty cell.
                    strPath = strPath.Replace("[EditDate]", HtmlText(DtResult.Rows(0)("MRD_EDDATE")))
                    strPath = strPath.Replace("[EnteredDate]", HtmlText(DtResult.Rows(0)("MRD_ENTDATE")))
                    strPath = strPath.Replace("[CheckDate]", HtmlText(DtResult.Rows(0)("MRD_CHECKDATE")))
                    strPath = strPath.Replace("[EditedBy]", HtmlText(DtResult.Rows(0)("EditUser")))
                    strPath = strPath.Replace("[EnteredBy]", HtmlText(DtResult.Rows(0)("EnteredUser")))
                    strPath = strPath.Replace("[CheckedBy]", HtmlText(DtResult.Rows(0)("CheckUser")))
                    strPath = strPath.Replace("[Doneby]", HtmlText(DtResult.Rows(0)("DONEBY")))

                End If

                ' Both strings stay empty when there are no organisms, which clears the two
                ' placeholders.
                strOrganism = ""
                strGrowth = ""
                DtOrganisms = New LabResultBLL().GetMLPClogOrganisms(DtSerials.Rows(Trim(hidCurrentSel.Value))("MRC_SLNO"), DtSerials.Rows(Trim(hidCurrentSel.Value))("MRD_EDDATE"))

                ' Organism names and growth values go into two parallel ordered lists, so item n
                ' of each list comes from the same row.
                If (Not IsNothing(DtOrganisms)) AndAlso (DtOrganisms.Rows.Count > 0) Then
                    strOrganism = "<ol>"
                    strGrowth = "<ol>"
                    For rec = 0 To DtOrganisms.Rows.Count - 1
                        strOrganism = strOrganism & "<li>" & HtmlText(DtOrganisms.Rows(rec)("ORC_DESC")) & "</li>"
                        ' Growth text has only its angle brackets escaped, and a DBNull value
                        ' becomes an empty string through ToString.
                        strGrowth = strGrowth & "<li>" & DtOrganisms.Rows(rec)("GROWTH").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</li>"
                    Next
                    strOrganism = strOrganism & "</ol>"
                    strGrowth = strGrowth & "</ol>"
                End If

                strPath = strPath.Replace("[Organisms]", strOrganism)
                strPath = strPath.Replace("[Growth]", strGrowth)

                ' Reset so that, when no antibiotic rows are rendered, [MicrobiologyResult] is
                ' replaced with nothing at the end.
                strOrganism = ""
                DtAntibiotics = New LabResultBLL().GetMLPClogAntibiotics(DtSerials.Rows(Trim(hidCurrentSel.Value))("MRC_SLNO"), DtSerials.Rows(Trim(hidCurrentSel.Value))("MRD_EDDATE"))
                Dim edDt As String
                edDt = Trim(DtSerials.Rows(Trim(hidCurrentSel.Value))("MRD_EDDATE"))
                ' This filter only decides whether the section appears. If any row's edDt column
                ' equals the trimmed edit date, the table is kept whole and all of its rows are
                ' rendered. Otherwise the table is dropped and the section placeholder is cleared.
                If Not IsNothing(DtAntibiotics) AndAlso DtAntibiotics.Select("edDt='" & Trim(DtSerials.Rows(Trim(hidCurrentSel.Value))("MRD_EDDATE")) & "'").Count > 0 Then
                Else
                    DtAntibiotics = Nothing
                    strPath = strPath.Replace("[AntibioticSensitivity]", "")
                End If
                If Not IsNothing(DtAntibiotics) Then
                    If (DtAntibiotics.Rows.Count > 0) Then
                        ' The shell lays out two antibiotics per table row. Each half has an
                        ' Antibiotic cell, four organism columns numbered 1 to 4 in the second
                        ' header row, and a Min.Zone cell, twelve columns in all.
                        strOrganism = "<div align='center'>"
                        strOrganism = strOrganism & "<b><i><u>ANTIBIOTIC SENSITIVITY</u></i></b></div><br />"
                        strOrganism = strOrganism & "<div align='left'>"
                        strOrganism = strOrganism & "<table width='100%'  cellpadding='2' cellspacing='0'>"
                        strOrganism = strOrganism & "<tr>"
                        strOrganism = strOrganism & "<td style='border:1px solid #000;border-right:none;' rowspan='2'><b>Antibiotic</b></td>"
                        strOrganism = strOrganism & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                        strOrganism = strOrganism & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;border-left:1px solid #000;' rowspan='2'><b>Min.Zone</b></td>"

                        strOrganism = strOrganism & "<td style='border:1px solid #000;' rowspan='2'><b>Antibiotic</b></td>"
                        strOrganism = strOrganism & "<td style='border-top:1px solid #000;border-bottom:1px solid #000;' colspan='4' align='center'><b>Organism</b></td>"
                        strOrganism = strOrganism & "<td style='border:1px solid #000;' rowspan='2'><b>Min.Zone</b></td>"
                        strOrganism = strOrganism & "</tr>"
                        strOrganism = strOrganism & " <tr>"
                        strOrganism = strOrganism & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                        strOrganism = strOrganism & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                        strOrganism = strOrganism & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                        strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;'>4</td>"

                        strOrganism = strOrganism & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>1</td>"
                        strOrganism = strOrganism & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>2</td>"
                        strOrganism = strOrganism & "<td style='border-right:1px solid #000;border-bottom:1px solid #000;'>3</td>"
                        strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;'>4</td>"
                        strOrganism = strOrganism & " </tr>"

                        strOrganism = strOrganism & "<tbody>"
                        strOrganism = strOrganism & "[MicrobiologyResult]"
                        strOrganism = strOrganism & "</tbody>"

                        strOrganism = strOrganism & " </table>"
                        strOrganism = strOrganism & "<span><sup>*</sup><i><b>Sensitivity Code :- </b></i> <b>R</b>-Resistive,<b>S</b>-Sensitive,<b>MS</b>-Moderately Sesitive.</span>"
                        strOrganism = strOrganism & "</div>"
                        ' The shell goes in now so that its [MicrobiologyResult] marker exists
                        ' when the rows replace it below.
                        strPath = strPath.Replace("[AntibioticSensitivity]", strOrganism)

                        strOrganism = ""

                        ' Steps by two and puts rows rec1 and rec1 + 1 side by side. With five
                        ' antibiotics, rec1 takes 0, 2 and 4, giving the pairs (0,1) and (2,3),
                        ' with row 4 alone.
                        For rec1 = 0 To DtAntibiotics.Rows.Count - 1 Step 2
                            strOrganism = strOrganism & "<tr>"
                            strOrganism = strOrganism & "<td style='border-left:1px solid #000;border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1)("ANC_DESC")) & "</td>"
                            strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1)("MRC_SEN1")) & "</td>"
                            strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1)("MRC_SEN2")) & "</td>"
                            strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1)("MRC_SEN3")) & "</td>"
                            strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1)("MRC_SEN4")) & "</td>"
                            strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1)("ANC_MINIMUM")) & "</td>"
                            ' With an odd count the last row has no partner, so six blank cells
                            ' keep that row at twelve columns.
                            If (rec1 + 1 < DtAntibiotics.Rows.Count) Then
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1 + 1)("ANC_DESC")) & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1 + 1)("MRC_SEN1")) & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1 + 1)("MRC_SEN2")) & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1 + 1)("MRC_SEN3")) & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1 + 1)("MRC_SEN4")) & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & HtmlText(DtAntibiotics.Rows(rec1 + 1)("ANC_MINIMUM")) & "</td>"
                            Else
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;" & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;" & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;" & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;" & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;" & "</td>"
                                strOrganism = strOrganism & "<td style='border-bottom:1px solid #000;border-right:1px solid #000;'>" & "&nbsp;" & "</td>"
                            End If

                            strOrganism = strOrganism & "</tr>"
                        Next
                    Else
                        strPath = strPath.Replace("[AntibioticSensitivity]", "")
                    End If
                End If
                ' Runs whether or not a table was built. With no table, strOrganism is empty and
                ' the marker, if still in the template, is removed.
                strPath = strPath.Replace("[MicrobiologyResult]", strOrganism)

            End If

            PrintAreaDiv.InnerHtml = strPath
        Catch ex As Exception
            ' Any failure shows the error popup and is logged, and the print area keeps whatever
            ' content it had before.
            _genFun.RunScript(Me, "ShowError('Error','Error on loading list');")
            ' The log entry holds the method name, the exception message and the requested URL,
            ' along with the exception itself.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

#End Region

End Class
