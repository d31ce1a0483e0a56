' Stand-in for prjRegisterApp.exe, a helper program that is not in the repo. ClsGlobal.AutoPlayHandler
' (LibBrabeTro clsGlobal.vb) starts it from the program folder under the administrator account entered in frmLogon
' when registering the AutoPlay handler needs administrator rights, with the arguments
' "Name" "path" "True|False" (the remove flag). It does that registration with those rights: it calls
' AutoPlayHandler with blnExternal True, the flag that keeps it from starting this helper again.
Module RegisterApp
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: prjRegisterApp.exe ""Name"" ""path"" ""True|False""")
            Return 1
        End If
        LibBrabeTro.ClsGlobal.gNoMsgBox = True
        LibBrabeTro.ClsGlobal.AutoPlayHandler(args(0), args(1), CBool(args(2)), True)
        Return 0
    End Function
End Module
