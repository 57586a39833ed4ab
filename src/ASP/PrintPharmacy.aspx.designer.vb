Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP
Public Class pharmacy_printpharmacy_aspx
    Inherits Global.Pharmacy_PrintPharmacy

    Private Shared __initialized As Boolean
    Private Shared __stringResource As Object
    Private Shared __fileDependencies As Object

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()
        Me.AppRelativeVirtualPath = "~/Pharmacy/PrintPharmacy.aspx"
        If Not __initialized Then
            Dim dependencies As String() = New String() {"~/Pharmacy/PrintPharmacy.aspx", "~/Pharmacy/PrintPharmacy.aspx.vb"}
            __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
    End Sub

    Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
        Get
            Return False
        End Get
    End Property

    Private Shared Function JsEncode(ByVal value As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(value)
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControl__control2() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/bluestyle.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControl__control3() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/StyleReport.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControl__control4() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../CSS/EMRPatientRecord.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "Stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControl__control5() As HtmlLink
        Dim link As New HtmlLink()
        CType(link, IAttributeAccessor).SetAttribute("rel", "shortcut icon")
        link.Href = "../img/favicon.ico"
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControl__control6() As HtmlLink
        Dim link As New HtmlLink()
        link.Href = "../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css"
        CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
        CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
        Return link
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControl__control7() As HtmlTitle
        Dim title As New HtmlTitle()
        Return title
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlHead1() As HtmlHead
        Dim head As New HtmlHead("head")
        Head1 = head
        head.ID = "Head1"
        Dim cssLink As HtmlLink = Me.__BuildControl__control2()
        Dim reportLink As HtmlLink
        Dim recordLink As HtmlLink
        Dim iconLink As HtmlLink
        Dim jqueryLink As HtmlLink
        Dim title As HtmlTitle
        Dim parser As IParserAccessor = head
        parser.AddParsedSubObject(cssLink)
        reportLink = Me.__BuildControl__control3()
        parser.AddParsedSubObject(reportLink)
        recordLink = Me.__BuildControl__control4()
        parser.AddParsedSubObject(recordLink)
        iconLink = Me.__BuildControl__control5()
        parser.AddParsedSubObject(iconLink)
        jqueryLink = Me.__BuildControl__control6()
        parser.AddParsedSubObject(jqueryLink)
        title = Me.__BuildControl__control7()
        parser.AddParsedSubObject(title)
        head.SetRenderMethodDelegate(New RenderMethod(AddressOf Me.__RenderHead1))
        Return head
    End Function

    Private Sub __RenderHead1(ByVal __w As HtmlTextWriter, ByVal parameterContainer As Control)
        parameterContainer.Controls(0).RenderControl(__w)
        parameterContainer.Controls(1).RenderControl(__w)
        parameterContainer.Controls(2).RenderControl(__w)
        Me.WriteUTF8ResourceString(__w, 0, 349, True)
        parameterContainer.Controls(3).RenderControl(__w)
        parameterContainer.Controls(4).RenderControl(__w)
        parameterContainer.Controls(5).RenderControl(__w)
        __w.Write(vbCrLf & "    <script type=""text/javascript"">" & vbCrLf & "        $(document).ready(function () {" & vbCrLf & "            //////////////Close dialogbox /////////////////////" & vbCrLf & "            if ('")
        __w.Write(JsEncode(Request("module")))
        __w.Write("' == ""CA"") {" & vbCrLf & "                $(""#imgDotMatrix"").hide();" & vbCrLf & "            }" & vbCrLf & "            if ('")
        __w.Write(JsEncode(Request("Pharmacy")))
        __w.Write("' == ""Y"") {" & vbCrLf & "                $("".TitleDisplay"").hide();" & vbCrLf & "            }" & vbCrLf & "            $('body').on('click', '#imgbtnclose,#btnDialogClose', '', function () {" & vbCrLf & "                if ('")
        __w.Write(JsEncode(Request("Page")))
        __w.Write("' == ""PendingAppr"") {" & vbCrLf & "                    window.parent.$('#MedApprovalDiv').slideUp();" & vbCrLf & "                }" & vbCrLf & "                else if ('")
        __w.Write(JsEncode(Request("module")))
        Me.WriteUTF8ResourceString(__w, 349, 381, True)
        __w.Write(JsEncode(Request("module")))
        Me.WriteUTF8ResourceString(__w, 730, 381, True)
        __w.Write(JsEncode(Request("ReqType")))
        Me.WriteUTF8ResourceString(__w, 1111, 425, True)
        __w.Write(JsEncode(Request("ReqType")))
        Me.WriteUTF8ResourceString(__w, 1536, 434, True)
        __w.Write(JsEncode(Request("ReqType")))
        __w.Write("' == ""BLNormal_PrintBill"") {" & vbCrLf & "                    $(window).off('beforeunload'); window.parent.$('#CallingPageDiv').attr('src', '../Pharmacy/PharmacyBilling.aspx?from=Print&oucode=' + $('#hdoucode').val() + ""&ptno="" + '")
        __w.Write(JsEncode(Request("ptno")))
        Me.WriteUTF8ResourceString(__w, 1970, 271, True)
        __w.Write(JsEncode(Request("ReqType")))
        __w.Write("' == ""BLIns_PrintBill"") {" & vbCrLf & "                    $(window).off('beforeunload'); window.parent.$('#CallingPageDiv').attr('src', '../Pharmacy/PharmacyBilling.aspx?from=Print&oucode=' + $('#hdoucode').val() + ""&ptno="" + '")
        __w.Write(JsEncode(Request("ptno")))
        __w.Write("' + ""&bmcslno="" + '")
        __w.Write(JsEncode(Request("Bill_SLNO")))
        __w.Write("');" & vbCrLf & "                    window.parent.$(""#divTreatmentprint"").attr(""src"", """");" & vbCrLf & "                    window.parent.$(""#divTreatmentprint"").hide();" & vbCrLf & "                    return false;" & vbCrLf & "                }" & vbCrLf & "                else if ('")
        __w.Write(JsEncode(Request("ReqType")))
        __w.Write("' == ""BL_PrintSettledBill"" || '")
        __w.Write(JsEncode(Request("ReqType")))
        __w.Write("' == ""BLIns_PrintSettledBill"") {" & vbCrLf & "                    $(window).off('beforeunload'); window.parent.$('#CallingPageDiv').attr('src', '../Pharmacy/PharmacyBilling.aspx?from=Print&oucode=' + $('#hdoucode').val() + ""&ptno="" + '")
        __w.Write(JsEncode(Request("ptno")))
        Me.WriteUTF8ResourceString(__w, 2241, 271, True)
        __w.Write(JsEncode(Request("module")))
        Me.WriteUTF8ResourceString(__w, 2512, 381, True)
        __w.Write(JsEncode(Request("ReqType")))
        Me.WriteUTF8ResourceString(__w, 2893, 325, True)
        __w.Write(JsEncode(Request("ReqType")))
        Me.WriteUTF8ResourceString(__w, 3218, 1223, True)
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("'.length > 0) {" & vbCrLf & "//                        var CounterCode = '")
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("';" & vbCrLf & "//                    }" & vbCrLf & "//                    if ('")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("'.length > 0) {" & vbCrLf & "//                        var UserName = '")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("';" & vbCrLf & "//                    }" & vbCrLf & "//                    if ('")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("'.length > 0) {" & vbCrLf & "//                        var CounterName = '")
        __w.Write(JsEncode(Session("PHOUTLET")))
        Me.WriteUTF8ResourceString(__w, 4441, 582, True)
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("'.length > 0) {" & vbCrLf & "                        CounterCode = '")
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("';" & vbCrLf & "                        phCounterCode = '")
        __w.Write(JsEncode(Request("counterCode")))
        __w.Write("';" & vbCrLf & "                    }" & vbCrLf & "                    if ('")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("'.length > 0) {" & vbCrLf & "                        UserName = '")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("';" & vbCrLf & "                    }" & vbCrLf & "                    if ('")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("'.length > 0) {" & vbCrLf & "                        CounterName = '")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("';" & vbCrLf & "                    }" & vbCrLf & "                    if ('")
        __w.Write(JsEncode(Request("oucode")))
        __w.Write("'.length > 0) {" & vbCrLf & "                        oucode = '")
        __w.Write(JsEncode(Request("oucode")))
        __w.Write("';                       " & vbCrLf & "                    }" & vbCrLf & "                    if ('")
        __w.Write(JsEncode(Session("HoCode")))
        __w.Write(".toString()'.length > 0) {" & vbCrLf & "                        HCode = '")
        __w.Write(JsEncode(Session("HoCode")))
        Me.WriteUTF8ResourceString(__w, 5023, 1524, True)
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("'.length > 0) {" & vbCrLf & "                            //                                var CounterCode = '")
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("';" & vbCrLf & "                            //                            }" & vbCrLf & "                            //                            if ('")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("'.length > 0) {" & vbCrLf & "                            //                                var UserName = '")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("';" & vbCrLf & "                            //                            }" & vbCrLf & "                            //                            if ('")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("'.length > 0) {" & vbCrLf & "                            //                                var CounterName = '")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("';" & vbCrLf & "                            //                            }" & vbCrLf & "                            //                            if ('")
        __w.Write(JsEncode(Session("HoCode")))
        __w.Write(".toString()'.length > 0) {" & vbCrLf & "                            //                                var HCode = '")
        __w.Write(JsEncode(Session("HoCode")))
        Me.WriteUTF8ResourceString(__w, 6547, 412, True)
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                CounterCode = '")
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("';" & vbCrLf & "                                phCounterCode = '")
        __w.Write(JsEncode(Request("counterCode")))
        __w.Write("';" & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                UserName = '")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("';" & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                CounterName = '")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("';" & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Request("oucode")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                oucode = '")
        __w.Write(JsEncode(Request("oucode")))
        __w.Write("';                              " & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Session("HoCode")))
        __w.Write(".toString()'.length > 0) {" & vbCrLf & "                                 HCode = '")
        __w.Write(JsEncode(Session("HoCode")))
        Me.WriteUTF8ResourceString(__w, 6959, 1660, True)
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                var CounterCode = '")
        __w.Write(JsEncode(Session("PHCode")))
        __w.Write("';" & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                var UserName = '")
        __w.Write(JsEncode(Session("UserName")))
        __w.Write("';" & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("'.length > 0) {" & vbCrLf & "                                var CounterName = '")
        __w.Write(JsEncode(Session("PHOUTLET")))
        __w.Write("';" & vbCrLf & "                            }" & vbCrLf & "                            if ('")
        __w.Write(JsEncode(Session("HoCode")))
        __w.Write(".toString()'.length > 0) {" & vbCrLf & "                                HCode = '")
        __w.Write(JsEncode(Session("HoCode")))
        Me.WriteUTF8ResourceString(__w, 8619, 1373, True)
        __w.Write(btPrint.ClientID)
        Me.WriteUTF8ResourceString(__w, 9992, 607, True)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlspTitle() As HtmlGenericControl
        Dim span As New HtmlGenericControl("span")
        spTitle = span
        span.ID = "spTitle"
        Dim parser As IParserAccessor = span
        parser.AddParsedSubObject(New LiteralControl("Print Preview"))
        Return span
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlimgDotMatrix() As HtmlImage
        Dim img As New HtmlImage()
        imgDotMatrix = img
        img.Src = "../Img/matrixprint.png"
        img.Alt = "Print"
        CType(img, IAttributeAccessor).SetAttribute("title", "Print Report")
        CType(img, IAttributeAccessor).SetAttribute("style", "border: none;" & vbCrLf & "                cursor: pointer;")
        img.ID = "imgDotMatrix"
        Return img
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhdoucode() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hdoucode = hidden
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hdoucode"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlhfbmcslno() As HtmlInputHidden
        Dim hidden As New HtmlInputHidden()
        hfbmcslno = hidden
        CType(hidden, IAttributeAccessor).SetAttribute("type", "hidden")
        hidden.ID = "hfbmcslno"
        Return hidden
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlbtPrint() As HtmlInputButton
        Dim button As New HtmlInputButton()
        btPrint = button
        button.ID = "btPrint"
        CType(button, IAttributeAccessor).SetAttribute("type", "button")
        button.Value = "button"
        CType(button, IAttributeAccessor).SetAttribute("style", "display: none;")
        Return button
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlPrintAreaDiv() As HtmlGenericControl
        Dim div As New HtmlGenericControl("div")
        PrintAreaDiv = div
        div.ID = "PrintAreaDiv"
        CType(div, IAttributeAccessor).SetAttribute("style", "display: block")
        Dim parser As IParserAccessor = div
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
        Return div
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlform1() As HtmlForm
        Dim form As New HtmlForm()
        form1 = form
        form.ID = "form1"
        Dim titleSpan As HtmlGenericControl
        Dim dotMatrixImage As HtmlImage
        Dim oucodeHidden As HtmlInputHidden
        Dim bmcslnoHidden As HtmlInputHidden
        Dim printButton As HtmlInputButton
        Dim printArea As HtmlGenericControl
        Dim parser As IParserAccessor = form
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    <div class=""TitleDisplay"">" & vbCrLf & "        "))
        titleSpan = Me.__BuildControlspTitle()
        parser.AddParsedSubObject(titleSpan)
        parser.AddParsedSubObject(New LiteralControl("</div>" & vbCrLf & "    <div id=""PGBorder"" style=""margin-top: 35px;"">" & vbCrLf & "        <div id=""divTools"" class=""tblReportTools"" style=""vertical-align: middle;"">" & vbCrLf & "            "))
        dotMatrixImage = Me.__BuildControlimgDotMatrix()
        parser.AddParsedSubObject(dotMatrixImage)
        parser.AddParsedSubObject(Me.CreateResourceBasedLiteralControl(10599, 472, True))
        oucodeHidden = Me.__BuildControlhdoucode()
        parser.AddParsedSubObject(oucodeHidden)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "              "))
        bmcslnoHidden = Me.__BuildControlhfbmcslno()
        parser.AddParsedSubObject(bmcslnoHidden)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "            "))
        printButton = Me.__BuildControlbtPrint()
        parser.AddParsedSubObject(printButton)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        </div>" & vbCrLf & "        "))
        printArea = Me.__BuildControlPrintAreaDiv()
        parser.AddParsedSubObject(printArea)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "               <div id=""divconfirmation"" title=""Confirmation"" style=""width: 20%; text-align: center;" & vbCrLf & "                padding-top: 3%; padding-bottom: 2%; font-size: 12px; font-weight: bold; display: none;"">" & vbCrLf & "            </div>" & vbCrLf & "    </div>" & vbCrLf & vbCrLf & "    "))
        Return form
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub __BuildControlTree(ByVal __ctrl As pharmacy_printpharmacy_aspx)
        Me.InitializeCulture()
        Dim head As HtmlHead
        Dim form As HtmlForm
        Dim parser As IParserAccessor = __ctrl
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        head = Me.__BuildControlHead1()
        parser.AddParsedSubObject(head)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        form = Me.__BuildControlform1()
        parser.AddParsedSubObject(form)
        parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        Me.SetStringResourcePointer(__stringResource, 0)
        Me.__BuildControlTree(Me)
        Me.AddWrappedFileDependencies(__fileDependencies)
        Me.Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        Return -285880008
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
