''' <summary>
''' Checks the prescription print for a patient visit, reading the HTML that the page put into
''' PrintAreaDiv. Two fixed visit queries are used, differing in visit, doctor and prescription
''' numbers, and the tests compare what each one prints. Other tests vary the query parameters to
''' cover an unknown prescription and a code that needs escaping. One test changes hospital naming
''' flags in the database and puts them back in a Finally block.
''' </summary>
Public Class PrescriptionTests

    ''' <summary>
    ''' Both queries also pass DoCode, the signing doctor code that the page prints as text.
    ''' </summary>
    Private Const Visit1 As String = "ReqType=PH_Prescription&Pt_No=P1&Vsc_Slno=V1&Do_Code=D1&Dr_Slno=7001&DoCode=D1"
    Private Const Visit2 As String = "ReqType=PH_Prescription&Pt_No=P1&Vsc_Slno=V2&Do_Code=D2&Dr_Slno=7002&DoCode=D2"

    <Fact>
    Public Sub PrescriptionShowsPatientDoctorMedicinesAllergiesAdviceAndReview()
        Dim area As String = Site.PrintArea(New Site().Page(Visit1))
        ' ">42<" is bounded by tag ends, so it only matches an element whose whole text is 42.
        For Each expected In {"City Care Hospital", "John Mathew", "Male", "06/05/1984", "98470 12345", "Dr. Priya Nair", "MBBS, MD",
                              "Department of General Medicine", "Internal Medicine", "15/12/2026 09:30:00 AM", "Emergency: 555-0911",
                              "Crocin", "(Paracetamol)", "500 mg", "1-0-1", "5 Days", "Mox", "1-1-1", "7 Days", ">42<",
                              "Allergic to", "Penicillin G (Penicillin)", "Dust", "Drink plenty of water", "Review On 22/12/2026 Token 14"}
            Assert.Contains(expected, area)
        Next
    End Sub

    <Fact>
    Public Sub SignedConsultationShowsOnlyARealSignatureImage()
        ' Only Visit1 carries a PNG data URI signature; Visit2 must show the doctor's name and no
        ' img tag at all.
        Assert.Contains("<img src='data:image/png;base64,iVBORw0KGgo", Site.PrintArea(New Site().Page(Visit1)))
        Dim unsigned As String = Site.PrintArea(New Site().Page(Visit2))
        Assert.Contains("Dr. Arun Rao", unsigned)
        Assert.DoesNotContain("<img", unsigned)
    End Sub

    <Fact>
    Public Sub SigningDoctorCodeIsShownAsText()
        ' R%26D decodes to R&D, which must come back HTML-encoded inside its own div.
        Dim area As String = Site.PrintArea(New Site().Page("ReqType=PH_Prescription&Pt_No=P1&Vsc_Slno=V1&Do_Code=D1&Dr_Slno=7001&DoCode=R%26D"))
        Assert.Contains("<div>R&amp;D</div>", area)
    End Sub

    <Fact>
    Public Sub MemberIdFallsBackToThePolicyNumber()
        Assert.Contains("Member ID: MEM-555", Site.PrintArea(New Site().Page(Visit1)))
        Assert.Contains("Member ID: POL-9", Site.PrintArea(New Site().Page(Visit2)))
    End Sub

    <Fact>
    Public Sub UnknownPrescriptionLeavesTheMedicineTableOut()
        ' Dr_Slno 9999 matches no prescription: the patient header still renders, but the medicine
        ' rows and the Total Qty line are left out.
        Dim area As String = Site.PrintArea(New Site().Page("ReqType=PH_Prescription&Pt_No=P1&Vsc_Slno=V1&Do_Code=D1&Dr_Slno=9999&DoCode=D1"))
        Assert.Contains("John Mathew", area)
        Assert.DoesNotContain("Crocin", area)
        Assert.DoesNotContain("Total Qty", area)
    End Sub

    <Fact>
    Public Sub HospitalSettingsChooseHowMedicinesAreNamed()
        ' Finally clears both flags even when an assertion fails, so later tests see the default
        ' naming.
        Try
            Site.Query("UPDATE hospital SET hsc_checkmedgen = true WHERE hoc_code = 'H1'")
            ' With hsc_checkmedgen set, the generic name comes first and the brand follows in
            ' parentheses in its own EMRPrescBrand label.
            Assert.Contains("Paracetamol</label><label class='EMRPrescBrand'> (Crocin)", Site.PrintArea(New Site().Page(Visit1)))
            ' Setting hsc_genericnameonly as well drops brand names entirely.
            Site.Query("UPDATE hospital SET hsc_genericnameonly = true WHERE hoc_code = 'H1'")
            Dim genericOnly As String = Site.PrintArea(New Site().Page(Visit1))
            Assert.Contains("Amoxicillin", genericOnly)
            Assert.DoesNotContain("Mox", genericOnly)
        Finally
            Site.Query("UPDATE hospital SET hsc_checkmedgen = false, hsc_genericnameonly = false WHERE hoc_code = 'H1'")
        End Try
    End Sub
End Class
