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

    ''' <summary>Runs an INSERT and gives the new row's id.</summary>
    Public Function Insertar(sql As String, ParamArray parametros() As Object) As Integer
        Using cn = Datos.AbrirConexion()
            Datos.Ejecutar(cn, sql, Datos.Parametros(parametros))
            Return Datos.EscalarEntero(cn, "SELECT LAST_INSERT_ID()", Nothing, 0)
        End Using
    End Function

    ''' <summary>The first control of that type, in the tree below raiz, that meets the condition.</summary>
    Public Function Hallar(Of T As Control)(raiz As Control, condicion As Func(Of T, Boolean)) As T
        For Each c As Control In raiz.Controls
            Dim x = TryCast(c, T)
            If x IsNot Nothing AndAlso condicion(x) Then Return x
            Dim hijo = Hallar(c, condicion)
            If hijo IsNot Nothing Then Return hijo
        Next
        Return Nothing
    End Function

    ''' <summary>The first button whose text starts with texto.</summary>
    Public Function Boton(raiz As Control, texto As String) As Button
        Return Hallar(Of Button)(raiz, Function(b) b.Text.StartsWith(texto))
    End Function

    ''' <summary>
    ''' La ventana principal como la deja el login (su Load es el arranque del programa). Las pantallas del
    ''' menú son sus hijas y Mono sólo las carga si está a la vista.
    ''' </summary>
    Public Function VentanaPrincipal() As MDIParent1
        Dim ventana = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        If Not ventana.Visible Then
            ventana.Show()
            Application.DoEvents()
        End If
        ' Lo que abrió al entrar (el monitoreo) se cierra: cada prueba abre su pantalla.
        For Each abierta In ventana.MdiChildren
            abierta.Close()
        Next
        Application.DoEvents()
        Return ventana
    End Function

    ''' <summary>El clic del usuario (OnClick: PerformClick pide que el botón se pueda enfocar).</summary>
    Public Sub Pulsar(boton As Button)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(boton, {EventArgs.Empty})
    End Sub

    ''' <summary>Calls a non-public method, e.g. a control's OnCellDoubleClick (what a double click raises).</summary>
    Public Sub Hacer(objeto As Object, metodo As String, ParamArray argumentos() As Object)
        Dim tipo = objeto.GetType()
        Do While tipo IsNot Nothing
            Dim m = tipo.GetMethod(metodo, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
            If m IsNot Nothing Then
                m.Invoke(objeto, argumentos)
                Return
            End If
            tipo = tipo.BaseType
        Loop
        Throw New MissingMethodException(objeto.GetType().Name, metodo)
    End Sub

    ''' <summary>Mono's SaveFileDialog is a form (CommonDialog.DialogForm): types the path and saves.</summary>
    Public Function GuardarComo(ruta As String) As Ventanas.Regla
        Return New Ventanas.Regla(
            Function(f) f.GetType().Name = "DialogForm" AndAlso TypeOf Campo(Of Object)(f, "owner") Is SaveFileDialog,
            Sub(f)
                Dim dialogo = Campo(Of SaveFileDialog)(f, "owner")
                Campo(Of ComboBox)(dialogo, "fileNameComboBox").Text = ruta
                Hacer(dialogo, "OnClickOpenSaveButton", Nothing, EventArgs.Empty)
            End Sub)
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

''' <summary>
''' Like Avisos, for the other windows a screen opens modally (print preview, save dialog,
''' input box, the screen's own dialogs): the first rule that matches a new window acts on it,
''' on its thread. A rule that fails is recorded in Fallas and its window closed, and so is a
''' modal window that no rule answers.
''' </summary>
Public NotInheritable Class Ventanas
    Implements IDisposable

    Public Class Regla
        Public ReadOnly Cuando As Func(Of Form, Boolean)
        Public ReadOnly Hacer As Action(Of Form)
        Public Sub New(cuando As Func(Of Form, Boolean), hacer As Action(Of Form))
            Me.Cuando = cuando
            Me.Hacer = hacer
        End Sub
    End Class

    Public ReadOnly Fallas As New List(Of String)
    Private ReadOnly _reglas As List(Of Regla)
    Private ReadOnly _vistas As New HashSet(Of Form)
    Private ReadOnly _desde As New Dictionary(Of Form, Date)
    Private ReadOnly _hilo As Thread
    Private _fin As Boolean

    Public Sub New(ParamArray reglas() As Regla)
        _reglas = reglas.ToList()
        _hilo = New Thread(AddressOf Vigilar) With {.IsBackground = True}
        _hilo.Start()
    End Sub

    Private Sub Vigilar()
        Do Until _fin
            Thread.Sleep(50)
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If _vistas.Contains(f) OrElse Not f.IsHandleCreated OrElse f.GetType().Name = "MessageBoxForm" Then Continue For
                    Dim visto = CType(f.Invoke(New Func(Of Object())(
                        Function() {_reglas.FirstOrDefault(Function(r) f.Visible AndAlso r.Cuando(f)), f.Visible AndAlso f.Modal, f.Text})), Object())
                    Dim regla = TryCast(visto(0), Regla)
                    If regla Is Nothing Then
                        ' A modal window no rule answers would hang the test: closed after 5 s.
                        If CBool(visto(1)) Then
                            If Not _desde.ContainsKey(f) Then _desde(f) = Date.Now
                            If Date.Now - _desde(f) > TimeSpan.FromSeconds(5) Then
                                _vistas.Add(f)
                                Fallas.Add("Ventana sin respuesta: " & CStr(visto(2)))
                                f.BeginInvoke(New Action(AddressOf f.Close))
                            End If
                        End If
                        Continue For
                    End If
                    _vistas.Add(f)
                    ' BeginInvoke: the rule may open another modal window that this thread must see.
                    f.BeginInvoke(Sub()
                                      Try
                                          regla.Hacer(f)
                                      Catch ex As Exception
                                          Fallas.Add(ex.ToString())
                                          f.Close()
                                      End Try
                                  End Sub)
                Next
            Catch
                ' A window closing while it is looked at.
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _fin = True
    End Sub
End Class
