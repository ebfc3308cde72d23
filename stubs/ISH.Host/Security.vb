' Stand-in for the host's sign-in and rights service (Secure.Interface, ISHPlugIn, SecLevels): a
' plain stand-in holding a current user, a group level and the read rights that the example or a
' test sets. Rights that are not set are refused.

Public Enum SecLevels
    ChefFacharzt = 100
End Enum

Namespace Secure.Interface
    Public Class User
        Public Property ID As Integer
        Public Property PNR As String = String.Empty
    End Class

    Public Class SecPolicy
        Public Property AllowRead As Boolean
        Public Property GroupLevel As Integer
    End Class

    Public Interface ISecurityProvider
        ReadOnly Property CurrentUser As User
        Function GetInheritedSecPolicy(name As String) As SecPolicy
        Function GetInheritedSecPolicyProjectDependend(name As String, key As String) As SecPolicy
        Function IsHidAssignedSQL(tableAlias As String) As String
    End Interface

    Public Class SecurityProvider
        Implements ISecurityProvider
        Public Property CurrentUser As New User Implements ISecurityProvider.CurrentUser
        Public Property GroupLevel As Integer = 1000
        ''' <summary>Read rights by module name, or by "module/key" for one property.</summary>
        Public ReadOnly Property ReadRights As New Dictionary(Of String, Boolean)

        Public Function GetInheritedSecPolicy(name As String) As SecPolicy Implements ISecurityProvider.GetInheritedSecPolicy
            Return New SecPolicy With {.AllowRead = ReadRights.ContainsKey(name) AndAlso ReadRights(name), .GroupLevel = GroupLevel}
        End Function

        ''' <summary>A key's own right wins; without one the module's right applies.</summary>
        Public Function GetInheritedSecPolicyProjectDependend(name As String, key As String) As SecPolicy Implements ISecurityProvider.GetInheritedSecPolicyProjectDependend
            If Not ReadRights.ContainsKey(name & "/" & key) Then Return GetInheritedSecPolicy(name)
            Return New SecPolicy With {.AllowRead = ReadRights(name & "/" & key), .GroupLevel = GroupLevel}
        End Function

        Public Function IsHidAssignedSQL(tableAlias As String) As String Implements ISecurityProvider.IsHidAssignedSQL
            Return $"{tableAlias}.hid in (select hid from HID_ASSIGNED)"
        End Function
    End Class
End Namespace

Namespace ISHPlugIn
    Public Class LROOESecurityPolicy
        Inherits Secure.Interface.SecPolicy
    End Class

    ''' <summary>Answers from the host's security provider.</summary>
    Public Class LROOESecurityProvider
        Public Shared Function GetInheritedSecPolicy(name As String) As LROOESecurityPolicy
            Dim policy = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy(name)
            Return New LROOESecurityPolicy With {.AllowRead = policy.AllowRead, .GroupLevel = policy.GroupLevel}
        End Function
    End Class
End Namespace
