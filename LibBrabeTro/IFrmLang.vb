''' <summary>
''' Contract exposing one method that takes an optional language string argument.
''' </summary>
Public Interface IFrmLang
    Sub Initlang(Optional ByVal Language As String = "")
End Interface
