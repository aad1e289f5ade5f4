Public Class ProtectionCheckTests
    Implements IDisposable

    Private Const NoKey As String = "SuperProキーが見つかりません。"
    ''' <summary>
    ''' Format N gives 32 hex digits, and the project id goes in front of this name, so each run
    ''' reads only its own key.
    ''' </summary>
    Private ReadOnly registryName As String = "NorsaVikTest" & Guid.NewGuid().ToString("N")
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), registryName)

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
        ' G2 reads under g2 and NorsaVik_GI reads under ct; passing False lets a test that planted
        ' neither tree finish without an exception.
        For Each projectId In {"g2", "ct"}
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\" & projectId & registryName, False)
        Next
    End Sub

    ' What a server-mode install leaves in HKCU for Server_Get: value names and values in pairs.
    Private Sub SetProtect(projectId As String, ParamArray pairs() As String)
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\" & projectId & registryName & "\protect")
            ' Pairs are taken as a name and then a value, and each value is stored as a string; an
            ' odd count would index past the end of pairs.
            For i As Integer = 0 To pairs.Length - 1 Step 2
                key.SetValue(pairs(i), pairs(i + 1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InitaInitialize_IsRefusedWithoutAKey()
        For Each protect As NorsaVik In {New NorsaVik_G2(), New NorsaVik_GI()}
            Dim msg As String = ""
            Assert.False(protect.InitaInitialize(msg))
            Assert.Equal(NoKey, msg)
            Assert.Equal(Hard_Type.None, protect.Protection_Type)
        Next
    End Sub

    <Fact>
    Public Sub InitaInitialize_InServerModeReadsTheRegistryThenChecksTheProtectionFile()
        SetProtect("ct", "ProCode", "123", "PassKe0", "12")
        ' The planted ProCode 123 becomes Protection_Code, and SP_ServerName 3 is expected to
        ' select server mode.
        Dim gi As New NorsaVik_GI With {.Registry_Name = registryName, .SP_ServerName = 3, .Protection_FilePath = folder}
        Dim msg As String = ""

        Assert.False(gi.InitaInitialize(msg))
        Assert.Equal(Hard_Type.Server, gi.Protection_Type)
        Assert.Equal(123, gi.Protection_Code)
        ' Once the registry read passes, the refusal comes from the file check, and its message
        ' names ctp.dat under Protection_FilePath.
        Assert.Equal("プロテクトファイル[" & folder & "\ctp.dat]がありません。", msg)
    End Sub

    <Fact>
    Public Sub Superpro_Get_IsRefusedByTheStandIn()
        For Each protect As NorsaVik In {New NorsaVik_G2(), New NorsaVik_GI()}
            Dim msg As String = ""
            Assert.False(protect.Superpro_Get(0, msg))
            Assert.Equal(NoKey, msg)
            Assert.True(protect.Superpro_ReleaseLicense())
        Next
    End Sub

    <Fact>
    Public Sub Server_Get_ReadsTheRegistry()
        SetProtect("g2", "pro_code", "123", "encryption_key0", "12", "encryption_key1", "34", "encryption_key2", "56", "user_id", "7", "user_pass", "8")
        Dim g2 As New NorsaVik_G2 With {.Registry_Name = registryName}
        Dim msg As String = ""
        ' And, unlike AndAlso, runs both reads even after a failure, so msg holds the last read's
        ' message when the assert shows it.
        Assert.True(g2.Server_Get(0, msg) And g2.Server_Get(1, msg), msg)
        Assert.Equal({"123", "12", "34", "56", "7", "8"}, New String() {g2.Protection_Code, g2.Encryption_key0, g2.Encryption_key1, g2.Encryption_key2, g2.User_ID, g2.User_Password})

        SetProtect("ct", "ProCode", "123", "PassKe0", "12", "PassKe1", "34", "PassKe2", "56", "YuzProd", "7", "YuzPass", "8", "Version", "01", "ProMode", "2", "DouYuza", "5")
        Dim gi As New NorsaVik_GI With {.Registry_Name = registryName, .Protection_Program = "100,123"}
        Assert.True(gi.Server_Get(0, msg) And gi.Server_Get(1, msg) And gi.Server_Get(5, msg), msg)
        Assert.Equal({"123", "12", "34", "56", "7", "8", "2", "5"}, New String() {gi.Protection_Code, gi.Encryption_key0, gi.Encryption_key1, gi.Encryption_key2, gi.User_ID, gi.User_Password, gi.Protection_Mode, gi.Protection_Use_Same})
    End Sub

    <Fact>
    Public Sub Server_Get_RefusesAnotherProtectorVersionOrNoUsers()
        SetProtect("ct", "ProCode", "123", "Version", "02", "DouYuza", "0")
        ' The program list 100 lacks the planted ProCode 123, so index 0 refuses.
        Dim gi As New NorsaVik_GI With {.Registry_Name = registryName, .Protection_Program = "100"}
        Dim msg As String = ""

        Assert.False(gi.Server_Get(0, msg))
        Assert.StartsWith("設定されているプロテクタIDが異なるため起動できません。", msg)
        ' Version 02 is refused at index 5 before the user count is looked at.
        Assert.False(gi.Server_Get(5, msg))
        Assert.Equal("バージョンが違います。", msg)

        SetProtect("ct", "Version", "01")
        Assert.False(gi.Server_Get(5, msg))
        Assert.Equal("使用最大ユーザー数が０です。", msg)
    End Sub

    <Fact>
    Public Sub GetIniFileValue_SetsTheProtectionSettings()
        Dim ini As String = Path.Combine(folder, "setting.ini")
        File.WriteAllLines(ini, {"[プロテクト]", "プログラム=100,123", "[設定]", "レジストリ=Test", "[Sentinel]",
                                 "センチネルプロトコル=1", "センチネルアクセスモード=3", "センチネルＩＰアドレス=127.0.0.1"})
        Dim gi As New NorsaVik_GI
        Assert.True(gi.GetIniFileValue(ini))
        Assert.Equal({"100,123", "Test", "1", "3", "127.0.0.1"}, New String() {gi.Protection_Program, gi.Registry_Name, gi.Protocol, gi.SP_ServerName, gi.IPAddress})

        ' A missing file still returns True and keeps the values read from the first file.
        Assert.True(gi.GetIniFileValue(Path.Combine(folder, "none.ini")))
        Assert.Equal({"100,123", "1", "3", "127.0.0.1"}, New String() {gi.Protection_Program, gi.Protocol, gi.SP_ServerName, gi.IPAddress})
    End Sub

    <Fact>
    Public Sub CloudLicense_IsRefusedByTheStandIn()
        Dim gi As New NorsaVik_GI With {.Registry_Name = registryName, .Protection_Type = Hard_Type.Cloud}
        Dim msg As String = ""
        Assert.False(gi.InitaInitialize(msg))
        Assert.Equal("クラウドライセンスサーバーに接続できません。", msg)
        Assert.False(gi.UserToroku(msg))
        Assert.False(gi.CloudLicenseRelease(msg))

        Dim g2 As New NorsaVik_G2
        Assert.False(g2.CloudLicense_Get(0, msg))
        Assert.Equal("クラウドライセンス機能は無効です。", msg)
    End Sub

End Class
