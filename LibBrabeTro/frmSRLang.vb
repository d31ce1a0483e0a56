''' <summary>
''' Search and replace dialog over a TreeView of language entries. Hits are collected in _nFind and
''' stepped through with a cursor.
''' </summary>
Friend Class frmSRLang
	Implements IFrmLang

	''' <summary>
	''' Holds the hit nodes in tree order. The empty state is an array with upper bound -1, which
	''' every GetUpperBound check relies on. A replaced entry is set to Nothing and stays in place.
	''' </summary>
	Private _nFind() As TreeNode
	''' <summary>
	''' During a search this is the hit count. Afterwards it is the cursor into _nFind.
	''' </summary>
	Private _inFind As Integer
	Private tvLang As TreeView
	Private _Changed As Boolean
	Private _Closed As Boolean
	Private _blnSearchNext As Boolean
	Private _RegEx As System.Text.RegularExpressions.Regex
	Private _LastEMove As MouseEventArgs
	Private _application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

	Public Sub New(ByVal app As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
		MyBase.New()

		'  Dieser Aufruf ist für den Windows Form-Designer erforderlich.
		InitializeComponent()

		_application = app
	End Sub

	Friend Property blnClosed() As Boolean
		Get
			Return Me._Closed
		End Get
		Set(ByVal Value As Boolean)
			Me._Closed = Value
		End Set
	End Property
	Friend Property Changed() As Boolean
		Get
			Return _Changed
		End Get
		Set(ByVal Value As Boolean)
			_Changed = Value
		End Set
	End Property

	Private Sub Me_HelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

	End Sub

	Private Sub CMnuRegExSearchMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		'replace currently selected Text by selected text
		txtSearch.SelectedText = CType(sender, ToolStripItem).Text

	End Sub

	Private Sub CMnuRegExSearchCreditsItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		MsgBox(CType(sender, ToolStripItem).ToolTipText)
	End Sub

	Private Sub CMnuRegExReplaceMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		'replace currently selected Text by selected text
		txtreplace.SelectedText = CType(sender, ToolStripItem).Text
	End Sub


	Friend Overloads Sub Search(ByRef tv As TreeView, ByRef Changed As Boolean, ByVal Owner As frmImportLang)
		'search only

		_Changed = Changed 'dont set it since we are getting the value from outside
		_Closed = False
		mnuReplaceOn.Checked = False
		CheckIfReplace()

		tvLang = tv
		Try
			Show()
			BringToFront()
		Catch ex As ObjectDisposedException
			MsgBox(GetLang("ObjectDisposed", "Das Fenster wurde bereits gelöscht!", Me))
			Return
		End Try
		SetBounds(Owner.Left + Owner.Width, Owner.Top, Width, Height)
		' Blocks the caller by pumping messages until FormClosing sets _Closed, so the ByRef
		' Changed is written only after the dialog is dismissed.
		Do
			DoEvents(0)
		Loop Until _Closed = True
		' Changed is only ever raised here, never cleared. A caller passing True keeps True.
		If Not Changed Then
			Changed = _Changed 'we dont need to search & replace, so just use its value (in case it was changed there!)
		End If
	End Sub


	Friend Overloads Sub Search_Replace(ByRef tv As TreeView, ByRef Changed As Boolean, ByVal Owner As frmImportLang)
		_Changed = Changed 'dont set it since we are getting the value from outside
		_Closed = False
		mnuReplaceOn.Checked = True
		CheckIfReplace()
		tvLang = tv
		Show()
		SetBounds(Owner.Left + Owner.Width, Owner.Top, Width, Height)
		Do
			DoEvents(0)
		Loop Until _Closed = True
		If Not Changed Then
			Changed = _Changed 'we dont need to search & replace, so just use its value (in case it was changed there!)
		End If
	End Sub

	Private Sub frmSRLang_FormClosing(ByVal sender As Object, _
																ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		' Set before the cancel, so the caller's wait loop also ends when the form is only hidden.
		_Closed = True
		' A user close hides the form so it can be reused. Any other close reason, or a global
		' shutdown, really closes it.
		If e.CloseReason = CloseReason.UserClosing And gShutdown = False Then
			'don't unload the form and hide it instead
			e.Cancel = True
			Me.Hide()
		End If
	End Sub

	Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
		'nur logisch wenn Text vorhanden ist: leererText = keine Suche...
		If txtSearch.Text.Length > 0 Then
			'neue Suche, immer 'normal' suchen
			_blnSearchNext = False
			ReDim _nFind(-1) 'nix gefunden, also wieder neu suchen...
			_inFind = 0
			CheckIfReplace()
			btnSearch.Text = GetLang("Search", "Suchen", Me)
			If chkRegEx.Checked = False AndAlso txtSearch.Text.Length > 0 Then 'normale Suche enabeln, regex disablen!
				btnSearch.Enabled = True
			Else
				'Regex instanzieren
				Try
					' A checked compare box means case-sensitive, so no options are set. An
					' invalid pattern leaves _RegEx Nothing, which keeps the search button
					' disabled.
					_RegEx = New System.Text.RegularExpressions.Regex(txtSearch.Text, If(chkOptionCompare.Checked = True, System.Text.RegularExpressions.RegexOptions.None, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
					btnSearch.Enabled = True
					tslbl1.Text = ""
				Catch ex As Exception
					'Regex ungültig: Suche disablen
					tslbl1.Text = ex.Message
					btnSearch.Enabled = False
					_RegEx = Nothing
				End Try
			End If
		Else
			btnSearch.Enabled = False
		End If

		'suchergebnis löschen
		If Not (chkRegEx.Checked AndAlso txtSearch.Text.Length > 0 AndAlso _RegEx Is Nothing) Then
			tslbl1.Text = ""
		End If
		tspb1.Value = 0

	End Sub

	Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
		'wenn der suchtext nicht gleich dem aktuel gesuchten ist, so neue suche starten
		'ansonsten weitersuchen!
		Static chTextBack As String

		' chTextBack survives between clicks, so the search continues only while the text is
		' unchanged since the last full search.
		If chTextBack = txtSearch.Text And _blnSearchNext = True Then
			'weitersuchen
			Dim nFind As TreeNode = Nothing
			Dim blnCancel As Boolean
			Dim intStep As Integer
			' Replaced entries come back as Nothing and are skipped. Example: with 3 hits all
			' replaced, three steps find nothing and the "all replaced" message is shown.
			While nFind Is Nothing
				intStep += 1
				nFind = SearchNext(1, blnCancel)
				If (nFind Is Nothing AndAlso intStep = _nFind.GetUpperBound(0) + 1) Or blnCancel = True Then
					If blnCancel = False Then
						MsgBox(GetLang("AllEntriesReplaced", "Alle Einträge wurden ersetzt!", "general"))
					End If
					' Emptying the list makes SearchNext reset the button to a fresh search and
					' disable replacing.
					ReDim _nFind(-1)
					_inFind = 0
					SearchNext()
					Exit While
				End If
			End While

		Else
			'Check ob Suchtext vorhanden ist!
			chTextBack = txtSearch.Text
			' In regex mode a full search needs a compiled pattern.
			If String.IsNullOrEmpty(chTextBack) = False And If(chkRegEx.Checked, _RegEx Is Nothing = False, True) Then
				_inFind = 0

				If tvLang.Nodes.Count > 0 Then
					' Must be cleared first because ChkFoundWholeWord appends at index _inFind.
					ReDim _nFind(-1) 'löschen von gefundenen Nodes BEVOR gesucht wird
					Dim node As TreeNode = tvLang.Nodes(0) 'als Start node einsetzen
					SearchSubKeys(node, chTextBack)
					'dann noch alle next's durchfallen...
					While Not node.NextNode Is Nothing
						node = node.NextNode
						SearchSubKeys(node, chTextBack)
					End While

					'ergebniss auswerten
					MsgBox(CStr(_inFind) & " " & GetLang("NodesFound", "Nodes gefunden", Me))
					If _inFind > 0 Then
						_blnSearchNext = True
						btnSearch.Text = GetLang("SearchNext", "weitersuchen", Me)
						'_inFind im klartext anstehen: die Nodes aufzeigen!
						_inFind = 0
						CheckIfReplace()
						tvLang.SelectedNode = _nFind(_inFind)
						tvLang.SelectedNode.EnsureVisible()

					End If
				Else
					MsgBox(GetLang("NoNodes", "Keine Nodes!", Me))
				End If
			End If
		End If
	End Sub

	Private Sub SearchSubKeys(ByRef n As TreeNode, ByVal ltxtSearch As String)
		Dim found As Integer
		If chkRegEx.Checked = False Then
			' Only the first occurrence in a node is tested against the whole-word rule.
			found = n.Text.IndexOf(ltxtSearch, If(chkOptionCompare.Checked = True, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase))
			If found > -1 Then
				Me.ChkFoundWholeWord(n, ltxtSearch, found)
			End If
		Else
			'regex suche
			Dim Match As System.Text.RegularExpressions.Match = _RegEx.Match(n.Text)
			If Match.Success Then
				found = Match.Index()
				' The matched text is passed so the whole-word check uses the real match length.
				Me.ChkFoundWholeWord(n, Match.Value, found)
			End If
		End If

		'recursiv durch alle suchen!
		If n.Nodes.Count > 0 Then
			Dim nn As TreeNode
			For Each nn In n.Nodes
				Me.SearchSubKeys(nn, ltxtSearch)
			Next
		End If

	End Sub

	''' <summary>
	''' Appends the node to _nFind when it passes. In whole-word mode the hit must be at the text
	''' start or after one of space, comma, period, semicolon, and likewise at the end or before
	''' one. Example: "Foto" matches in "Foto, Bild" but not in "Fotos".
	''' </summary>
	Private Sub ChkFoundWholeWord(ByVal n As TreeNode, ByVal ltxtSearch As String, ByVal found As Integer)
		'nur wenn beginText gleich, oder vorhergehender Charakter leerzeichen ist, Ergebnis true!
		Dim blnSpace As Boolean
		If Not chkHoleWord.Checked Then 'nur wenns search in whole word = false ist!
			blnSpace = True
		Else
			Dim blnSpaceFollowing As Boolean
			'genaue suche on
			If found = 0 Then
				blnSpace = True
			ElseIf " ,.;".IndexOf(n.Text.Substring(found - 1, 1)) > -1 Then
				blnSpace = True
			End If

			If found + ltxtSearch.Length = n.Text.Length Then
				'letzter charakter
				blnSpaceFollowing = True
			ElseIf " ,.;".IndexOf(n.Text.Substring(found + ltxtSearch.Length, 1)) > -1 Then
				blnSpaceFollowing = True
			End If
			If blnSpace And blnSpaceFollowing Then
				blnSpace = True
			Else
				blnSpace = False
			End If

		End If

		If blnSpace = True Then
			'gefunden: array vergrößern!
			ReDim Preserve _nFind(_inFind)
			_nFind(_inFind) = n
			_inFind += 1
		End If
	End Sub

	''' <summary>
	''' A step of 1 moves forward, 0 re-shows the current hit and -1 moves back. Passing either end
	''' asks whether to wrap. Declining a forward wrap sets blnCancel. With no hits it resets the
	''' dialog for a new search and returns Nothing.
	''' </summary>
	Private Function SearchNext(Optional ByVal intStep As Integer = 1, Optional ByRef blnCancel As Boolean = False) As TreeNode
		If Not _nFind Is Nothing AndAlso _nFind.GetUpperBound(0) > -1 Then
			'search next Funktionalität einbauen!
			If intStep = 1 Then
				If _inFind < _nFind.GetUpperBound(0) Then
					_inFind += intStep
					SearchNext = GotoNextNode()
				Else
					If MsgBox(GetLang("LastNodeReached", "Letzter Node erreicht! Wieder bei erstem starten?", Me), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
						_inFind = 0
						SearchNext = GotoNextNode()
					Else
						blnCancel = True
					End If
				End If
			ElseIf intStep = 0 Then
				SearchNext = GotoNextNode()
			ElseIf intStep = -1 Then
				If _inFind > 0 Then
					_inFind += intStep
					SearchNext = GotoNextNode()
				Else
					If MsgBox(GetLang("FirstNodeReached", "Erster Node erreicht! Wieder bei letzten starten?", Me), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
						_inFind = _nFind.GetUpperBound(0)
						SearchNext = GotoNextNode()
					End If
				End If
			End If
		Else
			'eventuell neue Suche lostreten!
			_blnSearchNext = False
			If String.IsNullOrEmpty(Me.txtSearch.Text) Then
				btnSearch.Enabled = False
			Else
				btnSearch.Enabled = True
			End If
			btnSearch.Text = GetLang("Search", "Suchen", Me)
			SearchNext = Nothing
			CheckIfReplace()
		End If

	End Function

	Private Function GotoNextNode() As TreeNode
		' A replaced entry is Nothing: it is not selected, but Nothing is still returned so
		' callers can skip it.
		If Not _nFind(_inFind) Is Nothing Then
			_nFind(_inFind).EnsureVisible()
			tvLang.SelectedNode = _nFind(_inFind)
		End If
		GotoNextNode = _nFind(_inFind)
		CheckIfReplace()
	End Function

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.Close()
	End Sub

	Private Sub frmSRLang_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'gefundene einträge immer bei 0 starten 
		ReDim _nFind(-1)
		mnuReplaceOn_CheckedChanged(sender, e)
		btnSearch.Enabled = False
		btnShowRegExReplace.Enabled = False
		btnShowRegExSearch.Enabled = False
		Initlang("")
	End Sub

	Private Sub txtreplace_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtreplace.TextChanged
		CheckIfReplace()
	End Sub

	Private Sub CheckIfReplace()
		If Not _nFind Is Nothing Then
			'wieviel wurde denn gefunden?? nur i dann anzeigen wenn in der liste eintrag vorhanden ist!
			'muss auch abgefangen werden wenn die listcount kleiner dem _inFind count ist!
			'if true ersetzen enablen!
			If _nFind.GetUpperBound(0) > -1 And mnuReplaceOn.Checked = True And (txtreplace.Text.Length <> txtSearch.Text.Length OrElse Not txtSearch.Text.StartsWith(txtreplace.Text, If(chkOptionCompare.Checked = True, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase))) Then
				If Not _nFind(_inFind) Is Nothing Then
					' Each tree node's Tag carries its XmlNode. Only Text and Element nodes can be
					' changed.
					Dim xmlNode As Xml.XmlNode = CType(_nFind(_inFind).Tag, Xml.XmlNode)
					If xmlNode.NodeType = Xml.XmlNodeType.Text OrElse xmlNode.NodeType = Xml.XmlNodeType.Element Then
						btnSR.Enabled = True
					Else
						btnSR.Enabled = False
						MsgBox(GetLang("NodeNotEditable", "Nicht editierbarer Eintrag! Zum Ändern löschen!", Me))
					End If
				End If
				btnSRAll.Enabled = True
				txtreplace.Enabled = True
				btnSearch.Enabled = True
				_Label1_1.Enabled = True
				Exit Sub
			End If
		End If
		btnSR.Enabled = False
		btnSRAll.Enabled = False
	End Sub

	''' <summary>
	''' The On and Off items are kept opposite. Setting Checked to its current value raises no
	''' event, so the two handlers stop calling each other.
	''' </summary>
	Private Sub mnuReplaceOn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReplaceOn.CheckedChanged
		'checked ist automatisch umgeschalten
		If mnuReplaceOn.Checked = False Then
			mnuReplaceOff.Checked = True
			btnSR.Enabled = False
			btnSRAll.Enabled = False
			txtreplace.Enabled = False
			_Label1_1.Enabled = False
			CheckIfReplace()
		Else
			mnuReplaceOff.Checked = False
			txtreplace.Enabled = True
			_Label1_1.Enabled = True
			CheckIfReplace()
		End If
	End Sub

	Private Sub mnuReplaceOff_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReplaceOff.CheckedChanged
		' X Xor True is Not X, so On always becomes the inverse of Off.
		mnuReplaceOn.Checked = mnuReplaceOff.Checked Xor True
	End Sub

	Private Sub btnSR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSR.Click
		SearchReplace(_inFind)
	End Sub

	''' <summary>
	''' A Text node gets its value rewritten. An Element is renamed and the Tag takes the node
	''' returned by RenameXMLNode. The entry is then set to Nothing so it cannot be replaced twice.
	''' </summary>
	Private Sub SearchReplace(ByVal I As Integer)
		If _nFind.GetUpperBound(0) > -1 Then
			Dim n As TreeNode = _nFind(I)
			If Not n Is Nothing Then
				Dim xmlNode As Xml.XmlNode = CType(n.Tag, Xml.XmlNode)
				If xmlNode.NodeType = Xml.XmlNodeType.Text OrElse xmlNode.NodeType = Xml.XmlNodeType.Element Then

					tslbl1.Text = GetLang("Replacing", "Ersetzt ", Me) & " " & n.Text
					If chkRegEx.Checked = False Then
						' Replaces every occurrence in the node text (only whole words in whole-word
						' mode), using Binary comparison for case-sensitive and Text otherwise.
						If chkHoleWord.Checked AndAlso txtSearch.Text <> "" Then
							n.Text = System.Text.RegularExpressions.Regex.Replace(n.Text, "(?<=^|[ ,.;])" & System.Text.RegularExpressions.Regex.Escape(txtSearch.Text) & "(?=$|[ ,.;])", txtreplace.Text.Replace("$", "$$"), If(chkOptionCompare.Checked = True, System.Text.RegularExpressions.RegexOptions.None, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
						Else
							n.Text = Replace(n.Text, txtSearch.Text, txtreplace.Text, Compare:=If(chkOptionCompare.Checked = True, CompareMethod.Binary, CompareMethod.Text))
						End If
						If xmlNode.NodeType = Xml.XmlNodeType.Text Then
							xmlNode.Value = n.Text
						Else
							n.Tag = clsXML.RenameXMLNode(xmlNode, n.Text, n)
						End If
						_Changed = True 'change the var so we know that we have to save! (since at least one item was changed!)
						_nFind(I) = Nothing
						btnSR.Enabled = False
					Else
						'regex replace
						tslbl1.Text = GetLang("Replacing", "Ersetzt ", Me) & " " & n.Text
						' Replaces every match. $1 to $9 in the replacement refer to the pattern's
						' groups.
						n.Text = _RegEx.Replace(n.Text, txtreplace.Text)
						If xmlNode.NodeType = Xml.XmlNodeType.Text Then
							xmlNode.Value = n.Text
						Else
							n.Tag = clsXML.RenameXMLNode(xmlNode, n.Text, n)
						End If
						_Changed = True 'change the var so we know that we have to save! (since at least one item was changed!)
						_nFind(I) = Nothing
						btnSR.Enabled = False
					End If
				End If
			End If
		Else
			Throw New ApplicationException("No Nodes!")
		End If
	End Sub

	Private Sub btnSRAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSRAll.Click
		If _nFind.GetUpperBound(0) > -1 Then
			' The maximum is the last index so the bar is full at the final entry. Example: 5 hits
			' give a maximum of 4.
			tspb1.Maximum = _nFind.GetUpperBound(0)
			Dim i As Integer
			For i = _nFind.GetLowerBound(0) To _nFind.GetUpperBound(0)
				tspb1.Value = i
				SearchReplace(i)
			Next
		Else
			btnSR.Enabled = False
			btnSRAll.Enabled = False
		End If

	End Sub

	Private Sub chkRegEx_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRegEx.CheckedChanged
		If chkRegEx.Checked = False Then
			btnShowRegExReplace.Enabled = False
			btnShowRegExSearch.Enabled = False
			_RegEx = Nothing
		Else
			btnShowRegExReplace.Enabled = True
			btnShowRegExSearch.Enabled = True
		End If
		' Re-running the text handler drops old hits and rebuilds the regex with the current
		' options.
		txtSearch_TextChanged(sender, e)
	End Sub

	Private Sub chkHoleWord_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHoleWord.CheckedChanged
		'genaues suchen eingestellt: textSuche asufrugfen , wenn da auch was drinnensteht!
		txtSearch_TextChanged(sender, e)
	End Sub

	Private Sub chkOptionCompare_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOptionCompare.CheckedChanged
		txtSearch_TextChanged(sender, e)
	End Sub

	Private Sub btnShowRegExReplace_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnShowRegExReplace.MouseDown
		cmnuRegExReplace.Show(btnShowRegExReplace.PointToScreen(e.Location))
	End Sub

	Private Sub btnShowRegExSearch_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnShowRegExSearch.MouseDown
		cmnuRegExSearch.Show(btnShowRegExSearch.PointToScreen(e.Location))
	End Sub

	Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
		Dim i As Integer
		Dim mnu As ToolStripItem
		Dim xmlRegEx As New Xml.XmlDocument
		If Language <> "" Then
			ClsGlobal.Language(True) = Language
		End If
		ClsGlobal.InitLang(Me, 0, "")
		' German uses BrabeTro.chm. Other languages get the name appended, e.g.
		' "English" gives BrabeTroEnglish.chm.
		Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language(True) = "Deutsch", ".", ClsGlobal.Language(True) & ".") & "chm"


		' Each child of root needs "character" and "description" elements. German uses
		' RegexSyntax.xml from the program folder.
		xmlRegEx.Load(IO.Path.Combine(My.Application.Info.DirectoryPath, "RegexSyntax" & If(ClsGlobal.Language(True) = "Deutsch", "", ClsGlobal.Language(True)) & ".xml"))

		Dim xmlRoot As Xml.XmlNode = xmlRegEx("root")
		cmnuRegExSearch.Items.Clear()
		cmnuRegExSearch.ShowItemToolTips = True
		For Each Child As Xml.XmlNode In xmlRoot.ChildNodes
			'add alle values: 
			Dim value As String = Child.Item("character").InnerText
			If value = "k" Then Debugger.Break()
			Dim descr As String = Child.Item("description").InnerText
			ClsGlobal.LineBreak(descr, 80)

			mnu = cmnuRegExSearch.Items.Add(value.Trim)
			mnu.ToolTipText = descr
			mnu.AutoToolTip = False
			AddHandler mnu.Click, AddressOf CMnuRegExSearchMenuItem_Click
		Next Child
		'add seperator und credits am schuß!
		cmnuRegExSearch.Items.Add(New ToolStripSeparator)
		mnu = cmnuRegExSearch.Items.Add(GetLang("Credits", "Credits", Me))
		Dim xmlNode As Xml.XmlNode
		' The credits text is the first comment found among the top-level nodes after the first
		' one. Without one the item has no tooltip.
		xmlNode = xmlRegEx.ChildNodes(0).NextSibling
		While xmlNode IsNot Nothing AndAlso xmlNode.NodeType <> Xml.XmlNodeType.Comment
			xmlNode = xmlNode.NextSibling
			If xmlNode Is Nothing Then
				Exit While
			End If
		End While
		If Not IsNothing(xmlNode) Then
			mnu.ToolTipText = xmlNode.InnerText
		End If
		AddHandler mnu.Click, AddressOf CMnuRegExSearchCreditsItem_Click


		cmnuRegExReplace.ShowItemToolTips = True
		cmnuRegExReplace.Items.Clear()
		For i = 1 To 9
			mnu = cmnuRegExReplace.Items.Add("$" & i)
			mnu.ToolTipText = "Loads Text in () from search."
			AddHandler mnu.Click, AddressOf CMnuRegExReplaceMenuItem_Click
		Next

	End Sub
End Class
