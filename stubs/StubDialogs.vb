' Part of the stand-ins, not of a replaced library: the window in which they ask the user.
Friend Module StubDialogs
    ''' <summary>
    ''' Shows content above two buttons; True when the first is pressed. It may open before the program's
    ''' main window, so it leaves ShutdownMode and MainWindow as it found them and takes its owner only when shown.
    ''' </summary>
    Friend Function AskInWindow(title As String, content As UIElement, owner As Window, yes As String, no As String, Optional prepare As Action(Of Window) = Nothing) As Boolean
        Dim app = Application.Current, mode = app.ShutdownMode, main = app.MainWindow
        app.ShutdownMode = ShutdownMode.OnExplicitShutdown
        Dim yesButton As New Button With {.Content = yes, .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 12, 6, 0)}
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(yesButton)
        buttons.Children.Add(New Button With {.Content = no, .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(0, 12, 0, 0)})
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(content)
        panel.Children.Add(buttons)
        Dim win As New Window With {.Title = title, .Content = panel, .SizeToContent = SizeToContent.WidthAndHeight, .ResizeMode = ResizeMode.NoResize, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
        AddHandler yesButton.Click, Sub() win.DialogResult = True
        If owner IsNot Nothing AndAlso owner.IsVisible Then win.Owner = owner : win.WindowStartupLocation = WindowStartupLocation.CenterOwner
        prepare?.Invoke(win)
        Try
            Return win.ShowDialog() = True
        Finally
            app.ShutdownMode = mode
            app.MainWindow = main
        End Try
    End Function
End Module
