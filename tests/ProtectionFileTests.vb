''' <summary>
''' Tests the protection file. WriteCtp builds ctp.dat from test rows with Set_Structure and
''' FilePut, and Check runs File_Check on a NorsaVik_GI with code 123 and key "12". The asserts then
''' read back the decoded user, rights, years and prices. Each instance writes in its own GUID-named
''' temp folder, which Dispose removes. File_Kso and File_Nen are tested on arrays set directly.
''' </summary>
Public Class ProtectionFileTests
    Implements IDisposable

    Private Const Key As String = "12"
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "NorsaVikTest" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The second row's 3.4 is expected back as year code 31 in BukaNen. The third row, with year
    ''' 0, carries wkn followed by the text expected as WebKenID.
    ''' </summary>
    Private Shared ReadOnly Years As Object() = {
        New YearRow With {.L010 = 2024, .L011 = 4, .A010 = New String("1"c, 64)},
        New YearRow With {.L010 = 2024, .L011 = 3.4F, .A010 = New String("0"c, 64)},
        New YearRow With {.L010 = 0, .L011 = 0, .A010 = "wknABC123"}}
    Private Shared ReadOnly Prices As Object() = {
        New PriceRow With {.L010 = 2024, .L011 = 4, .L012 = 0, .L013 = 13, .L014 = 1},
        New PriceRow With {.L010 = 2024, .L011 = 4, .L012 = 1, .L013 = 13, .L014 = 1}}

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Shared Function User(serial As Integer, Optional rightOfUse As Boolean = True) As UserRow
        ' I001 is &H2002, which is 8194; with it, ProYomi and ProHikaku are expected to be 1 and
        ' the other two flags 0.
        Return New UserRow With {.L000 = serial, .L001 = 45, .A000 = "山田建設", .N000 = rightOfUse, .I000 = 2, .I001 = &H2 Or &H2000}
    End Function

    ' ctp.dat made as a caller makes it: Set_Structure from the rows, then FilePut of Pro.
    Private Shared Sub WriteCtp(dir As String, years As Object(), ParamArray users() As UserRow)
        Dim maker As New NorsaVik_GI With {.Encryption_key0 = Key}
        Dim msg As String = ""
        ' FilePut writes one Pro record after another, so the last user given ends up as the last
        ' record of the file.
        Dim fn As Integer = FreeFile()
        FileOpen(fn, Path.Combine(dir, "ctp.dat"), OpenMode.Binary, OpenAccess.Write)
        For Each row In users
            ' Set_Structure runs once per user, so Pro holds only that user's record when it is
            ' written.
            Assert.True(maker.Set_Structure({row}, years, Prices, msg), msg)
            FilePut(fn, maker.Pro)
        Next
        FileClose(fn)
    End Sub

    Private Function Check(ByRef msg As String) As NorsaVik_GI
        ' File_Check's result is dropped; the tests read msg and the fields instead.
        Dim gi As New NorsaVik_GI With {.Protection_FilePath = folder, .Protection_Code = 123, .Encryption_key0 = Key}
        gi.File_Check(msg)
        Return gi
    End Function

    <Fact>
    Public Sub File_Check_CopiesTheUsersRecordAndDecodesIt()
        WriteCtp(folder, Years, User(123))
        Dim msg As String = ""
        Dim gi = Check(msg)

        Assert.Equal("", msg)
        ' The user's record is copied to ctp plus the serial padded to six digits, here 123 giving
        ' ctp000123.dat.
        Assert.True(File.Exists(Path.Combine(folder, "ctp000123.dat")))
        Assert.Equal("山田建設", gi.User_Name)
        Assert.Equal(45, gi.User_Code)
        Assert.Equal(2, gi.ProKubu)
        Assert.Equal({0, 1, 0, 1}, {gi.ProGazouYomikomi, gi.ProYomi, gi.ProSekou, gi.ProHikaku})
        Assert.Equal("ABC123", gi.WebKenID)
        Assert.Equal({"202404", "202431"}, gi.BukaNen)
        Assert.Equal({New String("1"c, 64), New String("0"c, 64)}, gi.BukaKou)
        Assert.Equal(12, gi.KisoTan.Length)
    End Sub

    <Fact>
    Public Sub File_Check_ComparesTheLastRecordOfCtpDat()
        ' User 123 comes last, and the check passes although the first record is for another
        ' serial.
        WriteCtp(folder, Years, User(100), User(123))
        Dim msg As String = ""
        Dim gi = Check(msg)

        Assert.Equal("", msg)
        Assert.Equal("山田建設", gi.User_Name)
    End Sub

    <Fact>
    Public Sub File_Check_ByDefaultLooksBesideTheLibrary()
        ' Without Protection_FilePath, the file is looked for beside the library's assembly;
        ' Finally removes both files there so later runs start without them.
        Dim libraryFolder As String = Path.GetDirectoryName(GetType(NorsaVik_GI).Assembly.Location)
        WriteCtp(libraryFolder, Years, User(123))
        Try
            Dim gi As New NorsaVik_GI With {.Protection_Code = 123, .Encryption_key0 = Key}
            Dim msg As String = ""
            Assert.True(gi.File_Check(msg), msg)
        Finally
            File.Delete(Path.Combine(libraryFolder, "ctp.dat"))
            File.Delete(Path.Combine(libraryFolder, "ctp000123.dat"))
        End Try
    End Sub

    <Fact>
    Public Sub File_Check_RefusesAMissingSerialOrRight()
        Dim msg As String = ""
        WriteCtp(folder, Years, User(100))
        Check(msg)
        Assert.Equal("対象シリアル番号[000123]がありません。", msg)

        ' The copy made by the previous check is deleted before a new ctp.dat is written.
        File.Delete(Path.Combine(folder, "ctp000123.dat"))
        WriteCtp(folder, Years, User(123, rightOfUse:=False))
        Check(msg)
        Assert.Equal(ControlChars.Cr & "使用権限がありません。", msg)

        File.Delete(Path.Combine(folder, "ctp000123.dat"))
        WriteCtp(folder, New Object() {}, User(123))
        Check(msg)
        Assert.Equal(ControlChars.Cr & "歩掛年度の使用権限がありません。", msg)
    End Sub

    <Fact>
    Public Sub Set_Structure_EncodesTheRowsSoThatDHReadsThemBack()
        Dim gi As New NorsaVik_GI With {.Encryption_key0 = Key}
        Dim msg As String = ""
        Assert.True(gi.Set_Structure({User(123)}, Years, Prices, msg))

        ' decode reads each stored byte field as UTF-16 text and hands it to DH with 9 and &H12.
        Dim decode = Function(bytes As Byte()) gi.DH(9, &H12, System.Text.Encoding.Unicode.GetString(bytes))
        Assert.Equal(123, gi.Pro.Usr_Key)
        Assert.Equal("山田建設", decode(gi.Pro.Usr_Nam))
        Assert.Equal("45", decode(gi.Pro.Usr_Cod))
        ' The second year row's 3.4 is stored as 34, and the second price row, whose L012 is 1, is
        ' stored as 01.
        Assert.Equal("34", decode(gi.Pro.Usr_Bug(1).Bug_Tuk))
        Assert.Equal("01", decode(gi.Pro.Usr_Tan(1).Kso_Kub))
        ' XorH: the exclusive or of the text's UTF-16 bytes, &H41 Xor &H42 = 3.
        Assert.Equal("3   ", gi.XorH(9, &H12, gi.EH(9, &H12, "AB")))
    End Sub

    <Fact>
    Public Sub File_Kso_AddsTheKindsOfEachPair()
        ' Kind codes sit in characters 7 and 8, and entries are paired when their last three
        ' digits match. Pair 00/01 with 001 adds 70 to 79, pair 62/63 with 002 adds 80 to 89, and
        ' pair 50/51 with 003 adds 55, 57, 58 and 59. That gives 6 + 10 + 10 + 4 = 30 entries.
        Dim gi As New NorsaVik_GI With {.KisoTan = {"2024040013001", "2024040113001", "2024046213002", "2024046313002", "2024045013003", "2024045113003"}}
        Dim msg As String = ""
        Assert.True(gi.File_Kso(msg))

        Assert.Equal(30, gi.KisoTan.Length)
        Assert.Equal("2024047013001", gi.KisoTan(6))
        Assert.Equal("2024047913001", gi.KisoTan(15))
        Assert.Equal("2024048013002", gi.KisoTan(16))
        Assert.Equal("2024048913002", gi.KisoTan(25))
        Assert.Equal({"2024045513003", "2024045713003", "2024045813003", "2024045913003"}, gi.KisoTan.Skip(26))
    End Sub

    <Fact>
    Public Sub File_Nen_ExpandsAllYearsAndSortsHalfYearsIntoPlace()
        Dim y As Integer = Today.Year
        ' One unknown code, 999999, expands to 44 codes over the six years y-4 to y+1; within a
        ' year, 15 and 25 come before 04 and 10.
        Dim gi As New NorsaVik_GI With {.BukaNen = {"999999"}, .BukaKou = {"1"}}
        Dim msg As String = ""
        Assert.True(gi.File_Nen(msg))
        Assert.Equal(44, gi.BukaNen.Length)
        Assert.Equal({(y - 4) & "15", (y - 4) & "25", (y - 4) & "04", (y - 4) & "10"}, gi.BukaNen.Take(4))
        Assert.Equal({(y - 1) & "04", (y - 1) & "05"}, gi.BukaNen.Skip(14).Take(2))
        Assert.Equal({(y + 1) & "15", (y + 1) & "25", (y + 1) & "04", (y + 1) & "10"}, gi.BukaNen.Skip(40))

        gi.BukaNen = {"202304", "202404", "202410", "202415", "202434"}
        gi.BukaKou = {"a", "b", "c", "d", "e"}
        Assert.True(gi.File_Nen(msg))
        ' 202415 moves ahead of 202404, and its BukaKou entry d moves with it; 202434 comes back
        ' as 202431.
        Assert.Equal({"202304", "202415", "202404", "202410", "202431"}, gi.BukaNen)
        Assert.Equal({"a", "d", "b", "c", "e"}, gi.BukaKou)
    End Sub

End Class
