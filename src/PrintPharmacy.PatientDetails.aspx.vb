Imports Cylaza.Mediware.PdfGenerator
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Drawing.Printing

Partial Public Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

#Region "OP Pharmacy"

    ''' <summary>
    ''' Fills the patient and doctor placeholders of the template text passed in by reference and
    ''' always returns True. Patient fields come from the PT_NO request value and doctor fields from
    ''' the Do_Code request value. The two parts run independently, so either can fill its
    ''' placeholders while the other leaves its own untouched. Each String.Replace changes every
    ''' occurrence of a placeholder, not just the first.
    ''' </summary>
    Private Function PatientDetails(ByRef _FileData As String) As Boolean

        Dim _patientBLL As PatientBLL = New PatientBLL()
        Dim _OpPatientDetails As DataTable = New DataTable
        Dim _RefDoctor As DataTable = New DataTable
        Dim _criteriaData As New Criteria

        Dim _bllDOCTOR As DoctorBLL
        Dim _doctor As DoctorDto
        Dim _BLAPP As AppointmentBLL
        Dim _Pdcode As String

        _doctor = New DoctorDto
        _bllDOCTOR = New DoctorBLL
        _BLAPP = New AppointmentBLL
        _Pdcode = ""

        If Len(Request("PT_NO")) > 0 Then
            ' Only the first returned row is used. With no PT_NO value or no matching row, every
            ' patient placeholder stays in the text as written.
            _OpPatientDetails = _patientBLL.GetPatientById(Request("Pt_No"), "", "", "", "")
            If _OpPatientDetails.Rows.Count > 0 Then
                _FileData = _FileData.Replace("[PatientID]", _OpPatientDetails.Rows(0)("PT_NO"))
                ' ProperCase capitalises each word, so "ABC DEF" becomes "Abc Def".
                _FileData = _FileData.Replace("[PatientName]", StrConv(_OpPatientDetails.Rows(0)("PTC_PTNAME"), VbStrConv.ProperCase))
                ' The comma is added only when both address parts are present. For example, "12
                ' Main St" and "Town" give "12 Main St,Town". If either part is DBNull, its
                ' ToString is empty, so only the other part appears, with no comma.
                If (IsDBNull(_OpPatientDetails.Rows(0)("PTC_LOADD1")) = False) And (IsDBNull(_OpPatientDetails.Rows(0)("PTC_LOADD2")) = False) Then
                    _FileData = _FileData.Replace("[Address1]", _OpPatientDetails.Rows(0)("PTC_LOADD1").ToString & "," & _OpPatientDetails.Rows(0)("PTC_LOADD2").ToString)
                Else
                    _FileData = _FileData.Replace("[Address1]", _OpPatientDetails.Rows(0)("PTC_LOADD1").ToString + _OpPatientDetails.Rows(0)("PTC_LOADD2").ToString)
                End If

                If (IsDBNull(_OpPatientDetails.Rows(0)("PTC_LOADD3")) = False) And (IsDBNull(_OpPatientDetails.Rows(0)("PTC_LOADD4")) = False) Then
                    _FileData = _FileData.Replace("[Address2]", _OpPatientDetails.Rows(0)("PTC_LOADD3").ToString & "," & _OpPatientDetails.Rows(0)("PTC_LOADD4").ToString)
                Else
                    _FileData = _FileData.Replace("[Address2]", _OpPatientDetails.Rows(0)("PTC_LOADD3").ToString + _OpPatientDetails.Rows(0)("PTC_LOADD4").ToString)
                End If

                _FileData = _FileData.Replace("[Sex]", GetGender(_OpPatientDetails.Rows(0)("PTC_SEX")))
                _FileData = _FileData.Replace("[Age]", _OpPatientDetails.Rows(0)("PtAge").ToString)
                Dim Dob As String
                If IsDBNull(_OpPatientDetails.Rows(0)("PTD_DOB")) Then
                    Dob = ""
                Else
                    ' The invariant culture keeps the day/month/year order whatever the server
                    ' culture is, so a birth date of 5 March 1990 prints as "05/03/1990". A DBNull
                    ' birth date prints as an empty string.
                    Dob = CDate(_OpPatientDetails.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If
                _FileData = _FileData.Replace("[DOB]", Dob)
                _FileData = _FileData.Replace("[Home]", _OpPatientDetails.Rows(0)("PTC_LOPHONE").ToString)
                _FileData = _FileData.Replace("[Work]", _OpPatientDetails.Rows(0)("PT_NO"))
                _FileData = _FileData.Replace("[Email]", _OpPatientDetails.Rows(0)("PTC_EMAIL").ToString)
                _FileData = _FileData.Replace("[Mobile]", _OpPatientDetails.Rows(0)("PTC_MOBILE").ToString)
                _FileData = _FileData.Replace("[Occupation]", _OpPatientDetails.Rows(0)("Occupation").ToString)
                _FileData = _FileData.Replace("[MStatus]", _OpPatientDetails.Rows(0)("MarritalStatus").ToString)
                _FileData = _FileData.Replace("[Religion]", _OpPatientDetails.Rows(0)("Religion").ToString)
                _FileData = _FileData.Replace("[Nationality]", _OpPatientDetails.Rows(0)("PTC_Nationality").ToString)
                _FileData = _FileData.Replace("[NextKin]", _OpPatientDetails.Rows(0)("NextOfKin").ToString)

                ' The relation gets a leading ", " only when a next-of-kin name is also present,
                ' so the two values read as one phrase. Otherwise the relation is inserted alone,
                ' or as an empty string.
                If (_OpPatientDetails.Rows(0)("NextOfKin").ToString <> "") And (_OpPatientDetails.Rows(0)("KinRelation").ToString <> "") Then
                    _FileData = _FileData.Replace("[Relation]", ", " & _OpPatientDetails.Rows(0)("KinRelation").ToString)
                Else
                    _FileData = _FileData.Replace("[Relation]", _OpPatientDetails.Rows(0)("KinRelation").ToString)
                End If

                _FileData = _FileData.Replace("[SourceOfInromation]", _OpPatientDetails.Rows(0)("SourceOfInformation").ToString)
                ' As with the birth date, a DBNull registration date gives an empty string instead
                ' of a formatted date.
                _FileData = _FileData.Replace("[RegDate]", If(IsDBNull(_OpPatientDetails.Rows(0)("PTD_DATE")), "", CDate(_OpPatientDetails.Rows(0)("PTD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)))
                _FileData = _FileData.Replace("[Age]", "")
                If IsDBNull(_OpPatientDetails.Rows(0)("PTD_DOB")) Then
                    Dob = ""
                Else
                    Dob = CDate(_OpPatientDetails.Rows(0)("PTD_DOB")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If
                ' The print timestamp uses a 12-hour clock with an AM/PM marker and is formatted
                ' with the invariant culture.
                _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
                _FileData = _FileData.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                _FileData = _FileData.Replace("[UserName]", StrConv(Session("UserName"), VbStrConv.ProperCase))
                _Pdcode = IIf(IsDBNull(_OpPatientDetails.Rows(0)("DO_CODE")), "", _OpPatientDetails.Rows(0)("DO_CODE")) 'from above patient detail query
                ' A DBNull referring doctor or hospital becomes a single space rather than an
                ' empty string.
                _FileData = _FileData.Replace("[refdoctor]", If(IsDBNull(_OpPatientDetails.Rows(0)("RefDoctor")) = True, " ", _OpPatientDetails.Rows(0)("RefDoctor")))
                _FileData = _FileData.Replace("[refhospital]", If(IsDBNull(_OpPatientDetails.Rows(0)("RefFrom")) = True, " ", _OpPatientDetails.Rows(0)("RefFrom")))
            End If
        End If

        ' The doctor is looked up by matching DoCode against the request value, and the first
        ' result is used.
        If Len(Request("Do_Code")) > 0 Then
            _criteriaData.Add("DoCode", "=", Request("Do_Code"), "")
            _doctor = _bllDOCTOR.Retrieve(_criteriaData)(0)

            _FileData = _FileData.Replace("[DoctorName]", _doctor.DocName.ToString)
            _FileData = _FileData.Replace("[DocQualification]", _doctor.DocQualification.ToString)
            _FileData = _FileData.Replace("[Speciality]", _doctor.Speciality.ToString)
            ' The department name is proper-cased and prefixed, so "CARDIOLOGY" becomes
            ' "Department of Cardiology".
            _FileData = _FileData.Replace("[Department]", "Department of " & StrConv(_doctor.DepartmentName.ToString, VbStrConv.ProperCase))
            ' This request value goes straight into the markup, so it is HTML-encoded first.
            _FileData = _FileData.Replace("[DoCode]", HttpUtility.HtmlEncode(Request("Do_Code")))
            _FileData = _FileData.Replace("[REGISTRATION]", _doctor.DocRegNo.ToString)

        End If
        Return True
    End Function


    ''' <summary>
    ''' Maps the one-letter codes M, F, T and O to words. Any other code, including an empty one,
    ''' gives "Other".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function
#End Region


End Class
