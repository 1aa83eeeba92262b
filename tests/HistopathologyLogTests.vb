''' <summary>
''' The only tests that read the section settings, so the one that hides a section runs alone.
''' </summary>
Public Class HistopathologyLogTests

    ''' <summary>Three versions of one report, told apart by their lab number and diagnosis.</summary>
    Private Shared Function SeedReport() As String
        ' Each call makes a fresh invoice line, so every test reads only the versions it seeded
        ' itself, even when tests share the database.
        Dim line As String = NewInvoiceLine()
        ' The parameters run p0 to p5: invoice line, edit time, lab number, diagnosis, additional
        ' comment and editor. Every other column is the same in all three versions, and bmc_cnt
        ' '2' is the BmcCnt that Query sends.
        Const insert As String = "INSERT INTO histopathology_edit_log (bmc_slno, bmc_cnt, test_pd_code, main_pd_code, hpd_eddate, hpc_doctor, hdc_hosp, hpd_recvd, hpd_reporton, lab_no, hpc_specimen, hpc_history, hpc_clinical, hpc_macroscopic, hpc_microscopic, hpc_diagnosis, hdc_comment, hdc_commentdetl, hdc_additional, done_by, edusname) " &
            "VALUES (@p0, '2', 'HPE', 'PATH', @p1, 'Dr. Rao', 'City Hospital', '2026-12-01 11:00:00', '2026-12-05 04:30:00', @p2, '2', 'Lump <3 cm for 3 months', 'Fibroadenoma?', 'Grey-white nodule', 'Benign ducts', @p3, 'Reviewed', 'by two pathologists', @p4, 'Dr. Iyer', @p5)"
        ' Run turns Nothing into DBNull, so the first and third versions store NULL as their
        ' additional comment.
        Run(insert, line, New Date(2026, 12, 5, 16, 0, 0), "HP-1", "Fibroadenoma", Nothing, "sona")
        Run(insert, line, New Date(2026, 12, 6, 9, 10, 0), "HP-2", "Fibroadenoma, left breast", "Correlate clinically", "vimal")
        Run(insert, line, New Date(2026, 12, 7, 12, 0, 0), "HP-3", "Phyllodes tumour", Nothing, "sona")
        Return line
    End Function

    Private Shared Function Query(ByVal line As String, ByVal editDate As String) As String
        ' The edit date goes out in the day-first, twelve-hour form that the page shows in
        ' logEditDate. It is escaped because it holds spaces and slashes.
        Return "ResultType=H&BmcSlno=" & line & "&BmcCnt=2&TestPdCode=HPE&MainPdCode=PATH&EditDate=" & Uri.EscapeDataString(editDate)
    End Function

    <Fact>
    Public Sub OpensOnTheEditDateWithTheSectionsItsSettingsShow()
        Dim line As String = SeedReport()
        ' Turns off the setting with hpc_order 4. The assertions below expect this to leave the
        ' clinical impression row drawn, but hidden and empty.
        Run("UPDATE histopathology_settings SET hpc_status = 'N' WHERE hpc_order = 4")
        Dim page As LogPage
        Try
            page = LogPage.Open(Query(line, "06/12/2026 09:10:00 AM"))
        Finally
            ' This runs in Finally, so a failing request cannot leave the section hidden for later
            ' runs.
            Run("UPDATE histopathology_settings SET hpc_status = 'Y' WHERE hpc_order = 4")
        End Try

        Assert.Contains("<td>Asha Menon</td>", page.PrintArea)
        Assert.Equal("Dr. Rao", page.Field("logRefDoc"))
        Assert.Equal("City Hospital", page.Field("logHospital"))
        ' The received time, stored as 11:00:00, comes back in the same day-first, twelve-hour
        ' form as the edit date.
        Assert.Equal("01/12/2026 11:00:00 AM", page.Field("logRecvOn"))
        Assert.Equal("05/12/2026 04:30:00 AM", page.Field("logReportOn"))
        Assert.Equal("HP-2", page.Field("logLabNo"))
        ' Field decodes each &nbsp; that pads the heading to U+00A0, so the expected text spells
        ' them as ChrW(160).
        Assert.Equal("No. of Specimens" & ChrW(160) & ChrW(160) & ChrW(160) & ":", page.Field("logNoOfSpecimenHead"))
        Assert.Equal("2", page.Field("logNoOfSpecimen"))
        Assert.StartsWith("Clinical History", page.Field("logClinicalHistoryHead"))
        ' PrintArea is raw markup, so the less-than sign in the seeded history must appear
        ' escaped.
        Assert.Contains(">Lump &lt;3 cm for 3 months<", page.PrintArea)
        Assert.Contains("<tr style=""display:none;""><td id=""logClinicalImpressionHead""></td><td id=""logClinicalImpression""></td></tr>", page.PrintArea)
        Assert.StartsWith("Gross Description", page.Field("logGrossDescriptionHead"))
        Assert.StartsWith("Microscopic Description", page.Field("logMicroDescriptionHead"))
        Assert.StartsWith("Diagnosis", page.Field("logDiagnosisHead"))
        ' This is the second version's diagnosis, which shows the page opened on the row whose
        ' edit time equals the query's 09:10:00.
        Assert.Equal("Fibroadenoma, left breast", page.Field("logDiagnosis"))
        Assert.Equal("Reviewed", page.Field("logComment"))
        Assert.Equal("by two pathologists", page.Field("logCommentDetl"))
        Assert.Equal("Correlate clinically", page.Field("logAditionalCommets"))
        Assert.Equal("Dr. Iyer", page.Field("logDoneBy"))
        Assert.Equal("06/12/2026 09:10:00 AM", page.Field("logEditDate"))
        Assert.Equal("vimal", page.Field("logEditBy"))
        ' On a middle version all four buttons are enabled.
        Assert.Equal("o o o o", page.Buttons)
    End Sub

    <Fact>
    Public Sub TheButtonsStepThroughTheVersionsAndStopAtTheFirstAndTheLast()
        Dim page = LogPage.Open(Query(SeedReport(), "06/12/2026 09:10:00 AM"))

        page.Click("btnMoveLast")
        Assert.Equal("HP-3", page.Field("logLabNo"))
        ' Jumping to the last version disables the next and last buttons.
        Assert.Equal("o o x x", page.Buttons)

        page.Click("btnMoveFirst")
        Assert.Equal("HP-1", page.Field("logLabNo"))
        ' The first version's additional comment is NULL and renders as an empty cell.
        Assert.Equal("", page.Field("logAditionalCommets"))
        Assert.Contains(">Lump &lt;3 cm for 3 months<", page.PrintArea)
        Assert.Equal("x x o o", page.Buttons)

        page.Click("btnMoveNext")
        page.Click("btnMoveNext")
        Assert.Equal("HP-3", page.Field("logLabNo"))
        ' Reaching the last version with two Next clicks leaves all four buttons enabled. Only the
        ' third Next, which cannot move, disables next and last, and it keeps the third version
        ' shown.
        Assert.Equal("o o o o", page.Buttons)
        page.Click("btnMoveNext")
        Assert.Equal("HP-3", page.Field("logLabNo"))
        Assert.Equal("o o x x", page.Buttons)

        page.Click("btnMovePrev")
        page.Click("btnMovePrev")
        Assert.Equal("HP-1", page.Field("logLabNo"))
        Assert.Equal("o o o o", page.Buttons)
        page.Click("btnMovePrev")
        Assert.Equal("HP-1", page.Field("logLabNo"))
        Assert.Equal("x x o o", page.Buttons)
    End Sub

    <Fact>
    Public Sub AnEditDateThatMatchesNoVersionShowsEmptyFieldsAndDisablesTheButtons()
        ' This is one second later than the second version's edit time, so no version matches
        ' exactly.
        Dim page = LogPage.Open(Query(SeedReport(), "06/12/2026 09:10:01 AM"))

        ' The patient header is still drawn even though no version was found.
        Assert.Contains("<td>Asha Menon</td>", page.PrintArea)
        Assert.Equal("", page.Field("logLabNo"))
        Assert.Equal("", page.Field("logDiagnosis"))
        Assert.Equal("", page.Field("logEditBy"))
        ' With no version loaded, every button is disabled.
        Assert.Equal("x x x x", page.Buttons)
    End Sub

End Class
