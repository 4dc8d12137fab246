''' <summary>
''' Wraps the native registry calls using Integer handles: callers open or create a key, read or
''' write values through the handle, then hand it to CloseKey. Most failures show a message box
''' rather than throwing.
''' </summary>
Public Class Registry

#Region "Registry Class"

    ''' <summary>
    ''' Predefined root handles, passed straight through as the hKey argument of the native calls.
    ''' </summary>
    Public Enum RootKey As Integer
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
    End Enum

    ''' <summary>
    ''' Filled in by CreateKey from the disposition that the native create call reports.
    ''' </summary>
    Public Enum KeyDisposition As Integer
        REG_CREATED_NEW_KEY = &H1
        REG_OPENED_EXISTING_KEY = &H2
    End Enum

    Private Declare Function RegOpenKeyExW Lib "Coredll.dll" (ByVal hKey As Int32, ByVal lpSubKey As String, _
                                                            ByVal ulOptions As Int32, ByVal samDesired As Int32, _
                                                            ByRef phkResult As Int32) As Int32

    ' lpClass goes as a plain string: Mono fails to hand back a Nothing given for a VB string parameter.
    Private Declare Function RegCreateKeyExW Lib "Coredll.dll" (ByVal hKey As Int32, ByVal lpSubKey As String, _
                                                            ByVal lpReserved As Int32, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClass As String, _
                                                            ByVal dwOptions As Int32, ByVal samDesired As Int32, _
                                                            ByRef lpSecurityAttributes As Int32, ByRef phkResult As Int32, _
                                                            ByRef lpdwDisposition As Int32) As Int32

    Private Declare Function RegQueryValueExW Lib "Coredll.dll" (ByVal hKey As Int32, ByVal lpValueName As String, _
                                                        ByVal lpReserved As Int32, ByRef lpType As Int32, _
                                                        ByVal lpData As Byte(), ByRef lpcbData As Int32) As Int32

    Private Declare Function RegSetValueExW Lib "Coredll.dll" (ByVal hKey As Int32, ByVal lpValueName As String, _
                                                                ByVal lpReserved As Int32, ByVal lpType As Int32, _
                                                                ByVal lpData As Byte(), ByVal lpcbData As Int32) As Int32

    Private Declare Function RegCloseKey Lib "Coredll.dll" (ByVal hKey As Int32) As Int32

    ''' <summary>
    ''' Value type codes; the query methods compare the type returned by the native call against
    ''' these before converting the bytes.
    ''' </summary>
    Private Const REG_SZ As Int32 = 1
    Private Const REG_EXPAND_SZ As Int32 = 2
    Private Const REG_BINARY As Int32 = 3
    Private Const REG_DWORD As Int32 = 4

    Private Const KEY_ALL_ACCESS As Int32 = &H3F

    ''' <summary>
    ''' Reads a string value under HKEY_LOCAL_MACHINE; strResult is only assigned when the handle is
    ''' nonzero, so a key that cannot be opened gives Nothing.
    ''' </summary>
    Public Shared Function Get_Registry_Value(ByVal sKey As String, ByVal sItem As String) As String
        Dim intHkey As Integer
        Dim strResult As String
        ' Open local machines key
        intHkey = Registry.OpenKey(RootKey.HKEY_LOCAL_MACHINE, sKey)
        If intHkey <> 0 Then
            ' Stored strings usually carry their terminator, so null characters are stripped;
            ' "abc" read back as "abc" plus Chr(0) becomes "abc".
            strResult = Replace(Registry.QueryValueString(intHkey, sItem), Chr(0), "")
        End If
        Registry.CloseKey(intHkey)

        Return strResult
    End Function

    Public Shared Function Save_Registry_String(ByVal sKey As String, ByVal Sitem As String, ByVal sKeyValue As String) As Boolean
        Dim intHkey As Integer
        Dim Result As Integer
        Dim blnResult As Boolean
        Dim intExistingKey As KeyDisposition = 0
        ' Creates the key under HKEY_LOCAL_MACHINE if it is absent and closes that handle, then
        ' reopens it with KEY_ALL_ACCESS, and that handle is the one used for the write.
        intHkey = Registry.CreateKey(Registry.RootKey.HKEY_LOCAL_MACHINE, sKey, Nothing, intExistingKey)
        CloseKey(intHkey)
        Result = RegOpenKeyExW(RootKey.HKEY_LOCAL_MACHINE, sKey, 0, KEY_ALL_ACCESS, intHkey)
        blnResult = SetValueString(intHkey, Sitem, sKeyValue)
        CloseKey(intHkey)
        Return blnResult
    End Function

    ''' <summary>
    ''' Same create, reopen, write and close sequence as Save_Registry_String, but under
    ''' HKEY_CURRENT_USER.
    ''' </summary>
    Public Shared Function Save_Registry_String_CU(ByVal sKey As String, ByVal Sitem As String, ByVal sKeyValue As String) As Boolean
        Dim intHkey As Integer
        Dim Result As Integer
        Dim blnResult As Boolean
        Dim intExistingKey As KeyDisposition = 0
        intHkey = Registry.CreateKey(Registry.RootKey.HKEY_CURRENT_USER, sKey, Nothing, intExistingKey)
        CloseKey(intHkey)
        Result = RegOpenKeyExW(RootKey.HKEY_CURRENT_USER, sKey, 0, KEY_ALL_ACCESS, intHkey)
        blnResult = SetValueString(intHkey, Sitem, sKeyValue)
        CloseKey(intHkey)
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns the handle written by the native open; result starts at 0, which Get_Registry_Value
    ''' treats as failure.
    ''' </summary>
    Public Shared Function OpenKey(ByVal RootKey As RootKey, ByVal SubKey As String) As Int32
        Dim result As Int32 = 0
        Dim openResult As Integer = 0

        Try
            openResult = RegOpenKeyExW(RootKey, SubKey, 0, 0, result)

        Catch ex As Exception
            MsgBox("Exception opening key: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Opens the subkey, creating it first if needed; on success Disposition reports which of the
    ''' two happened, while on a nonzero status a message box shows the code and Disposition is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function CreateKey(ByVal RootKey As RootKey, ByVal SubKey As String, ByVal KeyClass As String, ByRef Disposition As KeyDisposition) As Int32
        Dim result As Int32 = 0
        Dim liDisposition As Int32 = 0
        Dim liSecurityAttributes As Int32 = 0
        Dim createResult As Integer = 0

        Try
            createResult = RegCreateKeyExW(RootKey, SubKey, 0, KeyClass, 0, 0, liSecurityAttributes, result, liDisposition)

        Catch ex As Exception
            MsgBox("Exception creating key: " & ex.Message)
        End Try

        If createResult <> 0 Then
            MsgBox("Failed to create key: " & createResult.ToString())
        Else
            Disposition = CType(liDisposition, KeyDisposition)
        End If

        Return result
    End Function

    Public Shared Function QueryValueInteger(ByVal hKey As Int32, ByVal ValueName As String) As Int32
        Dim liType As Int32 = 0
        Dim liCount As Int32 = 0
        Dim lbData As Byte() = Nothing
        Dim result As Int32 = 0
        Dim queryResult As Int32 = 0

        ' Two-call pattern: the first call passes no buffer, so the native call only reports the
        ' data size into liCount; the buffer is then sized and the call repeated to fill it.
        queryResult = Registry.RegQueryValueExW(hKey, ValueName, 0, liType, lbData, liCount)

        ' New Byte(liCount) has upper bound liCount, so the array is one byte longer than the
        ' reported size; for a DWORD liCount is 4 and the array holds 5 bytes.
        lbData = New Byte(liCount) {}

        queryResult = Registry.RegQueryValueExW(hKey, ValueName, 0, liType, lbData, liCount)

        ' Any type other than a DWORD, including a missing value, yields 0, so a result of 0
        ' cannot tell absence from a stored zero.
        If liType = REG_DWORD Then
            result = BitConverter.ToInt32(lbData, 0)
        Else
            result = 0
        End If

        Return result
    End Function

    Public Shared Function QueryValueBinary(ByVal hKey As Int32, ByVal ValueName As String) As Byte()
        Dim liType As Int32 = 0
        Dim liCount As Int32 = 0
        Dim lbData As Byte() = Nothing

        Dim result As Byte() = Nothing

        Dim queryResult As Int32 = 0

        queryResult = Registry.RegQueryValueExW(hKey, ValueName, 0, liType, lbData, liCount)

        ReDim lbData(liCount)

        queryResult = Registry.RegQueryValueExW(hKey, ValueName, 0, liType, lbData, liCount)

        ' Returns the whole buffer, which is one byte longer than the stored data because of the
        ' ReDim bound; types other than binary give Nothing.
        If liType = REG_BINARY Then
            result = lbData
        Else
            result = Nothing
        End If

        Return result
    End Function

    Public Shared Function QueryValueString(ByVal hKey As Int32, ByVal ValueName As String) As String
        Dim liType As Int32 = 0
        Dim liCount As Int32 = 0
        Dim lbData As Byte() = Nothing

        Dim result As String = ""
        Dim queryResult As Int32 = 0

        queryResult = Registry.RegQueryValueExW(hKey, ValueName, 0, liType, lbData, liCount)

        ReDim lbData(liCount)

        queryResult = Registry.RegQueryValueExW(hKey, ValueName, 0, liType, lbData, liCount)

        If liType = REG_SZ Or liType = REG_EXPAND_SZ Then
            ' Decodes only the liCount bytes the second call reported and ignores the extra buffer
            ' byte; a REG_SZ "abc" with its terminator is 8 bytes and decodes to "abc" plus one
            ' Chr(0).
            result = System.Text.Encoding.Unicode.GetString(lbData, 0, liCount)
        Else
            result = ""
        End If

        Return result
    End Function


    ''' <summary>
    ''' Writes Value as a four-byte REG_DWORD in the platform's byte order; returns False only when
    ''' the native call reports a nonzero status.
    ''' </summary>
    Public Shared Function SetValueInteger(ByVal hKey As Int32, ByVal ValueName As String, ByVal Value As Int32) As Boolean

        Dim setResult As Int32 = 0

        Dim lpData As Byte() = BitConverter.GetBytes(Value)

        Try
            setResult = RegSetValueExW(hKey, ValueName, 0, REG_DWORD, lpData, lpData.GetLength(0))

            If setResult <> 0 Then
                MsgBox("Failed to set value: " & setResult.ToString())
                Return False
            End If

        Catch ex As Exception
            MsgBox("Exception setting value: " & ex.Message)
        End Try

        Return True

    End Function

    Public Shared Function SetValueString(ByVal hKey As Int32, ByVal ValueName As String, ByVal Value As String) As Boolean

        Dim setResult As Int32 = 0

        ' The upper bound is the byte count plus one, which adds two bytes: for "abc" GetByteCount
        ' is 6, the array is 8 bytes long, and indexes 6 and 7 stay zero as a UTF-16 null
        ' terminator.
        Dim lpData(System.Text.Encoding.Unicode.GetByteCount(Value) + 1) As Byte

        System.Text.Encoding.Unicode.GetBytes(Value, 0, Value.Length, lpData, 0)
        lpData(lpData.GetUpperBound(0)) = 0

        Try
            ' The length passed includes the terminator, so "abc" is stored as 8 bytes, the form
            ' QueryValueString and Get_Registry_Value expect to strip.
            setResult = (RegSetValueExW(hKey, ValueName, 0, REG_SZ, lpData, lpData.GetLength(0)))

            If setResult <> 0 Then
                MsgBox("Failed to set value: " & setResult.ToString())
                Return False
            End If

        Catch ex As Exception
            MsgBox("Exception setting value: " & ex.Message)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Writes the array unchanged as REG_BINARY, using its full length as the data size.
    ''' </summary>
    Public Shared Function SetValueBinary(ByVal hKey As Int32, ByVal ValueName As String, ByVal Value() As Byte) As Boolean

        Dim setResult As Int32 = 0

        Try
            setResult = (RegSetValueExW(hKey, ValueName, 0, REG_BINARY, Value, Value.GetLength(0)))

            If setResult <> 0 Then
                MsgBox("Failed to set value key: " & setResult.ToString())
                Return False
            End If

        Catch ex As Exception
            MsgBox("Exception setting value: " & ex.Message)
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Zeroes the caller's handle only when the close succeeds, so a reused variable no longer
    ''' holds a closed handle.
    ''' </summary>
    Public Shared Function CloseKey(ByRef hKey As Int32) As Boolean

        Dim closeResult As Int32 = RegCloseKey(hKey)

        If closeResult <> 0 Then
            Return False
        Else
            hKey = 0
            Return True
        End If

    End Function

    ''' <summary>
    ''' Matches the exact enum member name, case-sensitive, for example "HKEY_CURRENT_USER"; a name
    ''' that matches none falls through and returns the default value 0, which is none of the four
    ''' roots.
    ''' </summary>
    Public Shared Function RootNameToValue(ByVal KeyName As String) As RootKey

        If KeyName.Equals(RootKey.HKEY_LOCAL_MACHINE.ToString) = True Then
            Return RootKey.HKEY_LOCAL_MACHINE
        ElseIf KeyName.Equals(RootKey.HKEY_CLASSES_ROOT.ToString) = True Then
            Return RootKey.HKEY_CLASSES_ROOT
        ElseIf KeyName.Equals(RootKey.HKEY_CURRENT_USER.ToString) = True Then
            Return RootKey.HKEY_CURRENT_USER
        ElseIf KeyName.Equals(RootKey.HKEY_USERS.ToString) = True Then
            Return RootKey.HKEY_USERS
        End If

    End Function

#End Region

End Class
