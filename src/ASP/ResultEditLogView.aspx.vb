' Builds this page's whole control tree in code, so it renders without parsing markup: a head with
' meta, title and stylesheet links, then a form holding a ScriptManager and an UpdatePanel. The
' panel's content holds hidden fields, a print area div, four navigation buttons and an empty
' report div. FrameworkInitialize drives the build and must first point the page at the shared
' string resource, because several static markup runs are slices of it. Each builder stores its
' control in the matching inherited field so the base class can reach it. The resource and
' dependency list are loaded by the first instance and shared by all later ones.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
''' <summary>
''' Control fields such as hidCount, btnMoveNext and UpdatePanel1 are not declared here; the
''' builders write them into members of the inherited LabResult_ResultEditLogView type.
''' </summary>
Public Class labresult_resulteditlogview_aspx
    Inherits Global.LabResult_ResultEditLogView

    ''' <summary>
    ''' Shared by every instance; once True, later constructors skip loading the resource and
    ''' dependencies.
    ''' </summary>
    Private Shared __initialized As Boolean
    ''' <summary>
    ''' Holds the page's static markup text, which CreateResourceBasedLiteralControl slices by
    ''' offset and length.
    ''' </summary>
    Private Shared __stringResource As Object
    ''' <summary>
    ''' Wrapped list of the markup and code files, registered on each instance in
    ''' FrameworkInitialize.
    ''' </summary>
    Private Shared __fileDependencies As Object

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        ' Set before the one-time block, so every instance, not only the first, knows its own
        ' virtual path.
        Me.AppRelativeVirtualPath = "~/LabResult/ResultEditLogView.aspx"
        ' Only the first construction fills the shared fields; the check takes no lock.
        If Not __initialized Then
            __stringResource = Me.ReadStringResource()
            ' A VB array bound of 1 gives two slots, one for the markup file and one for its code
            ' file.
            Dim dependencies As String() = New String(1) {}
            dependencies(0) = "~/LabResult/ResultEditLogView.aspx"
            dependencies(1) = "~/LabResult/ResultEditLogView.aspx.vb"
            __fileDependencies = GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
    End Sub

    ''' <summary>
    ''' False means handlers such as Page_Load are not attached by method name, so the page's events
    ''' must be wired explicitly.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlMeta() As HtmlMeta
        Dim meta As New HtmlMeta()
        ' http-equiv has no typed property on HtmlMeta, so it is written as a raw attribute; the
        ' content declares UTF-8.
        CType(meta, IAttributeAccessor).SetAttribute("http-equiv", "Content-Type")
        meta.Content = "text/html; charset=utf-8"
        Return meta
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlTitle() As HtmlTitle
        Dim title As New HtmlTitle()
        Dim parser As IParserAccessor = title
        ' The title text is added as a literal child control rather than through a property, so it
        ' renders as-is inside the title element.
        parser.AddParsedSubObject(New LiteralControl("Action On Retesting"))
        Return title
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlEmrStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        ' The link paths are relative and climb one level, which fits a page served from the
        ' LabResult folder.
        link.Href = "../css/EMRStyle.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlEmrPatientRecordLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../css/EMRPatientRecord.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlNsStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../css/NSStyle.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlJqueryUiLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlDateTimePickerLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/jquery.datetimepicker.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlPaginationLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/jquery-DT-pagination.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlHead() As HtmlHead
        ' Children are appended in render order, so the sequence of AddParsedSubObject calls below
        ' is the order the tags appear in the head.
        Dim head As New HtmlHead("head")
        Dim meta As HtmlMeta = __BuildControlMeta()
        Dim parser As IParserAccessor = head
        parser.AddParsedSubObject(meta)
        Dim title As HtmlTitle = __BuildControlTitle()
        parser.AddParsedSubObject(title)
        Dim emrStyleLink As HtmlLink = __BuildControlEmrStyleLink()
        parser.AddParsedSubObject(emrStyleLink)
        Dim emrPatientRecordLink As HtmlLink = __BuildControlEmrPatientRecordLink()
        parser.AddParsedSubObject(emrPatientRecordLink)
        Dim nsStyleLink As HtmlLink = __BuildControlNsStyleLink()
        parser.AddParsedSubObject(nsStyleLink)
        Dim jqueryUiLink As HtmlLink = __BuildControlJqueryUiLink()
        parser.AddParsedSubObject(jqueryUiLink)
        Dim dateTimePickerLink As HtmlLink = __BuildControlDateTimePickerLink()
        parser.AddParsedSubObject(dateTimePickerLink)
        ' Resource slices must tile the string resource without gaps. This one covers offsets 0 to
        ' 4, and the next starts at 5 and runs 234 characters to 238. Editing the markup
        ' changes these offsets together with the resource.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(0, 5, True))
        ' Added after the first resource slice and before the second, so the pagination stylesheet
        ' renders between those two markup runs.
        Dim paginationLink As HtmlLink = __BuildControlPaginationLink()
        parser.AddParsedSubObject(paginationLink)
        ' This slice ends at 238, so the next slice in the panel content starts at 239.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(5, 234, True))
        Return head
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlScriptManager1() As ScriptManager
        ' Placed ahead of the UpdatePanel in the form, because an UpdatePanel needs a
        ' ScriptManager on the page to do partial rendering.
        Dim manager As New ScriptManager()
        ScriptManager1 = manager
        manager.ID = "ScriptManager1"
        Return manager
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhidHideResultRight() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        ' Assigning the field before returning lets the base class read and write this hidden
        ' value on postback.
        hidHideResultRight = hidden
        ' Links the control to this page as its template owner, for example for resolving relative
        ' URLs.
        hidden.TemplateControl = Me
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidHideResultRight"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhdnCancelReasonParam() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hdnCancelReasonParam = hidden
        hidden.TemplateControl = Me
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hdnCancelReasonParam"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlPrintAreaDiv() As HtmlGenericControl
        Dim div As New HtmlGenericControl("div")
        ' The div is styled to fill its container; its only content is whitespace, so anything
        ' printed into it is added later.
        PrintAreaDiv = div
        div.TemplateControl = Me
        div.ID = "PrintAreaDiv"
        CType(div, IAttributeAccessor).SetAttribute("style", "display: block; box-sizing: border-box; height: 100%; width: 100%;")
        Dim parser As IParserAccessor = div
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                            "))
        Return div
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlbtnMoveFirst() As HtmlInputButton
        Dim button As New HtmlInputButton()
        btnMoveFirst = button
        button.TemplateControl = Me
        ' A plain button type never submits the form by itself, so these four navigation buttons
        ' act only through whatever handlers are attached to them.
        CType(button, IAttributeAccessor).SetAttribute("type", "button")
        CType(button, IAttributeAccessor).SetAttribute("style", "width: 100%; font-weight: 900; font-size: 14px;")
        CType(button, IAttributeAccessor).SetAttribute("class", "NewButton")
        button.ID = "btnMoveFirst"
        ' The four values |<, <<, >> and >| label first, previous, next and last.
        button.Value = "|<"
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlbtnMovePrev() As HtmlInputButton
        Dim button As New HtmlInputButton()
        btnMovePrev = button
        button.TemplateControl = Me
        CType(button, IAttributeAccessor).SetAttribute("type", "button")
        CType(button, IAttributeAccessor).SetAttribute("style", "width: 100%; font-weight: 900; font-size: 14px;")
        CType(button, IAttributeAccessor).SetAttribute("class", "NewButton")
        button.ID = "btnMovePrev"
        button.Value = "<<"
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlbtnMoveNext() As HtmlInputButton
        Dim button As New HtmlInputButton()
        btnMoveNext = button
        button.TemplateControl = Me
        CType(button, IAttributeAccessor).SetAttribute("type", "button")
        CType(button, IAttributeAccessor).SetAttribute("style", "width: 100%; font-weight: 900; font-size: 14px;")
        CType(button, IAttributeAccessor).SetAttribute("class", "NewButton")
        button.ID = "btnMoveNext"
        button.Value = ">>"
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlbtnMoveLast() As HtmlInputButton
        Dim button As New HtmlInputButton()
        btnMoveLast = button
        button.TemplateControl = Me
        CType(button, IAttributeAccessor).SetAttribute("type", "button")
        CType(button, IAttributeAccessor).SetAttribute("style", "width: 100%; font-weight: 900; font-size: 14px;")
        CType(button, IAttributeAccessor).SetAttribute("class", "NewButton")
        button.ID = "btnMoveLast"
        button.Value = ">|"
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhidCurrentSel() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidCurrentSel = hidden
        hidden.TemplateControl = Me
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidCurrentSel"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhidLastSel() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidLastSel = hidden
        hidden.TemplateControl = Me
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidLastSel"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhidCount() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidCount = hidden
        hidden.TemplateControl = Me
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidCount"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub __BuildControlUpdatePanelContent(ByVal __ctrl As Control)
        Dim parser As IParserAccessor = __ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim hideResultRight As HtmlInputHidden = __BuildControlhidHideResultRight()
        parser.AddParsedSubObject(hideResultRight)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Dim cancelReasonParam As HtmlInputHidden = __BuildControlhdnCancelReasonParam()
        parser.AddParsedSubObject(cancelReasonParam)
        ' Slice from 239 to 427. The next slice starts at 428 (239 + 189).
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(239, 189, True))
        Dim printArea As HtmlGenericControl = __BuildControlPrintAreaDiv()
        parser.AddParsedSubObject(printArea)
        ' Slice from 428 to 671, closing on the markup that opens the first button cell.
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(428, 244, True))
        Dim moveFirst As HtmlInputButton = __BuildControlbtnMoveFirst()
        parser.AddParsedSubObject(moveFirst)
        ' Closes the current table cell and opens the next, putting each navigation button in its
        ' own cell of one row.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </td>" & vbCrLf & "                                <td>" & vbCrLf & "                                    "))
        Dim movePrev As HtmlInputButton = __BuildControlbtnMovePrev()
        parser.AddParsedSubObject(movePrev)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </td>" & vbCrLf & "                                <td>" & vbCrLf & "                                    "))
        Dim moveNext As HtmlInputButton = __BuildControlbtnMoveNext()
        parser.AddParsedSubObject(moveNext)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </td>" & vbCrLf & "                                <td>" & vbCrLf & "                                    "))
        Dim moveLast As HtmlInputButton = __BuildControlbtnMoveLast()
        parser.AddParsedSubObject(moveLast)
        ' Closes the last cell, the row, the table and the div that the resource slice opened
        ' around them.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                                </td>" & vbCrLf & "                            </tr>" & vbCrLf & "                        </table>" & vbCrLf & "                    </div>" & vbCrLf & "                    "))
        Dim currentSel As HtmlInputHidden = __BuildControlhidCurrentSel()
        parser.AddParsedSubObject(currentSel)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    "))
        Dim lastSel As HtmlInputHidden = __BuildControlhidLastSel()
        parser.AddParsedSubObject(lastSel)
        ' Closes the div that wraps the navigation table and the two selection hidden fields,
        ' leaving hidCount outside it.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                </div>" & vbCrLf & "                "))
        Dim count As HtmlInputHidden = __BuildControlhidCount()
        parser.AddParsedSubObject(count)
        ' Ends the panel content with an empty bordered div whose id is divRptr; nothing in this
        ' class fills it.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    </div>" & vbCrLf & "                  <div id=""divRptr"" style=""margin-bottom: 7px; border: solid 1px; border-color: #C7770E; box-sizing: border-box; width: 100%; height: 100%;"">" & vbCrLf & "                      </div>" & vbCrLf & "            "))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlUpdatePanel1() As UpdatePanel
        Dim panel As New UpdatePanel()
        UpdatePanel1 = panel
        ' Wraps the content builder in a delegate, so the panel can build its content itself and
        ' on demand.
        panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf __BuildControlUpdatePanelContent))
        panel.ID = "UpdatePanel1"
        Return panel
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlform1() As HtmlForm
        ' The form's children are, in order, a ScriptManager and then the UpdatePanel, separated
        ' by whitespace literals.
        Dim form As New HtmlForm()
        form1 = form
        form.ID = "form1"
        Dim parser As IParserAccessor = form
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        Dim manager As ScriptManager = __BuildControlScriptManager1()
        parser.AddParsedSubObject(manager)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        Dim panel As UpdatePanel = __BuildControlUpdatePanel1()
        parser.AddParsedSubObject(panel)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
        Return form
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub __BuildControlTree(ByVal __ctrl As labresult_resulteditlogview_aspx)
        ' Set before any child is built, so the page keeps the browser's scroll position across
        ' postbacks.
        __ctrl.MaintainScrollPositionOnPostBack = True
        ' Culture is set up before any control exists, so culture-dependent work in the builders
        ' sees the request's culture.
        InitializeCulture()
        Dim parser As IParserAccessor = __ctrl
        ' Opens the document with an XHTML 1.0 Transitional doctype and the html element; the
        ' matching close tags are the last literal added below.
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        Dim head As HtmlHead = __BuildControlHead()
        parser.AddParsedSubObject(head)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        Dim form As HtmlForm = __BuildControlform1()
        parser.AddParsedSubObject(form)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' Must precede __BuildControlTree, since the resource slices in the head and panel read
        ' from this pointer starting at offset 0.
        Me.SetStringResourcePointer(__stringResource, 0)
        ' Passes this page as the root, so the doctype, head, body and form become its direct
        ' children in that order.
        __BuildControlTree(Me)
        ' Registers the markup and code files so that a change to either one invalidates this
        ' page.
        AddWrappedFileDependencies(__fileDependencies)
        ' Turns on request validation for the Form, QueryString and Cookies collections, which are
        ' checked when the page later reads them.
        Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        ' Returns a fixed constant instead of computing a hash, so every instance reports the same
        ' value.
        Return -1248180218
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        ' Adds nothing of its own and hands the whole request to the base page pipeline, which
        ' triggers FrameworkInitialize and the tree build.
        MyBase.ProcessRequest(context)
    End Sub

End Class
End Namespace
