Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Web.UI

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns True when the bytes decode into an image that System.Drawing can load. The decoded
    ''' image is disposed straight away, so the check keeps nothing.
    ''' </summary>
    Public Shared Function IsValidImage(ByVal bytes As Byte()) As Boolean
        Dim objGenFunction As GenFunction = New GenFunction()
        Try
            Using MemoryStream As New MemoryStream(bytes)
                ' Non-image bytes make Image.FromStream throw ArgumentException; null bytes throw
                ' ArgumentNullException, also caught. Other exceptions reach the caller.
                Image.FromStream(MemoryStream).Dispose()
            End Using
        Catch ex As ArgumentException
            ' Logs the method name, exception message and source before the bytes are reported as
            ' not an image.
            objGenFunction.AddToLogFile("Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        End Try
        ' Reached only when decoding finished without an exception.
        Return True
    End Function
End Class
