' Stand-in for the Windows Runtime's EasClientDeviceInformation: only Id, a Guid hashed from this
' machine's name, so it stays the same on one machine and differs between machines.
Imports System.Security.Cryptography
Imports System.Text

Namespace Windows.Security.ExchangeActiveSyncProvisioning
    Public NotInheritable Class EasClientDeviceInformation
        Public ReadOnly Property Id As Guid
        Public Sub New()
            Using md5 As MD5 = MD5.Create()
                Id = New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName)))
            End Using
        End Sub
    End Class
End Namespace
