Option Explicit On

Imports System.Threading
Imports LibBrabeTro

Partial Public Class dsPP
    Inherits Global.System.Data.DataSet

    Public ConPP As System.Data.SQLite.SQLiteConnection

    Private _Initializing As Boolean

    Public Sub FilldsPPT(ByVal ParentFolder As String, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing, Optional ByVal blnInitFav As Boolean = False)
        ''' <summary>
        ''' Auffüllen des dsPP mit den Daten aus der Datenbank für alle im Überordner enthaltenen Daten
        ''' </summary>
        ''' <param name="ParentFolder">Überordner als ''String.</!--param-->
        ''' <exception cref="System.ApplicationException">Mit innerexeption caught exception</!--exception-->
        Dim blnCloseConPPAtfer As Boolean
        ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Start Folder: " & ParentFolder

        ParentFolder &= "%"

        ''DT 'pictures 
        '' Auswahl der zum Überordner gehörigen Pictures

        _Initializing = True

        Dim i As Int32

        Try
            Me.DataSetName = "dsPP"

            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                blnCloseConPPAtfer = True
            End If

            'Bilder auffüllen
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures"

            Dim P As System.Data.SQLite.SQLiteParameter

            Dim strS As String = "Select * FROM Pictures WHERE File LIKE ? "

            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures Create Command"
            Using CMD As New System.Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD.Transaction = DTrans

                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures Add Parameter"
                P = CMD.Parameters.Add("@File", DbType.StringFixedLength, 255)
                P.Direction = ParameterDirection.Input
                P.Value() = ParentFolder

                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Pictures Create Adapter"

                Using DA As New System.Data.SQLite.SQLiteDataAdapter(CMD)
                    DA.Fill(Me, "Pictures")
                End Using
            End Using

            'kats auffüllen
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Categories"
            strS = "Select * FROM Categories WHERE ID IN (Select CategoryID FROM ParentCategories WHERE Folder LIKE ?)"
            Using CMD As New System.Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD.Transaction = DTrans

                P = CMD.Parameters.Add("@Folder", DbType.StringFixedLength, 255)
                P.Direction = ParameterDirection.Input
                P.Value() = ParentFolder

                Using DA As New System.Data.SQLite.SQLiteDataAdapter(CMD)
                    DA.Fill(Me, "Categories")
                End Using
            End Using


            'Kat of pics auffüllen
            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill CatOPics"
            strS = "Select * FROM CategoriesOfPictures WHERE CategoryID IN (Select CategoryID FROM ParentCategories WHERE Folder LIKE ?)"

            Using CMD As New System.Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD.Transaction = DTrans

                P = CMD.Parameters.Add("@Folder", DbType.StringFixedLength, 255)
                P.Direction = ParameterDirection.Input
                P.Value() = ParentFolder

                Using DA As New System.Data.SQLite.SQLiteDataAdapter(CMD)
                    DA.Fill(Me, "CategoriesOfPictures")
                End Using
            End Using


            ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill ParentCategories"
            strS = "Select ParentCategories.* FROM ParentCategories INNER JOIN Categories ON Categories.ID = ParentCategories.CategoryID WHERE ParentCategories.Folder LIKE ? ORDER BY Categories.Name"

            Using CMD As New System.Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD.Transaction = DTrans

                P = CMD.Parameters.Add("@CategoryID", DbType.StringFixedLength, 255)
                P.Direction = ParameterDirection.Input
                P.Value() = ParentFolder

                Using DA As New System.Data.SQLite.SQLiteDataAdapter(CMD)
While True
                    Try
                        DA.Fill(Me, "ParentCategories")
                        Exit While

                    Catch ex As ConstraintException
                        ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill ParentCategories Constraintexception"
                        RemoveNonExistentEntrysFROMParentCategories()

                        i += 1
                        Dim DR() As DataRow = Me.ParentCategories.Select("Folder LIKE " & clsTools.MakeFitForQuerySelectP(ParentFolder))
                        For Each DRR As DataRow In DR
                            Me.ParentCategories.Rows.Remove(DRR)
                        Next

                        If i < 2 Then Continue While
                        RemoveDoubleEntriesFromParentCategories()

                        If i < 3 Then Continue While

                        Throw New ApplicationException("clsDBPP.FilldsPPTFolder Error!", ex)
                    End Try
End While
                End Using
            End Using

            If blnInitFav Then
                'Favoriten auffüllen
                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill FavFolder"
                Dim FavFolderdaTableAdapter As New System.Data.SQLite.SQLiteDataAdapter("Select * FROM FavFolder", Me.ConPP)
                Using FavFolderdaTableAdapter
                    FavFolderdaTableAdapter.SelectCommand.Transaction = DTrans
                    FavFolderdaTableAdapter.Fill(Me, "FavFolder")
                End Using

                ClsGlobal.gStatus = "clsDBPP.FilldsPPTFolder Fill Favorites"
                Dim FavoritesdaTableAdapter As New System.Data.SQLite.SQLiteDataAdapter("Select * FROM Favorites", Me.ConPP)
                Using FavoritesdaTableAdapter
                    FavoritesdaTableAdapter.SelectCommand.Transaction = DTrans
                    FavoritesdaTableAdapter.Fill(Me, "Favorites")
                End Using
            End If

        Catch ex As Exception
            Throw New ApplicationException("clsDBPP.FilldsPPTFolderError!", ex)

        Finally
            If blnCloseConPPAtfer Then Me.ConPP.Close()

            _Initializing = False
        End Try

    End Sub

Public Sub FillThumbs(ByVal PictureID As Int64, Optional ByRef DTRANS As System.Data.SQLite.SQLiteTransaction = Nothing)
    Dim blnCloseConPPAtfer As Boolean

    Static ThumbSemaphore As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

    Static Cmm As New Data.SQLite.SQLiteCommand("Select * FROM Thumbs WHERE PictureID = ?", Me.ConPP)

    ThumbSemaphore.WaitOne()

    ClsGlobal.gStatus = "clsDBPP.FillThumbs Start"

    Try
        If Me.ConPP.State = ConnectionState.Closed Then
            Me.ConPP.Open()
            blnCloseConPPAtfer = True
        End If

        Cmm.Transaction = DTRANS

        Static CmmPara As Data.SQLite.SQLiteParameter

        If CmmPara Is Nothing Then
            CmmPara = Cmm.Parameters.Add("@CPictureID", DbType.Int64, 8)
            CmmPara.Direction = ParameterDirection.Input
        End If

        CmmPara.Value = PictureID

        Static da As New System.Data.SQLite.SQLiteDataAdapter(Cmm)

        Try
            da.Fill(Me, "Thumbs")

        Catch ex As ConstraintException
            'Doppelte einträge entfernen
            Dim FaultTh() As DataRow = Me.Thumbs.Select("PictureID = " & PictureID)
            Dim PK1() As Long = {}
            Dim TH As dsPP.ThumbsRow
            For Each DR As DataRow In FaultTh
                TH = DirectCast(DR, dsPP.ThumbsRow)
                If Array.IndexOf(Of Long)(PK1, TH.AbsSize) <> -1 Then
                    DR.Delete()
                Else
                    ReDim Preserve PK1(PK1.GetUpperBound(0) + 1)
                    PK1(PK1.GetUpperBound(0)) = TH.AbsSize
                End If
            Next

            If Not UpdateDTThumbs(DTRANS, CType(FaultTh, dsPP.ThumbsRow()), True) Then
                Throw New ApplicationException("No double entries could be deleted!", ex)
            End If

            Me.EnforceConstraints = True
        End Try

    Finally

        If blnCloseConPPAtfer Then Me.ConPP.Close()
        ThumbSemaphore.Release()
    End Try

    ClsGlobal.gStatus = "clsDBPP.FillThumbs Finished"
End Sub

    Public Sub FillThumbsByCategoryID(ByVal CategoryID As Int64, Optional ByRef DTRANS As System.Data.SQLite.SQLiteTransaction = Nothing)
        Dim blnCloseConPPAtfer As Boolean

        Static CMM2 As New Data.SQLite.SQLiteCommand("Select * FROM Thumbs WHERE PictureID IN (Select ID FROM Pictures WHERE ID IN (Select PictureID FROM CategoriesOfPictures WHERE CategoryID = ?))", Me.ConPP)

        CMM2.Transaction = DTRANS

        Static CmmPara As Data.SQLite.SQLiteParameter

        If CmmPara Is Nothing Then
            CmmPara = CMM2.Parameters.Add("@CategoryID", DbType.Int64, 8)
            CmmPara.Direction = ParameterDirection.Input
        End If

        CmmPara.Value = CategoryID

        Static da As New System.Data.SQLite.SQLiteDataAdapter(CMM2)

        Try
            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                blnCloseConPPAtfer = True
            End If


            da.Fill(Me, "Thumbs")

        Catch ex As ConstraintException
            'Doppelte einträge entfernen
            Dim FaultTh() As DataRow = Me.Thumbs.Select()

            Dim Pk(FaultTh.GetUpperBound(0), 0, -1) As Long

            Dim PkEntry As New Collections.Specialized.StringCollection

            Dim T As dsPP.ThumbsRow
            For Each DR As DataRow In FaultTh

                T = DirectCast(DR, dsPP.ThumbsRow)
                If PkEntry.Contains(T.PictureID & "/" & T.AbsSize) Then
                    DR.Delete()
                Else
                    PkEntry.Add(T.PictureID & "/" & T.AbsSize)
                End If
            Next


            If Not UpdateDTThumbs(DTRANS, CType(FaultTh, dsPP.ThumbsRow()), True) Then
                Throw New ApplicationException("No double entries could be deleted!", ex)
            End If


            Me.EnforceConstraints = True

        Finally
            If blnCloseConPPAtfer Then Me.ConPP.Close()
        End Try

    End Sub

    Public Function FilldsPPTBYPictureID(ByVal PictureID As Int64, Optional ByVal blnDontFillThumbs As Boolean = False, Optional ByRef DTrans As System.Data.SQLite.SQLiteTransaction = Nothing) As dsPP.PicturesRow
        ''' <param name="PictureID">ID des Bildes als ''Long.</!--param-->

        Dim blnCloseConPPAtfer As Boolean
        Dim MethodName As String = "clsDBPP.FilldsPPTByPictureID"

        ClsGlobal.gStatus = MethodName & " Start"

        _Initializing = True

        Try
            Me.DataSetName = "dsPP"

            If Me.ConPP.State = ConnectionState.Closed Then
                Me.ConPP.Open()
                blnCloseConPPAtfer = True
            End If

            Dim strS As String

            Dim P As System.Data.SQLite.SQLiteParameter

            'Bilder auffüllen
            strS = "Select * FROM Pictures WHERE ID = ? "

            Using CMD As New Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD.Transaction = DTrans

                P = CMD.Parameters.Add("@ID", DbType.Int32, 4)
                P.Direction = ParameterDirection.Input
                P.Value() = PictureID

                Using DA As New System.Data.SQLite.SQLiteDataAdapter(CMD)
                    DA.Fill(Me, "Pictures")
                End Using
            End Using

            'dsPP: Kat Namen und ID (Kat Namen und ID)
            ClsGlobal.gStatus = MethodName & " Finished Fill Pictures"
            strS = "Select * FROM Categories WHERE ID IN (Select CategoryID FROM CategoriesOfPictures WHERE PictureID = ?) OR ID IN (Select ParentCategoryID FROM ParentCategories WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID = ?))"

            Using CMD As New Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD.Transaction = DTrans

                P = CMD.Parameters.Add("@PictureID", DbType.Int64, 8)
                P.Direction = ParameterDirection.Input
                P.Value() = PictureID

                P = CMD.Parameters.Add("@PictureID2", DbType.Int64, 8)
                P.Direction = ParameterDirection.Input
                P.Value() = PictureID

                Using da As New System.Data.SQLite.SQLiteDataAdapter(CMD)
                    ClsGlobal.gStatus = MethodName & " Start Fill Categories"
                    da.Fill(Me, "Categories")
                End Using
            End Using
            ClsGlobal.gStatus = MethodName & " Finished Fill Categories"



            'dsPP: CategoriesOfPictures (PictureID, CategoryID)
            strS = "Select * FROM CategoriesOfPictures WHERE PictureID = ?"

            Using CMD As New Data.SQLite.SQLiteCommand(strS, Me.ConPP)
                CMD.Transaction = DTrans

                P = CMD.Parameters.Add("@PictureID", DbType.Int32, 4)
                P.Direction = ParameterDirection.Input
                P.Value() = PictureID


                Using da2 As New System.Data.SQLite.SQLiteDataAdapter(CMD)
                    ClsGlobal.gStatus = MethodName & " Start Fill CatOPics"
                    Try
                        da2.Fill(Me, "CategoriesOfPictures")
                    Catch ex As ConstraintException
                        'Doppelte einträge entfernen
                        For Each DR As dsPP.CategoriesOfPicturesRow In Me.CategoriesOfPictures 'verwaiste Zeilen deleten
                            If DR.CategoriesRow Is Nothing OrElse DR.PicturesRow Is Nothing Then DR.Delete()
                        Next

                        Me.DeleteDoubleEntriesFromCatOPics(DTrans)

                        UpdateDTCatOPics(DTrans, Nothing, True)

                        Me.EnforceConstraints = True
                    End Try
                End Using
            End Using


            strS = "Select * FROM ParentCategories WHERE CategoryID IN (SELECT CategoryID FROM CategoriesOfPictures WHERE PictureID = ?)"
            Using CMD2 As New Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                CMD2.Transaction = DTrans

                P = CMD2.Parameters.Add("@PictureID", DbType.Int32, 4)
                P.Direction = ParameterDirection.Input
                P.Value() = PictureID


                Using da3 As New System.Data.SQLite.SQLiteDataAdapter(CMD2)
                    ClsGlobal.gStatus = " Start Fill ParentCategories"
                    Try
                        da3.Fill(Me, "ParentCategories")
                    Catch ex As Exception
                        clsErrorHandling.HandleError(ex, "")
                    End Try
                End Using
            End Using

            If Not blnDontFillThumbs Then

                'dsPP:Thumbnails (ID, PictureID,AbsSize)

                strS = "Select * FROM Thumbs where PictureID = ?"

                Using CMD2 As New Data.SQLite.SQLiteCommand(strS, Me.ConPP)

                    CMD2.Transaction = DTrans

                    P = CMD2.Parameters.Add("@PictureID", DbType.Int32, 4)
                    P.Direction = ParameterDirection.Input
                    P.Value() = PictureID

                    Using da3 As New System.Data.SQLite.SQLiteDataAdapter(CMD2)
                        ClsGlobal.gStatus = MethodName & " Start Fill Thumbs"
                        da3.Fill(Me, "Thumbs")
                    End Using
                End Using

            End If

        Catch ex As Exception
            clsErrorHandling.HandleError(ex, "dsPP.FillDSPPTByPictureID")
        Finally
            If blnCloseConPPAtfer Then Me.ConPP.Close()
            _Initializing = False
        End Try

        ClsGlobal.gStatus = MethodName & " Finished"

        Return Me.Pictures.FindByID(PictureID)

    End Function


End Class
