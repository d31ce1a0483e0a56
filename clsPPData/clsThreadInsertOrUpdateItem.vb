' Runs picture insert-or-update jobs on the thread pool, one clsInsertOrUpdateItem per file. Start
' fills in a job object, reusing a finished one when it finds one, counts it as active and queues
' it. The collection keeps every job, so Finished can tell when all of them are done. The
' active-thread counter is guarded by a semaphore that starts with one free slot, so it works as a
' lock around each read or change.
Imports System.Threading
Imports LibBrabeTro
Public Class clsThreadInsertOrUpdateItem
    Private _ActiveThreadCount As Integer
    Private _colInsertOrUpdateItem As New Collections.ObjectModel.Collection(Of clsInsertOrUpdateItem) 'clsInsertOrUpdateItem

    Public Property ActiveThreadCount() As Integer
        Get
            Try
                s.WaitOne()
                Return _ActiveThreadCount
            Finally
                s.Release()
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                s.WaitOne()
                _ActiveThreadCount = Value
            Finally
                s.Release()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The increment and decrement each run under the lock as a single step, unlike reading the
    ''' property and then setting it.
    ''' </summary>
    Public Sub INCActiveThreadCount()
        Try
            s.WaitOne()
            _ActiveThreadCount += 1
        Finally
            s.Release()
        End Try
    End Sub
    Public Sub DECActiveThreadCount()
        Try
            s.WaitOne()
            _ActiveThreadCount -= 1
        Finally
            s.Release()
        End Try

    End Sub

    ''' <summary>
    ''' True only when every job in the collection reports finished; an empty collection also gives
    ''' True.
    ''' </summary>
    Public ReadOnly Property Finished() As Boolean
        Get
            For Each itm As clsInsertOrUpdateItem In colInsertOrUpdateItem
                If Not itm.Finished Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' An initial count of 1 makes this a mutex; gmaxThreadCount + 2 is only the upper limit for
    ''' Release.
    ''' </summary>
    Dim s As New System.Threading.Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

    Dim blnRunning As Boolean

    Public Sub Start( _
        ByRef DBPP As dsPP, _
        ByRef LVData As clsPictureDataListview, _
        ByVal RootCat As dsPP.CategoriesRow, _
        ByVal ParentCat As dsPP.ParentCategoriesRow, _
        ByVal F As String, _
      Optional ByVal blnUpdate As Boolean = True, _
      Optional ByVal blnDontInsert As Boolean = False, _
      Optional ByVal blnKeepPositionOnUpdate As Boolean = False, _
      Optional ByVal blnKeepPicNameOnUpdate As Boolean = True, _
      Optional ByVal blnThumbsFast As Boolean = True, _
      Optional ByVal blnKeepThumbs As Boolean = False, _
      Optional ByVal blnUpdateExif As Boolean = False, _
      Optional ByVal blnAddDataItems As Boolean = True, _
      Optional ByVal UserComment As String = "", _
      Optional ByVal Description As String = "", _
      Optional ByVal Name As String = "", _
      Optional ByVal LVItem As System.Windows.Forms.ListViewItem = Nothing, _
      Optional ByRef CategoryOfPictureRow As dsPP.CategoriesOfPicturesRow = Nothing, _
      Optional ByVal Position As Long = 0, _
      Optional ByVal ftpProps As clsFTPWebDav.FTPProps = Nothing, _
      Optional ByRef Dtrans As System.Data.SQLite.SQLiteTransaction = Nothing _
      )
        ' Passed to the job's start method as the thread-pool state object.
        Dim AutoEvent As New System.Threading.AutoResetEvent(False)
        Dim C As clsInsertOrUpdateItem = Nothing
        ' The first finished job is taken out and refilled. Removing it inside For Each works here
        ' only because the loop exits at once.
        For Each Col As clsInsertOrUpdateItem In colInsertOrUpdateItem
            If Col.Finished Then
                colInsertOrUpdateItem.Remove(Col)
                C = Col
                Exit For
            End If
        Next
        ' If no finished job was found, a new one is created.
        If C Is Nothing OrElse C.Finished = False Then C = New clsInsertOrUpdateItem()
        With C
            .Parent = Me
            .Finished = False
            .RootCat = RootCat
            .blnDontInsert = blnDontInsert
            .blnKeepPicNameOnUpdate = blnKeepPicNameOnUpdate
            .blnKeepPositionOnUpdate = blnKeepPositionOnUpdate
            .blnKeepThumbs = blnKeepThumbs
            .blnThumbsFast = blnThumbsFast
            .blnUpdate = blnUpdate
            .blnUpdateExif = blnUpdateExif
            .blnAddDataItems = blnAddDataItems
            .CategoryOfPictureRow = CategoryOfPictureRow
            .DBPP = DBPP
            .Description = Description
            ' The current values of the ByRef arguments are stored in the job when it is queued.
            .Dtrans = Dtrans
            .F = F
            .LVData = LVData
            .LVItem = LVItem
            .Name = Name
            .ParentCat = ParentCat
            .Position = Position
            .UserComment = UserComment
            .ftpProps = ftpProps

            ' Counted before the job is queued, so the counter is already raised by the time the
            ' job starts to run.
            Me.INCActiveThreadCount()
            Threading.ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf .InsertOrUpdateItemStart), AutoEvent)
            ' Added after queueing, so a reused job moves to the end of the collection.
            colInsertOrUpdateItem.Add(C)
        End With
    End Sub

    Public ReadOnly Property colInsertOrUpdateItem() As Collections.ObjectModel.Collection(Of clsInsertOrUpdateItem)
        Get
            Return _colInsertOrUpdateItem
        End Get
    End Property
End Class
