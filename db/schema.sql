-- Tables the result edit log reads, and the histopathology report settings. Safe to run again.

-- Invoices and their lines (BmcSlno is the line's serial).
CREATE TABLE IF NOT EXISTS invoice (
    bm_no     varchar(20) PRIMARY KEY,
    bmd_date  timestamp(0) NOT NULL,
    pt_no     varchar(20),
    ptc_name  varchar(100) NOT NULL
);
CREATE TABLE IF NOT EXISTS invoice_line (
    bmc_slno  varchar(20) PRIMARY KEY,
    bm_no     varchar(20) NOT NULL REFERENCES invoice
);

-- Normal value results (N, X, I): one row per logged version.
CREATE TABLE IF NOT EXISTS normal_value_edit_log (
    bmc_slno        varchar(20) NOT NULL,
    bmc_cnt         varchar(10) NOT NULL,
    test_pd_code    varchar(20) NOT NULL,
    main_pd_code    varchar(20) NOT NULL,
    tsd_eddate      timestamp(0) NOT NULL,
    tsn_result      numeric,
    tsc_result      varchar(200),
    tsn_normal      varchar(100),
    tsc_normal      varchar(200),
    panic           varchar(100),
    entreduser      varchar(60),
    tsd_entdate     timestamp(0),
    chkuser         varchar(60),
    tsd_checkdate   timestamp(0),
    fchkuser        varchar(60),
    tsd_fcheckdate  timestamp(0),
    actionname      varchar(30),
    edituser        varchar(60),
    tsc_reason      varchar(500),
    PRIMARY KEY (bmc_slno, bmc_cnt, test_pd_code, main_pd_code, tsd_eddate)
);

-- Histopathology reports (H, K, J): one row per logged version.
CREATE TABLE IF NOT EXISTS histopathology_edit_log (
    bmc_slno         varchar(20) NOT NULL,
    bmc_cnt          varchar(10) NOT NULL,
    test_pd_code     varchar(20) NOT NULL,
    main_pd_code     varchar(20) NOT NULL,
    hpd_eddate       timestamp(0) NOT NULL,
    hpc_doctor       varchar(100),
    hdc_hosp         varchar(100),
    hpd_recvd        timestamp(0),
    hpd_reporton     timestamp(0),
    lab_no           varchar(30),
    hpc_specimen     varchar(100),
    hpc_history      text,
    hpc_clinical     text,
    hpc_macroscopic  text,
    hpc_microscopic  text,
    hpc_diagnosis    text,
    hdc_comment      text,
    hdc_commentdetl  text,
    hdc_additional   text,
    done_by          varchar(60),
    edusname         varchar(60),
    PRIMARY KEY (bmc_slno, bmc_cnt, test_pd_code, main_pd_code, hpd_eddate)
);

-- The eight report sections in their fixed order; 'Y' shows a section.
CREATE TABLE IF NOT EXISTS histopathology_settings (
    hpc_order     integer PRIMARY KEY,
    hpc_status    char(1) NOT NULL,
    hpc_dispname  varchar(60) NOT NULL
);
INSERT INTO histopathology_settings (hpc_order, hpc_status, hpc_dispname) VALUES
    (1, 'Y', 'No. of Specimens'),
    (2, 'Y', 'Site/Type of Specimen'),
    (3, 'Y', 'Clinical History'),
    (4, 'Y', 'Clinical Impression'),
    (5, 'Y', 'Gross Description'),
    (6, 'Y', 'Microscopic Description'),
    (7, 'Y', 'Diagnosis'),
    (8, 'Y', 'Comment')
ON CONFLICT (hpc_order) DO NOTHING;

-- Microbiology culture results (M, L, P): one row per logged version of result mrc_slno.
CREATE TABLE IF NOT EXISTS micro_result_log (
    mrc_slno       varchar(20) NOT NULL,
    mrd_eddate     timestamp(0) NOT NULL,
    bmc_slno       varchar(20) NOT NULL,
    bmc_cnt        varchar(10) NOT NULL,
    test_pd_code   varchar(20) NOT NULL,
    testname       varchar(100),
    testgroupname  varchar(100),
    lt_code        varchar(20),
    mic_desc       varchar(100),
    smc_desc       varchar(100),
    mrc_smear      text,
    mrc_fluidtype  varchar(100),
    mrc_remarks    text,
    tsc_checked    char(1) NOT NULL,
    mrd_entdate    timestamp(0),
    mrd_checkdate  timestamp(0),
    edituser       varchar(60),
    entereduser    varchar(60),
    checkuser      varchar(60),
    doneby         varchar(60),
    PRIMARY KEY (mrc_slno, mrd_eddate)
);
CREATE TABLE IF NOT EXISTS micro_organism_log (
    mrc_slno    varchar(20) NOT NULL,
    mrd_eddate  timestamp(0) NOT NULL,
    orc_seq     integer NOT NULL,
    orc_desc    varchar(100),
    growth      varchar(100),
    PRIMARY KEY (mrc_slno, mrd_eddate, orc_seq)
);
CREATE TABLE IF NOT EXISTS micro_antibiotic_log (
    mrc_slno     varchar(20) NOT NULL,
    mrd_eddate   timestamp(0) NOT NULL,
    anc_seq      integer NOT NULL,
    anc_desc     varchar(100),
    mrc_sen1     varchar(10),
    mrc_sen2     varchar(10),
    mrc_sen3     varchar(10),
    mrc_sen4     varchar(10),
    anc_minimum  varchar(20),
    PRIMARY KEY (mrc_slno, mrd_eddate, anc_seq)
);

-- Free-form (F), urine microscopy (U), differential count (D) and semen analysis (E) results:
-- the result's serial, and one log row per version of that serial. The semen analysis findings
-- are drawn as they are, so an unrecorded one is ''.
CREATE TABLE IF NOT EXISTS freeform_result (
    bmc_slno      varchar(20) NOT NULL,
    test_pd_code  varchar(20) NOT NULL,
    bmc_cnt       varchar(10) NOT NULL,
    rpc_slno      varchar(20),
    PRIMARY KEY (bmc_slno, test_pd_code, bmc_cnt)
);
CREATE TABLE IF NOT EXISTS freeform_result_log (
    rpc_slno      varchar(20) NOT NULL,
    eddate        timestamp(0) NOT NULL,
    testname      varchar(100),
    dfc_desc      varchar(100),
    reporthead    varchar(200),
    resultdetail  text,
    doneby        varchar(60),
    etdate        timestamp(0),
    chkdate       timestamp(0),
    eduscode      varchar(60),
    enuscode      varchar(60),
    chkuscode     varchar(60),
    PRIMARY KEY (rpc_slno, eddate)
);
CREATE TABLE IF NOT EXISTS urine_micro_result (
    bmc_slno      varchar(20) NOT NULL,
    test_pd_code  varchar(20) NOT NULL,
    bmc_cnt       varchar(10) NOT NULL,
    urc_slno      varchar(20),
    PRIMARY KEY (bmc_slno, test_pd_code, bmc_cnt)
);
CREATE TABLE IF NOT EXISTS urine_micro_result_log (
    urc_slno      varchar(20) NOT NULL,
    eddate        timestamp(0) NOT NULL,
    testname      varchar(100),
    urc_pus       varchar(30),
    urc_rbc       varchar(30),
    urc_epith     varchar(30),
    urc_crystal   varchar(30),
    urc_cast      varchar(30),
    urc_parasite  varchar(30),
    remarks       text,
    doneby        varchar(60),
    etdate        timestamp(0),
    chkdate       timestamp(0),
    eduscode      varchar(60),
    enuscode      varchar(60),
    chkuscode     varchar(60),
    PRIMARY KEY (urc_slno, eddate)
);
CREATE TABLE IF NOT EXISTS differential_count_result (
    bmc_slno      varchar(20) NOT NULL,
    test_pd_code  varchar(20) NOT NULL,
    bmc_cnt       varchar(10) NOT NULL,
    dcc_slno      varchar(20),
    PRIMARY KEY (bmc_slno, test_pd_code, bmc_cnt)
);
CREATE TABLE IF NOT EXISTS differential_count_log (
    dcc_slno    varchar(20) NOT NULL,
    eddate      timestamp(0) NOT NULL,
    testname    varchar(100),
    dcc_neutro  varchar(10),
    dcc_lymph   varchar(10),
    dcc_eosin   varchar(10),
    dcc_mono    varchar(10),
    dcc_baso    varchar(10),
    dcc_blast   varchar(10),
    dcc_pmyelo  varchar(10),
    dcc_myelo   varchar(10),
    dcc_mmyelo  varchar(10),
    dcc_stab    varchar(10),
    dcc_others  varchar(200),
    doneby      varchar(60),
    etdate      timestamp(0),
    chkdate     timestamp(0),
    eduscode    varchar(60),
    enuscode    varchar(60),
    chkuscode   varchar(60),
    PRIMARY KEY (dcc_slno, eddate)
);
CREATE TABLE IF NOT EXISTS semen_analysis_result (
    bmc_slno      varchar(20) NOT NULL,
    test_pd_code  varchar(20) NOT NULL,
    bmc_cnt       varchar(10) NOT NULL,
    smn_slno      varchar(20),
    PRIMARY KEY (bmc_slno, test_pd_code, bmc_cnt)
);
CREATE TABLE IF NOT EXISTS semen_analysis_log (
    smn_slno                 varchar(20) NOT NULL,
    eddate                   timestamp(0) NOT NULL,
    testname                 varchar(100),
    clinic_detls             text,
    prov_diag                text,
    smn_collctdt             timestamp(0),
    smn_examndt              timestamp(0),
    colour                   varchar(30) NOT NULL DEFAULT '',
    odour                    varchar(30) NOT NULL DEFAULT '',
    liquification            varchar(30) NOT NULL DEFAULT '',
    volume                   varchar(30) NOT NULL DEFAULT '',
    viscosity                varchar(30) NOT NULL DEFAULT '',
    reaction                 varchar(30) NOT NULL DEFAULT '',
    act_motle_first          numeric NOT NULL DEFAULT 0,
    act_motle_second         numeric NOT NULL DEFAULT 0,
    slug_motle_first         numeric NOT NULL DEFAULT 0,
    slug_motle_second        numeric NOT NULL DEFAULT 0,
    non_motle_first          numeric NOT NULL DEFAULT 0,
    non_motle_second         numeric NOT NULL DEFAULT 0,
    normal_forms             varchar(30) NOT NULL DEFAULT '',
    normfrom_range           varchar(30) NOT NULL DEFAULT '',
    abnormal_forms           varchar(30) NOT NULL DEFAULT '',
    abnormfrom_range         varchar(30) NOT NULL DEFAULT '',
    giant_head               varchar(30) NOT NULL DEFAULT '',
    double_head              varchar(30) NOT NULL DEFAULT '',
    micro_head               varchar(30) NOT NULL DEFAULT '',
    long_neck                varchar(30) NOT NULL DEFAULT '',
    long_bifid_tail          varchar(30) NOT NULL DEFAULT '',
    pus_cells                varchar(30) NOT NULL DEFAULT '',
    puc_cells_unit           varchar(30) NOT NULL DEFAULT '',
    puc_cells_normal         varchar(30) NOT NULL DEFAULT '',
    rbcs                     varchar(30) NOT NULL DEFAULT '',
    rbcs_unit                varchar(30) NOT NULL DEFAULT '',
    rbcs_normal              varchar(30) NOT NULL DEFAULT '',
    parasites                varchar(30) NOT NULL DEFAULT '',
    parasites_unit           varchar(30) NOT NULL DEFAULT '',
    parasites_normal         varchar(30) NOT NULL DEFAULT '',
    epith_cells              varchar(30) NOT NULL DEFAULT '',
    epith_cells_unit         varchar(30) NOT NULL DEFAULT '',
    epith_cells_normal       varchar(30) NOT NULL DEFAULT '',
    immature_cells           varchar(30) NOT NULL DEFAULT '',
    approx_sperm             varchar(30) NOT NULL DEFAULT '',
    aprx_sperm_unit          varchar(30) NOT NULL DEFAULT '',
    aprx_sperm_normal        varchar(30) NOT NULL DEFAULT '',
    abs_sperm_count          varchar(30) NOT NULL DEFAULT '',
    abs_sperm_unit           varchar(30) NOT NULL DEFAULT '',
    abs_sperm_normal         varchar(30) NOT NULL DEFAULT '',
    fruct_estimation         varchar(30) NOT NULL DEFAULT '',
    fruct_estimation_normal  varchar(30) NOT NULL DEFAULT '',
    smn_comments             text NOT NULL DEFAULT '',
    doneby                   varchar(60),
    etdate                   timestamp(0),
    chkdate                  timestamp(0),
    eduscode                 varchar(60),
    enuscode                 varchar(60),
    chkuscode                varchar(60),
    PRIMARY KEY (smn_slno, eddate)
);
