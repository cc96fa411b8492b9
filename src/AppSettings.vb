' Groups window size and position, line and grid appearance, opacity and option flags as public
' properties with defaults, so a new instance already holds a full set of values. Colors are kept
' as name strings and the grid dash style as an Integer.
Imports System.Xml.Serialization

Public Class AppSettings
    Public Property FormWidth As Integer = 600
    Public Property FormHeight As Integer = 800
    ''' <summary>
    ''' The position values both default to -1, while the size values default to positive pixel
    ''' counts.
    ''' </summary>
    Public Property FormX As Integer = -1
    Public Property FormY As Integer = -1
    Public Property IsMaximized As Boolean = False
    Public Property OkLineColor As String = "Blue"
    Public Property NgLineColor As String = "Red"
    Public Property LineThickness As Double = 2.0
    Public Property Tolerance As Double = 1.0
    Public Property GridEnabled As Boolean = True ' グリッド表示
    Public Property GridBaseSize As Integer = 10 ' グリッドサイズ
    Public Property GridBoldInterval As Integer = 5 ' グリッドの太線間隔
    Public Property GridColor As String = "LimeGreen" ' グリッドの色
    Public Property GridDashStyle As Integer = 2 ' グリッドの線スタイル
    Public Property GridAngleV As Double = 0 ' グリッドの傾き(垂直)
    Public Property GridAngleH As Double = 0 ' グリッドの傾き(水平)
    Public Property OpacityValue As Double = 0.4 ' 不透過度
    Public Property BGColor As String = "White"
    Public Property MousePassThrough As Boolean = False ' マウスパススルー
    Public Property AngleDecimalPlaces As Integer = 2 ' 角度表示の小数点以下桁数（0, 1, 2, 3）
    Public Property MultiLineEnabled As Boolean = False ' マルチライン（複数線）機能の有効化
    ''' <summary>
    ''' With XmlSerializer, IsNullable:=True writes a Nothing InitialAngle as an element marked
    ''' xsi:nil instead of leaving it out, so an unset angle still appears in the XML.
    ''' </summary>
    <XmlElement(IsNullable:=True)>
    Public Property InitialAngle As Double? = Nothing ' 起動時にセットしておく角度
End Class
