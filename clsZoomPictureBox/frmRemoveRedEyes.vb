' A modal dialog for removing red eyes from a region of a bitmap. EditBitmap copies the caller's
' bitmap into a working copy that pBox displays, then shows the form. A region chosen in pBox
' arrives through PicSelected. btnRemove runs clsGrafics.RemoveRed on that region and paints the
' result back onto the working copy. btnUndo rebuilds the working copy from the untouched
' original. After an OK result, the working copy is returned only if a removal happened since the
' last undo.
Imports LibBrabeTro
Public Class frmRemoveRedEyes
  Implements IFrmLang
	Dim _OriginalBitmap As Bitmap
	Dim _SourceBitmap As Bitmap
	Public Property Application() As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase
		Get
			Return _Application
		End Get
		Set(ByVal value As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
			_Application = value
		End Set
	End Property
	Private _Application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

	Public Sub Initlang(Optional ByVal Language As String = "") Implements LibBrabeTro.IFrmLang.Initlang
		If Language <> "" Then ClsGlobal.Language = Language

		ClsGlobal.InitLang(Me)
		' "Deutsch" yields "BrabeTro.chm", while any other language, for example "English", yields
		' "BrabeTroEnglish.chm".
		Help.HelpNamespace = "BrabeTro" + IIf(ClsGlobal.Language = "Deutsch", "", ClsGlobal.Language) + ".chm"
	End Sub
  Dim h As Histogram
  Dim hc As HistCorr
  Dim StartHC As HistCorr
  Dim m_StartPoint As Point
  Dim m_EndPoint As Point
  Const classname As String = "frmEdit"
  Dim blnImageChanged As Boolean
	Public selRect As Rectangle
	Public selImage As Bitmap
	Dim _selImageBack As Bitmap
  Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

	End Sub

	Public Function EditBitmap(ByRef b As Bitmap) As Bitmap


		hc.LowValue = 0
		hc.HighValue = 255


		' The current bounds serve as the default. frmRemoveRedEyes_FormClosed writes back under
		' the same key.
		Dim strBounds As String = ClsGlobal.GetSetting("PhotoPrinter", "Settings", "frmRemoveRedEyes_Bounds", Me.Bounds.ToString, "")
		Me.Bounds = ClsGlobal.strBoundsToRect(strBounds)
		pBox.SizeMode = PictureBoxSizeMode.Zoom


		' The caller's bitmap is only kept as the source for btnUndo_Click. All edits go to the
		' copy made on the next line.
		_OriginalBitmap = b
		_SourceBitmap = New Bitmap(b)
		pBox.Image = _SourceBitmap

		If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
			Try


			Catch ex As Exception
				clsErrorHandling.HandleError(ex, "frmEdit.EditBitmap")
			Finally
				Me.Cursor = Cursors.Default
        ClsGlobal.gStatusProgressbar.Visible = False
			End Try

      ' Nothing is returned when the dialog is cancelled or when no removal is left after undo.
      If blnImageChanged Then Return _SourceBitmap

		End If
		Return Nothing
	End Function

	Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
		' 15 is shown as a threshold of 1.5. The ValueChanged handler updates the label.
		tbarThreshHold.Value = 15
	End Sub

	Private Sub frmRemoveRedEyes_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		ClsGlobal.SaveSetting("PhotoPrinter", "Settings", "frmRemoveRedEyes_Bounds", Me.Bounds.ToString)
	End Sub

  Private Sub frmRemoveRedEyes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      pBox.DrawCircle = True
      pBox.AutoScroll = False
      pBox.SizeMode = PictureBoxSizeMode.Zoom
      pBox.Fit()
      Me.Initlang()
  End Sub


	Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

  End Sub

	Private Sub pBox_PicSelected(ByVal Sender As Object, ByRef e As clsZoomPictureBox.UCPBox.PictureSelectedEventArgs) Handles pBox.PicSelected
		If e.Img IsNot Nothing Then
			selRect = e.r
			btnRemove.Enabled = True
			selImage = e.Img
			' This copy of the unprocessed selection lets btnUndo_Click restore selImage.
			_selImageBack = New Bitmap(selImage)
		Else
			btnRemove.Enabled = False
		End If
	End Sub


	Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
		Me.Cursor = Cursors.WaitCursor
		' For a 40x30 selection, the centre is (20,15) and the radius is 20. A trackbar value of
		' 15 passes 1.5, since "/" divides as floating point.
		clsGrafics.RemoveRed(selImage, New Point(selImage.Width \ 2, selImage.Height \ 2), selImage.Width \ 2, tbarThreshHold.Value / 10)

		Using gr As Graphics = Graphics.FromImage(_SourceBitmap)
			' The processed selection is drawn back at selRect, so only that area of the working
			' copy changes.
			gr.DrawImage(selImage, selRect)
		End Using
		pBox.Image = _SourceBitmap
		pBox.Invalidate(True)
		blnImageChanged = True
		btnUndo.Enabled = True
		Me.Cursor = Cursors.Default
	End Sub


	Private Sub tbarThreshHold_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbarThreshHold.Scroll
		Label6.Text = ClsGlobal.GetLang("Threshhold", "Empfindlichkeit", "general") & " " & tbarThreshHold.Value / 10
	End Sub


	Private Sub tbarThreshHold_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbarThreshHold.ValueChanged
		Label6.Text = ClsGlobal.GetLang("Threshhold", "Empfindlichkeit", "general") & " " & tbarThreshHold.Value / 10
	End Sub

	Private Sub btnUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUndo.Click
		' Copying from the original undoes every removal since EditBitmap began, not just the last
		' one.
		_SourceBitmap = New Bitmap(_OriginalBitmap)
		selImage = New Bitmap(_selImageBack)
		pBox.Image = _SourceBitmap
		blnImageChanged = False
		btnUndo.Enabled = False
	End Sub


End Class
