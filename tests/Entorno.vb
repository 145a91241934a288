Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test needs: a MariaDB database made from the program's embedded schema, the program's
''' connection settings pointed at it, and the message boxes the screens show answered and recorded.
''' </summary>
Public Module Entorno
    Public ReadOnly Servidor As String = If(Environment.GetEnvironmentVariable("WISP_DB_HOST"), "127.0.0.1")
    Public ReadOnly Puerto As String = If(Environment.GetEnvironmentVariable("WISP_DB_PORT"), "3306")
    Public ReadOnly Usuario As String = If(Environment.GetEnvironmentVariable("WISP_DB_USER"), "wisp")
    Public ReadOnly Clave As String = If(Environment.GetEnvironmentVariable("WISP_DB_PASS"), "wisp")

    ''' <summary>Drops the database if it exists, creates it with InicializadorBase.CrearBase and
    ''' points the program at it, logged in as admin.</summary>
    Public Function BaseNueva() As String
        Dim nombre = If(Environment.GetEnvironmentVariable("WISP_DB_NAME"), "wisp_prueba")
        Using cnn As New MySqlConnection($"Server={Servidor};Port={Puerto};Uid={Usuario};Pwd={Clave};SslMode=None;AllowPublicKeyRetrieval=True;")
            cnn.Open()
            Using cmd As New MySqlCommand($"DROP DATABASE IF EXISTS `{nombre}`", cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim fallo = InicializadorBase.CrearBase(Servidor, Puerto, Usuario, Clave, nombre)
        Assert.Equal("", fallo)
        ' The modules make their own tables once per process (flag _verificado): for a new database, again.
        For Each tipo In GetType(Datos).Assembly.GetTypes()
            Dim bandera = tipo.GetField("_verificado", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            If bandera IsNot Nothing Then bandera.SetValue(Nothing, False)
        Next
        variables.server = Servidor
        variables.puerto = Puerto
        variables.user = Usuario
        variables.pass = Clave
        variables.SeleccionarBase(nombre)
        Sesion.UsuarioActualID = 1
        Sesion.NombreUsuarioActual = "admin"
        variables.userOnline = "admin"
        Sesion.PerfilActual = "ADMIN"
        ' The router, the balancer, the antennas and the update portal are the stand-ins of stubs/.
        MikrotikConfiguracion.Host = "127.0.0.1"
        MikrotikConfiguracion.Puerto = 2222
        MikrotikConfiguracion.Usuario = "admin"
        MikrotikConfiguracion.Clave = "admin"
        MikrotikConfiguracion.HostBalanceador = "127.0.0.2"
        MikrotikConfiguracion.UsuarioAntena = "ubnt"
        MikrotikConfiguracion.ClaveAntena = "clave-antena"
        MikrotikConfiguracion.Guardar()
        Using cnn = Datos.AbrirConexion()
            ConfiguracionSistema.Escribir(cnn, "url_actualizacion", "http://127.0.0.1:8097/api/actualizacion/")
        End Using
        Return nombre
    End Function

    ''' <summary>The screens' catalogue and the user's permissions and profiles, as the login leaves them.</summary>
    Public Sub PermisosDelLogin()
        Using cn = Datos.AbrirConexion()
            Sesion.SincronizarCatalogoFormularios(cn)
            PerfilesUsuario.AplicarPermisos(cn, Sesion.UsuarioActualID, Sesion.PerfilActual)
            Sesion.cargarPerfiles(cn)
        End Using
    End Sub

    ''' <summary>A field of a screen (its private controls too), looked up in its type and its bases.</summary>
    Public Function Campo(Of T)(objeto As Object, nombre As String) As T
        Dim tipo = objeto.GetType()
        Do While tipo IsNot Nothing
            Dim f = tipo.GetField(nombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If f IsNot Nothing Then Return CType(f.GetValue(objeto), T)
            tipo = tipo.BaseType
        Loop
        Throw New MissingFieldException(objeto.GetType().Name, nombre)
    End Function

    Public Function Valor(sql As String, ParamArray parametros() As Object) As Object
        Dim t = Datos.Consultar(sql, Datos.Parametros(parametros))
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
    End Function
End Module

''' <summary>
''' Answers every message box a screen shows while it is alive (with <c>Respuesta</c>) and keeps
''' their texts, so a test can drive a screen whose code asks or warns.
''' </summary>
Public Class Avisos
    Implements IDisposable
    Public Property Respuesta As DialogResult = DialogResult.OK
    Public ReadOnly Textos As New List(Of String)
    Private ReadOnly _hilo As Thread
    Private _fin As Boolean

    Public Sub New(Optional respuesta As DialogResult = DialogResult.OK)
        Me.Respuesta = respuesta
        _hilo = New Thread(AddressOf Vigilar) With {.IsBackground = True}
        _hilo.Start()
    End Sub

    Private Sub Vigilar()
        Do Until _fin
            Thread.Sleep(50)
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f.GetType().Name <> "MessageBoxForm" OrElse Not f.IsHandleCreated Then Continue For
                    f.Invoke(Sub()
                                 Textos.Add(f.Text & ": " & TextoDe(f))
                                 f.DialogResult = Respuesta
                                 f.Close()
                             End Sub)
                Next
            Catch
            End Try
        Loop
    End Sub

    Private Shared Function TextoDe(f As Form) As String
        Dim campo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return If(campo?.GetValue(f)?.ToString(), "")
    End Function

    Public ReadOnly Property Todo As String
        Get
            Return String.Join(vbLf, Textos)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _fin = True
    End Sub
End Class
