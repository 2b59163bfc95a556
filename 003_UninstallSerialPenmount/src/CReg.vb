Imports System.Runtime.InteropServices
<Module: DefaultCharSet(CharSet.Unicode)>
''' <summary>
''' Registry class
''' </summary>
''' <remarks>for Regitstry LoadDriver and UnLoadDriver ONLY</remarks>
Public Class CReg
    ''' <summary>
    ''' As Int32, &amp;H80000002 is negative (-2147483646); intPtrkeyName derives the other root
    ''' handles from it by offset.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Int32 = &H80000002 ' 0x80000002
    Public Const ERROR_SUCCESS As Int32 = 0
    Public Shared HKCR As IntPtr
    Public Shared HKCU As IntPtr
    Public Shared HKLM As IntPtr = intPtrkeyName("HKLM")
    Public Shared HKU As IntPtr
    ' The CreateKeyEx function creates the specified registry key.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegCreateKeyEx(ByVal hkey As IntPtr, _
        ByVal lpSubKey As String, ByVal Reserved As Int32, _
        ByVal lpClass As System.Text.StringBuilder, _
        ByVal dwOptions As Int32, ByVal samDesired As KeyAccess, _
        ByVal lpSecurityAttributes As IntPtr, ByRef phkResult As IntPtr, _
        ByRef lpdwDisposition As Int32) As Int32
    End Function

    ' The RegSetValueEx function stores data in the value field of an open registry key. 
    ' It can also set additional value and type information.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegSetValueEx(ByVal hkey As IntPtr, _
        ByVal lpValueName As String, ByVal Reserved As Int32, _
        ByVal dwType As KeyType, ByVal lpData() As Byte, _
        ByVal cbData As Int32) As Int32
    End Function

    ' The RegOpenKeyEx function opens the specified registry key. 
    ' Note that key names are not case sensitive.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegOpenKeyEx(ByVal hkey As IntPtr, _
        ByVal lpSubKey As String, ByVal ulOptions As Int32, _
        ByVal samDesired As KeyAccess, ByRef phkResult As IntPtr) As Int32
    End Function

    ' The RegQueryValueEx function retrieves the type and data for
    ' the specified value name associated with an open registry key.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegQueryValueEx(ByVal hkey As IntPtr, _
        ByVal lpValueName As String, ByVal lpReserved As IntPtr, _
        ByRef lpType As KeyType, ByVal lpData() As Byte, _
        ByRef lpcbData As Int32) As Int32
    End Function

    ' The RegDeleteKey function deletes the specified registry key.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegDeleteKey(ByVal hkey As IntPtr, _
        ByVal subkeyName As String) As Int32
    End Function

    ' The RegDeleteValue function removes a named value from the specified registry key.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegDeleteValue(ByVal hkey As IntPtr, _
        ByVal valueName As String) As Int32
    End Function

    ' The RegCloseKey function releases the handle of the specified key.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegCloseKey(ByVal hkey As IntPtr) As Int32
    End Function

    ' The RegEnumKeyEx function enumerates subkeys of the specified open registry key. 
    ' Note that key names are not case sensitive.
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegEnumKeyEx(ByVal hkey As IntPtr, _
        ByVal dwIndex As Int32, ByVal lpName() As Byte, ByRef lpcbName As Int32, _
        ByVal lpReserved As Int32, ByVal lpClass As String, ByRef lpcbClass As Int32, _
        ByVal lpftLastWriteTime As Int32) As Int32
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function RegEnumKey( _
        ByVal hKey As IntPtr, _
        ByVal dwIndex As Int32, _
        ByVal lpName As String, _
        ByVal cbName As Int32 _
    ) As Int32
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function ActivateDevice(ByVal lpszDevKey As String, _
        ByVal dwClientInfo As Int32) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function DeactivateDevice(ByVal hDevice As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function RegFlushKey(ByVal hkey As IntPtr) As Int32
    End Function

    ' Registry access enumeration.
    Enum KeyAccess
        None = 0
        QueryValue = 1
        SetValue = 2
        CreateSubKey = 4
        EnumerateSubKeys = 8
        Notify = 16
        CreateLink = 32
    End Enum

    ' Registry value type enumeration.
    Enum KeyType
        NoKey = 0
        StringKey = 1
        DwordKey = 4
    End Enum

    ''' <summary>
    ''' Maps a root name to its predefined handle: HKCR 0x80000000, HKCU 0x80000001, HKLM
    ''' 0x80000002, HKU 0x80000003. Any other name falls through the Select and returns the default,
    ''' IntPtr.Zero.
    ''' </summary>
    Public Shared Function intPtrkeyName(ByVal strhkeyName As String) As IntPtr
        Select Case strhkeyName
            Case "HKCR"
                Return New IntPtr(CReg.HKEY_LOCAL_MACHINE - 2)

            Case "HKCU"
                Return New IntPtr(CReg.HKEY_LOCAL_MACHINE - 1)

            Case "HKLM"
                Return New IntPtr(CReg.HKEY_LOCAL_MACHINE)

            Case "HKU"
                Return New IntPtr(CReg.HKEY_LOCAL_MACHINE + 1)
        End Select
    End Function

    ' Create a key.
    Public Shared Function CreateKey(ByVal RootKey As IntPtr, _
        ByVal keyName As String) As Int32
        Dim hResults As IntPtr = IntPtr.Zero
        Dim lpdwDisposition As Int32 = 0
        Try
            ' The return code is evaluated before the Finally block closes the new handle, so
            ' callers get the status but never an open key.
            Return CReg.RegCreateKeyEx(RootKey, keyName, 0, Nothing, _
                0, KeyAccess.None, IntPtr.Zero, hResults, lpdwDisposition)
        Finally
            ' Close the key, if it was created.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ' Create a string value.
    Public Shared Function CreateValueString(ByVal RootKey As IntPtr, _
        ByVal keyName As String, ByVal valueName As String, _
        ByVal stringData As String) As Int32
        Dim hResults As IntPtr = IntPtr.Zero
        Try
            Dim ret As Int32 = CReg.RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hResults)
            If ERROR_SUCCESS <> ret Then Return ret

            Dim encoder As System.Text.Encoding = _
                System.Text.Encoding.Unicode
            ' The trailing Chr(0) stores the terminator with the data; "abc" becomes 8 bytes of
            ' UTF-16, four characters at two bytes each.
            Dim byteString() As Byte = encoder.GetBytes(stringData & _
                Chr(0))
            Return CReg.RegSetValueEx(hResults, valueName, 0, _
                CReg.KeyType.StringKey, byteString, byteString.Length)
        Finally
            ' Close the key, if it is open.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ' Create a DWORD value.
    Public Shared Function CreateValueDWORD(ByVal RootKey As IntPtr, _
        ByVal keyName As String, ByVal valueName As String, _
        ByVal dwordData As Int32) As Int32
        Dim hResults As IntPtr = IntPtr.Zero
        Try
            Dim ret As Int32 = CReg.RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hResults)
            If ERROR_SUCCESS <> ret Then Return ret

            ' BitConverter gives four bytes in the machine's byte order; REG_DWORD data is
            ' little-endian, so they match on little-endian hardware.
            Dim byteDword() As Byte = BitConverter.GetBytes(dwordData)
            Return CReg.RegSetValueEx(hResults, valueName, 0, _
                CReg.KeyType.DwordKey, byteDword, byteDword.Length)
        Finally
            ' Close the key, if it is open.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ' Get  a string value.
    Public Shared Function GetStringValue(ByVal RootKey As IntPtr, _
        ByVal keyName As String, ByVal valueName As String, _
        ByRef stringResult As String) As Int32
        Dim data() As Byte = Nothing
        ' The starting size only matters to the first query, which passes no buffer; that call
        ' replaces it with the value's real size in bytes.
        Dim byteBufferSize As Int32 = 255 ' 128 char string.
        Dim kt As CReg.KeyType = CReg.KeyType.NoKey
        Dim hResults As IntPtr = IntPtr.Zero
        Try
            Dim ret As Int32 = CReg.RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hResults)
            If ERROR_SUCCESS <> ret Then Return ret

            ' Check the type and buffer size required.
            ret = CReg.RegQueryValueEx(hResults, valueName, _
                IntPtr.Zero, kt, data, byteBufferSize)
            ' Once the size is known the buffer is made with New Byte(n), which allocates n + 1
            ' bytes, one spare; the second query overwrites the size with the byte count actually
            ' read.
            If ERROR_SUCCESS <> ret Then Return ret

            ' Resize buffer, allocating plenty of space for the 
            ' trailing zeros.
            data = New Byte(byteBufferSize) {}

            ' Read the data.
            ret = CReg.RegQueryValueEx(hResults, valueName, _
                IntPtr.Zero, kt, data, byteBufferSize)
            ' The decoded count drops the last two bytes, the UTF-16 terminator: a stored "COM1"
            ' is 10 bytes and yields 8 bytes, four characters. This assumes the data ends in a
            ' two-byte terminator.
            If ERROR_SUCCESS <> ret Then Return ret

            ' Return the string, taking everything to byteBufferSize 
            ' minus one the trailing zero to avoid double zeros.
            stringResult = System.Text.Encoding.Unicode.GetString( _
                data, 0, Math.Max(byteBufferSize - 2, 0))
            Return ERROR_SUCCESS
        Finally
            ' Close the key, if it is open.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ' Get a DWORD value.
    Public Shared Function GetDWORDValue(ByVal RootKey As IntPtr, _
        ByVal keyName As String, ByVal valueName As String, _
        ByRef dwordResult As Int32) As Int32
        Dim hResults As IntPtr = IntPtr.Zero
        Try
            Dim ret As Int32 = CReg.RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hResults)
            If ERROR_SUCCESS <> ret Then Return ret

            ' Get DWORD size
            Dim data() As Byte = Nothing
            Dim bytebuff As Int32 = 0
            Dim kt As CReg.KeyType = CReg.KeyType.NoKey

            ' This query only reports the size; its result is not checked, and the buffer below is
            ' sized from Int32 regardless.
            ret = CReg.RegQueryValueEx(hResults, valueName, _
                    IntPtr.Zero, kt, Nothing, bytebuff)

            ' Create the right size buffer
            data = New Byte(Marshal.SizeOf(GetType(Int32))) {}
            ' Marshal.SizeOf(Int32) is 4 and New Byte(4) makes five bytes, so five are offered;
            ' only the first four are read back.
            bytebuff = data.Length
            kt = CReg.KeyType.NoKey
            ret = CReg.RegQueryValueEx(hResults, valueName, _
                IntPtr.Zero, kt, data, bytebuff)
            If ERROR_SUCCESS <> ret Then Return ret

            dwordResult = BitConverter.ToInt32(data, 0)
            Return ERROR_SUCCESS
        Finally
            ' Close the key, if it is open.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ' Delete a value.
    Public Shared Function DeleteValue(ByVal RootKey As IntPtr, _
        ByVal keyName As String, ByVal valueName As String) As Int32
        Dim hResults As IntPtr = IntPtr.Zero
        Try
            Dim ret As Int32 = CReg.RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hResults)
            If ERROR_SUCCESS <> ret Then Return ret
            Return CReg.RegDeleteValue(hResults, valueName)
        Finally
            ' Close the key, if it is open.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ' Delete a key.
    Public Shared Function DeleteKey(ByVal RootKey As IntPtr, _
        ByVal keyName As String) As Int32
        Return CReg.RegDeleteKey(RootKey, keyName)
    End Function

    ' Enumerate a key, getting back at most 50 subkeys.
    Public Shared intStep As Integer
    ''' <summary>
    ''' Fills strName from index 0 with up to 50 subkey names of keyName and returns how many were
    ''' found when enumeration stops; strName must already have at least 50 slots. If the key cannot
    ''' be opened, the open error code is returned instead.
    ''' </summary>
    Public Shared Function EnumKey(ByVal RootKey As IntPtr, _
        ByVal keyName As String, ByRef strName() As String) As Int32
        Dim hResults As IntPtr = IntPtr.Zero
        Dim index As Int32 = 0

        Try
            Dim ret As Int32 = CReg.RegOpenKeyEx(RootKey, keyName, 0, _
                KeyAccess.None, hResults)
            If ERROR_SUCCESS <> ret Then Return ret

            ' Get at most 50 subkeys.
            Dim byteCount As Int32 = 100 ' Size of the name buffer in characters.
            Dim encoder As System.Text.Encoding = _
                 System.Text.Encoding.Unicode


            ' byteBuff(200) is 201 bytes, room for the 100 UTF-16 characters that byteCount offers the call.
            Dim byteBuff(200) As Byte
            While index < 50
                ret = CReg.RegEnumKeyEx(hResults, _
                     index, byteBuff, byteCount, 0, 0, 0, 0)
                If ERROR_SUCCESS = ret Then
                    strName(index) = encoder.GetString(byteBuff, 0, byteCount * 2)
                    index = index + 1
                    intStep = byteBuff.Length
                    ' The call overwrites byteCount with the length in characters of the name it
                    ' returned, so it must be reset before the next index.
                    byteCount = 100  ' Next key, max.
                Else
                    ' Return the number of subkeys found.
                    Return index
                End If
            End While
            Return index
        Finally
            ' Close the key, if it is open.
            If IntPtr.Zero.ToInt32 <> hResults.ToInt32 Then CReg.RegCloseKey(hResults)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ActivateDevice handle as Int32; 0 means the device was not loaded, and an
    ''' exception also yields 0 because the Catch returns nothing.
    ''' </summary>
    Public Shared Function LoadDriver(ByVal strKeyPath As String) As Int32

        Try
            Dim ptr As IntPtr

            ptr = CReg.ActivateDevice(strKeyPath, 0)
            Return ptr.ToInt32
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Stops the driver whose active key is strKeyPath, using the handle stored in that key's Hnd
    ''' value. Nothing is returned, so the result is always 0; failures only show a message or are
    ''' swallowed.
    ''' </summary>
    Public Shared Function UnLoadDriver(ByVal strKeyPath As String) As Int32
        Try
            Dim ptr As IntPtr
            Dim bFlag As Boolean
            Dim nHnd As Integer
            ' A missing or unreadable Hnd value leaves the driver running without any message.
            If CReg.GetDWORDValue(CReg.HKLM, strKeyPath, "Hnd", nHnd) = ERROR_SUCCESS Then
                ptr = New IntPtr(nHnd)
                bFlag = CReg.DeactivateDevice(ptr)
                If bFlag = False Then
                    MessageBox.Show("Deactive driver(Hnd =" & nHnd & ") fail!")
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
