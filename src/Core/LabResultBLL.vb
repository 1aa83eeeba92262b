Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Data layer of the result edit log: each member runs one SELECT and returns its rows.
    ''' Versions come oldest edit first; dates that are only shown come as day-first text.
    ''' </summary>
    Public Class LabResultBLL

        ''' <summary>
        ''' A PostgreSQL to_char pattern, quotes included, that is pasted into the SQL text rather
        ''' than passed as a parameter. HH12 with AM gives the same day-first, 12-hour shape as the
        ''' .NET format dd/MM/yyyy hh:mm:ss tt, so 14:05:09 comes out as 02:05:09 PM. Columns
        ''' formatted with it arrive as text and can go into the page as they are.
        ''' </summary>
        Private Const ShownDate As String = "'DD/MM/YYYY HH12:MI:SS AM'"

        ''' <summary>
        ''' Joins the invoice line to its invoice through bm_no and returns the invoice's patient
        ''' and bill fields for that line serial. An unknown serial gives an empty table, not
        ''' Nothing.
        ''' </summary>
        Public Function GetPatientInfoForEditLog(ByVal bmcSlno As String) As DataTable
            Return Fill("SELECT i.pt_no, i.bm_no, i.ptc_name, i.bmd_date FROM invoice_line l JOIN invoice i ON i.bm_no = l.bm_no WHERE l.bmc_slno = @p0", bmcSlno)
        End Function

        ''' <summary>
        ''' Every version of the result; the page picks the one edited at editDate itself.
        ''' </summary>
        Public Function getNormalValueEditResult(ByVal bmcSlno As String, ByVal testPdCode As String, ByVal mainPdCode As String, ByVal bmcCnt As String, ByVal editDate As Date) As DataTable
            ' row_number() uses the same order as the outer ORDER BY, so rownum runs 1, 2, 3 down
            ' the returned rows, with 1 the earliest tsd_eddate. tsd_eddate stays a timestamp
            ' rather than text, so the caller can compare it as a date.
            Return Fill("SELECT row_number() OVER (ORDER BY tsd_eddate) AS rownum, tsd_eddate, tsn_result, tsc_result, tsn_normal, tsc_normal, panic, entreduser, tsd_entdate, chkuser, tsd_checkdate, fchkuser, tsd_fcheckdate, actionname, edituser, tsc_reason " &
                        "FROM normal_value_edit_log WHERE bmc_slno = @p0 AND test_pd_code = @p1 AND main_pd_code = @p2 AND bmc_cnt = @p3 ORDER BY tsd_eddate", bmcSlno, testPdCode, mainPdCode, bmcCnt)
        End Function

        ''' <summary>
        ''' Same shape as the normal-value query: rownum 1 is the earliest hpd_eddate, and
        ''' hpd_eddate stays a timestamp. DrawHistopathologyresult filters this table in memory,
        ''' first by a one-second window on hpd_eddate and later by rownum.
        ''' </summary>
        Public Function GetHistopathologyEditDetails(ByVal bmcSlno As String, ByVal testPdCode As String, ByVal mainPdCode As String, ByVal bmcCnt As String) As DataTable
            Return Fill("SELECT row_number() OVER (ORDER BY hpd_eddate) AS rownum, hpd_eddate, hpc_doctor, hdc_hosp, hpd_recvd, hpd_reporton, lab_no, hpc_specimen, hpc_history, hpc_clinical, hpc_macroscopic, hpc_microscopic, hpc_diagnosis, hdc_comment, hdc_commentdetl, hdc_additional, done_by, edusname " &
                        "FROM histopathology_edit_log WHERE bmc_slno = @p0 AND test_pd_code = @p1 AND main_pd_code = @p2 AND bmc_cnt = @p3 ORDER BY hpd_eddate", bmcSlno, testPdCode, mainPdCode, bmcCnt)
        End Function

        ''' <summary>
        ''' The page reads these rows by position, not by name, so hpc_order decides which row
        ''' switches which report section on or off.
        ''' </summary>
        Public Function GetHistopathologySettings() As DataTable
            Return Fill("SELECT hpc_status, hpc_dispname FROM histopathology_settings ORDER BY hpc_order")
        End Function

        ''' <summary>
        ''' One row per edit of the micro result, earliest first. The mrc_slno from here is the key
        ''' that GetMLPClogOrganisms and GetMLPClogAntibiotics take, together with the same edit
        ''' date.
        ''' </summary>
        Public Function GetMLPClogDateSlno(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal testPdCode As String) As DataTable
            Return Fill("SELECT mrc_slno, mrd_eddate FROM micro_result_log WHERE bmc_slno = @p0 AND bmc_cnt = @p1 AND test_pd_code = @p2 ORDER BY mrd_eddate", bmcSlno, bmcCnt, testPdCode)
        End Function

        ''' <summary>
        ''' mrd_eddate is compared for equality with the editDate parameter, so the Date passed must
        ''' equal the stored timestamp to its full stored precision, and a value one second off
        ''' returns no rows. The selected dates come back as ShownDate text, while the WHERE clause
        ''' still compares the raw column.
        ''' </summary>
        Public Function GetMLPClogDetail(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal testPdCode As String, ByVal editDate As Date) As DataTable
            Return Fill("SELECT testname, testgroupname, lt_code, mic_desc, smc_desc, mrc_smear, mrc_fluidtype, mrc_remarks, tsc_checked, " &
                        "to_char(mrd_eddate, " & ShownDate & ") AS mrd_eddate, to_char(mrd_entdate, " & ShownDate & ") AS mrd_entdate, to_char(mrd_checkdate, " & ShownDate & ") AS mrd_checkdate, edituser, entereduser, checkuser, doneby " &
                        "FROM micro_result_log WHERE bmc_slno = @p0 AND bmc_cnt = @p1 AND test_pd_code = @p2 AND mrd_eddate = @p3", bmcSlno, bmcCnt, testPdCode, editDate)
        End Function

        Public Function GetMLPClogOrganisms(ByVal mrcSlno As String, ByVal editDate As Date) As DataTable
            Return Fill("SELECT orc_desc, growth FROM micro_organism_log WHERE mrc_slno = @p0 AND mrd_eddate = @p1 ORDER BY orc_seq", mrcSlno, editDate)
        End Function

        ''' <summary>
        ''' The edit date is returned raw under eddt, so it stays a date value.
        ''' </summary>
        Public Function GetMLPClogAntibiotics(ByVal mrcSlno As String, ByVal editDate As Date) As DataTable
            Return Fill("SELECT mrd_eddate AS eddt, anc_desc, mrc_sen1, mrc_sen2, mrc_sen3, mrc_sen4, anc_minimum FROM micro_antibiotic_log WHERE mrc_slno = @p0 AND mrd_eddate = @p1 ORDER BY anc_seq", mrcSlno, editDate)
        End Function

        Public Function GetFreeFormLogSerail(ByVal bmcSlno As String, ByVal testPdCode As String, ByVal bmcCnt As String) As DataTable
            Return Fill("SELECT rpc_slno FROM freeform_result WHERE bmc_slno = @p0 AND test_pd_code = @p1 AND bmc_cnt = @p2", bmcSlno, testPdCode, bmcCnt)
        End Function

        ''' <summary>
        ''' Every log query built with LogColumns returns the same seven audit columns, so each test
        ''' type's audit placeholders can be filled from the same column names.
        ''' </summary>
        Public Function GetFreeFormLogDetails(ByVal slno As String) As DataTable
            Return Fill("SELECT testname, dfc_desc, reporthead, resultdetail, " & LogColumns & " FROM freeform_result_log WHERE rpc_slno = @p0 ORDER BY eddate", slno)
        End Function

        Public Function GetUrineMicroLogSerail(ByVal bmcSlno As String, ByVal testPdCode As String, ByVal bmcCnt As String) As DataTable
            Return Fill("SELECT urc_slno FROM urine_micro_result WHERE bmc_slno = @p0 AND test_pd_code = @p1 AND bmc_cnt = @p2", bmcSlno, testPdCode, bmcCnt)
        End Function

        Public Function GetUrineMicroLogDetails(ByVal slno As String) As DataTable
            Return Fill("SELECT testname, urc_pus, urc_rbc, urc_epith, urc_crystal, urc_cast, urc_parasite, remarks, " & LogColumns & " FROM urine_micro_result_log WHERE urc_slno = @p0 ORDER BY eddate", slno)
        End Function

        Public Function GetDCLogSerail(ByVal bmcSlno As String, ByVal testPdCode As String, ByVal bmcCnt As String) As DataTable
            Return Fill("SELECT dcc_slno FROM differential_count_result WHERE bmc_slno = @p0 AND test_pd_code = @p1 AND bmc_cnt = @p2", bmcSlno, testPdCode, bmcCnt)
        End Function

        Public Function GetDCLogDetails(ByVal slno As String) As DataTable
            Return Fill("SELECT testname, dcc_neutro, dcc_lymph, dcc_eosin, dcc_mono, dcc_baso, dcc_blast, dcc_pmyelo, dcc_myelo, dcc_mmyelo, dcc_stab, dcc_others, " & LogColumns & " FROM differential_count_log WHERE dcc_slno = @p0 ORDER BY eddate", slno)
        End Function

        ''' <summary>
        ''' DrawElogPrint reads only Rows(0) of this table and treats a DBNull or empty smn_slno as
        ''' no usable history.
        ''' </summary>
        Public Function GetSEMENANALYSISLogSerail(ByVal bmcSlno As String, ByVal testPdCode As String, ByVal bmcCnt As String) As DataTable
            Return Fill("SELECT smn_slno FROM semen_analysis_result WHERE bmc_slno = @p0 AND test_pd_code = @p1 AND bmc_cnt = @p2", bmcSlno, testPdCode, bmcCnt)
        End Function

        Public Function GetSEMENANALYSISLogDetails(ByVal slno As String) As DataTable
            ' The collection and examination dates are turned into ShownDate text here, as are the
            ' audit dates from LogColumns, so every date in this result is already text.
            Return Fill("SELECT testname, clinic_detls, prov_diag, to_char(smn_collctdt, " & ShownDate & ") AS smn_collctdt, to_char(smn_examndt, " & ShownDate & ") AS smn_examndt, " &
                        "colour, odour, liquification, volume, viscosity, reaction, act_motle_first, act_motle_second, slug_motle_first, slug_motle_second, non_motle_first, non_motle_second, " &
                        "normal_forms, normfrom_range, abnormal_forms, abnormfrom_range, giant_head, double_head, micro_head, long_neck, long_bifid_tail, " &
                        "pus_cells, puc_cells_unit, puc_cells_normal, rbcs, rbcs_unit, rbcs_normal, parasites, parasites_unit, parasites_normal, epith_cells, epith_cells_unit, epith_cells_normal, immature_cells, " &
                        "approx_sperm, aprx_sperm_unit, aprx_sperm_normal, abs_sperm_count, abs_sperm_unit, abs_sperm_normal, fruct_estimation, fruct_estimation_normal, smn_comments, " &
                        LogColumns & " FROM semen_analysis_log WHERE smn_slno = @p0 ORDER BY eddate", slno)
        End Function

        ''' <summary>
        ''' The columns every F, U, D and E log row shares: who did it and when it was edited,
        ''' entered and checked.
        ''' </summary>
        Private ReadOnly Property LogColumns As String
            Get
                ' Each to_char column is aliased back to its own name, so a row read as
                ' Item("EDDATE") gets the formatted text, because DataRow lookups by name ignore
                ' case.
                Return "doneby, to_char(eddate, " & ShownDate & ") AS eddate, to_char(etdate, " & ShownDate & ") AS etdate, to_char(chkdate, " & ShownDate & ") AS chkdate, eduscode, enuscode, chkuscode"
            End Get
        End Property

        ''' <summary>
        ''' Runs the SELECT with the values as parameters @p0, @p1, … and returns its rows.
        ''' </summary>
        Private Function Fill(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            ' Column names and types come from the query, so an empty result still gives a table
            ' with its columns and zero rows.
            Dim table As New DataTable("LabResult")
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("LabResult").ConnectionString)
                Using command As New NpgsqlCommand(sql, connection)
                    For index As Integer = 0 To values.Length - 1
                        ' Parameter names p0, p1, … follow the argument order and must match the
                        ' @p0, @p1, … markers in the SQL. A Nothing argument is sent as
                        ' DBNull.Value, and a comparison such as bmc_slno = @p0 against NULL
                        ' matches no row, so the result is empty rather than an error.
                        command.Parameters.AddWithValue("p" & index, If(values(index), DBNull.Value))
                    Next
                    Using adapter As New NpgsqlDataAdapter(command)
                        ' The adapter opens the closed connection for the fill and closes it
                        ' again. The Using blocks dispose the command and connection even when the
                        ' query throws, and the exception goes on to the caller.
                        adapter.Fill(table)
                    End Using
                End Using
            End Using
            Return table
        End Function

    End Class
End Namespace
