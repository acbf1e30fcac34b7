''' <summary>
''' A Button subclass that declares no members of its own.
''' </summary>
Public Class ButtonEx
    Inherits Button
End Class
