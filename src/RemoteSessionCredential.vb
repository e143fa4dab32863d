Namespace Passwordstate
    ''' <summary>
    ''' The credentials written for a remote session.
    ''' </summary>
    Public Class RemoteSessionCredential

        ''' <summary>
        ''' Deletes the private key file that was written for the remote session. A file that is
        ''' already gone is no error.
        ''' </summary>
        Public Shared Sub DeletePrivateKey(ByVal KeyFileName As String)
            If File.Exists(KeyFileName) Then
                File.Delete(KeyFileName)
            End If
        End Sub
    End Class
End Namespace
