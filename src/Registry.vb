Public Class Registry

#Region "API Functions"

    Private Declare Function RegOpenKeyExW Lib "Coredll.dll" _
    (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    Private Declare Function RegCreateKeyExW Lib "Coredll.dll" _
    (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal lpReserved As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer

    Private Declare Function RegQueryValueExW Lib "Coredll.dll" _
    (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData() As Byte, ByRef lpcbData As Integer) As Integer

    Private Declare Function RegSetValueExW Lib "Coredll.dll" _
    (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByVal lpType As Integer, ByVal lpData() As Byte, ByVal lpcbData As Integer) As Integer

    Private Declare Function RegDeleteValue Lib "Coredll.dll" _
    (ByVal hKey As Integer, ByVal lpValueName As String) As Integer

    Private Declare Function RegCloseKey Lib "Coredll.dll" _
    (ByVal hKey As Integer) As Integer

    ''' <summary>
    ''' Enumerates the subkeys of a registry key.
    ''' </summary>
    Declare Function RegEnumKeyExW Lib "Coredll.dll" _
    (ByVal hKey As Integer, ByVal dwIndex As Integer, _
    ByVal lpName As String, ByRef lpcbName As Integer, ByVal lpReserved As Integer, _
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClass As String, ByRef lpcbClass As Integer, ByRef lpftLastWriteTime As IntPtr) As Integer

    Private Declare Function RegEnumValueW Lib "coredll.dll" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpValueName As String, ByVal lpcbValueName As Integer, ByVal lpReserved As Integer, ByVal lpType As Integer, ByVal lpData As String, ByVal lpcbData As Integer) As Integer
#End Region

#Region "API Constants"

    ' Registry value types
    Private Const REG_SZ = 1
    Private Const REG_EXPAND_SZ = 2
    Private Const REG_BINARY = 3
    Private Const REG_DWORD = 4

    Private Const ERROR_NO_MORE_ITEMS = 259

    ''' <summary>
    '''  Specifies the root key to be associated with the subkey
    ''' </summary>
    ''' <remarks>This does NOT specify the key — only the ROOT</remarks>
    Public Enum RootKey
        ''' <summary>
        ''' These hex literals are Integer, so every root value is negative (&amp;H80000000 is
        ''' -2147483648). They are passed unchanged as the hKey argument of the API calls.
        ''' </summary>
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
    End Enum

    Public Enum KeyDisposition
        REG_CREATED_NEW_KEY = 1
        REG_OPENED_EXISTING_KEY = 2
    End Enum
#End Region

#Region "API Helper Class Enumerate WholeTrees"

    ''' <summary>
    ''' OpenKey returns -1 on failure, so the result is decided before CloseKey. CloseKey also
    ''' resets hKeyResult to 0 on success.
    ''' </summary>
    Public Shared Function KeyExists(ByVal RootKey As RootKey, ByVal SubKey As String) As Boolean
        Dim bExists As Boolean = False
        Dim hKeyResult As Integer = OpenKey(RootKey, SubKey)

        If hKeyResult = -1 Then
            bExists = False
        Else
            bExists = True
        End If
        ' Close the registry key. (Best programming practice)
        CloseKey(hKeyResult)

        Return bExists
    End Function

    ''' <summary>
    ''' This does not create SubKey. If the key cannot be opened (-1 or 0), nothing is written and
    ''' the default False is returned.
    ''' </summary>
    Public Shared Function SetString(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal ValueName As String, ByVal Value As String) As Boolean
        ' Open the key at the ROOT specified.
        Dim hKeyResult As Integer = OpenKey(RootKey, SubKey)
        Dim bReturn As Boolean

        If hKeyResult <= 0 Then
        Else
            bReturn = SetValueString(hKeyResult, ValueName, Value)

            CloseKey(hKeyResult)
            Return bReturn
        End If

    End Function

    ''' <summary>
    ''' This is an instance member, unlike the Shared readers and writers. If the key cannot be
    ''' opened, the registry is untouched and False is returned.
    ''' </summary>
    Public Function DeleteValue(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal ValueName As String) As Boolean

        ' Open the key at the ROOT specified.
        Dim hKeyResult As Integer = OpenKey(RootKey, SubKey)

        If hKeyResult <= 0 Then
        Else
            Dim bDeleted As Boolean = (RegDeleteValue(hKeyResult, ValueName) = 0)
            CloseKey(hKeyResult)
            Return bDeleted
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing when the key cannot be opened, but "" when the value is missing or is not a
    ''' string type. Callers can tell the two cases apart.
    ''' </summary>
    Public Shared Function GetString(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal ValueName As String) As String
        ' Open the key at the ROOT specified.
        Dim hKeyResult As Integer = OpenKey(RootKey, SubKey)
        Dim strReturn As String

        If hKeyResult <= 0 Then

            Return Nothing
        Else
            strReturn = QueryValueString(hKeyResult, ValueName)

            CloseKey(hKeyResult)
            Return strReturn
        End If


    End Function

    ''' <summary>
    ''' Returns Nothing if the key is missing or the value is not REG_BINARY.
    ''' </summary>
    Public Shared Function GetOwnerName() As String
        Dim ownerName As String
        Dim bytes() As Byte = GetBinary(RootKey.HKEY_CURRENT_USER, "ControlPanel\Owner", "Owner")

        If IsNothing(bytes) Then
            Return Nothing
        End If

        ' result comes back as unicode
        ownerName = System.Text.Encoding.Unicode.GetString(bytes, 0, bytes.Length)

        ' keep everything before the first null
        ownerName = ownerName.Split(Chr(0))(0)

        Return ownerName
    End Function

    ''' <summary>
    ''' The key is opened and closed around a single read. The array comes from QueryValueBinary
    ''' and holds exactly the stored bytes.
    ''' </summary>
    Public Shared Function GetBinary(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal ValueName As String) As Byte()
        ' Open the key at the ROOT specified.
        Dim hKeyResult As Integer = OpenKey(RootKey, SubKey)
        Dim bytes() As Byte

        If hKeyResult <= 0 Then
            Return Nothing
        Else
            bytes = QueryValueBinary(hKeyResult, ValueName)

            ' Close the registry key. (Best programming practice)
            CloseKey(hKeyResult)
            Return bytes
        End If
    End Function

    ''' <summary>
    ''' RegCreateKeyExW also opens an existing key, so True means the key now exists, not that it
    ''' was new. The disposition returned by CreateKey is not used here.
    ''' </summary>
    Public Shared Function NewKey(ByVal RootKey As RootKey, ByVal SubKey As String) As Boolean
        Dim hKeyResult As Integer
        Dim bResult As Boolean
        Dim disposition As KeyDisposition = KeyDisposition.REG_CREATED_NEW_KEY

        hKeyResult = CreateKey(RootKey, SubKey, Nothing, disposition)
        If (hKeyResult = 0) Then
            bResult = False
        Else
            CloseKey(hKeyResult)
            bResult = True
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Enumerates the subkeys of a registry key.
    ''' </summary>
    Function EnumKey(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal Index As Integer) As String
        Dim retval As Integer ' 0 if success else error code
        Dim hKeyResult As Integer ' Handle to opened key
        Dim retlen As Integer ' Length of data retrieved
        Dim reserved As Integer = 0 ' Reserved integer
        Dim nulstr As String = Nothing ' Empty string
        Dim notused As IntPtr ' Unused pointer
        Dim name As String = Space(255)

        ' Open key
        hKeyResult = OpenKey(RootKey, SubKey)

        retlen = Len(name)
        retval = RegEnumKeyExW(hKeyResult, Index, name, retlen, 0, nulstr, reserved, notused)
        CloseKey(hKeyResult)

        ' ERROR_NO_MORE_ITEMS past the last subkey, or any other error: no name
        If retval <> 0 Then Return Nothing
        Return Left(name, retlen)
    End Function
#End Region

#Region "API Helper Classes to Manage Registry Keys"

    ''' <summary>
    ''' Open the specified key
    ''' </summary>
    ''' <param name="RootKey">This param can only be one of the root keys specified by the RootKey enumerated type</param>
    ''' <param name="SubKey">This param specifies key to be opened at the root
    ''' NOTE - The is NOT the value but just the name of the key.</param>
    ''' <returns> This function returns the handle of the open key if successful, or -1 if it fails
    ''' </returns>
    Private Shared Function OpenKey(ByVal RootKey As RootKey, ByVal SubKey As String) As Integer
        Dim hKeyResult As Integer = 0
        Dim lResult As Integer
        Dim chars(SubKey.Length - 1) As Char


        Try
            chars = SubKey.ToCharArray()

            ' Save the handle of the open registry key
            lResult = RegOpenKeyExW(RootKey, SubKey, 0, 0, hKeyResult)
        Catch ex As Exception
            ' An exception and a nonzero API result both end as -1.
            hKeyResult = -1
        End Try

        ' If the operation wasn't successful, return -1
        If lResult <> 0 Then
            hKeyResult = -1
        End If

        ' Return the open key handle
        OpenKey = hKeyResult

    End Function

    ''' <summary>
    ''' Open or create the specified registry key
    ''' </summary>
    ''' <param name="RootKey">This param can only be one of the root keys specified by the RootKey enumerated type</param>
    ''' <param name="SubKey">This param specifies key to be opened or created at the root.  
    ''' NOTE - This is NOT the Value, but the name of the actual Key.</param>
    ''' <returns> This function returns the handle of the open key if successful, 
    ''' or zero if it fails.</returns>
    Public Shared Function CreateKey(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal KeyClass As String, ByRef Disposition As KeyDisposition) As Integer
        Dim hKeyResult, rc As Integer
        rc = 0
        Dim chars(SubKey.Length - 1) As Char
        Dim lSecurity As Integer = 0
        Dim lError As Integer = 0

        Try
            chars = SubKey.ToCharArray()

            ' Save the handle of the key
            lError = RegCreateKeyExW(RootKey, SubKey, 0, KeyClass, 0, 0, lSecurity, hKeyResult, rc)
        Catch Exp As Exception
            MsgBox("Exception creating key: " & Exp.Message)
        End Try

        ' If the operation failed, report the error
        If lError <> 0 Then
            MsgBox("Failed to create key: " & lError.ToString)
        Else
            Disposition = rc
        End If

        ' Return the handle of the registry key
        CreateKey = hKeyResult

    End Function

    ''' <summary>
    ''' Retrieve an integer value from the registry (REG_DWORD type)
    ''' </summary>
    ''' <param name="hKey">This parameter is the handle of the key to be queried</param>
    ''' <param name="ValueName">This parameter is the name of the value to be queried.
    ''' NOTE - This is NOT the key that you are querying, but the VALUE name.</param>
    ''' <returns>The function returns the value retrieved if successful
    ''' If the function fails, the return value is zero.</returns>
    Public Function QueryValueInteger(ByVal hKey As Integer, ByVal ValueName As String) As Integer
        Dim lResult As Integer
        Dim lValueType As Integer = 0
        Dim lDataLen As Integer = 0
        Dim baValueBytes() As Byte = Nothing

        ' The first call passes no buffer and only reports the type and the byte count in
        ' lDataLen. The second call fills the buffer.
        RegQueryValueExW(hKey, ValueName, 0, lValueType, baValueBytes, lDataLen)

        ' ReDim x(n) gives n + 1 elements. A 4-byte DWORD gets a 5-byte buffer, and ToInt32 reads
        ' only the first 4.
        ReDim baValueBytes(lDataLen)

        RegQueryValueExW(hKey, ValueName, 0, lValueType, baValueBytes, lDataLen)

        If lValueType = REG_DWORD Then
            lResult = System.BitConverter.ToInt32(baValueBytes, 0)
        Else
            lResult = 0
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' This function retrieves a Byte array value from the registry (REG_BINARY type)
    ''' </summary>
    ''' <param name="hKey">This parameter is the handle of the key to be queried</param>
    ''' <param name="ValueName">This parameter is the name of the value to be queried
    ''' NOTE - This is NOT the key that you are querying, but the VALUE name.</param>
    Public Shared Function QueryValueBinary(ByVal hKey As Integer, ByVal ValueName As String) As Byte()
        Dim baValueBytes() As Byte
        Dim baReturnBytes() As Byte
        Dim lValueType As Integer = 0
        Dim lDataLen As Integer = 0


        ' If the value is missing, lDataLen and lValueType stay 0. The buffer is then empty
        ' and Nothing is returned.
        RegQueryValueExW(hKey, ValueName, 0, lValueType, baValueBytes, lDataLen)

        ' ReDim x(n) gives n + 1 elements, so the array holds exactly the stored bytes.
        ReDim baValueBytes(lDataLen - 1)

        RegQueryValueExW(hKey, ValueName, 0, lValueType, baValueBytes, lDataLen)

        ' Only REG_BINARY is accepted. A DWORD or string value with the same name returns Nothing.
        If lValueType = REG_BINARY Then
            baReturnBytes = baValueBytes
        Else
            baReturnBytes = Nothing
        End If
        Return baReturnBytes
    End Function
    ''' <summary>
    ''' This function retrieves a string value from the registry
    ''' (REG_SZ)
    ''' </summary>
    ''' <param name="hKey">This parameter is the handle of the key to be queried.</param>
    ''' <param name="ValueName">This parameter is the name of the value to be queried.</param>
    Public Shared Function QueryValueString(ByVal hKey As Integer, ByVal ValueName As String) As String
        Dim baValueBytes() As Byte
        Dim strResult As String
        Dim lValueType As Integer = 0
        Dim lDataLen As Integer = 0

        RegQueryValueExW(hKey, ValueName, 0, lValueType, baValueBytes, lDataLen)

        ReDim baValueBytes(lDataLen)

        RegQueryValueExW(hKey, ValueName, 0, lValueType, baValueBytes, lDataLen)


        ' REG_EXPAND_SZ is returned as stored. Nothing in it is expanded.
        If lValueType = REG_SZ Or lValueType = REG_EXPAND_SZ Then
            ' This works for strings
            strResult = System.Text.Encoding.Unicode.GetString(baValueBytes, 0, lDataLen).TrimEnd(ChrW(0))
        Else
            ' All else fails, this function fails!
            strResult = ""
        End If
        Return strResult

    End Function

    ''' <summary>
    ''' This function creates a new value, or updates a value.  
    ''' This is for REG_DWORD values
    ''' </summary>
    ''' <param name="hKey">This parameter is the handle of the key to be queried.</param>
    ''' <param name="ValueName">This parameter is the name of the value to be created, or updated.</param>
    ''' <param name="Value">This parameter is the long value to be written.</param>
    Public Function SetValueInteger(ByVal hKey As Integer, ByVal ValueName As String, ByVal Value As Integer) As Boolean
        Dim baData() As Byte
        Dim lResult As Integer

        ' Turn the long into 4 bytes to pass in.
        ' This is the most efficient way to do it.
        baData = System.BitConverter.GetBytes(Value)

        Try
            ' Had I declared the call right I could pass in a long instead of byte array
            lResult = RegSetValueExW(hKey, ValueName, 0, REG_DWORD, baData, baData.GetLength(0))

            ' A nonzero API result raises a modal MsgBox and returns False.
            If lResult <> 0 Then
                MsgBox("Failed to set value: " & lResult.ToString)
                SetValueInteger = False
                Exit Function
            End If
        Catch Exp As Exception
            MsgBox("Exception setting value: " & Exp.Message)
            Return False
        End Try
        SetValueInteger = True

    End Function
    ''' <summary>
    ''' This function creates a new value, or updates a value.  This is for REG_SZ values
    ''' </summary>
    ''' <param name="hKey">This parameter is the handle of the key to be queried.</param>
    ''' <param name="ValueName">This parameter is the name of the value to be created, or updated.</param>
    ''' <param name="Value">This parameter is the string value to be written.</param>
    Public Shared Function SetValueString(ByVal hKey As Integer, ByVal ValueName As String, ByVal Value As String) As Boolean
        Dim baData() As Byte
        Dim lResult As Integer
        ' Convert a string to bytes
        ReDim baData(System.Text.Encoding.Unicode.GetByteCount(Value) + 1)
        System.Text.Encoding.Unicode.GetBytes(Value, 0, Len(Value), baData, 0)

        baData(baData.GetUpperBound(0)) = 0

        Try

            lResult = RegSetValueExW(hKey, ValueName, 0, REG_SZ, baData, baData.GetLength(0))

            If lResult <> 0 Then
                MsgBox("Failed to set value: " & lResult.ToString)
                SetValueString = False
                Exit Function
            End If
        Catch Exp As Exception
            MsgBox("Exception setting value: " & Exp.Message)
            Return False
        End Try
        SetValueString = True

    End Function
    ''' <summary>
    ''' This function creates a new value, or updates a value.  This is for REG_BINARY values
    ''' </summary>
    ''' <param name="hKey">This parameter is the handle of the key to be queried.</param>
    ''' <param name="ValueName">This parameter is the name of the value to be created, or updated.</param>
    ''' <param name="Value">This parameter is the Byte array value to be written.</param>
    Public Function SetValueBinary(ByVal hKey As Integer, ByVal ValueName As String, ByVal Value() As Byte) As Boolean

        Try
            Dim lResult As Integer = RegSetValueExW(hKey, ValueName, 0, REG_BINARY, Value, Value.GetLength(0))

            If lResult <> 0 Then
                MsgBox("Failed to set value key: " & lResult.ToString)
                SetValueBinary = False
                Exit Function
            End If
        Catch Exp As Exception
            MsgBox("Exception setting value: " & Exp.Message)
            Return False
        End Try
        SetValueBinary = True

    End Function

    ''' <summary>
    ''' This function closes an open registry key.
    ''' </summary>
    Public Shared Function CloseKey(ByRef hKey As Integer) As Boolean
        Dim lreturn As Integer

        ' Closes an open registry key
        lreturn = RegCloseKey(hKey)

        If lreturn <> 0 Then
            CloseKey = False
            Exit Function
        End If
        hKey = 0

        Return True
    End Function


    ''' <summary>
    '''Function to take the string value of the root key that is passed in and
    '''return the numeric value of the actual root key
    ''' </summary>
    ''' <param name="KeyName">Name of the root key to be converted</param>
    ''' <returns>Returns the value of the root key, if a value cannot be
    ''' obtained 0 is returned</returns>
    Public Function RootNameToValue(ByVal KeyName As String) As RootKey
        If KeyName.Equals(RootKey.HKEY_LOCAL_MACHINE.ToString) Then
            Return RootKey.HKEY_LOCAL_MACHINE
        ElseIf KeyName.Equals(RootKey.HKEY_CLASSES_ROOT.ToString) Then
            Return RootKey.HKEY_CLASSES_ROOT
        ElseIf KeyName.Equals(RootKey.HKEY_CURRENT_USER.ToString) Then
            Return RootKey.HKEY_CURRENT_USER
        ElseIf KeyName.Equals(RootKey.HKEY_USERS.ToString) Then
            Return RootKey.HKEY_USERS
        Else
            Return 0
        End If
    End Function

#End Region


End Class
