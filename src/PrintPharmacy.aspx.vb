Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports Cylaza.Mediware.PdfGenerator
Imports System.Drawing.Printing
Imports System.IO

Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents spTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgDotMatrix As System.Web.UI.HtmlControls.HtmlImage
    ''' <summary>
    ''' Filled from the session's OutletCode on every load, postbacks included, so the page always
    ''' carries the current outlet.
    ''' </summary>
    Protected WithEvents hdoucode As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the serial of the document printed on first load. Printing runs only when the request
    ''' is not a postback, so this field is what keeps the serial across later postbacks. The petty
    ''' cash and prescription jobs leave it unset.
    ''' </summary>
    Protected WithEvents hfbmcslno As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btPrint As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents PrintAreaDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    '******** Initialize Object for Generated Files ************************
    Dim _genfun As New GenFunction
    ''' <summary>
    ''' Decimal places for amounts, taken from the hospital setting; a stored zero becomes 2.
    ''' </summary>
    Dim decimalCount As Integer
    ''' <summary>
    ''' Inventory decimal places, taken from the hospital setting; a stored zero becomes 3.
    ''' </summary>
    Dim InvDecimal As Decimal

    ''' <summary>
    ''' Reads the hospital's decimal settings, then on the first request picks a print job by the
    ''' ReqType query value and stores the document serial in hfbmcslno. The two API request types
    ''' first check a keyed hash of the serial, then set up a session user from the portal settings.
    ''' A ReqType that matches no branch prints nothing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim _getHospitalDec As New HospitalDto
            Dim _hospitalBLL As New HospitalBLL
            Dim _crCriteria As New Criteria
            ' The settings come from the first hospital record returned for an empty Criteria.
            _getHospitalDec = _hospitalBLL.Retrieve(_crCriteria)(0)
            ' IIf evaluates both branches and returns an Object that is narrowed to Integer; for
            ' example, a stored 0 gives 2 and a stored 4 gives 4.
            decimalCount = IIf(Convert.ToDecimal(_getHospitalDec.HospitalDecimal) = Decimal.Zero, 2, Convert.ToDecimal(_getHospitalDec.HospitalDecimal))
            InvDecimal = IIf(Convert.ToDecimal(_getHospitalDec.Hon_Inventorydecimal) = Decimal.Zero, 3, Convert.ToDecimal(_getHospitalDec.Hon_Inventorydecimal))
            hdoucode.Value = Session("OutletCode")
            ' Printing is skipped on postbacks, so posting the form back does not print the
            ' document again here.
            If (Not IsPostBack) Then
                Dim _strRequest As String = Request("ReqType")
                If _strRequest = "BL_PrintBill" Then
                    PrintBill(Request("Bill_SLNO"))
                    hfbmcslno.Value = Request("Bill_SLNO")
                ElseIf _strRequest = "BL_PrintMedicineReturn" Then
                    PrintMedicineReturn(Request("MRCSLNO"))
                    hfbmcslno.Value = Request("MRCSLNO")

                ElseIf _strRequest = "BL_PrintMedicineReturnBalance" Then
                    ' The balance bill needs both the bill serial and the return serial; the
                    ' hidden field keeps the bill serial.
                    PrintMedicineReturnBalanceNew(Request("bmcSlno"), Request("mrcslno"))
                    hfbmcslno.Value = Request("bmcSlno")
                ElseIf _strRequest = "PH_PettyCash" Then
                    PrintPettyCash(Request("pccSlno"))
                ElseIf _strRequest = "BLNormal_PrintBill" Then
                    PrintNormalBill(Request("Bill_SLNO"))
                    hfbmcslno.Value = Request("Bill_SLNO")
                ElseIf _strRequest = "BLIns_PrintBill" Then
                    PrintInsBill(Request("Bill_SLNO"))
                    hfbmcslno.Value = Request("Bill_SLNO")
                ElseIf _strRequest = "BL_PrintSettledBill" Then
                    PrintSettledBill(Request("Bill_SLNO"))
                    hfbmcslno.Value = Request("Bill_SLNO")
                ElseIf _strRequest = "BLIns_PrintSettledBill" Then
                    PrintInsSettledBill(Request("Bill_SLNO"))
                    hfbmcslno.Value = Request("Bill_SLNO")
                ElseIf _strRequest = "PH_Prescription" Then
                    ' The prescription job hides the dot-matrix image before it prints.
                    imgDotMatrix.Visible = False
                    PrintPrescription(Request("Pt_No"), Request("Vsc_Slno"), Request("Do_Code"), Request("Dr_Slno"))
                ElseIf _strRequest = "BL_PrintTopBill" Then
                    PrintTopupBill(Request("Bill_SLNO"), Request("Type"))
                    hfbmcslno.Value = Request("Bill_SLNO")
                ElseIf _strRequest = "BL_PrintBillAPI" Then
                    ' The Session query value must equal the keyed SHA-256 hash of Bill_SLNO
                    ' followed directly by oucode. For Bill_SLNO 9101 and oucode O1 the hashed
                    ' text is 9101O1, so a hash made for 9102O1 is refused.
                    If _genfun.GetHMACSHA256(Request("Bill_SLNO").ToString + Request("oucode").ToString, "ElAPISession", True) = Request("Session").ToString Then
                        Dim _getUserDetails As DataTable
                        Dim _portalUserBLL As New PortalUserBLL

                        ' An API caller has no signed-in session, so the portal settings of the
                        ' given HoCode supply the user name and default portal user code that the
                        ' print job then reads from the session.
                        _getUserDetails = _portalUserBLL.GetPortalSettings(Request("HoCode"))
                        If (Not IsNothing(_getUserDetails)) AndAlso _getUserDetails.Rows.Count > 0 Then

                            Session("HoCode") = Request("HoCode")
                            ' Appending an empty string turns a DBNull column into an empty
                            ' string.
                            Session("UserName") = _getUserDetails.Rows(0)("USC_NAME") & ""
                            Session("UserCode") = _getUserDetails.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            ' With no portal settings row, the request is only logged and ends
                            ' with no output at all: no PDF and no error text.
                            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", PH_BL_PrintBillAPI: Portal User is not configured in portal settings", Nothing, "", "")
                            Exit Sub
                        End If
                    Else
                        ' A wrong hash writes the failure text to the response and stops before
                        ' any print.
                        Response.Write("Authentication failed")
                        _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", PH_BL_PrintBillAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                        Exit Sub
                    End If

                    PrintBill(Request("Bill_SLNO"))
                    hfbmcslno.Value = Request("Bill_SLNO")

                ElseIf _strRequest = "BL_PrintMedicineReturnAPI" Then
                    ' Unlike the bill API, the return API hashes the MRCSLNO value alone, without
                    ' an outlet code.
                    If _genfun.GetHMACSHA256(Request("MRCSLNO").ToString, "ElAPISession", True) = Request("Session").ToString Then
                        Dim _getUserDetails As DataTable
                        Dim _portalUserBLL As New PortalUserBLL

                        _getUserDetails = _portalUserBLL.GetPortalSettings(Request("HoCode"))
                        If (Not IsNothing(_getUserDetails)) AndAlso _getUserDetails.Rows.Count > 0 Then

                            Session("HoCode") = Request("HoCode")
                            Session("UserName") = _getUserDetails.Rows(0)("USC_NAME") & ""
                            Session("UserCode") = _getUserDetails.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", PH_BBL_PrintMedicineReturnAPI: Portal User is not configured in portal settings", Nothing, "", "")
                            Exit Sub
                        End If
                    Else
                        Response.Write("Authentication failed")
                        _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", PH_BL_PrintMedicineReturnAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                        Exit Sub
                    End If

                    PrintMedicineReturn(Request("MRCSLNO"))
                    hfbmcslno.Value = Request("MRCSLNO")

                End If
            End If
        Catch ex As Exception
            ' Any exception from loading or printing is logged with the raw URL and then
            ' swallowed, so the caller sees no error from this page.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
