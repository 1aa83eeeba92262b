''' <summary>
''' Tests a result edit-history page for free-form, urine microscopy, differential count and semen
''' analysis results. Each test seeds one result row and dated log versions with SeedResult, opens
''' the page with a query from Query, checks the shown fields and result table, then runs the shared
''' navigation script in StepThroughTwoVersions. Each test passes that script a probe that reads
''' whatever part of the page differs between versions. ResultData and ResultCells pull the drawn
''' result table out of the print area for those comparisons. The last test covers the two warnings
''' and checks that a request without a version parameter is written to the edit log file.
''' </summary>
Public Class ReportLogTests

    ''' <summary>
    ''' Builds the page's query string, for example Query("F", "X") gives
    ''' "ResultType=F&amp;BmcSlno=X&amp;BmcCnt=1&amp;TestPdCode=RPT&amp;slno=0"; passing "" as
    ''' version leaves out the slno parameter entirely.
    ''' </summary>
    Private Shared Function Query(ByVal resultType As String, ByVal line As String, Optional ByVal version As String = "&slno=0") As String
        Return "ResultType=" & resultType & "&BmcSlno=" & line & "&BmcCnt=1&TestPdCode=RPT" & version
    End Function

    ''' <summary>A result of the given kind whose serial is the line's own, with a version a day from 2 to 3 December.</summary>
    Private Shared Function SeedResult(ByVal resultTable As String, ByVal logTable As String, ByVal columns As String, ParamArray versions()() As Object) As String
        Dim line As String = NewInvoiceLine()
        ' The first name in the log column list, such as "rpc_slno", is the serial column, and it
        ' is reused for the result table insert.
        Dim serialColumn As String = columns.Split(","c)(0)
        ' Both bmc_slno and the serial take @p0, so the line number is also the serial, and the
        ' log rows below are keyed by it; 'RPT' and '1' match the values Query sends.
        Run("INSERT INTO " & resultTable & " (bmc_slno, test_pd_code, bmc_cnt, " & serialColumn & ") VALUES (@p0, 'RPT', '1', @p0)", line)
        For day As Integer = 0 To versions.Length - 1
            ' These first three values fill the serial, eddate and eduscode columns in order, so
            ' every columns string must begin with those three; day 1, for example, gets editor
            ' "user1" and an edit time one day after day 0.
            Dim values As New List(Of Object) From {line, New Date(2026, 12, 2 + day, 10, 0, 0), "user" & day}
            values.AddRange(versions(day))
            ' Parameter names @p0 to @pN-1 follow the value count, so each version must supply
            ' exactly as many values as the columns after eduscode.
            Dim names As String = String.Join(", ", Enumerable.Range(0, values.Count).Select(Function(index) "@p" & index))
            ' The trailing columns are literals shared by every version, so only the edit date,
            ' editor and result columns change between steps; NULL check columns should show as
            ' empty fields.
            Run("INSERT INTO " & logTable & " (" & columns & ", doneby, etdate, chkdate, enuscode, chkuscode) VALUES (" & names & ", 'Dr. Paul', '2026-12-01 09:00:00', NULL, 'ravi', NULL)", values.ToArray())
        Next
        Return line
    End Function

    ''' <summary>Steps from the first to the last of two versions and back, stopping at both ends.</summary>
    Private Shared Sub StepThroughTwoVersions(ByVal page As LogPage, ByVal shows As Func(Of LogPage, String))
        ' The page is expected to open on the earliest version, with dates shown day first and a
        ' 12-hour clock.
        Assert.Equal("02/12/2026 10:00:00 AM", page.Field("logEditDate"))
        Dim first As String = shows(page)
        page.Click("btnMoveNext")
        Assert.Equal("03/12/2026 10:00:00 AM", page.Field("logEditDate"))
        Assert.Equal("user1", page.Field("logEditedBy"))
        Dim last As String = shows(page)
        ' The two versions must render differently, or the navigation checks below would pass
        ' without moving.
        Assert.NotEqual(first, last)
        ' Next on the last version stays there.
        page.Click("btnMoveNext")
        Assert.Equal(last, shows(page))
        page.Click("btnMoveFirst")
        Assert.Equal(first, shows(page))
        ' Prev on the first version stays there.
        page.Click("btnMovePrev")
        Assert.Equal(first, shows(page))
        page.Click("btnMoveLast")
        Assert.Equal(last, shows(page))
        ' With only two versions, Prev from the last lands on the first.
        page.Click("btnMovePrev")
        Assert.Equal(first, shows(page))
    End Sub

    ''' <summary>
    ''' Free-form result: the versions differ only in resultdetail, so the details field is the
    ''' probe.
    ''' </summary>
    <Fact>
    Public Sub FreeFormReportOpensAndSteps()
        Dim line = SeedResult("freeform_result", "freeform_result_log", "rpc_slno, eddate, eduscode, testname, dfc_desc, reporthead, resultdetail",
                              {"Bone Marrow Study", "Aspirate", "BONE MARROW REPORT", "<p>Cellular marrow</p>"},
                              {"Bone Marrow Study", "Aspirate", "BONE MARROW REPORT", "<p>Hypercellular marrow</p>"})
        Dim page = LogPage.Open(Query("F", line))

        Assert.Contains("<td>Asha Menon</td>", page.PrintArea)
        Assert.Equal("Bone Marrow Study", page.Field("logTestName"))
        Assert.Equal("Aspirate", page.Field("logReport"))
        ' The stored heading comes back wrapped in bold tags.
        Assert.Equal("<b>BONE MARROW REPORT</b>", page.Field("logHeading"))
        Assert.Equal("<p>Cellular marrow</p>", page.Field("logDetails"))
        ' The details field holds the raw HTML, while the print area shows it HTML-encoded.
        Assert.Contains("&lt;p&gt;Cellular marrow&lt;/p&gt;", page.PrintArea)
        Assert.Equal("Dr. Paul", page.Field("logDoneBy"))
        Assert.Equal("user0", page.Field("logEditedBy"))
        ' The entered date and user come from the literal etdate and enuscode columns written by
        ' SeedResult.
        Assert.Equal("01/12/2026 09:00:00 AM", page.Field("logEnteredDate"))
        Assert.Equal("ravi", page.Field("logEnteredBy"))
        Assert.Equal("", page.Field("logCheckDate"))
        Assert.Equal("", page.Field("logCheckedBy"))
        StepThroughTwoVersions(page, Function(shown) shown.Field("logDetails"))
    End Sub

    <Fact>
    Public Sub UrineMicroscopyOpensAndSteps()
        ' The second version's remarks are Nothing, and the final check expects no remark cell
        ' after "Remarks:".
        Dim line = SeedResult("urine_micro_result", "urine_micro_result_log", "urc_slno, eddate, eduscode, testname, urc_pus, urc_rbc, urc_epith, urc_crystal, urc_cast, urc_parasite, remarks",
                              {"Urine Routine", "<5", "Nil", "1-2", "Calcium oxalate", "Nil", "Nil", "Clear"},
                              {"Urine Routine", "8-10", "Nil", "1-2", "Nil", "Granular", "Nil", Nothing})
        Dim page = LogPage.Open(Query("U", line))

        Assert.Equal("Urine Routine", page.Field("logTestName"))
        ' Header cells come first, then values in pus, RBC, epithelial, crystal, cast, parasite
        ' order, then the remarks label and text.
        Assert.Equal("Pus Cells|RBC Cells|Epith Cells|Crystal Cells|Cast Cells|Parasite Cells|<5|Nil|1-2|Calcium oxalate|Nil|Nil|Remarks:|Clear", ResultCells(page))
        StepThroughTwoVersions(page, AddressOf ResultCells)
        page.Click("btnMoveLast")
        ' ResultCells drops empty cells, so a missing remark leaves "Remarks:" as the last entry.
        Assert.Equal("Pus Cells|RBC Cells|Epith Cells|Crystal Cells|Cast Cells|Parasite Cells|8-10|Nil|1-2|Nil|Granular|Nil|Remarks:", ResultCells(page))
    End Sub

    <Fact>
    Public Sub DifferentialCountOpensAndSteps()
        Dim line = SeedResult("differential_count_result", "differential_count_log", "dcc_slno, eddate, eduscode, testname, dcc_neutro, dcc_lymph, dcc_eosin, dcc_mono, dcc_baso, dcc_blast, dcc_pmyelo, dcc_myelo, dcc_mmyelo, dcc_stab, dcc_others",
                              {"Differential Count", "60", "30", "4", "5", "1", "0", "0", "0", "0", "0", "Toxic granules"},
                              {"Differential Count", "62", "28", "4", "5", "1", "0", "0", "0", "0", "0", "<none>"})
        Dim page = LogPage.Open(Query("D", line))

        Assert.Equal("Differential Count", page.Field("logTestName"))
        ' Labels are matched exactly as the page renders them; the others value is appended to the
        ' "Others : " label in one cell.
        Assert.Equal("Nuetro|Lymph|Eosin|Mono|Baso|Blast|P.Myelo|Myelo|M.Myelo|Stab|60|30|4|5|1|0|0|0|0|0|Others : Toxic granules", ResultCells(page))
        StepThroughTwoVersions(page, AddressOf ResultCells)
        page.Click("btnMoveLast")
        Assert.EndsWith("|62|28|4|5|1|0|0|0|0|0|Others : <none>", ResultCells(page))
    End Sub

    <Fact>
    Public Sub SemenAnalysisOpensAndSteps()
        Dim columns As String = "smn_slno, eddate, eduscode, testname, clinic_detls, prov_diag, smn_collctdt, smn_examndt, colour, odour, liquification, volume, viscosity, reaction, " &
            "act_motle_first, act_motle_second, slug_motle_first, slug_motle_second, non_motle_first, non_motle_second, normal_forms, normfrom_range, abnormal_forms, abnormfrom_range, " &
            "giant_head, double_head, micro_head, long_neck, long_bifid_tail, pus_cells, puc_cells_unit, puc_cells_normal, rbcs, rbcs_unit, rbcs_normal, parasites, parasites_unit, parasites_normal, " &
            "epith_cells, epith_cells_unit, epith_cells_normal, immature_cells, approx_sperm, aprx_sperm_unit, aprx_sperm_normal, abs_sperm_count, abs_sperm_unit, abs_sperm_normal, fruct_estimation, fruct_estimation_normal, smn_comments"
        ' Only the active-motile first value and the comment vary between versions; the other
        ' values map to the columns by position after the first three.
        Dim version = Function(motile As Decimal, comment As String) New Object() {"Semen Analysis", "Infertility work-up", "Oligospermia?", New Date(2026, 12, 1, 8, 0, 0), New Date(2026, 12, 1, 8, 45, 0),
            "Greyish white", "Characteristic", "30 min", "2.5 ml", "Normal", "Alkaline", motile, 40.5D, 10D, 15D, 15D, 44.5D, "60", ">30", "40", "<70",
            "1", "0", "2", "0", "1", "2-3", "/hpf", "<5", "Nil", "/hpf", "Nil", "Nil", "", "Nil", "1-2", "/hpf", "<5", "Few", "40", "mill/ml", ">20", "100", "mill", ">40", "Present", "Present", comment}
        Dim line = SeedResult("semen_analysis_result", "semen_analysis_log", columns, version(75D, "Normozoospermia"), version(60D, "Asthenozoospermia"))
        Dim page = LogPage.Open(Query("E", line))

        Assert.Equal("Semen Analysis", page.Field("logTestName"))
        Assert.Equal("Infertility work-up", page.Field("logClinicalDetails"))
        Assert.Equal("Oligospermia?", page.Field("logProvDiag"))
        Assert.Equal("01/12/2026 08:00:00 AM", page.Field("logCollectedTime"))
        Assert.Equal("01/12/2026 08:45:00 AM", page.Field("logExaminedTime"))
        ' Collapses each run of tags and surrounding whitespace into one "|" and turns &nbsp; into
        ' spaces, leaving other entities encoded, so "<td>Color</td> <td>:</td>" becomes
        ' "|Color|:|".
        Dim text As String = Regex.Replace(Regex.Replace(ResultData(page), "(\s*<[^>]+>\s*)+", "|"), "&nbsp;", " ")
        ' Decimal columns are expected with three places and a percent sign, so 75D shows as
        ' "75.000% ".
        For Each shown As String In {"|PHYSICAL EXAMINATION|Color|:|Greyish white|Odour|:|Characteristic|Liquification|:|30 min|Volume|:|2.5 ml|Viscosity|:|Normal|Reaction|:|Alkaline|",
                                     "| Actively Motile|75.000% |40.500% | Sluggishly Motile|10.000% |15.000% | Non-Motile|15.000% |44.500% |",
                                     "| Normal forms %|60 |&gt;30 | Abnormal Forms %|40 |&lt;70 | Giant Head|1 | Double Head|0 | Micro Head|2 | Long Neck|0 | Long & Bifid Tail|1 |",
                                     "| Pus Cells|2-3 |/hpf |&lt;5 | RBCs|Nil |/hpf |Nil | Parasites|Nil | |Nil | Epithelial Cells|1-2 |/hpf |&lt;5 | Immature Cells|Few | Approx Sperm Count|40 |mill/ml |&gt;20 | Absolute Sperm Count|100 |mill |&gt;40 |",
                                     "| Fructose Estimation|Present |Present |Comments : |Normozoospermia|"}
            Assert.Contains(shown, text)
        Next
        ' The probe is the bold word after "Comments :", which is Normozoospermia in the first
        ' version and Asthenozoospermia in the second.
        StepThroughTwoVersions(page, Function(shown) Regex.Match(ResultData(shown), "Comments&nbsp;:&nbsp;<b>(\w+)</b>").Groups(1).Value)
        page.Click("btnMoveLast")
        ' The second version's motile value of 60 shows as "60.000%".
        Assert.Contains("60.000%", ResultData(page))
    End Sub

    <Fact>
    Public Sub WarnsOfAMissingOrEmptySerialAndLogsARequestWithoutVersion()
        ' A new line with no result row gets the "No edit history found" warning.
        Dim noHistory = LogPage.Open(Query("F", NewInvoiceLine()))
        Assert.Contains("ShowError('Warning','No edit history found');", noHistory.Html)

        Dim emptySerial As String = NewInvoiceLine()
        ' A result row whose serial is NULL gets a different warning from a missing row.
        Run("INSERT INTO urine_micro_result (bmc_slno, test_pd_code, bmc_cnt, urc_slno) VALUES (@p0, 'RPT', '1', NULL)", emptySerial)
        Assert.Contains("ShowError('Warning','Unable to access edit history');", LogPage.Open(Query("U", emptySerial)).Html)

        Dim line = SeedResult("differential_count_result", "differential_count_log", "dcc_slno, eddate, eduscode, testname", {"Differential Count"})
        ' With the slno parameter left out, nothing is drawn into the print area.
        Dim withoutVersion = LogPage.Open(Query("D", line, ""))
        Assert.Equal("", withoutVersion.PrintArea)
        Dim logFile As String = IO.Path.Combine(RepositoryRoot(), "src", "App_Data", "ResultEditLog.log")
        ' The log entry must name the DrawDlogInfo method and carry the request's BmcSlno, tying
        ' the entry to this request.
        Assert.Contains(IO.File.ReadAllLines(logFile), Function(entry) entry.Contains("Method : DrawDlogInfo") AndAlso entry.Contains("BmcSlno=" & line))
    End Sub

    ''' <summary>The result table drawn into the template's [LabresultData] cell.</summary>
    Private Shared Function ResultData(ByVal page As LogPage) As String
        ' The greedy, single-line capture runs to the last row end before the users table, so
        ' nested tables inside the result cell stay in the match.
        Return Regex.Match(page.PrintArea, "id=""logResultData"">(.*)</td></tr>\s*</table>\s*<table class=""LogUsers""", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>The non-empty cells of the result table, decoded and joined by "|".</summary>
    Private Shared Function ResultCells(ByVal page As LogPage) As String
        ' Only cells without nested tags match [^<]*, so cells containing markup such as bold text
        ' are skipped; cells that are empty after decoding are dropped.
        Return String.Join("|", Regex.Matches(ResultData(page), "<t[dh][^>]*>([^<]*)</t[dh]>").Select(Function(cell) WebUtility.HtmlDecode(cell.Groups(1).Value)).Where(Function(text) text <> ""))
    End Function

    Private Shared Function RepositoryRoot() As String
        Dim folder As New IO.DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up from the test binary folder to the first ancestor holding src/web.config; if
        ' none has it, Parent eventually returns Nothing and the loop throws.
        Do Until IO.File.Exists(IO.Path.Combine(folder.FullName, "src", "web.config"))
            folder = folder.Parent
        Loop
        Return folder.FullName
    End Function

End Class
