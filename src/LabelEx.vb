''' <summary>
''' A Label subclass that declares no members of its own.
''' </summary>
Public Class LabelEx
    Inherits Label
End Class
