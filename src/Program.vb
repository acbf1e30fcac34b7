''' <summary>
''' Runs an AppendMaterialLibraryForm as the main window until that window closes.
''' </summary>
Module Program
    Sub Main()
        Application.Run(New AppendMaterialLibraryForm())
    End Sub
End Module
