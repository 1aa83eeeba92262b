''' <summary>
''' Drives the log page for one microbiology culture through three seeded versions and checks what
''' each version shows. SeedCulture writes the result rows under a serial built from the invoice
''' line. Organism rows are keyed by that serial and by each version's edit time, while antibiotic
''' rows carry only the first version's time. Query picks the starting version by its zero-based
''' position in slno. A test that opens slno 1 with the default, first-version edit date still
''' expects the second version, but an edit date the page cannot read stops it with a warning.
''' Button clicks post back and step between the versions, stopping at either end.
''' </summary>
Public Class MicrobiologyLogTests

    ''' <summary>
    ''' Three versions of one culture: the first with two organisms and three antibiotics, the
    ''' second with one organism and no antibiotics, the third checked with nothing grown.
    ''' </summary>
    Private Shared Function SeedCulture() As String
        Dim line As String = NewInvoiceLine()
        ' The organism and antibiotic rows below are keyed by this serial, not by the invoice
        ' line.
        Dim serial As String = "M" & line
        ' Parameters p3 to p9 vary per version: smear, fluid type, remarks, checked flag, check
        ' date, editor and checker. The entered date and the entering user are fixed.
        Const insert As String = "INSERT INTO micro_result_log (mrc_slno, mrd_eddate, bmc_slno, bmc_cnt, test_pd_code, testname, testgroupname, lt_code, mic_desc, smc_desc, mrc_smear, mrc_fluidtype, mrc_remarks, tsc_checked, mrd_entdate, mrd_checkdate, edituser, entereduser, checkuser, doneby) " &
            "VALUES (@p0, @p1, @p2, '1', 'CUL', 'Urine Culture', 'MICROBIOLOGY', 'MB', 'Culture & Sensitivity', 'Urine', @p3, @p4, @p5, @p6, '2026-12-01 10:00:00', @p7, @p8, 'ravi', @p9, 'Dr. Paul')"
        ' Version one is flagged "P" and has a smear and remarks, but no fluid type, check date or
        ' checker.
        Run(insert, serial, New Date(2026, 12, 2, 10, 0, 0), line, "Gram <negative> bacilli", Nothing, "Repeat sample", "P", Nothing, "ravi", Nothing)
        Run(insert, serial, New Date(2026, 12, 3, 15, 30, 0), line, Nothing, "Midstream", Nothing, "Y", New Date(2026, 12, 3, 16, 0, 0), "meena", "anu")
        Run(insert, serial, New Date(2026, 12, 4, 8, 0, 0), line, Nothing, Nothing, "No growth", "Y", New Date(2026, 12, 4, 9, 0, 0), "anu", "anu")
        Const organism As String = "INSERT INTO micro_organism_log (mrc_slno, mrd_eddate, orc_seq, orc_desc, growth) VALUES (@p0, @p1, @p2, @p3, @p4)"
        ' Organism rows carry the edit time of the version they belong to: two for the first
        ' version, one for the second and none for the third.
        Run(organism, serial, New Date(2026, 12, 2, 10, 0, 0), 1, "E. coli", ">10^5 CFU/ml")
        Run(organism, serial, New Date(2026, 12, 2, 10, 0, 0), 2, "Klebsiella", "10^4 CFU/ml")
        Run(organism, serial, New Date(2026, 12, 3, 15, 30, 0), 1, "E. coli", ">10^5 CFU/ml")
        ' Every antibiotic row is stamped with the first version's edit time, so only that version
        ' has a sensitivity table. The third and fourth sensitivity columns stay NULL.
        Const antibiotic As String = "INSERT INTO micro_antibiotic_log (mrc_slno, mrd_eddate, anc_seq, anc_desc, mrc_sen1, mrc_sen2, mrc_sen3, mrc_sen4, anc_minimum) VALUES (@p0, '2026-12-02 10:00:00', @p1, @p2, @p3, @p4, NULL, NULL, @p5)"
        Run(antibiotic, serial, 1, "Amikacin", "S", "S", "17")
        Run(antibiotic, serial, 2, "Ampicillin", "R", "R", "14")
        Run(antibiotic, serial, 3, "Nitrofurantoin", "S", "MS", "15")
        Return line
    End Function

    Private Shared Function Query(ByVal line As String, ByVal version As Integer, Optional ByVal editDate As String = "02/12/2026 10:00:00 AM", Optional ByVal resultType As String = "M") As String
        ' slno is the zero-based position of the version to open. EditDate defaults to the first
        ' version's time in the page's day-first, twelve-hour form.
        Return "ResultType=" & resultType & "&BmcSlno=" & line & "&BmcCnt=1&TestPdCode=CUL&EditDate=" & Uri.EscapeDataString(editDate) & "&slno=" & version
    End Function

    <Fact>
    Public Sub OpensAVersionWithItsOrganismsAndAntibioticSensitivity()
        Dim page = LogPage.Open(Query(SeedCulture(), 0))

        Assert.Contains("<td>Asha Menon</td>", page.PrintArea)
        Assert.Equal("Urine Culture", page.Field("logTestName"))
        Assert.Equal("Culture & Sensitivity", page.Field("logInvestigationName"))
        Assert.Equal("Urine", page.Field("logSpecimenName"))
        ' This version's "P" flag adds the provisional marker to the group name. The "Y" version
        ' in the next test shows the bare group name.
        Assert.Equal("MICROBIOLOGY(PROVISIONAL RESULT)", page.Field("logTestGroup"))
        ' A label is drawn only when its value is present: here the smear has text and the fluid
        ' type is NULL.
        Assert.Equal("Smear/Deposit", page.Field("logSmearLabel"))
        ' Field decodes the escaped angle brackets back to the seeded text.
        Assert.Equal("Gram <negative> bacilli", page.Field("logGramStain"))
        Assert.Equal("", page.Field("logFluidTypeLabel"))
        Assert.Equal("Remarks", page.Field("logRemarksLabel"))
        Assert.Equal("Repeat sample", page.Field("logRemarks"))
        ' Organisms and growths each come as an ordered list, in seq order.
        Assert.Equal("<ol><li>E. coli</li><li>Klebsiella</li></ol>", page.Field("logOrganisms"))
        Assert.Equal("<ol><li>>10^5 CFU/ml</li><li>10^4 CFU/ml</li></ol>", page.Field("logGrowth"))
        Assert.Equal("02/12/2026 10:00:00 AM", page.Field("logEditDate"))
        Assert.Equal("01/12/2026 10:00:00 AM", page.Field("logEnteredDate"))
        ' The NULL check date renders empty.
        Assert.Equal("", page.Field("logCheckDate"))
        Assert.Equal("Dr. Paul", page.Field("logDoneBy"))

        Assert.Contains("ANTIBIOTIC SENSITIVITY", page.PrintArea)
        ' Each table row is flattened by turning every tag into "|", so a filled cell reads
        ' "|value|" and an empty cell reads "||".
        Dim rows = Regex.Matches(page.PrintArea, "<tr>(.*?)</tr>", RegexOptions.Singleline).Select(Function(row) Regex.Replace(row.Groups(1).Value, "<[^>]+>", "|")).ToList()
        ' Two antibiotics share each row, with six cells apiece: name, four sensitivities and
        ' minimum. The two NULL sensitivities show as empty cells.
        Assert.Contains("|Amikacin||S||S||||||17||Ampicillin||R||R||||||14|", rows)
        ' The odd third antibiotic fills the first half of its row. The second half is padded with
        ' six &nbsp; cells, which stay undecoded because PrintArea is raw.
        Assert.Contains("|Nitrofurantoin||S||MS||||||15||&nbsp;||&nbsp;||&nbsp;||&nbsp;||&nbsp;||&nbsp;|", rows)
    End Sub

    <Fact>
    Public Sub AVersionWithoutAntibioticsHasNoSensitivityTable()
        Dim line As String = SeedCulture()
        ' Clears the specimen and done-by columns on the second version only, so the empty fields
        ' asserted below come from NULLs.
        Run("UPDATE micro_result_log SET smc_desc = NULL, doneby = NULL WHERE bmc_slno = @p0 AND mrd_eddate = '2026-12-03 15:30:00'", line)
        ' Opens slno 1 while EditDate still names the first version's time; the page is expected
        ' to show the second version.
        Dim page = LogPage.Open(Query(line, 1))

        Assert.Equal("MICROBIOLOGY", page.Field("logTestGroup"))
        Assert.Equal("", page.Field("logSmearLabel"))
        Assert.Equal("Fluid Type", page.Field("logFluidTypeLabel"))
        Assert.Equal("Midstream", page.Field("logFluidType"))
        Assert.Equal("", page.Field("logRemarksLabel"))
        Assert.Equal("<ol><li>E. coli</li></ol>", page.Field("logOrganisms"))
        ' Empty because no antibiotic row carries this version's edit time.
        Assert.Equal("", page.Field("logAntibiotics"))
        Assert.Equal("anu", page.Field("logCheckedBy"))
        Assert.Equal("", page.Field("logSpecimenName"))
        Assert.Equal("", page.Field("logDoneBy"))
        ' No bracketed word may remain in the markup when columns are NULL.
        Assert.DoesNotMatch("\[\w+\]", page.PrintArea)
    End Sub

    <Fact>
    Public Sub TheButtonsStepThroughTheVersionsAndStopAtTheFirstAndTheLast()
        ' Result type "C" with slno 1 opens at the second version.
        Dim page = LogPage.Open(Query(SeedCulture(), 1, resultType:="C"))
        Assert.Equal("03/12/2026 03:30:00 PM", page.Field("logEditDate"))

        page.Click("btnMoveNext")
        Assert.Equal("04/12/2026 08:00:00 AM", page.Field("logEditDate"))
        Assert.Equal("", page.Field("logOrganisms"))
        ' A Next at the last version keeps that version shown.
        page.Click("btnMoveNext")
        Assert.Equal("04/12/2026 08:00:00 AM", page.Field("logEditDate"))

        page.Click("btnMoveFirst")
        Assert.Equal("02/12/2026 10:00:00 AM", page.Field("logEditDate"))
        Assert.Contains("ANTIBIOTIC SENSITIVITY", page.PrintArea)
        ' A Prev at the first version keeps that version shown.
        page.Click("btnMovePrev")
        Assert.Equal("02/12/2026 10:00:00 AM", page.Field("logEditDate"))

        page.Click("btnMoveLast")
        Assert.Equal("04/12/2026 08:00:00 AM", page.Field("logEditDate"))
        page.Click("btnMovePrev")
        Assert.Equal("03/12/2026 03:30:00 PM", page.Field("logEditDate"))
    End Sub

    <Fact>
    Public Sub WarnsOfAnUnreadableEditDateAndOfAResultWithoutVersions()
        ' A year-first date without seconds is not in the form the page reads, so it warns and
        ' draws no log.
        Dim unreadable = LogPage.Open(Query(SeedCulture(), 0, "2026-12-02 10:00"))
        Assert.Contains("ShowError('Warning','Unable to identy edit date');", unreadable.Html)
        Assert.Equal("", unreadable.PrintArea)

        ' A fresh invoice line has no log rows at all.
        Dim noVersions = LogPage.Open(Query(NewInvoiceLine(), 0))
        Assert.Contains("ShowError('Warning','No edit history found');", noVersions.Html)
        Assert.Equal("", noVersions.PrintArea)
    End Sub

End Class
