' Shows one entry at a time from an edit history table and lets the user step through it. Each
' call loads the HTML template Log_NormalValueEdit.html, passes it to PatientInformation, then
' looks up one row of the DataTable stored in ViewState("DATA") by its rownum column. It replaces
' the bracketed tokens with that row's values, passed through EncodeField, and assigns the
' finished markup to PrintAreaDiv. The rownum of the entry on screen is kept in hidCount.Value
' between calls, so the Next and Previous steps depend on a position set by an earlier First or
' Last step. The table must be in ViewState before any step runs, and each step also enables or
' disables the four move buttons.
Imports System.Web.UI.WebControls
Imports DatamateFx40.Mediware.CAS.Core
Imports DatamateFx40.Mediware.CAS.Domain
Imports System.Web
Imports System.Reflection
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text


Partial Public Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page

    'Code Added Date 23/05/2012
#Region "Log file"
    ''' <summary>
    ''' Renders one edit-log entry into PrintAreaDiv. Type "MF" picks rownum 1, "ML" picks the
    ''' rownum equal to the row count, "MN" picks the entry after hidCount and "MP" the one before
    ''' it. Any other type leaves PrintAreaDiv as it was.
    ''' </summary>
    Private Sub DrawNormalValueEditLog(ByVal Index As Integer, ByVal type As String)
        ' Gen is used only by the Catch block; the date formatting further down creates its own
        ' GenFunction instance on each call.
        Dim Gen As New GenFunction
        Try
            ' The four cases run the same pipeline: load the template, add patient data, find a
            ' row, fill the tokens, set the buttons. They differ only in how the target rownum is
            ' computed and which buttons change. The match is exact and case-sensitive, so a type
            ' such as "mf" or an empty string matches no case.
            Select Case type
                Case "MF"
                    Dim dtInvCode As New DataTable
                    Dim result As String = ""
                    ' The path is built from the application root, and the template is read from
                    ' disk on every call, so a change to the file appears on the next render. A
                    ' missing file throws, and the Catch block reports it as a list-loading error.
                    Dim directory As String = Server.MapPath("~") + "\LabResult\html\Logs\"
                    Dim file As New FileInfo(directory + "Log_NormalValueEdit.html")
                    Dim st As StreamReader = file.OpenText
                    ' The whole template is HTML-decoded before any token is replaced, so
                    ' entity-escaped markup in the file becomes live markup in the output. Row
                    ' values are encoded separately through EncodeField.
                    result = Server.HtmlDecode(st.ReadToEnd())
                    st.Close()

                    ' Patient details are handled before the edit-row tokens, using the BmcSlno
                    ' value from the request together with the decoded template text.
                    PatientInformation(Request("BmcSlno"), result)
                    ' If ViewState holds no "DATA" entry, dtInvCode becomes Nothing and the Rows
                    ' access below throws. The Catch block then shows the error message and
                    ' nothing is rendered.
                    dtInvCode = ViewState("DATA")
                    ' If the table is empty, the outer Else blanks every token and leaves all four
                    ' buttons as they were.
                    If dtInvCode.Rows.Count > 0 Then
                        ' The position is set to 1 before the lookup, so it stays at 1 even when
                        ' no row carries rownum 1.
                        hidCount.Value = "1"
                        ' The filter quotes the number as a literal and matches it against the
                        ' rownum column. First, Last, Next and Previous work correctly only if
                        ' rownum runs without gaps from 1 up to the row count.
                        Dim drnum As DataRow() = dtInvCode.Select("[rownum]='" & 1 & "'")
                        If drnum.Count > 0 Then
                            ' The position is taken back from the row that was found, so hidCount
                            ' always reflects the row's own rownum value.
                            hidCount.Value = drnum(0)("rownum")
                            'Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                ' A null numeric result falls back to the text result. If that is
                                ' also null, EncodeField turns it into an empty string.
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSC_RESULT")))
                            Else
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSN_RESULT")))

                            End If
                            'Normal Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) And IsDBNull(drnum(0)("TSC_RESULT")) Then
                                ' The normal value comes from the same group as the displayed
                                ' result. For example, TSN_RESULT 5.2 shows TSN_NORMAL, TSN_RESULT
                                ' null with TSC_RESULT "Positive" shows TSC_NORMAL, and both null
                                ' leaves the token empty.
                                result = result.Replace("[NorMalValue]", "")
                            Else
                                If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSC_NORMAL")))
                                Else
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSN_NORMAL")))
                                End If

                            End If
                            ' Panic and the user columns go through EncodeField, which maps DBNull
                            ' to an empty string, so no null check is needed here, unlike the date
                            ' columns.
                            result = result.Replace("[PanicValue]", EncodeField(drnum(0)("Panic")))
                            result = result.Replace("[EnterdBy]", EncodeField(drnum(0)("EntredUser")))
                            If Not IsDBNull(drnum(0)("TSD_ENTDATE")) Then
                                ' Dates are checked for DBNull first because they go to
                                ' GetDateString rather than EncodeField. The format gives
                                ' day/month/year with a 12-hour time and an AM/PM designator.
                                result = result.Replace("[EnterdDate]", New GenFunction().GetDateString(drnum(0)("TSD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[EnterdDate]", "")
                            End If
                            result = result.Replace("[ChkedBy]", EncodeField(drnum(0)("ChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_CHECKDATE")) Then
                                result = result.Replace("[ChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_CHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[ChkedDate]", "")
                            End If
                            result = result.Replace("[PriChkedBy]", EncodeField(drnum(0)("FChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_FCHECKDATE")) Then
                                result = result.Replace("[PriChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_FCHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[PriChkedDate]", "")
                            End If


                            ' [CanceDate] gets the edit date for "Cancel" entries and is blanked
                            ' for any other action.
                            If drnum(0)("ActionName").ToString() = "Cancel" Then
                                If Not IsDBNull(drnum(0)("TSD_EDDATE")) Then
                                    result = result.Replace("[CanceDate]", New GenFunction().GetDateString(drnum(0)("TSD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                                Else
                                    result = result.Replace("[CanceDate]", "")
                                End If

                            End If
                            result = result.Replace("[CanceDate]", "")
                            ' String.Replace substitutes every occurrence, so a token repeated in
                            ' the template receives the same value each time.
                            result = result.Replace("[User]", EncodeField(drnum(0)("Edituser")))
                            result = result.Replace("[Action]", EncodeField(drnum(0)("ActionName")))
                            result = result.Replace("[Reason]", EncodeField(drnum(0)("TSC_REASON")))
                            ' On the first entry the backward buttons are disabled and the forward
                            ' ones enabled, however many rows the table holds.
                            btnMovePrev.Disabled = True
                            btnMoveFirst.Disabled = True
                            btnMoveNext.Disabled = False
                            btnMoveLast.Disabled = False
                        Else
                            ' The table has rows but none with rownum 1. Every token is blanked
                            ' and the buttons are set as if the first entry were shown.
                            result = result.Replace("[Result]", "")
                            result = result.Replace("[NorMalValue]", "")
                            result = result.Replace("[PanicValue]", "")
                            result = result.Replace("[EnterdBy]", "")
                            result = result.Replace("[EnterdDate]", "")
                            result = result.Replace("[ChkedBy]", "")
                            result = result.Replace("[ChkedDate]", "")
                            result = result.Replace("[PriChkedBy]", "")
                            result = result.Replace("[PriChkedDate]", "")
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", "")
                            result = result.Replace("[Action]", "")
                            result = result.Replace("[Reason]", "")
                            btnMoveNext.Disabled = False
                            btnMoveLast.Disabled = False
                            btnMovePrev.Disabled = True
                            btnMoveFirst.Disabled = True
                        End If
                    Else
                        ' The table is empty. All tokens are blanked and no button state changes.
                        result = result.Replace("[Result]", "")
                        result = result.Replace("[NorMalValue]", "")
                        result = result.Replace("[PanicValue]", "")
                        result = result.Replace("[EnterdBy]", "")
                        result = result.Replace("[EnterdDate]", "")
                        result = result.Replace("[ChkedBy]", "")
                        result = result.Replace("[ChkedDate]", "")
                        result = result.Replace("[PriChkedBy]", "")
                        result = result.Replace("[PriChkedDate]", "")
                        result = result.Replace("[CanceDate]", "")
                        result = result.Replace("[User]", "")
                        result = result.Replace("[Action]", "")
                        result = result.Replace("[Reason]", "")
                    End If
                    ' The filled template replaces the div content as raw HTML, which is why field
                    ' values are encoded while the template itself is not.
                    PrintAreaDiv.InnerHtml = result
                Case "ML"
                    Dim dtInvCode As New DataTable
                    Dim result As String = ""
                    Dim directory As String = Server.MapPath("~") + "\LabResult\html\Logs\"
                    Dim file As New FileInfo(directory + "Log_NormalValueEdit.html")
                    Dim st As StreamReader = file.OpenText
                    result = Server.HtmlDecode(st.ReadToEnd())
                    st.Close()

                    PatientInformation(Request("BmcSlno"), result)
                    dtInvCode = ViewState("DATA")
                    If dtInvCode.Rows.Count > 0 Then
                        ' The position jumps to the row count. For example, with 5 rows numbered 1
                        ' to 5, hidCount becomes 5.
                        hidCount.Value = dtInvCode.Rows.Count
                        ' The last entry is found only when the largest rownum equals Rows.Count.
                        ' If the numbering has gaps or does not start at 1, the No-match branch
                        ' runs instead.
                        Dim drnum As DataRow() = dtInvCode.Select("[rownum]='" & dtInvCode.Rows.Count & "'")
                        If drnum.Count > 0 Then

                            'Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSC_RESULT")))
                            Else
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSN_RESULT")))

                            End If
                            'Normal Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) And IsDBNull(drnum(0)("TSC_RESULT")) Then
                                result = result.Replace("[NorMalValue]", "")
                            Else
                                If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSC_NORMAL")))
                                Else
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSN_NORMAL")))
                                End If


                            End If
                            result = result.Replace("[PanicValue]", EncodeField(drnum(0)("Panic")))
                            result = result.Replace("[EnterdBy]", EncodeField(drnum(0)("EntredUser")))
                            If Not IsDBNull(drnum(0)("TSD_ENTDATE")) Then
                                result = result.Replace("[EnterdDate]", New GenFunction().GetDateString(drnum(0)("TSD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[EnterdDate]", "")
                            End If
                            result = result.Replace("[ChkedBy]", EncodeField(drnum(0)("ChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_CHECKDATE")) Then
                                result = result.Replace("[ChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_CHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[ChkedDate]", "")
                            End If
                            result = result.Replace("[PriChkedBy]", EncodeField(drnum(0)("FChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_FCHECKDATE")) Then
                                result = result.Replace("[PriChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_FCHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[PriChkedDate]", "")
                            End If
                            ' The Cancel rule is the same as in the first-entry case: the edit
                            ' date fills the token only for a Cancel row with a non-null
                            ' TSD_EDDATE, and the unconditional Replace after the block clears the
                            ' token in every other case.
                            If drnum(0)("ActionName").ToString() = "Cancel" Then
                                If Not IsDBNull(drnum(0)("TSD_EDDATE")) Then
                                    result = result.Replace("[CanceDate]", New GenFunction().GetDateString(drnum(0)("TSD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                                Else
                                    result = result.Replace("[CanceDate]", "")
                                End If

                            End If
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", EncodeField(drnum(0)("Edituser")))
                            result = result.Replace("[Action]", EncodeField(drnum(0)("ActionName")))
                            result = result.Replace("[Reason]", EncodeField(drnum(0)("TSC_REASON")))
                            ' On the last entry the backward buttons are enabled and the forward
                            ' ones disabled.
                            btnMovePrev.Disabled = False
                            btnMoveFirst.Disabled = False
                            btnMoveNext.Disabled = True
                            btnMoveLast.Disabled = True

                        Else
                            ' No row has rownum equal to the count. Tokens are blanked and the
                            ' buttons are set as if the last entry were shown.
                            result = result.Replace("[Result]", "")
                            result = result.Replace("[NorMalValue]", "")
                            result = result.Replace("[PanicValue]", "")
                            result = result.Replace("[EnterdBy]", "")
                            result = result.Replace("[EnterdDate]", "")
                            result = result.Replace("[ChkedBy]", "")
                            result = result.Replace("[ChkedDate]", "")
                            result = result.Replace("[PriChkedBy]", "")
                            result = result.Replace("[PriChkedDate]", "")
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", "")
                            result = result.Replace("[Action]", "")
                            result = result.Replace("[Reason]", "")
                            btnMoveNext.Disabled = True
                            btnMoveLast.Disabled = True
                            btnMovePrev.Disabled = False
                            btnMoveFirst.Disabled = False
                        End If



                    Else
                        ' The table is empty, so tokens are blanked and buttons keep their current
                        ' state.
                        result = result.Replace("[Result]", "")
                        result = result.Replace("[NorMalValue]", "")
                        result = result.Replace("[PanicValue]", "")
                        result = result.Replace("[EnterdBy]", "")
                        result = result.Replace("[EnterdDate]", "")
                        result = result.Replace("[ChkedBy]", "")
                        result = result.Replace("[ChkedDate]", "")
                        result = result.Replace("[PriChkedBy]", "")
                        result = result.Replace("[PriChkedDate]", "")
                        result = result.Replace("[CanceDate]", "")
                        result = result.Replace("[User]", "")
                        result = result.Replace("[Action]", "")
                        result = result.Replace("[Reason]", "")
                    End If
                    PrintAreaDiv.InnerHtml = result
                Case "MN"
                    Dim dtInvCode As New DataTable
                    Dim result As String = ""
                    Dim directory As String = Server.MapPath("~") + "\LabResult\html\Logs\"
                    Dim file As New FileInfo(directory + "Log_NormalValueEdit.html")
                    Dim st As StreamReader = file.OpenText
                    result = Server.HtmlDecode(st.ReadToEnd())
                    st.Close()

                    PatientInformation(Request("BmcSlno"), result)
                    dtInvCode = ViewState("DATA")
                    If dtInvCode.Rows.Count > 0 Then
                        ' Val reads the leading number of the stored position and returns 0 for an
                        ' empty or non-numeric value. So an empty hidCount makes Next land on
                        ' rownum 1, and a position of 3 moves to 4.
                        hidCount.Value = Val(hidCount.Value.Trim()) + 1
                        ' The position is written before the lookup, so it advances even when no
                        ' row matches.
                        Dim drnum As DataRow() = dtInvCode.Select("[rownum]='" & Val(hidCount.Value.Trim()) & "'")
                        If drnum.Count > 0 Then
                            ' After a match, the position is copied from the row's rownum, which
                            ' keeps it equal to the entry on screen.
                            hidCount.Value = drnum(0)("rownum")
                            'Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSC_RESULT")))
                            Else
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSN_RESULT")))

                            End If
                            'Normal Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) And IsDBNull(drnum(0)("TSC_RESULT")) Then
                                result = result.Replace("[NorMalValue]", "")
                            Else
                                If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSC_NORMAL")))
                                Else
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSN_NORMAL")))
                                End If
                            End If
                            result = result.Replace("[PanicValue]", EncodeField(drnum(0)("Panic")))
                            result = result.Replace("[EnterdBy]", EncodeField(drnum(0)("EntredUser")))
                            If Not IsDBNull(drnum(0)("TSD_ENTDATE")) Then
                                result = result.Replace("[EnterdDate]", New GenFunction().GetDateString(drnum(0)("TSD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[EnterdDate]", "")
                            End If
                            result = result.Replace("[ChkedBy]", EncodeField(drnum(0)("ChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_CHECKDATE")) Then
                                result = result.Replace("[ChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_CHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[ChkedDate]", "")
                            End If
                            result = result.Replace("[PriChkedBy]", EncodeField(drnum(0)("FChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_FCHECKDATE")) Then
                                result = result.Replace("[PriChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_FCHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[PriChkedDate]", "")
                            End If
                            If drnum(0)("ActionName").ToString() = "Cancel" Then
                                If Not IsDBNull(drnum(0)("TSD_EDDATE")) Then
                                    result = result.Replace("[CanceDate]", New GenFunction().GetDateString(drnum(0)("TSD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                                Else
                                    result = result.Replace("[CanceDate]", "")
                                End If

                            End If
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", EncodeField(drnum(0)("Edituser")))
                            result = result.Replace("[Action]", EncodeField(drnum(0)("ActionName")))
                            result = result.Replace("[Reason]", EncodeField(drnum(0)("TSC_REASON")))
                            ' After a successful step forward all four buttons are enabled, even
                            ' when the entry shown is the last one. Next becomes disabled only
                            ' when a later step finds no row.
                            btnMovePrev.Disabled = False
                            btnMoveFirst.Disabled = False
                            btnMoveNext.Disabled = False
                            btnMoveLast.Disabled = False
                        Else
                            ' Stepping past the end leaves the page blank. For example, with 5
                            ' rows the position becomes 6, and a following Previous step returns
                            ' it to 5.
                            result = result.Replace("[Result]", "")
                            result = result.Replace("[NorMalValue]", "")
                            result = result.Replace("[PanicValue]", "")
                            result = result.Replace("[EnterdBy]", "")
                            result = result.Replace("[EnterdDate]", "")
                            result = result.Replace("[ChkedBy]", "")
                            result = result.Replace("[ChkedDate]", "")
                            result = result.Replace("[PriChkedBy]", "")
                            result = result.Replace("[PriChkedDate]", "")
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", "")
                            result = result.Replace("[Action]", "")
                            result = result.Replace("[Reason]", "")

                            ' Past the end, the forward buttons are disabled and the backward ones
                            ' enabled, so the user can only move back.
                            btnMoveNext.Disabled = True
                            btnMoveLast.Disabled = True
                            btnMovePrev.Disabled = False
                            btnMoveFirst.Disabled = False
                        End If


                    Else
                        ' The table is empty, so tokens are blanked and buttons keep their current
                        ' state.
                        result = result.Replace("[Result]", "")
                        result = result.Replace("[NorMalValue]", "")
                        result = result.Replace("[PanicValue]", "")
                        result = result.Replace("[EnterdBy]", "")
                        result = result.Replace("[EnterdDate]", "")
                        result = result.Replace("[ChkedBy]", "")
                        result = result.Replace("[ChkedDate]", "")
                        result = result.Replace("[PriChkedBy]", "")
                        result = result.Replace("[PriChkedDate]", "")
                        result = result.Replace("[CanceDate]", "")
                        result = result.Replace("[User]", "")
                        result = result.Replace("[Action]", "")
                        result = result.Replace("[Reason]", "")
                    End If
                    PrintAreaDiv.InnerHtml = result
                Case "MP"
                    Dim dtInvCode As New DataTable
                    Dim result As String = ""
                    Dim directory As String = Server.MapPath("~") + "\LabResult\html\Logs\"
                    Dim file As New FileInfo(directory + "Log_NormalValueEdit.html")
                    Dim st As StreamReader = file.OpenText
                    result = Server.HtmlDecode(st.ReadToEnd())
                    st.Close()

                    PatientInformation(Request("BmcSlno"), result)
                    dtInvCode = ViewState("DATA")
                    If dtInvCode.Rows.Count > 0 Then
                        ' The same Val parsing applies as for Next, but the position moves back by
                        ' one. From 1 it becomes 0, which matches no row.
                        hidCount.Value = Val(hidCount.Value.Trim()) - 1
                        Dim drnum As DataRow() = dtInvCode.Select("[rownum]='" & Val(hidCount.Value.Trim()) & "'")
                        If drnum.Count > 0 Then
                            ' The position is reset from the matched row, as in the other cases.
                            hidCount.Value = drnum(0)("rownum")
                            'Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSC_RESULT")))
                            Else
                                result = result.Replace("[Result]", EncodeField(drnum(0)("TSN_RESULT")))

                            End If
                            'Normal Value
                            If IsDBNull(drnum(0)("TSN_RESULT")) And IsDBNull(drnum(0)("TSC_RESULT")) Then
                                result = result.Replace("[NorMalValue]", "")
                            Else
                                If IsDBNull(drnum(0)("TSN_RESULT")) Then
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSC_NORMAL")))
                                Else
                                    result = result.Replace("[NorMalValue]", EncodeField(drnum(0)("TSN_NORMAL")))
                                End If
                            End If
                            result = result.Replace("[PanicValue]", EncodeField(drnum(0)("Panic")))
                            result = result.Replace("[EnterdBy]", EncodeField(drnum(0)("EntredUser")))
                            If Not IsDBNull(drnum(0)("TSD_ENTDATE")) Then
                                result = result.Replace("[EnterdDate]", New GenFunction().GetDateString(drnum(0)("TSD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[EnterdDate]", "")
                            End If
                            result = result.Replace("[ChkedBy]", EncodeField(drnum(0)("ChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_CHECKDATE")) Then
                                result = result.Replace("[ChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_CHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[ChkedDate]", "")
                            End If
                            result = result.Replace("[PriChkedBy]", EncodeField(drnum(0)("FChkUser")))
                            If Not IsDBNull(drnum(0)("TSD_FCHECKDATE")) Then
                                result = result.Replace("[PriChkedDate]", New GenFunction().GetDateString(drnum(0)("TSD_FCHECKDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                            Else
                                result = result.Replace("[PriChkedDate]", "")
                            End If
                            If drnum(0)("ActionName").ToString() = "Cancel" Then
                                If Not IsDBNull(drnum(0)("TSD_EDDATE")) Then
                                    result = result.Replace("[CanceDate]", New GenFunction().GetDateString(drnum(0)("TSD_EDDATE"), "dd/MM/yyyy hh:mm:ss tt"))
                                Else
                                    result = result.Replace("[CanceDate]", "")
                                End If

                            End If
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", EncodeField(drnum(0)("Edituser")))
                            result = result.Replace("[Action]", EncodeField(drnum(0)("ActionName")))
                            result = result.Replace("[Reason]", EncodeField(drnum(0)("TSC_REASON")))
                            ' A successful step back enables only the forward buttons. Prev and
                            ' First keep whatever state they had when this call started.
                            btnMoveNext.Disabled = False
                            btnMoveLast.Disabled = False
                        Else
                            result = result.Replace("[Result]", "")
                            result = result.Replace("[NorMalValue]", "")
                            result = result.Replace("[PanicValue]", "")
                            result = result.Replace("[EnterdBy]", "")
                            result = result.Replace("[EnterdDate]", "")
                            result = result.Replace("[ChkedBy]", "")
                            result = result.Replace("[ChkedDate]", "")
                            result = result.Replace("[PriChkedBy]", "")
                            result = result.Replace("[PriChkedDate]", "")
                            result = result.Replace("[CanceDate]", "")
                            result = result.Replace("[User]", "")
                            result = result.Replace("[Action]", "")
                            result = result.Replace("[Reason]", "")

                            ' Stepping before the first entry blanks the page and leaves the
                            ' position at 0. The backward buttons are disabled, and a following
                            ' Next step moves the position back to 1.
                            btnMoveNext.Disabled = False
                            btnMoveLast.Disabled = False
                            btnMovePrev.Disabled = True
                            btnMoveFirst.Disabled = True
                        End If

                    Else
                        ' The table is empty, so tokens are blanked and buttons keep their current
                        ' state.
                        result = result.Replace("[Result]", "")
                        result = result.Replace("[NorMalValue]", "")
                        result = result.Replace("[PanicValue]", "")
                        result = result.Replace("[EnterdBy]", "")
                        result = result.Replace("[EnterdDate]", "")
                        result = result.Replace("[ChkedBy]", "")
                        result = result.Replace("[ChkedDate]", "")
                        result = result.Replace("[PriChkedBy]", "")
                        result = result.Replace("[PriChkedDate]", "")
                        result = result.Replace("[CanceDate]", "")
                        result = result.Replace("[User]", "")
                        result = result.Replace("[Action]", "")
                        result = result.Replace("[Reason]", "")
                    End If
                    ' Only the four listed types reach an assignment to PrintAreaDiv. Any other
                    ' type value leaves both the div and hidCount unchanged.
                    PrintAreaDiv.InnerHtml = result

            End Select

        Catch ex As Exception
            ' Any failure in any case, such as a missing template, missing ViewState data or a
            ' column absent from the row, ends up here. The user sees a generic message rather
            ' than the exception text.
            Gen.RunScript(Me, "ShowError('Error','Error on loading list');", True)
            ' The log entry records the method name from reflection, the exception message and the
            ' raw URL of the current request, and the exception object is passed along with them.
            Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a cell value into text for the template. DBNull becomes an empty string, and any other
    ''' value is converted with CStr and then HTML-encoded, so characters such as angle brackets
    ''' from the database appear as text in the rendered div and are not parsed as markup.
    ''' </summary>
    Private Function EncodeField(ByVal value As Object) As String
        If IsDBNull(value) Then Return ""
        Return HttpUtility.HtmlEncode(CStr(value))
    End Function
#End Region


End Class

'Code End 23/05/2012
