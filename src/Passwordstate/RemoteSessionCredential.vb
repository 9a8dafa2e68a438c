Namespace Passwordstate

    Public Class RemoteSessionCredential

        ''' <summary>
        ''' Deletes the session's SSH private key file, named relative to the system's temporary
        ''' folder. A file that is already gone is no error.
        ''' </summary>
        Public Shared Sub DeletePrivateKey(ByVal KeyFileName As String)
            File.Delete(Path.Combine(Path.GetTempPath(), KeyFileName))
        End Sub

    End Class

End Namespace
