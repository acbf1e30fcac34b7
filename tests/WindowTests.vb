''' <summary>
''' Starts the program through its assembly entry point on FormDriver's STA thread. Once the window
''' is up, the test records every control's text and initial state, then clicks 閉じる. The assertions
''' check the captions, the default mode and that no form is left open.
''' </summary>
Public Class WindowTests
    <Fact>
    Public Sub StartShowsTheWindowAndCloseEndsTheProgram()
        Dim texts As New Dictionary(Of String, String)
        Dim newModeChecked As Boolean
        ' Starting at True means the Assert.False below fails if the tick never ran.
        Dim pathBoxEnabled As Boolean = True
        Dim driver As New FormDriver()
        driver.Run(Sub()
                       ' The timer is created on the STA thread, so it only ticks once Main's
                       ' message loop is running with the window shown.
                       Dim closer As New System.Windows.Forms.Timer With {.Interval = 100}
                       AddHandler closer.Tick, Sub()
                                                   ' Stopping first keeps the handler from running
                                                   ' again.
                                                   closer.Stop()
                                                   Dim window = Application.OpenForms.OfType(Of RalroRel.AppendMaterialLibraryForm).Single()
                                                   texts("Form") = window.Text
                                                   For Each control As Control In window.Controls
                                                       texts(control.Name) = control.Text
                                                   Next
                                                   newModeChecked = CType(window.Controls("RadioButton1"), RadioButton).Checked
                                                   pathBoxEnabled = window.Controls("TextBox1").Enabled
                                                   ' Button3 closes the window, so Application.Run
                                                   ' returns and Invoke comes back.
                                                   CType(window.Controls("Button3"), Button).PerformClick()
                                               End Sub
                       closer.Start()
                       ' Main takes no parameters, so it is invoked with no target and no
                       ' arguments.
                       GetType(RalroRel.AppendMaterialLibraryForm).Assembly.EntryPoint.Invoke(Nothing, Nothing)
                   End Sub)

        Assert.Equal("ユーザ定義材料ライブラリ一括登録ツール", texts("Form"))
        Assert.Equal("材料データファイル", texts("Label1"))
        Assert.Equal("...", texts("Button1"))
        Assert.Equal("ライブラリ新規作成", texts("RadioButton1"))
        Assert.Equal("既存ライブラリに追加", texts("RadioButton2"))
        Assert.Equal("実行", texts("Button2"))
        Assert.Equal("閉じる", texts("Button3"))
        Assert.True(newModeChecked)
        Assert.False(pathBoxEnabled)
        ' An empty OpenForms shows Button3 closed the form rather than hiding it.
        Assert.Empty(Application.OpenForms)
    End Sub
End Class
