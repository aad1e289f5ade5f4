' Stand-in for the SuperPro USB key and its licence server (a device): no key is ever found.
' Initialize and Read never return -1 (found / read) and hand back a message saying so.
Namespace Superpro.WelreRen

    Public Class WelreRen

        Private Const NoKeyMessage As String = "SuperProキーが見つかりません。"

        Public Property SP_SUBLICENSEADDRESS As String = ""
        Public Property SP_Protocol As Int16
        Public Property SP_ServerName As Int16
        Public Property SP_IPAddress As String = ""

        Public Function Initialize(ByRef strMessage As String) As Integer
            strMessage = NoKeyMessage
            Return 0
        End Function

        Public Function Read(ByRef strMessage As String, ByVal intAddress As Integer, ByRef strData As String) As Integer
            strMessage = NoKeyMessage
            Return 0
        End Function

        Public Sub ReleaseLicense(ByRef strMessage As String)
        End Sub

    End Class

End Namespace
