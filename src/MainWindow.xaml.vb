''' <summary>The main window: the About button, and its size and place kept in My.Settings.</summary>
Class MainWindow
    ''' <summary>
    ''' Only a positive saved width counts as a saved placement; otherwise WindowStartupLocation and
    ''' the size stay as they are.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If My.Settings.MainWindowWidth > 0 Then
            WindowStartupLocation = WindowStartupLocation.Manual
            Left = My.Settings.MainWindowLeft
            Top = My.Settings.MainWindowTop
            Width = My.Settings.MainWindowWidth
            Height = My.Settings.MainWindowHeight
        End If
    End Sub

    Private Sub AboutButton_Click(sender As Object, e As RoutedEventArgs) Handles AboutButton.Click
        AboutDialog.DisplayCommand.Execute(Me)
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        ' RestoreBounds holds the normal-state bounds even when the window closes maximized or
        ' minimized, so the saved size and place are the normal ones.
        My.Settings.MainWindowLeft = RestoreBounds.Left
        My.Settings.MainWindowTop = RestoreBounds.Top
        My.Settings.MainWindowWidth = RestoreBounds.Width
        My.Settings.MainWindowHeight = RestoreBounds.Height
    End Sub
End Class
