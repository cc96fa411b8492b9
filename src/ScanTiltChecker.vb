' Implements a topmost, optionally click-through overlay form. On it the user drags straight lines
' and reads each line's angle from horizontal, coloured against a tolerance, over an optional
' rotatable grid. The constructor keeps the app to one instance with a named mutex, loads the
' persisted settings into _set, reads the license status, and clamps _set when the status is not
' authenticated; only then does it size and place the window. The mouse handlers move a line
' between the _lines list and a transient drag state: a new line (_startPoint to _currentPointF)
' or a grabbed line (_fixedStart/_fixedEnd). OnPaint draws both. A 50 ms timer clears
' WS_EX_TRANSPARENT while Ctrl is held, the context menu edits _set and is rebuilt when the
' license changes, and closing writes _set back.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D ' SmoothingModeを使うために必要
Imports System.Threading

Public Class ScanTiltChecker

    ''' <summary>
    ''' Kept in a Shared field so the Mutex created with initial ownership stays referenced while
    ''' the process runs; a later launch opening the same name gets createdNew False.
    ''' </summary>
    Private Shared _appMutex As Mutex
    ''' <summary>
    ''' Live settings shared by every handler: filled by LoadSettings, replaced wholesale by the
    ''' reset menu item, read by all drawing code and saved in OnFormClosing.
    ''' </summary>
    Private _set As AppSettings

    ' --- ドラッグ操作と描画の変数 ---
    Private _startPoint As Point
    ''' <summary>
    ''' Endpoints of an existing line while it is grabbed; the line is removed from _lines during
    ''' the grab and rebuilt from these two points on mouse up.
    ''' </summary>
    Private _fixedStart, _fixedEnd As PointF
    ''' <summary>
    ''' Moving end of a new line anchored at _startPoint; with an initial angle set it is the mouse
    ''' position projected onto that direction, not the raw mouse position.
    ''' </summary>
    Private _currentPointF As PointF
    ''' <summary>
    ''' _isDragging True with no grabbing flag means a new line is being drawn; with one grabbing
    ''' flag it means an existing line is being edited. OnMouseDown sets at most one grabbing flag,
    ''' and OnMouseUp and Esc clear all four.
    ''' </summary>
    Private _isDragging As Boolean = False
    Private _grabbingStart As Boolean = False
    Private _grabbingEnd As Boolean = False
    Private _grabbingCenter As Boolean = False
    ''' <summary>
    ''' Vector from the grabbed line's start point to the click point, so a centre drag keeps the
    ''' same spot of the line under the cursor.
    ''' </summary>
    Private _grabOffset As PointF
    ''' <summary>
    ''' Hit radii in pixels; OnMouseDown tests both endpoints before the centre, so a click within
    ''' 15 px of an endpoint edits that endpoint even inside the 20 px centre zone.
    ''' </summary>
    Private Const _grabSize As Integer = 15
    Private Const _grabCenterSize As Integer = 20 ' 中心を掴む際の判定サイズ
    ''' <summary>
    ''' Declared WithEvents so _watchTimer_Tick can bind through Handles.
    ''' </summary>
    Private WithEvents _watchTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Completed lines in insertion order; hit testing walks it from the end, so the most recently
    ''' added line wins when lines overlap.
    ''' </summary>
    Private _lines As New List(Of LineData)

    ''' <summary>
    ''' Stays None until the constructor asks LicenseManager; afterwards only the two license
    ''' dialogs change it.
    ''' </summary>
    Private _licStatus As LicenseManager.LicenseStatus = LicenseManager.LicenseStatus.None

    ''' <summary>
    ''' Only TrialActive and Full count as authenticated; None and TrialExpired share the restricted
    ''' behaviour used throughout drawing, input and menus.
    ''' </summary>
    Private ReadOnly Property IsAuthenticated As Boolean
        Get
            Return _licStatus = LicenseManager.LicenseStatus.TrialActive OrElse _licStatus = LicenseManager.LicenseStatus.Full
        End Get
    End Property

    Public Sub New()
        Dim _createdNew As Boolean
        ' Opening the named mutex is the first step, so a second instance leaves before any window
        ' or settings work happens.
        _appMutex = New Mutex(True, "ScanTiltChecker_Unique_Mutex_Name", _createdNew)

        If Not _createdNew Then

            ' Activates only the first other process with the same process name, restoring it if
            ' minimised and bringing it forward, then ends this one with exit code 0.
            Dim _currentProcess As Process = Process.GetCurrentProcess()
            For Each runningProcess As Process In Process.GetProcessesByName(_currentProcess.ProcessName)
                If runningProcess.Id <> _currentProcess.Id Then
                    WindowsApi.ShowWindowAsync(runningProcess.MainWindowHandle, WindowsApi.SW_RESTORE)
                    WindowsApi.SetForegroundWindow(runningProcess.MainWindowHandle)
                    Exit For
                End If
            Next
            Environment.Exit(0)

        End If

        InitializeComponent()
        ' Each mouse move triggers a full repaint of grid and lines, so double buffering keeps the
        ' overlay from flickering.
        Me.DoubleBuffered = True

        ' TopMost keeps the overlay above the window being inspected; KeyPreview routes Esc and
        ' Ctrl+Q to OnKeyDown even when a child control has focus.
        Me.TopMost = True
        Me.KeyPreview = True

        ' Must run before any access to _set below, since _set is Nothing until then.
        LoadSettings()

        _licStatus = LicenseManager.GetLicenseStatus()

        ' An expired trial only gets a notice; startup continues in restricted mode.
        If _licStatus = LicenseManager.LicenseStatus.TrialExpired Then
            MessageBox.Show("お試し期間（30日間）が終了しました。" & vbCrLf & vbCrLf & _
                            "引き続きご利用いただくには、ライセンスを購入してください。", _
                            "お試し期間終了", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' 未認証時はすべての設定を強制リセット
        If Not IsAuthenticated Then
            ' InitialAngle 0 locks every new line to horizontal through the 0° branch in
            ' OnMouseMove, and zero decimal places gives whole-degree labels and a 0.1° judgement
            ' margin in DrawAngleLine.
            _set.InitialAngle = 0.0
            _set.MultiLineEnabled = False
            _set.AngleDecimalPlaces = 0
            _set.GridAngleV = 0.0
            _set.GridAngleH = 0.0
            _set.GridDashStyle = 2   ' 2 = DashStyle.Dot (点線) 固定
            _set.MousePassThrough = False
            _set.GridEnabled = False
            ' A fresh AppSettings is built only to read its default window size; -1 in FormX/FormY
            ' is the sentinel for centring on screen.
            Dim defaultSet As New AppSettings() ' デフォルト値を取得
            _set.FormWidth = defaultSet.FormWidth
            _set.FormHeight = defaultSet.FormHeight
            _set.FormX = -1                     ' 座標を未定（画面中央）に
            _set.FormY = -1
            _set.IsMaximized = False            ' 最大化も解除
        End If

        ' --- 【必須】起動時は必ず誤検知を防ぐため透過をOFFにする ---
        _set.MousePassThrough = False
        ' -----------------------------------------------------------

        ' 保存された座標(FormX)があれば優先し、なければ画面中央
        If _set.FormX <> -1 Then
            ' StartPosition must be Manual for a Location set before the form is shown to take
            ' effect; only FormX is checked for the -1 sentinel.
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(_set.FormX, _set.FormY) ' 座標を適用
        Else
            Me.StartPosition = FormStartPosition.CenterScreen ' データがない場合は中央
        End If

        ' The restored size is applied before the maximise check, so un-maximising returns to this
        ' size.
        Me.Size = New Size(_set.FormWidth, _set.FormHeight)

        ' 最大化状態の復元
        If _set.IsMaximized Then Me.WindowState = FormWindowState.Maximized

        ' Both colours and opacity come from the stored settings; colours are kept as HTML
        ' strings, which is the form the colour menu items write back.
        Me.BackColor = ColorTranslator.FromHtml(_set.BGColor)
        Me.Opacity = _set.OpacityValue

        ' 監視タイマーの初期化
        _watchTimer.Interval = 50
        ' The timer runs from startup, but its handler does nothing unless MousePassThrough is on,
        ' so a 50 ms interval only costs a flag check while pass-through is off.
        _watchTimer.Start()

        ' Because MousePassThrough was forced False above, this strips WS_EX_TRANSPARENT from the
        ' window, so every start is clickable.
        UpdateMouseThrough()

        ' Title and menu both depend on _licStatus, so they are built only after the status has
        ' been read.
        UpdateTitleBar()

        ' --- コンテキストメニューの構築 ---
        BuildContextMenu()

    End Sub

    ' --- 監視タイマーの処理 ---
    Private Sub _watchTimer_Tick(s As Object, e As EventArgs) Handles _watchTimer.Tick
        ' While pass-through is on, holding Ctrl makes the window clickable and releasing Ctrl
        ' makes it click-through again. The state is read from the real window style each tick, so
        ' repeated ticks with the key unchanged change nothing.
        If _set.MousePassThrough Then
            ' Ctrlキーの押下と、透過状態を正確に検知
            Dim _ctrlDown As Boolean = (WindowsApi.GetAsyncKeyState(Keys.ControlKey) And &H8000) <> 0
            ' GWL_EXSTYLE selects the extended window style. WS_EX_TRANSPARENT is the flag this
            ' class sets and clears for click-through, so reading it tells whether clicks currently
            ' pass through.
            Dim _exStyle As Integer = WindowsApi.GetWindowLong(Me.Handle, WindowsApi.GWL_EXSTYLE)
            ' GetAsyncKeyState sets the high bit (&H8000) while the key is physically down.
            Dim _isPassThrough As Boolean = (_exStyle And WindowsApi.WS_EX_TRANSPARENT) <> 0

            If _ctrlDown Then
                ' 【Ctrl押下時】透過を一時解除して操作を受け付ける
                If _isPassThrough Then
                    ' Clears only the transparent bit and keeps the other extended style bits.
                    WindowsApi.SetWindowLong(Me.Handle, WindowsApi.GWL_EXSTYLE, _exStyle And Not WindowsApi.WS_EX_TRANSPARENT)
                    ' Bringing the window forward lets the next click and the Ctrl+Q keystroke
                    ' reach this form.
                    WindowsApi.SetForegroundWindow(Me.Handle)
                    Me.Invalidate()
                End If
            Else
                ' 【離した時】元の透過状態に戻す（設定がONの場合のみ）
                If Not _isPassThrough Then
                    ' Sets the bit again once Ctrl is up; when MousePassThrough is off this whole
                    ' block is skipped, so the handler never makes a normal window transparent.
                    WindowsApi.SetWindowLong(Me.Handle, WindowsApi.GWL_EXSTYLE, _exStyle Or WindowsApi.WS_EX_TRANSPARENT)
                End If
            End If
        End If
    End Sub

    ' タイトルバー表示操作関数
    Private Sub UpdateTitleBar()
        ' Title is mode prefix, fixed product name and a license suffix; Full has an empty suffix
        ' and None uses the unauthenticated text.
        Dim _passText As String = If(_set.MousePassThrough, "【透過】  ", "【通常】  ")

        Dim _licText As String
        Select Case _licStatus
            Case LicenseManager.LicenseStatus.Full
                _licText = ""
            Case LicenseManager.LicenseStatus.TrialActive
                ' ScanTiltChecker.lic から発行日を取得して残日数を算出
                Dim _licData As LicenseData = SettingsManager.LoadLicenseFromFile()
                ' Remaining trial days default to 30 when the license file has no issue date or
                ' the date fails to parse.
                Dim _remainingDays As Integer = 30
                If Not String.IsNullOrWhiteSpace(_licData.TrialIssuedDate) Then
                    Try
                        ' Date.Parse uses the current culture, so the stored text must be in a
                        ' form that culture reads; failures fall into the empty Catch.
                        Dim _issued As Date = Date.Parse(_licData.TrialIssuedDate)
                        ' Only whole elapsed days count: issued 10.6 days ago floors to 10, giving
                        ' 30 - 10 = 20 days; past 30 days Math.Max keeps it at 0.
                        Dim _elapsed As Integer = CInt(Math.Floor((Date.Now - _issued).TotalDays))
                        _remainingDays = Math.Max(0, 30 - _elapsed)
                    Catch
                    End Try
                End If
                _licText = " （お試し終了まで" & _remainingDays & "日）"
            Case LicenseManager.LicenseStatus.TrialExpired
                _licText = " （お試し終了）"
            Case Else
                _licText = " （未認証）"
        End Select

        Me.Text = _passText & "Scan Tilt Checker  v1.0.0" & _licText
    End Sub

    ' マウススルー操作関数
    Private Sub UpdateMouseThrough()
        ' Only the WS_EX_TRANSPARENT bit changes; the other extended style bits are kept.
        Dim _style As Integer = WindowsApi.GetWindowLong(Me.Handle, WindowsApi.GWL_EXSTYLE)
        If _set.MousePassThrough Then
            ' 透過ON
            WindowsApi.SetWindowLong(Me.Handle, WindowsApi.GWL_EXSTYLE, _style Or WindowsApi.WS_EX_TRANSPARENT)
        Else
            ' 透過OFF（通常に戻す時は透過フラグを外す）
            WindowsApi.SetWindowLong(Me.Handle, WindowsApi.GWL_EXSTYLE, _style And Not WindowsApi.WS_EX_TRANSPARENT)
        End If
    End Sub

    ' 描画処理
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Paint order is grid first, then completed lines with their markers, then the line being
        ' dragged, so lines always sit on top of the grid.
        Dim g As Graphics = e.Graphics

        ' グリッドの描画
        If _set.GridEnabled AndAlso _set.GridBaseSize > 0 Then
            ' OnPaint only calls DrawGrid when GridBaseSize is positive; DrawGrid divides by it
            ' and uses it as a loop step.
            DrawGrid(g)
        End If

        ' 確定している複数の直線の描画
        For Each _line As LineData In _lines
            ' Lines shorter than 10 px draw no line or label inside DrawAngleLine, but their
            ' endpoint dots below are still drawn.
            DrawAngleLine(g, _line.StartPoint, _line.EndPoint)
            ' 端点マーカー（始点と終点のドット）を描画
            Using br As New SolidBrush(Color.FromArgb(120, Color.Gray))
                ' The 12 px circles are offset by half their size (6) so they are centred on the
                ' endpoints, well inside the 15 px grab radius.
                g.FillEllipse(br, _line.StartPoint.X - 6, _line.StartPoint.Y - 6, 12, 12)
                g.FillEllipse(br, _line.EndPoint.X - 6, _line.EndPoint.Y - 6, 12, 12)
            End Using
            ' 中心マーカー（■）の追加
            If IsAuthenticated Then
                ' Same midpoint formula as the centre hit test in OnMouseDown; the square is shown
                ' only when the centre grab is available, which is also gated by IsAuthenticated.
                Dim _midX As Single = (_line.StartPoint.X + _line.EndPoint.X) / 2
                Dim _midY As Single = (_line.StartPoint.Y + _line.EndPoint.Y) / 2
                Using br As New SolidBrush(Color.FromArgb(100, Color.DodgerBlue))
                    g.FillRectangle(br, _midX - 6, _midY - 6, 12, 12)
                End Using
            End If
        Next

        ' ドラッグ中の直線の描画
        If _isDragging Then
            ' A grabbed line is drawn from the fixed pair, which OnMouseMove updates; a new line
            ' is drawn from the anchor to the moving end.
            If _grabbingStart Or _grabbingEnd Or _grabbingCenter Then
                DrawAngleLine(g, _fixedStart, _fixedEnd)
            Else
                DrawAngleLine(g, _startPoint, _currentPointF)
            End If
        End If
    End Sub

    Private Sub DrawAngleLine(g As Graphics, p1 As PointF, p2 As PointF)
        ' The vector runs from p1 to p2; its length decides whether anything is drawn, and its
        ' direction gives the angle.
        Dim _dx As Double = p2.X - p1.X
        Dim _dy As Double = p2.Y - p1.Y
        Dim _length As Double = Math.Sqrt(_dx * _dx + _dy * _dy)

        ' 【最優先の制限】始点から終点の実距離が 10pt（制限値）未満なら何も描画しない（終了）
        If _length < 10 Then Return

        ' While a new line is dragged with an initial angle, the label shows the configured angle;
        ' otherwise the angle is measured from the geometry.
        Dim _angle As Double
        ' 自由モードでのドラッグ中（2本目以降の「つまむ」操作を含む）で角度が設定されている場合
        If _isDragging AndAlso Not (_grabbingStart Or _grabbingEnd Or _grabbingCenter) AndAlso _set.InitialAngle.HasValue Then
            ' 設定されている角度を強制表示
            _angle = _set.InitialAngle.Value
        Else
            ' 通常描画では真の数学的角度を求める
            _angle = Math.Abs(Math.Atan2(-_dy, _dx) * 180.0 / Math.PI)
            ' 90度を超えたら180度からの補角（水平方向に対する合成角度）を表示
            If _angle > 90.0 Then _angle = Math.Abs(180.0 - _angle)
        End If

        ' ソフト上の判定計算：表示桁数より1桁下の「誤差」は切り上げて合格にする
        Dim _epsilon As Double = 1.0 / (10.0 ^ (_set.AngleDecimalPlaces + 1))
        Dim _colorHex As String
        ' Unauthenticated users always see the OK colour, so the pass/fail judgement is only
        ' visible when authenticated.
        If IsAuthenticated Then
            ' 認証済み（Trial/Full）：許容誤差（Epsilon）を考慮して色を決定
            _colorHex = If(_angle <= (_set.Tolerance + _epsilon), _set.OkLineColor, _set.NgLineColor)
        Else
            ' 未認証：常に OkLineColor を適用
            _colorHex = _set.OkLineColor
        End If

        ' The colour strings are the HTML form written by the colour menu items through
        ' ColorTranslator.ToHtml.
        Dim _lineColor As Color = ColorTranslator.FromHtml(_colorHex)

        ' アンチエイリアス（スムージング）を有効にして斜線を滑らかに
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' LineThickness is a Double in settings and is narrowed to Single for the pen; the
        ' thickness menu only accepts values above 0.
        Using _pen As New Pen(_lineColor, CSng(_set.LineThickness))
            Using _fontBig As New Font("Segoe UI", 12, FontStyle.Bold)
                Using _textBrush As New SolidBrush(_lineColor)
                    g.DrawLine(_pen, p1, p2)

                    ' 角度の文字描画（桁数指定を反映）
                    Dim _fmt As String = "F" & _set.AngleDecimalPlaces.ToString()
                    ' The format follows AngleDecimalPlaces, e.g. "F2" turns 5.7106 into "5.71°".
                    Dim _angleText As String = _angle.ToString(_fmt) & "°"

                    Dim _textSize As SizeF = g.MeasureString(_angleText, _fontBig)
                    ' 線の中心座標を計算
                    Dim _midX As Single = (p1.X + p2.X) / 2.0F
                    Dim _midY As Single = (p1.Y + p2.Y) / 2.0F
                    ' 線の上側に描画（_midY - 線からの持ち上げオフセット量(px)）
                    Dim _textY As Single = _midY - 34 ' マウス操作と重ならないよう少し上に

                    ' The label is centred on the line midpoint, 34 px above it. Black is drawn
                    ' first at x+1, and the coloured text is drawn at y-1, so the shadow shows 1
                    ' px right of and below the coloured text.
                    g.DrawString(_angleText, _fontBig, Brushes.Black, _midX - (_textSize.Width / 2.0F) + 1, _textY)
                    g.DrawString(_angleText, _fontBig, _textBrush, _midX - (_textSize.Width / 2.0F), _textY - 1)
                End Using
            End Using
        End Using
    End Sub

    Private Sub DrawGrid(g As Graphics)
        Dim _gridColor As Color = ColorTranslator.FromHtml(_set.GridColor)

        ' Alpha値を下げて半透過にし、文字の視認性と上品な見た目を両立
        Using _penNormal As New Pen(Color.FromArgb(70, _gridColor), 1)
            ' Only the normal pen takes the configured dash style; bold lines stay solid and more
            ' opaque (alpha 180 against 70).
            Using _penBold As New Pen(Color.FromArgb(180, _gridColor), 1.5F)
                _penNormal.DashStyle = CType(_set.GridDashStyle, DashStyle)

                ' Both line families rotate about the client-area centre, so the grid tilts in
                ' place instead of swinging around the corner.
                Dim _cx As Single = Me.ClientSize.Width / 2.0F
                Dim _cy As Single = Me.ClientSize.Height / 2.0F
                ' The half-length _maxR is the client diagonal plus two cells, so lines running
                ' from -_maxR to _maxR through the centre reach past every corner at any rotation.
                ' Example: 800x600 client, 20 px cells gives diagonal 1000 and _maxR 1040.
                Dim _maxR As Integer = CInt(Math.Sqrt(Math.Pow(Me.ClientSize.Width, 2) + Math.Pow(Me.ClientSize.Height, 2))) + _set.GridBaseSize * 2

                ' 最大角度（-45度）でも外枠に届く矩形範囲の算出
                Dim _bound As Integer = CInt(Math.Ceiling(_maxR / _set.GridBaseSize))
                ' _bound rounds _maxR up to whole cells, so the first line sits on a multiple of
                ' the cell size: 1040 / 20 gives _bound 52 and _minD -1040, so lines run from
                ' -1040 to 1040 in 105 steps.
                Dim _minD As Integer = -(_bound * _set.GridBaseSize) ' マイナス側（左上・右上）の限界座標

                ' --- 垂直線（V）：回転の軸中心の描画 ---
                Dim _vState As GraphicsState = g.Save()
                ' Translating to the centre before rotating makes the rotation pivot about the
                ' centre; the saved state is restored afterwards so the horizontal family starts
                ' from an untransformed Graphics.
                g.TranslateTransform(_cx, _cy)
                ' GDI+ angles are in degrees and, with Y pointing down, a positive angle turns
                ' clockwise on screen.
                If _set.GridAngleV <> 0 Then g.RotateTransform(CSng(_set.GridAngleV))

                Dim _vIndex As Integer = 0
                ' 比較するとマイナス値になるため正しくループに入るように符号を反転させる
                For dx As Integer = _minD To _maxR Step _set.GridBaseSize
                    ' Bold lines are counted from the first line at _minD, every
                    ' GridBoldInterval-th one; an interval of 0 or less turns bolding off.
                    Dim _isBold As Boolean = (_set.GridBoldInterval > 0) AndAlso (_vIndex Mod _set.GridBoldInterval = 0)
                    g.DrawLine(If(_isBold, _penBold, _penNormal), dx, -_maxR, dx, _maxR)
                    _vIndex += 1
                Next
                ' Restores the transform so the vertical rotation does not stack onto the
                ' horizontal one.
                g.Restore(_vState)

                ' --- 水平線（H）：回転の軸中心の描画 ---
                Dim _hState As GraphicsState = g.Save()
                g.TranslateTransform(_cx, _cy)
                ' The horizontal family uses its own angle, so the two families can be tilted
                ' independently rather than as one rigid grid.
                If _set.GridAngleH <> 0 Then g.RotateTransform(CSng(_set.GridAngleH))

                Dim _hIndex As Integer = 0
                ' Same extents and bold counting as the vertical loop, with the roles of x and y
                ' swapped.
                For dy As Integer = _minD To _maxR Step _set.GridBaseSize
                    Dim _isBold As Boolean = (_set.GridBoldInterval > 0) AndAlso (_hIndex Mod _set.GridBoldInterval = 0)
                    g.DrawLine(If(_isBold, _penBold, _penNormal), -_maxR, dy, _maxR, dy)
                    _hIndex += 1
                Next
                g.Restore(_hState)
            End Using
        End Using
    End Sub

    ' サイズ変更時の再描画
    Protected Overrides Sub OnResize(e As EventArgs)
        ' The grid is centred on, and sized from, the client area, so any resize needs a full
        ' repaint.
        MyBase.OnResize(e)
        Me.Invalidate()
    End Sub

    ' ドラッグか掴む操作開始関数
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Only the left button draws or grabs; other buttons fall through to the base handler, and
        ' the right button opens the context menu.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' 既存の直線の端点、中央、または線上近距離でのクリック判定（「つまむ」操作）
            For _i As Integer = _lines.Count - 1 To 0 Step -1
                ' For each line, newest first, the order of tests is start point, end point, then
                ' centre; the first hit on any line ends the method.
                Dim _l As LineData = _lines(_i)
                ' 始点、終端、および線分からの距離を計算
                Dim _distS As Double = Math.Sqrt(Math.Pow(e.X - _l.StartPoint.X, 2) + Math.Pow(e.Y - _l.StartPoint.Y, 2))
                Dim _distE As Double = Math.Sqrt(Math.Pow(e.X - _l.EndPoint.X, 2) + Math.Pow(e.Y - _l.EndPoint.Y, 2))
                Dim _midX As Single = (_l.StartPoint.X + _l.EndPoint.X) / 2
                Dim _midY As Single = (_l.StartPoint.Y + _l.EndPoint.Y) / 2
                Dim _distC As Double = Math.Sqrt(Math.Pow(e.X - _midX, 2) + Math.Pow(e.Y - _midY, 2))

                ' 掴む行為でドラッグ状態に入る
                If _distS < _grabSize Then
                    ' 始点側を掴む：終点を固定する
                    _fixedStart = _l.StartPoint
                    ' Both points are copied even though only the start will move, because
                    ' OnMouseMove replaces just the grabbed point and OnMouseUp rebuilds the line
                    ' from the pair.
                    _fixedEnd = _l.EndPoint
                    ' Removing the line now means OnPaint draws it only as the drag line, and
                    ' OnMouseUp re-adds it at the end of the list, making it the newest.
                    _lines.RemoveAt(_i)
                    _grabbingStart = True
                    _isDragging = True
                    Me.Invalidate()
                    Return
                ElseIf _distE < _grabSize Then
                    ' 終点側を掴む：始点を固定する
                    _fixedStart = _l.StartPoint
                    ' Mirror of the start-point grab; here OnMouseMove updates only _fixedEnd.
                    _fixedEnd = _l.EndPoint
                    _lines.RemoveAt(_i)
                    _grabbingEnd = True
                    _isDragging = True
                    Me.Invalidate()
                    Return
                ElseIf _distC < _grabCenterSize Then
                    If IsAuthenticated Then
                        ' 中心を掴む：線全体を平行移動させる（ライセンス無し・トライアル終了時は無効）
                        _fixedStart = _l.StartPoint
                        _fixedEnd = _l.EndPoint
                        _lines.RemoveAt(_i)
                        ' Example for the offset: start (100,50) and click (110,60) give offset
                        ' (10,10); moving the mouse to (210,160) puts the start at (200,150) with
                        ' the end shifted by the same amount.
                        _grabbingCenter = True
                        _isDragging = True
                        ' クリックした位置と線上の距離を記録（ズレ防止用）
                        _grabOffset = New PointF(e.X - _fixedStart.X, e.Y - _fixedStart.Y)
                        Me.Invalidate()
                        Return
                    End If
                End If
            Next

            ' A new line starts here. Note that the grab branches above run before the
            ' MultiLineEnabled check, so grabbing never clears other lines.
            _isDragging = True
            _startPoint = e.Location
            ' 初期角度が設定されている場合は、ドラッグ開始時点からその角度をロックしておく
            If _set.InitialAngle IsNot Nothing Then
                Dim _rad As Double = _set.InitialAngle.Value * Math.PI / 180.0
                ' With an initial angle, the preview end is placed 50 px along that direction at
                ' once (Y subtracted because screen Y grows downward); at 30° it is (X + 43.3, Y -
                ' 25). That is past the 10 px minimum, so the locked label appears without any
                ' mouse movement.
                _currentPointF = New PointF(CSng(e.X + 50 * Math.Cos(_rad)), CSng(e.Y - 50 * Math.Sin(_rad)))
            Else
                ' In free mode the end starts on the anchor, so nothing is drawn until the mouse
                ' moves 10 px.
                _currentPointF = e.Location
            End If
            ' Single-line mode throws away all earlier lines at the start of each new drag.
            If Not _set.MultiLineEnabled Then _lines.Clear()

            Me.Invalidate()
        End If
        MyBase.OnMouseDown(e)
    End Sub

    ' マウス移動関数
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' Grab moves follow the cursor freely; the initial-angle lock applies only to new lines.
        If _isDragging Then
            ' 掴む操作時の移動追従
            If _grabbingStart Then
                ' Start-point grab: the end stays where it was and the start follows the cursor.
                _fixedStart = e.Location
            ElseIf _grabbingEnd Then
                _fixedEnd = e.Location
            ElseIf _grabbingCenter Then
                ' 中心を掴んでいる場合、線全体を平行移動させる
                Dim _dx As Single = _fixedEnd.X - _fixedStart.X
                ' The line's vector is read before the start moves, so the end keeps the same
                ' offset from the start and the line translates without turning or changing
                ' length.
                Dim _dy As Single = _fixedEnd.Y - _fixedStart.Y
                _fixedStart = New PointF(e.X - _grabOffset.X, e.Y - _grabOffset.Y)
                _fixedEnd = New PointF(_fixedStart.X + _dx, _fixedStart.Y + _dy)
            Else
                ' 新規ドラッグ
                If _set.InitialAngle Is Nothing Then
                    ' 自由モード
                    _currentPointF = e.Location
                ElseIf _set.InitialAngle.Value = 0 Then
                    ' 水平指定（0度）
                    _currentPointF = New PointF(e.X, _startPoint.Y)
                Else
                    ' 斜線指定（n度）：マウスの動きを、開始点と感度を維持したまま「道筋」に投影する
                    Dim _rad As Double = _set.InitialAngle.Value * Math.PI / 180.0
                    ' Unit direction in screen coordinates is (cos, -sin), since a positive angle
                    ' must point up the screen.
                    Dim _cos As Double = Math.Cos(_rad)
                    Dim _sin As Double = -Math.Sin(_rad)

                    ' 始点からのマウス相対位置
                    Dim _vx As Double = e.X - _startPoint.X
                    ' Mouse offset from the anchor, to be projected onto the locked direction.
                    Dim _vy As Double = e.Y - _startPoint.Y

                    ' 進行距離 dist を内積的に計算
                    Dim _d As Double = _vx * _cos + _vy * _sin

                    ' 開始点を起点に、計算した距離だけ移動した地点を新しい座標とする
                    _currentPointF = New PointF(CSng(_startPoint.X + _d * _cos), CSng(_startPoint.Y + _d * _sin))
                End If
            End If
            ' The dot product is a signed distance, so dragging backwards puts the end on the
            ' other side of the anchor, still on the same line. Example at 30° with offset (100,
            ' 0): d = 86.6, end offset (75.0, -43.3).
            Me.Invalidate()
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Ignores releases when no drag began here, such as a right-button release.
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso _isDragging Then

            Dim _line As LineData = Nothing
            ' Builds the stored line from whichever pair was being drawn: anchor and moving end
            ' for a new line, fixed pair for a grab.
            If Not (_grabbingStart Or _grabbingEnd Or _grabbingCenter) Then
                _line.StartPoint = _startPoint
                _line.EndPoint = _currentPointF
            Else
                _line.StartPoint = _fixedStart
                _line.EndPoint = _fixedEnd
            End If
            ' Appending makes this the newest line, so the next hit test checks it first.
            _lines.Add(_line)

            ' 未認証の場合は1本だけ残す（トライアル時は2本目以降を追加可能）
            If Not IsAuthenticated Then
                ' Unauthenticated users keep only the newest line: with two lines in the list the
                ' oldest is dropped.
                If _lines.Count > 1 Then
                    _lines.RemoveAt(0)
                End If
            End If

            ' All drag flags are cleared together so the next mouse down starts from a clean
            ' state.
            _isDragging = False
            _grabbingStart = False
            _grabbingEnd = False
            _grabbingCenter = False
            Me.Invalidate()
        End If
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Esc also abandons a grab in progress; since a grabbed line was already taken out of
        ' _lines, it is discarded too.
        If e.KeyCode = Keys.Escape Then
            ' 状態を空にする（1本の場合でも「ゼロ性」を確保するため、常にクリア）
            _lines.Clear()
            _isDragging = False
            _grabbingStart = False
            _grabbingEnd = False
            _grabbingCenter = False
            Me.Invalidate()
        ElseIf e.Control AndAlso e.KeyCode = Keys.Q Then
            ' --- 透過（パススルー）の切り替え ---
            If IsAuthenticated Then
                ' Toggling updates the setting, the window style and the title prefix; while the
                ' mode is on, the Tick handler takes over the style whenever Ctrl is held.
                _set.MousePassThrough = Not _set.MousePassThrough
                UpdateMouseThrough()
                UpdateTitleBar()
            Else
                MessageBox.Show("透過モードはTrial版・Pro版の機能です。" & vbCrLf & _
                                "ライセンスを取得してご利用ください。", "機能制限", _
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        ' The base handler runs for every key, including the two handled here.
        MyBase.OnKeyDown(e)
    End Sub

    ' InputBoxを安全に呼び出し、終了後にタイマーを再開するヘルパー関数
    Private Function GetSafeInput(prompt As String, title As String, defaultResponse As String) As String
        ' Stopping the timer keeps the Ctrl handling from changing the window style while the
        ' modal InputBox is open.
        _watchTimer.Stop()  ' ダイアログ表示中はタイマー停止
        ' ダイアログ中はタイマーも許可せず通常操作を保証
        Dim _savedMouseThrough As Boolean = _set.MousePassThrough
        _set.MousePassThrough = False
        UpdateMouseThrough()

        ' Dropping TopMost lets the InputBox appear above this overlay instead of behind it.
        Me.TopMost = False
        ' InputBox returns an empty string when cancelled, so callers treat empty as cancel or as
        ' a blank answer.
        Dim _result As String = InputBox(prompt, title, defaultResponse)

        Me.TopMost = True

        ' 元の透過状態に戻してから、タイマーを再開
        _set.MousePassThrough = _savedMouseThrough
        ' Restores the saved mode in the window style and the title before restarting the timer.
        UpdateMouseThrough()
        UpdateTitleBar()
        _watchTimer.Start()

        Return _result
    End Function

    ' コンテキストメニューの処理
    Private Sub BuildContextMenu()
        ' Menu items are enabled according to _licStatus when the menu is built, so it must be
        ' rebuilt after the status changes; the old strip is disposed first.
        If Me.ContextMenuStrip IsNot Nothing Then Me.ContextMenuStrip.Dispose()
        Dim _menu As New ContextMenuStrip()

        ' --- ベース（直下）にある単一操作 ---
        _menu.Items.Add("描画線クリア(ESC)", Nothing, Sub(sender, e)
                                                       ' Same as the line clearing on Esc, but without
                                                       ' resetting the drag flags.
                                                       _lines.Clear()
                                                       Me.Invalidate()
                                                   End Sub)
        _menu.Items.Add(New ToolStripSeparator())

        ' --- 描画線の設定 ---
        Dim _menuLine As New ToolStripMenuItem("描画線の設定")

        Dim _menuLineCount As New ToolStripMenuItem("描画線の本数")
        ' The single-line choice is always available; choosing multiple lines needs
        ' authentication.
        Dim _itemSingle As New ToolStripMenuItem("1本", Nothing, Sub(sender, e)
                                                                   _set.MultiLineEnabled = False
                                                               End Sub)
        Dim _itemMulti As New ToolStripMenuItem("複数", Nothing, Sub(sender, e)
                                                                   _set.MultiLineEnabled = True
                                                               End Sub)

        _itemMulti.Enabled = IsAuthenticated
        _menuLineCount.DropDownItems.Add(_itemSingle)
        _menuLineCount.DropDownItems.Add(_itemMulti)
        _menuLine.DropDownItems.Add(_menuLineCount)
        _menuLine.DropDownItems.Add(New ToolStripSeparator())

        Dim _itemThick As New ToolStripMenuItem("線の太さ(px)入力...")
        ' Accepts any parsable value above 0, fractional widths included; invalid or cancelled
        ' input leaves the setting unchanged.
        _itemThick.Enabled = IsAuthenticated
        AddHandler _itemThick.Click, Sub(sender, e)
                                         Dim _val As Double
                                         If Double.TryParse(GetSafeInput("描画する線の太さを入力してください(0.5等も可)", "設定", _set.LineThickness.ToString()), _val) AndAlso _val > 0 Then
                                             _set.LineThickness = _val
                                             Me.Invalidate()
                                         End If
                                     End Sub
        _menuLine.DropDownItems.Add(_itemThick)

        Dim _itemInit As New ToolStripMenuItem("ドラッグ初期角度("" "", 0～30)...")
        _itemInit.Enabled = IsAuthenticated
        AddHandler _itemInit.Click, Sub(sender, e)
                                        ' The current angle is offered with the configured number
                                        ' of decimals, and an empty default means free-angle mode.
                                        Dim _defStr As String = If(_set.InitialAngle Is Nothing, "", _set.InitialAngle.Value.ToString("F" & _set.AngleDecimalPlaces))
                                        Dim _ans As String = GetSafeInput("最初に引く線の角度を入力してください(0～30度)" & vbCrLf & _
                                                                        "※0で水平固定、空欄で自由角度になります。", "設定", _defStr)
                                        ' Blank or cancelled input switches to free-angle mode.
                                        If String.IsNullOrWhiteSpace(_ans) Then
                                            _set.InitialAngle = Nothing
                                        Else
                                            Dim _val As Double
                                            ' Values from 0 to 30 are rounded to the displayed
                                            ' decimals (e.g. 12.34 becomes 12.3 with one place);
                                            ' anything else is silently ignored.
                                            If Double.TryParse(_ans, _val) AndAlso _val >= 0 AndAlso _val <= 30 Then
                                                _set.InitialAngle = Math.Round(_val, _set.AngleDecimalPlaces)
                                            End If
                                        End If
                                        Me.Invalidate()
                                    End Sub
        _menuLine.DropDownItems.Add(_itemInit)
        _menu.Items.Add(_menuLine)

        ' --- 判定値の設定 ---
        Dim _menuJudge As New ToolStripMenuItem("判定値の設定")

        Dim _itemTol As New ToolStripMenuItem("許容誤差入力...")
        _itemTol.Enabled = IsAuthenticated
        AddHandler _itemTol.Click, Sub(sender, e)
                                       Dim _val As Double
                                       ' Any parsable number becomes the tolerance, with no range
                                       ' check; DrawAngleLine compares the folded 0 to 90 degree
                                       ' angle against it.
                                       If Double.TryParse(GetSafeInput("判定OKとする最大角度(度)を入力してください", "設定", _set.Tolerance.ToString("F" & _set.AngleDecimalPlaces)), _val) Then
                                           _set.Tolerance = _val
                                           Me.Invalidate()
                                       End If
                                   End Sub
        _menuJudge.DropDownItems.Add(_itemTol)

        Dim _itemDec As New ToolStripMenuItem("表示小数点桁数(0～3)...")
        ' Decimal places need a Full license and must be 0 to 3; they set both the label format
        ' and the judgement epsilon.
        _itemDec.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)
        AddHandler _itemDec.Click, Sub(sender, e)
                                       Dim _val As Integer
                                       If Integer.TryParse(GetSafeInput("角度表示の小数点以下の桁数を入力してください(0～3)", "設定", _set.AngleDecimalPlaces.ToString()), _val) AndAlso _val >= 0 AndAlso _val <= 3 Then
                                           _set.AngleDecimalPlaces = _val
                                           Me.Invalidate()
                                       End If
                                   End Sub
        _menuJudge.DropDownItems.Add(_itemDec)
        _menu.Items.Add(_menuJudge)

        ' --- 表示色の設定 ---
        Dim _menuColor As New ToolStripMenuItem("表示色の設定")

        Dim _itemOk As New ToolStripMenuItem("OK時の色...")
        _itemOk.Enabled = IsAuthenticated
        AddHandler _itemOk.Click, Sub(sender, e)
                                      Using _cd As New ColorDialog()
                                          If _cd.ShowDialog() = DialogResult.OK Then
                                              ' Colours are stored as HTML strings, which
                                              ' DrawAngleLine converts back with FromHtml.
                                              _set.OkLineColor = ColorTranslator.ToHtml(_cd.Color)
                                              Me.Invalidate()
                                          End If
                                      End Using
                                  End Sub
        _menuColor.DropDownItems.Add(_itemOk)

        Dim _itemNg As New ToolStripMenuItem("NG時の色...")
        _itemNg.Enabled = IsAuthenticated
        AddHandler _itemNg.Click, Sub(sender, e)
                                      Using _cd As New ColorDialog()
                                          If _cd.ShowDialog() = DialogResult.OK Then
                                              _set.NgLineColor = ColorTranslator.ToHtml(_cd.Color)
                                              Me.Invalidate()
                                          End If
                                      End Using
                                  End Sub
        _menuColor.DropDownItems.Add(_itemNg)

        Dim _itemBg As New ToolStripMenuItem("背景色...")
        _itemBg.Enabled = IsAuthenticated
        AddHandler _itemBg.Click, Sub(sender, e)
                                      Using _cd As New ColorDialog()
                                          If _cd.ShowDialog() = DialogResult.OK Then
                                              ' The background is both saved and applied at once,
                                              ' because the constructor is the only other place
                                              ' BackColor is set from settings.
                                              _set.BGColor = ColorTranslator.ToHtml(_cd.Color)
                                              Me.BackColor = _cd.Color
                                              Me.Invalidate()
                                          End If
                                      End Using
                                  End Sub
        _menuColor.DropDownItems.Add(_itemBg)
        _menuColor.DropDownItems.Add(New ToolStripSeparator())

        Dim _itemOp As New ToolStripMenuItem("不透明度(0.1～1.0)入力...")
        _itemOp.Enabled = IsAuthenticated
        AddHandler _itemOp.Click, Sub(sender, e)
                                      Dim _val As Double
                                      ' Accepts 0.05 to 1.0 and applies it straight to the form's
                                      ' Opacity, which needs no repaint.
                                      If Double.TryParse(GetSafeInput("ソフト全体の不透明度を入力してください" & vbCrLf & _
                                                                    "(0.1:ほぼ透明 ～ 1.0:不透明)", "設定", _set.OpacityValue.ToString("F1")), _val) AndAlso (_val >= 0.05 AndAlso _val <= 1.0) Then
                                          _set.OpacityValue = _val
                                          Me.Opacity = _val
                                      End If
                                  End Sub
        _menuColor.DropDownItems.Add(_itemOp)
        _menu.Items.Add(_menuColor)

        ' --- グリッドの設定 ---
        Dim _menuGrid As New ToolStripMenuItem("グリッドの設定")

        Dim _itemGridEn As New ToolStripMenuItem("グリッド表示ON･OFF")
        _itemGridEn.Enabled = IsAuthenticated
        AddHandler _itemGridEn.Click, Sub(sender, e)
                                          ' OnPaint draws the grid only while this flag is set and
                                          ' the cell size is positive.
                                          _set.GridEnabled = Not _set.GridEnabled
                                          Me.Invalidate()
                                      End Sub
        _menuGrid.DropDownItems.Add(_itemGridEn)
        _menuGrid.DropDownItems.Add(New ToolStripSeparator())

        Dim _itemSize As New ToolStripMenuItem("サイズ入力(px)...")
        _itemSize.Enabled = IsAuthenticated
        AddHandler _itemSize.Click, Sub(sender, e)
                                        Dim _val As Integer
                                        ' A minimum of 5 px keeps the DrawGrid loop step positive
                                        ' and the number of lines bounded.
                                        If Integer.TryParse(GetSafeInput("マスの基本サイズ(5px以上)", "設定", _set.GridBaseSize.ToString()), _val) AndAlso _val >= 5 Then
                                            _set.GridBaseSize = _val
                                            Me.Invalidate()
                                        End If
                                    End Sub
        _menuGrid.DropDownItems.Add(_itemSize)

        Dim _itemBold As New ToolStripMenuItem("強調間隔(本)...")
        _itemBold.Enabled = IsAuthenticated
        AddHandler _itemBold.Click, Sub(sender, e)
                                        Dim _val As Integer
                                        ' Any integer is stored; DrawGrid treats 0 or negative
                                        ' values as no bold lines.
                                        If Integer.TryParse(GetSafeInput("何本おきに太くしますか？", "設定", _set.GridBoldInterval.ToString()), _val) Then
                                            _set.GridBoldInterval = _val
                                            Me.Invalidate()
                                        End If
                                    End Sub
        _menuGrid.DropDownItems.Add(_itemBold)

        ' グリッドの色は必ず有料（Full）のみ
        Dim _itemGridColor As New ToolStripMenuItem("グリッドの色...")
        ' Grid colour, tilt and dash style need a Full license, stricter than the IsAuthenticated
        ' check on the other grid items.
        _itemGridColor.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)
        AddHandler _itemGridColor.Click, Sub(sender, e)
                                             Using _cd As New ColorDialog()
                                                 If _cd.ShowDialog() = DialogResult.OK Then
                                                     _set.GridColor = ColorTranslator.ToHtml(_cd.Color)
                                                     Me.Invalidate()
                                                 End If
                                             End Using
                                         End Sub
        _menuGrid.DropDownItems.Add(_itemGridColor)

        ' --- グリッドの傾き（垂直線、水平線） ---
        Dim _menuGridTilt As New ToolStripMenuItem("グリッドの傾き")

        Dim _itemVTilt As New ToolStripMenuItem("縦線(垂直)の傾き...", Nothing, Sub(sender, e)
                                                                        Dim _val As Double
                                                                        ' Tilts must be parsable and within ±45°; anything
                                                                        ' else leaves the angle as it was.
                                                                        If Double.TryParse(GetSafeInput("縦線の傾斜角度を入力してください(-45.0～45.0)", "設定", _set.GridAngleV.ToString()), _val) Then
                                                                            If _val >= -45.0 AndAlso _val <= 45.0 Then
                                                                                _set.GridAngleV = _val
                                                                                Me.Invalidate()
                                                                            End If
                                                                        End If
                                                                    End Sub)
        Dim _itemHTilt As New ToolStripMenuItem("横線(水平)の傾き...", Nothing, Sub(sender, e)
                                                                            Dim _val As Double
                                                                            If Double.TryParse(GetSafeInput("横線の傾斜角度を入力してください(-45.0～45.0)", "設定", _set.GridAngleH.ToString()), _val) Then
                                                                                If _val >= -45.0 AndAlso _val <= 45.0 Then
                                                                                    _set.GridAngleH = _val
                                                                                    Me.Invalidate()
                                                                                End If
                                                                            End If
                                                                        End Sub)
        _itemVTilt.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)
        _itemHTilt.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)
        _menuGridTilt.DropDownItems.Add(_itemVTilt)
        _menuGridTilt.DropDownItems.Add(_itemHTilt)
        _menuGrid.DropDownItems.Add(_menuGridTilt)

        ' --- グリッドの線種 ---
        Dim _menuGridDash As New ToolStripMenuItem("グリッドの線種")

        Dim _itemSolid As New ToolStripMenuItem("実線", Nothing, Sub(sender, e)
                                                                ' The enum value is stored as an Integer setting,
                                                                ' and DrawGrid casts it back with CType.
                                                                _set.GridDashStyle = DashStyle.Solid
                                                                Me.Invalidate()
                                                            End Sub)
        Dim _itemDash As New ToolStripMenuItem("破線", Nothing, Sub(sender, e)
                                                                _set.GridDashStyle = DashStyle.Dash
                                                                Me.Invalidate()
                                                            End Sub)
        Dim _itemDot As New ToolStripMenuItem("点線", Nothing, Sub(sender, e)
                                                                _set.GridDashStyle = DashStyle.Dot
                                                                Me.Invalidate()
                                                            End Sub)

        ' グリッドの実線や破線はすべて有料ライセンス（Full）でのみ許可
        _itemSolid.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)
        _itemDash.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)
        _itemDot.Enabled = (_licStatus = LicenseManager.LicenseStatus.Full)

        _menuGridDash.DropDownItems.Add(_itemSolid)
        _menuGridDash.DropDownItems.Add(_itemDash)
        _menuGridDash.DropDownItems.Add(_itemDot)
        _menuGrid.DropDownItems.Add(_menuGridDash)

        _menu.Items.Add(_menuGrid)

        _menu.Items.Add(New ToolStripSeparator())

        ' License entries depend on status: None can get a trial or a full license, TrialExpired
        ' and TrialActive can only upgrade to full, and Full gets no entry.
        Select Case _licStatus
            Case LicenseManager.LicenseStatus.None
                _menu.Items.Add("【30日間お試し】ライセンスを取得する...", Nothing, AddressOf ShowTrialLicenseDialog)
                _menu.Items.Add("正規ライセンス認証...", Nothing, AddressOf ShowFullLicenseDialog)
                _menu.Items.Add(New ToolStripSeparator())
            Case LicenseManager.LicenseStatus.TrialExpired
                _menu.Items.Add("★ 正規ライセンスを購入して認証する...", Nothing, AddressOf ShowFullLicenseDialog)
                _menu.Items.Add(New ToolStripSeparator())
            Case LicenseManager.LicenseStatus.TrialActive
                _menu.Items.Add("正規ライセンスを購入して認証する...", Nothing, AddressOf ShowFullLicenseDialog)
                _menu.Items.Add(New ToolStripSeparator())
        End Select

        ' Reset swaps in a new AppSettings, reapplies the same limits as the constructor when not
        ' authenticated, clears all lines, and moves the live window back to the default size at
        ' screen centre.
        _menu.Items.Add("設定をリセット", Nothing, Sub(sender, e)
                                                 ' メモリをデフォルト値に丸ごと差し替え
                                                 _set = New AppSettings()

                                                 ' Same restriction set as in the constructor, so a
                                                 ' reset cannot unlock settings without a license.
                                                 If Not IsAuthenticated Then
                                                     ' 未認証時は制限値を再適用
                                                     _set.InitialAngle = 0.0
                                                     _set.MultiLineEnabled = False
                                                     _set.AngleDecimalPlaces = 0
                                                     _set.GridAngleV = 0.0
                                                     _set.GridAngleH = 0.0
                                                     _set.GridDashStyle = 2 ' 点線
                                                     _set.MousePassThrough = False
                                                     _set.GridEnabled = False

                                                     ' 未認証時は OS解像度に依存せず、デフォルトのサイズを強制

                                                     Dim _newSet As New AppSettings() ' デフォルト値を取得
                                                     _set.FormWidth = _newSet.FormWidth
                                                     _set.FormHeight = _newSet.FormHeight
                                                     ' 座標は「中央」に戻す
                                                     _set.FormX = -1
                                                     _set.FormY = -1
                                                     ' 前回最大化されていた場合は、リセット時に最大化解除してリサイズが視覚できるようにする
                                                     _set.IsMaximized = False
                                                 Else
                                                     ' Authenticated users get free-angle drawing and two
                                                     ' decimal places instead of the plain defaults.
                                                     _set.InitialAngle = Nothing

                                                     ' 有料・Trial の場合はデフォルトの小数点第2位精密ロック
                                                     _set.AngleDecimalPlaces = 2
                                                 End If

                                                 ' Clearing lines here also drops lines that would
                                                 ' break the unauthenticated one-line limit.
                                                 _lines.Clear()


                                                 ' 画面上のWindowを実寸へリサイズ＆中央移動してリセット
                                                 _set.FormX = -1
                                                 ' Both branches end up with the -1 centring
                                                 ' sentinel, and CenterToScreen applies it to the
                                                 ' live window at once.
                                                 _set.FormY = -1
                                                 Me.Size = New Size(_set.FormWidth, _set.FormHeight)
                                                 Me.CenterToScreen()

                                                 Me.BackColor = ColorTranslator.FromHtml(_set.BGColor)
                                                 Me.Opacity = _set.OpacityValue

                                                 ' Re-applies the pass-through state from the new
                                                 ' settings to the window style and the title.
                                                 UpdateMouseThrough()
                                                 UpdateTitleBar()
                                                 Me.Invalidate()
                                             End Sub)

        _menu.Items.Add("操作ガイド...", Nothing, Sub(sender, e)
                                                 ' The guide heading follows the license status; the
                                                 ' body is fixed text.
                                                 Dim _status As String
                                                 Select Case _licStatus
                                                     Case LicenseManager.LicenseStatus.TrialActive : _status = "【お試し期間中】"
                                                     Case LicenseManager.LicenseStatus.TrialExpired : _status = "【お試し期間終了】"
                                                     Case LicenseManager.LicenseStatus.Full : _status = "【正規ライセンス】"
                                                     Case Else : _status = "【未認証】"
                                                 End Select

                                                 MessageBox.Show("Scan Tilt Checker Tool　" & _status & vbCrLf & vbCrLf & _
                                                 "【基本操作】" & vbCrLf & _
                                                 "・左ドラッグ：線を描画（未認証時は水平固定）" & vbCrLf & _
                                                 "・端点（●）をドラッグ：角度・長さを変更・微調整" & vbCrLf & _
                                                 "・Escキー：描画を消去" & vbCrLf & vbCrLf & _
                                                 "【製品機能】" & vbCrLf & _
                                                 "・描画線の設定：線の太さ、本数（複数）、ドラッグ初期角度" & vbCrLf & _
                                                 "・判定値の設定：許容誤差（小数点対応）" & vbCrLf & _
                                                 "・表示色の設定：OK/NG時の線色、背景色、不透明度" & vbCrLf & _
                                                 "・グリッドの設定：表示ON･OFF、サイズ、強調間隔、色、線種、傾き" & vbCrLf & _
                                                 "・中心（■）をドラッグで線全体を平行移動" & vbCrLf & _
                                                 "・Ctrl + Q で通常/透過の切替（起動時は必ず通常モードで起動）" & vbCrLf & vbCrLf & _
                                                 "【ライセンス認証】" & vbCrLf & _
                                                 "・右クリック →「30日間お試し」で仮ライセンスを取得（全機能30日間無料）" & vbCrLf & _
                                                 "・右クリック →「正規ライセンスを購入して認証する」で正規ライセンスを取得" & vbCrLf & _
                                                 "・ライセンス取得サイト：https://selraren.example/license.php" & vbCrLf & _
                                                 "・オフライン環境でも手書きメモによる認証が可能です" & vbCrLf & vbCrLf & _
                                                 "Version 1.0.0  Copyright (C) 2026 Selraren  All Rights Reserved." & vbCrLf, _
                                                 "Scan Tilt Checker Guide")
                                             End Sub)

        _menu.Items.Add(New ToolStripSeparator())

        ' 終了
        _menu.Items.Add("終了", Nothing, Sub(sender, e) Me.Close())

        ' Assigning the new strip makes right-click show it; the previous one was disposed at the
        ' top of the method.
        Me.ContextMenuStrip = _menu
    End Sub

    ' トライアルライセンス入力ダイアログの表示
    Private Sub ShowTrialLicenseDialog(sender As Object, e As EventArgs)
        ' The user code is shown, optionally copied, and repeated in the key prompt so the user
        ' can request a key for this machine.
        Dim _userCode As String = LicenseManager.GetUserCode()

        ' ユーザーコードのクリップボードへのコピー確認
        If MessageBox.Show("【30日間お試しライセンス取得】" & vbCrLf & vbCrLf & _
                          "ユーザーコード:" & vbCrLf & vbCrLf & _
                          _userCode & vbCrLf & vbCrLf & _
                          "クリップボードにコピーしますか？" & vbCrLf & _
                          "（ライセンス取得サイトに貼り付けてご使用ください）", _
                          "お試しライセンス取得", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            ' Copying is optional; declining only skips the clipboard step.
            Clipboard.SetText(_userCode)
        End If

        ' 外部ライセンス取得サイトの起動確認
        If MessageBox.Show("ライセンス取得サイトを開きますか？" & vbCrLf & vbCrLf & _
                          "https://selraren.example/license.php" & vbCrLf & vbCrLf & _
                          "伝票番号欄に「TRIAL」と入力してください。", _
                          "お試しライセンス取得", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' On Windows the URL opens through the shell (UseShellExecute must be True for that on
            ' .NET Core); elsewhere it is handed to xdg-open.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Process.Start(New ProcessStartInfo("https://selraren.example/license.php") With {.UseShellExecute = True})
            Else
                Process.Start("xdg-open", "https://selraren.example/license.php")
            End If
        End If

        ' ライセンスキーの入力・検証処理
        Dim _keyInput As String = GetSafeInput("ユーザーコード: " & _userCode & vbCrLf & vbCrLf & _
                                             "お試しライセンスキーを入力してください。", _
                                             "お試しライセンス取得", "")
        ' Empty input, including a cancelled InputBox, ends the dialog silently.
        If Not String.IsNullOrEmpty(_keyInput) Then
            ' The key is saved only after it verifies, and only then does the status change.
            If LicenseManager.VerifyTrialLicense(_keyInput) Then
                LicenseManager.SaveTrialLicense(_keyInput)
                _licStatus = LicenseManager.LicenseStatus.TrialActive
                ' On success free-angle mode is turned on and whole-degree display is kept,
                ' replacing the unauthenticated horizontal lock.
                _set.InitialAngle = Nothing
                _set.AngleDecimalPlaces = 0
                UpdateTitleBar()
                ' The menu is rebuilt because item enabling was fixed from the old status.
                BuildContextMenu()
                Me.Invalidate()
                MessageBox.Show("お試しライセンスの認証に成功しました！" & vbCrLf & _
                                "30日間、全機能をお試しいただけます。", _
                                "認証完了", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("ライセンスキーが正しくありません。", "認証エラー", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ' 正規ライセンスキー認証ダイアログの表示
    Private Sub ShowFullLicenseDialog(sender As Object, e As EventArgs)
        Dim _userCode As String = LicenseManager.GetUserCode()

        ' ユーザーコードのクリップボードへのコピー確認
        If MessageBox.Show("ユーザーコード:" & vbCrLf & vbCrLf & _
                          _userCode & vbCrLf & vbCrLf & _
                          "クリップボードにコピーしますか？" & vbCrLf & _
                          "（ライセンス申請サイトに貼り付けてご使用ください）", _
                          "ユーザーコードの確認", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            Clipboard.SetText(_userCode)
        End If

        ' 外部ライセンス申請サイトの起動確認
        If MessageBox.Show("ライセンス申請サイトを開きますか？" & vbCrLf & vbCrLf & _
                          "https://selraren.example/license.php", _
                          "ライセンス申請", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Process.Start(New ProcessStartInfo("https://selraren.example/license.php") With {.UseShellExecute = True})
            Else
                Process.Start("xdg-open", "https://selraren.example/license.php")
            End If
        End If

        ' ライセンスキーの入力・検証処理
        Dim _keyInput As String = GetSafeInput("ユーザーコード: " & _userCode & vbCrLf & vbCrLf & _
                                             "正規ライセンスキーを入力してください。", _
                                             "ライセンス認証", "")
        ' Same flow as the trial dialog, but with full-license verification and storage.
        If Not String.IsNullOrEmpty(_keyInput) Then
            If LicenseManager.VerifyFullLicense(_keyInput, True) Then
                LicenseManager.SaveFullLicense(_keyInput)
                _licStatus = LicenseManager.LicenseStatus.Full
                ' A full license switches to two decimal places, so labels and the epsilon become
                ' finer (0.001° margin).
                _set.AngleDecimalPlaces = 2
                _set.InitialAngle = Nothing
                UpdateTitleBar()
                BuildContextMenu()
                Me.Invalidate()
                MessageBox.Show("ライセンス認証に成功しました！ 全機能をご利用いただけます。", _
                                "認証完了", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("ライセンスキーが正しくありません。", "認証エラー", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ' --- 設定の呼び出し・保存（SettingsManagerへの委譲） ---
    Private Sub LoadSettings()
        ' All persisted settings come through SettingsManager; the constructor relies on this call
        ' having filled _set.
        _set = SettingsManager.LoadSettingsFromFile()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' When maximised, Width and Location describe the maximised window, so RestoreBounds is
        ' saved instead and IsMaximized restores the maximised state on next start.
        If Me.WindowState = FormWindowState.Maximized Then
            _set.IsMaximized = True
            _set.FormWidth = Me.RestoreBounds.Width
            _set.FormHeight = Me.RestoreBounds.Height
            _set.FormX = Me.RestoreBounds.Location.X
            _set.FormY = Me.RestoreBounds.Location.Y
        Else
            _set.IsMaximized = False
            _set.FormWidth = Me.Width
            _set.FormHeight = Me.Height
            _set.FormX = Me.Location.X
            _set.FormY = Me.Location.Y
        End If

        ' _set is saved together with the current license status.
        SettingsManager.SaveSettingsToFile(_set, _licStatus)

        MyBase.OnFormClosing(e)
    End Sub

End Class
