Option Strict On
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
<System.Runtime.CompilerServices.CompilerGlobalScope()>
Public Class dialysis_printpreview_aspx
    Inherits Global.EMR_PrintPreview

    Private Shared _initialized As Boolean
    Private Shared _stringResource As Object
    Private Shared _fileDependencies As Object

    <DebuggerNonUserCode()>
    Public Sub New()
        Me.AppRelativeVirtualPath = "~/Dialysis/PrintPreview.aspx"
        If Not _initialized Then
            _stringResource = Me.ReadStringResource()
            Dim dependencies As String() = New String(1) {}
            dependencies(0) = "~/Dialysis/PrintPreview.aspx"
            dependencies(1) = "~/Dialysis/PrintPreview.aspx.vb"
            _fileDependencies = GetWrappedFileDependencies(dependencies)
            _initialized = True
        End If
        Server.ScriptTimeout = 30000000
    End Sub

    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    <DebuggerNonUserCode()>
    Private Function BuildHeadTitle() As HtmlTitle
        Dim headTitle As New HtmlTitle()
        Return headTitle
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildBlueStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/bluestyle.css"
        DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildReportStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/StyleReport.css"
        DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildJQueryUIStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
        DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildPatientRecordStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../css/EMRPatientRecord.css"
        DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildEMRStyleLink() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/EMRStyle.css"
        DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildIconLink() As HtmlLink
        Dim link As New HtmlLink()
        DirectCast(link, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
        link.Href = "../img/favicon.ico"
        Return link
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHead() As HtmlHead
        Dim head As New HtmlHead("head")
        Dim headTitle As HtmlTitle = BuildHeadTitle()
        Dim parser As IParserAccessor = head
        parser.AddParsedSubObject(headTitle)
        parser.AddParsedSubObject(BuildBlueStyleLink())
        parser.AddParsedSubObject(BuildReportStyleLink())
        parser.AddParsedSubObject(BuildJQueryUIStyleLink())
        parser.AddParsedSubObject(BuildPatientRecordStyleLink())
        parser.AddParsedSubObject(BuildEMRStyleLink())
        parser.AddParsedSubObject(BuildIconLink())
        head.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderHead))
        Return head
    End Function

    Private Sub RenderHead(writer As HtmlTextWriter, container As Control)
        container.Controls(0).RenderControl(writer)
        container.Controls(1).RenderControl(writer)
        container.Controls(2).RenderControl(writer)
        writer.Write(vbCrLf & "    <script type=""text/javascript"" src=""../jqueryui/js/jquery-1.9.0.js""></script>" & vbCrLf & "    ")
        container.Controls(3).RenderControl(writer)
        container.Controls(4).RenderControl(writer)
        container.Controls(5).RenderControl(writer)
        Me.WriteUTF8ResourceString(writer, 0, 375, True)
        container.Controls(6).RenderControl(writer)
        Me.WriteUTF8ResourceString(writer, 375, 476, True)
        writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
        writer.Write("' == ""DL_SUMMARY"") {" & vbCrLf & "                    window.parent.$(""#PortalPageDiv"").attr(""src"", ""PrintPreview.aspx"");" & vbCrLf & "                } else if ('")
        writer.Write(HttpUtility.JavaScriptStringEncode(Request("Page")))
        Me.WriteUTF8ResourceString(writer, 851, 3067, True)
    End Sub

    <DebuggerNonUserCode()>
    Private Function BuildScriptManager1() As ScriptManager
        Dim manager As New ScriptManager()
        ScriptManager1 = manager
        manager.ID = "ScriptManager1"
        Return manager
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildSpTitle() As HtmlGenericControl
        Dim span As New HtmlGenericControl("span")
        spTitle = span
        span.ID = "spTitle"
        Dim parser As IParserAccessor = span
        parser.AddParsedSubObject(New LiteralControl("Print Preview"))
        Return span
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildImgbtnclose() As HtmlImage
        Dim image As New HtmlImage()
        imgbtnclose = image
        image.ID = "imgbtnclose"
        image.Alt = "Close"
        DirectCast(image, IAttributeAccessor).SetAttribute("title", "Close")
        image.Src = "../img/Icon_Close.jpg"
        DirectCast(image, IAttributeAccessor).SetAttribute("style", "border: none;")
        DirectCast(image, IAttributeAccessor).SetAttribute("onclick", "")
        Return image
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivTools() As HtmlGenericControl
        Dim div As New HtmlGenericControl("div")
        divTools = div
        div.ID = "divTools"
        DirectCast(div, IAttributeAccessor).SetAttribute("class", "tblReportTools")
        DirectCast(div, IAttributeAccessor).SetAttribute("style", "vertical-align: middle; position: fixed; right: 2%; top: 42px; margin-right: 1%;")
        Dim parser As IParserAccessor = div
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            <a href=""javascript:window.print();"">" & vbCrLf & "                <img src=""../Img/Icon_Print.jpg"" alt=""Print"" title=""Print Report"" style=""border: none;""" & vbCrLf & "                    id=""imgPrint"" /></a>" & vbCrLf & "            " & vbCrLf & "            "))
        parser.AddParsedSubObject(BuildImgbtnclose())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        Return div
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLblFrom() As HtmlGenericControl
        Dim label As New HtmlGenericControl("label")
        lblFrom = label
        label.ID = "lblFrom"
        DirectCast(label, IAttributeAccessor).SetAttribute("style", "font-weight: bold; color: rgb(23, 133, 230);")
        Return label
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildLblTo() As HtmlGenericControl
        Dim label As New HtmlGenericControl("label")
        lblTo = label
        label.ID = "lblTo"
        DirectCast(label, IAttributeAccessor).SetAttribute("style", "font-weight: bold; color: rgb(23, 133, 230);")
        Return label
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildTxtFrom() As HtmlInputText
        Dim input As New HtmlInputText()
        txtFrom = input
        input.ID = "txtFrom"
        DirectCast(input, IAttributeAccessor).SetAttribute("type", "text")
        Return input
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildTxtTo() As HtmlInputText
        Dim input As New HtmlInputText()
        txtTo = input
        input.ID = "txtTo"
        DirectCast(input, IAttributeAccessor).SetAttribute("type", "text")
        Return input
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivPeriod() As HtmlGenericControl
        Dim div As New HtmlGenericControl("div")
        divPeriod = div
        div.TemplateControl = Me
        div.ID = "divPeriod"
        DirectCast(div, IAttributeAccessor).SetAttribute("style", "margin-top: 17px; height: 20px; background-color: rgb(236, 236, 236);" & vbCrLf & "                    padding: 7px; font-size: 16px;")
        Dim parser As IParserAccessor = div
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    <label style=""vertical-align: super;"">" & vbCrLf & "                        Records from&nbsp;"))
        parser.AddParsedSubObject(BuildLblFrom())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                        &nbsp;to&nbsp;"))
        parser.AddParsedSubObject(BuildLblTo())
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(3918, 579, True))
        parser.AddParsedSubObject(BuildTxtFrom())
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4497, 323, True))
        parser.AddParsedSubObject(BuildTxtTo())
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(4820, 548, True))
        Return div
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildDivLabResult() As HtmlGenericControl
        Dim div As New HtmlGenericControl("div")
        divLabResult = div
        div.TemplateControl = Me
        div.ID = "divLabResult"
        DirectCast(div, IAttributeAccessor).SetAttribute("style", "margin-bottom: 60px;")
        Dim parser As IParserAccessor = div
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Return div
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHidFdte() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidFdte = hidden
        hidden.TemplateControl = Me
        DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidFdte"
        Return hidden
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHidTdte() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidTdte = hidden
        hidden.TemplateControl = Me
        DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidTdte"
        Return hidden
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHidSortMode() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidSortMode = hidden
        hidden.TemplateControl = Me
        DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidSortMode"
        hidden.Value = "G"
        Return hidden
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildHidReportType() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hidReportType = hidden
        hidden.TemplateControl = Me
        DirectCast(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hidReportType"
        hidden.Value = ""
        Return hidden
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildBtSort() As HtmlInputButton
        Dim button As New HtmlInputButton()
        btSort = button
        button.TemplateControl = Me
        button.ID = "btSort"
        DirectCast(button, IAttributeAccessor).SetAttribute("type", "button")
        DirectCast(button, IAttributeAccessor).SetAttribute("style", "display: none")
        Return button
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildPrintAreaDiv() As HtmlGenericControl
        Dim div As New HtmlGenericControl("div")
        PrintAreaDiv = div
        div.TemplateControl = Me
        div.ID = "PrintAreaDiv"
        DirectCast(div, IAttributeAccessor).SetAttribute("style", "display: block;")
        Dim parser As IParserAccessor = div
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        Return div
    End Function

    <DebuggerNonUserCode()>
    Private Sub BuildUpdatePanelContent(container As Control)
        Dim parser As IParserAccessor = container
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildDivPeriod())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildDivLabResult())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildHidFdte())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildHidTdte())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildHidSortMode())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildHidReportType())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildBtSort())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                "))
        parser.AddParsedSubObject(BuildPrintAreaDiv())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
    End Sub

    <DebuggerNonUserCode()>
    Private Function BuildSortTrigger() As AsyncPostBackTrigger
        Dim trigger As New AsyncPostBackTrigger()
        trigger.ControlID = "btSort"
        trigger.EventName = "ServerClick"
        Return trigger
    End Function

    <DebuggerNonUserCode()>
    Private Sub BuildUpdatePanelTriggers(triggers As UpdatePanelTriggerCollection)
        Dim trigger As AsyncPostBackTrigger = BuildSortTrigger()
        triggers.Add(trigger)
    End Sub

    <DebuggerNonUserCode()>
    Private Function BuildUpdatePanel1() As UpdatePanel
        Dim panel As New UpdatePanel()
        UpdatePanel1 = panel
        panel.ContentTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildUpdatePanelContent))
        panel.ID = "UpdatePanel1"
        BuildUpdatePanelTriggers(panel.Triggers)
        Return panel
    End Function

    <DebuggerNonUserCode()>
    Private Function BuildFrmPrintPreview() As HtmlForm
        Dim form As New HtmlForm()
        frmPrintPreview = form
        form.ID = "frmPrintPreview"
        Dim parser As IParserAccessor = form
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
        parser.AddParsedSubObject(BuildScriptManager1())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div class=""TitleDisplay"">" & vbCrLf & "        "))
        parser.AddParsedSubObject(BuildSpTitle())
        parser.AddParsedSubObject(New LiteralControl("</div>" & vbCrLf & "    <div id=""PGBorder"" >" & vbCrLf & "        "))
        parser.AddParsedSubObject(BuildDivTools())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        parser.AddParsedSubObject(BuildUpdatePanel1())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    </div>" & vbCrLf & "    "))
        Return form
    End Function

    <DebuggerNonUserCode()>
    Private Sub BuildControlTree(page As dialysis_printpreview_aspx)
        InitializeCulture()
        Dim parser As IParserAccessor = page
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        parser.AddParsedSubObject(BuildHead())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        parser.AddParsedSubObject(BuildFrmPrintPreview())
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        Me.SetStringResourcePointer(_stringResource, 0)
        BuildControlTree(Me)
        AddWrappedFileDependencies(_fileDependencies)
        Request.ValidateInput()
    End Sub

    <DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        Return -1755560847
    End Function

    <DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(context As HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
