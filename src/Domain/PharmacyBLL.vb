Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class PharmacyBLL
        Public Function GetParamDetails(ByVal hoCode As String, ByVal phCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function PB_BilledDetails(ByVal billSlno As String, Optional ByVal printInAsc As Boolean = False, Optional ByVal returnItemInfo As Boolean = False, Optional ByVal lowerCase As String = "") As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function GetBilledPrescDetails(ByVal billSlno As String, ByVal itemCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function GetDrugLICNo(ByVal phCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function GetMedRequestDetails(ByVal billSlno As String, ByVal ptNo As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function GetPaymentModewiseAmount(ByVal billSlno As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function GetPrintCount(ByVal billSlno As String) As Integer
            Throw New NotImplementedException("issue 3")
        End Function
        Public Sub UpdateBillForPrint(ByVal billSlno As String, ByVal printCount As Integer)
            Throw New NotImplementedException("issue 3")
        End Sub
        Public Function GetTopupDetailPrint(ByVal billSlno As String, ByVal mode As String) As DataTable
            Throw New NotImplementedException("issue 4")
        End Function
        Public Function GetPharmacyRoudingDetails(ByVal phCounter As String, ByVal hoCode As String, ByVal phCode As String) As DataTable
            Throw New NotImplementedException("issue 8")
        End Function
        Public Function GetMedicinePrescriptionDetails(ByVal drSlno As String) As DataTable
            Throw New NotImplementedException("issue 9")
        End Function
        Public Function GetAllergeticMedicineDetails(ByVal ptNo As String) As DataTable
            Throw New NotImplementedException("issue 9")
        End Function
        Public Function GetOtherAdvices(ByVal vscSlno As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
