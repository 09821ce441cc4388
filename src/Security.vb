''' <summary>
''' Gates the app behind a registration code or a 14-day trial, keeping both states in one per-user
''' registry key. EnCrypt and DeCrypt pair a symmetric RC4 stream cipher (EnDeCrypt over the shared
''' sbox) with hex encoding; they obscure the stored values and also derive the key's name.
''' SetRegCode checks a code against the device owner name through CheckCode and GenCode, then
''' stores it. CheckReg later reads that value back, or falls back to the first-run date. IsRegOk
''' wraps CheckReg and caches a successful registration in IsRegistered.
''' </summary>
Public Class Security

    Const AppName = "PhoneSnooze"
    Const RegKeySuffix = "B1A"
    Const AppKey = "YOUR_APP_KEY"

    Public Structure RegStatusType
        Public Ok As Boolean
        Public RegType As Type
        Public ErrorMessage As String
        Public Enum Type
            Trial = 1
            Registered = 2
        End Enum
    End Structure

    ''' <summary>
    ''' The cipher state lives in shared fields, so each EnDeCrypt call must rebuild it through
    ''' RC4Initialize before generating keystream.
    ''' </summary>
    Private Shared sbox(255) As Int32
    Private Shared keyBox(255) As Int32
    ''' <summary>
    ''' Only CheckReg sets this, when a stored code validates; once it is true, IsRegOk stops
    ''' rereading the registry.
    ''' </summary>
    Private Shared IsRegistered As Boolean = False

    'Encrypt or de-crypt a string with RC4 algorithm
    'typical string(text to encrypt or decrypt)psw(password)

    Private Shared Sub RC4Initialize(ByVal strPwd As String)
        Dim a As Integer
        Dim iLen As Int32
        Dim Index As Int32
        Dim Temp As Int32
        ' The password must be non-empty, since the Mod below would divide by zero. Shorter
        ' passwords repeat: a 3-character password fills keyBox with characters 1,2,3,1,2,3 and so
        ' on.
        iLen = Len(strPwd)
        For a = 0 To 255
            keyBox(a) = AscW(Mid(strPwd, (a Mod iLen) + 1, 1))
            sbox(a) = a
        Next a
        Index = 0
        ' Each slot is swapped with one chosen by a running sum, so the final permutation depends
        ' on every password character.
        For a = 0 To 255
            Index = (Index + sbox(a) + keyBox(a)) Mod 256
            Temp = sbox(a)
            sbox(a) = sbox(Index)
            sbox(Index) = Temp
        Next a
    End Sub

    'Main encrypt/de-crypt function

    Private Shared Function EnDeCrypt(ByVal plaintxt As String, _
    ByVal psw As String)
        Dim a As Integer
        Dim Index1 As Int32
        Dim Index2 As Int32
        Dim Temp1 As Integer
        Dim tmp2 As Integer
        Dim ctext1 As Integer
        Dim ctext2 As String
        Index1 = 0
        Index2 = 0
        ' Encrypting and decrypting are the same operation: XORing with the same keystream twice
        ' restores the original characters.
        RC4Initialize(psw)
        For a = 1 To Len(plaintxt)
            Index1 = (Index1 + 1) Mod 256
            Index2 = (Index2 + sbox(Index1)) Mod 256
            tmp2 = sbox(Index1)
            sbox(Index1) = sbox(Index2)
            sbox(Index2) = tmp2
            Temp1 = sbox((sbox(Index1) + sbox(Index2)) Mod 256)
            ' Temp1 is at most 255, so only the low byte of each character code changes.
            ctext1 = AscW(Mid(plaintxt, a, 1)) Xor Temp1
            ctext2 = ctext2 & ChrW(ctext1)
        Next a
        EnDeCrypt = ctext2
    End Function

    'Hex-encoding function

    Private Shared Function EnHex(ByVal Str As String) As String
        Dim AscV As Integer
        Dim HexV As String
        Dim HexR As String
        For i = 1 To Len(Str)
            AscV = AscW(Mid(Str, i, 1))
            HexV = Hex(AscV)
            ' Pads to two digits so DeHex can read fixed pairs; code 10 gives "A", written as
            ' "0A".
            If Len(HexV) = 1 Then
                HexV = "0" & HexV
            End If
            HexR = HexR & HexV
        Next
        EnHex = HexR
    End Function

    'Hex-decode function, convert hex-code to characters

    Private Shared Function DeHex(ByVal Str As String) As String
        Dim HexR As String
        ' Reads two hex digits at a time; with an odd length the last digit is skipped, so length
        ' 5 reads positions 1 and 3 only.
        For i = 1 To Len(Str) - 1 Step 2
            HexR = HexR & ChrW(CInt("&H" & Mid(Str, i, 2)))
        Next
        DeHex = HexR
    End Function

    'Main function for encrypt
    'string = text to encrypt or decrypt    string (password)

    Public Shared Function EnCrypt(ByVal Str As String, ByVal Key As String) As String
        Dim Str1 As String
        Dim Str2 As String
        Str1 = EnDeCrypt(Str, Key)
        Str2 = EnHex(Str1)
        EnCrypt = Str2
    End Function

    'Main function for de-crypt
    'string  =   text to encrypt or decrypt    string  =   password

    Public Shared Function DeCrypt(ByVal Str As String, ByVal Key As String) As String
        Dim Str1 As String
        Dim Str2 As String
        Str1 = DeHex(Str)
        Str2 = EnDeCrypt(Str1, Key)
        DeCrypt = Str2
    End Function

    Private Shared Function GenCode(ByVal OwnerName As String, ByVal Key As String) As String
        Dim s As String
        Dim KeyText As String
        Dim AuthenticationCode As String
        s = UCase(OwnerName)
        ' Names shorter than 8 are padded with a fixed literal and cut to 8; longer names keep
        ' their full length. Only the first 4 and last 4 characters are encrypted, so
        ' JONATHANSMITH gives JONA plus MITH.
        If Len(s) < 8 Then
            s = Left(s & "MARCELLINE", 8)
        End If
        ' The name is also part of the cipher key, so a code made for one owner name fails for any
        ' other.
        KeyText = s & Key
        AuthenticationCode = EnCrypt(Left(s, 4) + Right(s, 4), KeyText)
        GenCode = AuthenticationCode
    End Function

    Private Shared Function CheckCode(ByVal OwnerName As String, ByVal Code As String, ByVal Key As String) As Boolean
        If OwnerName = "" Or Code = "" Or Key = "" Then Exit Function
        ' Hex returns upper-case digits, so upper-casing the entered code makes the comparison
        ' case-insensitive.
        CheckCode = (GenCode(OwnerName, Key) = UCase(Code))
    End Function

    Private Shared Function GetRegKeyName(ByVal IMEI As String, ByVal AppName As String, ByVal Key As String) As String
        Dim s As String
        Dim TempKey As String
        ' Keeps only the last 16 characters; for ASCII input the hex result is 32 digits.
        s = Right(IMEI & AppName, 16)
        TempKey = EnCrypt(s, RegKeySuffix & Key)
        GetRegKeyName = TempKey
        ' Dashes at 8, 13, 18 and 23 split 32 digits into 8-4-4-4-12 groups; each offset counts
        ' the dashes already inserted. The braces then complete a GUID-like name.
        GetRegKeyName = GetRegKeyName.Insert(8, "-")
        GetRegKeyName = GetRegKeyName.Insert(13, "-")
        GetRegKeyName = GetRegKeyName.Insert(18, "-")
        GetRegKeyName = GetRegKeyName.Insert(23, "-")
        GetRegKeyName = "{" + GetRegKeyName + "}"
    End Function

    Public Shared Function SetRegCode(ByVal RegCode As String) As Boolean
        Dim RegKey As String
        Dim OwnerName As String
        Dim AuthenticationCode As String
        Dim TempCode As String
        SetRegCode = False
        ' Uses the same fixed arguments as CheckReg, so both read and write one key.
        RegKey = "ControlPanel\Notifications\" + GetRegKeyName("123456789012345", AppName, AppKey)
        OwnerName = Registry.GetOwnerName
        ' Dashes and outer spaces are removed so formatted codes compare against the raw hex from
        ' GenCode.
        AuthenticationCode = Trim(Replace(RegCode, "-", ""))
        If OwnerName = "" Then
            MsgBox("Before you can register PhoneSnooze please make sure your Owner Name is set using the control panel", MsgBoxStyle.Information, "Owner Name Missing")
            Exit Function
        End If
        If Not CheckCode(OwnerName, AuthenticationCode, AppKey) Then
            MsgBox("Invalid Registration Code", MsgBoxStyle.Exclamation, "Invalid Entry")
            Exit Function
        End If
        ' The stored value is encrypted with AppKey; CheckReg decrypts it and validates it again
        ' against the current owner name.
        TempCode = EnCrypt(AuthenticationCode, AppKey)
        Registry.SetString(Registry.RootKey.HKEY_CURRENT_USER, RegKey, "SAROUTE", TempCode)
        SetRegCode = True
        MsgBox("Your copy of PhoneSnooze has been registered successfully." & vbNewLine & "Thank You.", MsgBoxStyle.Information, "Registered")
    End Function

    Public Shared Function IsRegOk() As Boolean
        If IsRegistered Then
            IsRegOk = True
            Exit Function
        End If
        Dim RegStatus As RegStatusType
        RegStatus = CheckReg()
        IsRegOk = RegStatus.Ok
        If Not RegStatus.Ok Then
            ' Shown for any failed status, including an invalid stored code, under the same title.
            MsgBox(RegStatus.ErrorMessage, MsgBoxStyle.Exclamation, "Trial Expired")
        End If
    End Function

    Public Shared Function CheckReg() As RegStatusType
        Dim RegKey As String
        Dim OwnerName As String
        Dim AuthenticationCode As String
        Dim RegStatus As RegStatusType
        Dim FirstRun As String
        Dim FirstRunDate As Date
        RegKey = "ControlPanel\Notifications\" + GetRegKeyName("123456789012345", AppName, AppKey)
        ' The first call creates the key and stamps today's date under BDA, which starts the
        ' trial; later calls leave it unchanged.
        If Not Registry.KeyExists(Registry.RootKey.HKEY_CURRENT_USER, RegKey) Then
            Registry.NewKey(Registry.RootKey.HKEY_CURRENT_USER, RegKey)
            Registry.SetString(Registry.RootKey.HKEY_CURRENT_USER, RegKey, "BDA", EnCrypt(Now.Date.ToLongDateString, AppKey))
        End If
        ' A stored code takes precedence: when one is present the trial date is never consulted,
        ' even if the code fails.
        If Registry.GetString(Registry.RootKey.HKEY_CURRENT_USER, RegKey, "SAROUTE") <> "" Then
            AuthenticationCode = DeCrypt(Registry.GetString(Registry.RootKey.HKEY_CURRENT_USER, RegKey, "SAROUTE"), AppKey)
            OwnerName = Registry.GetOwnerName
            If CheckCode(OwnerName, AuthenticationCode, AppKey) Then
                RegStatus.Ok = True
                RegStatus.RegType = RegStatusType.Type.Registered
                ' ErrorMessage also carries informational text on success, for callers to display.
                RegStatus.ErrorMessage = "This copy of PhoneSnooze is registered to " & OwnerName
                IsRegistered = True
            Else
                RegStatus.Ok = False
                RegStatus.RegType = RegStatusType.Type.Registered
                RegStatus.ErrorMessage = "Invalid Registration Code"
            End If
            Return RegStatus
        End If
        FirstRun = DeCrypt(Registry.GetString(Registry.RootKey.HKEY_CURRENT_USER, RegKey, "BDA"), AppKey)
        ' An unreadable or missing BDA value counts as expired rather than restarting the trial.
        If IsDate(FirstRun) Then
            FirstRunDate = CDate(FirstRun)
            ' Fourteen days after the first run still passes (difference 14), and day fifteen
            ' expires. A first-run date in the future also expires.
            If DateDiff(DateInterval.Day, FirstRunDate, Now.Date) > 14 Or FirstRunDate > Now.Date Then
                RegStatus.Ok = False
                RegStatus.RegType = RegStatusType.Type.Trial
                RegStatus.ErrorMessage = "The trial period has expired. Please visit www.vendor.example to purchase the full version."
            Else
                RegStatus.Ok = True
                RegStatus.RegType = RegStatusType.Type.Trial
                RegStatus.ErrorMessage = "This copy of PhoneSnooze will expire on " & DateAdd(DateInterval.Day, 14, FirstRunDate).ToLongDateString
            End If
        Else
            RegStatus.Ok = False
            RegStatus.RegType = RegStatusType.Type.Trial
            RegStatus.ErrorMessage = "The trial period has expired. Please visit www.vendor.example to purchase the full version."
        End If
        Return RegStatus
    End Function

End Class
