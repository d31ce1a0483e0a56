Imports System.IO
Imports System.Drawing.Imaging
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal

''' <summary>
''' Picture operations on list items that the main form and the viewer share: rotate or flip a
''' picture and turn it by its EXIF orientation. Every change is recorded for undo. _frmViewer is
''' the viewer that the main form creates; it is reloaded when it shows a changed picture.
''' </summary>
Public Module modGrafics
    Friend _frmViewer As frmViewer

    Private Const PropOrientation As Integer = &H112

    ''' <summary>
    ''' Rotates or flips the picture of lvi. An unsaved in-memory picture is changed in memory and
    ''' its previous image goes to undo. A file is moved to its backup name and the turned picture
    ''' is saved under the original name, so undo can move the backup back. idx is the list index
    ''' of lvi (-1: lvi.Index); the viewer is reloaded when it shows that index. With a parent the
    ''' undo step becomes one of its sub-steps.
    ''' </summary>
    Public Sub RotateFlipImage(ByVal lvi As ListViewItem, ByVal t As RotateFlipType, Optional ByVal idx As Long = -1, Optional ByVal parent As clsUndo = Nothing)
        gStatus = "modGrafics.RotateFlipImage Start"
        If lvi Is Nothing Then Exit Sub
        If idx = -1 Then idx = lvi.Index
        Dim Props As LVItemProps = TryCast(lvi.Tag, LVItemProps)
        Dim Action As String = GetLang("Rotate", "Drehen", "general")
        If Props IsNot Nothing AndAlso Props.Img IsNot Nothing Then
            Dim img As Image = New Bitmap(Props.Img)
            img.RotateFlip(t)
            AddToUndo(lvi.Name, "", Action, ActionType(t, True), lvi, lvi.Name, parent, False, Props.Img, "")
            clsGrafics.SetLVItemProps(lvi, img, img.Size, 0, Nothing, -1, False, False)
        ElseIf File.Exists(lvi.Name) Then
            Dim ViewerStream As Stream = Nothing
            If _frmViewer IsNot Nothing AndAlso _frmViewer.PicPath = lvi.Name Then ViewerStream = _frmViewer.UcpB.Stream
            If Not TurnFile(lvi.Name, t, Nothing, Action, ActionType(t, False), lvi, lvi.Name, parent, ViewerStream) Then Exit Sub
        Else
            Exit Sub
        End If
        If TypeOf lvi.ListView Is PictureListView.ucPictureListview Then
            lvi.ImageIndex = -1
            DirectCast(lvi.ListView, PictureListView.ucPictureListview).GetPicsForLVItem(lvi, False)
        End If
        If _frmViewer IsNot Nothing AndAlso _frmViewer.Visible AndAlso _frmViewer.Index = idx Then _frmViewer.GetImage(lvi.Name, lvi, Nothing)
        gStatus = "modGrafics.RotateFlipImage Finished"
    End Sub

    ''' <summary>
    ''' Turns the picture file by its EXIF orientation (tag 0x112) and sets the tag to 1 (normal).
    ''' A file without the tag, or with 1, is left alone. SelLVItem and SelPath are the list's
    ''' selection, recorded with the undo step. stream is a stream open on the file (the viewer's),
    ''' closed before the file is moved. Returns True when the file was turned.
    ''' </summary>
    Public Function AutoRotate(ByVal FileName As String, ByVal SelLVItem As ListViewItem, ByVal SelPath As String, Optional ByVal stream As Stream = Nothing) As Boolean
        gStatus = "modGrafics.AutoRotate " & FileName
        Dim Orientation As Integer = 1
        ' Read from the file: under Mono a picture read from a stream has no EXIF properties.
        Using img As Image = Image.FromFile(FileName)
            If Array.IndexOf(img.PropertyIdList, PropOrientation) <> -1 Then Orientation = BitConverter.ToUInt16(img.GetPropertyItem(PropOrientation).Value, 0)
        End Using
        Dim t As RotateFlipType
        Select Case Orientation
            Case 2 : t = RotateFlipType.RotateNoneFlipX
            Case 3 : t = RotateFlipType.Rotate180FlipNone
            Case 4 : t = RotateFlipType.RotateNoneFlipY
            Case 5 : t = RotateFlipType.Rotate90FlipX
            Case 6 : t = RotateFlipType.Rotate90FlipNone
            Case 7 : t = RotateFlipType.Rotate270FlipX
            Case 8 : t = RotateFlipType.Rotate270FlipNone
            Case Else : Return False
        End Select
        If Not TurnFile(FileName, t, PropOrientation, GetLang("AutoRotate", "Automatisches Drehen", "general"), ActionType(t, False), SelLVItem, SelPath, Nothing, stream) Then Return False
        If _frmViewer IsNot Nothing AndAlso _frmViewer.Visible AndAlso _frmViewer.PicPath = FileName Then _frmViewer.GetImage(FileName, Nothing, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Moves FileName to its backup name, saves the turned picture under FileName and records the
    ''' undo step. With ResetProp the EXIF orientation is set to 1.
    ''' </summary>
    Private Function TurnFile(ByVal FileName As String, ByVal t As RotateFlipType, ByVal ResetProp As Object, ByVal Action As String, ByVal ActType As clsUndo.EnumActionType, ByVal SelLVItem As ListViewItem, ByVal SelPath As String, ByVal parent As clsUndo, ByVal stream As Stream) As Boolean
        If stream IsNot Nothing Then stream.Close()
        If _frmViewer IsNot Nothing AndAlso _frmViewer.UcpB.Stream Is stream Then _frmViewer.UcpB.Stream = Nothing
        Dim BackPath As String = GetBackPath(FileName)
        Dim Folder As String = Path.GetDirectoryName(FileName)
        DisableWatchers(Folder, False)
        Try
            My.Computer.FileSystem.RenameFile(FileName, Path.GetFileName(BackPath))
            Try
                Using img As Image = Image.FromFile(BackPath)
                    img.RotateFlip(t)
                    If ResetProp IsNot Nothing Then
                        Dim p As PropertyItem = img.GetPropertyItem(CInt(ResetProp))
                        p.Value = BitConverter.GetBytes(CShort(1))
                        clsGrafics.SetImgPropertyItem(img, p)
                    End If
                    clsGrafics.SaveImg(img, FileName)
                End Using
            Catch
                ' The original goes back in place when the turned picture cannot be written.
                If File.Exists(FileName) Then File.Delete(FileName)
                My.Computer.FileSystem.RenameFile(BackPath, Path.GetFileName(FileName))
                Throw
            End Try
        Finally
            EnableWatchers(Folder, False)
        End Try
        AddToUndo(FileName, BackPath, Action, ActType, SelLVItem, SelPath, parent, False, Nothing, "")
        Return True
    End Function

    ''' <summary>
    ''' The undo action type of a turn: the file member, or its "Img" member for an in-memory
    ''' picture (undo then restores the previous image instead of the backup file).
    ''' </summary>
    Private Function ActionType(ByVal t As RotateFlipType, ByVal blnImg As Boolean) As clsUndo.EnumActionType
        Select Case t
            Case RotateFlipType.Rotate90FlipNone
                Return If(blnImg, clsUndo.EnumActionType.RotateRightImg, clsUndo.EnumActionType.RotateRight)
            Case RotateFlipType.Rotate270FlipNone
                Return If(blnImg, clsUndo.EnumActionType.RotateLeftImg, clsUndo.EnumActionType.RotateLeft)
            Case RotateFlipType.Rotate180FlipNone
                Return If(blnImg, clsUndo.EnumActionType.Rotate180Img, clsUndo.EnumActionType.Rotate180)
            Case RotateFlipType.RotateNoneFlipX
                Return If(blnImg, clsUndo.EnumActionType.FlipHorizontalImg, clsUndo.EnumActionType.FlipHorizontal)
            Case RotateFlipType.RotateNoneFlipY
                Return If(blnImg, clsUndo.EnumActionType.FlipVerticalImg, clsUndo.EnumActionType.FlipVertical)
            Case RotateFlipType.Rotate90FlipX
                Return If(blnImg, clsUndo.EnumActionType.RotateRightFlipHorizontalImg, clsUndo.EnumActionType.RotateRightFlipHorizontal)
            Case Else
                Return If(blnImg, clsUndo.EnumActionType.RotateLeftFlipHorizontalImg, clsUndo.EnumActionType.RotateLeftFlipHorizontal)
        End Select
    End Function
End Module
