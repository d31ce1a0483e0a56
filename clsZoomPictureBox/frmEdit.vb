Imports LibBrabeTro
''' <summary>
''' The viewer's image editor: brightness, contrast, gamma, colour and auto-correct on a copy of
''' the picture, with its histogram on request.
''' </summary>
Public Class frmEdit
	Implements IFrmLang
	Dim _OriginalBitmap As Bitmap
	Dim _SourceBitmap As Bitmap
	Const classname As String = "frmEdit"
	Dim blnImageChanged As Boolean
	Private _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

	Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
		Get
			Return _Application
		End Get
		Set(ByVal value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
			_Application = value
		End Set
	End Property

	Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
		If Language <> "" Then ClsGlobal.Language = Language

		ClsGlobal.InitLang(Me)
		Help.HelpNamespace = "BrabeTro" + IIf(ClsGlobal.Language = "Deutsch", "", ClsGlobal.Language) + ".chm"
	End Sub

	''' <summary>
	''' Shows the editor over a copy of b and returns the edited copy, or Nothing when the user
	''' cancels or leaves every setting at its default.
	''' </summary>
	Public Function EditBitmap(ByRef b As Bitmap) As Bitmap
		Dim strBounds As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmEdit_Bounds", Me.Bounds.ToString, "")
		Me.Bounds = ClsGlobal.strBoundsToRect(strBounds)
		pBox.SizeMode = PictureBoxSizeMode.Zoom

		_OriginalBitmap = b
		_SourceBitmap = New Bitmap(b)
		pBox.Image = _SourceBitmap

		If Me.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso blnImageChanged Then Return _SourceBitmap
		Return Nothing
	End Function

	''' <summary>
	''' Every setting is applied anew to a fresh copy of the original, so moving a slider back
	''' undoes its change.
	''' </summary>
	Private Sub ApplySettings()
		If _OriginalBitmap Is Nothing Then Exit Sub
		Me.Cursor = Cursors.WaitCursor
		Dim b As New Bitmap(_OriginalBitmap)
		If chkAuto.Checked Then clsGrafics.AutoHist(b, False)
		clsGrafics.BrightNess(b, CShort(tbarBrightness.Value))
		clsGrafics.Contrast(b, CShort(tbarContrast.Value))
		clsGrafics.Gamma(b, tbarGamma.Value / 10)
		clsGrafics.AdjustColor(b, tbarRed.Value, tbarGreen.Value, tbarBlue.Value)
		_SourceBitmap = b
		pBox.Image = _SourceBitmap
		pBox.Invalidate(True)
		blnImageChanged = chkAuto.Checked OrElse tbarBrightness.Value <> 0 OrElse tbarContrast.Value <> 0 OrElse tbarGamma.Value <> 10 _
			OrElse tbarRed.Value <> 0 OrElse tbarGreen.Value <> 0 OrElse tbarBlue.Value <> 0
		Me.Cursor = Cursors.Default
	End Sub

	Private Sub Settings_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbarBrightness.ValueChanged, tbarContrast.ValueChanged, _
		tbarGamma.ValueChanged, tbarRed.ValueChanged, tbarGreen.ValueChanged, tbarBlue.ValueChanged, chkAuto.CheckedChanged
		ApplySettings()
	End Sub

	Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
		tbarBrightness.Value = 0
		tbarContrast.Value = 0
		tbarGamma.Value = 10
		tbarRed.Value = 0
		tbarGreen.Value = 0
		tbarBlue.Value = 0
		chkAuto.Checked = False
	End Sub

	Private Sub btnHist_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHist.Click
		clsGrafics.ShowHist(_SourceBitmap)
	End Sub

	Private Sub frmEdit_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmEdit_Bounds", Me.Bounds.ToString)
	End Sub

	Private Sub frmEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		pBox.AutoScroll = False
		pBox.SizeMode = PictureBoxSizeMode.Zoom
		pBox.Fit()
		Me.Initlang()
	End Sub

End Class
