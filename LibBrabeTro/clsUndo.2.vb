' Records one undoable file or image action: its description and type, the backup and original
' locations (either local paths or clsFTPWebDav.FTPProps), the selected list item and path, the
' last image, and the old name. The first constructor takes local paths and the second takes FTP
' props. OrigPath and BakPath fall back to the props' FullUri when the local string is empty, so
' callers can read one path either way. Option Compare Text makes the suffix test in ImgCreated
' case-insensitive.
Option Compare Text

Imports System.Drawing.Imaging

Public Class clsUndo
    ''' <summary>
    ''' Friend, so only code in this assembly can set it. Index exposes it read-only.
    ''' </summary>
    Friend _Index As Integer

    ''' <summary>
    ''' ImgCreated depends on member names, not values. Any member whose name ends in Img counts as
    ''' creating an image, so renaming a member changes that test.
    ''' </summary>
    Public Enum EnumActionType
        undefined
        CreateImg
        Delete
        DeleteImg
        Rename
        Create
        RotateRight
        RotateRightFlipHorizontal
        RotateLeft
        RotateLeftFlipHorizontal
        Rotate180
        RotateRightImg
        RotateRightFlipHorizontalImg
        RotateLeftImg
        RotateLeftFlipHorizontalImg
        Rotate180Img
        FlipHorizontal
        FlipHorizontalImg
        FlipVertical
        FlipVerticalImg
        Move
        Copy
        Change
        Edit
        Crop
        Resize
        RemoveRedEyes
    End Enum

    Private _Action As String
    Private _ActionType As EnumActionType

    Private _BakPath As String
    Private _OrigPath As String

    Private _OldName As String

    Private _SelLVItem As ListViewItem
    Private _SelPath As String
    Private _SubItems As LibBrabeTro.clsCol.clsColUndo
    Private _LastImage As Drawing.Image

    Private _ftpPropsOrig As clsFTPWebDav.FTPProps
    Private _ftpPropsBak As clsFTPWebDav.FTPProps

    ''' <summary>
    ''' True for Edit, Crop, RemoveRedEyes and any type whose name ends in Img, such as
    ''' RotateLeftImg or DeleteImg. CreateImg matches both tests. Because of Option Compare Text,
    ''' the suffix comparison ignores case.
    ''' </summary>
    Public Function ImgCreated() As Boolean
        Return _ActionType = EnumActionType.Edit OrElse _
               _ActionType = EnumActionType.Crop OrElse _
               _ActionType = EnumActionType.RemoveRedEyes OrElse _
               _ActionType = EnumActionType.CreateImg OrElse _
               Right(System.Enum.GetName(_ActionType.GetType, _ActionType), 3) = "Img"
    End Function

    ''' <summary>
    ''' Prefers the original-location props and falls back to the backup ones. It is Nothing when
    ''' neither was given, as with the path constructor.
    ''' </summary>
    Public ReadOnly Property ftpProps() As clsFTPWebDav.FTPProps
        Get
            If _ftpPropsOrig IsNot Nothing Then
                Return _ftpPropsOrig
            Else
                Return _ftpPropsBak
            End If
        End Get
    End Property
    Public ReadOnly Property ftpPropsOrig() As clsFTPWebDav.FTPProps
        Get
            Return _ftpPropsOrig
        End Get
    End Property
    Public ReadOnly Property ftpPropsBak() As clsFTPWebDav.FTPProps
        Get
            Return _ftpPropsBak
        End Get
    End Property

    Public ReadOnly Property LastImage() As Drawing.Image
        Get
            Return _LastImage
        End Get
    End Property
    ''' <summary>
    ''' Created on first read, so this property never returns Nothing.
    ''' </summary>
    Public ReadOnly Property Subitems() As clsCol.clsColUndo
        Get
            If _SubItems Is Nothing Then
                _SubItems = New clsCol.clsColUndo
            End If
            Return _SubItems
        End Get
    End Property

    Public Property SelPath() As String
        Get
            Return _SelPath
        End Get
        Set(ByVal value As String)
            _SelPath = value
        End Set
    End Property
    Public Property OldName() As String
        Get
            Return _OldName
        End Get
        Set(ByVal value As String)
            _OldName = value
        End Set
    End Property

    Public Property SelLVItem() As ListViewItem
        Get
            Return _SelLVItem
        End Get
        Set(ByVal value As ListViewItem)
            _SelLVItem = value
        End Set
    End Property
    Public Property OrigPath() As String
        Get
            ' The FTP constructor stores an empty string, so this returns the original props'
            ' FullUri when they exist. Otherwise the stored string is returned as is.
            If String.IsNullOrEmpty(_OrigPath) AndAlso _ftpPropsOrig IsNot Nothing Then
                Return _ftpPropsOrig.FullUri.ToString
            Else
                Return _OrigPath
            End If
        End Get
        Set(ByVal value As String)
            _OrigPath = value
        End Set
    End Property
    Public Property BakPath() As String
        Get
            ' Same fallback as OrigPath, but using the backup props.
            If String.IsNullOrEmpty(_BakPath) AndAlso _ftpPropsBak IsNot Nothing Then
                Return _ftpPropsBak.FullUri.ToString
            Else
                Return _BakPath
            End If
        End Get
        Set(ByVal value As String)
            _BakPath = value
        End Set
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return _Index
        End Get
    End Property
    Public Property Action() As String
        Get
            Return _Action
        End Get
        Set(ByVal nValue As String)
            _Action = nValue
        End Set
    End Property
    Public Property ActionType() As EnumActionType
        Get
            Return _ActionType
        End Get
        Set(ByVal nValue As EnumActionType)
            _ActionType = nValue
        End Set
    End Property

    ''' <summary>
    ''' For local files. Both FTP props stay Nothing, so ftpProps returns Nothing. BakPath comes
    ''' before OrigPath in the parameter list.
    ''' </summary>
    Public Sub New(ByVal Action As String, _
                   ByVal ActionType As EnumActionType, _
                   ByVal BakPath As String, _
                   ByVal OrigPath As String, _
                   ByVal SelLVitem As ListViewItem, _
                   ByVal SelPath As String, _
                   ByVal LastImage As Drawing.Image, _
                   ByVal OldName As String)
        _Action = Action
        _ActionType = ActionType
        _BakPath = BakPath
        _OrigPath = OrigPath
        _SelLVItem = SelLVitem
        _SelPath = SelPath
        _LastImage = LastImage
        _OldName = OldName
    End Sub

    ''' <summary>
    ''' For remote files. Both local paths are set to empty strings, so OrigPath and BakPath read
    ''' back the props' FullUri, or an empty string when that prop is Nothing.
    ''' </summary>
    Public Sub New(ByVal Action As String, _
                   ByVal ActionType As EnumActionType, _
                   ByVal ftpPropsBak As clsFTPWebDav.FTPProps, _
                   ByVal ftpPropsOrig As clsFTPWebDav.FTPProps, _
                   ByVal SelLVitem As ListViewItem, _
                   ByVal SelPath As String, _
                   ByVal LastImage As Drawing.Image, _
                   ByVal OldName As String)
        _Action = Action
        _ActionType = ActionType
        _BakPath = ""
        _OrigPath = ""
        _SelLVItem = SelLVitem
        _SelPath = SelPath
        _LastImage = LastImage
        _OldName = OldName
        _ftpPropsBak = ftpPropsBak
        _ftpPropsOrig = ftpPropsOrig
    End Sub
End Class
