' Persists two XML files next to the executable: application settings as AppSettings and license
' data as LicenseData, each with a load, save and delete routine. Loads never throw: a missing
' file or any read or deserialization error yields a freshly constructed default object. Saving
' settings depends on the license status passed in, so callers must supply the current
' LicenseManager status. Saves and deletes silently ignore errors.
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' 설정 저장/로드 (XML)
''' </summary>
Module SettingsManager
    ''' <summary>
    ''' Both paths are fixed when the module initializes, from the application base directory, so
    ''' the files always sit beside the executable whatever the current working directory is.
    ''' </summary>
    Private ReadOnly _settingsFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScanTiltChecker.xml")
    Private ReadOnly _licenseFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScanTiltChecker.lic")

    ''' <summary>
    ''' XML 파일에서 설정 불러오기
    ''' </summary>
    Public Function LoadSettingsFromFile() As AppSettings
        Try
            ' If the file is absent, or reading or deserializing fails and the empty Catch
            ' swallows it, control falls through to the default AppSettings below.
            If File.Exists(_settingsFilePath) Then
                Using reader As New StreamReader(_settingsFilePath)
                    Dim xs As New XmlSerializer(GetType(AppSettings))
                    Return CType(xs.Deserialize(reader), AppSettings)
                End Using
            End If
        Catch
        End Try
        Return New AppSettings()
    End Function

    ''' <summary>
    ''' XML 파일에 설정 저장
    ''' </summary>
    Public Sub SaveSettingsToFile(settings As AppSettings, licStatus As LicenseManager.LicenseStatus)
        Try
            Dim toSerialize As AppSettings
            ' A trial or full license saves the settings object unchanged.
            If licStatus = LicenseManager.LicenseStatus.TrialActive OrElse licStatus = LicenseManager.LicenseStatus.Full Then
                toSerialize = settings
            Else
                ' Every other status writes a new AppSettings holding just these display values
                ' (colors, thickness, tolerance, grid, opacity, background), so any other
                ' properties are saved at their defaults.
                toSerialize = New AppSettings() With {
                    .OkLineColor = settings.OkLineColor,
                    .NgLineColor = settings.NgLineColor,
                    .LineThickness = settings.LineThickness,
                    .Tolerance = settings.Tolerance,
                    .GridEnabled = settings.GridEnabled,
                    .GridBaseSize = settings.GridBaseSize,
                    .GridBoldInterval = settings.GridBoldInterval,
                    .GridColor = settings.GridColor,
                    .OpacityValue = settings.OpacityValue,
                    .BGColor = settings.BGColor
                }
            End If
            ' StreamWriter overwrites any existing file, so each save replaces the whole previous
            ' content.
            Using writer As New StreamWriter(_settingsFilePath)
                Dim xs As New XmlSerializer(GetType(AppSettings))
                xs.Serialize(writer, toSerialize)
            End Using
        Catch
        End Try
    End Sub

    Public Sub DeleteSettingsFile()
        If File.Exists(_settingsFilePath) Then
            Try
                File.Delete(_settingsFilePath)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 라이선스 파일에서 로드
    ''' </summary>
    Public Function LoadLicenseFromFile() As LicenseData
        Try
            If File.Exists(_licenseFilePath) Then
                Using reader As New StreamReader(_licenseFilePath)
                    Dim xs As New XmlSerializer(GetType(LicenseData))
                    Return CType(xs.Deserialize(reader), LicenseData)
                End Using
            End If
        Catch
        End Try

        Return New LicenseData()
    End Function

    ''' <summary>
    ''' 라이선스 파일 저장
    ''' </summary>
    Public Sub SaveLicenseToFile(licenseData As LicenseData)
        Try
            Using writer As New StreamWriter(_licenseFilePath)
                Dim xs As New XmlSerializer(GetType(LicenseData))
                xs.Serialize(writer, licenseData)
            End Using
        Catch
        End Try
    End Sub

    Public Sub DeleteLicenseFile()
        If File.Exists(_licenseFilePath) Then
            Try
                File.Delete(_licenseFilePath)
            Catch
            End Try
        End If
    End Sub
End Module
