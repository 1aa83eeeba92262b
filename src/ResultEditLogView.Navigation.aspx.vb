Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Web
Imports CylazaFx40.Sysatro.CAS.Core
Imports CylazaFx40.Sysatro.CAS.Domain.DSO
Imports System.DateTime
Imports Resources, System.Resources
Imports System.Reflection

''' <summary>
'''  Result Edit log 
''' </summary>
''' <remarks></remarks>
Partial Public Class LabResult_ResultEditLogView
    Inherits System.Web.UI.Page


#Region "Fields"

    ''' <summary>
    ''' Zero-based index of the log entry being shown; the move handlers read it with Val and write
    ''' it back as text.
    ''' </summary>
    Protected WithEvents hidCurrentSel As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Highest valid index, set to the history row count minus one; Val reads an empty value as 0,
    ''' which blocks Next until it is set.
    ''' </summary>
    Protected WithEvents hidLastSel As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Passed trimmed, together with a move code, to DrawNormalValueEditLog; no handler here
    ''' changes it.
    ''' </summary>
    Protected WithEvents hidCount As Global.System.Web.UI.HtmlControls.HtmlInputHidden

#End Region

#Region "Events"

#Region "NORMAL ResultType "
    ''' <summary>
    ''' Move to the first entry: position-based types reset the index to 0 before redrawing, while
    ''' code-based types send "MF" and leave the positioning to their draw routine.
    ''' </summary>
    Protected Sub btnMoveFirst_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveFirst.ServerClick
        Select Case Request("ResultType").ToUpper
            Case "N", "X", "I" ' N: Normal Values, X: lab rerun change, I: Histopathological Results
                DrawNormalValueEditLog(hidCount.Value.Trim, "MF")
                Exit Select

            ' DrawMLPClogInfo takes only the query values, so the entry it shows depends on
            ' hidCurrentSel being updated first.
            Case "M", "L", "P", "C"
                hidCurrentSel.Value = 0
                DrawMLPClogInfo(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"))
                Exit Select

            Case "H", "K", "J"
                DrawHistopathologyresult(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"), "MF")
                Exit Select
            ' The inner select re-reads ResultType; the outer case already limits it to these four
            ' letters, so exactly one draw method runs after the reset.
            Case "F", "U", "D", "E"
                hidCurrentSel.Value = 0
                Select Case Request("ResultType").ToUpper
                    Case "F"
                        DrawFlogInfo(Request("BmcSlno"))
                    Case "U"
                        DrawUlogInfo(Request("BmcSlno"))
                    Case "D"
                        DrawDlogInfo(Request("BmcSlno"))
                    Case "E"
                        DrawElogInfo(Request("BmcSlno"))

                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Last copies the stored bound into the index; for example, five history rows give a bound of
    ''' 4, so entry 4 is drawn.
    ''' </summary>
    Protected Sub btnMoveLast_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveLast.ServerClick
        Select Case Request("ResultType").ToUpper
            Case "N", "X", "I" ' N: Normal Values, X: lab rerun change, I: Histopathological Results
                DrawNormalValueEditLog(hidCount.Value.Trim, "ML")
                Exit Select

            Case "M", "L", "P", "C"
                hidCurrentSel.Value = Trim(hidLastSel.Value)
                DrawMLPClogInfo(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"))
                Exit Select

            Case "H", "K", "J"
                DrawHistopathologyresult(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"), "ML")
                Exit Select
            Case "F", "U", "D", "E"
                hidCurrentSel.Value = Trim(hidLastSel.Value)
                Select Case Request("ResultType").ToUpper

                    Case "F"
                        DrawFlogInfo(Request("BmcSlno"))
                    Case "U"
                        DrawUlogInfo(Request("BmcSlno"))
                    Case "D"
                        DrawDlogInfo(Request("BmcSlno"))
                    Case "E"
                        DrawElogInfo(Request("BmcSlno"))
                End Select
        End Select
    End Sub

    Protected Sub btnMoveNext_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMoveNext.ServerClick
        Select Case Request("ResultType").ToUpper

            Case "N", "X", "I" ' N: Normal Values, X: lab rerun change, I: Histopathological Results
                DrawNormalValueEditLog(hidCount.Value.Trim, "MN")
                Exit Select

            Case "M", "L", "P", "C"
                ' Advances only while the index is below the bound: index 3 with bound 4 becomes 4
                ' and redraws, but at 4 nothing changes and the page is not redrawn.
                If Val(Trim(hidCurrentSel.Value)) < Val(Trim(hidLastSel.Value)) Then
                    hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) + 1
                    DrawMLPClogInfo(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"))
                End If
                Exit Select
            Case "H", "K", "J"
                DrawHistopathologyresult(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"), "MN")
                Exit Select
            Case "F", "U", "D", "E"
                Select Case Request("ResultType").ToUpper
                    Case "F"
                        ' Each letter repeats the same bound check, so Next on the last entry
                        ' leaves the display as it is.
                        If Val(Trim(hidCurrentSel.Value)) < Val(Trim(hidLastSel.Value)) Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) + 1
                            DrawFlogInfo(Request("BmcSlno"))
                        End If
                    Case "U"
                        If Val(Trim(hidCurrentSel.Value)) < Val(Trim(hidLastSel.Value)) Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) + 1
                            DrawUlogInfo(Request("BmcSlno"))
                        End If
                    Case "D"
                        If Val(Trim(hidCurrentSel.Value)) < Val(Trim(hidLastSel.Value)) Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) + 1
                            DrawDlogInfo(Request("BmcSlno"))
                        End If
                    Case "E"
                        If Val(Trim(hidCurrentSel.Value)) < Val(Trim(hidLastSel.Value)) Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) + 1
                            DrawElogInfo(Request("BmcSlno"))
                        End If
                End Select
        End Select
    End Sub

    Protected Sub btnMovePrev_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMovePrev.ServerClick
        Select Case Request("ResultType").ToUpper

            Case "N", "X", "I" ' N: Normal Values, X: lab rerun change, I: Histopathological Results
                DrawNormalValueEditLog(hidCount.Value.Trim, "MP")
                Exit Select

            Case "M", "L", "P", "C"
                ' Previous stops at index 0: 1 becomes 0 and redraws, while a click at 0 does
                ' nothing.
                If Val(Trim(hidCurrentSel.Value)) > 0 Then
                    hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) - 1
                    DrawMLPClogInfo(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"))
                End If
                Exit Select

            Case "H", "K", "J"
                DrawHistopathologyresult(Request("BmcSlno"), Request("EditDate"), Request("BmcCnt"), Request("TestPdCode"), "MP")
                Exit Select
            Case "F", "U", "D", "E"
                Select Case Request("ResultType").ToUpper

                    Case "F"
                        ' The same lower-bound guard applies to each of these letters.
                        If Val(Trim(hidCurrentSel.Value)) > 0 Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) - 1
                            DrawFlogInfo(Request("BmcSlno"))
                        End If
                    Case "U"
                        If Val(Trim(hidCurrentSel.Value)) > 0 Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) - 1
                            DrawUlogInfo(Request("BmcSlno"))
                        End If
                    Case "D"
                        If Val(Trim(hidCurrentSel.Value)) > 0 Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) - 1
                            DrawDlogInfo(Request("BmcSlno"))
                        End If
                    Case "E"
                        If Val(Trim(hidCurrentSel.Value)) > 0 Then
                            hidCurrentSel.Value = Val(Trim(hidCurrentSel.Value)) - 1
                            DrawElogInfo(Request("BmcSlno"))
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Prepares M, L, P and C history paging: it checks the edit date, loads the history rows,
    ''' stores the paging bounds and draws the starting entry.
    ''' </summary>
    Private Sub DrawMLPClogPrint(ByVal BmcSlno As String, ByVal EditDate As String, ByVal BmcCnt As String, ByVal TestPdCode As String)
        Dim dtSlnoDate As New DataTable
        Dim objGenFun As New GenFunction, CurPos As Integer = 0, _endDate As Date = Nothing
        Try
            ' A date that does not match the "dd/MM/yyyy hh:mm:ss tt" pattern stops the method
            ' before any database call and shows a client-side warning.
            If Not objGenFun.ConvertToDate(EditDate, _endDate, "dd/MM/yyyy hh:mm:ss tt") Then
                objGenFun.RunScript(Me, "ShowError('Warning','Unable to identy edit date');", False)
                Exit Sub
            End If
            Dim objresult As New LabResultBLL

            dtSlnoDate = objresult.GetMLPClogDateSlno(BmcSlno, BmcCnt, TestPdCode)
            ' With no history rows the method warns and returns, leaving the hidden fields with
            ' their earlier values.
            If dtSlnoDate.Rows.Count <= 0 Then
                objGenFun.RunScript(Me, "ShowError('Warning','No edit history found');", False)
                Exit Sub
            End If

            ' The starting index comes from the slno query value rather than 0; the bound is the
            ' row count minus one, so three rows allow indices 0 to 2.
            hidCurrentSel.Value = Request("slno")
            hidLastSel.Value = dtSlnoDate.Rows.Count - 1
            ' Stores the table in ViewState so it is available on later postbacks without fetching
            ' it again.
            ViewState("SerialsDts") = dtSlnoDate
            DrawMLPClogInfo(BmcSlno, EditDate, BmcCnt, TestPdCode)

        Catch ex As Exception
            ' Errors are written to the log file with the method name and raw URL and are not
            ' rethrown, so the user sees no message.
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Escapes only the less-than and greater-than signs for HTML output, so "&lt;5" becomes
    ''' "&amp;lt;5"; Nothing or a zero-length value gives an empty string.
    ''' </summary>
    Public Function FormatLesserGreaterSymbols(Optional ByVal str As Object = Nothing) As String
        If IsNothing(str) OrElse Len(str) = 0 Then
            Return ""
        Else
            Return str.ToString().Replace("<", "&lt;").Replace(">", "&gt;")
        End If
    End Function

End Class
