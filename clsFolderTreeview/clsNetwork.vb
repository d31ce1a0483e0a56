''' <summary>
''' Shows a folder-browser dialog whose root is forced by writing the dialog's non-public rootFolder
''' field through reflection, then returns the chosen path, or an empty string when the user does
''' not confirm.
''' </summary>
Public Class clsNetwork
#Region "Shell"
    'http://www.vbforums.com/showthread.php?t=375101&highlight=selectedpath

    Public Shared Function GetNetworkFolders(Optional ByVal rootPath As String = "") As String
        Dim rootFolderInfo As Reflection.FieldInfo
        Dim folderDialog As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        ' The caller's path is preselected; the default empty string leaves no preselection.
        folderDialog.SelectedPath = rootPath
        ' Set Root Folder to the network neighbourhood
        Dim dialogType As Type = folderDialog.GetType
        Const fieldFlags As System.Reflection.BindingFlags = _
            (System.Reflection.BindingFlags.Instance _
                Or System.Reflection.BindingFlags.NonPublic)
        ' Instance plus NonPublic limits the lookup to private per-object fields.
        rootFolderInfo = dialogType.GetField("rootFolder", fieldFlags)
        rootFolderInfo.SetValue(folderDialog, _
            CType(18, System.Environment.SpecialFolder))
        If folderDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return folderDialog.SelectedPath
        End If
        ' Reached for every result other than OK, such as Cancel.
        Return ""
    End Function

#End Region

End Class
