' Tests share the settings and licence files beside the test assembly, and the one form.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes the program's form once for the test process, without a licence file and with a
''' settings file that asks for more than an unlicensed start allows. A second form in the same
''' process would end it (Environment.Exit in the single-instance check).
''' </summary>
Public Class FormFixture
    Public ReadOnly Form As Global.ScanTiltChecker.ScanTiltChecker
    Public ReadOnly StartTitle As String
    Public ReadOnly StartBackColor As Color
    Public ReadOnly StartSettings As AppSettings

    Public Sub New()
        SettingsManager.DeleteLicenseFile()
        SettingsManager.SaveSettingsToFile(New AppSettings With {
            .BGColor = "#FFFF00", .OkLineColor = "#FF00FF", .GridEnabled = True, .MultiLineEnabled = True,
            .AngleDecimalPlaces = 3, .InitialAngle = Nothing, .FormX = 50, .FormY = 60}, LicenseManager.LicenseStatus.Full)
        Form = New Global.ScanTiltChecker.ScanTiltChecker()
        StartTitle = Form.Text
        StartBackColor = Form.BackColor
        StartSettings = Settings()
    End Sub

    Public Function Settings() As AppSettings
        Return CType(Field("_set"), AppSettings)
    End Function

    Public Function Lines() As List(Of LineData)
        Return CType(Field("_lines"), List(Of LineData))
    End Function

    Private Function Field(name As String) As Object
        Return GetType(Global.ScanTiltChecker.ScanTiltChecker).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    ''' <summary>
    ''' Calls one of the form's own handlers (OnMouseDown, OnKeyDown, OnPaint, ...).
    ''' </summary>
    Public Sub Raise(handler As String, args As EventArgs)
        GetType(Global.ScanTiltChecker.ScanTiltChecker).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, {args})
    End Sub

    ''' <summary>
    ''' A left-button drag through the form's mouse handlers.
    ''' </summary>
    Public Sub Drag(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
        Raise("OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
        Raise("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
    End Sub

    Public Function MenuItem(text As String) As ToolStripItem
        Dim _pending As New Stack(Of ToolStripItem)(Form.ContextMenuStrip.Items.Cast(Of ToolStripItem)())
        While _pending.Count > 0
            Dim _item As ToolStripItem = _pending.Pop()
            If _item.Text = text Then Return _item
            If TypeOf _item Is ToolStripMenuItem Then
                For Each _child As ToolStripItem In CType(_item, ToolStripMenuItem).DropDownItems
                    _pending.Push(_child)
                Next
            End If
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' What OnPaint draws, on the form's background.
    ''' </summary>
    Public Function Render() As Bitmap
        Dim _bmp As New Bitmap(Form.ClientSize.Width, Form.ClientSize.Height)
        Using _g As Graphics = Graphics.FromImage(_bmp)
            _g.Clear(Form.BackColor)
            Raise("OnPaint", New PaintEventArgs(_g, New Rectangle(Point.Empty, _bmp.Size)))
        End Using
        Return _bmp
    End Function

    Public Shared Function CountPixels(bmp As Bitmap, area As Rectangle, colour As Color) As Integer
        Dim _count As Integer = 0
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If bmp.GetPixel(x, y).ToArgb() = colour.ToArgb() Then _count += 1
            Next
        Next
        Return _count
    End Function
End Class
