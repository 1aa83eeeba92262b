''' <summary>
''' Checks the log page for one result across three seeded versions: a numeric result with an Edit
''' action, a cancelled version holding only a text result and a text normal value, and a numeric
''' version with no action. The page opens on the version whose edit time equals EditDate to the
''' second, and the four buttons post back to move between versions. The assertions expect a text
''' result or normal value to be shown when its numeric column is NULL. They also expect the cancel
''' date to be the version's own edit time only when its action is Cancel.
''' </summary>
Public Class NormalValueLogTests

    ''' <summary>Three versions of one result: numeric, cancelled with a text result, numeric again with no action.</summary>
    Private Shared Function SeedResult() As String
        Dim line As String = NewInvoiceLine()
        ' Parameters p1 to p13 vary per version: edit time, numeric and text result, numeric and
        ' text normal value, panic value, checker and check time, first checker and first check
        ' time, action, editor and reason.
        Const insert As String = "INSERT INTO normal_value_edit_log (bmc_slno, bmc_cnt, test_pd_code, main_pd_code, tsd_eddate, tsn_result, tsc_result, tsn_normal, tsc_normal, panic, entreduser, tsd_entdate, chkuser, tsd_checkdate, fchkuser, tsd_fcheckdate, actionname, edituser, tsc_reason) " &
            "VALUES (@p0, '1', 'GLU', 'BIO', @p1, @p2, @p3, @p4, @p5, @p6, 'ravi', '2026-12-02 09:00:00', @p7, @p8, @p9, @p10, @p11, @p12, @p13)"
        ' Version one keeps both checkers, their times and the Edit action.
        Run(insert, line, New Date(2026, 12, 2, 10, 0, 0), 5.2D, Nothing, "3.5 - 5.5", Nothing, "> 7", "anu", New Date(2026, 12, 2, 9, 30, 0), "joy", New Date(2026, 12, 2, 9, 15, 0), "Edit", "ravi", "typing slip")
        Run(insert, line, New Date(2026, 12, 3, 14, 5, 9), Nothing, "Positive", Nothing, "Negative", Nothing, Nothing, Nothing, Nothing, Nothing, "Cancel", "meena", "wrong sample")
        ' The third version has a text normal value as well as a numeric one; the page is expected
        ' to show the numeric one.
        Run(insert, line, New Date(2026, 12, 4, 8, 0, 0), 6.1D, Nothing, "3.5 - 5.5", "<2 & >8", "> 7", "anu", New Date(2026, 12, 4, 9, 30, 0), Nothing, Nothing, Nothing, "anu", "recheck")
        Return line
    End Function

    Private Shared Function Query(ByVal line As String, ByVal editDate As String, Optional ByVal resultType As String = "N") As String
        ' The edit date must match a version's edit time to the second, seconds included.
        Return "ResultType=" & resultType & "&BmcSlno=" & line & "&BmcCnt=1&TestPdCode=GLU&MainPdCode=BIO&EditDate=" & Uri.EscapeDataString(editDate)
    End Function

    <Fact>
    Public Sub OpensOnTheVersionEditedAtEditDate()
        ' 02:05:09 PM is the second version's 14:05:09, so the page opens on the cancelled
        ' version.
        Dim page = LogPage.Open(Query(SeedResult(), "03/12/2026 02:05:09 PM"))

        Assert.Contains("<td>PT-7</td>", page.PrintArea)
        Assert.Contains("<td>Asha Menon</td>", page.PrintArea)
        ' This is the invoice time written by NewInvoiceLine, shown in the same day-first form.
        Assert.Contains("<td>01/12/2026 09:30:00 AM</td>", page.PrintArea)
        Assert.Equal("Positive", page.Field("logResult"))
        Assert.Equal("Negative", page.Field("logNormalValue"))
        ' The cancelled version has no panic value and no checkers, so these fields render empty.
        Assert.Equal("", page.Field("logPanicValue"))
        Assert.Equal("ravi", page.Field("logEnteredBy"))
        Assert.Equal("02/12/2026 09:00:00 AM", page.Field("logEnteredDate"))
        Assert.Equal("", page.Field("logCheckedBy"))
        ' For a Cancel action, the cancel date is the version's own edit time.
        Assert.Equal("03/12/2026 02:05:09 PM", page.Field("logCancelDate"))
        Assert.Equal("meena", page.Field("logEditedBy"))
        Assert.Equal("Cancel", page.Field("logAction"))
        Assert.Equal("wrong sample", page.Field("logReason"))
        Assert.Equal("o o o o", page.Buttons)

        ' A second SeedResult makes a new invoice line, so this page sees only its own three
        ' versions.
        Dim noAction = LogPage.Open(Query(SeedResult(), "04/12/2026 08:00:00 AM"))
        Assert.Equal("6.1", noAction.Field("logResult"))
        Assert.Equal("", noAction.Field("logAction"))
        ' With no action, there is no cancel date, even though the version has an edit time.
        Assert.Equal("", noAction.Field("logCancelDate"))
    End Sub

    <Fact>
    Public Sub TheFourButtonsStepThroughTheVersions()
        Dim page = LogPage.Open(Query(SeedResult(), "03/12/2026 02:05:09 PM", "X"))

        ' MoveFirst from the middle version jumps to the first seeded version, the one with the
        ' earliest edit time.
        page.Click("btnMoveFirst")
        Assert.Equal("5.2", page.Field("logResult"))
        Assert.Equal("3.5 - 5.5", page.Field("logNormalValue"))
        Assert.Equal("> 7", page.Field("logPanicValue"))
        Assert.Equal("anu", page.Field("logCheckedBy"))
        Assert.Equal("02/12/2026 09:30:00 AM", page.Field("logCheckedDate"))
        Assert.Equal("joy", page.Field("logFirstCheckedBy"))
        Assert.Equal("02/12/2026 09:15:00 AM", page.Field("logFirstCheckedDate"))
        ' The Edit action gives no cancel date.
        Assert.Equal("", page.Field("logCancelDate"))
        Assert.Equal("x x o o", page.Buttons)

        page.Click("btnMoveNext")
        Assert.Equal("Positive", page.Field("logResult"))
        Assert.Equal("o o o o", page.Buttons)

        page.Click("btnMoveLast")
        Assert.Equal("6.1", page.Field("logResult"))
        ' The numeric normal value is shown rather than the text one seeded alongside it.
        Assert.Equal("3.5 - 5.5", page.Field("logNormalValue"))
        Assert.Equal("", page.Field("logCancelDate"))
        Assert.Equal("", page.Field("logAction"))
        Assert.Equal("recheck", page.Field("logReason"))
        Assert.Equal("o o x x", page.Buttons)

        page.Click("btnMovePrev")
        Assert.Equal("Positive", page.Field("logResult"))
        Assert.Equal("03/12/2026 02:05:09 PM", page.Field("logCancelDate"))
        Assert.Equal("o o o o", page.Buttons)
        ' No bracketed word may remain in the markup after stepping through the versions.
        Assert.DoesNotMatch("\[\w+\]", page.PrintArea)
    End Sub

    <Fact>
    Public Sub AnEditDateThatMatchesNoVersionShowsEmptyFieldsAndDisablesTheButtons()
        ' This is one second after the cancelled version's edit time, so no version matches and
        ' every field is empty.
        Dim page = LogPage.Open(Query(SeedResult(), "03/12/2026 02:05:10 PM", "I"))

        Assert.Contains("<td>Asha Menon</td>", page.PrintArea)
        Assert.Equal("", page.Field("logResult"))
        Assert.Equal("", page.Field("logAction"))
        Assert.Equal("", page.Field("logCancelDate"))
        Assert.DoesNotMatch("\[\w+\]", page.PrintArea)
        ' With no version loaded, all four buttons are disabled.
        Assert.Equal("x x x x", page.Buttons)
    End Sub

End Class
