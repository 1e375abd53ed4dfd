''' <summary>Keeps the debug configuration that the core's own log lines follow.</summary>
Public Module AudioMonitorShared
    Private _debugMode As Boolean

    Public Sub SetDebugMode(config As Boolean)
        _debugMode = config
    End Sub

    Friend Sub Log(text As String)
        If _debugMode Then ___BRDebug.Append($"AudioMonitorCore6: {text}")
    End Sub
End Module

Public Module AudioMonitorMethods
    ''' <summary>
    ''' The settings dialog, one field a setting; OK gives the new settings element, Cancel Nothing. It may open
    ''' before the main window, so it leaves ShutdownMode and MainWindow as it found them and takes its owner
    ''' only when that is shown.
    ''' </summary>
    Public Function ShowSettings(owner As Window, settings As XElement, showInTaskbar As Boolean, topmost As Boolean) As XElement
        Dim result As New XElement(settings), fields As New StackPanel With {.Margin = New Thickness(12), .MinWidth = 320}
        Dim boxes As New Dictionary(Of XAttribute, TextBox)
        For Each setting In result.Descendants.Attributes
            boxes(setting) = New TextBox With {.Text = setting.Value}
            fields.Children.Add(New Label With {.Content = $"{setting.Parent.Name} {setting.Name}"})
            fields.Children.Add(boxes(setting))
        Next
        Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 12, 6, 0)}
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(okButton)
        buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(0, 12, 0, 0)})
        fields.Children.Add(buttons)

        Dim app = Application.Current, mode = app.ShutdownMode, main = app.MainWindow
        app.ShutdownMode = ShutdownMode.OnExplicitShutdown
        Dim win As New Window With {.Title = "Audio Monitor settings", .Content = fields, .SizeToContent = SizeToContent.WidthAndHeight,
            .ShowInTaskbar = showInTaskbar, .Topmost = topmost, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
        If owner IsNot Nothing AndAlso owner.IsVisible Then win.Owner = owner
        AddHandler okButton.Click,
            Sub()
                For Each box In boxes
                    box.Key.Value = box.Value.Text
                Next
                If New AudioMonitorSettings().SetXml(result) Then win.DialogResult = True Else MessageBox.Show(win, "These settings cannot be used.", win.Title)
            End Sub
        Try
            Return If(win.ShowDialog() = True, result, Nothing)
        Finally
            app.ShutdownMode = mode
            app.MainWindow = main
        End Try
    End Function
End Module
