Namespace Cylaza.Mediware.CAS.Domain

    Public Class MenuBLL
        ''' <summary>The rights (CMENU_UNIQUEID) of user userCode in module moduleCode of type menuType; menuCode, when given, keeps that one.</summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleCode As String, ByVal menuType As String, ByVal menuCode As String) As DataTable
            Return GetTable("SELECT m.cmenu_uniqueid FROM user_menu m JOIN app_user u ON u.usc_code = m.usc_code" &
                            " WHERE u.usc_code = @p0 AND m.module_code = @p1 AND m.menu_type = @p2 AND (@p3 = '' OR m.cmenu_uniqueid = @p3)",
                            userCode, moduleCode, menuType, menuCode)
        End Function
    End Class

End Namespace
