Class MainWindow

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Opens, or creates, the encrypted database and lays out its tables.
        Dim db As New sqlite
        db.Main()
    End Sub

End Class
