' Stand-in for the Windows Runtime's Windows.Storage.ApplicationData: only the app's local folder,
' a folder of the user's local application data, as Windows gives each app one of its own.
Namespace Windows.Storage
    Public NotInheritable Class ApplicationData
        Public Shared ReadOnly Property Current As New ApplicationData
        Public ReadOnly Property LocalFolder As New StorageFolder(Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Packages", AppDomain.CurrentDomain.FriendlyName, "LocalState"))
    End Class

    Public NotInheritable Class StorageFolder
        Public Sub New(path As String)
            Me.Path = path
        End Sub
        Public ReadOnly Property Path As String
    End Class
End Namespace
