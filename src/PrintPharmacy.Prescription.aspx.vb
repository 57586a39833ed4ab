Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Data.SqlClient
Imports Cylaza.Mediware.PdfGenerator
Imports System.Web.UI.HtmlControls


Partial Class Pharmacy_PrintPharmacy

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the pharmacy prescription page from PharmacyPrescription.html and shows it in
    ''' PrintAreaDiv. Once the template is filled, it also turns it into a PDF download if the
    ''' template asks for one. drSlno selects the prescription lines. ptNo is used for allergies,
    ''' other advices and the consultation lookup, and vscSlno and doCode are used for the last two.
    ''' Any exception is logged and swallowed, so the caller never sees a failure.
    ''' </summary>
    Public Sub PrintPrescription(ByVal ptNo As String, ByVal vscSlno As String, ByVal doCode As String, ByVal drSlno As String)
        Try
            'string
            Dim html As String = ""
            'class
            Dim resultStr As New StringBuilder()

            Dim allergyTable As DataTable
            Dim advicedTable As DataTable
            Dim drDetTable As DataTable
            Dim drdate As Date

            Dim bllPharmacy As PharmacyBLL
            Dim DoctorDetails As New DoctorSettingsDto

            Dim printpdf As String = "N"
            ' The template is read from the html folder under the site root.
            Dim templatePath As String = Server.MapPath("~") & "\html\"
            Dim templateFile = New FileInfo(templatePath & "PharmacyPrescription.html")
            Dim reader = templateFile.OpenText()
            ' The whole template is HTML-decoded before any placeholder is replaced.
            html = Server.HtmlDecode(reader.ReadToEnd())
            reader.Close()

            ' Hospital information goes in first, then PatientDetails runs. When the request has
            ' Do_Code, PatientDetails has already replaced [DoctorName] and the other doctor
            ' placeholders, so the later replacements below find nothing left to change.
            _genfun.HospitalInformation(html, "")
            PatientDetails(html)
            'to check medicine is displaying in uppercase
            Dim chkMedHead As Boolean = False
            ' Template comments act as switches. "<!--[Uppercase=Y]-->" prints medicine names in
            ' upper case, and "<!--[HideStrength=Y]-->" drops the Strength column from both the
            ' header and the rows.
            If html.Contains("<!--[Uppercase=Y]-->") Then
                chkMedHead = True
            End If
            Dim chkMedStrength As String = "N"
            If html.Contains("<!--[HideStrength=Y]-->") Then
                chkMedStrength = "Y"
            End If
            '***1.Prescription ***
            drDetTable = New DataTable
            bllPharmacy = New PharmacyBLL
            Dim count As Integer = 0
            If drSlno <> "" Then
                ' The prescription id is wrapped in single quotes, and any embedded single quote
                ' is doubled, before it is passed on.
                drDetTable = bllPharmacy.GetMedicinePrescriptionDetails("'" & drSlno.Replace("'", "''") & "'")
                If drDetTable.Rows.Count > 0 Then
                    'Doctor speciality & department replacing into html
                    Dim clsCriteria As Criteria
                    Dim doctor As DoctorDto
                    Dim docBll As DoctorBLL
                    Dim settingsBLL As SettingsBLL

                    settingsBLL = New SettingsBLL
                    clsCriteria = New Criteria
                    doctor = New DoctorDto
                    docBll = New DoctorBLL
                    ' The doctor settings (consult type, OPD number) are keyed by the DoCode
                    ' request value. The doctor's name, qualification and registration come from
                    ' the Do_Code of the first prescription row.
                    DoctorDetails = settingsBLL.GetDoctorSettings(Request.Item("DoCode"))
                    clsCriteria.Add("DoCode", "=", drDetTable.Rows(0).Item("Do_Code"), "")
                    doctor = docBll.Retrieve(clsCriteria).ElementAtOrDefault(0)
                    html = html.Replace("[DoctorName]", doctor.DocName.ToString())
                    html = html.Replace("[DocQualification]", doctor.DocQualification.ToString())
                    html = html.Replace("[Speciality]", doctor.Speciality.ToString())
                    html = html.Replace("[Department]", doctor.DepartmentName.ToString())
                    If DoctorDetails.DrConsultType <> "" Then
                        html = html.Replace("[ConsultType]", DoctorDetails.DrConsultType)
                    Else
                        html = html.Replace("[ConsultType]", "")
                    End If
                    If DoctorDetails.DirectOPDNumber <> "" Then
                        html = html.Replace("[OPDNumber]", DoctorDetails.DirectOPDNumber)
                    Else
                        html = html.Replace("[OPDNumber]", "")
                    End If
                    ' The registration number is printed, with a "Reg No: " prefix, only when the
                    ' request has REG=Y.
                    If Request("REG") = "Y" Then
                        html = html.Replace("[REGISTRATION]", "Reg No: " & doctor.DocRegNo.ToString())
                    Else
                        html = html.Replace("[REGISTRATION]", "")
                    End If

                    ' If Drd_Date is DBNull, drdate keeps the default Date value and that value is
                    ' what gets formatted.
                    If Not IsDBNull(drDetTable.Rows(0).Item("Drd_Date")) Then
                        drdate = drDetTable.Rows(0).Item("Drd_Date")
                    End If
                    html = html.Replace("[DoVisit]", _genfun.GetDateString(drdate, "dd/MM/yyyy hh:mm:ss tt"))
                    'set Emergency no
                    Dim hosSettings As New HospitalSettingsDto
                    ' The same hospital settings object also decides how medicine names are shown
                    ' in the loop below.
                    hosSettings = settingsBLL.GetHospitalSettings()
                    If hosSettings.EmergencyPhoneNumber <> "" Then
                        html = html.Replace("[EmergencyNo]", hosSettings.EmergencyPhoneNumber)
                    Else
                        html = html.Replace("[EmergencyNo]", "")
                    End If


                    'set Member id
                    If (IIf(IsDBNull(drDetTable.Rows(0).Item("Ins_Slno")), "", drDetTable.Rows(0).Item("Ins_Slno"))) <> "" Then
                        Dim insuranceBLL As New InsuranceBLL
                        Dim objIns As New InsuranceDto
                        objIns = insuranceBLL.GetInsurancesByInsSlNo(drDetTable.Rows(0).Item("Ins_Slno"))
                        ' An insurance record with a blank member id falls back to its policy
                        ' number. If both are blank, [MemberId] becomes empty.
                        If objIns.InsuranceMemberID.Trim.Length = 0 Then
                            objIns.InsuranceMemberID = objIns.PolicyNumber
                        End If
                        If objIns.InsuranceMemberID.Length > 0 Then
                            html = html.Replace("[MemberId]", objIns.InsuranceMemberID.Trim)
                        Else
                            html = html.Replace("[MemberId]", "")
                        End If
                    Else
                        html = html.Replace("[MemberId]", "")
                    End If

                    resultStr.AppendLine("<table class='TableData tblPhOppresc' style='width:100%;' cellspacing='0' cellpadding='4'>")
                    resultStr.AppendLine("<tr>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescSlno' align='left' >Sl#</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescMed' align='left' >Medicine</th>")
                    If chkMedStrength = "N" Then
                        resultStr.AppendLine("<th class='TableHead EMRPrescStrength' align='left' >Strength</th>")
                    End If
                    resultStr.AppendLine("<th class='TableHead EMRPrescDosage' align='left' >Dosage</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescUOM' align='left' >UOM</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescFreq' align='left' >Frequency</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescRoute' align='left' >Route</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescPeriod' align='left' >Period</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescRemarks' align='left' >Remarks</th>")
                    resultStr.AppendLine("<th class='TableHead EMRPrescQty' align='right' >Total Qty</th>")
                    resultStr.AppendLine("</tr>")
                    Dim mDos As Double = 0
                    ' One table row per prescription line, numbered from 1 in the order the query
                    ' returns them.
                    For Each row As DataRow In drDetTable.Rows()
                        If Not IsDBNull(row("Dosage")) Then
                            ' Val reads the leading number of the dosage text, so "2.5 tabs" gives
                            ' 2.5 and text with no leading number gives 0.
                            mDos = Val(row("Dosage"))
                        Else
                            mDos = 0
                        End If
                        resultStr.AppendLine("<tr>")
                        resultStr.AppendLine("<td class='TableData EMRPrescSlno'>" & count + 1 & "</td>")
                        count = count + 1
                        ' The medicine cell has three layouts. "Generic only" shows just the
                        ' generic name in proper case. Otherwise, CheckMedGen shows the generic
                        ' name with the brand in parentheses, and the fallback shows the brand
                        ' with the generic name in parentheses. In both paired layouts the
                        ' uppercase switch decides the casing.
                        If hosSettings.chkGenericnameonly = True Then
                            resultStr.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;align:left;'><label class='EMRPrescGeneric'>" & StrConv(Convert.ToString(row("cmc_desc")), vbProperCase) & "</label></td>")
                        ElseIf hosSettings.CheckMedGen = True Then
                            If chkMedHead = True Then
                                resultStr.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescGeneric'>" & StrConv(Convert.ToString(row("cmc_desc")), vbUpperCase) & "</label><label class='EMRPrescBrand'> (" & StrConv(Convert.ToString(row("Itc_Desc")), vbUpperCase) & ")</label></td>")
                            Else
                                resultStr.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescGeneric'>" & StrConv(Convert.ToString(row("cmc_desc")), vbProperCase) & "</label><label class='EMRPrescBrand'> (" & StrConv(Convert.ToString(row("Itc_Desc")), vbProperCase) & ")</label></td>")
                            End If
                        Else
                            If chkMedHead = True Then
                                resultStr.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescBrand'>" & StrConv(Convert.ToString(row("Itc_Desc")), vbUpperCase) & "</label><label class='EMRPrescGeneric'> (" & StrConv(Convert.ToString(row("cmc_desc")), vbUpperCase) & ")</label></td>")
                            Else
                                resultStr.AppendLine("<td class='TableData EMRPrescMed' style='white-space:normal;'><label class='EMRPrescBrand'>" & StrConv(Convert.ToString(row("Itc_Desc")), vbProperCase) & "</label><label class='EMRPrescGeneric'> (" & StrConv(Convert.ToString(row("cmc_desc")), vbProperCase) & ")</label></td>")
                            End If
                        End If
                        If chkMedStrength = "N" Then
                            resultStr.AppendLine("<td class='TableData EMRPrescStrength'>" & IIf(IsDBNull(row("Strength")), "", row("Strength")) & "</td>")
                        End If
                        resultStr.AppendLine("<td class='TableData EMRPrescDosage'>" & mDos & "</td>")
                        resultStr.AppendLine("<td class='TableData EMRPrescUOM'>" & StrConv(Convert.ToString(IIf(IsDBNull(row("UOM")), "", row("UOM"))), vbProperCase) & "</td>")
                        resultStr.AppendLine("<td class='TableData EMRPrescFreq'>" & IIf(IsDBNull(row("Frequency")), "", row("Frequency")) & "</td>")
                        resultStr.AppendLine("<td class='TableData EMRPrescRoute'>" & IIf(IsDBNull(row("Route")), "", row("Route")) & "</td>")
                        resultStr.AppendLine("<td class='TableData EMRPrescPeriod'>" & IIf(IsDBNull(row("Days")), "", row("Days")) & "</td>")
                        resultStr.AppendLine("<td class='TableData EMRPrescRemarks' style='white-space:normal;'>" & StrConv(Convert.ToString(IIf(IsDBNull(row("Remarks")), "", row("Remarks"))), vbProperCase) & "</td>")
                        ' A DBNull required quantity prints as 0, while the other empty cells
                        ' print as blank.
                        resultStr.AppendLine("<td class='TableData EMRPrescQty' style='text-align:right;' >" & IIf(IsDBNull(row("ReqQty")), "0", row("ReqQty")) & "</td>")
                        resultStr.AppendLine("</tr>")
                    Next
                    resultStr.AppendLine("</table>")
                End If
            End If
            ' If drSlno is empty or has no lines, the builder is still empty here, so [Details] is
            ' replaced with nothing.
            html = html.Replace("[Details]", resultStr.ToString())
            ' The builder is cleared so that each following section starts from an empty string.
            resultStr.Clear()
            resultStr.Append("")
            '***2.Allergic Details ***
            allergyTable = New DataTable
            allergyTable = bllPharmacy.GetAllergeticMedicineDetails(ptNo)
            count = 0
            If allergyTable.Rows.Count > 0 Then
                resultStr.AppendLine("<table class='TableData' style='width:100%;'>")
                resultStr.AppendLine("<tr>")
                resultStr.AppendLine("<td class='EMRPrescAllergy' style='color: #000; background-color: #DDDDDD; height: 25px; margin-bottom: 5px;font-weight: bold;'><span>Allergic to</span></td>")
                resultStr.AppendLine("</tr>")
                For Each row As DataRow In allergyTable.Rows()
                    resultStr.AppendLine("<tr>")
                    If Not IsDBNull(row("Meddesc")) Then
                        ' An allergy line prefers the medicine name, with the generic name in
                        ' parentheses when one exists. It falls back to the generic name alone,
                        ' then to the free-text other allergy. For example, "ABC" with generic
                        ' "XYZ" prints as "1. Abc (Xyz) ".
                        resultStr.AppendLine("<td>" & count + 1 & ". " & StrConv(Convert.ToString(row("Meddesc") & IIf(IsDBNull(row("Gen_Desc")), "", " (" & row("Gen_Desc") & ") ")), vbProperCase) & "</td>")
                    ElseIf Not IsDBNull(row("Gen_Desc")) Then
                        resultStr.AppendLine("<td>" & count + 1 & ". " & StrConv(Convert.ToString(row("Gen_Desc")), vbProperCase) & "</td>")
                    Else
                        resultStr.AppendLine("<td>" & count + 1 & ". " & StrConv(Convert.ToString(IIf(IsDBNull(row("Otherallergy")), "", row("Otherallergy"))), vbProperCase) & "</td>")
                    End If
                    resultStr.AppendLine("</tr>")
                    count = count + 1
                Next
                resultStr.AppendLine(" </table>")

            End If
            ' With no allergy rows, [Allergies] is replaced with an empty string.
            html = html.Replace("[Allergies]", resultStr.ToString())
            resultStr.Clear()
            resultStr.Append("")
            '*** Other Advices ***
            advicedTable = New DataTable
            advicedTable = bllPharmacy.GetOtherAdvices(vscSlno, ptNo, doCode)

            If advicedTable.Rows.Count > 0 Then
                resultStr.AppendLine(" <table class='TableData' style='width:100%;'>")
                resultStr.AppendLine("    <tr>")
                resultStr.AppendLine("   <td  class='CldOtherAdvPresc'>Other Advices</td>")
                resultStr.AppendLine("   </tr>")
                resultStr.AppendLine("    <tr>")
                ' Only the first returned row's advice text is shown. The white-space:pre-wrap
                ' style keeps its line breaks.
                resultStr.AppendLine("   <td style='text-align:justify;line-height:18px;font-size:13px; white-space:pre-wrap;'>" & IIf(IsDBNull(advicedTable.Rows(0).Item("Ptc_Otheradv")), "", advicedTable.Rows(0).Item("Ptc_Otheradv")) & "</td>")
                resultStr.AppendLine("   </tr>")
                resultStr.AppendLine("</table>")

            End If

            html = html.Replace("[OtherAdvices]", resultStr.ToString())

            'Review Date 
            Dim DoConsult As New OpConsultDto
            Dim DoConsultBll As New OpConsultBLL
            Dim ObjPrescBll As New PrescriptionBLL
            DoConsult = DoConsultBll.GetOpConsultation(vscSlno, ptNo, doCode, "N")
            ' The review heading, date and token are filled only when the consultation has a
            ' review date. Otherwise all three placeholders are blanked.
            If DoConsult.ReviewDate <> Nothing Then
                html = html.Replace("[ReviewDateHead]", "Review On")
                html = html.Replace("[ReviewDate]", _genfun.GetDateString(DoConsult.ReviewDate, "dd/MM/yyyy"))
                ' The token is looked up by doctor, patient and review date, then printed after
                ' the word "Token".
                Dim Token As String = ObjPrescBll.GetToken(doCode, ptNo, DoConsult.ReviewDate)
                html = html.Replace("[Token]", "Token " & Token)
            Else
                html = html.Replace("[ReviewDateHead]", "")
                html = html.Replace("[ReviewDate]", "")
                html = html.Replace("[Token]", "")
            End If
            'Signature***
            If DoConsult.SignAuthorized = "Y" Then
                ' The signature is used only when the consultation is marked as
                ' signature-authorised with "Y". It is looked up by the DoCode request value, not
                ' by the doCode parameter.
                html = html.Replace("[SignDoCode]", Server.HtmlEncode(Request.Item("DoCode")))
                Dim ObjDocBll As New DoctorBLL
                Dim signatureTable As New DataTable
                Dim signatureText As New StringBuilder
                signatureTable = ObjDocBll.GetDoctorSignature(Request.Item("DoCode"))
                If signatureTable.Rows.Count > 0 Then
                    If Not IsDBNull(signatureTable.Rows(0).Item("SIG")) Then
                        If CType(signatureTable.Rows(0).Item("SIG"), Byte()).Length > 0 Then
                            Dim signImage() As Byte = Nothing
                            signImage = CType(signatureTable.Rows(0).Item("SIG"), Byte())
                            ' The stored bytes are embedded only when they are non-empty and pass
                            ' IsValidImage. In every other case [Signature] becomes empty.
                            If IsValidImage(signImage) Then
                                Dim image As HtmlImage
                                Dim imageStrBase64 As String
                                Dim mstream As MemoryStream
                                mstream = New MemoryStream(signImage)
                                image = New HtmlImage
                                ' The image bytes are embedded inline as a base64 data URI
                                ' labelled PNG, so the page and the PDF need no separate image
                                ' request.
                                imageStrBase64 = "data:image/png;base64," & Convert.ToBase64String(mstream.ToArray, 0, mstream.ToArray().Length)
                                image.Src = imageStrBase64
                                signatureText.AppendLine("<img src='" & imageStrBase64 & "'  alt='' />")
                            End If
                        End If
                    End If
                End If
                html = html.Replace("[Signature]", signatureText.ToString())
            Else
                html = html.Replace("[Signature]", "")
            End If
            ' The filled HTML is shown on the page before any PDF is made, so a PDF failure still
            ' leaves the on-screen copy.
            PrintAreaDiv.InnerHtml = html
            'to check that pdf is generating or not
            If html.Contains("<!--[PdfPrint=Y]-->") Then
                printpdf = "Y"
            End If
            ' A PDF is produced only when the template contains "<!--[PdfPrint=Y]-->".
            If printpdf = "Y" Then
                Dim strPdfName As String = ""
                Dim pdfGen As New PDFGenerator()
                pdfGen.SourceHtmlString = html
                ' The file name comes from the pt_no request value. For example, pt_no "123" gives
                ' "PhPrescription_123.pdf".
                strPdfName = "PhPrescription_" & Request.Item("pt_no") & ".pdf"
                pdfGen.GenerateAndDownloadPdf(strPdfName, False, False)
                Dim errMsg As String = pdfGen.ErrorString
                ' A non-blank generator error string is logged and then thrown. The Catch below
                ' logs it a second time and does not rethrow it.
                If Trim(errMsg).Length > 0 Then
                    _genfun.AddToLogFile("PharmacyPrescriptionDetails:" & errMsg, Nothing, "", "")
                    Throw New Exception(errMsg)
                End If
            End If
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw request URL.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

End Class
