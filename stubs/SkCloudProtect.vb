' Stand-in for the cloud licence service (a licence server): it always refuses.
Namespace FenleTra.CloudLicense

    Public Class SkCloudProtect

        Private Const RefusedMessage As String = "クラウドライセンスサーバーに接続できません。"

        Public Property project_id As String
        Public Property Registry_Name As String
        Public Property TestMode As Boolean
        Public Property Protect_Version As Short
        Public Property Encryption_key As String

        Public Function GetKokyukeyForCloudLicense() As String
            Return ""
        End Function

        Public Function GetProtectInfo(ByVal strKoyukey As String, ByRef info As ServiceReference_Cloud.ProtectInfo, ByVal blnCheck As Boolean) As Boolean
            info = New ServiceReference_Cloud.ProtectInfo With {.ErrorMessage = RefusedMessage}
            Return False
        End Function

        Public Function NewUserToroku() As Boolean
            Return False
        End Function

        Public Function SaveKoyukeyForCloudLicense() As Boolean
            Return False
        End Function

        Public Function CloudLicense_ReleaceLicense() As Boolean
            Return False
        End Function

        Public Function Hard_CloudLicense_Check(ByRef strMessage As String) As Boolean
            strMessage = RefusedMessage
            Return False
        End Function

    End Class

End Namespace

Namespace FenleTra.CloudLicense.ServiceReference_Cloud

    Public Class ProtectInfo
        Public Property ErrorMessage As String
        Public Property ProtectionMode As Integer
        Public Property MaxLicenseCount As Integer
        Public Property ProtectID As Integer
        Public Property UserID As Integer
        Public Property UserPassword As Integer
    End Class

End Namespace
