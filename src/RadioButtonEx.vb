''' <summary>
''' A RadioButton subclass that declares no members of its own.
''' </summary>
Public Class RadioButtonEx
    Inherits RadioButton
End Class
