' Holds the application-wide shared state and helpers of a WinForms picture program: undo and redo
' lists, a translation table kept in an XML document, settings kept in an XML file as
' root/AppName/Section/Key, file-system watchers keyed by folder, generated backup, copy and temp
' file names, status output, and mail and AutoPlay registration. Translation runs InitLang over a
' control tree, GetLang for each text, and SaveLangSetting into LangSettings, which loads from
' LangSettingsPath on first read. Undo changes go through AddToUndo and AddToRedo, each raising
' UndoChanged or RedoChanged; dropped redo entries queue their backups in colBakFiles until
' DeleteBakFiles runs. gApplication, gStatusProgressbar and LangSettingsPath must be assigned
' before DoEvents, DeleteBakFiles and the first lookup. With Option Compare Text, every = and <>
' on strings here ignores case.
Option Compare Text
Option Explicit On
Option Strict On
Imports LibBrabeTro.clsCol
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports Microsoft.VisualBasic.Logging
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Win32
Imports System.Security.AccessControl

Partial Public Class ClsGlobal
    ''' <summary>
    ''' Full path of the settings XML file. GetSetting and SaveSetting set it to
    ''' BrabeTroSettings.XML in the application folder when it is empty; EnumSetting and
    ''' DeleteSetting load it exactly as it stands.
    ''' </summary>
    Public Shared gPhotoPrinterSettingsPath As String
    Public Const cRawSize As String = "$Size"
    Public Const cRawTmpFile As String = "$Thumb"
    Public Const cRawFileName As String = "$RAWFiles"
    ''' <summary>
    ''' Last answer from the overwrite dialog in SaveLangSetting. Once it is alwaysyes or alwaysno,
    ''' the dialog is not shown again for as long as the value is kept.
    ''' </summary>
    Public Shared LangYesNoAlw As dlgYesNoAlways.enumYesNoAlways
    ''' <summary>
    ''' Suppresses the message box that setting gStatus would otherwise show while gMsgBox is True.
    ''' </summary>
    Public Shared gNoMsgBox As Boolean
    Public Shared gShutdown As Boolean
    Public Shared gDelete As Boolean
    Public Shared gBLNEsc As Boolean
    Public Shared gblnDontSelectFocus As Boolean
    Public Shared LangSettingsPath As String
    Public Shared PromptToSaveChanges As Boolean
    Public Shared blnMultiThread As Boolean
    ''' <summary>
    ''' Sizes the maximum count of the semaphore in WaitForReadWritable as gmaxThreadCount + 2. That
    ''' semaphore is Static, so this value is read only on the first call.
    ''' </summary>
    Public Shared gmaxThreadCount As Integer
    ''' <summary>
    ''' The extensions are run together with their dots and no separator, so code can test for an
    ''' extension with a substring search on this one string.
    ''' </summary>
    Public Const cpicExt As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm"
    ''' <summary>
    ''' Backing field that is public. Reading it directly skips the message box that the
    ''' blnPrintingEnabled getter shows while printing is off.
    ''' </summary>
    Public Shared _blnPrintingEnabled As Boolean
    Public Shared SendToPathThunderBird As String
    Public Shared blnGetAllOnAddFolder As Boolean
    Private Shared _SelectedContextMenu As ContextMenuStrip

    ''' <summary>
    ''' Raised with a Nothing sender after each change that adds to or removes from Undo, whether at
    ''' the top level or in a Subitems list.
    ''' </summary>
    Public Shared Event UndoChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
    Public Shared Event RedoChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised through RaiseCloseAllOpenFiles; the Folder field of the arguments then holds a file
    ''' path rather than a folder.
    ''' </summary>
    Public Shared Event CloseAllOpenFiles(ByVal Sender As Object, ByVal e As FolderSelectedEventArgs)
    Public Shared Event FolderAdded(ByVal Sender As Object, ByVal e As FolderSelectedEventArgs)

    Public Shared Property SelectedContextMenu() As ContextMenuStrip
        Get
            Return _SelectedContextMenu
        End Get
        Set(ByVal value As ContextMenuStrip)
            _SelectedContextMenu = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this while the value is False shows the no-printer message box every time, so even a
    ''' plain check is visible to the user. The stored value is returned in both cases.
    ''' </summary>
    Public Shared Property blnPrintingEnabled() As Boolean
        Get
            If _blnPrintingEnabled Then
                Return _blnPrintingEnabled
            Else
                MsgBox(GetLang("NoPrinterInstalled", "Es ist kein Drucker installiert. Bitte installieren Sie einen Drucker!"))
                Return _blnPrintingEnabled
            End If

        End Get
        Set(ByVal value As Boolean)
            _blnPrintingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Undo and Redo hold clsUndo entries. An entry added with a Parent goes into that parent's
    ''' Subitems instead of the top-level list, which groups several steps into one.
    ''' </summary>
    Public Shared Undo As New clsCol.clsColUndo()
    Public Shared Redo As New clsCol.clsColUndo()
    Public Shared colstrLVItemNotUpdate As New System.Collections.Specialized.StringCollection
    ''' <summary>
    ''' Loads from LangSettingsPath on the first read. The new document is assigned before Load, so
    ''' if Load throws, later reads return the empty document without trying again. SaveLangSetting
    ''' changes this document in memory only.
    ''' </summary>
    Public Shared Property LangSettings() As XmlDocument
        Get
            If _LangSettings Is Nothing Then
                _LangSettings = New XmlDocument
                _LangSettings.Load(LangSettingsPath)
            End If
            Return _LangSettings
        End Get
        Set(ByVal value As XmlDocument)
            _LangSettings = value
        End Set
    End Property

    Public Shared gDebug As Boolean
    Public Shared gNoDB As Boolean
    Public Shared gMsgBox As Boolean
    Public Shared gWIN32 As Boolean
    Public Shared gThrowEx As Boolean
    ''' <summary>
    ''' LastKey, LastFormname and LastResult form a one-entry cache for GetLang; the Language setter
    ''' clears all three.
    ''' </summary>
    Public Shared LastKey As String
    Public Shared LastFormname As String
    Public Shared LastResult As String
    Public Shared gblnUpdateAvailable As Boolean
    Public Shared gblnUpdateHTTP As Boolean
    Private Shared _StatusLabel As ToolStripStatusLabel

    ''' <summary>
    ''' Wrapper around the status progress bar. DeleteBakFiles uses it without a Nothing check, so
    ''' it must be set first.
    ''' </summary>
    Public Shared Property gStatusProgressbar() As NonErrorToolStripProgressBar
        Get
            Return _StatusProgressbar
        End Get
        Set(ByVal value As NonErrorToolStripProgressBar)
            _StatusProgressbar = value
        End Set
    End Property

    Private Shared _StatusProgressbar As NonErrorToolStripProgressBar
    Private Shared _gStatus As String

    ''' <summary>
    ''' Lets SetStatusLabel call itself again on the UI thread through Control.Invoke.
    ''' </summary>
    Private Delegate Sub TextDelegate(ByVal s As String)
    Const ClassName As String = "ClsGlobal"
    ''' <summary>
    ''' None is only another name for undefined; both have the value 0.
    ''' </summary>
    Public Enum enumCopyMove
        undefined
        None = undefined
        copy
        move
        link
        cancel
    End Enum
    ''' <summary>
    ''' The message pump that DoEvents drives. It must be assigned before DoEvents is called.
    ''' </summary>
    Public Shared gApplication As WindowsFormsApplicationBase
    Private Shared _LangSettings As XmlDocument
    ''' <summary>
    ''' Matches any name with at least one character and then ".~BAK" and digits, the form
    ''' GetBackPath produces, for example "a.jpg.~BAK0". It is not anchored, so text after the
    ''' digits also matches. DeleteBakFiles deletes only paths that match it.
    ''' </summary>
    Public Shared RegExBak As New Regex(".+\.~BAK\d+")
    ''' <summary>
    ''' Like RegExBak, but at least one character must follow the digits, for example "a.~BAK2.jpg".
    ''' </summary>
    Public Shared RegExBakExt As New Regex(".+\.~BAK\d+.+")
    ''' <summary>
    ''' Thumbnail names such as "x_Thumb3.jpg", matched without regard to case.
    ''' </summary>
    Public Shared RegExThumb As New Regex(".+_Thumb\d+\.jpg", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Anchored at both ends, so only a whole line like "total 12" matches.
    ''' </summary>
    Public Shared RegExTotal As New Regex("^total\s\d+$")
    ''' <summary>
    ''' Rolling trace of recent gStatus values, one per line, trimmed by the gStatus setter.
    ''' </summary>
    Public Shared gStatusCache As String
    ''' <summary>
    ''' A stream that WaitForReadWritable closes when its Name equals the path being waited on, so
    ''' that a lock held through this field does not block the wait.
    ''' </summary>
    Public Shared gStream As FileStream
    Public Shared gcutNode, gcopiedNode As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Watchers looked up by folder path through Contains, Item and Remove. The Watchers methods
    ''' keep this collection in step with folders that are renamed or disabled.
    ''' </summary>
    Public Shared colFSWatcher As New clsCol.clsColFSWatcher()
    ''' <summary>
    ''' Backup paths queued by RemoveFromRedo and deleted, then cleared, by DeleteBakFiles.
    ''' </summary>
    Public Shared colBakFiles As New StringCollection
    Public Shared iFolder As Integer
    Public Shared blnDropped As Boolean

    Public Shared Property gStatusLabel() As System.Windows.Forms.ToolStripStatusLabel
        Get
            Return _StatusLabel
        End Get
        Set(ByVal value As System.Windows.Forms.ToolStripStatusLabel)
            _StatusLabel = value
        End Set
    End Property
    Private Shared _gLog As Log
    ''' <summary>
    ''' Falls back to My.Application.Log on first read if no log was assigned.
    ''' </summary>
    Public Shared Property gLog() As Log
        Get
            If _gLog Is Nothing Then _gLog = My.Application.Log
            Return _gLog
        End Get
        Set(ByVal value As Log)
            _gLog = value
        End Set
    End Property

    Public Shared ReadOnly Property AppVersion() As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    Public Shared Folders As New clsColFolder

    Public Shared Function CorrectDir(ByVal path As String) As String
        Dim sPath As String = path
        Dim sParent As String = ""
        While sPath <> System.IO.Path.GetPathRoot(path)
            Try
                sParent = System.IO.Path.GetDirectoryName(sPath)
                Dim sDir As String = Directory.GetDirectories(sParent, System.IO.Path.GetFileName(sPath))(0)
                ' The Mid statement overwrites only sDir.Length characters in place. The found
                ' name differs only in case, so the rest of path, including deeper levels already
                ' corrected, is kept.
                Mid(path, 1, sDir.Length) = sDir
            Catch
            End Try
            sPath = sParent
        End While
        Return path
    End Function

    Public Shared Sub RaiseCloseAllOpenFiles(ByVal Sender As Object, ByVal File As String)
        RaiseEvent CloseAllOpenFiles(Sender, New FolderSelectedEventArgs(File))
    End Sub
    Public Shared Sub RaiseFolderAdded(ByVal Sender As Object, ByVal Folder As String)
        RaiseEvent FolderAdded(Sender, New FolderSelectedEventArgs(Folder))
    End Sub

    ''' <summary>
    ''' Pumps window messages through gApplication until Ticks (100 ns units) have passed; with 0 it
    ''' pumps once, since the test comes after the first pass. Example: 5,000,000 pumps for about
    ''' half a second. The Static depth and owner are shared by every call on every thread.
    ''' Exceptions are logged and swallowed.
    ''' </summary>
    Public Shared Sub DoEvents(Optional ByVal Ticks As Long = 0)
        Static intCallDepth As Integer
        Static intOwnerThread As Integer
        Dim t As Long = Now.Ticks
        Try
            ' Ticks are 100 ns each, so 20,000,000 is two seconds. A caller on another thread
            ' that arrives while a call is pumping spins here. After two seconds the depth is
            ' forced to zero, so a stale count cannot block forever. A nested call from the
            ' pumping thread itself goes on at once, because the outer call cannot return in
            ' the meantime.
            While intCallDepth > 0 AndAlso intOwnerThread <> System.Threading.Thread.CurrentThread.ManagedThreadId
                System.Threading.Thread.Sleep(0)
                If Now.Ticks - t >= 20000000 Then
                    intCallDepth = 0
                End If
            End While

            intCallDepth = intCallDepth + 1
            ' The owner is recorded so that callers on other threads wait in the loop above, while
            ' nested calls from this same thread go straight through.
            intOwnerThread = System.Threading.Thread.CurrentThread.ManagedThreadId
            t = Now.Ticks
            Do
                gApplication.DoEvents()
            Loop Until Now.Ticks - t > Ticks
        Catch ex As Exception
            Try
                gLog.WriteException(ex)
            Catch
            End Try
        Finally
            ' Runs on the error path too, so the depth count stays balanced after an exception in
            ' the pump.
            intCallDepth = intCallDepth - 1
        End Try
    End Sub

    ''' <summary>
    ''' Builds a clsUndo entry and adds it to Undo, or to Parent.Subitems when a Parent is given,
    ''' then raises UndoChanged once. With DontAdd the entry is only returned, nothing is stored and
    ''' no event is raised, so the caller can fill it and hand it to the two-argument overload
    ''' later.
    ''' </summary>
    Public Shared Function AddToUndo(ByVal Origpath As String, ByVal backPath As String, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal DontAdd As Boolean = False, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        ' The constructor takes the backup path before the original path, the reverse of this
        ' method's parameter order.
        Dim r As clsUndo = New clsUndo(Action, ActionType, backPath, Origpath, SelLVItem, SelPath, Image, OldName)
        If Not DontAdd Then
            If Parent Is Nothing Then
                Undo.Add(r)
            Else
                Parent.Subitems.Add(r)
            End If
            RaiseEvent UndoChanged(Nothing, New System.EventArgs)
        End If
        Return r
    End Function
    ''' <summary>
    ''' Same rules as the path overload, but the original and backup locations are FTP/WebDAV
    ''' property sets, passed to the constructor with the backup first.
    ''' </summary>
    Public Shared Function AddToUndo(ByVal ftpPropsOrig As clsFTPWebDav.FTPProps, ByVal ftpPropsBak As clsFTPWebDav.FTPProps, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal DontAdd As Boolean = False, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        Dim r As clsUndo = New clsUndo(Action, ActionType, ftpPropsBak, ftpPropsOrig, SelLVItem, SelPath, Image, OldName)
        If Not DontAdd Then
            If Parent Is Nothing Then
                Undo.Add(r)
            Else
                Parent.Subitems.Add(r)
            End If
            RaiseEvent UndoChanged(Nothing, New System.EventArgs)
        End If
        Return r
    End Function
    ''' <summary>
    ''' Stores an entry that was built earlier, for example with DontAdd, under the same top-level
    ''' or Parent rule, and raises UndoChanged.
    ''' </summary>
    Public Shared Sub AddToUndo(ByRef clsUndo As clsUndo, ByRef Parent As clsUndo)
        If Parent Is Nothing Then
            Undo.Add(clsUndo)
        Else
            Parent.Subitems.Add(clsUndo)
        End If

        RaiseEvent UndoChanged(Nothing, New System.EventArgs)
    End Sub


    ''' <summary>
    ''' Swaps references when a list view item has been replaced. Only top-level entries are
    ''' scanned; entries inside Subitems keep the old item.
    ''' </summary>
    Public Shared Sub ReplaceLVItemInUndo(ByVal OldLVItem As ListViewItem, ByVal NewLVitem As ListViewItem)
        Dim r As clsUndo
        For Each r In Undo
            If r.SelLVItem Is OldLVItem Then
                r.SelLVItem = NewLVitem
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same replacement for the top-level Redo entries.
    ''' </summary>
    Public Shared Sub ReplaceLVItemInRedo(ByVal OldLVItem As ListViewItem, ByVal NewLVitem As ListViewItem)
        Dim r As clsUndo
        For Each r In Redo
            If r.SelLVItem Is OldLVItem Then
                r.SelLVItem = NewLVitem
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike AddToUndo, there is no DontAdd: the entry is always stored and RedoChanged always
    ''' raised.
    ''' </summary>
    Public Shared Function AddToRedo(ByVal Origpath As String, ByVal backPath As String, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        Dim r As clsUndo = New clsUndo(Action, ActionType, backPath, Origpath, SelLVItem, SelPath, Image, OldName)
        If Parent Is Nothing Then
            Redo.Add(r)
        Else
            Parent.Subitems.Add(r)
        End If

        RaiseEvent RedoChanged(Nothing, New System.EventArgs)
        Return r
    End Function
    Public Shared Function AddToRedo(ByVal ftpPropsOrig As clsFTPWebDav.FTPProps, ByVal ftpPropsBak As clsFTPWebDav.FTPProps, ByVal Action As String, ByVal ActionType As clsUndo.EnumActionType, Optional ByVal SelLVItem As ListViewItem = Nothing, Optional ByVal SelPath As String = Nothing, Optional ByRef Parent As clsUndo = Nothing, Optional ByVal Image As Image = Nothing, Optional ByVal OldName As String = "") As clsUndo
        Dim r As clsUndo = New clsUndo(Action, ActionType, ftpPropsBak, ftpPropsOrig, SelLVItem, SelPath, Image, OldName)
        If Parent Is Nothing Then
            Redo.Add(r)
        Else
            Parent.Subitems.Add(r)
        End If

        RaiseEvent RedoChanged(Nothing, New System.EventArgs)
        Return r
    End Function
    ''' <summary>
    ''' Drops the Crop, Edit and RemoveRedEyes entries of one list view item from both top-level
    ''' lists; all other action types for that item stay. Each event is raised only if its own list
    ''' changed. Returns True if anything was removed.
    ''' </summary>
    Public Shared Function RemoveFromUndoRedo(ByVal Item As clsCol.CheckedItem) As Boolean
        Dim r As clsUndo
        Dim i As Integer
        Dim blnChanged As Boolean = False
        Dim blnUndo As Boolean
        Dim blnRedo As Boolean
        For i = 0 To Undo.Count - 1
            ' The For bound is fixed when the loop starts, but RemoveAt shrinks the list, so this
            ' guard stops i past the new end. The i - 1 after a removal revisits the index that
            ' now holds the next entry. Example: three entries, the first matches; i goes back to
            ' -1, then 0 checks the former second entry, and i = 2 exits because 2 > 1.
            If i > Undo.Count - 1 Then Exit For
            r = Undo(i)
            If r.SelLVItem Is Item.lvItem Then
                If r.ActionType = clsUndo.EnumActionType.Crop OrElse r.ActionType = clsUndo.EnumActionType.Edit OrElse r.ActionType = clsUndo.EnumActionType.RemoveRedEyes Then
                    Undo.RemoveAt(i)
                    blnChanged = True
                    blnUndo = True
                    i = i - 1
                End If
            End If
        Next

        For i = 0 To Redo.Count - 1
            If i > Redo.Count - 1 Then Exit For
            r = Redo(i)
            If r.SelLVItem Is Item.lvItem Then
                If r.ActionType = clsUndo.EnumActionType.Crop OrElse r.ActionType = clsUndo.EnumActionType.Edit OrElse r.ActionType = clsUndo.EnumActionType.RemoveRedEyes Then
                    Redo.RemoveAt(i)
                    blnChanged = True
                    blnRedo = True
                    i = i - 1
                End If
            End If
        Next

        If blnUndo Then RaiseEvent UndoChanged(Nothing, System.EventArgs.Empty)
        If blnRedo Then RaiseEvent RedoChanged(Nothing, System.EventArgs.Empty)
        Return blnChanged
    End Function

    ''' <summary>
    ''' Removes every top-level redo entry whose OrigPath contains path. String.Contains is ordinal
    ''' and case-sensitive, and a path also matches longer paths that begin with it, for example
    ''' "C:\a" within "C:\ab\x.jpg". Existing backups of non-rename entries are queued for
    ''' DeleteBakFiles before removal. Uses the same index guard as RemoveFromUndoRedo.
    ''' </summary>
    Public Shared Function RemoveFromRedo(ByVal path As String) As Boolean

        Dim r As clsUndo
        Dim i As Integer
        Dim blnChanged As Boolean = False
        Dim blnRedo As Boolean

        For i = 0 To Redo.Count - 1
            If i > Redo.Count - 1 Then Exit For
            r = Redo(i)
            If r.OrigPath.Contains(path) Then
                If r.ActionType <> clsUndo.EnumActionType.Rename AndAlso Not String.IsNullOrEmpty(r.BakPath) AndAlso File.Exists(r.BakPath) Then
                    colBakFiles.Add(r.BakPath)
                End If
                Redo.RemoveAt(i)
                i = i - 1
                blnChanged = True
                blnRedo = True
            End If
        Next

        If blnRedo Then RaiseEvent RedoChanged(Nothing, System.EventArgs.Empty)
        Return blnChanged
    End Function
    ''' <summary>
    ''' Matches by the checked item's list view item, using the overload below.
    ''' </summary>
    Public Shared Function RemoveFromRedo(ByVal Item As clsCol.CheckedItem) As Boolean
        Return RemoveFromRedo(Item.lvItem)
    End Function

    ''' <summary>
    ''' Same removal and backup queueing as the path overload, but entries match by reference to the
    ''' list view item.
    ''' </summary>
    Public Shared Function RemoveFromRedo(ByVal Item As ListViewItem) As Boolean

        Dim r As clsUndo
        Dim i As Integer
        Dim blnChanged As Boolean = False
        Dim blnRedo As Boolean

        For i = 0 To Redo.Count - 1
            If i > Redo.Count - 1 Then Exit For
            r = Redo(i)
            If r.SelLVItem Is Item Then
                If r.ActionType <> clsUndo.EnumActionType.Rename AndAlso Not String.IsNullOrEmpty(r.BakPath) AndAlso File.Exists(r.BakPath) Then
                    colBakFiles.Add(r.BakPath)
                End If
                Redo.RemoveAt(i)
                i = i - 1
                blnChanged = True
                blnRedo = True
            End If
        Next

        If blnRedo Then RaiseEvent RedoChanged(Nothing, System.EventArgs.Empty)
        Return blnChanged
    End Function

    ''' <summary>
    ''' Deletes the queued backups while advancing the progress bar one step per entry. Entries that
    ''' do not match RegExBak are skipped but still counted. A failed delete shows its message and
    ''' the loop goes on. The whole queue is cleared at the end, failed entries included.
    ''' </summary>
    Public Shared Sub DeleteBakFiles()
        Dim s As String
        gStatusProgressbar.Value = 0
        gStatusProgressbar.Maximum = colBakFiles.Count
        gStatusProgressbar.Visible = True

        Dim o As StringEnumerator

        o = colBakFiles.GetEnumerator
        While o.MoveNext
            s = o.Current
            If RegExBak.IsMatch(s) Then
                Try
                    File.Delete(s)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
            ' The wrapper ignores values above Maximum, so the count always fits the Maximum set
            ' above.
            gStatusProgressbar.Value += 1
        End While
        gStatusProgressbar.Visible = False
        colBakFiles.Clear()
    End Sub

    Public Shared Sub DeleteHomeTmp()
        Dim Dir As String
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.CompareTo(New Version(6, 0, 0, 0)) > 0 Then
            Dir = Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Else
            Dir = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        Dir = Path.Combine(Dir, ".tmp")
        Dir = Path.Combine(Dir, "RAW")
        If Directory.Exists(Dir) Then
            My.Computer.FileSystem.DeleteDirectory(Dir, DeleteDirectoryOption.DeleteAllContents)
        End If
    End Sub
    ''' <summary>
    ''' Shows the text on the status label. From a thread other than the label's owner it calls
    ''' itself again through a synchronous Invoke. Refresh repaints at once, because a busy UI
    ''' thread would not otherwise paint before its work ends. Does nothing while no label is set;
    ''' errors are logged.
    ''' </summary>
    Public Shared Sub SetStatusLabel(ByVal value As String)
        Try
            If Not _StatusLabel Is Nothing Then
                If _StatusLabel.Owner.InvokeRequired Then
                    Dim d As New TextDelegate(AddressOf SetStatusLabel)
                    _StatusLabel.Owner.Invoke(d, New Object() {value})
                Else
                    _StatusLabel.Text = value
                    _StatusLabel.Owner.Refresh()
                End If
            End If
        Catch ex As Exception

            gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))

        End Try
    End Sub

    ''' <summary>
    ''' Tries counters 0, 1, 2 and so on until the file does not exist. Example with AddCopy False:
    ''' "bild.jpg" gives "bild0.jpg", then "bild1.jpg". With AddCopy True, the translated CopyOf
    ''' pattern gets the counter as {0} and the file name as {1}. Only files are checked, not
    ''' folders.
    ''' </summary>
    Public Shared Function GetcopyPath(ByVal Path As String, ByVal FileName As String, Optional ByVal AddCopy As Boolean = True) As String
        Dim i As Integer
        Dim allreadyexist As Boolean
        Dim sFile As String
        Do
            sFile = MakeCopyPath(Path, FileName, AddCopy, i)
            allreadyexist = File.Exists(sFile)
            i = i + 1

        Loop While allreadyexist
        Return sFile

    End Function
    Private Shared Function MakeCopyPath(ByVal path As String, ByVal Filename As String, ByVal AddCopy As Boolean, ByVal i As Integer) As String
        Return System.IO.Path.Combine(path, If(AddCopy, String.Format(GetLang("CopyOf", "Kopie {0} von {1}"), i, Filename), System.IO.Path.GetFileNameWithoutExtension(Filename) & i & System.IO.Path.GetExtension(Filename)))
    End Function
    ''' <summary>
    ''' Finds the first CopyOf name, counting from 0, with no existing folder. DirectoryExists
    ''' reports a folder that does not answer within 5 s as missing, so that name can be returned.
    ''' </summary>
    Public Shared Function GetcopyDir(ByVal Path As String, ByVal FileName As String) As String
        Dim i As Integer
        While DirectoryExists(System.IO.Path.Combine(Path, String.Format(GetLang("CopyOf", "Kopie {0} von {1}"), i, FileName)))
            i = i + 1
        End While
        Return System.IO.Path.Combine(Path, String.Format(GetLang("CopyOf", "Kopie {0} von {1}"), i, FileName))
    End Function
    ''' <summary>
    ''' Returns an unused name "&lt;base&gt;tmp&lt;n&gt;&lt;ext&gt;" in the system temp folder, or
    ''' in the home RAW folder when blnHomeTmp is set, inside subfolder Folder if one is given.
    ''' Example: f "C:\x\img.cr2", Ext "jpg" gives "imgtmp0.jpg", then "imgtmp1.jpg" if that exists.
    ''' The extension defaults to f's own, then to ".tmp". Any error is passed to HandleError and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function getTmpFile(ByVal f As String, Optional ByVal Ext As String = "", Optional ByVal Folder As String = "", Optional ByVal blnHomeTmp As Boolean = False) As String

        Try
            Dim i As Integer
            Dim s As String, myTmp As String

            If blnHomeTmp Then
                ' Same base folder rule as DeleteHomeTmp, so that method removes exactly these
                ' files.
                If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.CompareTo(New Version(6, 0, 0, 0)) > 0 Then
                    myTmp = Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
                Else
                    myTmp = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                End If

                myTmp = Path.Combine(myTmp, ".tmp")
                myTmp = Path.Combine(myTmp, "RAW")
                If Not Directory.Exists(myTmp) Then
                    Directory.CreateDirectory(myTmp)
                End If
            Else
                myTmp = Path.GetTempPath()
            End If
            If Not String.IsNullOrEmpty(Ext) Then
                ' A leading dot is added, so "jpg" and ".jpg" give the same name.
                If Ext.Substring(0, 1) <> "." Then Ext = "." & Ext
            End If
            If Folder = "" Then
                s = myTmp
            Else
                s = Path.Combine(myTmp, Folder)
            End If
            ' DirectoryExists can report False on a timeout; CreateDirectory on a folder that
            ' exists does nothing, so that case is harmless.
            If Not DirectoryExists(s) Then Directory.CreateDirectory(s)

            If Ext = "" Then Ext = Path.GetExtension(f)
            If Ext = "" Then Ext = ".tmp"
            Dim sFile As String = Path.Combine(s, Path.GetFileNameWithoutExtension(f) & "tmp" & i & Ext)

            While File.Exists(sFile)
                i = i + 1
                sFile = Path.Combine(s, Path.GetFileNameWithoutExtension(f) & "tmp" & i & Ext)
            End While

            Return sFile
        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both names are ByRef. With AddMissingExt, a name without an extension takes the other's:
    ''' File1 through ChangeExtension, file2 by appending. Example: "a" and "b.jpg" makes File1
    ''' "a.jpg" with no prompt. If the extensions still differ, ignoring case, the user is asked.
    ''' Only the answer No returns True; every other path ends without a Return and so gives False.
    ''' </summary>
    Public Shared Function CheckChangeExtIfNot(ByRef File1 As String, ByRef file2 As String, Optional ByVal AddMissingExt As Boolean = True) As Boolean
        Dim Ext1 As String = Path.GetExtension(File1)
        Dim Ext2 As String = Path.GetExtension(file2)
        If AddMissingExt Then
            If String.IsNullOrEmpty(Ext1) Then
                File1 = Path.ChangeExtension(File1, Ext2)
                Ext1 = Ext2
            Else

                If String.IsNullOrEmpty(Ext2) Then
                    file2 += Ext1
                    Ext2 = Ext1
                End If

            End If
        End If
        If Ext1.ToLower <> Ext2.ToLower Then
            If MessageBox.Show(String.Format(GetLang("ReallyRenameExtension", "Möchten Sie wirklich die Dateinamenerweiterung von {0} in {1} ändern?", ClassName), Ext1, Ext2), "Rename extension", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Moves every item from one collection to the other in order, so SourceMenuItems ends empty. A
    ''' ToolStripItem belongs to one collection at a time. Nothing for either side throws before any
    ''' item moves.
    ''' </summary>
    Public Shared Sub InitCMenu(ByVal SourceMenuItems As ToolStripItemCollection, ByVal DestMenuItems As ToolStripItemCollection)

        ' These gStatus steps go into gStatusCache, which shows how far the move got if it fails.
        gStatus = "ClsGlobal.InitCMenu Start"
        If SourceMenuItems Is Nothing OrElse DestMenuItems Is Nothing Then
            Throw New ApplicationException("InitCMenu Source or Dest is nothing!")
        End If
        While SourceMenuItems.Count > 0
            Dim NewMenuItem As ToolStripItem = SourceMenuItems.Item(0)
            gStatus = "ClsGlobal.InitCMenu Add Menu: " & NewMenuItem.Name
            ' The item is taken out of SourceMenuItems before it is added to DestMenuItems,
            ' which lowers SourceMenuItems.Count and ends the loop.
            SourceMenuItems.RemoveAt(0)
            DestMenuItems.Add(NewMenuItem)
        End While
        gStatus = "ClsGlobal.InitCMenu Finished"
    End Sub

    ''' <summary>
    ''' Returns the text for Key under FormName in the current language, or currentValue where no
    ''' translation applies. The stored text is looked up at root/FormName/Key/&lt;language&gt; in
    ''' LangSettings. A missing or empty translation is asked of the user by InputBox and saved. The
    ''' result gets an upper-case first letter, or an upper-case second letter after a leading
    ''' "&amp;".
    ''' </summary>
    Public Shared Function GetLang(ByVal Key As String, ByVal currentValue As String, Optional ByVal FormName As String = "general") As String

        ' One-entry cache. A repeat of the same key and form, case ignored, returns the last
        ' result without comparing currentValue, so a second default for the same key is not seen
        ' until another key is looked up.
        If LastKey = Key AndAlso LastFormname = FormName Then Return LastResult

        ' The cache stores the raw key and form name, before CreateXMLKey converts them.
        LastKey = Key : LastFormname = FormName
        FormName = clsXML.CreateXMLKey(FormName)
        Key = clsXML.CreateXMLKey(Key)
        ' Gives the passed text back unchanged when a key part becomes empty after conversion, or
        ' when no language change has happened yet: both fields start as "Deutsch", so they stay
        ' equal until the Language setter runs.
        If String.IsNullOrEmpty(clsXML.CreateXMLKey(currentValue)) OrElse String.IsNullOrEmpty(FormName) OrElse String.IsNullOrEmpty(Key) OrElse _lastLanguage = _Language OrElse String.IsNullOrEmpty(_Language) Then
            'entweder ist key leer oder formname ist leer
            LastResult = currentValue
            Return currentValue
        Else
            Dim s As String, result As String
            Try
                Dim r As XmlElement = LangSettings.Item("root")
                Dim FormElement, textElement, LangElement As XmlElement
                If r Is Nothing Then FormElement = Nothing Else FormElement = r.Item(FormName)
                If FormElement Is Nothing Then textElement = Nothing Else textElement = FormElement.Item(Key)
                ' When the previous language was German, the texts passed in are taken as the
                ' German base and stored under "Deutsch". They are not stored if the German entry
                ' already equals currentValue, or if the target entry does, which means the
                ' control already shows the translation.
                If _lastLanguage = "Deutsch" Or String.IsNullOrEmpty(_lastLanguage) Then
                    Dim GermanElement As XmlElement
                    If textElement Is Nothing Then GermanElement = Nothing Else GermanElement = textElement.Item("Deutsch")
                    If textElement Is Nothing Then LangElement = Nothing Else LangElement = textElement.Item(_Language)
                    If GermanElement Is Nothing OrElse (Not GermanElement.InnerText.Equals(currentValue, StringComparison.CurrentCultureIgnoreCase) AndAlso (LangElement Is Nothing OrElse Not LangElement.InnerText.Equals(currentValue, StringComparison.CurrentCultureIgnoreCase))) Then
                        SaveLangSetting(Key, currentValue, FormName, "Deutsch", False)
                    End If
                Else
                    If textElement Is Nothing Then LangElement = Nothing Else LangElement = textElement.Item(_Language)
                End If
                If Not LangElement Is Nothing AndAlso LangElement.InnerText <> "" Then
                    result = LangElement.InnerText

                Else
                    ' InputBox returns "" on Cancel, so the prompt repeats until some text is
                    ' entered.
                    Do
                        s = InputBox("Enter " & _Language & " Tranlastion for " & currentValue, FormName & "." & Key, currentValue)
                    Loop Until s <> ""
                    ' An empty language makes SaveLangSetting write under the current _Language.
                    SaveLangSetting(Key, s, FormName, "")
                    result = s
                End If
            Catch ex As Exception
                ' Any failure in the lookup, such as a LangSettings file that would not load, asks
                ' for the translation with only Key as the title. An empty currentValue skips the
                ' prompt and stores "".
                If Not String.IsNullOrEmpty(currentValue) Then
                    Do
                        s = InputBox("Enter " & _Language & " Tranlastion for " & currentValue, Key, currentValue)
                    Loop Until s <> ""
                Else
                    s = ""
                End If
                If _lastLanguage = "Deutsch" Or String.IsNullOrEmpty(_lastLanguage) Then
                    SaveLangSetting(Key, currentValue, FormName, _lastLanguage)
                End If
                SaveLangSetting(Key, s, FormName, "")
                result = s
            End Try
            ' Only texts longer than two characters are changed. Example: "&datei" becomes
            ' "&Datei" and "öffnen" becomes "Öffnen", but "ok" stays as it is.
            If result.Length > 2 Then
                If result.Substring(0, 1) = "&" Then
                    If Char.IsLower(result(1)) Then
                        result = result.Substring(0, 1) & result.Substring(1, 1).ToUpper & result.Substring(2)
                    End If
                ElseIf Char.IsLower(result(0)) Then
                    result = result.Substring(0, 1).ToUpper & result.Substring(1)
                End If
            End If
            LastResult = result
            Return result
        End If
    End Function

    ''' <summary>
    ''' Writes Setting into LangSettings at root/FormName/Key/&lt;language&gt;, creating each
    ''' missing level, for example root/frmMain/btnOK/English. An empty language means _Language.
    ''' Key and FormName go through CreateXMLKey, and nothing is written if either becomes empty.
    ''' Any failure is wrapped in an ApplicationException.
    ''' </summary>
    Public Shared Sub SaveLangSetting(ByVal Key As String, ByVal Setting As String, Optional ByVal FormName As String = "general", Optional ByVal strLanguage As String = "", Optional ByVal askOnoverwrite As Boolean = False)
        Dim LangElement As XmlElement
        Dim FormElement As XmlElement
        Dim RootElement As XmlElement
        Dim keyElement As XmlElement
        Dim oldKey As XmlNode = Nothing
        If String.IsNullOrEmpty(strLanguage) Then strLanguage = _Language
        Key = clsXML.CreateXMLKey(Key)
        FormName = clsXML.CreateXMLKey(FormName)

        If String.IsNullOrEmpty(Key) Or String.IsNullOrEmpty(FormName) Then
            Exit Sub
        End If
        Try
            Try
                RootElement = LangSettings.Item("root")
                ' Throwing here sends a document without "root" into the Catch below, which builds
                ' the declaration and the root element.
                If RootElement Is Nothing Then Throw New ApplicationException("RootElement is nothing")

            Catch
                ' On an empty document DocumentElement is Nothing, and InsertBefore with a Nothing
                ' reference node appends, so the declaration comes first and root follows it.
                Dim declaration As XmlDeclaration = LangSettings.CreateXmlDeclaration("1.0", Nothing, "yes")
                LangSettings.InsertBefore(declaration, LangSettings.DocumentElement)
                RootElement = LangSettings.CreateElement("root")
                LangSettings.AppendChild(RootElement)
            End Try

            FormElement = RootElement.Item(FormName)

            If FormElement Is Nothing Then
                FormElement = LangSettings.CreateElement(FormName)
                RootElement.AppendChild(FormElement)
            End If

            keyElement = FormElement.Item(Key)

            If keyElement Is Nothing Then
                keyElement = LangSettings.CreateElement(Key)
                FormElement.AppendChild(keyElement)
                LangElement = keyElement
            Else
                LangElement = keyElement
            End If

            ' keyElement is reused for the language child under the key element, and LangElement
            ' ends on the element whose text is written.
            keyElement = LangElement.Item(strLanguage)

            If keyElement Is Nothing Then
                keyElement = LangSettings.CreateElement(strLanguage)
                LangElement.AppendChild(keyElement)
                LangElement = keyElement
            Else
                LangElement = keyElement
            End If


            ' Only a non-empty existing text can trigger the question; empty entries are always
            ' filled.
            If askOnoverwrite AndAlso Not String.IsNullOrEmpty(LangElement.InnerText) Then
                ' The dialog appears only until an "always" answer is stored in LangYesNoAlw.
                If LangYesNoAlw <> dlgYesNoAlways.enumYesNoAlways.alwaysno AndAlso LangYesNoAlw <> dlgYesNoAlways.enumYesNoAlways.alwaysyes Then
                    Using dlgOverwrite As New dlgYesNoAlways
                        ' The dialog text comes through GetLang under "general", so this call can
                        ' itself look up or store a translation.
                        LangYesNoAlw = dlgOverwrite.Alert(String.Format(GetLang("overwrite", "Möchten sie den Wert <{0}> überschreiben?", "general"), LangElement.InnerText))
                    End Using
                End If
                ' Cancel and No both leave the existing text unchanged.
                If LangYesNoAlw <> dlgYesNoAlways.enumYesNoAlways.Cancel Then
                    If LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.alwaysyes OrElse LangYesNoAlw = dlgYesNoAlways.enumYesNoAlways.yes Then
                        LangElement.InnerText = Setting
                    End If
                End If
            Else
                LangElement.InnerText = Setting
            End If

        Catch ex As Exception
            Throw New ApplicationException("clsGlobal.SaveLangSetting Error!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the control's Name as the form name. A Nothing control gives "", not currentValue.
    ''' </summary>
    Public Shared Function GetLang(ByVal Key As String, ByVal currentValue As String, ByRef F As Control) As String
        If Not F Is Nothing Then
            Return GetLang(Key, currentValue, F.Name)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The getter turns an empty value into "Deutsch". The setter rejects an empty value and the
    ''' current value (compared case-insensitively), keeps the old value in _lastLanguage, which
    ''' enables GetLang and InitLang, and saves the choice under PhotoPrinter/Settings/Language
    ''' unless blnSaveSetting is False. Example: from "Deutsch", setting "English" leaves
    ''' _lastLanguage "Deutsch".
    ''' </summary>
    Public Shared Property Language(Optional ByVal blnSaveSetting As Boolean = True) As String
        Get
            If String.IsNullOrEmpty(_Language) Then _Language = "Deutsch"
            Return _Language
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then Throw New ApplicationException("Empty Language not allowed!")

            If value = _Language Then Throw New ApplicationException("Language is the same as last-language!")

            If String.IsNullOrEmpty(_Language) Then _lastLanguage = "Deutsch" Else _lastLanguage = _Language

            _Language = value
            If blnSaveSetting Then SaveSetting("PhotoPrinter", "Settings", "Language", _Language)

            ' Clears the GetLang cache so that no text from the old language is returned.
            LastFormname = "" : LastKey = "" : LastResult = ""
        End Set
    End Property
    ''' <summary>
    ''' Both start equal, so GetLang returns its defaults and InitLang does nothing until the first
    ''' language change.
    ''' </summary>
    Private Shared _Language As String = "Deutsch"
    Private Shared _lastLanguage As String = "Deutsch"

    ''' <summary>
    ''' Each assignment appends the value and a line break to gStatusCache. Once the cache passes
    ''' 1000 characters, only its last 300 are kept; for example, 1005 characters are cut to the
    ''' final 300. With gMsgBox set and gNoMsgBox clear, every status step shows a blocking message
    ''' box, which makes the many methods that set gStatus pause step by step.
    ''' </summary>
    Public Shared Property gStatus() As String
        Get
            Return _gStatus
        End Get
        Set(ByVal value As String)
            Try
                gStatusCache &= value & vbCrLf
                If gStatusCache.Length > 1000 Then
                    gStatusCache = gStatusCache.Substring(gStatusCache.Length - 300, 300)
                End If
                _gStatus = value
                If gMsgBox And Not gNoMsgBox Then
                    MsgBox(_gStatus)
                End If
            Catch ex As Exception
                Try
                    gLog.WriteException(ex)
                Catch
                End Try
            Finally

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Translates the texts of a control tree, keeping every key under one form name: the top-level
    ''' control's name unless strFormName is given. The Static cmnus list is created anew only at
    ''' SubLevel 0 and shared by the recursive calls, so a context menu used by several controls is
    ''' translated once per run. Nothing happens while no language change has taken place.
    ''' </summary>
    Public Shared Sub InitLang(ByRef f As Windows.Forms.Control, Optional ByVal SubLevel As Integer = 0, Optional ByVal strFormName As String = "")
        Static cmnus As System.Collections.ObjectModel.Collection(Of ContextMenuStrip)
        ' f.Name is read here before any check, so f must not be Nothing.
        gStatus = "ClsGlobal.InitlangStart Control: " & f.Name & " FormName: " & strFormName
        If _Language = _lastLanguage Then
            Exit Sub
        End If

        Dim cmnu As ContextMenuStrip
        If SubLevel = 0 Then
            If strFormName = "" Then strFormName = clsXML.CreateXMLKey(f.Name)
            cmnus = New System.Collections.ObjectModel.Collection(Of ContextMenuStrip)
            ' The title of the listed forms is left as it is; all other top-level controls get
            ' their Text from the "Text" key.
            If f.Name <> "frmViewer" AndAlso f.Name <> "frmMain" AndAlso f.Name <> "frmResizePictures" AndAlso f.Name <> "frmImportLang" AndAlso f.Name <> "frmPrintPreview" AndAlso f.Name <> "dlgYesNoAlways" Then
                f.Text = GetLang("Text", f.Text, f.Name)
            End If
            cmnu = f.ContextMenuStrip
            If Not cmnu Is Nothing Then
                cmnus.Add(cmnu)

                InitCmnu(cmnu, strFormName)
            End If
        End If
        Dim c As Control
        Dim mnu As ToolStrip
        Dim tbx As TextBox
        Dim toolItem As ToolStripItem
        Dim strKey As String
        For Each c In f.Controls
            strKey = clsXML.CreateXMLKey(c.Name)
            ' A control without a name falls back to its type name, so all unnamed controls of one
            ' type share one key.
            If strKey = "" Then strKey = clsXML.CreateXMLKey(c.GetType.Name)
            If TypeOf c Is TextBox Then
                tbx = CType(c, TextBox)
                ' Only read-only, enabled text boxes are translated; editable text boxes keep what
                ' the user typed.
                If tbx.ReadOnly Then
                    If tbx.Enabled Then tbx.Text = GetLang(strKey, c.Text, strFormName)
                End If
            ElseIf c.GetType.Name <> "ucPictureListview" AndAlso c.GetType.Name <> "clsPictureDataListview" AndAlso Not TypeOf c Is ComboBox AndAlso Not TypeOf c Is NumericUpDown Then
                If strFormName <> "frmSendPictures" OrElse strKey <> "btnSend" Then
                    If strFormName <> "frmResizePictures" OrElse strKey <> "btnOK" Then
                        If strKey <> "lblDialog" AndAlso strKey <> "lblVersion" AndAlso strKey <> "lblLogFileName" Then
                            c.Text = GetLang(strKey, c.Text, strFormName)
                        End If
                    End If
                End If
            End If
            ' A control implementing IFrmLang translates itself, and its children are not walked
            ' here.
            If TypeOf c Is IFrmLang Then
                CType(c, IFrmLang).Initlang("")
            Else
                If TypeOf c Is ToolStrip Then
                    mnu = CType(c, ToolStrip)
                    If mnu.Items.Count > 0 Then
                        ' The first item decides: a strip that starts with a menu item is handled
                        ' as a menu, and its remaining items are then cast to ToolStripMenuItem.
                        If TypeOf mnu.Items(0) Is ToolStripMenuItem Then
                            InitToolStripWithToolStripMenuItems(mnu, strFormName)
                        Else
                            For Each toolItem In mnu.Items
                                ' Status labels are skipped; their text is not translated.
                                If TypeOf toolItem Is ToolStripStatusLabel Then

                                Else
                                    strKey = clsXML.CreateXMLKey(toolItem.Name)
                                    toolItem.Text = GetLang(strKey, toolItem.Text, strFormName)
                                    ' Tooltips are stored under the item name plus "_ToolTipText",
                                    ' beside the item's text key.
                                    strKey = clsXML.CreateXMLKey(toolItem.Name & "_ToolTipText")
                                    toolItem.ToolTipText = GetLang(strKey, toolItem.ToolTipText, strFormName)
                                    If TypeOf toolItem Is ToolStripDropDownButton Then
                                        InitToolStripDropDownButtonWithToolStripMenuItems(CType(toolItem, ToolStripDropDownButton), strFormName)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    cmnu = c.ContextMenuStrip
                    If Not cmnu Is Nothing Then
                        ' A menu already in cmnus is skipped, so a shared menu is not translated
                        ' twice.
                        If Not cmnus.Contains(cmnu) Then
                            cmnus.Add(cmnu)
                            InitCmnu(cmnu, strFormName)
                        End If
                    End If
                End If
                ' Children are walked at SubLevel + 1, which keeps cmnus and skips the form-level
                ' steps.
                If Not c.Controls Is Nothing AndAlso c.Controls.Count > 0 Then
                    InitLang(c, SubLevel + 1, strFormName)
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Turns off event raising for the watcher of oldPath and, with blnRecursive, for those under
    ''' it first. Recursion follows only subfolders on disk that have a watcher themselves, so
    ''' watched folders below an unwatched one are not reached. GetDirectories throws if oldPath no
    ''' longer exists; a missing watcher for oldPath is only logged.
    ''' </summary>
    Public Shared Sub DisableWatchers(ByVal oldPath As String, Optional ByVal blnRecursive As Boolean = True)
        If blnRecursive Then
            For Each s As String In Directory.GetDirectories(oldPath)
                If colFSWatcher.Contains(s) Then
                    DisableWatchers(s, True)
                End If
            Next
        End If

        If colFSWatcher.Contains(oldPath) Then
            Dim w As FileSystemWatcher = colFSWatcher.Item(oldPath)
            w.EnableRaisingEvents = False
        Else
            gLog.WriteEntry("Watcher " & oldPath & " not found!")
        End If
    End Sub

    ''' <summary>
    ''' Reverse of DisableWatchers, with the same walk: subfolders on disk that have a watcher,
    ''' children before the parent.
    ''' </summary>
    Public Shared Sub EnableWatchers(ByVal oldPath As String, Optional ByVal blnRecursive As Boolean = True)

        If blnRecursive Then
            For Each s As String In Directory.GetDirectories(oldPath)
                If colFSWatcher.Contains(s) Then
                    EnableWatchers(s, True)
                End If
            Next
        End If

        If colFSWatcher.Contains(oldPath) Then
            Dim w As FileSystemWatcher = colFSWatcher.Item(oldPath)
            w.EnableRaisingEvents = True
        Else
            gLog.WriteEntry("Watcher " & oldPath & " not found!")
        End If
    End Sub

    ''' <summary>
    ''' Moves watchers after a folder was renamed or moved from oldPath to NewPath. Child watchers
    ''' are handled first by pairing each subfolder now under NewPath with the same name under
    ''' oldPath. Example: renaming C:\A to C:\B with C:\A\S watched calls UpdateWatchers("C:\A\S",
    ''' "C:\B\S") before A's own watcher moves. With no NewPath, or one that is already watched, the
    ''' old watcher is disabled and disposed.
    ''' </summary>
    Public Shared Sub UpdateWatchers(ByVal oldPath As String, Optional ByVal NewPath As String = "")
        Dim fswRoot As FileSystemWatcher
        If NewPath <> "" Then
            Try
                For Each s As String In Directory.GetDirectories(NewPath)
                    Dim s2 As String = Path.Combine(oldPath, Path.GetFileName(s))
                    If colFSWatcher.Contains(s2) Then
                        UpdateWatchers(s2, s)
                    End If
                Next
            Catch ex As IOException
                Try
                    ' An unreadable new folder is logged as a warning, and the folder's own
                    ' watcher is still updated below.
                    gLog.WriteException(ex, TraceEventType.Warning, "Most likely no file access")
                Catch
                End Try
            End Try

        End If

        If colFSWatcher.Contains(oldPath) Then
            fswRoot = colFSWatcher.Item(oldPath)
            ' The watcher leaves the collection under its old path, and its Path is changed before
            ' Add, which is given no separate key.
            colFSWatcher.Remove(oldPath)
            If NewPath <> "" AndAlso Not colFSWatcher.Contains(NewPath) Then
                fswRoot.Path = NewPath
                fswRoot.EnableRaisingEvents = True
                colFSWatcher.Add(fswRoot)
            Else
                fswRoot.EnableRaisingEvents = False
                fswRoot.Dispose()
                fswRoot = Nothing
            End If
        Else
            gStatus = "Watcher " & oldPath & " not found!"
        End If

    End Sub
    ''' <summary>
    ''' Translates the top-level menu items of a strip and their submenus. Separators are skipped,
    ''' and every other item must be a ToolStripMenuItem or the CType cast fails. Names starting
    ''' with mnuFavItem or mnuOpenWithApp keep their text and are not descended into. Example:
    ''' "mnuFavItem3" is left as it is, while "xmnuFavItem" is translated.
    ''' </summary>
    Private Shared Sub InitToolStripWithToolStripMenuItems(ByRef mnu As ToolStrip, ByVal strFormName As String)
        Dim mi As ToolStripMenuItem
        Dim toolItem As ToolStripItem
        Dim strKey As String
        For Each toolItem In mnu.Items
            If toolItem.GetType Is GetType(ToolStripSeparator) Then

            Else
                mi = CType(toolItem, ToolStripMenuItem)
                If mi.Name.IndexOf("mnuFavItem") <> 0 AndAlso mi.Name.IndexOf("mnuOpenWithApp") <> 0 Then
                    strKey = clsXML.CreateXMLKey(mi.Name)
                    mi.Text = GetLang(strKey, mi.Text, strFormName)
                    strKey = clsXML.CreateXMLKey(mi.Name & "_ToolTipText")
                    mi.ToolTipText = GetLang(strKey, mi.ToolTipText, strFormName)
                    InitSubMenuItems(mi, strFormName)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rules as InitToolStripWithToolStripMenuItems, applied to the drop-down items of one
    ''' button.
    ''' </summary>
    Private Shared Sub InitToolStripDropDownButtonWithToolStripMenuItems(ByRef mnu As ToolStripDropDownButton, ByVal strFormName As String)
        Dim mi As ToolStripMenuItem
        Dim toolItem As ToolStripItem
        Dim strKey As String
        For Each toolItem In mnu.DropDownItems
            If toolItem.GetType Is GetType(ToolStripSeparator) Then

            Else
                mi = CType(toolItem, ToolStripMenuItem)
                If mi.Name.IndexOf("mnuFavItem") <> 0 AndAlso mi.Name.IndexOf("mnuOpenWithApp") <> 0 Then
                    strKey = clsXML.CreateXMLKey(mi.Name)
                    mi.Text = GetLang(strKey, mi.Text, strFormName)
                    strKey = clsXML.CreateXMLKey(mi.Name & "_ToolTipText")
                    mi.ToolTipText = GetLang(strKey, mi.ToolTipText, strFormName)
                    InitSubMenuItems(mi, strFormName)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Passes the menu's item collection to the overload below.
    ''' </summary>
    Public Shared Sub InitCmnu(ByVal cMnu As Windows.Forms.ContextMenuStrip, ByVal strFormName As String)
        InitCmnu(cMnu.Items, strFormName)

    End Sub

    ''' <summary>
    ''' Same rules as the strip helpers, but only Text is translated here, not ToolTipText.
    ''' </summary>
    Public Shared Sub InitCmnu(ByVal items As Windows.Forms.ToolStripItemCollection, ByVal strFormName As String)
        gStatus = "ClsGlobal.InitCmnu Start"
        Dim MI As ToolStripMenuItem
        Dim toolItem As ToolStripItem
        Dim strKey As String
        For Each toolItem In items
            If toolItem.GetType Is GetType(ToolStripSeparator) Then

            Else
                MI = CType(toolItem, ToolStripMenuItem)
                If MI.Name.IndexOf("mnuFavItem") <> 0 AndAlso MI.Name.IndexOf("mnuOpenWithApp") <> 0 Then
                    strKey = clsXML.CreateXMLKey(MI.Name)
                    MI.Text = GetLang(strKey, MI.Text, strFormName)
                    InitSubMenuItems(MI, strFormName)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks a submenu and its descendants. Items that are not menu items, such as separators or
    ''' text boxes, are ignored. Names beginning with FavDeleteFolder, FavDelete, fldrAddFAv and
    ''' fldrAddFldr get fixed shared keys instead of their own.
    ''' </summary>
    Private Shared Sub InitSubMenuItems(ByVal mi As ToolStripMenuItem, ByVal strFormName As String)
        Dim toolItem As Object
        Dim mi2 As ToolStripMenuItem
        Dim strKey As String
        For Each toolItem In mi.DropDownItems
            If TypeOf toolItem Is ToolStripMenuItem Then
                mi2 = CType(toolItem, ToolStripMenuItem)
                If mi2.Name.IndexOf("mnuFavItem") <> 0 AndAlso mi2.Name.IndexOf("mnuOpenWithApp") <> 0 AndAlso mi2.Name.IndexOf("FavFldrFavFolder") <> 0 Then
                    ' FavDeleteFolder must be tested before FavDelete, since FavDelete is a prefix
                    ' of it.
                    If mi2.Name.IndexOf("FavDeleteFolder") = 0 Then
                        mi2.Text = GetLang("DeleteFolder", "Ordner löschen", strFormName)
                    ElseIf mi2.Name.IndexOf("FavDelete") = 0 Then
                        mi2.Text = GetLang("Delete", "löschen", strFormName)
                    ElseIf mi2.Name.IndexOf("fldrAddFAv") = 0 Then
                        mi2.Text = GetLang("mnuFavAdd", "hinzufügen", strFormName)
                    ElseIf mi2.Name.IndexOf("fldrAddFldr") = 0 Then
                        mi2.Text = GetLang("mnuFavAddFolder", "Ordner hinzufügen", strFormName)
                    Else
                        strKey = clsXML.CreateXMLKey(mi2.Name)
                        mi2.Text = GetLang(strKey, mi2.Text, strFormName)
                        strKey = clsXML.CreateXMLKey(mi2.Name & "_ToolTipText")
                        mi2.ToolTipText = GetLang(strKey, mi2.ToolTipText, strFormName)
                    End If
                End If
                ' The recursion sits outside the name test, so the children of a skipped
                ' favourites item are still translated.
                InitSubMenuItems(mi2, strFormName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the form by its Name, using the overload below.
    ''' </summary>
    Public Shared Function FormLoaded(ByRef f As System.Windows.Forms.Form) As Boolean
        Return FormLoaded(f.Name)
    End Function

    ''' <summary>
    ''' Compares by Name, ignoring case under Option Compare Text. When no open form matches, the
    ''' function ends without a Return and gives False.
    ''' </summary>
    Public Shared Function FormLoaded(ByVal frmName As String) As Boolean
        For Each frm As System.Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If frm.Name = frmName Then Return True
        Next
    End Function

    ''' <summary>
    ''' Appends ".~BAK" and the first unused counter, checking files for a file and folders for a
    ''' folder. Example: with "a.jpg.~BAK0" present, "a.jpg" gives "a.jpg.~BAK1". A path that does
    ''' not exist gets "~BAK0". The result matches RegExBak.
    ''' </summary>
    Public Shared Function GetBackPath(ByVal path As String) As String
        Dim i As Integer
        If System.IO.File.Exists(path) Then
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

    Public Delegate Function DirectoryExistsDelegate(ByVal Path As String) As Boolean
    ''' <summary>
    ''' DirExists runs through the delegate, so a network path that does not answer within
    ''' TimeOut milliseconds counts as missing instead of blocking the caller.
    ''' </summary>
    Public Shared Function DirectoryExists(ByVal Path As String, Optional ByVal TimeOut As Integer = 5000) As Boolean
        ' A thread of its own, not the thread pool: watcher events can keep every pool thread busy.
        Dim d As New DirectoryExistsDelegate(AddressOf DirExists)
        ' Written by the worker thread and read only after Join has confirmed that the thread
        ' finished.
        Dim result As Boolean
        ' A background thread does not keep the process alive if a lookup never returns.
        Dim t As New Threading.Thread(Sub() result = d(Path)) With {.IsBackground = True}
        t.Start()
        ' On a timeout the worker may still be running; its later write to result is never read.
        If Not t.Join(TimeOut) Then Return False
        Return result
    End Function
    ''' <summary>
    ''' Any exception counts as a missing folder. It runs on the worker thread, so gStatus with
    ''' gMsgBox set shows its box from that thread.
    ''' </summary>
    Private Shared Function DirExists(ByVal path As String) As Boolean
        gStatus = "ClsGlobal.DirExists Start"
        Try

            Return System.IO.Directory.Exists(path)
        Catch ex As Exception
            gStatus = "ClsGlobal.DirExists Error " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the element names directly under root/AppName/Section, in document order. The result
    ''' is Nothing when the file, any level, or any child is missing; all errors are swallowed.
    ''' gPhotoPrinterSettingsPath is used as it stands, with no default.
    ''' </summary>
    Public Shared Function EnumSetting(ByVal AppName As String, ByVal Section As String) As String()
        Dim i As Integer
        Dim s() As String
        Dim myDoc As New XmlDocument
        Dim xmlroot As XmlElement
        s = Nothing

        Try
            myDoc.Load(gPhotoPrinterSettingsPath)
            xmlroot = myDoc.Item("root")

            If Not xmlroot Is Nothing Then
                Dim RootElement As XmlElement
                Dim keyElement As XmlElement
                RootElement = xmlroot.Item(AppName)
                If Not RootElement Is Nothing Then
                    keyElement = RootElement.Item(Section)
                    If Not keyElement Is Nothing AndAlso keyElement.ChildNodes.Count > 0 Then
                        ReDim s(keyElement.ChildNodes.Count - 1)
                        For Each RootElement In keyElement.ChildNodes
                            s(i) = RootElement.Name
                            i = i + 1
                        Next
                    End If
                End If

            End If

        Catch
        End Try
        Return s

    End Function


    ''' <summary>
    ''' Reads root/AppName/Section/Key, for example GetSetting("PhotoPrinter", "Settings",
    ''' "Language", "Deutsch"). An empty text or any failure returns Default. When
    ''' gPhotoPrinterSettingsPath is used, only its folder counts; the file name is always
    ''' BrabeTroSettings.XML. DebuggerStepThrough keeps the debugger from stepping into it.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal [Default] As String = "", Optional ByVal path As String = "") As String
        Dim myDoc As New XmlDocument

        Try

            ' path is a folder, and the file name is always BrabeTroSettings.XML.
            ' An empty gPhotoPrinterSettingsPath is set to that file in the application
            ' folder.
            If path = "" Then
                If String.IsNullOrEmpty(gPhotoPrinterSettingsPath) Then
                    gStatus = "ClsGlobal.GetSetting empty path"
                    gPhotoPrinterSettingsPath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroSettings.XML")
                    If gDebug Then MsgBox(" New SettingsPath: " & gPhotoPrinterSettingsPath)
                End If
                path = System.IO.Path.GetDirectoryName(gPhotoPrinterSettingsPath)
            End If
            myDoc.Load(System.IO.Path.Combine(path, "BrabeTroSettings.XML"))
            Dim xmlroot As XmlElement
            xmlroot = myDoc.Item("root")
            Dim RootElement As XmlElement

            ' A missing level yields Nothing, and the next .Item call throws; the Catch turns that
            ' into Default.
            RootElement = xmlroot.Item(AppName)
            RootElement = RootElement.Item(Section)
            RootElement = RootElement.Item(Key)
            If Not RootElement Is Nothing AndAlso RootElement.InnerText <> "" Then
                Return RootElement.InnerText
            Else
                Return [Default]
            End If

        Catch ex As Exception
            Return [Default]
        End Try

    End Function

    ''' <summary>
    ''' Removes the whole AppName element, or one Section inside it, or one Key inside that Section,
    ''' depending on which arguments are non-empty; Key is ignored without a Section. The file is
    ''' saved only after a removal. A missing setting or any error shows a message box and does not
    ''' throw.
    ''' </summary>
    Public Shared Sub DeleteSetting(ByVal AppName As String, Optional ByVal Section As String = "", Optional ByVal Key As String = "")
        Dim xmlRoot, ParentElement, RootElement As XmlElement
        Dim myDoc As New XmlDocument
        Try
            myDoc.Load(gPhotoPrinterSettingsPath)
            xmlRoot = myDoc.Item("root")
            ParentElement = xmlRoot
            RootElement = xmlRoot.Item(AppName)
            If Section <> "" Then
                ParentElement = RootElement
                RootElement = RootElement.Item(Section)
                If Key <> "" Then
                    ParentElement = RootElement
                    RootElement = RootElement.Item(Key)
                End If
            End If

            If Not RootElement Is Nothing Then
                ParentElement.RemoveChild(RootElement)
                myDoc.Save(gPhotoPrinterSettingsPath)
            Else
                Throw New ApplicationException("Setting " & AppName & " " & Section & " " & Key & " Not found!")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Writes Setting to root/AppName/Section/Key, creating each missing level, and saves the file.
    ''' If the file cannot be loaded, a new document with a declaration and root is started and
    ''' saved in its place. Only Key goes through CreateXMLKey; AppName and Section must already be
    ''' valid element names. Failures are wrapped in an ApplicationException.
    ''' </summary>
    Public Shared Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
        ' The step names in gStatus show, through gStatusCache, which stage a failed save reached.
        gStatus = "ClsGlobal.SaveSetting Start"
        Dim MyDoc As New XmlDocument
        Dim xmlRoot As XmlElement
        Dim keyElement As XmlElement
        Dim RootElement As XmlElement
        Dim declaration As XmlDeclaration
        Dim oldKey As XmlNode = Nothing
        Try
            Try
                If String.IsNullOrEmpty(gPhotoPrinterSettingsPath) Then
                    gStatus = "ClsGlobal.SaveSetting empty path"
                    gPhotoPrinterSettingsPath = Path.Combine(My.Application.Info.DirectoryPath, "BrabeTroSettings.XML")
                    If gDebug Then MsgBox(" New SettingsPath: " & gPhotoPrinterSettingsPath)
                End If
                gStatus = "ClsGlobal.SaveSetting LoadSettings"
                MyDoc.Load(gPhotoPrinterSettingsPath)
                xmlRoot = MyDoc.Item("root")
            Catch
                gStatus = "ClsGlobal.SaveSetting Create New Settings"
                declaration = MyDoc.CreateXmlDeclaration("1.0", Nothing, "yes")
                MyDoc.InsertBefore(declaration, MyDoc.DocumentElement)
                xmlRoot = MyDoc.CreateElement("root")

                MyDoc.AppendChild(xmlRoot)
                If gDebug Then MsgBox(" Create New XML Decl")

            End Try
            gStatus = "ClsGlobal.SaveSetting Get AppName"
            RootElement = xmlRoot.Item(AppName)
            If RootElement Is Nothing Then
                RootElement = MyDoc.CreateElement(AppName)
                xmlRoot.AppendChild(RootElement)
            End If

            gStatus = "ClsGlobal.SaveSetting Get Section"
            keyElement = RootElement.Item(Section)
            If keyElement Is Nothing Then
                keyElement = MyDoc.CreateElement(Section)
                RootElement.AppendChild(keyElement)
                RootElement = keyElement
            Else
                RootElement = keyElement

            End If

            gStatus = "ClsGlobal.SaveSetting Get Child"
            keyElement = RootElement.Item(clsXML.CreateXMLKey(Key))
            If keyElement Is Nothing Then
                keyElement = MyDoc.CreateElement(clsXML.CreateXMLKey(Key))
                RootElement.AppendChild(keyElement)
                RootElement = keyElement
            Else
                RootElement = keyElement
            End If


            gStatus = "ClsGlobal.SaveSetting Set Setting"
            RootElement.InnerText = Setting
            gStatus = "ClsGlobal.SaveSetting Save"
            MyDoc.Save(gPhotoPrinterSettingsPath)
        Catch ex As Exception
            Throw New ApplicationException("modGlobal.SaveSetting Error!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Polls until the file can be opened for reading and writing with no sharing, or MilliSeconds
    ''' have passed. There is at least one attempt and a 50 ms pause after each failure. Example:
    ''' 2000 waits until Timer has moved on by more than 2.0 s. Returns True only once such an open
    ''' succeeded.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function WaitForReadWritable(ByVal Path As String, ByVal MilliSeconds As Long) As Boolean
        ' DateAndTime.Timer counts seconds since midnight as a Double, hence the division by 1000
        ' in the loop test.
        Dim t As Double = DateAndTime.Timer
        ' Static, so it is created on the first call and shared by all threads. Its initial count
        ' of 1 lets only one caller poll at a time, whatever the maximum.
        Static SemaPhoreQueue As New System.Threading.Semaphore(1, gmaxThreadCount + 2)
        Dim blnCanRead As Boolean = False

        SemaPhoreQueue.WaitOne()
        Try

            Do

                Try
                    Using sr As New FileStream(Path, FileMode.Open, FileAccess.ReadWrite, System.IO.FileShare.None)
                        If sr.CanRead Then blnCanRead = True
                        sr.Close()
                    End Using
                Catch ex As Exception
                    If Not gStream Is Nothing Then
                        ' The compare ignores case under Option Compare Text. A match closes that
                        ' stream and retries at once, without the pause.
                        If gStream.Name = Path Then
                            gStream.Close()
                            gStream.Dispose()
                            gStream = Nothing

                        Else
                            Threading.Thread.Sleep(50)

                        End If

                    Else
                        Threading.Thread.Sleep(50)

                    End If
                End Try

            Loop Until blnCanRead Or DateAndTime.Timer - t > MilliSeconds / 1000

        Finally
            SemaPhoreQueue.Release()

        End Try
        Return blnCanRead
    End Function

    ''' <summary>
    ''' Parses the text form of a Rectangle, "{X=10,Y=20,Width=300,Height=200}". Each number is read
    ''' from just after its label up to the next comma, and Height up to the closing brace. Example:
    ''' "X=" sits at index 1, so the value starts at 3 and runs to the comma at 5, giving "10". The
    ''' text must be in exactly that form.
    ''' </summary>
    Public Shared Function strBoundsToRect(ByVal Bounds As String) As System.Drawing.Rectangle
        Dim h As Integer
        Dim w As Integer

        Dim i As Integer = Bounds.IndexOf("X=") + 2
        Dim iend As Integer = Bounds.IndexOf(",", i)
        Dim x As Integer = CInt(Bounds.Substring(i, iend - i))

        i = (Bounds.IndexOf("Y=")) + 2
        iend = (Bounds.IndexOf(",", i))
        Dim y As Integer = CInt(Bounds.Substring(i, iend - i))

        i = Bounds.IndexOf("Width=") + 6

        iend = Bounds.IndexOf(",", i)
        w = CInt(Bounds.Substring(i, iend - i))
        i = Bounds.IndexOf("Height=") + 7

        iend = Bounds.IndexOf("}", i)
        h = CInt(Bounds.Substring(i, iend - i))
        Return New System.Drawing.Rectangle(x, y, w, h)

    End Function

    ''' <summary>
    ''' Opens the default mail handler through a mailto URI and shows a wait cursor on c meanwhile.
    ''' With blnWait it waits up to 200 s (200000 ms) for the program to exit, then offers to end
    ''' it. Otherwise it waits up to 30 s for the program to become idle and resets the cursor
    ''' either way. Errors are logged and shown.
    ''' </summary>
    Public Shared Sub Mailto(ByVal address As String, ByVal Subject As String, ByVal Body As String, Optional ByVal attachments As String() = Nothing, Optional ByVal c As System.Windows.Forms.Control = Nothing, Optional ByVal blnWait As Boolean = False)
        Dim sAttachments As String = ""
        Dim mailto As String
        If Not attachments Is Nothing Then
            For Each attachment As String In attachments
                If Not String.IsNullOrEmpty(attachment) Then
                    If sAttachments.Length > 0 Then
                        sAttachments &= " "
                    End If
                    sAttachments &= """" & attachment & """"
                End If
            Next
        End If

        ' Subject and body are percent-encoded, line breaks becoming %0D and %0A, because the
        ' whole message travels as one mailto URI. Attachments are quoted and separated by
        ' spaces.
        Body = Uri.EscapeDataString(Body)
        mailto = "mailto:" & address & "?subject=" & Uri.EscapeDataString(Subject) & "&body=" & Body & "" & If(String.IsNullOrEmpty(sAttachments), "", "&attachment=" & sAttachments & "")
        If Not c Is Nothing Then
            c.Cursor = Cursors.WaitCursor
        End If
        gStatus = "Mailto: " & mailto
        Try
            ' Process.Start returns Nothing when the URI is handed to a program that is already
            ' running, so there is no process to wait on.
            Dim p As Diagnostics.Process = Diagnostics.Process.Start(mailto)
            If Not p Is Nothing Then
                If blnWait Then
                    If p.WaitForExit(200000) Then
                        If Not c Is Nothing Then
                            c.Cursor = Cursors.Default
                        End If
                    Else
                        If MessageBox.Show(GetLang("KillProzessMail", "Möchten sie das Mailprogramm beenden?"), "Kill process", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            If Not c Is Nothing Then
                                c.Cursor = Cursors.Default
                            End If

                            p.Kill()
                        End If
                    End If
                Else
                    If p.WaitForInputIdle(30000) Then
                        If Not c Is Nothing Then
                            c.Cursor = Cursors.Default
                        End If

                    Else
                        If Not c Is Nothing Then
                            c.Cursor = Cursors.Default
                        End If
                    End If
                End If
                p.Dispose()

            Else
                If blnWait Then
                    ' Without a process to watch, the user confirms by hand that the mail was
                    ' sent.
                    MsgBox(GetLang("MakeNecessaryAction", "Senden Sie die E-Mail und klicken Sie dann auf OK"))
                End If
                If Not c Is Nothing Then
                    c.Cursor = Cursors.Default
                End If

            End If
        Catch ex As Exception
            gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "clsGlobal.Mailto", False))
            MsgBox(ex.Message)
        End Try

    End Sub
    Public Shared Sub SendToThunderBird(ByVal attachments As String(), ByVal SendToCommand As String, Optional ByVal c As System.Windows.Forms.Control = Nothing)
        If String.IsNullOrEmpty(SendToCommand) Then
            Throw New ApplicationException("SendToCommand invalid!")
        End If
        Dim sAttachments As String = "-compose ""attachment='"
        If Not attachments Is Nothing Then
            For Each attachment As String In attachments
                ' The opening text is exactly 22 characters long, so the first attachment is added
                ' without a leading comma.
                sAttachments &= If(sAttachments.Length = 22, "", ",") & "file:///" & attachment & ""
            Next
        End If

        sAttachments &= "'"""

        Dim info As New ProcessStartInfo(SendToCommand, sAttachments)
        info.CreateNoWindow = False
        info.WindowStyle = ProcessWindowStyle.Normal

        If Not c Is Nothing Then
            c.Cursor = Cursors.WaitCursor
        End If

        Try
            Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
                If Not p Is Nothing Then
                    If p.WaitForExit(500000) Then
                        If Not c Is Nothing Then
                            c.Cursor = Cursors.Default
                        End If

                    Else
                        If MsgBox(GetLang("KillProzessMail", "Möchten sie das Mailprogramm beenden?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            If Not c Is Nothing Then
                                c.Cursor = Cursors.Default
                            End If

                            p.Kill()
                        End If
                    End If

                End If
                MsgBox(GetLang("MakeNecessaryAction", "Senden Sie die E-Mail und klicken Sie dann auf OK"))

            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If Not c Is Nothing Then
                c.Cursor = Cursors.Default
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Sends the message directly over SMTP. The parameterless SmtpClient takes its host and other
    ''' settings from the application configuration. A fixed sender is always used, and a fixed
    ''' recipient replaces an empty address. A send error is shown in a message box, and client and
    ''' message are disposed in both cases.
    ''' </summary>
    Public Shared Sub SendMail(ByVal address As String, ByVal Subject As String, ByVal Body As String, Optional ByVal attachments As String() = Nothing, Optional ByVal c As System.Windows.Forms.Control = Nothing)

        Dim sAttachments As String = ""
        Dim m As System.Net.Mail.MailMessage
        m = New System.Net.Mail.MailMessage("noreply@test.org", If(String.IsNullOrEmpty(address), "test@test.org", address), Subject, Body)
        If Not attachments Is Nothing Then
            For Each attachment As String In attachments
                If Not String.IsNullOrEmpty(attachment) Then
                    m.Attachments.Add(New System.Net.Mail.Attachment(attachment))
                End If
            Next
        End If
        Dim s As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient

        Try
            s.Send(m)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        s.Dispose()
        m.Dispose()

    End Sub

    ''' <summary>
    ''' Replaces spaces with vbCr in place, so the length stays the same. At each index that is a
    ''' multiple of Margin a break becomes pending, and the next space at or after it takes the
    ''' break. Example with Margin 10: "aaaa bbbbbbb cc dd" becomes "aaaa", CR, "bbbbbbb", CR, "cc
    ''' dd". Index 0 counts too, so the first space always breaks. Margin must be above zero for the
    ''' Mod.
    ''' </summary>
    Public Shared Sub LineBreak(ByRef s As String, Optional ByVal Margin As Integer = 80)
        Dim i As Integer
        Dim AddBreak As Boolean
        For i = 0 To s.Length - 1
            If i Mod Margin = 0 Then AddBreak = True
            If (AddBreak) AndAlso s.Substring(i, 1) = " " Then
                s = s.Remove(i, 1)
                s = s.Insert(i, vbCr)
                AddBreak = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Puts a five-digit counter between underscores in front of Text, or replaces or strips an
    ''' existing one. Example: Count 7 turns "img.jpg" and "_00003_img.jpg" both into
    ''' "_00007_img.jpg", and blnRemove gives "img.jpg". A Count above 99999 prints more digits, and
    ''' that prefix no longer matches the five-digit pattern on a later call.
    ''' </summary>
    Public Shared Function Number(ByVal Count As Long, ByVal Text As String, Optional ByVal blnRemove As Boolean = False) As String
        Dim s As String

        Dim regNumber As New Regex("^_\d{5}_")
        Dim MNumber As Match = regNumber.Match(Text)
        If MNumber.Success Then
            If Not blnRemove Then
                If MNumber.Value <> Count.ToString("_00000_") Then
                    s = regNumber.Replace(Text, Count.ToString("_00000_"))
                Else
                    s = Text
                End If
            Else
                s = regNumber.Replace(Text, "")
            End If
        Else
            If Not blnRemove Then
                s = Count.ToString("_00000_") & Text
            Else
                s = Text
            End If
        End If
        Return s
    End Function
    ''' <summary>
    ''' Equal only when both exist, have the same count and match entry by entry in order. The
    ''' &lt;&gt; compare ignores case under Option Compare Text. Two Nothing lists give False.
    ''' </summary>
    Public Shared Function StringCollectionEquals(ByRef List1 As System.Collections.Specialized.StringCollection, ByRef List2 As System.Collections.Specialized.StringCollection) As Boolean
        If List1 Is Nothing OrElse List2 Is Nothing Then
            Return False
        End If
        If List1.Count <> List2.Count Then
            Return False
        End If
        Dim i As Integer
        For i = 0 To List1.Count - 1
            If List1.Item(i) <> List2.Item(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Splits path on the tree's separator and descends one level per part, using the node key
    ''' (Name) at each level. Example: "C:\Fotos" with "\" looks up "C:" and then "Fotos" below it.
    ''' Any missing level gives Nothing.
    ''' </summary>
    Public Shared Function FindTreePath(ByVal tv As TreeView, ByVal path As String) As TreeNode
        Dim t As TreeNode
        If Not String.IsNullOrEmpty(path) Then
            Dim sa() As String = path.Split(New String() {tv.PathSeparator}, StringSplitOptions.None)
            Dim i As Integer
            If sa.GetUpperBound(0) > -1 Then
                i = 0
                t = tv.Nodes.Item(sa(i))
                For i = 1 To sa.GetUpperBound(0)
                    If t Is Nothing Then
                        Exit For
                    End If
                    t = t.Nodes.Item(sa(i))
                Next
            Else
                t = Nothing
            End If
        Else
            Return Nothing
        End If

        Return t
    End Function

    ''' <summary>
    ''' Registers, or with blnRemove removes, a class named Name with open and import ("-i")
    ''' commands for path, a handler Name &amp; "AutoPlay", and its entry under
    ''' ShowPicturesOnArrival, and stores RegAutoPlay in the settings. Returns True when done; every
    ''' other path leaves the function's default False.
    ''' </summary>
    Public Shared Function AutoPlayHandler(ByVal Name As String, ByVal path As String, ByVal blnRemove As Boolean, Optional ByVal blnExternal As Boolean = False) As Boolean
        gStatus = "ClsGlobal.AutoPlayHandler Start"
        ' Below version 6 the class and handler go under machine-wide keys, which need
        ' administrator rights; from 6 on they go under the per-user hive.
        If Environment.OSVersion.Version.Major < 6 Then
            If My.User.IsInRole(BuiltInRole.Administrator) Then
                Try
                    If Not blnRemove Then
                        Using regClass As RegistryKey = Registry.ClassesRoot.CreateSubKey(Name, RegistryKeyPermissionCheck.ReadWriteSubTree)
                            Using regImport As RegistryKey = regClass.CreateSubKey("shell\import\command")
                                regImport.SetValue(Nothing, """" & path & """ ""-i"" ""%1""")
                            End Using
                            Using regOpen As RegistryKey = regClass.CreateSubKey("shell\open\command")
                                regOpen.SetValue(Nothing, """" & path & """ ""%1""")
                            End Using
                        End Using
                    Else
                        Try
                            ' Removal errors in this branch are ignored one by one, so each later
                            ' step still runs.
                            Registry.ClassesRoot.DeleteSubKeyTree(Name)
                        Catch
                        End Try
                    End If

                    If Not blnRemove Then
                        Using regHandler As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey).CreateSubKey("Handlers\" & Name & "AutoPlay", RegistryKeyPermissionCheck.ReadWriteSubTree)
                            regHandler.SetValue("Action", "BrabeTro")
                            regHandler.SetValue("DefaultIcon", path)
                            regHandler.SetValue("InvokeProgID", Name)
                            regHandler.SetValue("InvokeVerb", "import")
                            regHandler.SetValue("Provider", "BrabeTro")
                        End Using
                    Else
                        Try
                            Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\Handlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete).DeleteSubKey(Name & "AutoPlay")
                        Catch
                        End Try
                    End If

                    If Not blnRemove Then
                        Using regEvent As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey).CreateSubKey("EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree)
                            regEvent.SetValue(Name & "AutoPlay", String.Empty)
                        End Using
                        SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", CStr(True))
                    Else
                        Using regEvent As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                            Try
                                regEvent.DeleteValue(Name & "AutoPlay")
                            Catch
                            End Try
                        End Using
                        SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", CStr(False))
                    End If
                    AutoPlayHandler = True
                Catch ex As UnauthorizedAccessException
                    MessageBox.Show(GetLang("AdminRightsrequired", "Sie müssen Administrator sein, um die Registry zu verändern!"), "Admin required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "ClsGlobal.AutoPlayHandler")
                End Try
            ElseIf Not blnExternal Then
                If MessageBox.Show(GetLang("LoginAsAdmin", "Zum setzen des AutoPlay-Handlers sind Administratorrechte erforderlich!" & vbCrLf & "Möchten Sie sich als Administrator anmelden?"), "Admin required!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Using frm As New frmLogon
                        ' The logon dialog repeats until the helper exits within 30 s or the user
                        ' leaves the dialog some other way than OK.
                        Do While frm.ShowDialog() = DialogResult.OK
                            ' Name, path and the remove flag are passed as three quoted arguments.
                            Dim sArgs As String = """" & Name & """ """ & path & """ """ & CStr(blnRemove) & """"
                            Dim pwd As New System.Security.SecureString
                            For Each ch As Char In frm.txtPassword.Text.ToCharArray
                                pwd.AppendChar(ch)
                            Next
                            Dim info As New ProcessStartInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "prjRegisterApp.exe"), sArgs)
                            With info
                                .Password = pwd
                                .UserName = frm.txtUserName.Text
                                .Domain = ""
                                .CreateNoWindow = True
                                ' Starting under other credentials requires UseShellExecute =
                                ' False.
                                .UseShellExecute = False
                            End With
                            Try
                                Using p As Process = Process.Start(info)
                                    ' Success means only that the helper exited within 30 s; its
                                    ' exit code is not read. Any other outcome reaches the Throw,
                                    ' shows its message and opens the dialog again.
                                    If p.WaitForExit(30000) Then AutoPlayHandler = True : Exit Do
                                End Using
                                Throw New ApplicationException("RegisterApp failed!")
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        Loop
                    End Using
                End If
            End If
        Else
            ' From version 6 on, everything goes under the current user's hive, so no
            ' administrator rights are needed. These removal steps have no inner Try, so the first
            ' one that throws skips the rest, including the settings flag.
            Try
                If Not blnRemove Then
                    Using regClasses As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey), regClass As RegistryKey = regClasses.CreateSubKey(Name, RegistryKeyPermissionCheck.ReadWriteSubTree)
                        Using regImport As RegistryKey = regClass.CreateSubKey("shell\import\command")
                            regImport.SetValue(Nothing, """" & path & """ ""-i"" ""%1""")
                        End Using
                        Using regOpen As RegistryKey = regClass.CreateSubKey("shell\open\command")
                            regOpen.SetValue(Nothing, """" & path & """ ""%1""")
                        End Using
                    End Using
                Else
                    Using regClasses As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                        regClasses.DeleteSubKeyTree(Name)
                    End Using
                End If

                If Not blnRemove Then
                    Using regHandlers As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey), regHandler As RegistryKey = regHandlers.CreateSubKey("Handlers\" & Name & "AutoPlay", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        regHandler.SetValue("Action", "BrabeTro")
                        regHandler.SetValue("DefaultIcon", path)
                        regHandler.SetValue("InvokeProgID", Name)
                        regHandler.SetValue("InvokeVerb", "import")
                        regHandler.SetValue("Provider", "BrabeTro")
                    End Using
                Else
                    Using regHandlers As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\Handlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                        regHandlers.DeleteSubKey(Name & "AutoPlay")
                    End Using
                End If

                If Not blnRemove Then
                    Using regHandlers As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.CreateSubKey), regEvent As RegistryKey = regHandlers.CreateSubKey("EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        regEvent.SetValue(Name & "AutoPlay", String.Empty)
                    End Using
                    SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", CStr(True))
                Else
                    Using regEvent As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\AutoPlayHandlers\EventHandlers\ShowPicturesOnArrival", RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.Delete)
                        regEvent.DeleteValue(Name & "AutoPlay")
                    End Using
                    SaveSetting("PhotoPrinter", "Settings", "RegAutoPlay", CStr(False))
                End If
                AutoPlayHandler = True
            Catch ex As UnauthorizedAccessException
                MessageBox.Show(GetLang("AdminRightsrequired", "Sie müssen Administrator sein, um die Registry zu verändern!"), "Admin required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Catch ex As Exception
                clsErrorHandling.HandleError(ex, "ClsGlobal.AutoPlayHandler")
            End Try
        End If
    End Function

    ''' <summary>
    ''' Event data for the shared folder events. Folder holds a path; for CloseAllOpenFiles it holds
    ''' a file path.
    ''' </summary>
    Public Class FolderSelectedEventArgs
        Inherits System.EventArgs
        Public Folder As String
        Public Cancel As Boolean
        Public Sub New(ByVal pFolder As String)
            Folder = pFolder
        End Sub
    End Class

    ''' <summary>
    ''' Wraps a ToolStripProgressBar so that setting an out-of-range Value is ignored instead of
    ''' throwing.
    ''' </summary>
    Public Class NonErrorToolStripProgressBar
        Private _tspb As ToolStripProgressBar
        Public Sub New(ByVal Child As ToolStripProgressBar)
            _tspb = Child
        End Sub
        Public ReadOnly Property Child() As ToolStripProgressBar
            Get
                Return _tspb
            End Get
        End Property
        Public Property Value() As Integer
            Get
                Return _tspb.Value
            End Get
            Set(ByVal value As Integer)
                ' Example: with Maximum 10, a Value of 11 is dropped. Every accepted value also
                ' makes the bar visible, so it reappears even after Visible was set to False.
                If value >= _tspb.Minimum AndAlso value <= _tspb.Maximum Then
                    _tspb.Value = value
                    _tspb.Visible = True
                End If
            End Set
        End Property
        Public Property Visible() As Boolean
            Get
                Return _tspb.Visible
            End Get
            Set(ByVal value As Boolean)
                _tspb.Visible = value
            End Set
        End Property
        Public Property Minimum() As Integer
            Get
                Return _tspb.Minimum
            End Get
            Set(ByVal value As Integer)
                _tspb.Minimum = value
            End Set
        End Property
        Public Property Maximum() As Integer
            Get
                Return _tspb.Maximum
            End Get
            Set(ByVal value As Integer)
                _tspb.Maximum = value
            End Set
        End Property
    End Class
End Class
