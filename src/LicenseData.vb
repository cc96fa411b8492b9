''' <summary>
''' Holds a license key, its hash, a license type that defaults to "none" and a trial start date,
''' all as strings.
''' </summary>
<Serializable>
Public Class LicenseData
    ' 暗号化されたライセンスキー
    Public Property Key As String = ""

    ' 署名（改ざん検出用ハッシュ）
    Public Property Hash As String = ""

    ' ライセンスタイプ
    Public Property LicenseType As String = "none"

    ' トライアル開始日（トライアルモード用）
    Public Property TrialIssuedDate As String = ""
End Class
