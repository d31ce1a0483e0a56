' Records one undoable action: its text, an EnumActionType, where the backup and the original
' live, the selected list view item and path, the last image and the old name. The first
' constructor takes local paths. The second takes FTP/WebDav property objects and sets both path
' strings to empty, so OrigPath and BakPath then return each object's FullUri. Subitems is created
' on first read, and Index can be set only from within the assembly. Option Compare Text makes the
' name check in ImgCreated ignore case.
Option Compare Text
Imports System.Drawing

Public Class clsUndo
    ''' <summary>
    ''' Friend, so only code inside the assembly can set the value that Index exposes.
    ''' </summary>
    Friend _Index As Integer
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
    ''' <summary>
    ''' True for Edit, Crop, RemoveRedEyes and any action whose enum name ends in Img, such as
    ''' RotateLeftImg or DeleteImg; Rotate180 gives false, Rotate180Img true, and Resize false.
    ''' </summary>
    Public Function ImgCreated() As Boolean
        If Me._ActionType = EnumActionType.Edit OrElse Me._ActionType = EnumActionType.Crop OrElse Me._ActionType = EnumActionType.RemoveRedEyes OrElse Me._ActionType = EnumActionType.CreateImg OrElse Microsoft.VisualBasic.Right(System.Enum.GetName(Me._ActionType.GetType, Me._ActionType), 3) = "Img" Then
            Return True
        Else
            Return False
        End If
    End Function
    Dim _Action As String
    Dim _ActionType As EnumActionType
    Dim _BakPath As String
    Dim _OrigPath As String
    Dim _OldName As String
    Dim _SelLVItem As System.Windows.Forms.ListViewItem
    Dim _SelPath As String
    Dim _SubItems As clsCol.clsColUndo
    Dim _LastImage As Image
    Dim _ftpPropsOrig As clsFTPWebDav.FTPProps
    Dim _ftpPropsBak As clsFTPWebDav.FTPProps
    ''' <summary>
    ''' Prefers the original's FTP properties, falls back to the backup's, and is Nothing when
    ''' neither was given.
    ''' </summary>
    Public ReadOnly Property ftpProps As clsFTPWebDav.FTPProps
        Get
            If Me._ftpPropsOrig IsNot Nothing Then
                Return Me._ftpPropsOrig
            Else
                Return Me._ftpPropsBak
            End If
        End Get
    End Property
    Public ReadOnly Property ftpPropsOrig As clsFTPWebDav.FTPProps
        Get
            Return _ftpPropsOrig
        End Get
    End Property
    Public ReadOnly Property ftpPropsBak As clsFTPWebDav.FTPProps
        Get
            Return _ftpPropsBak
        End Get
    End Property
    Public ReadOnly Property LastImage As Image
        Get
            Return _LastImage
        End Get
    End Property
    Public ReadOnly Property Subitems As clsCol.clsColUndo
        Get
            ' Created on first access, so callers never receive Nothing.
            If _SubItems Is Nothing Then
                _SubItems = New clsCol.clsColUndo
            End If
            Return _SubItems
        End Get
    End Property
    Public Property SelPath As String
        Get
            Return _SelPath
        End Get
        Set(ByVal value As String)
            _SelPath = value
        End Set
    End Property
    Public Property OldName As String
        Get
            Return _OldName
        End Get
        Set(ByVal value As String)
            _OldName = value
        End Set
    End Property
    Public Property SelLVItem As System.Windows.Forms.ListViewItem
        Get
            Return _SelLVItem
        End Get
        Set(ByVal value As System.Windows.Forms.ListViewItem)
            _SelLVItem = value
        End Set
    End Property
    Public Property OrigPath As String
        Get
            ' Both Nothing and an empty string fall back to the FTP URI when one exists; a local
            ' path that is set always wins.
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
    Public Property BakPath As String
        Get
            ' As with OrigPath, an empty path string falls back to the backup's FTP URI when one
            ' exists.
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
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property
    Public Property Action As String
        Get
            Return _Action
        End Get
        Set(ByVal value As String)
            _Action = value
        End Set
    End Property
    Public Property ActionType As EnumActionType
        Get
            Return _ActionType
        End Get
        Set(ByVal value As EnumActionType)
            _ActionType = value
        End Set
    End Property
    ''' <summary>
    ''' Local-file form: the FTP property fields stay Nothing, so ftpProps returns Nothing for these
    ''' entries.
    ''' </summary>
    Public Sub New(ByVal Action As String, ByVal ActionType As EnumActionType, ByVal BakPath As String, ByVal OrigPath As String _
                   , ByVal SelLVitem As System.Windows.Forms.ListViewItem, ByVal SelPath As String, ByVal LastImage As Image, ByVal OldName As String)
        _Action = Action
        _ActionType = ActionType
        _BakPath = BakPath
        _OrigPath = OrigPath
        _SelLVItem = SelLVitem
        _SelPath = SelPath
        _LastImage = LastImage
        _OldName = OldName
    End Sub
    Public Sub New(ByVal Action As String, ByVal ActionType As EnumActionType, ByVal ftpPropsBak As clsFTPWebDav.FTPProps, ByVal ftpPropsOrig As clsFTPWebDav.FTPProps _
                   , ByVal SelLVitem As System.Windows.Forms.ListViewItem, ByVal SelPath As String, ByVal LastImage As Image, ByVal OldName As String)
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
