' Detects which license source is present, then loads a protection code, three encryption keys, a
' user ID and a user password from it. InitaInitialize calls Hard_Check first, which sets
' Protection_Type. It then calls the matching getter with intPro 0, then File_Check, then the
' getter again with intPro 1. The shared welreren object is configured by Hard_Check and read by
' Superpro_Get. The results are left in this object's public properties. Subclasses supply
' Server_Get and may override the other getters, File_Check and the cloud hooks.
Imports FenleTra

Public MustInherit Class NorsaVik

    Public Property Protection_Program As String = ""
    ''' <summary>
    ''' Protection_Code and the three Encryption_key values are filled by the intPro 0 read. User_ID
    ''' and User_Password are filled by the intPro 1 read.
    ''' </summary>
    Public Property Protection_Code As Integer
    Public Property Encryption_key0 As String
    Public Property Encryption_key1 As String
    Public Property Encryption_key2 As String
    Public Property User_ID As Integer
    Public Property User_Password As Integer

    ''' <summary>
    ''' None means no source has been detected yet. Hard_Check probes only while the value is None,
    ''' so a value set beforehand skips detection entirely.
    ''' </summary>
    Public Property Protection_Type As Hard_Type = Hard_Type.None

    ''' <summary>
    ''' Shared by Hard_Check, which sets its connection options and initializes it, by Superpro_Get,
    ''' which reads from it, and by the release calls.
    ''' </summary>
    Public welreren As New Superpro.WelreRen.WelreRen
    Public Property SUBLICENSEADDRESS As String = ""
    Public Property Protocol As Int16 = 0 'プロトコル指定(0:プロトコル指定をしない,1:TCP 2:SPX 3:UDP 4:NetBios)
    Public Property SP_ServerName As Int16 = 0 '接続先指定(0:指定をしない,1:ローカルマシンのみ,2:サーバー定義ファイルの通り,3:クライアントみずからサーバーを捜す
    Public Property IPAddress As String = "" '自分のIPAddressを設定する
    ''' <summary>
    ''' Called with intPro 0 for the code and keys, then 1 for the user ID and password. It returns
    ''' False and fills strMessage on failure.
    ''' </summary>
    Public MustOverride Function Server_Get(intPro As Integer, ByRef strMessage As String) As Boolean
    ''' <summary>
    ''' Order matters: code and keys are loaded before File_Check, and the user data only after it
    ''' passes. Any failure on the Superpro or Cloud path releases that license before returning
    ''' False. The Server path releases nothing.
    ''' </summary>
    Public Function InitaInitialize(ByRef strMessage As String) As Boolean
        Try
            If Hard_Check(strMessage) = False Then
                Return False
            End If
            strMessage = ""
            ' There is no Case Else, so a detected type other than these three returns True
            ' without loading anything.
            Select Case Protection_Type
                Case Hard_Type.Superpro
                    If Superpro_Get(0, strMessage) Then
                        If File_Check(strMessage) Then
                            If Superpro_Get(1, strMessage) = False Then
                                welreren.ReleaseLicense("")
                                Return False
                            End If
                        Else
                            welreren.ReleaseLicense("")
                            Return False
                        End If
                    Else
                        welreren.ReleaseLicense("")
                        Return False
                    End If
                Case Hard_Type.Server
                    If Server_Get(0, strMessage) Then
                        If File_Check(strMessage) Then
                            If Server_Get(1, strMessage) = False Then
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Case Hard_Type.Cloud
                    If CloudLicense_Get(0, strMessage) Then
                        If File_Check(strMessage) Then
                            If CloudLicense_Get(1, strMessage) = False Then
                                CloudLicenseRelease("")
                                Return False
                            End If
                        Else
                            CloudLicenseRelease("")
                            Return False
                        End If
                    Else
                        CloudLicenseRelease("")
                        Return False
                    End If
            End Select

            Return True
        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Tries each source in turn and stops at the first success. On failure, strMessage holds the
    ''' text from the last attempt, since each attempt clears it first.
    ''' </summary>
    Public Overridable Function Hard_Check(ByRef strMessage As String) As Boolean
        If Protection_Type = Hard_Type.None Then 'ハードタイプの初期化
            Try
                strMessage = ""
                ' A configured value of 3 selects the server source directly, without touching
                ' welreren.
                If SP_ServerName = 3 Then 'サーバー定義ファイルから検索
                    Protection_Type = Hard_Type.Server
                End If
            Catch ex As Exception
                strMessage = ex.Message
            End Try

        End If
        If Protection_Type = Hard_Type.None Then 'ローカルと指定サブライセンス
            Try
                strMessage = ""
                welreren.SP_SUBLICENSEADDRESS = SUBLICENSEADDRESS
                If Protocol > 0 Then
                    welreren.SP_Protocol = Protocol
                End If
                ' This is overwritten just below unless the value is 2. The first dongle attempt
                ' therefore uses 0 or 2 only.
                welreren.SP_ServerName = SP_ServerName
                If IPAddress.Length > 0 Then
                    welreren.SP_IPAddress = IPAddress
                End If
                If SP_ServerName <> 2 Then
                    welreren.SP_ServerName = 0
                End If
                ' Initialize reports success with -1.
                If welreren.Initialize(strMessage) = -1 Then
                    Protection_Type = Hard_Type.Superpro
                End If
            Catch ex As Exception
                strMessage = ex.Message
            End Try
        End If
        If Protection_Type = Hard_Type.None Then 'サーバー定義ファイル
            Try
                strMessage = ""
                ' Second attempt: search using the server definition file.
                welreren.SP_ServerName = 3
                If welreren.Initialize(strMessage) = -1 Then
                    Protection_Type = Hard_Type.Superpro
                End If
            Catch ex As Exception
                strMessage = ex.Message
            End Try
        End If
        If Protection_Type = Hard_Type.None Then 'すべてのライセンス
            Try
                strMessage = ""
                ' Last attempt with -1, across all licenses. After it, welreren.SP_ServerName
                ' stays at -1 if nothing was found.
                welreren.SP_ServerName = -1
                If welreren.Initialize(strMessage) = -1 Then
                    Protection_Type = Hard_Type.Superpro
                End If
            Catch ex As Exception
                strMessage = ex.Message
            End Try
        End If
        If Protection_Type = Hard_Type.None Then
            Hard_Check = False
        Else
            Return True
        End If
    End Function

    Public Overridable Function Superpro_Get(intPro As Integer, ByRef strMessage As String) As Boolean
        Dim intProNo As Integer
        Dim strData As String = ""
        strMessage = ""
        Dim strUserID As String = ""
        Try
            ' Three 16-bit reads make up one 12-hex-digit string. For intPro 0, the addresses are
            ' 16, 32 and 48; for 1, they are 17, 33 and 49; for -1, they are 12, 29 and 46.
            For intAdress As Int16 = 0 To 2
                If intPro = -1 Then
                    intProNo = intAdress * 16 + (intAdress + 12)
                Else
                    intProNo = (intAdress + 1) * 16 + intPro
                End If
                If welreren.Read(strMessage, intProNo, strData) = -1 Then
                    ' Left-pads each read to exactly four hex digits, so "1A" becomes "001A".
                    strData = "0000" & strData
                    strUserID = strUserID & strData.Substring(strData.Length - 4)
                Else
                    Return False
                End If
            Next
            strMessage = ""
            Select Case intPro
                Case 0 '保護コード
                    ' With "00012A3B4C5D", Protection_Code becomes &H00012A = 298, and the keys
                    ' become "3B", "4C" and "5D".
                    Protection_Code = CLng("&H" & Mid(strUserID, 1, 6))
                    Encryption_key0 = Mid(strUserID, 7, 2)
                    Encryption_key1 = Mid(strUserID, 9, 2)
                    Encryption_key2 = Mid(strUserID, 11, 2)
                Case 1
                    User_ID = CLng("&H" & Mid(strUserID, 1, 6))
                    User_Password = CLng("&H" & Mid(strUserID, 7, 6))
                ' Reads the test addresses but stores nothing.
                Case -1 'テスト用

            End Select
        Catch ex As Exception
            strMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The release message is discarded. The result is False only if ReleaseLicense throws.
    ''' </summary>
    Public Function Superpro_ReleaseLicense() As Boolean
        Try
            Dim strMessage As String = ""
            welreren.ReleaseLicense(strMessage)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' In this base class, the cloud getter always fails with a fixed message, so the Cloud path in
    ''' InitaInitialize always returns False unless a subclass overrides it.
    ''' </summary>
    Public Overridable Function CloudLicense_Get(intPro As Integer, ByRef strMessage As String) As Boolean
        strMessage = "クラウドライセンス機能は無効です。"
        Return False
    End Function
    Public Overridable Function CloudLicenseRelease(ByRef strMessage As String) As Boolean
        strMessage = "クラウドライセンス機能は無効です。"
        Return False
    End Function
    ''' <summary>
    ''' Returns False here, so InitaInitialize fails on every source unless a subclass overrides
    ''' this.
    ''' </summary>
    Public Overridable Function File_Check(ByRef strMessage As String) As Boolean

        Return False
    End Function

End Class
