#Region "Imports"
Imports System
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports LibBrabeTro
Imports LibBrabeTro.ClsGlobal

#End Region

Partial Public Class clsPPDataTreeview : Inherits TreeView : Implements IFrmLang

    'DB
    'Holds all the database information


    'TreeView Scrolling

End Class
