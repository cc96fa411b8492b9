Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' ライセンス認証（オフライン）。キーはユーザーコードとライセンス種別ごとに発行される。
''' </summary>
Module LicenseManager
    Public Enum LicenseStatus
        None
        TrialActive
        TrialExpired
        Full
    End Enum

    Private Const _trialDays As Integer = 30
    ''' <summary>
    ''' 'RSMB': the raw SMBIOS table provider of GetSystemFirmwareTable.
    ''' </summary>
    Private Const _rsmb As UInteger = &H52534D42UI
    ' キー発行元と共有する署名用の値
    Private ReadOnly _issuerSecret As Byte() = Encoding.UTF8.GetBytes("ScanTiltChecker/license/v1")

    ''' <summary>
    ''' Sixteen hex digits in groups of four, short enough for a handwritten note. The same on
    ''' every start: a hash of the system volume serial and the SMBIOS table (where there is one).
    ''' </summary>
    Public Function GetUserCode() As String
        Dim _serial, _maxLength, _flags As UInteger
        WindowsApi.GetVolumeInformation("C:\", Nothing, 0, _serial, _maxLength, _flags, Nothing, 0)
        Dim _data As New List(Of Byte)(BitConverter.GetBytes(_serial))

        Dim _size As UInteger = WindowsApi.GetSystemFirmwareTable(_rsmb, 0, IntPtr.Zero, 0)
        If _size > 0 Then
            Dim _buffer As IntPtr = Marshal.AllocHGlobal(CInt(_size))
            Try
                Dim _read As UInteger = WindowsApi.GetSystemFirmwareTable(_rsmb, 0, _buffer, _size)
                If _read > 0 AndAlso _read <= _size Then
                    Dim _table(CInt(_read) - 1) As Byte
                    Marshal.Copy(_buffer, _table, 0, CInt(_read))
                    _data.AddRange(_table)
                End If
            Finally
                Marshal.FreeHGlobal(_buffer)
            End Try
        End If

        Using _sha As SHA256 = SHA256.Create()
            Dim _hex As String = BitConverter.ToString(_sha.ComputeHash(_data.ToArray()), 0, 8).Replace("-", "")
            Return String.Join("-", _hex.Substring(0, 4), _hex.Substring(4, 4), _hex.Substring(8, 4), _hex.Substring(12, 4))
        End Using
    End Function

    Public Function VerifyTrialLicense(key As String) As Boolean
        Return IsIssuedKey(Normalize(key), "TRIAL")
    End Function

    ''' <summary>
    ''' A key typed in by the user is forgiven spaces, hyphens and case; a stored key is already in
    ''' that form.
    ''' </summary>
    Public Function VerifyFullLicense(key As String, typedByUser As Boolean) As Boolean
        Return IsIssuedKey(If(typedByUser, Normalize(key), key), "FULL")
    End Function

    Public Sub SaveTrialLicense(key As String)
        SaveLicense(Normalize(key), "trial", Date.Now.ToString("o"))
    End Sub

    Public Sub SaveFullLicense(key As String)
        SaveLicense(Normalize(key), "full", "")
    End Sub

    ''' <summary>
    ''' A file whose Hash does not match, or whose key does not pass on this machine, counts as no
    ''' license and is deleted.
    ''' </summary>
    Public Function GetLicenseStatus() As LicenseStatus
        Dim _lic As LicenseData = SettingsManager.LoadLicenseFromFile()
        If _lic.LicenseType = "none" Then Return LicenseStatus.None

        Dim _key As String = If(_lic.Hash = Sign(_lic), Decrypt(_lic.Key), Nothing)
        Dim _issued As Date
        If _lic.LicenseType = "full" AndAlso VerifyFullLicense(_key, False) Then
            Return LicenseStatus.Full
        ElseIf _lic.LicenseType = "trial" AndAlso VerifyTrialLicense(_key) AndAlso Date.TryParse(_lic.TrialIssuedDate, _issued) Then
            ' 経過日数は切り捨て（タイトルバーの残日数と同じ数え方）
            If Math.Floor((Date.Now - _issued).TotalDays) < _trialDays Then Return LicenseStatus.TrialActive
            Return LicenseStatus.TrialExpired
        End If

        SettingsManager.DeleteLicenseFile()
        Return LicenseStatus.None
    End Function

    Private Function Normalize(key As String) As String
        Return If(key, "").Replace(" ", "").Replace("-", "").ToUpperInvariant()
    End Function

    Private Function IsIssuedKey(key As String, licenseType As String) As Boolean
        If String.IsNullOrEmpty(key) Then Return False
        Using _hmac As New HMACSHA256(_issuerSecret)
            Dim _mac As Byte() = _hmac.ComputeHash(Encoding.UTF8.GetBytes(licenseType & ":" & Normalize(GetUserCode())))
            Return key = BitConverter.ToString(_mac, 0, 10).Replace("-", "")
        End Using
    End Function

    Private Sub SaveLicense(key As String, licenseType As String, issuedDate As String)
        Dim _lic As New LicenseData With {.Key = Encrypt(key), .LicenseType = licenseType, .TrialIssuedDate = issuedDate}
        _lic.Hash = Sign(_lic)
        SettingsManager.SaveLicenseToFile(_lic)
    End Sub

    ''' <summary>
    ''' Key of this machine for the stored key and the signature, so a file copied to another
    ''' machine does not open there.
    ''' </summary>
    Private Function MachineKey() As Byte()
        Using _sha As SHA256 = SHA256.Create()
            Return _sha.ComputeHash(_issuerSecret.Concat(Encoding.UTF8.GetBytes(GetUserCode())).ToArray())
        End Using
    End Function

    Private Function Sign(lic As LicenseData) As String
        Using _hmac As New HMACSHA256(MachineKey())
            Return Convert.ToBase64String(_hmac.ComputeHash(Encoding.UTF8.GetBytes(lic.Key & "|" & lic.LicenseType & "|" & lic.TrialIssuedDate)))
        End Using
    End Function

    ''' <summary>
    ''' AES with a random IV written before the cipher text.
    ''' </summary>
    Private Function Encrypt(plain As String) As String
        Using _aes As Aes = Aes.Create()
            _aes.Key = MachineKey()
            Dim _data As Byte() = Encoding.UTF8.GetBytes(plain)
            Dim _cipher As Byte() = _aes.CreateEncryptor().TransformFinalBlock(_data, 0, _data.Length)
            Return Convert.ToBase64String(_aes.IV.Concat(_cipher).ToArray())
        End Using
    End Function

    Private Function Decrypt(stored As String) As String
        Try
            Dim _data As Byte() = Convert.FromBase64String(stored)
            Using _aes As Aes = Aes.Create()
                _aes.Key = MachineKey()
                _aes.IV = _data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(_aes.CreateDecryptor().TransformFinalBlock(_data, 16, _data.Length - 16))
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Module
