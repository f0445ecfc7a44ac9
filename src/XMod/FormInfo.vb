' Holds one form's settings as plain auto-properties with no validation or logic, plus a bit-flag
' enum of per-user permissions.
Namespace XMod
	Public Class FormInfo
		Public Property FormId() As Integer
        Public Property FormName() As String
        Public Property PortalId() As Integer
        Public Property Content() As String
        Public Property ApprovalRequired() As Boolean
        Public Property ApprovalRoles() As String
        Public Property AutoApproveRoles() As String
        Public Property AddUserPermissions() As Integer
        Public Property FormKey() As String
        Public Property MaxRecordsPerUser() As Integer
        Public Property ManagerId() As Integer

        ''' <summary>
        ''' Each value is a separate bit, so values combine with Or: PreApproveEdit Or
        ''' PostApproveDelete = 9, and 9 And PostApproveEdit = 0.
        ''' </summary>
        Public Enum AddUserPermission
            PreApproveEdit = 1
            PreApproveDelete = 2
            PostApproveEdit = 4
            PostApproveDelete = 8
            ResetApprovalOnEdit = 16
        End Enum
	End Class
End Namespace
