' Stand-in for the DotNetNuke host, which no package registry here serves. It holds only the
' members that ObneVio calls: portal roles kept in memory, users, the current user's roles read
' from Thread.CurrentPrincipal, and the base class of a module's user control.
Imports System.Threading

Namespace DotNetNuke.Security.Roles

    Public Class RoleInfo
        Public Property RoleID As Integer
        Public Property RoleName As String
        Public Property PortalID As Integer
    End Class

    Public Class RoleController
        Private Shared ReadOnly _Roles As New ArrayList

        ' Keeps the role, as an administrator adding it to its portal would, and returns its new id.
        Public Function AddRole(ByVal objRoleInfo As RoleInfo) As Integer
            SyncLock _Roles
                objRoleInfo.RoleID = _Roles.Count + 1
                _Roles.Add(objRoleInfo)
            End SyncLock
            Return objRoleInfo.RoleID
        End Function

        Public Function GetPortalRoles(ByVal PortalId As Integer) As ArrayList
            Dim portalRoles As New ArrayList
            SyncLock _Roles
                For Each role As RoleInfo In _Roles
                    If role.PortalID = PortalId Then portalRoles.Add(role)
                Next
            End SyncLock
            Return portalRoles
        End Function

        Public Function GetRole(ByVal RoleId As Integer, ByVal PortalId As Integer) As RoleInfo
            For Each role As RoleInfo In GetPortalRoles(PortalId)
                If role.RoleID = RoleId Then Return role
            Next
            Return Nothing
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Entities.Users

    Public Class UserInfo
        Public Property UserID As Integer
        Public Property PortalID As Integer
    End Class

    Public Class UserController
        Public Shared Function GetUser(ByVal PortalId As Integer, ByVal UserId As Integer, ByVal IsHydrated As Boolean) As UserInfo
            Return New UserInfo With {.UserID = UserId, .PortalID = PortalId}
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Security

    Public Class PortalSecurity
        Public Shared Function IsInRole(ByVal Role As String) As Boolean
            Return Thread.CurrentPrincipal IsNot Nothing AndAlso Thread.CurrentPrincipal.IsInRole(Role)
        End Function

        ' Roles is a ";"-separated list of role names.
        Public Shared Function IsInRoles(ByVal Roles As String) As Boolean
            For Each role As String In Roles.Split(";"c)
                If role.Length > 0 AndAlso IsInRole(role) Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace

Namespace DotNetNuke.Entities.Modules

    Public Class PortalModuleBase
        Inherits System.Web.UI.UserControl
    End Class

End Namespace
