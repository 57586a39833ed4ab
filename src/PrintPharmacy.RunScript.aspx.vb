Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Windows
Imports System.Web.UI
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.File
Imports System.Math
Imports System.Drawing

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

#Region "READY SCRIPT"
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        Try
            If addScriptTag Then
                ' Defers the script until the DOM is ready; $ must exist on the client first.
                Script = "$(document).ready(function() {   " & Script & "});"
            End If
            ' The key mixes the time to the second with Rnd, so calls within one second still
            ' differ; a repeated key and type would be dropped. True adds the script tags. The page
            ' holds no ScriptManager, so the script goes through the page's own ClientScript.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class
