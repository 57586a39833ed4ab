Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MedicineReturnBLL
        Public Function GetMedicineReturnDetailsForPrint(ByVal mrcSlno As String, ByVal lowerCase As String) As DataTable
            Throw New NotImplementedException("issue 7")
        End Function
        Public Function GetPatientType(ByVal ptNo As String, ByVal hoCode As String) As String
            Throw New NotImplementedException("issue 7")
        End Function
        Public Function GetPrintCount(ByVal mrcSlno As String) As Integer
            Throw New NotImplementedException("issue 7")
        End Function
        Public Sub UpdateBillForPrint(ByVal mrcSlno As String, ByVal printCount As Integer)
            Throw New NotImplementedException("issue 7")
        End Sub
        Public Function GetMedicineReturnBalanceDetails(ByVal bmcSlno As String, ByVal mrcSlno As String, ByVal lowerCase As String) As DataTable
            Throw New NotImplementedException("issue 8")
        End Function
    End Class

End Namespace
