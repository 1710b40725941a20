Imports System.Text.RegularExpressions
Imports System.Net.NetworkInformation
Imports System.Threading

Namespace SollaRio
Public Class Licensing

    ''' <summary>
    ''' Identifies what the 8-byte data field of a customer ID or registration key holds: a pair of
    ''' hardware values from CPUid and MacAddr, or a serial read from a SerialSource. It is stored
    ''' as the first byte of a customer ID and as byte 18 of a registration key.
    ''' </summary>
    Public Enum VTYPEENUM As Integer
        VTYPEUNKNOWN = 0
        VTYPEHARDWARE = 1
        VTYPENBXSERIAL = 2
    End Enum

    ''' <summary>
    ''' Each call builds a fresh encryptor or decryptor from the stored key and IV, so one instance
    ''' serves both directions. The provider's default CBC mode with PKCS7 padding rounds output up
    ''' to 8-byte blocks: 10 bytes become 16, and 22 bytes become 24.
    ''' </summary>
    Private Class TripleDesCipher
        Private objTripleDES As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Private g_CryptoKey As Byte()
        Private g_IV As Byte()
        Private objUT8 As New System.Text.UTF8Encoding

        Public Sub New(ByVal CryptoKey As Byte(), ByVal IV As Byte())
            g_CryptoKey = CryptoKey
            g_IV = IV
        End Sub

        Public Function Decrypt(ByVal cipherData As Byte()) As Byte()
            Return Transform(cipherData, objTripleDES.CreateDecryptor(g_CryptoKey, g_IV))
        End Function

        Public Function DecryptBase64String(ByVal sCipherText As String) As String
            Dim cipherData As Byte() = Convert.FromBase64String(sCipherText)
            Dim DecryptedData As Byte() = Transform(cipherData, objTripleDES.CreateDecryptor(g_CryptoKey, g_IV))
            Return objUT8.GetString(DecryptedData)
        End Function

        Public Function EncryptToBase64(ByVal sString As String) As String
            Dim plainData As Byte() = objUT8.GetBytes(sString)
            Dim encryptedData As Byte() = Transform(plainData, objTripleDES.CreateEncryptor(g_CryptoKey, g_IV))
            Return Convert.ToBase64String(encryptedData)
        End Function

        Public Function Encrypt(ByVal plainData As Byte()) As Byte()
            Return Transform(plainData, objTripleDES.CreateEncryptor(g_CryptoKey, g_IV))
        End Function

        ''' <summary>
        ''' FlushFinalBlock must run before the memory stream is read, because it pads and emits the
        ''' last block. Without it the output would be one block short. The stream is then rewound
        ''' and copied whole into the result.
        ''' </summary>
        Private Function Transform(ByVal inputData As Byte(), ByVal Transformer As System.Security.Cryptography.ICryptoTransform) As Byte()
            Dim outputStream As New System.IO.MemoryStream
            Dim cryptoStream As New System.Security.Cryptography.CryptoStream(outputStream, Transformer, System.Security.Cryptography.CryptoStreamMode.Write)

            cryptoStream.Write(inputData, 0, inputData.Length)
            cryptoStream.FlushFinalBlock()

            outputStream.Position = 0

            ' VB array bounds give the upper index, so Length - 1 yields exactly Length bytes.
            Dim dataOut As Byte() = New Byte(CType(outputStream.Length - 1, Integer)) {}
            outputStream.Read(dataOut, 0, dataOut.Length)
            outputStream.Close()
            cryptoStream.Close()

            Return dataOut
        End Function
    End Class

    Private g_Crypto As TripleDesCipher

    ''' <summary>
    ''' Customer IDs are encrypted with this key and IV pair. RegistrationKey holds a different
    ''' pair, so the two string formats go through separate ciphers.
    ''' </summary>
    Private ReadOnly g_CryptoKey As Byte() = New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24}
    Private ReadOnly g_IV As Byte() = New Byte() {1, 2, 3, 4, 5, 6, 7, 8}

    ''' <summary>
    ''' Both fields keep their defaults until DecodeCustomerID succeeds.
    ''' </summary>
    Private m_lvData As Long = 0
    Private m_eType As VTYPEENUM = VTYPEENUM.VTYPEUNKNOWN

    Public Sub New()
        g_Crypto = New TripleDesCipher(g_CryptoKey, g_IV)
    End Sub

    Public ReadOnly Property VData() As Object
        Get
            ' Callers get 0 rather than stale data while the type is unknown, including when a
            ' decoded type byte is 0.
            If m_eType = VTYPEENUM.VTYPEUNKNOWN Then Return 0
            Return m_lvData
        End Get
    End Property

    Public ReadOnly Property VType() As Object
        Get
            Return m_eType
        End Get
    End Property

    ''' <summary>
    ''' Reverses __toSafeString. Each group of three characters is read as a base-41 number, using
    ''' each character's position in the alphabet from resource 60 as a digit. For example,
    ''' positions 1, 2, 3 give 1*1681 + 2*41 + 3 = 1766, and each such number becomes two bytes.
    ''' </summary>
    Private Shared Function __toSafeByteArray(ByVal sString As String) As Byte()
        Dim Digits As UInt16() = Nothing
        Dim a As Integer = 0
        Dim b As Integer = 0

        Dim bChars As String = Resources3.StringDecoder.GetDecodedString(60, Nothing)

        ' Input must have a nonzero length that is a multiple of 3, otherwise Nothing is returned.
        If Not sString.Length Mod 3 = 0 OrElse sString.Length < 3 Then Return Nothing

        ' The division is exact because of the check above. For example, 36 characters give 12
        ' values and 24 bytes.
        Digits = New UInt16(CInt(sString.Length / 3 - 1)) {}

        Dim dataOut(Digits.GetLength(0) * 2 - 1) As Byte

        For a = 0 To sString.Length - 1
            Select Case a Mod 3
                Case 0
                    ' A character missing from the alphabet makes IndexOf return -1. That can
                    ' drive the sum negative or past 65535, and CUShort then throws
                    ' OverflowException.
                    Digits(CInt(Int(a / 3))) = CUShort(bChars.IndexOf(sString(a)) * 1681)
                Case 1
                    b = CInt(Int(a / 3))
                    Digits(b) = CUShort(Digits(b) + bChars.IndexOf(sString(a)) * 41)
                Case 2
                    b = CInt(Int(a / 3))
                    Digits(b) = CUShort(Digits(b) + bChars.IndexOf(sString(a)))
                Case Else
                    Continue For
            End Select
        Next

        ' BlockCopy copies the UInt16 values in the machine's byte order, which matches how
        ' __toSafeString reads them back.
        Buffer.BlockCopy(Digits, 0, dataOut, 0, dataOut.GetLength(0))

        Return dataOut
    End Function

    ''' <summary>
    ''' The text must match pattern 61. Then every occurrence of resource strings 62, 63 and 33 is
    ''' replaced with resource string 0. The rest is turned back into ciphertext and decrypted.
    ''' Exceptions from decoding or decryption propagate, so True means the fields were overwritten.
    ''' </summary>
    Public Function DecodeCustomerID(ByVal sKeyString As String) As Boolean
        If Not Regex.IsMatch(sKeyString, Resources3.StringDecoder.GetDecodedString(61, Nothing)) Then Return False

        sKeyString = sKeyString.Replace(Resources3.StringDecoder.GetDecodedString(62, Nothing), Resources3.StringDecoder.GetDecodedString(0, Nothing)).Replace(Resources3.StringDecoder.GetDecodedString(63, Nothing), Resources3.StringDecoder.GetDecodedString(0, Nothing)).Replace(Resources3.StringDecoder.GetDecodedString(33, Nothing), Resources3.StringDecoder.GetDecodedString(0, Nothing))

        Dim bCustomerKey As Byte() = g_Crypto.Decrypt(__toSafeByteArray(sKeyString))

        Dim bKeyType As Byte() = New Byte(0) {}
        Dim lKeyData As Long() = New Long(0) {}

        ' The plaintext layout matches GenerateCustomerID: byte 0 is the type and bytes 1 to 8 are
        ' the data. Single-element arrays are used because Buffer.BlockCopy only works on arrays.
        Buffer.BlockCopy(bCustomerKey, 0, bKeyType, 0, 1)
        Buffer.BlockCopy(bCustomerKey, 1, lKeyData, 0, 8)

        m_lvData = lKeyData(0)
        m_eType = CType(bKeyType(0), VTYPEENUM)

        Return True
    End Function

    ''' <summary>
    ''' Splits each 16-bit value into three base-41 digits and maps them through the alphabet. For
    ''' example, 1766 gives Int(1766/1681) = 1 with remainder 85, then Int(85/41) = 2 with remainder
    ''' 3, which yields alphabet positions 1, 2, 3. Every 2 bytes become 3 characters, so 16 bytes
    ''' give 24 characters and 24 bytes give 36.
    ''' </summary>
    Private Shared Function __toSafeString(ByVal safe As Byte()) As String
        Dim iX As Integer = 0
        Dim iY As Integer = 0

        Dim bChars As String = Resources3.StringDecoder.GetDecodedString(60, Nothing)

        ' Fewer than two bytes, or an odd count, cannot form whole 16-bit values, so an empty
        ' string is returned.
        If safe.GetLength(0) < 2 Then Return String.Empty
        If safe.GetLength(0) Mod 2 = 1 Then Return String.Empty

        Dim sTmp As String = String.Empty

        Dim iDigits As UInt16() = New UInt16(CInt(safe.GetLength(0) / 2 - 1)) {}

        Buffer.BlockCopy(safe, 0, iDigits, 0, safe.GetLength(0))

        For Each Digit As UInt16 In iDigits
            iX = CInt(Int(Digit / 1681))
            iY = Digit - (iX * 1681)
            sTmp += bChars(iX)

            iX = CInt(Int(iY / 41))
            iY -= (iX * 41)
            sTmp += bChars(iX)

            sTmp += bChars(iY)
        Next
        Return sTmp
    End Function

    ''' <summary>
    ''' Builds a serial-type customer ID. The serial is parsed as a Long, and CType throws
    ''' InvalidCastException if the text is not numeric. The type byte and 8 serial bytes fill 9 of
    ''' 10 bytes, which encrypt to 16 bytes and 24 characters. Resource 62 is then prefixed and
    ''' resource 64 is inserted.
    ''' </summary>
    Public Function GenerateCustomerID(ByRef NBX As SerialSource) As String
        Dim lNBXSerial As Long() = New Long(0) {}
        Dim bKeyType As Byte() = New Byte(0) {}

        Dim sNBXSerial As String = NBX.ReadSerial()
        ' A serial equal to resource string 0 yields that same string instead of an ID.
        If sNBXSerial = Resources3.StringDecoder.GetDecodedString(0, Nothing) Then Return Resources3.StringDecoder.GetDecodedString(0, Nothing)

        lNBXSerial(0) = CType(sNBXSerial, Long)
        bKeyType(0) = CType(VTYPEENUM.VTYPENBXSERIAL, Byte)

        ' The buffer is 10 bytes, but only 9 are filled, so byte 9 is always 0.
        Dim bKeyData As Byte() = New Byte(9) {}

        Buffer.BlockCopy(bKeyType, 0, bKeyData, 0, 1)
        Buffer.BlockCopy(lNBXSerial, 0, bKeyData, 1, 8)

        ' The index 3 in the second Insert counts positions after the prefix has been inserted.
        Return __toSafeString(g_Crypto.Encrypt(bKeyData)).Insert(0, Resources3.StringDecoder.GetDecodedString(62, Nothing)).Insert(3, Resources3.StringDecoder.GetDecodedString(64, Nothing))
    End Function

    ''' <summary>
    ''' Hardware variant: CPUid fills the first 4 data bytes and MacAddr the next 4.
    ''' RegistrationKey.IsValid(AppId) splits the key's data field in the same order.
    ''' </summary>
    Public Function GenerateCustomerID() As String
        Dim iCPUID As UInt32() = New UInt32(1) {}
        Dim bKeyType As Byte() = New Byte(0) {}

        iCPUID(0) = CPUid()
        iCPUID(1) = MacAddr()
        bKeyType(0) = CType(VTYPEENUM.VTYPEHARDWARE, Byte)

        Dim bKeyData As Byte() = New Byte(9) {}

        Buffer.BlockCopy(bKeyType, 0, bKeyData, 0, 1)
        Buffer.BlockCopy(iCPUID, 0, bKeyData, 1, 8)

        Return __toSafeString(g_Crypto.Encrypt(bKeyData)).Insert(0, Resources3.StringDecoder.GetDecodedString(62, Nothing)).Insert(3, Resources3.StringDecoder.GetDecodedString(64, Nothing))
    End Function

    ''' <summary>
    ''' Reads the volume serial number of the drive named by resource 65 through the Scripting
    ''' FileSystemObject COM component. A positive serial is returned unchanged.
    ''' </summary>
    Private Shared Function CPUid() As UInt32
        Dim ifs As Scripting.FileSystemObject = New Scripting.FileSystemObjectClass
        Dim ifsdrive As Scripting.IDrive = CType(ifs.GetDrive(Resources3.StringDecoder.GetDecodedString(65, Nothing)), Scripting.IDrive)

        ' IDrive.SerialNumber is a signed Integer, so its sign is handled before the value is
        ' converted to UInt32.
        Dim sn As Integer = ifsdrive.SerialNumber
        Dim biggie As UInt32

        If sn <= 0 Then
            sn *= -1
            biggie = CType(sn, UInt32)
            Return CType(biggie + &HFFFFFFFF80000000UL, UInt32)
        Else
            Return CType(sn, UInt32)
        End If
    End Function

    ''' <summary>
    ''' Hashes the physical address of the first interface that GetAllNetworkInterfaces reports, in
    ''' the order the system lists them. If no interface is reported, nics(0) throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function MacAddr() As UInt32
        Dim nics() As Net.NetworkInformation.NetworkInterface = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces

        Dim pa As Net.NetworkInformation.PhysicalAddress = nics(0).GetPhysicalAddress

        Dim hc As Integer = pa.GetHashCode
        Dim biggie As UInt32

        If hc <= 0 Then
            hc *= -1
            biggie = CType(hc, UInt32)
            Return CType(biggie + &HFFFFFFFF80000000UL, UInt32)
        Else
            Return CType(hc, UInt32)
        End If
    End Function

    ''' <summary>
    ''' Parses the key and compares only its AppId. Hardware, serial and expiry checks are done by
    ''' the RegistrationKey.IsValid overloads. Any exception during parsing yields False.
    ''' </summary>
    Public Shared Function IsKeyValid(ByVal sKey As String, ByVal AppId As UInt16) As Boolean
        Dim bIsValid As Boolean = False
        Dim KeyInfo As RegistrationKey = Nothing

        Try
            KeyInfo = New RegistrationKey(sKey)

            If KeyInfo.AppId = AppId Then
                bIsValid = True
            Else
                bIsValid = False
            End If
        Catch ex As Exception
            bIsValid = False
        End Try

        Return bIsValid
    End Function

    ''' <summary>
    ''' A 22-byte record laid out as AppId (bytes 0-1), expiry (2-9), data (10-17), type (18) and
    ''' three checksum bytes (19-21). It encrypts to 24 bytes, which become 36 characters, shown
    ''' with two separators.
    ''' </summary>
    Public Class RegistrationKey

        Private iCheckSum As UInt32
        Private Crypto As TripleDesCipher

        ''' <summary>
        ''' Holds a value read by Date.FromBinary. Long.MaxValue means the key never expires.
        ''' </summary>
        Private m_ExpDate As Long

        Private ReadOnly g_IV As Byte() = New Byte() {9, 10, 11, 12, 13, 14, 15, 16}
        Private ReadOnly g_CryptoKey As Byte() = New Byte() {25, 26, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36, 37, 38, 39, 40, 41, 42, 43, 44, 45, 46, 47, 48}

        Private m_wAppId As UInt16
        Private m_lvKey As Long
        Private m_eType As VTYPEENUM


        ''' <summary>
        ''' Parsing goes through the KeyAsString setter. If the setter exits early, every field
        ''' keeps its default: AppId 0 and type VTYPEUNKNOWN.
        ''' </summary>
        Public Sub New(ByVal sKey As String)
            Crypto = New TripleDesCipher(g_CryptoKey, g_IV)

            KeyAsString = sKey
        End Sub

        ''' <summary>
        ''' Used to issue a key: set the fields here, then read KeyAsString.
        ''' </summary>
        Public Sub New(ByVal lExpDate As Long, ByVal iAppId As UInt16, ByVal LvKey As Long, ByVal eVType As VTYPEENUM, ByVal iSum As UInt32)
            Crypto = New TripleDesCipher(g_CryptoKey, g_IV)

            m_ExpDate = lExpDate
            m_wAppId = iAppId
            m_lvKey = LvKey
            m_eType = eVType
            iCheckSum = iSum
        End Sub

        Public ReadOnly Property AppId() As UInt16
            Get
                Return m_wAppId
            End Get
        End Property

        ''' <summary>
        ''' Returns -1 for a key that never expires. Otherwise it counts whole days from the current
        ''' time to the day after expiry, clamped at 0. For example, expiry at 10:00 with the time
        ''' now 20:00 the day before gives 38 hours, so 1 day. At 20:00 on the expiry day it gives
        ''' 14 hours, so 0, which IsValid treats as expired.
        ''' </summary>
        Public ReadOnly Property DaysLeft() As Integer
            Get
                Dim diff As TimeSpan = Nothing
                If m_ExpDate = Long.MaxValue Then Return -1

                diff = (CType(Date.FromBinary(m_ExpDate), Date)).AddDays(1) - GetInternetTime()

                If diff.Days >= 0 Then
                    Return CType(diff.Days, Integer)
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Property KeyAsString() As String
            Get
                Dim bKeyData As Byte() = New Byte(21) {}
                Dim wvAppId As UInt16() = New UInt16(0) {}
                Dim lvExpDate As Long() = New Long(0) {}
                Dim lvKey As Long() = New Long(0) {}
                Dim bType As Byte() = New Byte(0) {}
                Dim lvCheckSum As UInt32() = New UInt32(0) {}

                wvAppId(0) = m_wAppId
                lvExpDate(0) = m_ExpDate
                lvKey(0) = m_lvKey
                bType(0) = CType(m_eType, Byte)
                lvCheckSum(0) = iCheckSum

                Buffer.BlockCopy(wvAppId, 0, bKeyData, 0, 2)
                Buffer.BlockCopy(lvExpDate, 0, bKeyData, 2, 8)
                Buffer.BlockCopy(lvKey, 0, bKeyData, 10, 8)
                Buffer.BlockCopy(bType, 0, bKeyData, 18, 1)
                ' Source offset 1 skips the checksum's first byte in memory, so only three bytes
                ' are stored. After a round trip through the setter that byte reads 0.
                Buffer.BlockCopy(lvCheckSum, 1, bKeyData, 19, 3)

                Dim sKey As String = __toSafeString(Crypto.Encrypt(bKeyData))

                ' The second Insert position counts characters after the first separator has been
                ' inserted.
                Return sKey.Insert(12, Resources3.StringDecoder.GetDecodedString(8, Nothing)).Insert(25, Resources3.StringDecoder.GetDecodedString(8, Nothing))
            End Get
            Set(ByVal value As String)
                Dim bCustomerKey As Byte() = New Byte(21) {}
                Dim wAppId As UInt16() = New UInt16(0) {}
                Dim ExpDate As Long() = New Long(0) {}
                Dim lKey As Long() = New Long(0) {}
                Dim bType As Byte() = New Byte(0) {}
                Dim uCheckSum As UInt32() = New UInt32(0) {}

                ' All separators are removed first, so the key must then be exactly 36 characters
                ' and match pattern 55.
                value = value.Replace(Resources3.StringDecoder.GetDecodedString(8, Nothing), Resources3.StringDecoder.GetDecodedString(0, Nothing))
                ' An invalid string exits silently and leaves every field unchanged.
                If Not value.Length = 36 Then Exit Property
                If Not Regex.IsMatch(value, Resources3.StringDecoder.GetDecodedString(55, Nothing)) Then Exit Property

                bCustomerKey = Crypto.Decrypt(__toSafeByteArray(value))

                Buffer.BlockCopy(bCustomerKey, 0, wAppId, 0, 2)
                Buffer.BlockCopy(bCustomerKey, 2, ExpDate, 0, 8)
                Buffer.BlockCopy(bCustomerKey, 10, lKey, 0, 8)
                Buffer.BlockCopy(bCustomerKey, 18, bType, 0, 1)
                ' The three stored bytes are restored at offset 1, matching the getter, so the
                ' checksum's first byte stays 0.
                Buffer.BlockCopy(bCustomerKey, 19, uCheckSum, 1, 3)

                m_wAppId = wAppId(0)
                m_ExpDate = ExpDate(0)
                m_lvKey = lKey(0)
                m_eType = CType(bType(0), VTYPEENUM)
                iCheckSum = uCheckSum(0)
            End Set
        End Property

        Public ReadOnly Property VData() As Long
            Get
                Return m_lvKey
            End Get
        End Property

        Public ReadOnly Property VType() As VTYPEENUM
            Get
                Return m_eType
            End Get
        End Property

        ''' <summary>
        ''' Reads the date from a daytime service on TCP port 13 at the host from resource 56. It
        ''' makes a single Read of up to 1024 bytes and takes the 8 characters starting at index 7.
        ''' Any failure falls back to the local clock, including a failed connection, a short reply
        ''' that makes Substring throw, or a mismatch with pattern 57.
        ''' </summary>
        Private Function GetInternetTime() As Date
            Dim ToReturn As Date = Nothing
            Dim bytes As Byte() = Nothing
            Dim sGMT As String = Nothing
            Dim ns As Net.Sockets.NetworkStream = Nothing
            Dim tc As Net.Sockets.TcpClient = Nothing

            Try
                tc = New Net.Sockets.TcpClient(Resources3.StringDecoder.GetDecodedString(56, Nothing), 13)

                ns = tc.GetStream
                bytes = New Byte(1024) {}

                ' If the stream is not yet readable, it waits one second and then reads anyway.
                If Not ns.CanRead Then
                    Thread.Sleep(1000)
                End If

                ns.Read(bytes, 0, 1024)

                sGMT = System.Text.Encoding.ASCII.GetString(bytes)

                sGMT = sGMT.Substring(7, 8)

                If Not Regex.IsMatch(sGMT, Resources3.StringDecoder.GetDecodedString(57, Nothing)) Then
                    Throw New Exception(Resources3.StringDecoder.GetDecodedString(58, Nothing))
                End If

                ' The parsed value is shifted by the local clock's current hour, minute and
                ' second.
                ToReturn = Date.ParseExact(sGMT, Resources3.StringDecoder.GetDecodedString(59, Nothing), New System.Globalization.CultureInfo(Resources3.StringDecoder.GetDecodedString(26, Nothing), True)).AddHours(Now.Hour).AddMinutes(Now.Minute).AddSeconds(Now.Second)

            Catch
                ToReturn = Now
            End Try

            Return ToReturn
        End Function

        ''' <summary>
        ''' Valid only for a hardware-type key whose AppId matches, whose stored hardware values
        ''' match this machine, and which has not expired.
        ''' </summary>
        Public Function IsValid(ByVal AppId As UInt16) As Boolean
            If Not m_eType = VTYPEENUM.VTYPEHARDWARE Then Return False
            If Not m_wAppId = AppId Then Return False

            Dim cpu1 As UInt32() = New UInt32(1) {}
            Dim macid1 As UInt32() = New UInt32(1) {}

            ' lvData(1) holds the stored data, so its bytes 8-11 give the stored CPU value and
            ' bytes 12-15 the stored MAC value, in GenerateCustomerID's order. The current values
            ' are staged in lvData(0).
            Dim lvData As Long() = New Long(1) {}

            lvData(1) = m_lvKey

            cpu1(0) = CPUid()
            macid1(0) = MacAddr()

            Buffer.BlockCopy(cpu1, 0, lvData, 0, 4)
            Buffer.BlockCopy(macid1, 0, lvData, 4, 4)
            Buffer.BlockCopy(lvData, 8, cpu1, 4, 4)
            Buffer.BlockCopy(lvData, 12, macid1, 4, 4)

            ' False is returned only when both values differ, so a match on either one is enough.
            If cpu1(0) <> cpu1(1) AndAlso macid1(0) <> macid1(1) Then Return False

            ' Only 0 fails, so a key that never expires (-1) passes.
            If DaysLeft = 0 Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Valid only for a serial-type key whose AppId matches and whose data equals the parsed
        ''' serial. A non-numeric serial makes CType throw, and that exception reaches the caller.
        ''' </summary>
        Public Function IsValid(ByVal AppId As UInt16, ByRef NBX As SerialSource) As Boolean
            If Not m_eType = VTYPEENUM.VTYPENBXSERIAL Then Return False
            If Not m_wAppId = AppId Then Return False

            Dim sNBXSerial As String = NBX.ReadSerial()
            If sNBXSerial = Resources3.StringDecoder.GetDecodedString(0, Nothing) Then Return False
            If Not CType(sNBXSerial, Long) = m_lvKey Then Return False

            If DaysLeft = 0 Then Return False

            Return True
        End Function
    End Class
End Class
End Namespace
