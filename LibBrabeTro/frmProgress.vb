''' <summary>
''' Declares a sealed form class that adds no members of its own.
''' </summary>
Public NotInheritable Class frmProgress

End Class
