' Shows a client's devices in signal order as a dialog form, where the operator can add, edit,
' remove, reorder them and pick which one gives the service. Each action opens its own connection,
' writes through CatalogoEquipos or Datos, then calls Cargar, which re-reads the list into the
' aparatos field, rebuilds the grid and reselects a row by id. ActualizarServicioDelCliente is the
' single place that writes the chosen device's IP and MAC to the client's record and to
' ipDelServicio and MacDeServicioResultante, which the caller can read after closing. Only a MAC
' change to the service device while editing continues to AplicarCambioEnElRouter, which rebuilds
' the client's queue on the router.
Imports MySql.Data.MySqlClient

''' <summary>
''' Los aparatos de un cliente, en el orden en que pasa la señal. Arriba lo que
''' la recibe; abajo lo que la reparte.
''' </summary>
Public Class EquiposCliente

    ''' <summary>
    ''' Set once in the constructor; every query, update and delete in the form is limited to this
    ''' client id.
    ''' </summary>
    Private ReadOnly clienteId As Integer
    ''' <summary>
    ''' Trimmed, never Nothing; shown in the heading, in confirmation texts and passed to the device
    ''' dialog.
    ''' </summary>
    Private ReadOnly clienteNombre As String
    ''' <summary>
    ''' Passed to GuardarAparatoDeCliente so saved devices belong to the client's community.
    ''' </summary>
    Private ReadOnly comunidadId As Integer
    ''' <summary>La IP del cliente, que se actualiza si el equipo principal cambia.</summary>
    Private ipDelServicio As String

    ''' <summary>
    ''' The devices from the last successful Cargar, in the order the catalogue returned them; Mover
    ''' and Agregar work on positions and Orden values in this list, and each grid row's Tag points
    ''' to one of its items.
    ''' </summary>
    Private aparatos As New List(Of EquipoCliente)

    ''' <summary>
    ''' La IP del equipo del servicio tal como quedó al cerrar.
    ''' </summary>
    Public ReadOnly Property IpDeServicioResultante As String
        Get
            ' Starts as the IP given to the constructor and changes only when
            ' ActualizarServicioDelCliente succeeds, so after closing it holds the IP written to
            ' the client's record.
            Return ipDelServicio
        End Get
    End Property

    ''' <summary>
    ''' La MAC del equipo del servicio tal como quedó al cerrar.
    ''' </summary>
    Public Property MacDeServicioResultante As String = ""

    ''' <summary>
    ''' El inventario se mira pero ni se captura ni se mueve.
    ''' </summary>
    Public Property SoloLectura As Boolean = False

    ''' <summary>
    ''' Null name, IP or MAC become empty strings, so later comparisons with "" never meet Nothing;
    ''' controls are built here, but data only loads in the Load event.
    ''' </summary>
    Public Sub New(idCliente As Integer, nombreCliente As String, idComunidad As Integer,
                   ipServicio As String, macServicio As String)
        clienteId = idCliente
        clienteNombre = If(nombreCliente, "").Trim()
        comunidadId = idComunidad
        ipDelServicio = If(ipServicio, "").Trim()
        MacDeServicioResultante = If(macServicio, "").Trim()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        ' The layout below uses fixed pixel positions; the anchors let the grid and footer stretch
        ' while the side buttons stay pinned to the right edge.
        Text = "Equipos del cliente"
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(720, 420)
        MinimumSize = New Size(700, 380)

        ' ---- Encabezado y leyenda ------------------------------------------
        lblEncabezado = New Label() With {
            .Location = New Point(14, 12), .Size = New Size(692, 22),
            .Font = New Font(Font, FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblEncabezado)

        Controls.Add(New Label() With {
            .Text = "En el orden en que pasa la señal: arriba lo que la recibe, abajo lo que la reparte.",
            .Location = New Point(14, 34), .Size = New Size(692, 18), .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        ' ---- La tabla ------------------------------------------------------
        dgv = New DataGridView() With {
            .Location = New Point(14, 58), .Size = New Size(590, 268),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .AutoGenerateColumns = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        }
        AgregarColumna("Nombre", "Qué es", 130)
        AgregarColumna("Aparato", "Marca y modelo", 170)
        AgregarColumna("Ip", "IP", 110)
        AgregarColumna("Mac", "MAC", 140)
        AgregarColumna("Servicio", "Principal", 90)
        ' Double-click goes straight to Editar without checking the buttons' Enabled state, which
        ' is why Editar repeats the read-only and selection checks.
        AddHandler dgv.CellDoubleClick, Sub() Editar()
        ' Every selection change re-evaluates the buttons, including the changes Cargar and
        ' SeleccionarPorId cause while reloading.
        AddHandler dgv.SelectionChanged, Sub() AjustarBotones()
        Controls.Add(dgv)

        ' ---- Botones laterales ----------------------------------------------
        btnAgregar = Boton("Agregar…", 616, 58, AddressOf Agregar)
        btnEditar = Boton("Editar…", 616, 94, AddressOf Editar)
        btnQuitar = Boton("Quitar", 616, 130, AddressOf Quitar)

        ' Mover takes a signed step: -1 moves the device one place toward the receiving end, +1
        ' one place toward the distributing end.
        btnSubir = Boton("Subir", 616, 178, Sub() Mover(-1))
        btnBajar = Boton("Bajar", 616, 214, Sub() Mover(1))

        btnPrincipal = Boton("Principal", 616, 262, AddressOf MarcarPrincipal)
        btnPrincipal.Width = 90

        ' ---- Pie ------------------------------------------------------------
        lblPie = New Label() With {
            .Location = New Point(14, 334), .Size = New Size(590, 46),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblPie)

        ' Both Enter and Esc trigger this button and the dialog always returns OK; all changes are
        ' already written by the time it closes.
        Dim btnCerrar As New Button() With {
            .Text = "Cerrar", .Location = New Point(616, 350), .Size = New Size(90, 30),
            .DialogResult = DialogResult.OK,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        Controls.Add(btnCerrar)
        AcceptButton = btnCerrar
        CancelButton = btnCerrar
    End Sub

    ''' <summary>
    ''' Creates a 90x30 button anchored top-right, adds it to the form and runs the given action on
    ''' Click, wrapped in a lambda so any Action fits the event.
    ''' </summary>
    Private Function Boton(texto As String, x As Integer, y As Integer, accion As Action) As Button
        Dim b As New Button() With {
            .Text = texto, .Location = New Point(x, y), .Size = New Size(90, 30),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler b.Click, Sub() accion()
        Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Unbound text column: Cargar fills rows by position in the order these columns are added, so
    ''' the order of the AgregarColumna calls must match the values in dgv.Rows.Add.
    ''' </summary>
    Private Sub AgregarColumna(propiedad As String, titulo As String, ancho As Integer)
        ' Sorting is turned off so the grid row index always equals the position in aparatos,
        ' which the Up/Down enabling and Mover rely on.
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = propiedad, .HeaderText = titulo, .Width = ancho,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    Private Sub EquiposCliente_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The heading is set here rather than in the constructor, just before the first load.
        lblEncabezado.Text = String.Format("Equipos de {0}", clienteNombre)
        Cargar()
    End Sub

    ''' <summary>Editar, quitar y mover solo aplican con un aparato señalado.</summary>
    Private Sub AjustarBotones()
        ' Seleccionado is called twice; both calls see the same grid state, one as a flag and one
        ' to read the device's properties.
        Dim haySeleccion = (Seleccionado() IsNot Nothing)
        Dim capturable = Not SoloLectura
        Dim aparato = Seleccionado()
        btnAgregar.Enabled = capturable
        btnEditar.Enabled = capturable AndAlso haySeleccion
        btnQuitar.Enabled = capturable AndAlso haySeleccion
        ' A device can become principal only if it is not already principal and has an IP,
        ' matching the checks MarcarPrincipal repeats.
        btnPrincipal.Enabled = capturable AndAlso
            aparato IsNot Nothing AndAlso Not aparato.DaElServicio AndAlso aparato.Ip <> ""
        ' Up is disabled on the first row and Down on the last; with a single row both stay off.
        btnSubir.Enabled = capturable AndAlso haySeleccion AndAlso
            dgv.CurrentRow IsNot Nothing AndAlso dgv.CurrentRow.Index > 0
        btnBajar.Enabled = capturable AndAlso haySeleccion AndAlso
            dgv.CurrentRow IsNot Nothing AndAlso dgv.CurrentRow.Index < dgv.Rows.Count - 1
    End Sub

    ''' <summary>
    ''' seleccionar is the id of the device to highlight after reloading; the default 0 usually
    ''' falls back to the first row in SeleccionarPorId.
    ''' </summary>
    Private Sub Cargar(Optional seleccionar As Integer = 0)
        Try
            Using conn = Datos.AbrirConexion()
                ' The current service IP is passed to the catalogue together with the client id;
                ' if reading fails, aparatos and the grid keep their previous contents and the
                ' method returns before redrawing.
                aparatos = CatalogoEquipos.EquiposDeCliente(conn, clienteId, ipDelServicio)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron leer los equipos del cliente: " & ex.Message,
                            "Equipos del cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        dgv.Rows.Clear()
        For Each e As EquipoCliente In aparatos
            ' Empty name, model and MAC get placeholders for display only; the real values stay in
            ' the EquipoCliente stored in the row's Tag.
            Dim i As Integer = dgv.Rows.Add(
                If(e.Nombre = "", "(sin nombre)", e.Nombre),
                If(e.Aparato = "", "(sin capturar)", e.Aparato),
                e.Ip,
                If(e.Mac = "", "—", e.Mac),
                If(e.DaElServicio, "★ sí", ""))
            ' The Tag is how Seleccionado and SeleccionarPorId map a row back to its device.
            dgv.Rows(i).Tag = e
            ' El equipo que da el servicio se marca en negritas.
            If e.DaElServicio Then
                dgv.Rows(i).DefaultCellStyle.Font = New Font(dgv.Font, FontStyle.Bold)
            End If
        Next

        ' The order matters: selection first, then the footer, then buttons, so AjustarBotones
        ' sees the final current row.
        SeleccionarPorId(seleccionar)
        MostrarPie()
        AjustarBotones()
    End Sub

    ''' <summary>
    ''' Looks up the row whose device has the given id; if none matches, for example after Quitar
    ''' removed the selected device, it falls back to the first row.
    ''' </summary>
    Private Sub SeleccionarPorId(id As Integer)
        dgv.ClearSelection()
        If dgv.Rows.Count = 0 Then Return
        For Each fila As DataGridViewRow In dgv.Rows
            Dim e = TryCast(fila.Tag, EquipoCliente)
            If e IsNot Nothing AndAlso e.Id = id Then
                fila.Selected = True
                ' Setting CurrentCell is required as well as Selected, because Seleccionado needs
                ' both a current row and a selected row.
                dgv.CurrentCell = fila.Cells(0)
                Return
            End If
        Next
        dgv.Rows(0).Selected = True
        dgv.CurrentCell = dgv.Rows(0).Cells(0)
    End Sub

    Private Sub MostrarPie()
        ' With no devices the footer keeps its previous color and only the text changes.
        If aparatos.Count = 0 Then
            lblPie.Text = "Este cliente no tiene ningún equipo capturado."
            Return
        End If

        ' Si ninguno de los aparatos es el principal, se avisa en rojo.
        Dim principal = aparatos.FirstOrDefault(Function(a) a.DaElServicio)
        If principal Is Nothing Then
            lblPie.ForeColor = Color.Firebrick
            ' Red footer example: with no principal and an empty service IP, the text reads "(sin
            ' capturar)" in place of the IP.
            lblPie.Text = "Ninguno de estos aparatos es el principal: la IP que el cliente trae en su ficha " &
                String.Format("({0}) no es la de ninguno. ", If(ipDelServicio = "", "sin capturar", ipDelServicio)) &
                "Selecciona el que de verdad le da el servicio y usa «Principal»."
            Return
        End If

        ' The color is reset here because an earlier load may have left it red.
        lblPie.ForeColor = Color.DimGray
        lblPie.Text = String.Format("{0} de {1} es el PRINCIPAL: ", If(principal.Nombre = "", "El aparato", principal.Nombre), principal.Ip) &
            "de su IP es la cola del router, de su MAC su cuenta, y por él empiezan los cortes. " &
            "Para que lo sea otro, selecciónalo y usa «Principal»."
    End Sub

    Private Function Seleccionado() As EquipoCliente
        ' Returns Nothing with an empty grid or after ClearSelection has left no selected row,
        ' which disables every action except Agregar.
        If dgv.CurrentRow Is Nothing OrElse dgv.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(dgv.CurrentRow.Tag, EquipoCliente)
    End Function

    Private Sub Agregar()
        ' SoloLectura is checked before the session check, so a read-only form returns without
        ' calling BloqueadoPorSoloConsulta.
        If SoloLectura OrElse Sesion.BloqueadoPorSoloConsulta(Me, "capturar equipos") Then Return
        ' Al final de la fila: el nuevo aparato queda debajo de lo ya capturado.
        Dim sigue = If(aparatos.Count = 0, 1, aparatos.Max(Function(a) a.Orden) + 1)
        ' Passing Nothing as the device puts the dialog in add mode; Guardar then receives no
        ' previous device and saves with id 0.
        Using dlg As New AparatoDeClienteDialogo(Nothing, clienteNombre, sigue)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Guardar(dlg)
        End Using
    End Sub

    Private Sub Editar()
        Dim e = Seleccionado()
        If e Is Nothing OrElse SoloLectura OrElse Sesion.BloqueadoPorSoloConsulta(Me, "capturar equipos") Then Return
        ' The existing Orden is passed so editing leaves the device's position unchanged unless
        ' the dialog changes it.
        Using dlg As New AparatoDeClienteDialogo(e, clienteNombre, e.Orden)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Guardar(dlg, e)
        End Using
    End Sub

    ''' <param name="anterior">
    ''' El aparato antes de editarlo, o en blanco si se está agregando uno nuevo.
    ''' </param>
    Private Sub Guardar(dialogo As AparatoDeClienteDialogo, Optional anterior As EquipoCliente = Nothing)
        ' Si el aparato editado es el que da el servicio y cambió su IP o su MAC,
        ' la ficha del cliente se actualiza con las nuevas.
        Dim cambioElServicio = (anterior IsNot Nothing AndAlso anterior.DaElServicio)
        Dim nuevoId As Integer
        Dim cambioElEquipoDelServicio As Boolean = False
        Dim macViejaDelServicio = ""
        Try
            Using conn = Datos.AbrirConexion()
                ' Id 0 means insert; the returned id is used at the end to reselect the saved row.
                nuevoId = CatalogoEquipos.GuardarAparatoDeCliente(conn,
                    If(anterior Is Nothing, 0, anterior.Id), clienteId, comunidadId,
                    dialogo.NombreAparato, dialogo.Ip, dialogo.Mac,
                    dialogo.MarcaId, dialogo.ModeloId, dialogo.Orden)
                If cambioElServicio Then
                    ' An IP-only change updates the client record but not the router; the router
                    ' step runs only when the MAC differs, using a case-sensitive comparison.
                    If dialogo.Ip <> anterior.Ip OrElse dialogo.Mac <> anterior.Mac Then
                        ' Runs on the same connection right after the device save, so if the
                        ' device save throws, the client record is left untouched.
                        ActualizarServicioDelCliente(conn, dialogo.Ip, dialogo.Mac)
                        cambioElEquipoDelServicio = (dialogo.Mac <> anterior.Mac)
                        macViejaDelServicio = anterior.Mac
                    End If
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar el equipo: " & ex.Message,
                            "Equipos del cliente", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Si cambió la MAC del equipo del servicio, se aplica en el router antes
        ' de recargar la tabla.
        If cambioElEquipoDelServicio Then
            Try
                Using conn = Datos.AbrirConexion()
                    AplicarCambioEnElRouter(conn, dialogo.Ip, dialogo.Mac, macViejaDelServicio)
                End Using
            Catch ex As Exception
                MessageBox.Show(Me, "El equipo quedó guardado en el sistema, pero falló al aplicarlo en el router: " & ex.Message,
                                "Cambio de equipo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        ' Reloads even after a router failure so the grid shows what is stored; the saved device
        ' is reselected by its id.
        Cargar(nuevoId)
    End Sub

    ''' <summary>
    ''' Pone la IP y la MAC del equipo del servicio en la ficha del cliente. En
    ''' modo hotspot con usuario por MAC, la cuenta del router pasa a ser esa MAC.
    ''' </summary>
    Private Sub ActualizarServicioDelCliente(conn As MySqlConnection, ip As String, mac As String)
        ' An account is set only with a non-empty MAC in Hotspot mode where the hotspot user is
        ' the MAC; otherwise the SQL IF keeps the existing usuario_mk.
        Dim cuenta = ""
        If mac <> "" AndAlso MikrotikConfiguracion.Modo = MikrotikConfiguracion.ModoOperacion.Hotspot AndAlso MikrotikConfiguracion.UsuarioHotspotEsMac Then
            cuenta = mac
        End If
        Datos.Ejecutar(conn,
            "UPDATE cliente
                SET ip = @ip, mac = @mac, usuario_mk = IF(@cuenta = '', usuario_mk, @cuenta)
              WHERE id = @id",
            Datos.Parametros("@ip", ip, "@mac", If(mac = "", Nothing, mac),
                             "@cuenta", cuenta, "@id", clienteId))
        ' The local copies change only after the UPDATE returned, so if it throws,
        ' IpDeServicioResultante and MacDeServicioResultante keep their old values.
        ipDelServicio = ip
        MacDeServicioResultante = mac
    End Sub

    ''' <summary>
    ''' Aplica en el router el cambio del equipo del servicio: retira la MAC
    ''' anterior y da de alta la cola del cliente con la nueva, usando la etiqueta
    ''' y las velocidades que el cliente tiene en la base.
    ''' </summary>
    Private Sub AplicarCambioEnElRouter(conn As MySqlConnection, ip As String, macNueva As String, macVieja As String)
        ' Reads the label and speeds fresh from the database; the LEFT JOIN keeps clients without
        ' a community, whose label then starts with a space that Trim removes.
        Dim ds As DataTable = Datos.Consultar(conn,
            "SELECT CONCAT(COALESCE(com.descripcion,''), ' ', c.nombre, ' #', c.id) AS etiqueta,
                    COALESCE(c.velocidad_subida,'') AS subida,
                    COALESCE(c.velocidad_bajada,'') AS bajada
               FROM cliente c
               LEFT JOIN comunidad com ON com.id = c.id_comunidad
              WHERE c.id = @id",
            Datos.Parametros("@id", clienteId))
        ' If the client row is missing, nothing is sent to the router and no message is shown.
        If ds.Rows.Count = 0 Then Return
        Dim etiqueta = Convert.ToString(ds.Rows(0)("etiqueta")).Trim()
        Dim subida = Convert.ToString(ds.Rows(0)("subida"))
        Dim bajada = Convert.ToString(ds.Rows(0)("bajada"))

        ' Both speeds are required for the queue; this check returns before the wait cursor is
        ' set.
        If subida = "" OrElse bajada = "" Then
            MessageBox.Show(Me,
                "El equipo quedó guardado, pero el cliente no tiene velocidades capturadas y sin ellas no se le puede armar la cola en el router." &
                ControlChars.CrLf & ControlChars.CrLf &
                "Captúrale su plan y vuelve a marcar este aparato como principal.",
                "Cambio de equipo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The Finally block restores the cursor on every path below, including the failed
        ' connection and exceptions.
        Cursor = Cursors.WaitCursor
        Try
            Using mk As New MikrotikServicio()
                Dim res As ResultadoMikrotik = mk.Conectar()
                If Not res.Exito Then
                    MessageBox.Show(Me,
                        "El equipo quedó guardado en el sistema, pero NO se pudo entrar al router: " & res.Mensaje &
                        ControlChars.CrLf & ControlChars.CrLf &
                        "Mientras no se aplique, el cliente sigue con la cuenta del equipo anterior y el que acabas de instalar no va a navegar. Aplícalo desde Red > Panel del router.",
                        "Cambio de equipo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' Se retira del router la MAC del equipo anterior.
                If macVieja <> "" AndAlso Not macVieja.Equals(macNueva, StringComparison.OrdinalIgnoreCase) Then
                    mk.QuitarEquipo(macVieja)
                End If
                ' The new queue is created with the IP and MAC from the dialog; the two empty
                ' strings are passed as is.
                Dim resCola As ResultadoMikrotik = mk.AltaCliente(etiqueta, ip, macNueva, subida, bajada, "", "")
                ' En la bitácora se anota el retiro del equipo anterior y la
                ' instalación del nuevo.
                If macVieja <> "" AndAlso Not macVieja.Equals(macNueva, StringComparison.OrdinalIgnoreCase) Then
                    ' The log is written whether or not the router accepted the queue; the result
                    ' is only reported in the message below.
                    EquipoBitacora.Anotar(conn, macVieja, "RETIRADO", clienteId, etiqueta, "", ip, "", "", "Cambio de equipo: se retiró y entró " & macNueva)
                End If
                ' An empty old MAC means the client had none, so the entry is INSTALLED; otherwise
                ' REINSTALLED, naming the replaced MAC.
                EquipoBitacora.Anotar(conn, macNueva, If(macVieja = "", "INSTALADO", "REINSTALADO"), clienteId, etiqueta, "", ip, "", "",
                    If(macVieja = "", "Alta del equipo del cliente.", "Cambio de equipo: sustituye a " & macVieja))

                ' Se avisa el resultado completo del router.
                MessageBox.Show(Me,
                    If(resCola.Exito,
                       "Cambio de equipo aplicado en el router." & ControlChars.CrLf & ControlChars.CrLf & resCola.Mensaje,
                       "El equipo quedó guardado en el sistema, pero el router no lo aceptó:" & ControlChars.CrLf & ControlChars.CrLf & resCola.Mensaje),
                    "Cambio de equipo", MessageBoxButtons.OK, If(resCola.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "El equipo quedó guardado en el sistema, pero falló al aplicarlo en el router: " & ex.Message,
                            "Cambio de equipo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected device from the client's inventory after confirmation; the client
    ''' record and router are not changed.
    ''' </summary>
    Private Sub Quitar()
        Dim e = Seleccionado()
        If e Is Nothing OrElse SoloLectura OrElse Sesion.BloqueadoPorSoloConsulta(Me, "quitar equipos") Then Return

        Dim pregunta = String.Format("Se va a quitar {0} ({1}) del inventario de {2}.",
                                     If(e.Nombre = "", "este equipo", e.Nombre), e.Ip, clienteNombre)
        ' Removing the service device adds a warning because the client's IP would no longer match
        ' any device.
        If e.DaElServicio Then
            pregunta &= ControlChars.CrLf & ControlChars.CrLf &
                "OJO: es el que da el servicio. Su IP es la que el cliente trae en su ficha y la de su cola en el router; " &
                "al quitarlo, el cliente se queda sin ningún equipo que corresponda a esa IP."
        End If

        ' Button2 (No) is the default, so pressing Enter does not delete.
        If MessageBox.Show(Me, pregunta & ControlChars.CrLf & ControlChars.CrLf & "¿Quitarlo?",
                           "Quitar equipo", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Try
            Using conn = Datos.AbrirConexion()
                CatalogoEquipos.EliminarAparatoDeCliente(conn, e.Id, clienteId)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo quitar el equipo: " & ex.Message, "Equipos del cliente",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Reloads without an id, so selection falls back to the first row.
        Cargar()
    End Sub

    ''' <summary>
    ''' Marca el aparato seleccionado como el que da el servicio. Solo cambia la
    ''' ficha del cliente; no mueve nada en el router.
    ''' </summary>
    Private Sub MarcarPrincipal()
        Dim e = Seleccionado()
        ' Repeats the button's conditions because it can run in any state; marking the current
        ' principal again does nothing.
        If e Is Nothing OrElse SoloLectura OrElse e.DaElServicio OrElse
            Sesion.BloqueadoPorSoloConsulta(Me, "cambiar el equipo principal") Then Return

        ' Needed because the principal's IP is what the client record keeps; a device without an
        ' IP is refused with a message.
        If e.Ip = "" Then
            MessageBox.Show(Me, "Ese aparato no tiene IP capturada, y la IP del principal es la de la cola del router.",
                            "Equipo principal", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Only the current principal is looked up for the confirmation text; its flag is not
        ' cleared here.
        Dim actual = aparatos.FirstOrDefault(Function(a) a.DaElServicio)
        Dim mensaje As New System.Text.StringBuilder()
        mensaje.AppendLine(String.Format("{0} ({1}) pasa a ser el equipo principal de {2}.",
                                         If(e.Nombre = "", "Este aparato", e.Nombre), e.Ip, clienteNombre))
        mensaje.AppendLine()
        mensaje.AppendLine("Eso quiere decir que de su IP es la cola del router, de su MAC su cuenta, " &
                           "y que los cortes empiezan por él.")
        If actual IsNot Nothing Then
            mensaje.AppendLine()
            mensaje.AppendLine(String.Format("Hasta ahora lo era {0} ({1}), que se queda en el inventario como equipo del cliente.",
                                             If(actual.Nombre = "", "el otro aparato", actual.Nombre), actual.Ip))
        End If
        mensaje.AppendLine()
        mensaje.AppendLine("Esto cambia a qué aparato apunta el sistema; NO mueve nada en el router. " &
                           "Si la cola y la cuenta están hechas sobre el otro, hay que rehacerlas desde Red › Panel del router.")
        mensaje.AppendLine()
        mensaje.Append("¿Continuar?")

        If MessageBox.Show(Me, mensaje.ToString(), "Equipo principal",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            Using conn = Datos.AbrirConexion()
                ' Only writes the IP and MAC to the client record; the reload passes the new
                ' service IP to the catalogue.
                ActualizarServicioDelCliente(conn, e.Ip, e.Mac)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cambiar el equipo principal: " & ex.Message, "Equipos del cliente",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Cargar(e.Id)
    End Sub

    ''' <summary>Cambia el orden: sube con negativo, baja con positivo.</summary>
    Private Sub Mover(desplazamiento As Integer)
        ' Reorders by rewriting every device's Orden as 1..n from the new list position, not by
        ' swapping two values.
        Dim e = Seleccionado()
        If e Is Nothing OrElse SoloLectura OrElse Sesion.BloqueadoPorSoloConsulta(Me, "reordenar equipos") Then Return
        ' Looked up by id in aparatos, which has the same order as the grid; a step past either
        ' end returns without writing.
        Dim indice = aparatos.FindIndex(Function(a) a.Id = e.Id)
        Dim nuevoIndice = indice + desplazamiento
        If indice < 0 OrElse nuevoIndice < 0 OrElse nuevoIndice >= aparatos.Count Then Return

        ' Works on a copy, so aparatos is unchanged if an update fails; the next Cargar replaces
        ' it.
        Dim lista As New List(Of EquipoCliente)(aparatos)
        lista.RemoveAt(indice)
        ' Example with devices A, B, C and C selected, step -1: index 2 becomes 1, the list
        ' becomes A, C, B and gets Orden 1, 2, 3.
        lista.Insert(nuevoIndice, e)
        Try
            Using conn = Datos.AbrirConexion()
                For i As Integer = 0 To lista.Count - 1
                    ' The cliente_id condition restricts each update to this client's rows.
                    Datos.Ejecutar(conn,
                        "UPDATE comunidad_dispositivo SET orden = @orden WHERE id = @id AND cliente_id = @cliente",
                        Datos.Parametros("@orden", i + 1, "@id", lista(i).Id, "@cliente", clienteId))
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo cambiar el orden: " & ex.Message, "Equipos del cliente",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Reloads and keeps the moved device selected so repeated Up or Down presses keep acting
        ' on it.
        Cargar(e.Id)
    End Sub
End Class
