''' <summary>
''' Opens the main window, checks the editor begins with the initial markdown message, edits it, and
''' checks that closing the window writes the edited text to the seed text file.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub J46_FirstStartShowsTheGuideAndClosingKeepsTheScratchText()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Assert.Equal(Common1.GetInitialMarkdownMessage(), main.txtEditor.Text)
                  main.txtEditor.Text = "# scratch" & Environment.NewLine & "kept"
                  CloseMain(main)
                  Assert.Contains("kept", File.ReadAllText(Common1.getSeedTextPath()))
              End Sub)
    End Sub
End Class
