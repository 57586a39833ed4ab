Namespace Cylaza.Mediware.CAS.Domain

    Public Class PortalUserBLL
        ''' <summary>The default portal user (PSC_DEFPORTALUSCODE, USC_NAME) of hospital hoCode.</summary>
        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            ' The inner join drops a settings row whose default user code has no matching app_user
            ' row, so the table then comes back empty rather than with a blank name.
            Return GetTable("SELECT s.psc_defportaluscode, u.usc_name FROM portal_settings s" &
                            " JOIN app_user u ON u.usc_code = s.psc_defportaluscode WHERE s.hoc_code = @p0", hoCode)
        End Function
    End Class

End Namespace
