' Loads and checks the program's licence data from one of three sources: 16-bit words read from a
' hardware key through welreren, values cached in the current user's registry, or a cloud service
' reached through SkCloudProtect. Each source method takes a selector: 0 gives the protection code
' and three two-character keys, 1 gives user ID and password, and 5 gives version, mode and
' maximum user count. Each fills the shared base-class fields and rejects codes through
' Protection_ID_Check or User_ID_Check. File_Check needs Protection_Code and Encryption_key0 set
' first; it derives a per-code .dat file from a master file, decrypts its ProTec record with DH
' into the Pro* flags and the BukaNen, BukaKou and KisoTan tables, then expands those tables with
' File_Kso and File_Nen. Set_Structure goes the other way, encrypting data rows with EH into the
' shared Pro record, while GetIniFileValue supplies Registry_Name and the accepted code list used
' by every registry path and check.
Option Explicit On

Imports FenleTra.CloudLicense

''' <summary>
''' Fills and checks base-class members such as Protection_Code, Encryption_key0 to Encryption_key2,
''' User_ID, User_Password and Protection_Program, which the base class declares.
''' </summary>
Public Class NorsaVik_GI
	Inherits NorsaVik

#Region "------ Property"
	''' <summary>
	''' Prefixes the registry key and both protection file names; with "ct" and code 42 the files
	''' are "ctp.dat" and "ctp000042.dat".
	''' </summary>
	Public Property project_id As String = "ct"
	''' <summary>
	''' Appended directly to project_id with no separator in every registry path; GetIniFileValue
	''' resets it to "" before reading the ini file.
	''' </summary>
	Public Property Registry_Name As String

       ''' <summary>
       ''' Only when this is non-empty does User_ID_Check compare Protection_Work with User_Code.
       ''' </summary>
       Public Property Protection_2Code As String
       Public Property Protection_Work As Integer
       ''' <summary>
       ''' Set only by the cloud path in CloudLicense_Get, from the helper's Protect_Version.
       ''' </summary>
       Public Property Protection_Version As Short
       ''' <summary>
       ''' Mode and maximum user count are filled by selector 5 of whichever source is used; all
       ''' three sources reject a user count of 0.
       ''' </summary>
       Public Property Protection_Mode As Short
       Public Property Protection_Use_Same As Short
       Public Property Protection_Use_Rights As Boolean
       ''' <summary>
       ''' Defaults to the folder of the assembly that holds this type; File_Check, File_AddNew and
       ''' File_Get look for both .dat files there.
       ''' </summary>
       Public Property Protection_FilePath As String = System.IO.Path.GetDirectoryName(Me.GetType.Assembly.Location)

       Public Property User_Code As Integer
       Public Property User_Name As String

       ''' <summary>
       ''' Set by File_Get from the decrypted Usr_Pro text.
       ''' </summary>
       Public Property ProKubu As Integer
       ''' <summary>
       ''' This flag and those below hold 0 or 1, each taken from one bit of the decrypted Usr_Dat
       ''' value in File_Get; ProSeki and ProUnit are always set to 0 there regardless of the bits.
       ''' </summary>
       Public Property ProSeki As Integer
       Public Property ProGazouYomikomi As Integer
       Public Property ProYomi As Integer
       Public Property ProUnit As Integer
       Public Property ProDobokuTanka As Integer
       Public Property ProSekou As Integer
       Public Property ProCO2 As Integer
       Public Property ProWebK As Integer
       Public Property ProSyobun As Integer
       Public Property ProInnsatu As Integer
       Public Property ProKihon As Integer
       Public Property ProAllSet As Integer

       ''' <summary>
       ''' These three start at 0 and are set through IIf from bits 0x800, 0x1000 and 0x2000 of the
       ''' same value.
       ''' </summary>
       Public Property ProKiniriHaccyuuEtsuran As Integer = 0
       Public Property ProJidoSekisan As Integer = 0
       Public Property ProHikaku As Integer = 0

       ''' <summary>
       ''' BukaNen and BukaKou are parallel arrays: index i of each comes from the same Usr_Bug
       ''' entry; File_Nen may regenerate or reorder both together.
       ''' </summary>
       Public BukaNen() As String
	Public BukaKou() As String
	''' <summary>
	''' Each entry is the 13-character concatenation of one Ksotan record's five decrypted fields;
	''' File_Kso appends generated entries.
	''' </summary>
	Public KisoTan() As String

       ''' <summary>
       ''' Text after the "wkn" prefix of a decrypted Bug_Kou; when several entries carry it the
       ''' last one wins, and with none the earlier value stays.
       ''' </summary>
       Public Property WebKenID As String

       ''' <summary>
       ''' Shared record buffer: File_AddNew and File_Get read into it and Set_Structure writes into
       ''' it, so its contents reflect whichever of them ran last.
       ''' </summary>
       Public Pro As ProTec
#End Region

       Public Sub New()
           SUBLICENSEADDRESS = "35"
       End Sub

       '======================================================================================================
       '    スーパープロライセンス企画プロテクションからの読み込み
       '======================================================================================================
       Public Overrides Function Superpro_Get(ByVal intPro As Integer, ByRef strMessage As String) As Boolean
           ' Reads three words from the hardware key for the selector and decodes them into
           ' fields; any read failure, failed check or exception returns False with strMessage
           ' explaining why.
           Dim ReadLen As Integer = Nothing
		Dim strBuf As String = ""
           strMessage = ""
		Dim strData As String = ""

		Try
			' With intPro = -1 the word addresses are 12, 29 and 46; otherwise word i is at
			' (i+1)*16+intPro, so selector 5 reads 21, 37 and 53.
			For i As Short = 0 To 2
                   If intPro = -1 Then
                       ReadLen = i * 16 + (i + 12)
                   Else
                       ReadLen = (i + 1) * 16 + intPro
                   End If
                   ' A return of -1 counts as success; any other value aborts with whatever
                   ' message Read left. Each word is left-padded to four hex digits, e.g. "A3"
                   ' becomes "00A3", so after three reads strData always has 12 hex characters.
                   If welreren.Read(strMessage, ReadLen, strBuf) = -1 Then
                       strBuf = "0000" & strBuf
                       strData = strData & strBuf.Substring(strBuf.Length - 4)
                   Else
                       Return False
                   End If
               Next

               ' Cleared so that a successful pass leaves strMessage empty even if Read wrote to
               ' it.
               strMessage = ""
               Select Case intPro
                   Case 0
                       ' Selector 0 layout: characters 1-6 hold the code, 7-12 the three keys;
                       ' "00002A1B2C3D" gives Protection_Code 42 and keys "1B", "2C", "3D".
                       Protection_Code = CLng("&H" & Mid(strData, 1, 6))
                       ' Protection_ID_Check returns True when the code is rejected, so True here
                       ' means fail.
                       If Protection_ID_Check(strMessage) Then Return False

                       Encryption_key0 = Mid(strData, 7, 2)
                       Encryption_key1 = Mid(strData, 9, 2)
                       Encryption_key2 = Mid(strData, 11, 2)
                   Case 1
                       ' Selector 1 layout: characters 1-6 hold the user ID and 7-12 the password,
                       ' both read as hex.
                       User_ID = CLng("&H" & Mid(strData, 1, 6))
                       If User_ID_Check(strMessage) Then Return False

                       User_Password = CLng("&H" & Mid(strData, 7, 6))

                   Case 5
                       ' Selector 5 layout: characters 1-2 must be "01", 3-4 give the mode and
                       ' 9-12 the user count; characters 5-8 are not read here.
                       If Mid(strData, 1, 2) <> "01" Then
                           strMessage = "バージョンが違います。"
                           Return False
                       End If

                       Protection_Mode = CLng("&H" & Mid(strData, 3, 2))
                       Protection_Use_Same = CLng("&H" & Mid(strData, 9, 4))
                       If Protection_Use_Same = 0 Then
                           strMessage = "使用最大ユーザー数が０です。"
                           Return False
                       End If
               End Select

               ' In this access mode the decoded values are cached in the registry under the same
               ' value names Server_Get reads; numbers are written as decimal text, the version as
               ' its two raw characters.
               If welreren.SP_ServerName >= 3 Then
                   Select Case intPro
                       Case 0
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "ProCode", Protection_Code.ToString)
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "PassKe0", Encryption_key0)
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "PassKe1", Encryption_key1)
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "PassKe2", Encryption_key2)
                       Case 1
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "YuzProd", User_ID.ToString)
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "YuzPass", User_Password.ToString)
                       Case 5
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "Version", Mid(strData, 1, 2))
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "ProMode", Protection_Mode.ToString)
                           My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "DouYuza", Protection_Use_Same.ToString)
                   End Select
               End If
		Catch exp As Exception
			' Covers hex parsing, conversion and registry write failures.
			strMessage = exp.Message
			Return False
		End Try
		Return True
	End Function
	Public Overrides Function Server_Get(ByVal intPro As Integer, ByRef strMessage As String) As Boolean

           ' Registry counterpart of Superpro_Get with the same selectors and checks. A missing or
           ' non-numeric value leaves the field at its previous value rather than failing, so the
           ' ID checks then run against that older value.
           strMessage = ""

           Try
               Dim Buf As String = ""
               Select Case intPro
                   Case 0
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "ProCode", Nothing)
                       If IsNumeric(Buf) Then Protection_Code = CLng(Buf)
                       If Protection_ID_Check(strMessage) Then Return False
                       ' Keys are copied as stored; a missing value assigns Nothing.
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "PassKe0", Nothing)
                       Encryption_key0 = Buf
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "PassKe1", Nothing)
                       Encryption_key1 = Buf
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "PassKe2", Nothing)
                       Encryption_key2 = Buf
                   Case 1
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "YuzProd", Nothing)
                       If IsNumeric(Buf) Then User_ID = CLng(Buf)
                       If User_ID_Check(strMessage) Then Return False
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "YuzPass", Nothing)
                       If IsNumeric(Buf) Then User_Password = CLng(Buf)

                   Case 5
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "Version", Nothing)
                       ' A missing Version value reads as Nothing, which compares unequal to "01"
                       ' and is rejected.
                       If Buf <> "01" Then
                           strMessage = "バージョンが違います。"
                           Return False
                       End If
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "ProMode", Nothing)
                       If IsNumeric(Buf) Then Protection_Mode = CInt(Buf)
                       Buf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "DouYuza", Nothing)
                       If IsNumeric(Buf) Then Protection_Use_Same = CLng(Buf)
                       If Protection_Use_Same = 0 Then
                           strMessage = "使用最大ユーザー数が０です。"
                           Return False
                       End If

               End Select
           Catch ex As Exception
               strMessage = ex.Message
               Return False
           End Try

           Return True
       End Function
	Public Overrides Function File_Check(ByRef strMessage As String) As Boolean

		Dim strNewNam As String

		strMessage = ""

		Try
               ' Per-code file name: the code is padded to six digits, so code 42 gives
               ' "<folder>\ctp000042.dat".
               strNewNam = Protection_FilePath & "\" & project_id & "p" & Protection_Code.ToString("000000") & ".dat"
               If System.IO.File.Exists(strNewNam) Then
                   Dim strOldNam As String = Protection_FilePath & "\" & project_id & "p.dat"
                   If System.IO.File.Exists(strOldNam) Then
                       ' A master file newer than the per-code file makes the per-code file stale,
                       ' so it is deleted and rebuilt; the Boolean result is ignored because
                       ' strMessage alone drives the next steps.
                       If System.IO.File.GetLastWriteTime(strOldNam) > System.IO.File.GetLastWriteTime(strNewNam) Then
                           System.IO.File.Delete(strNewNam)
                           If File_AddNew(strMessage) Then
                           End If
                       End If
                   End If
               Else
                   ' A non-empty message here doubles as the signal for the rebuild below.
                   strMessage = strNewNam & "ファイルがありません。"
               End If

               ' File_AddNew clears strMessage on entry, so a successful rebuild lets loading
               ' continue; a rebuild that failed above also gets a second attempt here.
               If strMessage.Length > 0 Then
                   File_AddNew(strMessage)
               End If

               ' File_Kso and File_Nen work on the arrays File_Get fills, so this order must hold;
               ' each step runs only while no earlier step has left a message.
               If strMessage.Length = 0 Then
                   File_Get(strMessage)
               End If
               If strMessage.Length = 0 Then
                   File_Kso(strMessage)
               End If

               If strMessage.Length = 0 Then
                   File_Nen(strMessage)
               End If

           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return strMessage.Length = 0
       End Function

#Region " プロテクションファイルを新規作成 "

	''' <summary>
	''' Each field holds UTF-16 bytes of EH-encrypted digit text; Set_Structure writes widths 4, 2,
	''' 2, 2 and 3, so File_Get's concatenation is 13 characters.
	''' </summary>
	Public Structure Ksotan
		Dim Kso_Nen() As Byte
		Dim Kso_Tuk() As Byte
		Dim Kso_Kub() As Byte
		Dim Kso_Ken() As Byte
           Dim Kso_Tik() As Byte
       End Structure
	''' <summary>
	''' Bug_Nen and Bug_Tuk join into a BukaNen entry; Bug_Kou becomes the BukaKou entry or, with a
	''' "wkn" prefix, WebKenID.
	''' </summary>
	Public Structure BugNen
		Dim Bug_Nen As Byte()
		Dim Bug_Tuk As Byte()
		Dim Bug_Kou As Byte()
	End Structure
	''' <summary>
	''' One record per protection code; Usr_Key is stored unencrypted so records can be matched
	''' without the keys, while every byte field holds EH-encrypted text.
	''' </summary>
	Public Structure ProTec
		Dim Usr_Key As Int32

		Dim Usr_Cod() As Byte
		Dim Usr_Nam() As Byte
		Dim Usr_Ken() As Byte
		Dim Usr_Pro() As Byte
		Dim Usr_Dat() As Byte

		Dim Usr_Bug() As BugNen
		Dim Usr_Tan() As Ksotan

       End Structure
       Public Function File_AddNew(ByRef strMessage As String) As Boolean

           ' Copies the one record whose Usr_Key equals Protection_Code from the master file into
           ' the per-code file.
           strMessage = ""
           Try

               Dim strOldNam As String = Protection_FilePath & "\" & project_id & "p.dat"
               Dim strNewNam As String = Protection_FilePath & "\" & project_id & "p" & Protection_Code.ToString("000000") & ".dat"
               If System.IO.File.Exists(strOldNam) Then
                   ' Records are read in sequence from byte position 1 with the Visual Basic
                   ' binary file functions.
                   Dim fn1 As Integer = FreeFile()
                   FileOpen(fn1, strOldNam, OpenMode.Binary, OpenAccess.Read)
                   If EOF(fn1) = False Then
                       Dim fn2 As Integer = FreeFile()
                       ' The per-code file is opened before a match is found, so when no record
                       ' matches nothing is written to it and File_Get later reports that it has
                       ' no data.
                       FileOpen(fn2, strNewNam, OpenMode.Binary, OpenAccess.Write)

                       FileGet(fn1, Pro, 1)
                       Do
                           ' The current record is compared before the end-of-file test, so the
                           ' last record in the file is still examined.
                           If Pro.Usr_Key = Protection_Code Then
                               FilePut(fn2, Pro)
                               Exit Do
                           End If
                           If EOF(fn1) Then
                               strMessage = "対象シリアル番号[" & Protection_Code.ToString("000000") & "]がありません。"
                               Exit Do
                           End If
                           FileGet(fn1, Pro)
                       Loop
                       FileClose(fn2)
                   End If
                   FileClose(fn1)
               Else
                   ' A missing master file is reported only through strMessage; the function then
                   ' returns False.
                   strMessage = "プロテクトファイル[" & strOldNam & "]がありません。"
               End If
           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return strMessage.Length = 0

       End Function
	Public Function File_Get(ByRef strMessage As String) As Boolean
		' Decrypts the per-code record into properties and tables; most problems are appended as
		' new lines to strMessage instead of aborting, so several can be reported together.
		Dim Buf As String
           Dim KenAdd As Int32

           Try
               ' k1 is Encryption_key0 read as hex; it must equal the key Set_Structure used when
               ' the record was written, or DH yields unusable text.
               Dim k0 As Byte = &H9
               Dim k1 As Byte = Val("&H" & Encryption_key0)

               Dim strNewNam As String = Protection_FilePath & "\" & project_id & "p" & Protection_Code.ToString("000000") & ".dat"
               Dim fn As Integer = FreeFile()
               FileOpen(fn, strNewNam, OpenMode.Binary, OpenAccess.Read)
               If EOF(fn) = False Then

                   FileGet(fn, Pro, 1)
                   ' A file holding another code's record is reported below and no fields are
                   ' loaded.
                   If Pro.Usr_Key = Protection_Code Then

                       Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Nam)
                       User_Name = DH(k0, k1, Buf)
                       Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Cod)
                       ' Decrypted text is converted implicitly to Integer; non-numeric text
                       ' throws and ends in the Catch.
                       User_Code = DH(k0, k1, Buf)

                       Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Ken)
                       ' Only the exact decrypted text "False" denies use; any other value passes.
                       If DH(k0, k1, Buf) = "False" Then
                           strMessage = strMessage & ControlChars.Cr & "使用権限がありません。"
                       End If

                       Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Pro)
                       ProKubu = DH(k0, k1, Buf)

                       Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Dat)
                       ' KenAdd is a bit set: for 0x0A05, bits 0x1, 0x4, 0x200 and 0x800 are on,
                       ' giving 1 for ProGazouYomikomi, ProDobokuTanka, ProKihon and
                       ' ProKiniriHaccyuuEtsuran and 0 for the rest.
                       KenAdd = DH(k0, k1, Buf)

                       ProSeki = 0
                       ' (KenAdd And mask) > 0 is True or False; CInt turns True into -1 and
                       ' Math.Abs makes it 1. Bit 0x100 is not read.
                       ProGazouYomikomi = Math.Abs(CInt((KenAdd And &H1) > 0))
                       ProYomi = Math.Abs(CInt((KenAdd And &H2) > 0))
                       ProUnit = 0
                       ProDobokuTanka = Math.Abs(CInt((KenAdd And &H4) > 0))
                       ProSekou = Math.Abs(CInt((KenAdd And &H8) > 0))
                       ProCO2 = Math.Abs(CInt((KenAdd And &H10) > 0))
                       ProWebK = Math.Abs(CInt((KenAdd And &H20) > 0))
                       ProSyobun = Math.Abs(CInt((KenAdd And &H40) > 0))
                       ProInnsatu = Math.Abs(CInt((KenAdd And &H80) > 0))
                       ProKihon = Math.Abs(CInt((KenAdd And &H200) > 0))
                       ProAllSet = Math.Abs(CInt((KenAdd And &H400) > 0))
                       ProKiniriHaccyuuEtsuran = IIf((KenAdd And &H800) > 0, 1, 0)
                       ProJidoSekisan = IIf((KenAdd And &H1000) > 0, 1, 0)
                       ProHikaku = IIf((KenAdd And &H2000) > 0, 1, 0)

                       ' usr_bug()
                       Dim CntWebK As Int32 = 0
                       ' First pass only counts "wkn" entries so the arrays below can be sized
                       ' without them.
                       For i As Int32 = 0 To UBound(Pro.Usr_Bug, 1)
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Bug(i).Bug_Kou)
                           If Left(DH(k0, k1, Buf), 3) = "wkn" Then
                               WebKenID = Trim(Mid(DH(k0, k1, Buf), 4))
                               CntWebK = CntWebK + 1
                           End If
                       Next

                       ' With three entries of which the middle one is "wkn", UBound is 2 and
                       ' CntWebK 1, so both arrays get indices 0 and 1.
                       ReDim BukaNen(UBound(Pro.Usr_Bug, 1) - CntWebK)
                       ReDim BukaKou(UBound(Pro.Usr_Bug, 1) - CntWebK)

                       CntWebK = 0
                       ' Second pass fills the arrays; subtracting the "wkn" entries seen so far
                       ' closes the gaps, so entry 2 in the example lands at index 1.
                       For i As Int32 = 0 To UBound(Pro.Usr_Bug, 1)
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Bug(i).Bug_Kou)
                           If Left(DH(k0, k1, Buf), 3) = "wkn" Then
                               CntWebK = CntWebK + 1
                           Else
                               Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Bug(i).Bug_Nen)
                               ' Len as a condition is True for any non-zero length; an empty
                               ' Bug_Nen, as in Set_Structure's placeholder when no rows were
                               ' given, produces a message.
                               If Len(Buf) Then
                                   BukaNen(i - CntWebK) = DH(k0, k1, Buf)
                               Else
                                   strMessage = strMessage & ControlChars.Cr & "歩掛年度の使用権限がありません。"
                               End If
                               ' Year and two-digit code join, e.g. "2021" and "15" become
                               ' "202115", the form File_Nen parses.
                               Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Bug(i).Bug_Tuk)
                               If Len(Buf) Then
                                   BukaNen(i - CntWebK) = BukaNen(i - CntWebK) & DH(k0, k1, Buf)
                               End If
                               Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Bug(i).Bug_Kou)
                               If Len(Buf) Then
                                   BukaKou(i - CntWebK) = DH(k0, k1, Buf)
                               End If
                           End If
                       Next
                       ' One KisoTan entry per Usr_Tan record; an empty Kso_Nen adds a message but
                       ' the loop continues.
                       ReDim KisoTan(UBound(Pro.Usr_Tan, 1))
                       For i As Int32 = 0 To UBound(Pro.Usr_Tan, 1)
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Tan(i).Kso_Nen)
                           If Len(Buf) Then
                               KisoTan(i) = DH(k0, k1, Buf)
                           Else
                               strMessage = strMessage & ControlChars.Cr & "基礎単価の使用権限がありません。"
                           End If
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Tan(i).Kso_Tuk)
                           If Len(Buf) Then
                               KisoTan(i) = KisoTan(i) & DH(k0, k1, Buf)
                           End If
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Tan(i).Kso_Kub)
                           If Len(Buf) Then
                               KisoTan(i) = KisoTan(i) & DH(k0, k1, Buf)
                           End If
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Tan(i).Kso_Ken)
                           If Len(Buf) Then
                               KisoTan(i) = KisoTan(i) & DH(k0, k1, Buf)
                           End If
                           Buf = System.Text.Encoding.Unicode.GetString(Pro.Usr_Tan(i).Kso_Tik)
                           If Len(Buf) Then
                               KisoTan(i) = KisoTan(i) & DH(k0, k1, Buf)
                           End If
                       Next

                   Else
                       strMessage = strMessage & ControlChars.Cr & "シリアル番号[" & Protection_Code.ToString("000000") & "]とプロテクトファイル番号[" & Pro.Usr_Key.ToString("000000") & "]が違います。"
                   End If
               Else
                   strMessage = strMessage & ControlChars.Cr & "プロテクトファイル[" & strNewNam & "]のデータがありません。"
               End If
               ' Reached on every path that does not throw; an exception skips it and returns
               ' False.
               FileClose(fn)
           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return strMessage.Length = 0

       End Function


#End Region
       ''' <summary>
       ''' Expands KisoTan: an entry whose characters 7-8 are "00", "62" or "50" and that has a
       ''' partner identical except for "01", "63" or "51" there adds a group of generated entries.
       ''' </summary>
       Public Function File_Kso(ByRef strMessage As String) As Boolean

           Try
               Dim i As Int32, j As Int32, c As String, d As String
               Dim kihon As String = "", toukai As String = "", ryoubun As String = ""
               Dim cntKihon As Int32 = 0, cntToukai As Int32 = 0, cntRyoubun As Int32 = 0
               Dim buf() As String
               Dim cntBuf As Int32

               ' buf keeps a copy because the ReDim calls below clear KisoTan.
               cntBuf = KisoTan.Count - 1
               ReDim buf(cntBuf)

               For i = 0 To KisoTan.Count - 1
                   buf(i) = KisoTan(i)

                   ' Characters 7-8 are the Kso_Kub field. Both sides are masked with "??" so only
                   ' the other 11 characters are compared: "2020040013001" pairs with
                   ' "2020040113001" as "202004??13001".
                   If Mid(KisoTan(i), 7, 2) = "00" Then
                       c = KisoTan(i)
                       Mid(c, 7, 2) = "??"
                       For j = 0 To KisoTan.Count - 1
                           If Mid(KisoTan(j), 7, 2) = "01" Then
                               d = KisoTan(j)
                               Mid(d, 7, 2) = "??"
                               If c = d Then
                                   kihon = kihon & c
                                   cntKihon = cntKihon + 1
                                   Exit For
                               End If
                           End If
                       Next
                   End If

                   If Mid(KisoTan(i), 7, 2) = "62" Then
                       c = KisoTan(i)
                       Mid(c, 7, 2) = "??"
                       For j = 0 To KisoTan.Count - 1
                           If Mid(KisoTan(j), 7, 2) = "63" Then
                               d = KisoTan(j)
                               Mid(d, 7, 2) = "??"
                               If c = d Then
                                   toukai = toukai & c
                                   cntToukai = cntToukai + 1
                                   Exit For
                               End If
                           End If
                       Next
                   End If

                   ' UBound(KisoTan) equals KisoTan.Count - 1, so this search covers the same
                   ' range as the two above.
                   If Mid(KisoTan(i), 7, 2) = "50" Then
                       c = KisoTan(i)
                       Mid(c, 7, 2) = "??"
                       For j = 0 To UBound(KisoTan)
                           If Mid(KisoTan(j), 7, 2) = "51" Then
                               d = KisoTan(j)
                               Mid(d, 7, 2) = "??"
                               If c = d Then
                                   ryoubun = ryoubun & c
                                   cntRyoubun = cntRyoubun + 1
                                   Exit For
                               End If
                           End If
                       Next
                   End If

               Next


               ' The array grows by ten per pair; ReDim without Preserve empties it, so the
               ' originals are copied back from buf and buf is regrown to match.
               If cntKihon > 0 Or cntToukai > 0 Then
                   ReDim Me.KisoTan(cntBuf + cntKihon * 10 + cntToukai * 10)
                   For i = 0 To cntBuf
                       KisoTan(i) = buf(i)
                   Next
                   ReDim buf(cntBuf + cntKihon * 10 + cntToukai * 10)
                   For i = 0 To cntBuf
                       buf(i) = KisoTan(i)
                   Next
                   ' Each masked pair string yields ten entries with codes 70 to 79, e.g.
                   ' "2020047013001" to "2020047913001", placed after the existing entries.
                   For i = 1 To cntKihon
                       c = Mid(kihon, (i - 1) * 13 + 1, 13)
                       For j = 0 To 9
                           Mid(c, 7, 2) = Format(j + 70, "00")
                           KisoTan(cntBuf + (i - 1) * 10 + j + 1) = c
                           buf(cntBuf + (i - 1) * 10 + j + 1) = c
                       Next
                   Next
                   ' Moving cntBuf past the new entries puts the 80 to 89 group after them.
                   cntBuf = cntBuf + cntKihon * 10
                   For i = 1 To cntToukai
                       d = Mid(toukai, (i - 1) * 13 + 1, 13)
                       For j = 0 To 9
                           Mid(d, 7, 2) = Format(j + 80, "00")
                           KisoTan(cntBuf + (i - 1) * 10 + j + 1) = d
                           buf(cntBuf + (i - 1) * 10 + j + 1) = d
                       Next
                   Next
                   cntBuf = cntBuf + cntToukai * 10
               End If
               ' buf already holds any entries generated above, so rebuilding from it keeps them.
               If cntRyoubun > 0 Then
                   ReDim Me.KisoTan(cntBuf + cntRyoubun * 4)
                   For i = 0 To cntBuf
                       KisoTan(i) = buf(i)
                   Next
                   ReDim buf(cntBuf + cntRyoubun * 4)
                   For i = 0 To cntBuf
                       buf(i) = KisoTan(i)
                   Next
                   For i = 1 To cntRyoubun
                       d = Mid(ryoubun, (i - 1) * 13 + 1, 13)
                       For j = 0 To 3
                           ' cntKihon is no longer needed and is reused as the code; Choose gives
                           ' 55, 57, 58 and 59 for j = 0 to 3.
                           cntKihon = Choose(j + 1, 55, 57, 58, 59)
                           Mid(d, 7, 2) = Format(cntKihon, "00")
                           KisoTan(cntBuf + (i - 1) * 4 + j + 1) = d
                           buf(cntBuf + (i - 1) * 4 + j + 1) = d
                       Next
                   Next
               End If
           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return strMessage.Length = 0

       End Function

       ''' <summary>
       ''' Replaces a "999999" entry with a generated set of codes around the current year, then
       ''' moves period codes ahead of the same year's month codes.
       ''' </summary>
       Public Function File_Nen(ByRef strMessage As String) As Boolean

           Try
               Dim i As Int32, j As Int32, k As Int32, l As Int32
               Dim c() As String, r() As String
               Dim h0 As Int32

               For i = 0 To BukaNen.Count - 1
                   ' Only the first marker is acted on because of the Exit For; the regeneration
                   ' discards every other entry of both arrays.
                   If BukaNen(i) = "999999" Then
                       ReDim BukaNen(43)
                       ReDim BukaKou(43)

                       ' Years -4 to -2 each get period codes plus April and October; with years
                       ' from 2014 on that is 3×4, plus 2×14 for the loop below and 4 for year +1,
                       ' giving 44 entries for indices 0 to 43. In 2024, j = -4 yields "202015",
                       ' "202025", "202004", "202010".
                       j = -4
                       Do
                           'j年度
                           If Today.Year + j < 2014 Then
                               ' Years before 2014 get the single code "31" instead of the "15"
                               ' and "25" pair.
                               BukaNen(h0) = Today.Year + j & "31"
                               ' Every generated entry gets a BukaKou string of 64 "1" characters.
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1
                           Else
                               'j年度の上期
                               BukaNen(h0) = Today.Year + j & "15"
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1

                               'j年度の下期
                               BukaNen(h0) = Today.Year + j & "25"
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1
                           End If
                           'j年度の北海道本州
                           BukaNen(h0) = Format(DateSerial(Today.Year + j, 4, 1), "yyyyMM")
                           BukaKou(h0) = New String("1", 64)
                           h0 = h0 + 1

                           'j年度の四国九州
                           BukaNen(h0) = Format(DateSerial(Today.Year + j, 10, 1), "yyyyMM")
                           BukaKou(h0) = New String("1", 64)
                           h0 = h0 + 1

                           j = j + 1
                       Loop Until j > -2

                       '今年度
                       j = -1
                       ' Years -1 and 0 each get period codes, then April to December of that year
                       ' and January to March of the next, 14 entries per year.
                       Do
                           'j年度
                           If Today.Year + j < 2014 Then
                               BukaNen(h0) = Today.Year + j & "31"
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1
                           Else
                               'j年度の上期
                               BukaNen(h0) = Today.Year + j & "15"
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1

                               'j年度の下期
                               BukaNen(h0) = Today.Year + j & "25"
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1
                           End If
                           'j年度の北海道本州
                           For k = 4 To 12
                               BukaNen(h0) = Format(DateSerial(Today.Year + j, k, 1), "yyyyMM")
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1
                           Next

                           'j+1年度の北海道本州
                           For k = 1 To 3
                               BukaNen(h0) = Format(DateSerial(Today.Year + j + 1, k, 1), "yyyyMM")
                               BukaKou(h0) = New String("1", 64)
                               h0 = h0 + 1
                           Next

                           j = j + 1
                       Loop Until j > 0

                       ' Year +1 gets the same four kinds of entries as the first loop, once.
                       j = 1
                       'j年度
                       If Today.Year + j < 2014 Then
                           BukaNen(h0) = Today.Year + j & "31"
                           BukaKou(h0) = New String("1", 64)
                           h0 = h0 + 1
                       Else
                           'j年度の上期
                           BukaNen(h0) = Today.Year + j & "15"
                           BukaKou(h0) = New String("1", 64)
                           h0 = h0 + 1

                           'j年度の下期
                           BukaNen(h0) = Today.Year + j & "25"
                           BukaKou(h0) = New String("1", 64)
                           h0 = h0 + 1
                       End If
                       'j年度の北海道本州
                       BukaNen(h0) = Format(DateSerial(Today.Year + j, 4, 1), "yyyyMM")
                       BukaKou(h0) = New String("1", 64)
                       h0 = h0 + 1

                       'j年度の四国九州
                       BukaNen(h0) = Format(DateSerial(Today.Year + j, 10, 1), "yyyyMM")
                       BukaKou(h0) = New String("1", 64)
                       h0 = h0 + 1

                       Exit For
                   End If
               Next

               'buf()をソート
               Dim cntBuf As Integer = BukaNen.Count - 1
               ReDim c(cntBuf)
               ReDim r(cntBuf)

               For i = 0 To BukaNen.Count - 1
                   ' "34" is rewritten to "31" in place, so the change stays in BukaNen even when
                   ' the copy-back below is skipped.
                   If Mid(BukaNen(i), 5) = "34" Then
                       Mid(BukaNen(i), 5, 2) = "31"
                       c(l) = BukaNen(i)
                       r(l) = BukaKou(i)
                       l = l + 1
                   ElseIf Mid(BukaNen(i), 5) >= "13" And Mid(BukaNen(i), 5) <= "31" Then
                       h0 = 0
                       ' Walks back over the same year's entries with suffix "04" or above,
                       ' shifting each month and each larger period code one slot right. With c =
                       ' "202115", "202104", "202110", the entry "202125" shifts both months and
                       ' stops at "202115", so it lands between them.
                       For j = l To 1 Step -1
                           If Not (Left(c(j - 1), 4) = Left(BukaNen(i), 4) And Mid(c(j - 1), 5, 2) >= "04") Then
                               Exit For
                           End If

                           If Mid(c(j - 1), 5, 2) <= "12" Then
                               c(j) = c(j - 1)
                               r(j) = r(j - 1)
                               h0 = j
                           ElseIf Mid(c(j - 1), 5, 2) > Mid(BukaNen(i), 5, 2) Then
                               c(j) = c(j - 1)
                               r(j) = r(j - 1)
                               h0 = j
                           Else
                               Exit For
                           End If
                       Next

                       If h0 > 0 Then
                           c(h0 - 1) = BukaNen(i)
                           r(h0 - 1) = BukaKou(i)
                           ' Marks that an insertion happened, so the copy-back below runs.
                           cntBuf = -1
                       Else
                           c(l) = BukaNen(i)
                           r(l) = BukaKou(i)
                       End If

                       l = l + 1
                   Else
                       c(l) = BukaNen(i)
                       r(l) = BukaKou(i)
                       l = l + 1
                   End If
               Next

               ' Each branch adds exactly one entry, so l - 1 equals the original upper bound
               ' unless cntBuf was set to -1.
               If cntBuf <> l - 1 Then
                   ReDim BukaNen(l - 1)
                   ReDim BukaKou(l - 1)

                   For i = 0 To l - 1
                       BukaNen(i) = c(i)
                       BukaKou(i) = r(i)
                   Next
               End If


           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return strMessage.Length = 0
       End Function

	''' <summary>
	''' Encodes each UTF-16 character as two 4-character hex groups: low byte plus Number, high byte
	''' minus Number, each XORed with NumKey. With Number 9 and NumKey &amp;H12, "A" becomes "58
	''' FFE5". Any exception returns "".
	''' </summary>
	Public Function EH(ByVal Number As Byte, ByVal NumKey As Byte, ByVal txt As String) As String
		Dim n4int As Short
		Dim i, j As Short
		Dim ch() As Char
		Dim kn() As Byte
		Dim Buf As String = ""

		Try
			For i = 1 To Len(txt)
				ch = Mid(txt, i, 1)
				kn = System.Text.Encoding.Unicode.GetBytes(ch)
				For j = 1 To 2
					If j Mod 2 = 0 Then
						n4int = kn(1)
						n4int = n4int - Number
					Else
						n4int = kn(0)
						n4int = n4int + Number
					End If
					n4int = n4int Xor NumKey
					' Hex of a small value is padded with spaces to four characters, e.g. "58"
					' becomes "58  "; a negative Short, such as 0 - 9 XOR &H12, gives four digits
					' "FFE5".
					Buf = Buf & Left(Hex(n4int) & Space(4), 4)
				Next
			Next
		Catch exc As Exception
			Return ""
		End Try
		Return Buf

	End Function
	''' <summary>
	''' Inverse of EH with the same Number and NumKey: odd groups give the low byte, even groups the
	''' high byte, and each pair forms one character. "58  FFE5" gives 0x41 and 0x00, i.e. "A". Any
	''' exception returns "".
	''' </summary>
	Public Function DH(ByVal Number As Byte, ByVal NumKey As Byte, ByVal txt As String) As String
		Dim n4int As Short
		Dim i, j As Short
		Dim kn(1) As Byte
		Dim Buf As String = ""

		Try
			For i = 1 To (Len(txt) / 4)
				n4int = Val("&H" & Mid(txt, (i - 1) * 4 + 1, 4)) Xor NumKey
				' A character is emitted only after an even group, so a trailing unpaired group
				' adds nothing.
				If i Mod 2 = 0 Then
					n4int = n4int + Number
					kn(1) = n4int
                       Dim w_str As String = System.Text.Encoding.Unicode.GetString(kn)
                       Buf = Buf & w_str
				Else
					n4int = n4int - Number
					kn(0) = n4int
				End If
			Next
		Catch exc As Exception
			Return ""
		End Try
		Return Buf
	End Function
	''' <summary>
	''' Decodes the groups as DH does but XORs all decoded values together, returning the result as
	''' four padded hex characters rather than text.
	''' </summary>
	Public Function XorH(ByVal Number As Byte, ByVal NumKey As Byte, ByVal txt As String) As String
		Dim n4int As Short
		Dim i, j As Short
		Dim kn(1) As Byte
		Dim Buf As Integer

		Try
			For i = 1 To (Len(txt) / 4)
				n4int = Val("&H" & Mid(txt, (i - 1) * 4 + 1, 4)) Xor NumKey
				If i Mod 2 = 0 Then
					n4int = n4int + Number
				Else
					n4int = n4int - Number
				End If
				Buf = Buf Xor n4int
			Next
		Catch exc As Exception
			Return ""
		End Try
		Return Left(Hex(Buf) & Space(4), 4)
	End Function

	''' <summary>
	''' Encrypts rows from three late-bound collections into the shared Pro record, using the same
	''' k0 and Encryption_key0 that File_Get decrypts with; it does not write any file.
	''' </summary>
	Public Function Set_Structure(ByVal T000 As Object, ByVal T010 As Object, ByVal T020 As Object, ByRef strMessage As String) As Boolean
		Dim Buf As String

           Try
               Dim k0 As Byte = &H9
               Dim k1 As Byte = Val("&H" & Encryption_key0)

               ' Every T000 row overwrites Pro, so with several rows only the last row's values
               ' remain.
               For Each row0 In T000
                   Pro.Usr_Key = row0.L000

                   Buf = Format(row0.L001, "")
                   Pro.Usr_Cod = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                   Buf = CType(row0.A000, String)
                   Pro.Usr_Nam = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                   Buf = Format(row0.N000, "")
                   Pro.Usr_Ken = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                   Buf = Format(row0.I000, "")
                   Pro.Usr_Pro = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                   Buf = Format(row0.I001, "")
                   Pro.Usr_Dat = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                   Dim j As Int32 = 0
                   ' ReDim Preserve to a single slot drops entries left from an earlier row and
                   ' leaves an empty placeholder.
                   ReDim Preserve Pro.Usr_Bug(j)
                   Pro.Usr_Bug(j).Bug_Nen = System.Text.Encoding.Unicode.GetBytes("")
                   Pro.Usr_Bug(j).Bug_Tuk = System.Text.Encoding.Unicode.GetBytes("")
                   Pro.Usr_Bug(j).Bug_Kou = System.Text.Encoding.Unicode.GetBytes("")

                   ' The first row overwrites the placeholder; with no rows it stays empty, and
                   ' File_Get then reports a missing year-code permission.
                   For Each row1 In T010
                       ReDim Preserve Pro.Usr_Bug(j)
                       Buf = Format(row1.L010, "0000")
                       Pro.Usr_Bug(j).Bug_Nen = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))
                       ' A value of 3.4 is stored as "34", which File_Nen later rewrites to "31".
                       If row1.L011 = 3.4F Then
                           Buf = Format(34, "00")
                       Else
                           Buf = Format(row1.L011, "00")
                       End If
                       Pro.Usr_Bug(j).Bug_Tuk = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                       Buf = row1.A010
                       Pro.Usr_Bug(j).Bug_Kou = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))
                       j = j + 1
                   Next

                   j = 0
                   ' The same placeholder rule applies here; with no T020 rows File_Get reports a
                   ' missing base-price permission.
                   ReDim Preserve Pro.Usr_Tan(j)
                   Pro.Usr_Tan(j).Kso_Nen = System.Text.Encoding.Unicode.GetBytes("")
                   Pro.Usr_Tan(j).Kso_Tuk = System.Text.Encoding.Unicode.GetBytes("")
                   Pro.Usr_Tan(j).Kso_Kub = System.Text.Encoding.Unicode.GetBytes("")
                   Pro.Usr_Tan(j).Kso_Ken = System.Text.Encoding.Unicode.GetBytes("")
                   Pro.Usr_Tan(j).Kso_Tik = System.Text.Encoding.Unicode.GetBytes("")
                   For Each row2 In T020
                       ReDim Preserve Pro.Usr_Tan(j)

                       Buf = Format(row2.L010, "0000")
                       Pro.Usr_Tan(j).Kso_Nen = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                       Buf = Format(row2.L011, "00")
                       Pro.Usr_Tan(j).Kso_Tuk = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                       Buf = Format(row2.L012, "00")
                       Pro.Usr_Tan(j).Kso_Kub = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                       Buf = Format(row2.L013, "00")
                       Pro.Usr_Tan(j).Kso_Ken = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))

                       ' Widths 4, 2, 2, 2 and 3 make the 13-character KisoTan entries whose
                       ' characters 7-8 File_Kso inspects.
                       Buf = Format(row2.L014, "000")
                       Pro.Usr_Tan(j).Kso_Tik = System.Text.Encoding.Unicode.GetBytes(EH(k0, k1, Buf))
                       j = j + 1
                   Next

               Next
           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return strMessage.Length = 0
       End Function

	''' <summary>
	''' Returns True to reject: with Protection_Program "123,456", code 456 passes and code 789 is
	''' rejected with a message showing both values.
	''' </summary>
	Private Function Protection_ID_Check(ByRef strMessage As String) As Boolean

		Try
               ' An empty list disables the check.
               If Protection_Program.Length > 0 Then
                   If Protection_Program.Split(",").Contains(CStr(Protection_Code)) = False Then
                       strMessage = "設定されているプロテクタIDが異なるため起動できません。" & ControlChars.Cr
                       strMessage = strMessage & "設定されているプロテクタID         " & Protection_Program & ControlChars.Cr
                       strMessage = strMessage & "USB又はネットワークのプロテクタID  " & Protection_Code.ToString & ControlChars.Cr & ControlChars.Cr
                       strMessage = strMessage & "設定されているIDのUSBプロテクタ又はネットワークプロテクタで起動してください。"
                       Return True
                   End If
               End If

               Return False

           Catch exc As Exception
               Return False
           End Try

       End Function
	''' <summary>
	''' Returns True to reject, only when Protection_2Code is non-empty and Protection_Work differs
	''' from User_Code; User_ID is not consulted.
	''' </summary>
	Private Function User_ID_Check(ByRef strMessage As String) As Boolean

           Try
               If Protection_2Code IsNot Nothing Then
                   If Protection_2Code.Length > 0 Then
                       If Not Protection_Work = User_Code Then
                           strMessage = "設定されているプロテクタIDが異なるため起動できません。" & ControlChars.Cr
                           strMessage = strMessage & "設定されているプロテクタID         " & User_Code.ToString & ControlChars.Cr
                           strMessage = strMessage & "USB又はネットワークのプロテクタID  " & Protection_Work.ToString & ControlChars.Cr & ControlChars.Cr
                           strMessage = strMessage & "設定されているIDのUSBプロテクタ又はネットワークプロテクタで起動してください。"
                           Return True
                       End If
                   End If
               End If

               Return False

           Catch exc As Exception
               Return False
           End Try
       End Function

       Public Function GetIniFileValue(ByVal strIniFullPath As String) As Boolean

           Try
               ' Cleared first so a missing file or key leaves the registry path built from
               ' project_id alone.
               Me.Registry_Name = ""

               If System.IO.File.Exists(strIniFullPath) Then
                   Dim oSkFile As New FenleTra.Common.SkFile.SkFile
                   Dim Buf As String = Nothing

                   ' Only non-empty values replace the current settings, so missing keys keep
                   ' earlier values.
                   Buf = oSkFile.IniFile_Get("プロテクト", "プログラム", "", strIniFullPath)
                   If Buf.Length > 0 Then
                       Protection_Program = Buf
                   End If
                   Buf = oSkFile.IniFile_Get("設定", "レジストリ", "", strIniFullPath)
                   If Buf.Length > 0 Then
                       Registry_Name = Buf
                   End If
                   Buf = oSkFile.IniFile_Get("設定", "プロテクトチェック", "", strIniFullPath)
                   Buf = oSkFile.IniFile_Get("Sentinel", "センチネルプロトコル", "", strIniFullPath)
                   If Buf.Length > 0 Then
                       ' CShort throws on non-numeric text and the Catch rethrows, so callers see
                       ' the exception. A missing ini file still returns True.
                       Protocol = CShort(Buf)
                   End If
                   Buf = oSkFile.IniFile_Get("Sentinel", "センチネルアクセスモード", "", strIniFullPath)
                   If Buf.Length > 0 Then
                       SP_ServerName = CShort(Buf)
                   End If
                   Buf = oSkFile.IniFile_Get("Sentinel", "センチネルＩＰアドレス", "", strIniFullPath)
                   If Buf.Length > 0 Then
                       IPAddress = Buf
                   End If

               End If

               Return True

           Catch exp As Exception
               Throw
           End Try

       End Function

#Region "CSCloudLicense"
       Public Property CloudLicenseTestMode As Boolean
       Private _cloudlicense_ProtectInfo As ServiceReference_Cloud.ProtectInfo
       Private _cloudlicense_Koyukey As String
       Private _h2cloudProtect As SkCloudProtect

       ''' <summary>
       ''' Cloud counterpart of Superpro_Get with the same selectors; the helper, device key and
       ''' licence info are created once and reused by later calls.
       ''' </summary>
       Public Overrides Function CloudLicense_Get(ByVal intPro As Integer, ByRef strMessage As String) As Boolean
           strMessage = ""
           Dim Buf As String = ""
           Try
               ' project_id and Registry_Name are copied only when the helper is created, so later
               ' changes to them do not reach it; TestMode is refreshed on every call.
               If _h2cloudProtect Is Nothing Then
                   _h2cloudProtect = New SkCloudProtect
                   _h2cloudProtect.project_id = Me.project_id
                   _h2cloudProtect.Registry_Name = Me.Registry_Name
               End If
               _h2cloudProtect.TestMode = Me.CloudLicenseTestMode

               If String.IsNullOrWhiteSpace(_cloudlicense_Koyukey) Then
                   _cloudlicense_Koyukey = _h2cloudProtect.GetKokyukeyForCloudLicense
               End If

               ' Licence info is fetched once and cached until a release clears it; on failure its
               ' ErrorMessage is reported.
               If _cloudlicense_ProtectInfo Is Nothing Then
                   If Not _h2cloudProtect.GetProtectInfo(_cloudlicense_Koyukey, _cloudlicense_ProtectInfo, True) Then
                       strMessage = _cloudlicense_ProtectInfo.ErrorMessage
                       Return False
                   End If
               End If

               strMessage = ""
               Select Case intPro
                   Case 5 'Version,Mode,MaxLicenseCount
                       Me.Protection_Version = _h2cloudProtect.Protect_Version
                       Me.Protection_Mode = _cloudlicense_ProtectInfo.ProtectionMode
                       Me.Protection_Use_Same = _cloudlicense_ProtectInfo.MaxLicenseCount
                       If Me.Protection_Use_Same = 0 Then
                           strMessage = "使用最大ユーザー数が０です。"
                           Return False
                       End If

                   Case 0
                       Me.Protection_Code = _cloudlicense_ProtectInfo.ProtectID
                       If Protection_ID_Check(strMessage) Then Return False
                       ' The key must be exactly six characters and splits into three
                       ' two-character keys, matching the hardware layout for selector 0.
                       Buf = _h2cloudProtect.Encryption_key
                       If Buf IsNot Nothing AndAlso Buf.Length = 6 Then
                           Me.Encryption_key0 = Buf.Substring(0, 2)
                           Me.Encryption_key1 = Buf.Substring(2, 2)
                           Me.Encryption_key2 = Buf.Substring(4, 2)
                       Else
                           strMessage = "暗号キーが違います。"
                           Return False
                       End If
                   Case 1
                       Me.User_ID = _cloudlicense_ProtectInfo.UserID
                       Me.User_Password = _cloudlicense_ProtectInfo.UserPassword

               End Select
           Catch exp As Exception
               strMessage = exp.Message
               Return False
           End Try

           Return True
       End Function

       Public Function UserToroku(ByRef strMessage As String) As Boolean

           ' Creates the helper on demand the same way CloudLicense_Get does.
           If _h2cloudProtect Is Nothing Then
               _h2cloudProtect = New SkCloudProtect
               _h2cloudProtect.project_id = Me.project_id
               _h2cloudProtect.Registry_Name = Me.Registry_Name
           End If
           _h2cloudProtect.TestMode = Me.CloudLicenseTestMode

           Dim ret As Boolean
           Try
               ' The device key is saved only after registration succeeds; a failed save returns
               ' False with its own message.
               ret = _h2cloudProtect.NewUserToroku()

               If ret Then
                   ret = _h2cloudProtect.SaveKoyukeyForCloudLicense
                   If ret = False Then
                       strMessage = "固有キーの保存に失敗しました。"
                   End If
               End If
           Catch ex As Exception
               strMessage = ex.Message
               ret = False
           End Try

           Return ret

       End Function

       Public Overrides Function CloudLicenseRelease(ByRef strMessage As String) As Boolean
           Try
               ' Without cached info a fresh helper is created, which does not carry project_id or
               ' Registry_Name.
               If _cloudlicense_ProtectInfo Is Nothing Then
                   _h2cloudProtect = New SkCloudProtect
               End If
               _h2cloudProtect.TestMode = CloudLicenseTestMode
               ' Calls the helper's method of this name, not the local one below.
               Dim ret = _h2cloudProtect.CloudLicense_ReleaceLicense
               If ret Then
                   ' Dropping the cache makes the next CloudLicense_Get fetch licence info again.
                   _cloudlicense_ProtectInfo = Nothing
               End If
               Return ret
           Catch ex As Exception
               strMessage = ex.Message
           End Try
           Return False
       End Function

       ''' <summary>
       ''' Only drops the cached licence info; the service is not contacted.
       ''' </summary>
       Public Function CloudLicense_ReleaceLicense() As Boolean
           _cloudlicense_ProtectInfo = Nothing
           Return True
       End Function
       Private Function GetKokyukeyForCloudLicense() As String
           ' Every path that returns replaces this initial value with the registry text or "", and
           ' a read failure is rethrown.
           Dim Koyukey As String = "KOYUKEY_PLACEHOLDER"
           Dim strBuf As String = ""
           Try
               strBuf = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\" & project_id & Registry_Name & "\protect", "Koyukey", Nothing)
               If String.IsNullOrWhiteSpace(strBuf) Then
                   Koyukey = ""
               Else
                   Koyukey = strBuf
               End If
           Catch ex As Exception
               Koyukey = ""
               Throw
           End Try
           Return Koyukey
       End Function

#End Region

       ''' <summary>
       ''' Reset to False by Hard_Check, so it can only be True at the test below if it was set
       ''' during MyBase.Hard_Check.
       ''' </summary>
       Public Property IsEnableCloudLicense As Boolean
       Public Overrides Function Hard_Check(ByRef strMessage As String) As Boolean
           Try
               IsEnableCloudLicense = False
               Dim ret As Boolean = MyBase.Hard_Check(strMessage)

               ' The cloud check runs only when enabled, the base check failed and no hardware
               ' type was found; success sets Protection_Type to Cloud, but the returned value
               ' stays the base result, so callers must also read Protection_Type.
               If IsEnableCloudLicense AndAlso ret = False AndAlso CInt(Protection_Type) = Hard_Type.None Then
                   Try
                       If _h2cloudProtect.Hard_CloudLicense_Check(strMessage) Then
                           Protection_Type = Hard_Type.Cloud
                       End If
                   Catch ex As Exception
                       ' A cloud check failure only replaces the message; the base result is still
                       ' returned.
                       strMessage = ex.Message
                   End Try
               End If
               Return ret

           Catch ex As Exception
               strMessage = ex.Message
               Return False
           End Try
       End Function
   End Class
