' Runs commands on a router over SSH through an SSH.NET client, with the connection settings
' either passed in or loaded from MikrotikConfiguracion. Connect always discards any earlier
' client first, and ExecuteCommand needs a live connection. Both report failures through
' UltimoError instead of throwing. ExecuteCommand returns text prefixed with "ERROR: " on failure,
' so callers tell output from failure by that prefix or by UltimoError.
Imports Renci.SshNet

Public Class SshMikrotik : Implements IDisposable
    Private sshClient As SshClient
    Public Property UltimoError As String = ""

    Public ReadOnly Property Conectado As Boolean
        Get
            Return sshClient IsNot Nothing AndAlso sshClient.IsConnected
        End Get
    End Property

    Public Function Connect() As Boolean
        ' Reloads the configuration before each parameterless connect, so the current host, user,
        ' password, port and timeout are used.
        MikrotikConfiguracion.Cargar(False)
        Return Connect(MikrotikConfiguracion.Host, MikrotikConfiguracion.Usuario, MikrotikConfiguracion.Clave, MikrotikConfiguracion.Puerto, MikrotikConfiguracion.TiempoEsperaSegundos)
    End Function

    Public Function Connect(host As String, username As String, password As String, Optional port As Integer = 22, Optional esperaSegundos As Integer = 15) As Boolean
        UltimoError = ""
        Try
            Disconnect()
            Dim connInfo As New ConnectionInfo(host, port, username, New PasswordAuthenticationMethod(username, password)) With {
                .Timeout = TimeSpan.FromSeconds(Math.Max(1, esperaSegundos))
            }
            sshClient = New SshClient(connInfo)
            sshClient.Connect()
            Return sshClient.IsConnected
        Catch ex As Exception
            UltimoError = ex.Message
            ' Dropping the half-built client makes Conectado read False after any failed attempt.
            Disconnect()
            Return False
        End Try
    End Function

    Public Function ExecuteCommand(command As String) As String
        UltimoError = ""
        If Not Conectado Then
            UltimoError = "No hay conexión SSH activa con el router."
            Return "ERROR: " & UltimoError
        End If

        Try
            Using comando = sshClient.CreateCommand(command)
                comando.CommandTimeout = TimeSpan.FromSeconds(Math.Max(1, MikrotikConfiguracion.TiempoEsperaSegundos))
                Dim resultado = comando.Execute()
                ' Any text on the error stream counts as failure, even when the command also
                ' printed output; that output is discarded.
                If Not String.IsNullOrWhiteSpace(comando.Error) Then
                    UltimoError = comando.Error.Trim()
                    Return "ERROR: " & UltimoError
                End If
                Return resultado
            End Using
        Catch ex As Exception
            UltimoError = ex.Message
            Return "ERROR: " & ex.Message
        End Try
    End Function

    Public Sub Disconnect()
        Try
            If sshClient IsNot Nothing Then
                If sshClient.IsConnected Then
                    sshClient.Disconnect()
                End If
                sshClient.Dispose()
            End If
        Catch
        Finally
            ' Clearing the field in Finally happens even if Disconnect or Dispose throws, so the
            ' next Connect starts from nothing.
            sshClient = Nothing
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
        GC.SuppressFinalize(Me)
    End Sub
End Class
