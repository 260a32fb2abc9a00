''' <summary>The program's start: its main window, menus and buttons.</summary>
Public Class StartTests
    <Fact>
    Public Sub TheMainWindowShowsItsMenusAndButtonLabels()
        ' f is the main window the lambda receives, and every check runs inside that lambda.
        Ui.Drive(Sub(f)
                     Assert.Equal("h2x", f.Text)
                     Assert.Equal(FormBorderStyle.Sizable, f.FormBorderStyle)
                     ' Assert.Equal compares these sequences in order, so renaming or reordering a
                     ' menu fails the test.
                     Assert.Equal({"File", "Tools", "Options"}, f.Menu.MenuItems.Cast(Of MenuItem).Select(Function(i) i.Text))
                     Assert.Equal({"Open"}, f.File.MenuItems.Cast(Of MenuItem).Select(Function(i) i.Text))
                     Assert.Equal({"Sign Map", "Extract Map", "Rebuild Map", "Add To Map"}, f.Tools.MenuItems.Cast(Of MenuItem).Select(Function(i) i.Text))
                     ' Only buttons placed directly on the form or directly in modelPanel are
                     ' checked. Each must be at least 22 pixels tall, and a failing button is
                     ' named by its Text.
                     Dim buttons = f.Controls.Cast(Of Control).Concat(f.modelPanel.Controls.Cast(Of Control)).OfType(Of Button)()
                     Assert.All(buttons, Sub(b) Assert.True(b.Height >= 22, b.Text))
                 End Sub)
    End Sub
End Class
