' Stand-in for the COM class Scripting.Dictionary, which is not to be had here: CreateObject finds
' this class by its ProgId. Only the members that AppendMaterialLibraryForm calls, backed by a
' Dictionary: keys are compared as written, and adding a key that is already there fails.
<System.Runtime.InteropServices.ProgId("Scripting.Dictionary")>
Public Class ScriptingDictionary
    Private ReadOnly items As New Dictionary(Of Object, Object)

    Public Function Exists(key As Object) As Boolean
        Return items.ContainsKey(key)
    End Function

    Public Sub Add(key As Object, item As Object)
        items.Add(key, item)
    End Sub
End Class
