''' <summary>
''' The overlay's jobs through its own handlers and menu, without a licence. Each test sets up
''' the lines it needs, since all of them share one form.
''' </summary>
Public Class OverlayTests
    Implements IClassFixture(Of FormFixture)

    ''' <summary>
    ''' The single form from the class fixture, shared by every test here.
    ''' </summary>
    Private ReadOnly _f As FormFixture

    Public Sub New(fixture As FormFixture)
        _f = fixture
        ' Each test gets a new instance of this class, and Escape clears the lines, so no test
        ' sees lines left by another.
        _f.Raise("OnKeyDown", New KeyEventArgs(Keys.Escape))
    End Sub

    Private Function OkColour() As Color
        Return ColorTranslator.FromHtml(_f.Settings().OkLineColor)
    End Function

    <Fact>
    Public Sub Start_ReadsSettingsFileAndAppliesUnlicensedLimits()
        ' The fixture's file asked for grid, multiple lines and 3 decimals, with no initial angle.
        ' These asserts expect them forced to off, off, 0 and 0 for an unlicensed start, while the
        ' colours are kept.
        Assert.Equal("【通常】  Scan Tilt Checker  v1.0.0 （未認証）", _f.StartTitle)
        Assert.Equal(Color.FromArgb(255, 255, 0).ToArgb(), _f.StartBackColor.ToArgb())
        Assert.Equal("#FF00FF", _f.StartSettings.OkLineColor)
        Assert.Equal(0.0, _f.StartSettings.InitialAngle.Value)
        Assert.False(_f.StartSettings.MultiLineEnabled)
        Assert.False(_f.StartSettings.GridEnabled)
        Assert.Equal(0, _f.StartSettings.AngleDecimalPlaces)
        Assert.Equal(FormStartPosition.CenterScreen, _f.Form.StartPosition)
    End Sub

    <Fact>
    Public Sub DrawLine_IsLockedHorizontalAndDrawnInOkColour()
        ' The end's y of 340 is dropped, so the line stays at y 300 from x 100 to 250. The pixel
        ' strip 295–305 high, 110–240 wide, lies along it.
        _f.Drag(100, 300, 250, 340)

        Dim _line As LineData = Assert.Single(_f.Lines())
        Assert.Equal(New PointF(100, 300), _line.StartPoint)
        Assert.Equal(New PointF(250, 300), _line.EndPoint)
        Assert.True(FormFixture.CountPixels(_f.Render(), New Rectangle(110, 295, 130, 10), OkColour()) > 100)
    End Sub

    <Fact>
    Public Sub Line_ShorterThanTenPixelsIsNotDrawn()
        ' A 9-pixel line (100 to 109) leaves no OK pixel. After Escape, a 10-pixel one (100 to
        ' 110) does, so the limit sits between the two.
        _f.Drag(100, 300, 109, 300)
        Assert.Equal(0, FormFixture.CountPixels(_f.Render(), New Rectangle(95, 250, 20, 60), OkColour()))

        _f.Raise("OnKeyDown", New KeyEventArgs(Keys.Escape))
        _f.Drag(100, 300, 110, 300)
        Assert.True(FormFixture.CountPixels(_f.Render(), New Rectangle(95, 250, 20, 60), OkColour()) > 0)
    End Sub

    <Fact>
    Public Sub EndPointDrag_ChangesAngleAndLength()
        _f.Drag(100, 300, 300, 300)
        ' The press at 305,305 is about 7 pixels from the end at 300,300. The start stays and the
        ' end ends up at 250,250, off the horizontal.
        _f.Drag(305, 305, 250, 250)

        Dim _line As LineData = Assert.Single(_f.Lines())
        Assert.Equal(New PointF(100, 300), _line.StartPoint)
        Assert.Equal(New PointF(250, 250), _line.EndPoint)
    End Sub

    ''' <summary>
    ''' Drawn rightwards (5.71 degrees) and leftwards (174.29, folded to 5.71), both labels read
    ''' the same; a 20 degree line's label does not. Without a licence, a line over the tolerance
    ''' still takes the OK colour.
    ''' </summary>
    <Fact>
    Public Sub AngleLabel_IsFoldedIntoZeroToNinety()
        ' Area above the line's middle where the angle label is compared. Equal pixels here stand
        ' for equal label text.
        Dim _label As New Rectangle(110, 150, 80, 36)
        _f.Drag(100, 200, 200, 200)
        _f.Drag(200, 200, 200, 190)
        Dim _right As Bitmap = _f.Render()
        _f.Raise("OnKeyDown", New KeyEventArgs(Keys.Escape))
        _f.Drag(200, 200, 100, 200)
        _f.Drag(100, 200, 100, 190)
        Dim _left As Bitmap = _f.Render()
        _f.Raise("OnKeyDown", New KeyEventArgs(Keys.Escape))
        _f.Drag(100, 200, 200, 200)
        _f.Drag(200, 200, 200, 164)
        Dim _steep As Bitmap = _f.Render()

        Dim _ok As Color = OkColour()
        Assert.True(FormFixture.CountPixels(_right, _label, _ok) > 0)
        ' Scans the whole render, not just the label area.
        Assert.Equal(0, FormFixture.CountPixels(_right, New Rectangle(0, 0, _right.Width, _right.Height), ColorTranslator.FromHtml(_f.Settings().NgLineColor)))
        Assert.True(SameArea(_right, _left, _label))
        Assert.False(SameArea(_right, _steep, _label))
    End Sub

    ''' <summary>
    ''' Stops at the first differing pixel and is true only if every pixel in the area matches.
    ''' </summary>
    Private Shared Function SameArea(a As Bitmap, b As Bitmap, area As Rectangle) As Boolean
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    <Fact>
    Public Sub CentreClick_StartsNewLineWithoutLicence()
        _f.Drag(100, 300, 300, 300)
        ' A zero-length drag at 200,300, the middle of the line, must leave one line starting
        ' there, not the old one.
        _f.Drag(200, 300, 200, 300)

        Assert.Equal(New PointF(200, 300), Assert.Single(_f.Lines()).StartPoint)
    End Sub

    <Fact>
    Public Sub LineCount_KeepsOnlyTheNewestLineWithoutLicence()
        ' Without a licence only the single-line choice is enabled. Clicking it sets that mode
        ' whatever an earlier test chose.
        Assert.True(_f.MenuItem("1本").Enabled)
        Assert.False(_f.MenuItem("複数").Enabled)
        _f.MenuItem("1本").PerformClick()

        _f.Drag(100, 300, 300, 300)
        _f.Drag(100, 400, 300, 400)

        ' The drag at y 400 is the newer line, so the first one was dropped.
        Assert.Equal(400.0F, Assert.Single(_f.Lines()).StartPoint.Y)
    End Sub

    <Fact>
    Public Sub Clear_ByEscapeAndByMenu()
        _f.Drag(100, 300, 300, 300)
        _f.Raise("OnKeyDown", New KeyEventArgs(Keys.Escape))
        Assert.Empty(_f.Lines())

        _f.Drag(100, 300, 300, 300)
        _f.MenuItem("描画線クリア(ESC)").PerformClick()
        Assert.Empty(_f.Lines())
    End Sub

    <Fact>
    Public Sub SettingsMenu_GatedItemsAreDisabledWithoutLicence()
        ' Each text is also the assert message, so a failure names the item. The doubled quote is
        ' VB's escape for one quote character.
        For Each _text As String In {"線の太さ(px)入力...", "ドラッグ初期角度("" "", 0～30)...", "許容誤差入力...", "表示小数点桁数(0～3)...",
                                     "OK時の色...", "NG時の色...", "背景色...", "不透明度(0.1～1.0)入力...", "グリッド表示ON･OFF",
                                     "サイズ入力(px)...", "強調間隔(本)...", "グリッドの色...", "縦線(垂直)の傾き...", "横線(水平)の傾き...",
                                     "実線", "破線", "点線"}
            Assert.False(_f.MenuItem(_text).Enabled, _text)
        Next
        ' MenuItem returns Nothing when no text matches, so NotNull shows the licence items exist.
        Assert.NotNull(_f.MenuItem("【30日間お試し】ライセンスを取得する..."))
        Assert.NotNull(_f.MenuItem("正規ライセンス認証..."))
    End Sub

    <Fact>
    Public Sub Reset_RestoresDefaultsWithUnlicensedLimits()
        ' A line drawn first lets the test check that reset also clears lines.
        _f.Drag(100, 300, 300, 300)
        _f.MenuItem("設定をリセット").PerformClick()

        Dim _set As AppSettings = _f.Settings()
        Assert.Equal("White", _set.BGColor)
        Assert.Equal(Color.White.ToArgb(), _f.Form.BackColor.ToArgb())
        ' Even the defaults pass through the unlicensed limits: angle 0 and 0 decimals.
        Assert.Equal(0.0, _set.InitialAngle.Value)
        Assert.Equal(0, _set.AngleDecimalPlaces)
        Assert.False(_set.GridEnabled)
        Assert.Empty(_f.Lines())
    End Sub

    ''' <summary>
    ''' 終了 goes through the form's closing, which saves; the close itself is cancelled so the
    ''' shared form stays. Without a licence only the display fields are saved.
    ''' </summary>
    <Fact>
    Public Sub Exit_SavesDisplaySettingsOnlyAndTheyLoadBack()
        _f.Settings().BGColor = "#00FFFF"
        ' The handler cancels the close so the shared form survives. It is removed in Finally, so
        ' it does not outlive this test even if the click throws.
        Dim _cancel As FormClosingEventHandler = Sub(sender, e) e.Cancel = True
        AddHandler _f.Form.FormClosing, _cancel
        Try
            ' Deleting first ensures the file read back is the one this close wrote.
            SettingsManager.DeleteSettingsFile()
            _f.MenuItem("終了").PerformClick()
        Finally
            RemoveHandler _f.Form.FormClosing, _cancel
        End Try

        Dim _loaded As AppSettings = SettingsManager.LoadSettingsFromFile()
        Assert.Equal("#00FFFF", _loaded.BGColor)
        ' BGColor comes back as set. The non-display fields read back as null, 2 and -1, not
        ' values taken from the form.
        Assert.Null(_loaded.InitialAngle)
        Assert.Equal(2, _loaded.AngleDecimalPlaces)
        Assert.Equal(-1, _loaded.FormX)
    End Sub
End Class
