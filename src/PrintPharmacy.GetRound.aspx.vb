' Rounds a pharmacy bill amount to the unit and rounding type configured for the session's
' pharmacy code and counter.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Reflection
Imports Cylaza.Mediware.PdfGenerator

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rounds a bill amount using the counter's PHC_RNDTYPE and PHN_ROUND settings; errors are
    ''' logged and the amount comes back unrounded.
    ''' </summary>
    Private Function GetRound(ByVal r_amount As String) As String
        Dim final_amt As String
        Try
            Dim objpharmacy As New PharmacyBLL
            Dim dtround As New Data.DataTable
            Dim strphaccode, strphcounter As String
            ' If either session value is missing, ToString throws, and the Catch returns the
            ' amount unchanged.
            strphaccode = Session("PHCode").ToString
            strphcounter = Session("PHCounter").ToString

            dtround = objpharmacy.GetPharmacyRoudingDetails(strphcounter, Session("HoCode"), strphaccode)
            ' With no settings row, the amount is returned as passed, without the cent rounding
            ' below.
            If dtround.Rows.Count > 0 Then
                Dim round_type = dtround.Rows(0)("PHC_RNDTYPE").ToString
                Dim r_unit As Double = Convert.ToDouble(dtround.Rows(0)("PHN_ROUND").ToString)
                Dim tmp_round_factor As Decimal = 0.00

                ' Raises the amount to whole cents first, so 12.341 becomes 12.35.
                r_amount = Math.Ceiling(r_amount * 100) / 100

                ' PHN_ROUND holds the unit in cents, so 50 becomes 0.50.
                r_unit = r_unit * 0.01
                If r_amount = 0 Or r_unit = 0 Then
                    Return r_amount
                End If

                ' Gives the part beyond the last whole unit, so 12.35 Mod 0.50 gives 0.35, which
                ' is then cut to two decimals.
                tmp_round_factor = r_amount Mod r_unit

                tmp_round_factor = Math.Round(tmp_round_factor, 2)

                Select Case round_type
                    ' Rounds to the nearest unit. A remainder below half a unit rounds down;
                    ' otherwise it rounds up, so 12.35 becomes 12.50.
                    Case "N"
                        If Convert.ToDouble(tmp_round_factor) < (r_unit / 2) Then
                            r_amount -= Convert.ToDouble(tmp_round_factor)
                        Else
                            r_amount += r_unit - Convert.ToDouble(tmp_round_factor)
                        End If
                    ' Raises the amount to the next unit unless it is already exact, so 12.35
                    ' becomes 12.50.
                    Case "F"
                        If tmp_round_factor <> 0 Then
                            r_amount = r_amount + (r_unit - Convert.ToDouble(tmp_round_factor))
                        End If
                    ' Drops the remainder, so 12.35 becomes 12.00.
                    Case "B"
                        If Convert.ToDouble(tmp_round_factor) <> r_unit Then
                            r_amount = r_amount - Convert.ToDouble(tmp_round_factor)
                        End If
                End Select
            End If
            ' Any other round type returns the cent-rounded amount unchanged.
            final_amt = r_amount
            Return final_amt
        Catch ex As Exception
            ' Log Start
            _genfun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Current.Request.RawUrl, ex)
            ' Log End
            Return r_amount
        End Try
    End Function

End Class
