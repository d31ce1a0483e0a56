Option Compare Text
Imports System.Xml
Imports LibBrabeTro.clsCol
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Specialized
Imports System.Threading
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class ClsGlobal

#Region "Events"
#End Region
    ''' <summary>
    ''' Undo holds entries for undoable actions and Redo those already undone; both are shared
    ''' application-wide, and the AddTo and Remove methods below raise UndoChanged or RedoChanged
    ''' after changing them so listeners can refresh.
    ''' </summary>
    Public Shared Undo As New clsColUndo
    Public Shared Redo As New clsColUndo
    Public Shared colstrLVItemNotUpdate As New StringCollection
    ''' <summary>
    ''' Reading this property while it is False shows the no-printer message box on every read, so a
    ''' caller that checks it repeatedly prompts repeatedly; the setter only stores the flag.
    ''' </summary>
    Public Shared Property blnPrintingEnabled() As Boolean
        Get
            If _blnPrintingEnabled Then Return _blnPrintingEnabled
            MsgBox(GetLang("NoPrinterInstalled", "Es ist kein Drucker installiert. Bitte installieren Sie einen Drucker!"))
            Return _blnPrintingEnabled
        End Get
        Set(ByVal value As Boolean)
            _blnPrintingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' The file path travels in the Folder field of FolderSelectedEventArgs.
    ''' </summary>
    Public Shared Sub RaiseCloseAllOpenFiles(ByVal Sender As Object, ByVal File As String)
        RaiseEvent CloseAllOpenFiles(Sender, New FolderSelectedEventArgs(File))
    End Sub
    Public Shared Sub RaiseFolderAdded(ByVal Sender As Object, ByVal Folder As String)
        RaiseEvent FolderAdded(Sender, New FolderSelectedEventArgs(Folder))
    End Sub

    ''' <summary>
    ''' Lets Windows process pending messages, with the Static counter keeping callers from
    ''' pumping at the same time. A caller on another thread waits while Called is above zero. After 200 * 10 ^ 5
    ''' ticks (2 seconds at 100 ns per tick) the counter is forced back to zero so a stuck flag
    ''' cannot block forever.
    ''' </summary>
    Public Shared Sub DoEvents(Optional ByVal Ticks As Long = 0)
        ' Static locals keep their values across calls and are shared by all threads, which is
        ' what lets Called and OwnerThread act as a process-wide guard.
        Static Called As Integer
        Static OwnerThread As Integer

        Dim StartTicks As Long = Now.Ticks

        Try
            ' A thread that already owns the pump passes straight through, so a nested call from
            ' the same thread does not wait on itself.
            While Called > 0 AndAlso OwnerThread <> Thread.CurrentThread.ManagedThreadId
                Thread.Sleep(0)
                ' The ^ operator yields a Double, so this comparison runs in floating point;
                ' clearing Called lets the waiting thread proceed even if the owner never
                ' decremented it.
                If Now.Ticks - StartTicks >= 200 * 10 ^ 5 Then
                    Called = 0
                End If
            End While

            Called += 1
            OwnerThread = Thread.CurrentThread.ManagedThreadId

            ' Restarting the clock here means the Ticks duration excludes any time spent waiting
            ' for another thread.
            StartTicks = Now.Ticks

            ' Do...Loop Until runs the body at least once, so messages are pumped even with Ticks
            ' = 0; with Ticks = 10,000,000 it keeps pumping for about one second.
            Do
                gApplication.DoEvents()
            Loop Until Now.Ticks - StartTicks > Ticks

        Catch ex As Exception
            Try
                gLog.WriteException(ex)
            Catch
            End Try
        Finally
            ' The Finally decrement runs even when an exception was caught and logged above.
            Called -= 1
        End Try
    End Sub
    ''' <summary>
    ''' Unanchored, so IsMatch succeeds when ".~BAK" plus digits follows at least one character
    ''' anywhere in the string, e.g. "a.jpg.~BAK3"; DeleteBakFiles uses it as the gate before
    ''' deleting.
    ''' </summary>
    Public Shared RegExBak As New System.Text.RegularExpressions.Regex(".+\.~BAK\d+")
    ''' <summary>
    ''' Needs at least one more character after the digits, e.g. "a.~BAK2.jpg".
    ''' </summary>
    Public Shared RegExBakExt As New System.Text.RegularExpressions.Regex(".+\.~BAK\d+.+")
    ''' <summary>
    ''' Matches names containing "_Thumb", digits and ".jpg" in any letter case, e.g.
    ''' "Img_Thumb120.JPG".
    ''' </summary>
    Public Shared RegExThumb As New System.Text.RegularExpressions.Regex(".+_Thumb\d+\.jpg", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Anchored at both ends, so only a whole string such as "total 42" matches.
    ''' </summary>
    Public Shared RegExTotal As New System.Text.RegularExpressions.Regex("^total\s\d+$")
    ''' <summary>
    ''' Builds one undo entry; the clsUndo constructor receives backPath before Origpath, the
    ''' reverse of this method's parameter order. With Parent set the entry becomes a sub-step of
    ''' that entry instead of a top-level Undo item. With DontAdd the entry is returned unregistered
    ''' and no event fires, so it can be added later through the two-argument overload.
    ''' </summary>
    Public Shared Function AddToUndo(ByVal Origpath As String, ByVal backPath As String, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal DontAdd As Boolean = False, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        Dim NewUndo As New clsUndo(Action, ActionType, backPath, Origpath, SelLVItem, SelPath, Image, OldName)
        If Not DontAdd Then
            If Parent Is Nothing Then
                Undo.Add(NewUndo)
            Else
                Parent.Subitems.Add(NewUndo)
            End If
            RaiseEvent UndoChanged(Nothing, New EventArgs)
        End If
        Return NewUndo
    End Function
    ''' <summary>
    ''' Same as the path overload, but the original and backup locations are FTP/WebDAV property
    ''' sets, again passed to the constructor backup first.
    ''' </summary>
    Public Shared Function AddToUndo(ByVal ftpPropsOrig As clsFTPWebDav.FTPProps, ByVal ftpPropsBak As clsFTPWebDav.FTPProps, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal DontAdd As Boolean = False, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo

        Dim NewUndo As New clsUndo(Action, ActionType, ftpPropsBak, ftpPropsOrig, SelLVItem, SelPath, Image, OldName)
        If Not DontAdd Then
            If Parent Is Nothing Then
                Undo.Add(NewUndo)
            Else
                Parent.Subitems.Add(NewUndo)
            End If
            RaiseEvent UndoChanged(Nothing, New EventArgs)
        End If
        Return NewUndo
    End Function
    ''' <summary>
    ''' Registers an entry that was built earlier, e.g. with DontAdd; UndoChanged fires in both the
    ''' top-level and the sub-item case.
    ''' </summary>
    Public Shared Sub AddToUndo(ByRef clsUndo As clsUndo, ByRef Parent As clsUndo)
        If Parent Is Nothing Then
            Undo.Add(clsUndo)
        Else
            Parent.Subitems.Add(clsUndo)
        End If
        RaiseEvent UndoChanged(Nothing, New EventArgs)
    End Sub
    ''' <summary>
    ''' Only top-level entries are checked, so sub-items under a parent keep their old ListViewItem.
    ''' The test is by reference (Is), so a different item with the same text does not match.
    ''' </summary>
    Public Shared Sub ReplaceLVItemInUndo(ByVal OldLVItem As ListViewItem, ByVal NewLVitem As ListViewItem)
        For Each u As clsUndo In Undo
            If u.SelLVItem Is OldLVItem Then
                u.SelLVItem = NewLVitem
            End If
        Next
    End Sub
    ''' <summary>
    ''' Redo counterpart of ReplaceLVItemInUndo, with the same top-level-only scope.
    ''' </summary>
    Public Shared Sub ReplaceLVItemInRedo(ByVal OldLVItem As ListViewItem, ByVal NewLVitem As ListViewItem)
        For Each u As clsUndo In Redo
            If u.SelLVItem Is OldLVItem Then
                u.SelLVItem = NewLVitem
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike AddToUndo there is no DontAdd switch, so every call registers the entry and raises
    ''' RedoChanged.
    ''' </summary>
    Public Shared Function AddToRedo(ByVal Origpath As String, ByVal backPath As String, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        Dim NewUndo As New clsUndo(Action, ActionType, backPath, Origpath, SelLVItem, SelPath, Image, OldName)

        If Parent Is Nothing Then
            Redo.Add(NewUndo)
        Else
            Parent.Subitems.Add(NewUndo)
        End If
        RaiseEvent RedoChanged(Nothing, New EventArgs)
        Return NewUndo
    End Function
    ''' <summary>
    ''' FTP/WebDAV counterpart of the path overload of AddToRedo.
    ''' </summary>
    Public Shared Function AddToRedo(ByVal ftpPropsOrig As clsFTPWebDav.FTPProps, ByVal ftpPropsBak As clsFTPWebDav.FTPProps, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        Dim NewUndo As New clsUndo(Action, ActionType, ftpPropsBak, ftpPropsOrig, SelLVItem, SelPath, Image, OldName)

        If Parent Is Nothing Then
            Redo.Add(NewUndo)
        Else
            Parent.Subitems.Add(NewUndo)
        End If
        RaiseEvent RedoChanged(Nothing, New EventArgs)
        Return NewUndo
    End Function
    ''' <summary>
    ''' Drops Crop, Edit and RemoveRedEyes entries tied to the item's ListViewItem from both stacks
    ''' and returns True if any were removed. Each changed stack raises its event once, after both
    ''' loops finish.
    ''' </summary>
    Public Shared Function RemoveFromUndoRedo(ByVal Item As clsCol.CheckedItem) As Boolean
        Dim rslt As Boolean
        Dim blnUndoChanged As Boolean
        Dim blnRedoChanged As Boolean
        ' A VB For loop evaluates its upper bound once, so after removals the guard on the next
        ' line stops it from indexing past the shrunken list, and i -= 1 re-examines the entry
        ' that slid into the removed slot. Trace with A, B, C where A and B match: A is removed at
        ' 0, B then sits at 0 and is removed, C is kept, and at i = 1 the guard exits.
        For i As Integer = 0 To Undo.Count - 1
            If i > Undo.Count - 1 Then Exit For
            Dim u As clsUndo = Undo(i)
            If u.SelLVItem Is Item.lvItem AndAlso (u.ActionType = clsUndo.EnumActionType.Crop OrElse u.ActionType = clsUndo.EnumActionType.Edit OrElse u.ActionType = clsUndo.EnumActionType.RemoveRedEyes) Then

                Undo.RemoveAt(i)
                rslt = True
                blnUndoChanged = True
                i -= 1
            End If
        Next
        ' Same removal pattern as above, applied to Redo.
        For i As Integer = 0 To Redo.Count - 1
            If i > Redo.Count - 1 Then Exit For
            Dim u As clsUndo = Redo(i)
            If u.SelLVItem Is Item.lvItem AndAlso (u.ActionType = clsUndo.EnumActionType.Crop OrElse u.ActionType = clsUndo.EnumActionType.Edit OrElse u.ActionType = clsUndo.EnumActionType.RemoveRedEyes) Then
                Redo.RemoveAt(i)
                rslt = True
                blnRedoChanged = True
                i -= 1
            End If
        Next
        If blnUndoChanged Then RaiseEvent UndoChanged(Nothing, EventArgs.Empty)
        If blnRedoChanged Then RaiseEvent RedoChanged(Nothing, EventArgs.Empty)
        Return rslt
    End Function
    ''' <summary>
    ''' Matches by substring, so a folder path also catches every entry whose OrigPath lies inside
    ''' that folder, and any OrigPath that merely contains the text. Existing backup files of
    ''' non-Rename entries are queued in colBakFiles instead of being deleted, leaving the actual
    ''' deletion to DeleteBakFiles.
    ''' </summary>
    Public Shared Function RemoveFromRedo(ByVal path As String) As Boolean
        Dim rslt As Boolean
        Dim blnRedoChanged As Boolean
        ' Same bound guard and index step-back as in RemoveFromUndoRedo.
        For i As Integer = 0 To Redo.Count - 1
            If i > Redo.Count - 1 Then Exit For
            Dim u As clsUndo = Redo(i)
            If u.OrigPath.Contains(path) Then
                If u.ActionType <> clsUndo.EnumActionType.Rename AndAlso Not String.IsNullOrEmpty(u.BakPath) AndAlso File.Exists(u.BakPath) Then
                    colBakFiles.Add(u.BakPath)
                End If
                Redo.RemoveAt(i)
                rslt = True
                blnRedoChanged = True
                i -= 1
            End If
        Next
        If blnRedoChanged Then RaiseEvent RedoChanged(Nothing, EventArgs.Empty)
        Return rslt
    End Function
    ''' <summary>
    ''' Forwards to the ListViewItem overload.
    ''' </summary>
    Public Shared Function RemoveFromRedo(ByVal Item As clsCol.CheckedItem) As Boolean
        Return RemoveFromRedo(Item.lvItem)
    End Function
    ''' <summary>
    ''' Removes every Redo entry whose SelLVItem is this exact ListViewItem reference, queuing
    ''' backup files the same way as the path overload.
    ''' </summary>
    Public Shared Function RemoveFromRedo(ByVal Item As ListViewItem) As Boolean
        Dim rslt As Boolean
        Dim blnRedoChanged As Boolean
        For i As Integer = 0 To Redo.Count - 1
            If i > Redo.Count - 1 Then Exit For
            Dim u As clsUndo = Redo(i)
            If u.SelLVItem Is Item Then
                If u.ActionType <> clsUndo.EnumActionType.Rename AndAlso Not String.IsNullOrEmpty(u.BakPath) AndAlso File.Exists(u.BakPath) Then
                    colBakFiles.Add(u.BakPath)
                End If
                Redo.RemoveAt(i)
                rslt = True
                blnRedoChanged = True
                i -= 1
            End If
        Next
        If blnRedoChanged Then RaiseEvent RedoChanged(Nothing, EventArgs.Empty)
        Return rslt
    End Function
    ''' <summary>
    ''' The progress bar's Maximum is set to the queue length and each file advances it by one. Only
    ''' queued names matching RegExBak are deleted; a failed delete shows its message and the loop
    ''' goes on. The queue is cleared at the end, including entries that failed or were skipped.
    ''' </summary>
    Public Shared Sub DeleteBakFiles()
        gStatusProgressbar.Value = 0
        gStatusProgressbar.Maximum = colBakFiles.Count
        gStatusProgressbar.Visible = True
        For Each File As String In colBakFiles
            If RegExBak.IsMatch(File) Then
                Try
                    System.IO.File.Delete(File)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
            gStatusProgressbar.Value += 1
        Next
        gStatusProgressbar.Visible = False
        colBakFiles.Clear()

    End Sub
    ''' <summary>
    ''' Deletes the same .tmp\RAW folder that getTmpFile creates when blnHomeTmp is True, together
    ''' with everything in it; the base folder is chosen by the same OS version test used there.
    ''' </summary>
    Public Shared Sub DeleteHomeTmp()
        Dim fldrTmp As String
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso _
           Environment.OSVersion.Version.CompareTo(New Version(6, 0, 0, 0)) > 0 Then

            ' Sorry, Vista stuff follows:
            fldrTmp = IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))

        Else

            ' Easy for other versions of Windows
            fldrTmp = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If
        ' Combining the two names in turn yields <base>\.tmp\RAW.
        fldrTmp = IO.Path.Combine(fldrTmp, ".tmp")
        fldrTmp = IO.Path.Combine(fldrTmp, "RAW")
        If IO.Directory.Exists(fldrTmp) Then
            My.Computer.FileSystem.DeleteDirectory(fldrTmp, FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
    End Sub
    ''' <summary>
    ''' Matches SetStatusLabel's signature so that method can re-invoke itself on the owning thread.
    ''' </summary>
    Private Delegate Sub TextDelegate(ByVal s As String)

    ''' <summary>
    ''' On the owning thread the text is set directly, and Refresh repaints at once so it shows even
    ''' while that thread stays busy. Nothing happens until gStatusLabel has been assigned. The
    ''' label must sit on a ToolStrip; if Owner is Nothing, the resulting exception is caught and
    ''' logged.
    ''' </summary>
    Public Shared Sub SetStatusLabel(ByVal value As String)
        Try


            If Not _StatusLabel Is Nothing Then
                If _StatusLabel.Owner.InvokeRequired Then
                    ' The delegate targets this same method, so the marshalled call runs the
                    ' Nothing check and the InvokeRequired test again and this time takes the
                    ' direct branch; Invoke blocks the worker until the label is set.
                    Dim myDelegate As New TextDelegate(AddressOf SetStatusLabel)
                    _StatusLabel.Owner.Invoke(myDelegate, New Object() {value})
                Else
                    _StatusLabel.Text = value
                    _StatusLabel.Owner.Refresh()
                End If
            End If
        Catch ex As Exception
            gLog.WriteException(ex, System.Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first candidate in Path that does not exist yet, counting from 0; the loop tests
    ''' after building the name, so counter 0 is always tried first. With AddCopy the localized
    ''' "CopyOf" pattern receives the counter and file name, e.g. "Kopie 0 von a.jpg" with the
    ''' default text. Without it the counter goes before the extension, e.g. "a0.jpg", then
    ''' "a1.jpg".
    ''' </summary>
    Public Shared Function GetcopyPath(ByVal Path As String, ByVal FileName As String, Optional ByVal AddCopy As Boolean = True) As String

        Dim i As Integer
        Dim copyPath As String
        Do
            copyPath = MakeCopyPath(Path, FileName, AddCopy, i)
            i += 1
        Loop While System.IO.File.Exists(copyPath)
        Return copyPath
    End Function
    Private Shared Function MakeCopyPath(ByVal path As String, ByVal Filename As String, ByVal AddCopy As Boolean, ByVal i As Integer) As String
        Dim CopyPath As String = System.IO.Path.Combine(path, If(AddCopy, String.Format(GetLang("CopyOf", "Kopie {0} von {1}"), i, Filename), System.IO.Path.GetFileNameWithoutExtension(Filename) & CStr(i) & System.IO.Path.GetExtension(Filename)))
        Return CopyPath
    End Function
    ''' <summary>
    ''' Directory counterpart of GetcopyPath that always uses the localized "CopyOf" pattern and
    ''' probes with DirectoryExists, starting at counter 0.
    ''' </summary>
    Public Shared Function GetcopyDir(ByVal Path As String, ByVal FileName As String) As String

        Dim folder As String
        Dim i As Integer
        While DirectoryExists(System.IO.Path.Combine(Path, String.Format(GetLang("CopyOf", "Kopie {0} von {1}"), i, FileName)))
            i += 1
        End While
        folder = System.IO.Path.Combine(Path, String.Format(GetLang("CopyOf", "Kopie {0} von {1}"), i, FileName))
        Return folder
    End Function
    ''' <summary>
    ''' Returns a file name that does not exist yet; it creates the folders but not the file. The
    ''' base is the system temp folder, or with blnHomeTmp a .tmp\RAW folder in the user's home
    ''' area, with an optional Folder subfolder below it. Example: f = "C:\p\img.jpg" with no Ext
    ''' gives "imgtmp0.jpg", or "imgtmp1.jpg" if that exists. Any exception goes to HandleError and
    ''' Nothing is returned, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function getTmpFile(ByVal f As String, Optional ByVal Ext As String = "", Optional ByVal Folder As String = "", Optional ByVal blnHomeTmp As Boolean = False) As String
        Try
            Dim tmpFolder As String
            If blnHomeTmp Then

                If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso _
                   Environment.OSVersion.Version.CompareTo(New Version(6, 0, 0, 0)) > 0 Then

                    ' Sorry, Vista stuff follows:
                    tmpFolder = IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))

                Else

                    ' Easy for other versions of Windows
                    tmpFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                End If
                tmpFolder = IO.Path.Combine(tmpFolder, ".tmp")
                tmpFolder = IO.Path.Combine(tmpFolder, "RAW")
                If Not IO.Directory.Exists(tmpFolder) Then
                    IO.Directory.CreateDirectory(tmpFolder)
                End If
            Else
                tmpFolder = System.IO.Path.GetTempPath
            End If

            ' A bare extension such as "png" gets its dot, becoming ".png"; an empty Ext is left
            ' for the fallbacks below.
            If Not String.IsNullOrEmpty(Ext) AndAlso Not Ext.Substring(0, 1) = "." Then
                Ext = "." & Ext
            End If
            Dim TempFolder As String
            If Folder = "" Then
                TempFolder = tmpFolder
            Else
                TempFolder = System.IO.Path.Combine(tmpFolder, Folder)
            End If
            If Not DirectoryExists(TempFolder) Then
                System.IO.Directory.CreateDirectory(TempFolder)
            End If
            ' Fallback order for the extension: the caller's Ext, then f's own extension, then
            ' ".tmp".
            If Ext = "" Then Ext = System.IO.Path.GetExtension(f)
            If Ext = "" Then Ext = ".tmp"
            Dim i As Integer
            Dim copyFile As String = System.IO.Path.Combine(TempFolder, System.IO.Path.GetFileNameWithoutExtension(f) & "tmp" & i & Ext)
            While System.IO.File.Exists(copyFile)
                i += 1 ' Check again

                copyFile = System.IO.Path.Combine(TempFolder, System.IO.Path.GetFileNameWithoutExtension(f) & "tmp" & i & Ext)

            End While

            Return copyFile

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Both names are ByRef and may come back changed. With AddMissingExt, a name without an
    ''' extension borrows the other's, e.g. File1 "b" and file2 "a.jpg" turn File1 into "b.jpg".
    ''' When the extensions still differ, the user is asked to confirm; the function returns True
    ''' only when the user answers No, and False otherwise, including when the extensions are equal.
    ''' </summary>
    Public Shared Function CheckChangeExtIfNot(ByRef File1 As String, ByRef file2 As String, Optional ByVal AddMissingExt As Boolean = True) As Boolean
        Dim Ext1 As String
        Ext1 = Path.GetExtension(File1)
        Dim Ext2 As String
        Ext2 = Path.GetExtension(file2)

        If AddMissingExt Then

            If String.IsNullOrEmpty(Ext1) Then
                File1 = File1 & Ext2
                Ext1 = Ext2

            ElseIf String.IsNullOrEmpty(Ext2) Then
                file2 = file2 & Ext1

                Ext2 = Ext1
            End If
        End If


        If Ext1.ToLower <> Ext2.ToLower Then
            If MessageBox.Show(String.Format(GetLang("ReallyRenameExtension", "Möchten Sie wirklich die Dateinamenerweiterung von {0} in {1} ändern?", ClassName), Ext1, Ext2), "Rename extension", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Return True
        End If

    End Function

    ''' <summary>
    ''' Moves rather than copies: adding a ToolStripItem to another collection removes it from its
    ''' current owner, so SourceMenuItems shrinks by one on each pass and the loop ends when it is
    ''' empty. gStatus records each item name for tracing.
    ''' </summary>
    Public Shared Sub InitCMenu(ByVal SourceMenuItems As ToolStripItemCollection, ByVal DestMenuItems As ToolStripItemCollection)
        gStatus = "ClsGlobal.InitCMenu Start"
        If SourceMenuItems Is Nothing OrElse DestMenuItems Is Nothing Then
            Throw New ApplicationException("InitCMenu Source or Dest is nothing!")
        End If
        While SourceMenuItems.Count > 0
            Dim Item As ToolStripItem = SourceMenuItems(0)
            gStatus = "ClsGlobal.InitCMenu Add Menu: " & Item.Name
            DestMenuItems.Add(Item)
        End While
        gStatus = "ClsGlobal.InitCMenu Finished"
    End Sub

    ''' <summary>
    ''' Returns the translation of currentValue for the current Language, stored in LangSettings
    ''' under root/FormName/Key/Language. Translation only takes place when _lastLanguage differs
    ''' from _Language and the text, form and key are non-empty; otherwise currentValue comes back
    ''' unchanged. A missing or empty translation is requested from the user with an InputBox and
    ''' saved.
    ''' </summary>
    Public Shared Function GetLang(ByVal Key As String, ByVal currentValue As String, Optional ByVal FormName As String = "general") As String
        ' One-entry cache keyed only on the raw Key and FormName, so a repeat call returns the
        ' previous result even if currentValue differs; the Language setter clears it.
        If LastKey = Key AndAlso LastFormname = FormName Then
            Return LastResult
        End If
        LastKey = Key
        LastFormname = FormName

        ' CreateXMLKey turns both names into element names for the lookups; the cache above keeps
        ' the untransformed ones.
        FormName = clsXML.CreateXMLKey(FormName)
        Key = clsXML.CreateXMLKey(Key)


        If Not String.IsNullOrEmpty(clsXML.CreateXMLKey(currentValue)) AndAlso Not String.IsNullOrEmpty(FormName) AndAlso Not String.IsNullOrEmpty(Key) AndAlso _lastLanguage <> _Language AndAlso Not String.IsNullOrEmpty(_Language) Then

            Dim rslt As String
            Try

                ' XmlElement indexers return Nothing for a missing child, so each step is checked
                ' before going deeper.
                Dim RootElement As XmlElement = LangSettings("root")
                Dim ControlElement As XmlElement
                If RootElement IsNot Nothing Then
                    ControlElement = RootElement(FormName)
                Else
                    ControlElement = Nothing
                End If
                If ControlElement IsNot Nothing Then
                    ControlElement = ControlElement(Key)
                End If
                ' When switching away from German, or from no language, the stored German text is
                ' compared with currentValue. If the German text is missing or differs, and the
                ' target text does not equal currentValue either, currentValue is saved as the new
                ' German text, so the German entries track the captions found in the forms.
                If _lastLanguage = "Deutsch" Or String.IsNullOrEmpty(_lastLanguage) Then
                    Dim LastLangElement As XmlElement
                    If ControlElement IsNot Nothing Then
                        LastLangElement = ControlElement("Deutsch")
                        ControlElement = ControlElement(_Language)
                    Else
                        LastLangElement = Nothing
                    End If
                    If LastLangElement Is Nothing OrElse (Not LastLangElement.InnerText.Equals(currentValue, System.StringComparison.CurrentCultureIgnoreCase) AndAlso (ControlElement Is Nothing OrElse Not ControlElement.InnerText.Equals(currentValue, System.StringComparison.CurrentCultureIgnoreCase))) Then
                        Debug.Print(FormName & " " & Key & " " & currentValue & " Old: " & If(IsNothing(LastLangElement), "nothing", LastLangElement.InnerText))
                        SaveLangSetting(Key, currentValue, FormName, "Deutsch")
                    End If
                ElseIf ControlElement IsNot Nothing Then
                    ControlElement = ControlElement(_Language)
                End If
                If ControlElement IsNot Nothing AndAlso Not ControlElement.InnerText = "" Then

                    rslt = ControlElement.InnerText
                Else
                    ' The loop repeats until the answer is non-empty, so cancelling the InputBox,
                    ' which returns "", just shows it again.
                    Do
                        rslt = InputBox("Enter " & _Language & " Tranlastion for " & currentValue, FormName & "." & Key, currentValue)
                    Loop While rslt = ""
                    SaveLangSetting(Key, rslt, FormName)

                End If
            Catch ex As Exception
                ' On any lookup error the user is asked directly, with Key as the dialog title; an
                ' empty currentValue yields an empty result with no prompt. Afterwards the source
                ' text is saved (when switching from German) and the answer is saved for the
                ' current language.
                If Not String.IsNullOrEmpty(currentValue) Then
                    Do
                        rslt = InputBox("Enter " & _Language & " Tranlastion for " & currentValue, Key, currentValue)

                    Loop While rslt = ""
                Else
                    rslt = ""
                End If
                If _lastLanguage = "Deutsch" Or String.IsNullOrEmpty(_lastLanguage) Then SaveLangSetting(Key, currentValue, FormName, _lastLanguage)
                SaveLangSetting(Key, rslt, FormName)

            End Try
            If rslt.Length > 2 Then
                If rslt.Substring(0, 1) = "&" Then
                    If Not rslt.Substring(1, 1).ToUpper = rslt.Substring(1, 1) Then

                        Mid(rslt, 2, 1) = rslt.Substring(1, 1).ToUpper
                    End If
                Else
                    If Not rslt.Substring(0, 1).ToUpper = rslt.Substring(0, 1) Then
                        Mid(rslt, 1, 1) = rslt.Substring(0, 1).ToUpper

                    End If
                End If
            End If
            ' The result is stored for the one-entry cache checked at the top.
            LastResult = rslt
            Return rslt

        Else

            LastResult = currentValue
            Return currentValue
        End If
    End Function
    ''' <summary>
    ''' Writes Setting into the in-memory LangSettings tree at root/FormName/Key/strLanguage,
    ''' creating any missing element; strLanguage defaults to the current language. Nothing here
    ''' writes the document to disk. Keys or form names that are empty after CreateXMLKey are
    ''' ignored, and any failure is rethrown as an ApplicationException that wraps the cause.
    ''' </summary>
    Public Shared Sub SaveLangSetting(ByVal Key As String, ByVal Setting As String, Optional ByVal FormName As String = "general", Optional ByVal strLanguage As String = "", Optional ByVal askOnoverwrite As Boolean = False)

        If String.IsNullOrEmpty(strLanguage) Then strLanguage = _Language
        Dim ControlElement As XmlElement

        Dim ChildNode As XmlElement = Nothing
        Key = clsXML.CreateXMLKey(Key)
        FormName = clsXML.CreateXMLKey(FormName)

        If String.IsNullOrEmpty(Key) Or String.IsNullOrEmpty(FormName) Then Exit Sub
        Try

            Dim RootElement As XmlElement
            ' A missing root element, or a failed load, lands in the Catch, which adds a
            ' declaration and a new root. If loading failed, the LangSettings getter has already
            ' stored an empty XmlDocument, so the Catch builds on that empty document.
            Try
                RootElement = LangSettings("root")
                If RootElement Is Nothing Then
                    Throw New ApplicationException("RootElement is nothing")

                End If
            Catch
                Dim NewDecl As XmlDeclaration = LangSettings.CreateXmlDeclaration("1.0", Nothing, "yes")
                LangSettings.InsertBefore(NewDecl, LangSettings.DocumentElement)

                RootElement = LangSettings.CreateElement("root")
                LangSettings.AppendChild(RootElement)

            End Try
            ControlElement = RootElement(FormName)
            If ControlElement Is Nothing Then
                ControlElement = LangSettings.CreateElement(FormName)
                RootElement.AppendChild(ControlElement)
            End If


            ChildNode = ControlElement(Key)
            If ChildNode Is Nothing Then
                ChildNode = LangSettings.CreateElement(Key)
                ControlElement.AppendChild(ChildNode)
                ControlElement = ChildNode
            Else
                ControlElement = ChildNode
            End If
            ChildNode = ControlElement(strLanguage)
            If ChildNode Is Nothing Then
                ChildNode = LangSettings.CreateElement(strLanguage)
                ControlElement.AppendChild(ChildNode)
                ControlElement = ChildNode
            Else
                ControlElement = ChildNode
            End If
            ' LangYesNoAlw is shared and persists across calls: once the user picks always-yes or
            ' always-no, later overwrites are decided without a dialog. Cancel exits without
            ' writing, and no or always-no keep the old text.
            If askOnoverwrite AndAlso Not String.IsNullOrEmpty(ControlElement.InnerText) Then
                If LangYesNoAlw <> dlgYesNoAlways.enumYesNoAlways.alwaysno AndAlso LangYesNoAlw <> dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                    Using d As New dlgYesNoAlways
                        LangYesNoAlw = d.Alert(String.Format(GetLang("overwrite", "Möchten sie den Wert <{0}> überschreiben?"), ControlElement.InnerText))
                    End Using
                End If
                If LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.Cancel Then
                    Exit Sub
                ElseIf LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.yes Then
                    ControlElement.InnerText = Setting
                End If
            Else

                ControlElement.InnerText = Setting
            End If

        Catch ex As Exception
            Throw New ApplicationException("clsGlobal.SaveLangSetting Error!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the control's Name as the form section; a Nothing control yields "" rather than
    ''' currentValue.
    ''' </summary>
    Public Shared Function GetLang(ByVal Key As String, ByVal currentValue As String, ByRef F As Control) As String
        If F IsNot Nothing Then
            Return GetLang(Key, currentValue, F.Name)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The getter falls back to German when no language is set. The setter moves the current
    ''' language into _lastLanguage, which is what makes GetLang and InitLang translate at all, and
    ''' clears GetLang's cache. Setting the current language again throws; the comparison ignores
    ''' case under Option Compare Text. blnSaveSetting decides whether the choice is written to the
    ''' settings file.
    ''' </summary>
    Public Shared Property Language(Optional ByVal blnSaveSetting As Boolean = True) As String
        Get
            If String.IsNullOrEmpty(_Language) Then
                _Language = "Deutsch"
            End If
            Return _Language
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then Throw New ApplicationException("Empty Language not allowed!")
            If value = _Language Then Throw New ApplicationException("Language is the same as last-language!")
            If String.IsNullOrEmpty(_Language) Then
                _lastLanguage = "Deutsch"
            Else
                _lastLanguage = _Language
            End If
            _Language = value

            If blnSaveSetting Then SaveSetting("PhotoPrinter", "Settings", "Language", _Language)

            LastFormname = ""
            LastKey = ""
            LastResult = ""
        End Set

    End Property
    ''' <summary>
    ''' Returns the child element names under root/AppName/Section in document order. It returns
    ''' Nothing when the file, root, app or section is missing or the section is empty. Errors are
    ''' swallowed, and whatever rslt holds at that point is returned. Unlike GetSetting, it loads
    ''' gPhotoPrinterSettingsPath without applying a default.
    ''' </summary>
    Public Shared Function EnumSetting(ByVal AppName As String, ByVal Section As String) As String()
        Dim i As Integer
        Dim rslt() As String
        Dim RootElement As XmlElement
        Dim SettingsEx As New XmlDocument
        rslt = Nothing
        Dim SectionElement As XmlElement
        Try
            SettingsEx.Load(gPhotoPrinterSettingsPath)
            RootElement = SettingsEx("root")
            If RootElement IsNot Nothing Then
                SectionElement = RootElement(AppName)
                If SectionElement IsNot Nothing Then
                    SectionElement = SectionElement(Section)
                    If SectionElement IsNot Nothing AndAlso SectionElement.ChildNodes.Count > 0 Then
                        ' VB array bounds are upper indexes, so Count - 1 gives exactly Count
                        ' slots.
                        rslt = New String(SectionElement.ChildNodes.Count - 1) {}
                        For Each KeyElement As XmlElement In SectionElement.ChildNodes
                            rslt(i) = KeyElement.Name
                            i += 1
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return rslt
    End Function
    ''' <summary>
    ''' Returns the text at root/AppName/Section/Key, or Default when that text is empty or when the
    ''' file or any element on the way is missing. A missing element makes the indexer chain hit
    ''' Nothing, and the resulting exception is caught as the Default case. The path argument names
    ''' a folder; the file name inside it is fixed.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal [Default] As String = "", Optional ByVal path As String = "") As String
        Dim SettingsEx As New XmlDocument
        Try
            ' With no folder given, the folder comes from gPhotoPrinterSettingsPath; if that is
            ' empty, it is first set to the settings file beside the executable, and this default
            ' stays for later calls.
            If path = "" Then
                If String.IsNullOrEmpty(gPhotoPrinterSettingsPath) Then
                    gStatus = "ClsGlobal.GetSetting empty path"
                    gPhotoPrinterSettingsPath = (System.IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroSettings.XML"))
                    If gDebug Then MsgBox(" New SettingsPath: " & gPhotoPrinterSettingsPath)
                End If
                path = System.IO.Path.GetDirectoryName(gPhotoPrinterSettingsPath)
            End If
            SettingsEx.Load(System.IO.Path.Combine(path, "BrabeTroSettings.XML"))
            Dim RootElement As XmlElement
            RootElement = SettingsEx("root")

            Dim KeyElement As XmlElement
            KeyElement = RootElement(AppName)
            KeyElement = KeyElement(Section)
            KeyElement = KeyElement(Key)

            If KeyElement IsNot Nothing AndAlso Not KeyElement.InnerText = "" Then
                Return KeyElement.InnerText
            Else
                Return [Default]
            End If
        Catch ex As Exception
            Return [Default]
        End Try
    End Function
    ''' <summary>
    ''' Removes a whole app element, one section or one key, depending on how many names are given;
    ''' AppElement trails one level behind SettingElement, so it ends up as the parent to remove
    ''' from. A Key without a Section is ignored and the whole app element is removed. A missing
    ''' target or any other error ends in a message box, and the file is saved only after a
    ''' successful removal.
    ''' </summary>
    Public Shared Sub DeleteSetting(ByVal AppName As String, Optional ByVal Section As String = "", Optional ByVal Key As String = "")
        Dim SettingsEx As New XmlDocument
        Try
            SettingsEx.Load(gPhotoPrinterSettingsPath)
            Dim RootElement As XmlElement
            RootElement = SettingsEx("root")

            Dim AppElement As XmlElement
            AppElement = RootElement
            Dim SettingElement As XmlElement
            SettingElement = RootElement(AppName)
            If Section <> "" Then
                AppElement = SettingElement
                SettingElement = SettingElement(Section)
                If Key <> "" Then
                    AppElement = SettingElement
                    SettingElement = SettingElement(Key)
                End If

            End If
            If SettingElement IsNot Nothing Then
                AppElement.RemoveChild(SettingElement)
                SettingsEx.Save(gPhotoPrinterSettingsPath)

            Else
                Throw New ApplicationException("Setting " & AppName & " " & Section & " " & Key & " Not found!")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes Setting into root/AppName/Section/Key, creating missing elements, and saves the file
    ''' at once. Only Key goes through CreateXMLKey, so AppName and Section must already be valid
    ''' element names. Errors are rethrown wrapped in an ApplicationException.
    ''' </summary>
    Public Shared Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
        gStatus = "ClsGlobal.SaveSetting Start"

        Dim SettingsEx As New XmlDocument

        Dim SectionELement As XmlElement

        Dim ChildNode As XmlElement = Nothing

        Try

            Dim RootElement As XmlElement
            ' If the file cannot be loaded, e.g. when it does not exist yet, a new document with a
            ' declaration and an empty root is built, and the Save below creates the file.
            Try
                If String.IsNullOrEmpty(gPhotoPrinterSettingsPath) Then
                    gStatus = "ClsGlobal.SaveSetting empty path"
                    gPhotoPrinterSettingsPath = (System.IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroSettings.XML"))
                    If gDebug Then MsgBox(" New SettingsPath: " & gPhotoPrinterSettingsPath)

                End If
                gStatus = "ClsGlobal.SaveSetting LoadSettings"
                SettingsEx.Load(gPhotoPrinterSettingsPath)
                RootElement = SettingsEx("root")

            Catch
                gStatus = "ClsGlobal.SaveSetting Create New Settings"
                Dim NewDecl As XmlDeclaration = SettingsEx.CreateXmlDeclaration("1.0", Nothing, "yes")
                SettingsEx.InsertBefore(NewDecl, SettingsEx.DocumentElement)

                RootElement = SettingsEx.CreateElement("root")
                SettingsEx.AppendChild(RootElement)
                If gDebug Then MsgBox(" Create New XML Decl")

            End Try
            gStatus = "ClsGlobal.SaveSetting Get AppName"

            Dim AppElement As XmlElement
            AppElement = RootElement(AppName)
            If AppElement Is Nothing Then
                AppElement = SettingsEx.CreateElement(AppName)
                RootElement.AppendChild(AppElement)
            End If


            gStatus = "ClsGlobal.SaveSetting Get Section"
            ' AppElement is re-pointed one level down at each step, so it ends on the key element
            ' whose text is set.
            SectionELement = AppElement(Section)
            If SectionELement Is Nothing Then
                SectionELement = SettingsEx.CreateElement(Section)
                AppElement.AppendChild(SectionELement)
                AppElement = SectionELement
            Else
                AppElement = SectionELement
            End If
            gStatus = "ClsGlobal.SaveSetting Get Child"

            ChildNode = AppElement(clsXML.CreateXMLKey(Key))
            If ChildNode Is Nothing Then
                ChildNode = SettingsEx.CreateElement(clsXML.CreateXMLKey(Key))
                AppElement.AppendChild(ChildNode)
                AppElement = ChildNode
            Else
                AppElement = ChildNode
            End If

            gStatus = "ClsGlobal.SaveSetting Set Setting"
            AppElement.InnerText = Setting
            gStatus = "ClsGlobal.SaveSetting Save"
            SettingsEx.Save(gPhotoPrinterSettingsPath)

        Catch ex As Exception
            Throw New ApplicationException("modGlobal.SaveSetting Error!", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Waits until the file can be opened for exclusive read/write, for at most MilliSeconds,
    ''' returning True as soon as it opens and False on timeout. The Static semaphore starts with
    ''' one free slot, so only one caller probes at a time. Each failed attempt sleeps 50 ms. The
    ''' exception is when the shared gStream is open on this very path: that stream is then closed
    ''' and disposed, and the retry is immediate.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function WaitForReadWritable(ByVal Path As String, ByVal MilliSeconds As Long) As Boolean
        Dim blnOK As Boolean
        ' Timer counts seconds, so the limit is converted: MilliSeconds = 1500 stops after 1.5
        ' seconds of trying.
        Dim start As Double = Microsoft.VisualBasic.Timer
        Static sem As New Semaphore(1, gmaxThreadCount + 2)
        Try
            sem.WaitOne()
            Do
                Try
                    ' FileShare.None makes the open fail while any other handle, even a read-only
                    ' one, is open on the file.
                    Using fs As New FileStream(Path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)

                        If fs.CanRead Then blnOK = True
                        fs.Close()

                    End Using

                Catch ex As Exception
                    If gStream IsNot Nothing Then
                        If gStream.Name = Path Then
                            gStream.Close()
                            gStream.Dispose()
                            gStream = Nothing
                        Else
                            Thread.Sleep(50)

                        End If
                    Else
                        Thread.Sleep(50)
                    End If
                End Try
            Loop Until blnOK Or Microsoft.VisualBasic.Timer - start > MilliSeconds / 1000


        Finally
            sem.Release()
        End Try
        Return blnOK
    End Function

    ''' <summary>
    ''' Parses the text that Rectangle.ToString produces, e.g. "{X=10,Y=20,Width=300,Height=200}".
    ''' Each number runs from just past its label to the next comma, or to "}" for Height, giving
    ''' Rectangle(10, 20, 300, 200). A label without its closing separator makes Substring or CInt
    ''' throw.
    ''' </summary>
    Public Shared Function strBoundsToRect(ByVal Bounds As String) As Rectangle
        Dim Height, HeightStart, WidthStart As Integer
        Dim XStart As Integer = Bounds.IndexOf("X=") + 2
        Dim YStart As Integer
        Dim rect As Rectangle
        Dim Width As Integer
        Dim X As Integer = CInt(Bounds.Substring(XStart, Bounds.IndexOf(",", XStart) - XStart))
        YStart = Bounds.IndexOf("Y=") + 2
        Dim Y As Integer = CInt(Bounds.Substring(YStart, Bounds.IndexOf(",", YStart) - YStart))
        WidthStart = Bounds.IndexOf("Width=") + 6
        Width = CInt(Bounds.Substring(WidthStart, Bounds.IndexOf(",", WidthStart) - WidthStart))
        HeightStart = Bounds.IndexOf("Height=") + 7
        Height = CInt(Bounds.Substring(HeightStart, Bounds.IndexOf("}", HeightStart) - HeightStart))
        rect = New Rectangle(X, Y, Width, Height)
        Return rect
    End Function

    ''' <summary>
    ''' Each status text is appended to gStatusCache as a rolling trace: once it passes 1000
    ''' characters, only its last 300 are kept. With gDebug the text is printed, and with gMsgBox
    ''' set and gNoMsgBox clear it is shown in a message box. Errors are logged, and logging errors
    ''' are swallowed.
    ''' </summary>
    Public Shared Property gStatus() As String
        Get
            Return _gStatus
        End Get
        Set(ByVal sValue As String)
            Try
                gStatusCache &= sValue & vbNewLine
                If gStatusCache.Length > 1000 Then gStatusCache = gStatusCache.Substring(gStatusCache.Length - 300)
                _gStatus = sValue
                If gDebug Then Debug.Print(_gStatus)
                If gMsgBox And Not gNoMsgBox Then MsgBox(_gStatus)
                Return
            Catch ex As Exception
                Try
                    gLog.WriteException(ex)
                Catch
                End Try
                Return
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Translates a control tree in place, and does nothing when the language has not changed. The
    ''' top-level call (SubLevel 0) fixes the form key, starts a fresh list of handled context
    ''' menus, and translates the title and the form's own context menu. Recursive calls pass the
    ''' same strFormName, so every nested control shares the top form's section in LangSettings.
    ''' </summary>
    Public Shared Sub InitLang(ByRef f As Control, Optional ByVal SubLevel As Integer = 0, Optional ByVal strFormName As String = "")
        ' Static, so the list survives the recursive calls and each context menu is translated
        ' once per top-level call even when several controls share it.
        Static lstCMenues As System.Collections.ObjectModel.Collection(Of ContextMenuStrip)
        gStatus = "ClsGlobal.InitlangStart Control: " & f.Name & " FormName: " & strFormName
        If _Language = _lastLanguage Then Exit Sub
        If SubLevel = 0 Then
            If strFormName = "" Then strFormName = clsXML.CreateXMLKey(f.Name)
            lstCMenues = New System.Collections.ObjectModel.Collection(Of ContextMenuStrip)
            If f.Name <> "frmViewer" AndAlso f.Name <> "frmMain" AndAlso f.Name <> "frmResizePictures" AndAlso f.Name <> "frmImportLang" AndAlso f.Name <> "frmPrintPreview" AndAlso f.Name <> "dlgYesNoAlways" Then    'Titles of common dialogs are not changed and not saved with the language data
                f.Text = GetLang("Text", f.Text, f.Name)
            End If
            Dim cMenu As System.Windows.Forms.ContextMenuStrip = f.ContextMenuStrip
            If cMenu IsNot Nothing Then
                lstCMenues.Add(cMenu)
                InitCmnu(cMenu, strFormName)
            End If

        End If

        For Each c As Control In f.Controls
            ' Controls without a Name are keyed by their type name, so two unnamed controls of one
            ' type share one translation.
            Dim strKey As String = clsXML.CreateXMLKey(c.Name)
            If strKey = "" Then strKey = clsXML.CreateXMLKey(c.GetType.Name)
            If TypeOf c Is TextBox Then
                Dim t As TextBox = CType(c, TextBox)
                ' Only read-only, enabled text boxes are translated; editable or disabled ones
                ' keep their text.
                If t.ReadOnly AndAlso t.Enabled Then
                    t.Text = GetLang(strKey, c.Text, strFormName)
                End If
            ElseIf c.GetType.Name = "ucPictureListview" OrElse c.GetType.Name = "clsPictureDataListview" Then
                'do nothing
            ElseIf TypeOf c Is ComboBox OrElse (strFormName = "frmSendPictures" AndAlso strKey = "btnSend") OrElse (strFormName = "frmResizePictures" AndAlso strKey = "btnOK") Then

            ElseIf strKey <> "lblDialog" AndAlso strKey <> "lblVersion" AndAlso strKey <> "lblLogFileName" Then
                c.Text = GetLang(strKey, c.Text, strFormName)
            End If
            ' Controls implementing IFrmLang translate themselves with an empty argument and are
            ' not recursed into here.
            If TypeOf c Is IFrmLang Then
                DirectCast(c, IFrmLang).Initlang("")
            Else
                If TypeOf c Is ToolStrip Then
                    Dim mnu As ToolStrip = CType(c, ToolStrip)
                    If mnu.Items.Count > 0 Then
                        ' The first item decides: a ToolStripMenuItem there makes the whole strip
                        ' a menu bar, otherwise the strip is handled item by item as a toolbar.
                        If TypeOf (mnu.Items(0)) Is ToolStripMenuItem Then
                            InitToolStripWithToolStripMenuItems(mnu, strFormName)
                        Else
                            For Each i As ToolStripItem In mnu.Items
                                If TypeOf i Is ToolStripStatusLabel Then
                                    'You must not init the statuslabels text!!!!!
                                Else
                                    ' Tooltips use the item name plus "_ToolTipText" as a separate
                                    ' key, e.g. "btnSave_ToolTipText".
                                    strKey = clsXML.CreateXMLKey(i.Name)
                                    i.Text = GetLang(strKey, i.Text, strFormName)
                                    strKey = clsXML.CreateXMLKey(i.Name & "_ToolTipText")
                                    i.ToolTipText = GetLang(strKey, i.ToolTipText, strFormName)
                                    If (TypeOf i Is ToolStripDropDownButton) Then
                                        InitToolStripDropDownButtonWithToolStripMenuItems(CType(i, ToolStripDropDownButton), strFormName)
                                    End If
                                End If

                            Next
                        End If
                    End If
                Else
                    Dim cMnu As System.Windows.Forms.ContextMenuStrip = c.ContextMenuStrip
                    If cMnu IsNot Nothing AndAlso Not lstCMenues.Contains(cMnu) Then
                        lstCMenues.Add(cMnu)
                        InitCmnu(cMnu, strFormName)
                    End If
                End If

                ' Recursion passes the same form key, so nested controls keep the top form's
                ' section.
                If c.Controls IsNot Nothing AndAlso c.Controls.Count > 0 Then
                    InitLang(c, SubLevel + 1, strFormName)
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Sets EnableRaisingEvents to False on the watcher registered for oldPath. With blnRecursive
    ''' it does the same for each immediate subfolder that has a watcher, recursing from there. A
    ''' subfolder without a watcher is not descended into, so watchers deeper below it stay on. A
    ''' missing watcher for oldPath is only logged, and Directory.GetDirectories throws if oldPath
    ''' does not exist.
    ''' </summary>
    Public Shared Sub DisableWatchers(ByVal oldPath As String, Optional ByVal blnRecursive As Boolean = True)
        If blnRecursive Then
            For Each subFolder As String In Directory.GetDirectories(oldPath)
                If colFSWatcher.Contains(subFolder) Then DisableWatchers(subFolder)
            Next
        End If
        If colFSWatcher.Contains(oldPath) Then
            Dim Watch As FileSystemWatcher = colFSWatcher(oldPath)

            Watch.EnableRaisingEvents = False
        Else
            gLog.WriteEntry("Watcher " & oldPath & " not found!")
        End If
    End Sub
    ''' <summary>
    ''' Mirror of DisableWatchers that switches events back on, with the same traversal rules.
    ''' </summary>
    Public Shared Sub EnableWatchers(ByVal oldPath As String, Optional ByVal blnRecursive As Boolean = True)
        If blnRecursive Then
            For Each subFolder As String In Directory.GetDirectories(oldPath)
                If colFSWatcher.Contains(subFolder) Then EnableWatchers(subFolder)
            Next
        End If
        If colFSWatcher.Contains(oldPath) Then
            Dim Watch As FileSystemWatcher = colFSWatcher(oldPath)

            Watch.EnableRaisingEvents = True
        Else
            gLog.WriteEntry("Watcher " & oldPath & " not found!")
        End If
    End Sub
    ''' <summary>
    ''' Re-points watchers after a folder moved from oldPath to NewPath. Each folder under NewPath
    ''' is paired by name with the same folder under oldPath and handled first. The oldPath watcher
    ''' is then removed from colFSWatcher and re-added with Path set to NewPath, unless NewPath is
    ''' empty or already watched, in which case it is switched off and disposed. With NewPath empty
    ''' only the oldPath watcher is dropped and subfolders are not visited.
    ''' </summary>
    Public Shared Sub UpdateWatchers(ByVal oldPath As String, Optional ByVal NewPath As String = "")
        If NewPath <> "" Then
            Try
                For Each new_subFolder As String In Directory.GetDirectories(NewPath)

                    Dim Old_subfolder As String = Path.Combine(oldPath, Path.GetFileName(new_subFolder))
                    If colFSWatcher.Contains(Old_subfolder) Then UpdateWatchers(Old_subfolder, new_subFolder)
                Next
            Catch ex As IO.IOException
                Try
                    gLog.WriteException(ex, TraceEventType.Warning, "Most likely no file access")
                Catch
                End Try
            End Try
        End If

        If colFSWatcher.Contains(oldPath) Then
            Dim Watch As FileSystemWatcher = colFSWatcher(oldPath)
            colFSWatcher.Remove(oldPath)

            If NewPath <> "" AndAlso Not colFSWatcher.Contains(NewPath) Then

                Watch.Path = NewPath
                Watch.EnableRaisingEvents = True
                colFSWatcher.Add(Watch)
            Else
                Watch.EnableRaisingEvents = False
                Watch.Dispose()
                Watch = Nothing
            End If

        Else
            gStatus = "Watcher " & oldPath & " not found!"
        End If
    End Sub
    ''' <summary>
    ''' Translates a menu bar's items, their tooltips and their submenus. Every non-separator item
    ''' is cast to ToolStripMenuItem, so any other item type throws here. Items whose names start
    ''' with "mnuFavItem" or "mnuOpenWithApp" are skipped along with their submenus.
    ''' </summary>
    Private Shared Sub InitToolStripWithToolStripMenuItems(ByRef mnu As ToolStrip, ByVal strFormName As String)
        For Each i As ToolStripItem In mnu.Items
            If i.GetType IsNot GetType(ToolStripSeparator) Then
                Dim ti As ToolStripMenuItem = CType(i, ToolStripMenuItem)
                ' IndexOf(...) <> 0 means the name does not start with that prefix; a name
                ' containing it further in still passes.
                If ti.Name.IndexOf("mnuFavItem") <> 0 AndAlso ti.Name.IndexOf("mnuOpenWithApp") <> 0 Then

                    Dim strKey As String = clsXML.CreateXMLKey(ti.Name)
                    ti.Text = GetLang(strKey, ti.Text, strFormName)
                    strKey = clsXML.CreateXMLKey(ti.Name & "_ToolTipText")
                    ti.ToolTipText = GetLang(strKey, ti.ToolTipText, strFormName)

                    InitSubMenuItems(ti, strFormName)
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Same as InitToolStripWithToolStripMenuItems, applied to a drop-down button's DropDownItems.
    ''' </summary>
    Private Shared Sub InitToolStripDropDownButtonWithToolStripMenuItems(ByRef mnu As ToolStripDropDownButton, ByVal strFormName As String)
        For Each i As ToolStripItem In mnu.DropDownItems
            If i.GetType IsNot GetType(ToolStripSeparator) Then
                Dim ti As ToolStripMenuItem = CType(i, ToolStripMenuItem)
                If ti.Name.IndexOf("mnuFavItem") <> 0 AndAlso ti.Name.IndexOf("mnuOpenWithApp") <> 0 Then

                    Dim strKey As String = clsXML.CreateXMLKey(ti.Name)
                    ti.Text = GetLang(strKey, ti.Text, strFormName)
                    strKey = clsXML.CreateXMLKey(ti.Name & "_ToolTipText")
                    ti.ToolTipText = GetLang(strKey, ti.ToolTipText, strFormName)

                    InitSubMenuItems(ti, strFormName)
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Forwards the menu's Items to the collection overload.
    ''' </summary>
    Public Shared Sub InitCmnu(ByVal cMnu As ContextMenuStrip, ByVal strFormName As String)
        InitCmnu(cMnu.Items, strFormName)
    End Sub
    ''' <summary>
    ''' Unlike the toolbar routines, top-level context menu items get their text translated but not
    ''' their tooltips; their submenus go through InitSubMenuItems, which does translate tooltips.
    ''' </summary>
    Public Shared Sub InitCmnu(ByVal items As ToolStripItemCollection, ByVal strFormName As String)
        gStatus = "ClsGlobal.InitCmnu Start"
        For Each i As ToolStripItem In items
            If i.GetType IsNot GetType(ToolStripSeparator) Then
                Dim ti As ToolStripMenuItem = CType(i, ToolStripMenuItem)
                If ti.Name.IndexOf("mnuFavItem") <> 0 AndAlso ti.Name.IndexOf("mnuOpenWithApp") <> 0 Then
                    Dim strKey As String = clsXML.CreateXMLKey(ti.Name)
                    ti.Text = GetLang(strKey, ti.Text, strFormName)
                    InitSubMenuItems(ti, strFormName)
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Walks nested menu items and skips anything that is not a ToolStripMenuItem. Besides the two
    ''' prefixes used elsewhere, names starting with "FavFldrFavFolder" keep their text. Several
    ''' name prefixes map to fixed keys and default texts that every such item shares. Recursion
    ''' still reaches the submenus of items whose own text was skipped.
    ''' </summary>
    Private Shared Sub InitSubMenuItems(ByVal mi As ToolStripMenuItem, ByVal strFormName As String)
        For Each c As Object In mi.DropDownItems

            If TypeOf c Is ToolStripMenuItem Then
                Dim t As ToolStripMenuItem = CType(c, ToolStripMenuItem)
                If t.Name.IndexOf("mnuFavItem") <> 0 AndAlso t.Name.IndexOf("mnuOpenWithApp") <> 0 AndAlso t.Name.IndexOf("FavFldrFavFolder") <> 0 Then
                    ' "FavDeleteFolder" is tested before "FavDelete" because the shorter prefix
                    ' also matches the longer name; swapping the tests would give folder-delete
                    ' items the plain delete text.
                    If t.Name.IndexOf("FavDeleteFolder") = 0 Then

                        t.Text = GetLang("DeleteFolder", "Ordner löschen", strFormName)
                    ElseIf t.Name.IndexOf("FavDelete") = 0 Then

                        t.Text = GetLang("Delete", "löschen", strFormName)
                    ElseIf t.Name.IndexOf("fldrAddFAv") = 0 Then

                        t.Text = GetLang("mnuFavAdd", "hinzufügen", strFormName)
                    ElseIf t.Name.IndexOf("fldrAddFldr") = 0 Then

                        t.Text = GetLang("mnuFavAddFolder", "Ordner hinzufügen", strFormName)
                    Else
                        Dim strKey As String = clsXML.CreateXMLKey(t.Name)
                        t.Text = GetLang(strKey, t.Text, strFormName)
                        strKey = clsXML.CreateXMLKey(t.Name & "_ToolTipText")
                        t.ToolTipText = GetLang(strKey, t.ToolTipText, strFormName)

                    End If


                End If
                InitSubMenuItems(t, strFormName)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Forwards the form's Name to the string overload.
    ''' </summary>
    Public Shared Function FormLoaded(ByRef f As System.Windows.Forms.Form) As Boolean
        Return FormLoaded(f.Name)
    End Function
    ''' <summary>
    ''' The name comparison ignores case under Option Compare Text; with no matching open form, the
    ''' function falls through to its default False.
    ''' </summary>
    Public Shared Function FormLoaded(ByVal frmName As String) As Boolean
        For Each c As Form In Application.OpenForms
            If c.Name = frmName Then Return True

        Next
    End Function

    ''' <summary>
    ''' Returns the first free backup name, which is path plus ".~BAK" and a counter from 0, e.g.
    ''' "a.jpg.~BAK0", or "a.jpg.~BAK1" if that exists. Files are probed as files and folders as
    ''' folders; a path that is neither gets counter 0 directly. For a non-empty path the result
    ''' matches RegExBak, so DeleteBakFiles will accept it.
    ''' </summary>
    Public Shared Function GetBackPath(ByVal path As String) As String
        Dim i As Integer
        If File.Exists(path) Then

            While System.IO.File.Exists(path & ".~BAK" & i)
                i += 1
            End While


        ElseIf DirectoryExists(path) Then
            While DirectoryExists(path & ".~BAK" & i)
                i += 1
            End While


        End If
        Return path & ".~BAK" & i

    End Function

    ''' <summary>
    ''' Turns any exception from Directory.Exists into False and traces start and failure through
    ''' gStatus.
    ''' </summary>
    Private Shared Function DirExists(ByVal path As String) As Boolean
        gStatus = "ClsGlobal.DirExists Start"
        Try
            Return Directory.Exists(path)
        Catch ex As Exception
            gStatus = "ClsGlobal.DirExists Error " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits path on tv's PathSeparator and indexes each level's Nodes by key; e.g.
    ''' "C:\Photos\2020" with separator "\" walks the keys "C:", "Photos" and "2020". The
    ''' TreeNodeCollection string indexer looks up by node Name and returns Nothing when absent, so
    ''' a missing level yields Nothing, as does an empty path.
    ''' </summary>
    Public Shared Function FindTreePath(ByVal tv As TreeView, ByVal path As String) As TreeNode
        Dim RootNode As TreeNode
        Dim parts() As String
        Dim i As Integer
        If Not String.IsNullOrEmpty(path) Then
            parts = path.Split(New String() {tv.PathSeparator}, StringSplitOptions.None)
            If parts.GetUpperBound(0) > -1 Then

                i = 0
                RootNode = tv.Nodes(parts(i))
                For i = 1 To parts.GetUpperBound(0)
                    If RootNode Is Nothing Then Exit For
                    RootNode = RootNode.Nodes(parts(i))
                Next i
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
        Return RootNode

    End Function
    ''' <summary>
    ''' Registers or removes the program as an AutoPlay handler for arriving pictures, returning
    ''' True on success and False otherwise. Three registry pieces are written or deleted in order:
    ''' a ProgID key named Name with open and import commands, a handler entry that points AutoPlay
    ''' at that ProgID's import verb, and a value under ShowPicturesOnArrival that lists the handler
    ''' for that event. The outcome is stored as the RegAutoPlay setting, and blnExternal suppresses
    ''' the logon prompt.
    ''' </summary>
    Public Shared Function AutoPlayHandler(ByVal Name As String, ByVal path As String, ByVal blnRemove As Boolean, Optional ByVal blnExternal As Boolean = False) As Boolean
        gStatus = "ClsGlobal.AutoPlayHandler Start"

        ' This compares the major version number. This
        ' branch writes machine-wide keys and needs administrator rights; the other branch
        ' writes under HKEY_CURRENT_USER.
        If Environment.OSVersion.Version.Major < 6 Then
            If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then

                Try
                    If Not blnRemove Then

                        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(Name, RegistryKeyPermissionCheck.ReadWriteSubTree)

                            Using subKey = key.CreateSubKey("shell\import\command")
                                ' The import verb runs the program as "path" "-i" "%1", with the
                                ' shell replacing %1 by the file or device path; the open verb
                                ' passes only "%1".
                                subKey.SetValue(Nothing, """" & path & """" & " """ & "-i" & """" & " """ & "%1" & """")
                            End Using

                            Using subKey = key.CreateSubKey("shell\open\command")
                                subKey.SetValue(Nothing, """" & path & """" & " """ & "%1" & """")
                            End Using
                        End Using


                    Else
                        ' On this branch each removal step swallows its own errors, so one missing
                        ' key does not stop the others.
                        Try
                            Registry.ClassesRoot.DeleteSubKeyTree(Name)

                        Catch
                        End Try
                    End If

                    If Not blnRemove Then
                        ' InvokeProgID and InvokeVerb link the handler to the ProgID created above
                        ' and to its import command.
                        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey).CreateSubKey("Handlers\" & Name & "AutoPlay", RegistryKeyPermissionCheck.ReadWriteSubTree)

                            key.SetValue("Action", "BrabeTro")
                            key.SetValue("DefaultIcon", path)
                            key.SetValue("InvokeProgID", Name)
                            key.SetValue("InvokeVerb", "import")
                            key.SetValue("Provider", "BrabeTro")

                        End Using

                    Else
                        Try
                            Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\Handlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete).DeleteSubKey(Name & "AutoPlay")

                        Catch
                        End Try
                    End If
                    If Not blnRemove Then
                        ' HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\EventHandlers\ShowPicturesOnArrival

                        Using subKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey).CreateSubKey("EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree)
                            subKey.SetValue(Name & "AutoPlay", String.Empty)
                        End Using
                        ' The Boolean is converted to its text form for SaveSetting's String
                        ' parameter.
                        SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", True)
                    Else
                        Using subKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                            Try
                                subKey.DeleteValue(Name & "AutoPlay")
                            Catch
                            End Try
                        End Using
                        SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", False)
                    End If
                    AutoPlayHandler = True


                Catch ex As UnauthorizedAccessException
                    MessageBox.Show(GetLang("AdminRightsrequired", "Sie müssen Administrator sein, um die Registry zu verändern!"), "Admin required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "ClsGlobal.AutoPlayHandler")
                End Try
            ElseIf Not blnExternal Then
                If MessageBox.Show(GetLang("LoginAsAdmin", "Zum setzen des AutoPlay-Handlers sind Administratorrechte erforderlich!" & vbNewLine & "Möchten Sie sich als Administrator anmelden?"), "Admin required!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Using d As New frmLogon
                        ' The logon dialog repeats until the helper succeeds or the user cancels.
                        ' The helper program beside the executable receives Name, path and
                        ' blnRemove as three quoted arguments with quotes removed from the values,
                        ' and runs under the entered account. UseShellExecute must be False for
                        ' the user name and password to apply. A helper that does not exit within
                        ' 30 seconds counts as a failure, shown in a message box, and the dialog
                        ' appears again.
                        While d.ShowDialog = DialogResult.OK
                            Dim cmd As String = """" & Replace(Name, """", "") & """ """ & Replace(path, """", "") & """ """ & blnRemove & """"
                            Dim Pass As New Security.SecureString
                            ' The password is copied character by character into a SecureString
                            ' because ProcessStartInfo.Password takes that type.
                            For Each c As Char In d.txtPassword.Text.ToCharArray
                                Pass.AppendChar(c)
                            Next
                            Dim ps As New ProcessStartInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "prjRegisterApp.exe"), cmd)
                            With ps
                                .Password = Pass

                                .UserName = d.txtUserName.Text
                                .Domain = ""
                                .CreateNoWindow = True
                                .UseShellExecute = False


                            End With
                            Try
                                Using p As System.Diagnostics.Process = Process.Start(ps)
                                If p.WaitForExit(30000) Then
                                    AutoPlayHandler = True
                                    Exit While
                                Else

                                    Throw New ApplicationException("RegisterApp failed!")
                                End If
                                End Using


                            Catch ex As Exception
                                MsgBox(ex.Message)

                            End Try
                        End While
                    End Using
                End If
            End If
        Else


            ' Per-user branch that writes the same three pieces under HKEY_CURRENT_USER. Removal
            ' steps here do not swallow errors individually, so a missing key ends in the general
            ' handler and the function returns False.
            Try
                If Not blnRemove Then
                    Using classesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey)
                    Using key As RegistryKey = classesKey.CreateSubKey(Name, RegistryKeyPermissionCheck.ReadWriteSubTree)
                        Using subKey = key.CreateSubKey("shell\import\command")
                            subKey.SetValue(Nothing, """" & path & """" & " """ & "-i" & """" & " """ & "%1" & """")
                        End Using
                        Using subKey = key.CreateSubKey("shell\open\command")
                            subKey.SetValue(Nothing, """" & path & """" & " """ & "%1" & """")
                        End Using
                    End Using
                    End Using

                Else
                    Using classesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                        classesKey.DeleteSubKeyTree(Name)
                    End Using
                End If



                If Not blnRemove Then
                    Using handlersKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey)
                    Using key As RegistryKey = handlersKey.CreateSubKey("Handlers\" & Name & "AutoPlay", RegistryKeyPermissionCheck.ReadWriteSubTree)

                        key.SetValue("Action", "BrabeTro")
                        key.SetValue("DefaultIcon", path)
                        key.SetValue("InvokeProgID", Name)
                        key.SetValue("InvokeVerb", "import")
                        key.SetValue("Provider", "BrabeTro")

                    End Using
                    End Using

                Else
                    Using handlersKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\Handlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                        handlersKey.DeleteSubKey(Name & "AutoPlay")
                    End Using


                End If


                If Not blnRemove Then
                    Using handlersKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey)
                    Using subKey = handlersKey.CreateSubKey("EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        subKey.SetValue(Name & "AutoPlay", String.Empty)

                    End Using
                    End Using
                    SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", True)

                Else
                    Using subKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                        subKey.DeleteValue(Name & "AutoPlay")
                    End Using
                    SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", False)

                End If
                AutoPlayHandler = True


            Catch ex As UnauthorizedAccessException
                MessageBox.Show(GetLang("AdminRightsrequired", "Sie müssen Administrator sein, um die Registry zu verändern!"), "Admin required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "ClsGlobal.AutoPlayHandler")
            End Try
        End If


    End Function

    ''' <summary>
    ''' Event data carrying a folder or file path; Cancel is a public flag that handlers can set.
    ''' </summary>
    Public Class FolderSelectedEventArgs
        Inherits EventArgs

        Public Folder As String
        Public Cancel As Boolean
        Public Sub New(ByVal pFolder As String)
            Folder = pFolder
        End Sub
    End Class

    ''' <summary>
    ''' Version of the running application assembly, as text.
    ''' </summary>
    Public Shared ReadOnly Property AppVersion() As String
        Get
            Return My.Application.Info.Version.ToString

        End Get
    End Property
    ''' <summary>
    ''' Rewrites path with the names as stored on disk, from the deepest folder up to the root. At
    ''' each level the parent is listed with the folder's own name as the search pattern, and the
    ''' first hit overwrites the start of path through Mid. Example: "c:\photos\summer" becomes
    ''' "c:\photos\Summer", then "c:\Photos\Summer"; the root stays as given. A level that cannot be
    ''' listed is skipped.
    ''' </summary>
    Public Shared Function CorrectDir(ByVal path As String) As String

        ' Check if the path given by a user really exists.


        Dim PathToCheck As String = path
        Dim LastPath As String = ""
        While PathToCheck <> IO.Path.GetPathRoot(path)
            Try
                'wenn ich das weglasse komme ich ganz nach oben !!!!
                LastPath = IO.Path.GetDirectoryName(PathToCheck)
                Dim ChildPath As String = System.IO.Directory.GetDirectories(LastPath, IO.Path.GetFileName(PathToCheck))(0)

                Mid(path, 1, ChildPath.Length) = ChildPath
            Catch
            End Try
            PathToCheck = LastPath
        End While

        Return path
    End Function

    ''' <summary>
    ''' Subject and Body are percent-encoded, so line breaks become %0D and %0A. Attachments
    ''' are quoted and joined with spaces into one "attachment" parameter.
    ''' </summary>
    Public Shared Sub Mailto(ByVal address As String, ByVal Subject As String, ByVal Body As String, Optional ByVal attachments As String() = Nothing, Optional ByVal c As Control = Nothing, Optional ByVal blnWait As Boolean = False)

        ' Each non-empty attachment path is wrapped in double quotes and separated from the
        ' previous one by a space.
        Dim sAttachments As String = ""
        If attachments IsNot Nothing Then
            For Each sAttachment As String In attachments
                If Not String.IsNullOrEmpty(sAttachment) Then
                    If sAttachments.Length > 0 Then sAttachments &= " "
                    sAttachments &= ("""" & sAttachment & """")
                End If
            Next
        End If
        Body = Uri.EscapeDataString(Body)
        Body = Body.Replace(vbCr, "%0D")
        Body = Body.Replace(vbLf, "%0A")
        ' address is inserted as given, without escaping, and the attachment parameter is added
        ' only when at least one path was given.
        Dim mailToLink As String = "mailto:" & address & "?subject=" & Uri.EscapeDataString(Subject) & "&body=" & Body & "" & If(Not String.IsNullOrEmpty(sAttachments), "&attachment=" & sAttachments & "", "")
        If c IsNot Nothing Then c.Cursor = Cursors.WaitCursor
        gStatus = "Mailto: " & mailToLink
        Try
            ' For a mailto: string, Process.Start hands the link to the shell's default handler.
            ' It returns Nothing when no new process is started, e.g. when a running mail program
            ' takes the link, and the Else branch handles that case.
            Dim p As Process = Process.Start(mailToLink)

            If p IsNot Nothing Then

                ' With blnWait the method blocks up to 200 seconds for the mail program to exit
                ' and then offers to kill it; otherwise it waits at most 30 seconds for the
                ' program to accept input.
                If blnWait Then
                    If p.WaitForExit(200000) Then
                        If c IsNot Nothing Then c.Cursor = Cursors.Default

                    ElseIf MessageBox.Show(GetLang("KillProzessMail", "Möchten sie das Mailprogramm beenden?"), "Kill process", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        If c IsNot Nothing Then c.Cursor = Cursors.Default

                        p.Kill()
                    End If
                Else
                    If p.WaitForInputIdle(30000) Then

                        If c IsNot Nothing Then c.Cursor = Cursors.Default
                    Else
                        If c IsNot Nothing Then c.Cursor = Cursors.Default
                    End If

                End If
                p.Dispose()
                Exit Sub
            Else

                ' Without a process to wait on, the user confirms in a message box that the mail
                ' was sent.
                If blnWait Then
                    MsgBox(GetLang("MakeNecessaryAction", "Senden Sie die E-Mail und klicken Sie dann auf OK"))
                End If
                If c IsNot Nothing Then c.Cursor = Cursors.Default
            End If


        Catch ex As Exception
            gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "clsGlobal.Mailto", False))
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Shared Sub SendToThunderBird(ByVal attachments() As String, ByVal SendToCommand As String, Optional ByVal c As Control = Nothing)
        If String.IsNullOrEmpty(SendToCommand) Then Throw New ApplicationException("SendToCommand invalid!")
        Dim sAttachments As String = "-compose ""attachment='"
        If attachments IsNot Nothing Then
            For Each sAttachment As String In attachments
                sAttachments &= (If(sAttachments.Length = 22, "", ",") & "file:///" & sAttachment & "")
            Next
        End If
        sAttachments &= "'"""

        Dim PS As New ProcessStartInfo(SendToCommand, sAttachments)
        With PS
            .CreateNoWindow = False
            .WindowStyle = ProcessWindowStyle.Normal

        End With

        If c IsNot Nothing Then c.Cursor = Cursors.WaitCursor

        Try
            Using p As Process = Process.Start(PS)
                If p IsNot Nothing Then
                    If p.WaitForExit(500000) Then
                        If c IsNot Nothing Then c.Cursor = Cursors.Default
                    ElseIf MsgBox(GetLang("KillProzessMail", "Möchten sie das Mailprogramm beenden?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        If c IsNot Nothing Then c.Cursor = Cursors.Default
                        p.Kill()
                    End If
                End If
                MsgBox(GetLang("MakeNecessaryAction", "Senden Sie die E-Mail und klicken Sie dann auf OK"))
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' The Finally resets the cursor on every path, including exceptions.
            If c IsNot Nothing Then c.Cursor = Cursors.Default
        End Try

    End Sub
    ''' <summary>
    ''' Sends through an SmtpClient created without arguments, so host and port come from the
    ''' application configuration. A fixed placeholder address serves as sender, and as recipient
    ''' when address is empty. Send failures are shown in a message box; an attachment that cannot
    ''' be opened throws out of the method before sending.
    ''' </summary>
    Public Shared Sub SendMail(ByVal address As String, ByVal Subject As String, ByVal Body As String, Optional ByVal attachments As String() = Nothing, Optional ByVal c As Control = Nothing)

        Dim sAttachments As String = ""

        ' Turning CRLF into LF first and then every LF into CRLF makes mixed line endings uniform
        ' without doubling the CR, e.g. "a\r\nb\nc" becomes "a\r\nb\r\nc".
        Body = Body.Replace(vbCrLf, vbLf)
        Body = Body.Replace(vbLf, vbCrLf)

        ' The Using blocks dispose the message and the client after sending, which releases the
        ' attachment files.
        Using _Mail As New System.Net.Mail.MailMessage("noreply@test.org", If(String.IsNullOrEmpty(address), "test@test.org", address), Subject, Body)

        If attachments IsNot Nothing Then
            For Each sAttachment As String In attachments
                If Not String.IsNullOrEmpty(sAttachment) Then

                    _Mail.Attachments.Add(New System.Net.Mail.Attachment(sAttachment))
                End If
            Next
        End If
        Using smtpServer As New System.Net.Mail.SmtpClient

        Try
            smtpServer.Send(_Mail)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        End Using
        End Using
    End Sub
    ''' <summary>
    ''' Changes s in place. A flag is raised at index 0 and at every multiple of Margin, and the
    ''' next space at or after that point becomes a carriage return. Example, Margin 10 and "aaaa
    ''' bbbbbbbb cc": the space at 4 becomes CR through the flag from index 0, index 10 raises the
    ''' flag again, and the space at 13 becomes CR. Only spaces are replaced, so words stay whole
    ''' and the length is unchanged.
    ''' </summary>
    Public Shared Sub LineBreak(ByRef s As String, Optional ByVal Margin As Integer = 80)
        Dim blnSpaceafterBreak As Boolean
        For i As Integer = 0 To s.Length - 1
            If i Mod Margin = 0 Then blnSpaceafterBreak = True
            If blnSpaceafterBreak AndAlso s.Substring(i, 1) = " " Then
                Mid(s, i + 1, 1) = vbCr
                blnSpaceafterBreak = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds, updates or removes a five-digit "_NNNNN_" prefix; the underscores in the format string
    ''' are literal. Count 7 gives "_00007_", so "a.jpg" becomes "_00007_a.jpg", a later call with 8
    ''' yields "_00008_a.jpg", and blnRemove strips it back to "a.jpg".
    ''' </summary>
    Public Shared Function Number(ByVal Count As Long, ByVal Text As String, Optional ByVal blnRemove As Boolean = False) As String
        Dim rslt As String
        Dim reg As New System.Text.RegularExpressions.Regex("^_\d{5}_")
        Dim m As System.Text.RegularExpressions.Match = reg.Match(Text)
        If m.Success Then
            If Not blnRemove Then
                If m.Value <> Count.ToString("_00000_") Then
                    rslt = reg.Replace(Text, Count.ToString("_00000_"))
                Else
                    rslt = Text

                End If
            Else
                rslt = reg.Replace(Text, "")
            End If
        Else
            If Not blnRemove Then
                rslt = Count.ToString("_00000_") & Text
            Else
                rslt = Text
            End If
        End If
        Return rslt
    End Function
    ''' <summary>
    ''' The lists are equal only with the same count and matching strings at each index, compared
    ''' case-insensitively under Option Compare Text, so order matters; a Nothing list is never
    ''' equal, not even to another Nothing.
    ''' </summary>
    Public Shared Function StringCollectionEquals(ByRef List1 As StringCollection, ByRef List2 As StringCollection) As Boolean
        If List1 Is Nothing OrElse List2 Is Nothing Then Return False

        If List1.Count <> List2.Count Then Return False
        For i As Integer = 0 To List1.Count - 1
            If List1(i) <> List2(i) Then Return False
        Next
        Return True

    End Function

    Public Delegate Function DirectoryExistsDelegate(ByVal Path As String) As Boolean

    ''' <summary>
    ''' Wraps a ToolStripProgressBar so that out-of-range values are ignored instead of raising
    ''' ArgumentOutOfRangeException; a value inside Minimum..Maximum is applied and also makes the
    ''' bar visible.
    ''' </summary>
    Public Class NonErrorToolStripProgressBar
        Private _tspb As ToolStripProgressBar
        Sub New(ByVal Child As ToolStripProgressBar)
            _tspb = Child
        End Sub
        ReadOnly Property Child() As ToolStripProgressBar
            Get
                Return _tspb
            End Get
        End Property
        Property Value() As Integer
            Get
                Return _tspb.Value
            End Get
            Set(ByVal value As Integer)
                ' Example: with Minimum 0 and Maximum 5, setting 6 changes nothing and does not
                ' show the bar.
                If value >= _tspb.Minimum AndAlso value <= _tspb.Maximum Then
                    _tspb.Value = value
                    _tspb.Visible = True
                End If
            End Set
        End Property
        Property Visible() As Boolean
            Get
                Return _tspb.Visible

            End Get
            Set(ByVal value As Boolean)
                _tspb.Visible = value
            End Set
        End Property
        Property Minimum() As Integer
            Get
                Return _tspb.Minimum

            End Get
            Set(ByVal value As Integer)
                _tspb.Minimum = value
            End Set
        End Property
        Property Maximum() As Integer
            Get
                Return _tspb.Maximum

            End Get
            Set(ByVal value As Integer)
                _tspb.Maximum = value
            End Set
        End Property

    End Class
    Public Enum enumCopyMove
        undefined = 0
        copy = 1
        move = 2
        link = 3
        cancel = 4
    End Enum

    ''' <summary>
    ''' Must be assigned before DeleteBakFiles runs, which uses it without a Nothing check.
    ''' </summary>
    Public Shared Property gStatusProgressbar() As NonErrorToolStripProgressBar
        Get
            Return _StatusProgressbar
        End Get
        Set(ByVal value As NonErrorToolStripProgressBar)
            _StatusProgressbar = value
        End Set
    End Property
    ''' <summary>
    ''' The label that SetStatusLabel writes to; until it is set, SetStatusLabel does nothing.
    ''' </summary>
    Public Shared Property gStatusLabel() As ToolStripStatusLabel
        Get
            Return _StatusLabel
        End Get
        Set(ByVal value As ToolStripStatusLabel)
            _StatusLabel = value

        End Set
    End Property

    ''' <summary>
    ''' Loaded lazily from LangSettingsPath on first read. The new document is stored before Load
    ''' runs, so if loading fails the exception reaches the caller but later reads return the empty
    ''' document. Assigning replaces the translations used by GetLang and SaveLangSetting.
    ''' </summary>
    Public Shared Property LangSettings() As XmlDocument

        Get
            If _LangSettings Is Nothing Then
                ' Lädt diese Datei in DokumentElement
                _LangSettings = New XmlDocument
                _LangSettings.Load(LangSettingsPath)
            End If

            Return _LangSettings
        End Get
        Set(ByVal value As XmlDocument)
            _LangSettings = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults lazily to My.Application.Log; assigning another log redirects all gLog calls in
    ''' this file.
    ''' </summary>
    Public Shared Property gLog() As Logging.Log
        Get
            If _gLog Is Nothing Then
                _gLog = My.Application.Log
            End If
            Return _gLog
        End Get
        Set(ByVal value As Logging.Log)
            _gLog = value
        End Set
    End Property

#Region "contextmenu"
    Public Shared Property SelectedContextMenu() As ContextMenuStrip
        Get
            Return _SelectedContextMenu
        End Get
        Set(ByVal value As ContextMenuStrip)
            _SelectedContextMenu = value
        End Set
    End Property
#End Region

    Public Shared Folders As New clsCol.clsColFolder

End Class
