' Fills in the "g2" settings, reads license values from the registry for the server source, and
' writes dongle values to the registry in a test case. Superpro_Get repeats the base dongle read.
' When the dongle was opened with SP_ServerName 3 or higher, it also stores the decoded values
' under HKLM. Server_Get reads the same value names from a key under HKCU\Software\VB and VBA
' Program Settings. File_Check always passes, so InitaInitialize goes on to the intPro 1 read.
Imports FenleTra
Imports Microsoft.Win32

Public Class NorsaVik_G2
    Inherits NorsaVik

    ''' <summary>
    ''' project_id and Registry_Name are joined with no separator to form the registry key name, for
    ''' example "g2" &amp; Registry_Name &amp; "\protect".
    ''' </summary>
    Public Property project_id As String
    Public Property Registry_Name As String
    Public Property Protection_Version As Int16
    Public Property Protection_Mode As Int16
    Public Property Protection_Kubu As Int16
    Public Property Protection_Use_Rights As Boolean
    Public Property User_Classification As String
    Public Property User_Code As Integer
    Public Property User_Name As String

    ''' <summary>
    ''' The sublicense address "36" is copied into welreren by Hard_Check on its first dongle
    ''' attempt.
    ''' </summary>
    Public Sub New()
        project_id = "g2"
        SUBLICENSEADDRESS = "36"
    End Sub
    ''' <summary>
    ''' Decodes the dongle data exactly as the base version does, then optionally mirrors it into
    ''' the registry.
    ''' </summary>
    Public Overrides Function Superpro_Get(intPro As Integer, ByRef strMessage As String) As Boolean
        Dim intProNo As Integer
        Dim strData As String = ""
        strMessage = ""
        Dim strUserID As String = ""
        Try
            For intAdress As Int16 = 0 To 2
                If intPro = -1 Then
                    intProNo = intAdress * 16 + (intAdress + 12)
                Else
                    intProNo = (intAdress + 1) * 16 + intPro
                End If
                ' A failed read returns False at once. Values decoded before the failure are not
                ' written.
                If welreren.Read(strMessage, intProNo, strData) = -1 Then
                    strData = "0000" & strData
                    strUserID = strUserID & strData.Substring(strData.Length - 4)
                Else
                    Return False
                End If
            Next
            strMessage = ""
            Select Case intPro
                Case 0 '保護コード
                    Protection_Code = CLng("&H" & Mid(strUserID, 1, 6))
                    Encryption_key0 = Mid(strUserID, 7, 2)
                    Encryption_key1 = Mid(strUserID, 9, 2)
                    Encryption_key2 = Mid(strUserID, 11, 2)
                Case 1
                    User_ID = CLng("&H" & Mid(strUserID, 1, 6))
                    User_Password = CLng("&H" & Mid(strUserID, 7, 6))
                Case -1 'テスト用

            End Select

            ' Within InitaInitialize, Hard_Check leaves this at 3 or more only when the dongle was
            ' found on its server-definition-file attempt.
            If welreren.SP_ServerName >= 3 Then '上書きテスト用
                Select Case intPro
                    Case -1
                    Case 0
                        ' Integers are written as decimal strings, which matches the decimal CLng
                        ' parsing in Server_Get.
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\" & project_id & Registry_Name & "\protect", "pro_code", Protection_Code.ToString())
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\" & project_id & Registry_Name & "\protect", "encryption_key0", Encryption_key0)
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\" & project_id & Registry_Name & "\protect", "encryption_key1", Encryption_key1)
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\" & project_id & Registry_Name & "\protect", "encryption_key2", Encryption_key2)
                    Case 1
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\" & project_id & Registry_Name & "\protect", "user_id", User_ID.ToString())
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\" & project_id & Registry_Name & "\protect", "user_pass", User_Password.ToString())
                End Select
            End If
        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Missing or non-numeric codes leave the previous numeric value unchanged. The keys, by
    ''' contrast, are assigned whatever GetValue returns, including Nothing.
    ''' </summary>
    Public Overrides Function Server_Get(intPro As Integer, ByRef strMessage As String) As Boolean
        Dim strRet As String
        strMessage = ""
        Try
            Select Case intPro
                Case 0
                    ' GetValue returns Nothing when the key or value is absent, so IsNumeric fails
                    ' and Protection_Code keeps its current value.
                    strRet = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "pro_code", Nothing)
                    If IsNumeric(strRet) Then
                        Protection_Code = CLng(strRet)
                    End If
                    strRet = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "encryption_key0", Nothing)
                    Encryption_key0 = strRet
                    strRet = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "encryption_key1", Nothing)
                    Encryption_key1 = strRet
                    strRet = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "encryption_key2", Nothing)
                    Encryption_key2 = strRet
                Case 1
                    strRet = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "user_id", Nothing)
                    If IsNumeric(strRet) Then
                        User_ID = CLng(strRet)
                    End If
                    strRet = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "user_pass", Nothing)
                    If IsNumeric(strRet) Then
                        User_Password = CLng(strRet)
                    End If
                Case -1 'テスト用

            End Select
        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Always passes, so the second getter call in InitaInitialize always runs.
    ''' </summary>
    Public Overrides Function File_Check(ByRef strMessage As String) As Boolean
        Return True
    End Function
End Class
