' Shows an XML language-settings document as a tree, lets the user edit it, and can import its
' entries into the program's language settings through ClsGlobal.SaveLangSetting. A caller enters
' through EditLang, which hands in a document and keeps a cloned backup, or through ImportLang,
' which loads a file chosen by the user; both then show the form modally and return the resulting
' document. Each tree node keeps its XmlNode in Tag and its depth in ImageIndex, and the
' label-edit and context-menu handlers change the XML and the tree together and set _Changed. On
' closing, changes made in the search/replace form are merged in, and the user can save, cancel,
' or restore the backup.
Imports System.Xml
Public Class frmImportLang
    Implements IFrmLang
    Dim _langSettings As XmlDocument
    ''' <summary>
    ''' Clone taken in EditLang; FormClosing swaps it in when the user declines saving and chooses
    ''' to restore.
    ''' </summary>
    Dim _langSettingsBack As XmlDocument
    Dim _FileName As String
    ''' <summary>
    ''' Tree node last hit by the mouse in tvLang_MouseDown; every context-menu handler acts on it
    ''' and exits when it is Nothing.
    ''' </summary>
    Dim mSelNode As TreeNode
    ''' <summary>
    ''' Set by any edit, add, delete, rename or import, and cleared by open, save and save-as;
    ''' FormClosing asks to save only when it is True.
    ''' </summary>
    Dim _Changed As Boolean
    Dim _frmSRLang As frmSRLang
    ''' <summary>
    ''' One editor form reused for long or multi-line values and for renames.
    ''' </summary>
    Dim _frmEdit As New frmEdit
    'privat Variable zur Speicherung des Anwendungsobjektes
    Private _application As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Public Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        If Language <> "" Then
            ClsGlobal.Language = Language
        End If
        ClsGlobal.InitLang(Me)
        ' "Deutsch" gives BrabeTro.chm, and "English" gives
        ' BrabeTroEnglish.chm.
        Me.Help.HelpNamespace = "BrabeTro" & If(ClsGlobal.Language = "Deutsch", "."c, ClsGlobal.Language & "."c) & "chm"
        ' cdlg2 uses the same language key, with cdlg1's current filter as the fallback text.
        cdlg1.Filter = ClsGlobal.GetLang("cdlg1Filter", cdlg1.Filter, Me)
        cdlg2.Filter = ClsGlobal.GetLang("cdlg1Filter", cdlg1.Filter, Me)
    End Sub

    Public Function EditLang(ByRef xmlDoc As XmlDocument) As XmlDocument
        If Not xmlDoc Is Nothing Then
            Me.mnuImport.Enabled = False
            Me._langSettings = xmlDoc
            ' The backup must be a clone, because the tree edits _langSettings in place, so a
            ' shared reference would hold the same edits.
            Me._langSettingsBack = xmlDoc.Clone
            Me.ImportXMLDocumentToTV(Me._langSettings)
            Me._FileName = ClsGlobal.LangSettingsPath
            Me.Text = Me._FileName
            Me._Changed = False
            ShowDialog()
            Me.mnuImport.Enabled = True
            ' xmlDoc is ByRef, so if FormClosing swapped in the backup, the caller's variable now
            ' points to that backup too.
            xmlDoc = Me._langSettings
            Return Me._langSettings
        Else
            ' Nothing is shown or changed; the argument is returned as it came.
            MsgBox(ClsGlobal.GetLang("NoXMLDocFound", "Es wurde kein XML-Dokument gefunden!", "general"))
            Return xmlDoc
        End If
    End Function

    Private Sub Me_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested

    End Sub

    Private Sub frmImportLang_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The search/replace form is disposed with this one; frmImportLang_Load creates a new one,
        ' so this form can be shown again by a later EditLang or ImportLang call.
        If Me._frmSRLang IsNot Nothing Then
            Me._frmSRLang.Dispose()
            Me._frmSRLang = Nothing
        End If
    End Sub

    Private Sub frmImportLang_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Me._frmSRLang IsNot Nothing Then
            Try
                ' Flag set before Close, and any exception from closing is swallowed so this form
                ' can still close.
                Me._frmSRLang.blnClosed = True
                ' Edits done through the search/replace form are merged here, so they also trigger
                ' the save prompt below.
                Me._Changed = Me._Changed Or Me._frmSRLang.Changed
                Me._frmSRLang.Close()
            Catch

            End Try
        End If

        If Me._Changed Then
            Dim res As MsgBoxResult
            res = MsgBox(ClsGlobal.GetLang("SaveChanges", "Änderungen speichern?", Me), MsgBoxStyle.YesNoCancel)
            If res = MsgBoxResult.Yes Then
                mnuFileSave_Click(sender, New EventArgs)
            ElseIf res = MsgBoxResult.Cancel Then
                e.Cancel = True
            ElseIf Me._langSettings Is ClsGlobal.LangSettings Then
                If MsgBox(ClsGlobal.GetLang("RestoreOld", "Möchten sie die letzte Version wiederherstellen?", Me), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Me._langSettings = Me._langSettingsBack
                End If
            End If
        End If
    End Sub

    Private Sub frmImportLang_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Initlang()
        cdlg1.FileName = ClsGlobal.LangSettingsPath
        cdlg2.FileName = ClsGlobal.LangSettingsPath
        If Me._frmSRLang Is Nothing Then
            Me._frmSRLang = New frmSRLang(_application)
        End If
    End Sub

    ''' <summary>
    ''' Returns whatever document is loaded when the dialog closes; if the user cancels the file
    ''' dialog, the previous _langSettings (possibly Nothing) is returned.
    ''' </summary>
    Public Function ImportLang() As XmlDocument
        Me.mnuImport.Enabled = False
        ' The file dialog runs before the form is shown; only a successful open re-enables the
        ' import menu.
        Me.mnuFileOpen_Click(Me, New EventArgs)
        Me._Changed = False
        ShowDialog()
        Me.mnuImport.Enabled = True
        Return Me._langSettings
    End Function

    Private Sub mnuFileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileOpen.Click
        Dim res As DialogResult
        res = cdlg1.ShowDialog()
        If res = DialogResult.OK Then
            Me._langSettings = New XmlDocument
            ' No resolver is set, so external references in the loaded file are not fetched.
            Me._langSettings.XmlResolver = Nothing
            Me._langSettings.Load(cdlg1.FileName)
            Me._FileName = cdlg1.FileName
            Me.Text = Me._FileName
            Me.ImportXMLDocumentToTV(Me._langSettings)
            Me._Changed = False
            Me.mnuImport.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from the document's top-level nodes at level 0; elements are
    ''' expanded by clsXML.ReadXMLChildren, which gets the tree node and level. Text nodes are
    ''' labelled with their value, all others with their name, and the name is also the node key.
    ''' </summary>
    Private Sub ImportXMLDocumentToTV(ByRef d As XmlDocument)
        Dim mNodeLevel As Integer = 0
        Dim lvl As TreeNodeCollection

        lvl = Me.tvLang.Nodes
        Me.tvLang.Nodes.Clear()

        Dim n As XmlNode
        Dim tn As TreeNode
        For Each n In d.ChildNodes
            If n.NodeType <> XmlNodeType.Text Then
                tn = lvl.Add(n.Name, n.Name)
            Else
                tn = lvl.Add(n.Name, n.Value)
            End If
            tn.ImageIndex = mNodeLevel
            tn.Tag = n
            If n.NodeType = XmlNodeType.Element Then
                clsXML.ReadXMLChildren(n, tn, mNodeLevel)
            End If

        Next n
    End Sub

    Private Sub tvLang_AfterLabelEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles tvLang.AfterLabelEdit
        ' Only nodes that carry an XmlNode can be edited. For text nodes, a Nothing label means
        ' the edit was cancelled, and an empty label clears the value only after confirmation. For
        ' elements, an empty name is refused and other names are applied through
        ' clsXML.RenameXMLNode, which also gets the tree node.
        If TypeOf e.Node.Tag Is XmlNode Then
            Dim x As XmlNode
            x = e.Node.Tag
            If x.NodeType = XmlNodeType.Text Then
                If e.Label Is Nothing Then
                    e.CancelEdit = True
                ElseIf String.IsNullOrEmpty(e.Label) Then
                    If MsgBox(ClsGlobal.GetLang("NotEmptyReally", "Möchten Sie wirklich den Wert löschen?", Me), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Me._Changed = True
                        x.Value = e.Label
                    Else
                        e.CancelEdit = True
                    End If
                Else
                    Me._Changed = True
                    x.Value = e.Label
                End If
            ElseIf x.NodeType = XmlNodeType.Element Then
                If String.IsNullOrEmpty(e.Label) Then
                    MsgBox(ClsGlobal.GetLang("NotEmpty", "Ein leerer Wert ist nicht erlaubt!", Me))
                    e.CancelEdit = True
                Else
                    clsXML.RenameXMLNode(x, e.Label, e.Node)
                    Me._Changed = True
                End If
            Else
                e.CancelEdit = True
            End If
        Else
            e.CancelEdit = True
        End If
    End Sub

    ''' <summary>
    ''' Chooses the edit route before inline editing starts: elements and short single-line text
    ''' edit in place, and every other node type is blocked.
    ''' </summary>
    Private Sub tvLang_BeforeLabelEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles tvLang.BeforeLabelEdit
        If TypeOf e.Node.Tag Is XmlNode Then
            Dim x As XmlNode
            Dim mItem As XmlNode

            x = e.Node.Tag

            mItem = x

            Select Case mItem.NodeType
                Case XmlNodeType.Text
                    ' Values too long or multi-line for the inline box, for example a
                    ' 300-character text or one containing a line break, go to frmEdit instead.
                    If x.Value.Length > 255 Or x.Value.IndexOf(vbCr) <> -1 Or x.Value.IndexOf(vbCrLf) <> -1 Or x.Value.IndexOf(vbLf) <> -1 Then
                        Dim res As String
                        res = _frmEdit.Edit(x.Value, "frmEdit", False)
                        If Not res.Equals(x.Value) Then
                            x.Value = res
                            e.Node.Text = x.Value
                            Me._Changed = True
                        End If

                        ' The inline edit is always cancelled here, because the frmEdit result has
                        ' already been written to both the XML and the label.
                        e.CancelEdit = True

                    Else
                        e.CancelEdit = False
                    End If

                Case XmlNodeType.Element
                    e.CancelEdit = False
                Case Else
                    e.CancelEdit = True
            End Select

            mItem = Nothing
        Else
            e.CancelEdit = True
        End If
    End Sub

    Private Sub mnuFileSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSave.Click
        If Me._langSettings IsNot Nothing Then
            ' _FileName comes from ClsGlobal.LangSettingsPath in EditLang or from the open and
            ' save-as dialogs; if it is empty the save throws instead of writing.
            If _FileName <> "" Then
                Me._langSettings.Save(Me._FileName)
                Me._Changed = False
            Else
                Throw New ApplicationException("frmImportLang.mnuFileSave_Click FileName is empty!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks three levels below "root" (form, key, language) and stores each language node's inner
    ''' text with SaveLangSetting(key, text, form, language, True).
    ''' </summary>
    Private Sub mnuImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImport.Click
        Dim d As Xml.XmlElement
        Dim xnForm As XmlNode
        Dim xnKey As XmlNode
        Dim xnLanguage As XmlNode
        Dim cÜ As Integer
        d = Me._langSettings.Item("root")

        ' Reset so that an answer left over from an earlier import cannot stop this one; the loops
        ' below only read the value after each SaveLangSetting call.
        ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.undefined
        If d IsNot Nothing Then
            ' The progress count is per form node: with 5 children under root, it advances 1 to 5
            ' however many keys each form holds.
            Me.tspb1.Maximum = d.ChildNodes.Count
            For Each xnForm In d.ChildNodes
                cÜ += 1
                Me.tspb1.Value = cÜ
                ClsGlobal.DoEvents(0)
                For Each xnKey In xnForm.ChildNodes
                    For Each xnLanguage In xnKey.ChildNodes
                        Me.tslbl1.Text = xnForm.Name & " " & xnKey.Name & " " & xnLanguage.Name & " " & xnLanguage.InnerText
                        ClsGlobal.SaveLangSetting(xnKey.Name, xnLanguage.InnerText, xnForm.Name, xnLanguage.Name, True)
                        ' Once Cancel is seen, this check and the two below leave the language,
                        ' key and form loops in turn.
                        If ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                            Exit For
                        End If
                    Next xnLanguage
                    If ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                        Exit For
                    End If
                Next xnKey
                If ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                    Exit For
                End If
            Next xnForm
            ' Marked changed even when the import was cancelled part-way.
            Me._Changed = True
            If ClsGlobal.LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                Me.tslbl1.Text = ClsGlobal.GetLang("ImportCancelled", "Import abgebrochen!", Me)
            Else
                Me.tslbl1.Text = ClsGlobal.GetLang("ImportSucceeded", "Import erfolgreich!", Me)
            End If
        End If
    End Sub

    Private Sub sStripImport_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles sStripImport.ItemClicked

    End Sub

    ''' <summary>
    ''' Enables or disables each context-menu entry from its matching flag.
    ''' </summary>
    Private Sub EnableMenus(ByVal Add As Boolean, ByVal Rename As Boolean, ByVal Properties As Boolean, ByVal Delete As Boolean)
        If Add Then cMenuAdd.Enabled = True Else cMenuAdd.Enabled = False
        If Rename Then CMenuRename.Enabled = True Else CMenuRename.Enabled = False
        If Properties Then CMenuProperties.Enabled = True Else CMenuProperties.Enabled = False
        If Delete Then CMenuDelete.Enabled = True Else CMenuDelete.Enabled = False
    End Sub

    ''' <summary>
    ''' Adds below the selected element only. At levels 0 to 2 it appends a new child element one
    ''' level deeper. At level 3 it sets the element's text and reuses or creates the single child
    ''' tree node that shows it.
    ''' </summary>
    Private Sub cMenuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cMenuAdd.Click
        If Me.mSelNode Is Nothing Then
            Exit Sub
        End If
        Dim mNode As TreeNode
        Dim mLevel As Integer
        Dim newNodeText As String
        Dim mNewDocElement As Xml.XmlElement
        Dim mItem As Xml.XmlNode

        mLevel = mSelNode.ImageIndex
        mItem = mSelNode.Tag
        ' A missing tag or a non-element (a text node at level 4, the XML declaration) cancels the
        ' add.
        If mItem Is Nothing OrElse mItem.NodeType <> XmlNodeType.Element Then
            Exit Sub
        End If
        ' At level 3 the prompt starts with the current inner text, because the answer replaces it
        ' rather than adding a child.
        newNodeText = InputBox(ClsGlobal.GetLang("newNodeText", "Neuer Text?", Me), ClsGlobal.GetLang("AddNewChildNodeTo", "Neuen childnode hinzufügen zu ", Me) & mSelNode.Text, If(mLevel = 3, mItem.InnerText, ""))
        If Not String.IsNullOrEmpty(newNodeText) Then
            If mLevel < 3 Then
                ' The XML element name is built by clsXML.CreateXMLKey from the entered text,
                ' while the new tree node shows the raw text.
                mNewDocElement = _langSettings.CreateElement(clsXML.CreateXMLKey(newNodeText))
                mItem.AppendChild(mNewDocElement)
                _Changed = True
                mNode = mSelNode.Nodes.Add(newNodeText)
                mNode.ImageIndex = mSelNode.ImageIndex + 1
                mNode.Tag = mNewDocElement
            ElseIf mLevel = 3 Then
                ' Setting InnerText replaces the element's children, so the tree node's Tag must
                ' be rebound to the new first child below; if that child is not a text node, an
                ' exception is thrown.
                mItem.InnerText = newNodeText
                _Changed = True
                If mSelNode.Nodes.Count > 0 Then
                    mNode = mSelNode.Nodes.Item(0)
                Else
                    mNode = Nothing
                End If
                If mNode Is Nothing Then
                    mNode = mSelNode.Nodes.Add(newNodeText)
                Else
                    mNode.Text = newNodeText
                End If

                mNode.ImageIndex = mSelNode.ImageIndex + 1
                If mItem.ChildNodes(0) IsNot Nothing AndAlso mItem.ChildNodes(0).NodeType = XmlNodeType.Text Then
                    mNode.Tag = mItem.ChildNodes(0)
                Else
                    Throw New ApplicationException("TextNode not found!")
                End If
            Else
                Throw New ApplicationException("Add not allowed!")
            End If


            If mNode IsNot Nothing Then
                mNode.EnsureVisible()
            End If
        End If
    End Sub

    Private Sub tvLang_BindingContextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvLang.BindingContextChanged

    End Sub

    ''' <summary>
    ''' Records the node under the mouse for the context menu and sets its entries by depth: the
    ''' "xml" node gets only Properties, "root" gets Add and Properties, other level-0 nodes also
    ''' get Delete, levels 1 to 3 get everything, and level 4 gets everything except Add. Other
    ''' depths leave the menu as it was.
    ''' </summary>
    Private Sub tvLang_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvLang.MouseDown
        Dim a As TreeNode
        a = tvLang.GetNodeAt(e.Location)
        If a IsNot Nothing Then
            mSelNode = a
            Select Case mSelNode.ImageIndex
                Case 0
                    If mSelNode.Text.Equals("xml") Then
                        EnableMenus(False, False, True, False)
                    ElseIf mSelNode.Text.Equals("root") Then
                        EnableMenus(True, False, True, False)
                    Else
                        EnableMenus(True, False, True, True)
                    End If
                Case 1
                    EnableMenus(True, True, True, True)
                Case 2
                    EnableMenus(True, True, True, True)
                Case 3
                    EnableMenus(True, True, True, True)
                Case 4
                    EnableMenus(False, True, True, True)
            End Select
        End If
    End Sub

    Private Sub CMenuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuProperties.Click
        If mSelNode Is Nothing Then
            Exit Sub
        End If
        Dim mLevel As Integer
        Dim mItem As Xml.XmlNode

        mLevel = mSelNode.ImageIndex
        mItem = mSelNode.Tag

        Select Case mItem.NodeType
            Case XmlNodeType.XmlDeclaration
                ' For the XML declaration the message also shows its base URI and inner text;
                ' other nodes show only ToString.
                MsgBox(mItem.ToString & vbCrLf & DirectCast(mItem, XmlDeclaration).BaseURI & vbCrLf & DirectCast(mItem, XmlDeclaration).InnerText)
            Case Else
                MsgBox(mItem.ToString)
        End Select

    End Sub

    Private Sub CMenuRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuRename.Click
        If mSelNode Is Nothing Then
            Exit Sub
        End If
        Dim mLevel As Integer
        Dim mItem As Xml.XmlNode
        Dim mText As String

        mLevel = mSelNode.ImageIndex
        mItem = mSelNode.Tag

        ' A missing tag or the XML declaration cancels the rename before the editor opens.
        If mItem Is Nothing OrElse mItem.NodeType = XmlNodeType.XmlDeclaration Then
            Exit Sub
        End If
        mText = _frmEdit.Edit(mSelNode.Text, ClsGlobal.GetLang("newNodeText", "Neuer Text?", Me) & " " & ClsGlobal.GetLang("RenameNode", "Eintrag umbenennen.", Me), False)

        If Not String.IsNullOrEmpty(mText) Then
            ' Levels 1 to 3 rename elements through clsXML.RenameXMLNode, and level 4 writes the
            ' text node's value and label directly; an unchanged result renames but does not mark
            ' the document changed.
            If mLevel <= 3 And mLevel > 0 Then
                If mItem.NodeType = XmlNodeType.Element Then
                    If mText <> mSelNode.Text Then
                        _Changed = True
                    End If
                    clsXML.RenameXMLNode(mItem, mText, mSelNode)
                End If
            ElseIf mLevel = 0 Then
                ' Level 0 is never reached from the menu, because tvLang_MouseDown disables Rename
                ' there.
                Throw New ApplicationException("Rename not allowed!")
            ElseIf mLevel = 4 Then
                mItem.Value = mText
                If mText <> mSelNode.Text Then
                    _Changed = True
                End If
                mSelNode.Text = mText
            Else
                Throw New ApplicationException("Invalid level!")
            End If
        End If
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub CMenuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMenuDelete.Click
        If mSelNode Is Nothing Then
            Exit Sub
        End If

        Dim mLevel As Integer
        Dim mItem As Xml.XmlNode

        mLevel = mSelNode.ImageIndex
        mItem = mSelNode.Tag
        If mItem Is Nothing OrElse mItem.NodeType = XmlNodeType.XmlDeclaration Then
            Exit Sub
        End If
        ' The prompt names text nodes by value and other nodes by name; the XML node and its tree
        ' node are removed together.
        If MsgBox(String.Format(ClsGlobal.GetLang("ReallyDeleteX", "Wirklich {0} mit allen childnodes löschen?", Me), If(mItem.NodeType = XmlNodeType.Text, mItem.Value, mItem.Name)), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            mItem.ParentNode.RemoveChild(mItem)
            _Changed = True
            mSelNode.Remove()
        End If

    End Sub

    Private Sub mnuFileSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSaveAs.Click
        If Me._langSettings Is Nothing Then
            Exit Sub
        End If
        Dim res As DialogResult
        res = Me.cdlg2.ShowDialog()
        If res = DialogResult.OK AndAlso Not String.IsNullOrEmpty(cdlg2.FileName) Then
            Me._langSettings.Save(cdlg2.FileName)
            ' Later plain saves write to this new path.
            Me._FileName = cdlg2.FileName
            Me.Text = Me._FileName
            Me._Changed = False
        End If
    End Sub

    Private Sub mnuSearchSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSearchSearch.Click
        ' Search and replace work on the tree built here; their changes come back through
        ' frmSRLang.Changed when the form closes.
        Me._frmSRLang.Search(Me.tvLang, Me._Changed, Me)
    End Sub

    Private Sub mnuSearchReplace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSearchReplace.Click
        Me._frmSRLang.Search_Replace(Me.tvLang, Me._Changed, Me)
    End Sub

    Public Sub New(ByVal app As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase)
        MyBase.New()

        ' Dieser Aufruf ist für den Windows Form-Designer notwendig.
        InitializeComponent()

        _application = app
        ' Created here for the first showing; after FormClosed disposes it, frmImportLang_Load
        ' creates a new one.
        Me._frmSRLang = New frmSRLang(_application)
    End Sub
End Class
