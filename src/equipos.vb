' Windows form for network equipment, with three tabs: company equipment (editable), equipment on
' client premises (read only) and installed counts per model. On load it fills the community
' filters and the brand and community catalogs, then loads each tab once through CatalogoEquipos.
' It keeps the two network tables in memory, so changing a filter only rebuilds a DataView
' RowFilter and never queries again. Selecting a row in the system grid copies it into the capture
' fields below, and the save, delete and router buttons write through CatalogoEquipos and then
' reload the affected tabs. A shared cargando flag silences the filter and selection handlers
' while code, not the user, is changing combos and grids.
Imports System.Net
Imports System.Net.Sockets
Imports MySql.Data.MySqlClient

''' <summary>
''' Each tab has its own grid, filters and summary label; the client and inventory tabs only call
''' their load methods, while all capture and delete actions live on the system tab.
''' </summary>
Public Class equipos
    ' "Equipos".
    '
    ' Es la puerta al catálogo de aparatos de la red y responde a una
    ' pregunta distinta con cada pestaña:
    '
    '   - SISTEMA: qué aparatos hay en la red de la compañía, en qué
    '     comunidad están, cuál es su marca y su modelo.
    '   - CLIENTES: qué antena tiene instalada cada cliente. Se captura
    '     en la ficha del cliente; aquí sólo se consulta y se ve qué
    '     falta.
    '   - INVENTARIO: cuántos equipos hay de cada modelo instalados en
    '     campo. Las existencias de almacén viven en Inventarios.

    Private equipoSeleccionado As Integer = 0
    ''' <summary>
    ''' True while code itself is filling combos, grids or capture fields; FiltrarSistema,
    ''' FiltrarClientes and the system grid's selection handler return early while it is set, so
    ''' programmatic changes don't re-enter them. equipoSeleccionado, just above, holds the id being
    ''' edited, and 0 means a new, not yet saved equipment.
    ''' </summary>
    Private cargando As Boolean = False

    ' Catálogos en memoria sobre los que filtran las pestañas de red.
    Private tablaSistema As DataTable
    ''' <summary>
    ''' Full result sets from the last successful load. The filters never change them; they only
    ''' wrap them in a new DataView. Both stay Nothing until the first load works, which the filter
    ''' methods check before using them.
    ''' </summary>
    Private tablaClientes As DataTable

    ''' <summary>
    ''' Only builds the controls; no data is read until the form's Load event.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Me.Text = "Equipos de la red"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(1000, 620)
        Me.MinimumSize = New Size(900, 540)

        pestanas = New TabControl With {
            .Location = New Point(12, 12),
            .Size = New Size(976, 560),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(pestanas)

        pestanas.TabPages.Add(ConstruirPestanaSistema())
        pestanas.TabPages.Add(ConstruirPestanaClientes())
        pestanas.TabPages.Add(ConstruirPestanaInventario())

        lblEstado = New Label With {
            .Location = New Point(12, 578),
            .Size = New Size(976, 34),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(lblEstado)

        ' Loading is deferred to Load and runs in a fixed order. LlenarComunidades runs under
        ' cargando so setting each filter combo to index 0 doesn't start filtering.
        ' CargarCatalogos fills the brand and community combos before the system grid is bound, so
        ' a selected row has catalogs to be copied into.
        AddHandler Me.Load,
            Sub()
                Me.MdiParent = MDIParent1
                cargando = True
                LlenarComunidades()
                cargando = False
                CargarCatalogos()
                CargarSistema()
                CargarClientes()
                CargarInventario()
            End Sub
    End Sub

    Private Function ConstruirPestanaSistema() As TabPage
        Dim pestana As TabPage = Sesion.NuevaPestana(pestanas, "Equipos del sistema")

        pestana.Controls.Add(New Label With {
            .Text = "Emisores, receptores y demás equipos por los que pasa el servicio. Selecciona uno para capturar su marca, modelo y MAC.",
            .Location = New Point(12, 8),
            .Size = New Size(930, 18),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })
        ' All three filters share FiltrarSistema as their handler, so changing any one of them
        ' reapplies all three conditions together.
        cboFiltroComunidad = FiltroComunidad(pestana, 12, 30, AddressOf FiltrarSistema)
        txtFiltroSistema = FiltroTexto(pestana, 200, 30, "Buscar por nombre, IP o MAC", AddressOf FiltrarSistema)
        chkSoloFaltanSistema = FiltroPendientes(pestana, 466, 32, AddressOf FiltrarSistema)

        dgvSistema = New DataGridView With {
            .Location = New Point(12, 62),
            .Size = New Size(940, 222),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' Selecting a row fills the capture block below; see dgvSistema_SelectionChanged.
        AddHandler dgvSistema.SelectionChanged, AddressOf dgvSistema_SelectionChanged
        AddHandler dgvSistema.CellFormatting, AddressOf dgvSistema_CellFormatting
        pestana.Controls.Add(dgvSistema)

        ' Ficha de captura (equipo seleccionado o equipo nuevo).
        Dim y As Integer = 296

        ' Capture block for the selected or new equipment. Everything here is anchored to the
        ' bottom, so it stays under the grid as the grid grows with the form. This label shows
        ' role, community and IP of the selected row.
        lblUbicacion = New Label With {
            .Location = New Point(12, y),
            .Size = New Size(940, 20),
            .Font = New Font(Me.Font, FontStyle.Bold),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(lblUbicacion)

        pestana.Controls.Add(Etiqueta("Nombre:", 12, y + 30))
        txtNombre = Caja(74, y + 26, 220)
        pestana.Controls.Add(txtNombre)

        pestana.Controls.Add(Etiqueta("Marca:", 306, y + 30))
        cboMarca = New ComboBox With {
            .Location = New Point(360, y + 26),
            .Size = New Size(150, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        ' This handler is not guarded by cargando, so it also runs when code sets the brand. The
        ' selection handler relies on that: it sets the brand first and then calls CargarModelos
        ' again with the stored model.
        AddHandler cboMarca.SelectedIndexChanged,
            Sub()
                ' Una marca nueva reemplaza a la lista de modelos.
                CargarModelos(0)
            End Sub
        pestana.Controls.Add(cboMarca)

        pestana.Controls.Add(Etiqueta("Modelo:", 522, y + 30))
        cboModelo = New ComboBox With {
            .Location = New Point(580, y + 26),
            .Size = New Size(210, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        pestana.Controls.Add(cboModelo)

        chkActivo = New CheckBox With {
            .Text = "Activo",
            .Location = New Point(802, y + 28),
            .Size = New Size(80, 22),
            .Checked = True,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        pestana.Controls.Add(chkActivo)

        pestana.Controls.Add(Etiqueta("MAC:", 12, y + 62))
        txtMac = Caja(74, y + 58, 220)
        pestana.Controls.Add(txtMac)

        pestana.Controls.Add(Etiqueta("Firmware:", 306, y + 62))
        ' La marca va al principio del orden de tabulación.
        cboMarca.TabIndex = 1
        txtFirmware = Caja(380, y + 58, 190)
        pestana.Controls.Add(txtFirmware)

        pestana.Controls.Add(Etiqueta("Comunidad:", 588, y + 62))
        cboComunidad = New ComboBox With {
            .Location = New Point(660, y + 58),
            .Size = New Size(210, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        pestana.Controls.Add(cboComunidad)

        pestana.Controls.Add(Etiqueta("Rol:", 12, y + 94))
        cboRol = New ComboBox With {
            .Location = New Point(74, y + 90),
            .Size = New Size(220, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        ' Roles are wrapped in ElementoRol so the combo shows a readable description while the raw
        ' code is what gets saved.
        For Each rol As String In RolesDelSistema()
            cboRol.Items.Add(New ElementoRol(rol))
        Next
        pestana.Controls.Add(cboRol)

        pestana.Controls.Add(Etiqueta("IP:", 306, y + 94))
        txtIp = Caja(380, y + 90, 190)
        pestana.Controls.Add(txtIp)

        pestana.Controls.Add(New Label With {
            .Text = "El orden dentro del trazo, la marca de 'en trazo' y qué se le revisa cada mañana se editan en Red › Diagnóstico de enlace, pestaña Topología: ahí se ve la cadena completa y se puede juzgar contra qué.",
            .Location = New Point(12, y + 122),
            .Size = New Size(940, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        })

        ' The handlers reached from these buttons check read-only mode themselves, except
        ' Actualizar, which only reloads from the database.
        CrearBoton(pestana, "Guardar equipo", 12, y + 148, 150, AddressOf btnGuardar_Click)
        CrearBoton(pestana, "Nueva antena", 170, y + 148, 130, AddressOf btnNuevo_Click)
        CrearBoton(pestana, "Actualizar", 308, y + 148, 110, Sub(remitente As Object, argumentos As EventArgs) CargarSistema())
        CrearBoton(pestana, "Detectar desde el router", 426, y + 148, 190, AddressOf btnDetectar_Click)
        ' CrearBoton returns the button so it can be restyled after creation, as here with the red
        ' text.
        CrearBoton(pestana, "Eliminar equipo", 624, y + 148, 150, AddressOf btnEliminar_Click).ForeColor = Color.Firebrick

        lblResumenSistema = New Label With {
            .Location = New Point(12, y + 180),
            .Size = New Size(940, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(lblResumenSistema)

        Return pestana
    End Function

    ' Roles que se ofrecen al capturar un equipo del sistema. Los
    ' aparatos del cliente se capturan por separado, en su ficha.
    Private ReadOnly Property RolesDelSistema() As String()
        Get
            ' Only these three codes can be chosen. A stored role outside this list leaves the
            ' combo empty when its row is selected, and btnNuevo preselects emisor_cliente.
            Return {"emisor_oficina",
                    "receptor_comunidad",
                    "emisor_cliente"}
        End Get
    End Property

    ' Sólo IPv4 con sus cuatro octetos: IPAddress.TryParse también
    ' acepta formas abreviadas que aquí no sirven.
    Private Function EsIpValida(ByVal texto As String) As Boolean
        Dim direccion As IPAddress = Nothing
        If Not IPAddress.TryParse(texto, direccion) Then Return False
        If direccion.AddressFamily <> AddressFamily.InterNetwork Then Return False
        Return texto.Split("."c).Length = 4
    End Function

    Private Function RolSeleccionado() As String
        ' Returns "" when nothing is selected, which btnGuardar treats as a missing role for new
        ' equipment.
        Dim elemento As ElementoRol = TryCast(cboRol.SelectedItem, ElementoRol)
        If elemento Is Nothing Then Return ""
        Return elemento.Rol
    End Function

    Private Sub SeleccionarRol(ByVal rol As String)
        ' Compares raw role codes. When no item matches, the index is set to -1 so the combo shows
        ' nothing and RolSeleccionado returns "".
        For Each elemento As ElementoRol In cboRol.Items
            If elemento.Rol = rol Then
                cboRol.SelectedItem = elemento
                Return
            End If
        Next
        cboRol.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Combo item that keeps the raw role code for saving and comparing, while ToString, which the
    ''' ComboBox uses for display, returns the description from DiagnosticoRed.DescribirRol.
    ''' </summary>
    Private Class ElementoRol
        Public ReadOnly Rol As String
        Public Sub New(ByVal valorRol As String)
            Me.Rol = valorRol
        End Sub
        Public Overrides Function ToString() As String
            Return DiagnosticoRed.DescribirRol(Rol)
        End Function
    End Class

    ' Los filtros reaccionan mientras se escribe o se elige: filtran un
    ' DataView sobre el catálogo en memoria, sin idas a la base.
    Private Function FiltroComunidad(ByVal contenedor As Control, ByVal x As Integer, ByVal y As Integer, ByVal manejador As Action) As ComboBox
        ' Only the control is created here; its items come later from LlenarComunidades. The
        ' parameterless Action is wrapped in a lambda that ignores the event's sender and
        ' arguments.
        Dim combo As New ComboBox With {
            .Location = New Point(x, y),
            .Size = New Size(180, 24),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        AddHandler combo.SelectedIndexChanged, Sub() manejador()
        contenedor.Controls.Add(combo)
        Return combo
    End Function

    ''' <summary>
    ''' Filters on every keystroke; the search hint is attached as a tooltip rather than as text in
    ''' the box.
    ''' </summary>
    Private Function FiltroTexto(ByVal contenedor As Control, ByVal x As Integer, ByVal y As Integer, ByVal ayuda As String, ByVal manejador As Action) As TextBox
        Dim caja As New TextBox With {
            .Location = New Point(x, y),
            .Size = New Size(250, 24),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        AddHandler caja.TextChanged, Sub() manejador()
        contenedor.Controls.Add(caja)

        Dim pista As New ToolTip()
        pista.SetToolTip(caja, ayuda)
        Return caja
    End Function

    Private Function FiltroPendientes(ByVal contenedor As Control, ByVal x As Integer, ByVal y As Integer, ByVal manejador As Action) As CheckBox
        ' When checked, ArmarFiltro adds the condition (modelo = '' OR mac = '').
        Dim casilla As New CheckBox With {
            .Text = "Sólo lo que falta capturar",
            .Location = New Point(x, y),
            .Size = New Size(200, 22),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        AddHandler casilla.CheckedChanged, Sub() manejador()
        contenedor.Controls.Add(casilla)
        Return casilla
    End Function

    Private Sub LlenarComunidades()
        Dim tabla As DataTable
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Only communities with estatus 1 or null, in alphabetical order. The connection
                ' is closed before the combos are filled.
                tabla = Datos.Consultar(conexion, "SELECT descripcion FROM comunidad WHERE IFNULL(estatus,1) = 1 ORDER BY descripcion", Nothing)
            End Using

            ' Both filter combos get the same list. Index 0 is the "all" entry, which ArmarFiltro
            ' treats as no condition, and selecting it here does not filter because the Load
            ' handler has set cargando.
            For Each combo As ComboBox In {cboFiltroComunidad, cboFiltroComunidadCli}
                combo.Items.Clear()
                combo.Items.Add("Todas las comunidades")
                For Each fila As DataRow In tabla.Rows
                    combo.Items.Add(Convert.ToString(fila("descripcion")))
                Next
                combo.SelectedIndex = 0
            Next
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar las comunidades: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataView RowFilter by joining the active conditions with AND; with nothing active
    ''' it returns "", which shows every row. Example: community Centro chosen, the pending box
    ''' checked and antena typed, with columns nombre and ip, gives comunidad = 'Centro' AND (modelo
    ''' = '' OR mac = '') AND (nombre LIKE '%antena%' OR ip LIKE '%antena%').
    ''' </summary>
    Private Function ArmarFiltro(ByVal comunidad As ComboBox, ByVal texto As TextBox, ByVal soloFaltan As CheckBox, ByVal columnasTexto As String()) As String
        Dim partes As New List(Of String)()
        ' "> 0" skips both the "all communities" entry at index 0 and -1 for no selection.
        If comunidad.SelectedIndex > 0 Then
            partes.Add(String.Format("comunidad = '{0}'", Escapar(Convert.ToString(comunidad.SelectedItem))))
        End If
        If soloFaltan.Checked Then
            partes.Add("(modelo = '' OR mac = '')")
        End If
        Dim fragmento As String = texto.Text.Trim()
        If fragmento <> "" Then
            Dim escapado As String = Escapar(fragmento)
            ' Each search column gets a LIKE with the same escaped fragment, joined with OR so a
            ' match in any one column keeps the row.
            partes.Add("(" & String.Join(" OR ", columnasTexto.Select(Function(c) String.Format("{0} LIKE '%{1}%'", c, escapado))) & ")")
        End If
        Return String.Join(" AND ", partes)
    End Function

    ''' <summary>
    ''' Makes user text literal inside a RowFilter expression. '[', '%' and '*' are wrapped in
    ''' brackets so LIKE doesn't take them as wildcards, and a single quote is doubled so it can't
    ''' close the string literal. '[' is replaced first; otherwise the brackets added for the others
    ''' would be escaped again. Example: ant*50%' becomes ant[*]50[%]''.
    ''' </summary>
    Private Function Escapar(ByVal valor As String) As String
        Return valor.Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Rebinds the grid to a fresh DataView each time instead of touching the table, so the full
    ''' table is there for the next filter. In the summary the first number counts the view and the
    ''' second the whole table. The missing-model count is taken over the whole table, so it doesn't
    ''' change with the filters.
    ''' </summary>
    Private Sub FiltrarSistema()
        If cargando OrElse tablaSistema Is Nothing Then Return
        Dim vista As New DataView(tablaSistema)
        vista.RowFilter = ArmarFiltro(cboFiltroComunidad, txtFiltroSistema, chkSoloFaltanSistema, {"nombre", "ip", "mac", "modelo"})
        dgvSistema.DataSource = vista
        FormatearSistema()

        Dim sinModelo As Integer = tablaSistema.Rows.Cast(Of DataRow)().Count(Function(f) Convert.ToString(f("modelo")) = "")
        lblResumenSistema.Text = String.Format("{0} de {1} equipo(s) · {2} sin modelo capturado", vista.Count, tablaSistema.Rows.Count, sinModelo)
    End Sub

    ''' <summary>
    ''' Same as FiltrarSistema plus the trunk condition. Here the missing-model count is taken over
    ''' the filtered view, so it follows the filters.
    ''' </summary>
    Private Sub FiltrarClientes()
        If cargando OrElse tablaClientes Is Nothing Then Return
        Dim filtro As String = ArmarFiltro(cboFiltroComunidadCli, txtFiltroClientes, chkSoloFaltanClientes, {"cliente", "ip", "mac", "modelo"})
        ' Los tronkales salen por defecto: no son aparatos de cliente.
        If Not chkIncluirTronkales.Checked AndAlso tablaClientes.Columns.Contains("tronkal") Then
            ' Example: with no other filter and the box unchecked the filter is just tronkal = 0;
            ' with community Centro chosen it becomes comunidad = 'Centro' AND tronkal = 0. The
            ' Contains check above keeps the filter from naming a column the loaded table doesn't
            ' have.
            filtro = If(filtro = "", "tronkal = 0", filtro & " AND tronkal = 0")
        End If
        Dim vista As New DataView(tablaClientes) With {.RowFilter = filtro}
        dgvClientes.DataSource = vista
        FormatearClientes()

        Dim sinModelo As Integer = vista.Cast(Of DataRowView)().Count(Function(f) Convert.ToString(f("modelo")) = "")
        lblResumenClientes.Text = String.Format("{0} de {1} equipo(s) · {2} sin modelo capturado", vista.Count, tablaClientes.Rows.Count, sinModelo)
    End Sub

    ''' <summary>
    ''' Fixed 52-pixel label, anchored bottom-left like the capture fields it sits next to.
    ''' </summary>
    Private Function Etiqueta(ByVal texto As String, ByVal x As Integer, ByVal y As Integer) As Label
        Return New Label With {
            .Text = texto,
            .Location = New Point(x, y),
            .Size = New Size(52, 20),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
    End Function

    ''' <summary>
    ''' Text box anchored bottom-left, used for the capture fields of the system tab.
    ''' </summary>
    Private Function Caja(ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer) As TextBox
        Return New TextBox With {
            .Location = New Point(x, y),
            .Size = New Size(ancho, 24),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
    End Function

    ''' <summary>
    ''' Buttons are anchored bottom-left so they move with the capture block.
    ''' </summary>
    Private Function CrearBoton(ByVal contenedor As Control, ByVal texto As String, ByVal x As Integer, ByVal y As Integer, ByVal ancho As Integer, ByVal manejador As EventHandler) As Button
        Dim boton As New Button With {
            .Text = texto,
            .Location = New Point(x, y),
            .Size = New Size(ancho, 28),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }
        AddHandler boton.Click, manejador
        contenedor.Controls.Add(boton)
        Return boton
    End Function

    ''' <summary>
    ''' Read-only view: no capture fields and no selection handler, so the grid takes the space the
    ''' capture block uses on the system tab. Actualizar reloads from the database and reapplies
    ''' whatever filters are set.
    ''' </summary>
    Private Function ConstruirPestanaClientes() As TabPage
        Dim pestana As TabPage = Sesion.NuevaPestana(pestanas, "Equipos de clientes")

        pestana.Controls.Add(New Label With {
            .Text = "El aparato de cada cliente se captura en su ficha (Clientes › Alta / Modificación). Aquí se consulta y se ve qué falta.",
            .Location = New Point(12, 8),
            .Size = New Size(830, 18),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        Dim btnActualizar As New Button With {
            .Text = "Actualizar",
            .Location = New Point(842, 28),
            .Size = New Size(110, 26),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler btnActualizar.Click, Sub() CargarClientes()
        pestana.Controls.Add(btnActualizar)

        cboFiltroComunidadCli = FiltroComunidad(pestana, 12, 30, AddressOf FiltrarClientes)
        txtFiltroClientes = FiltroTexto(pestana, 200, 30, "Buscar por cliente, IP o MAC", AddressOf FiltrarClientes)
        chkSoloFaltanClientes = FiltroPendientes(pestana, 466, 32, AddressOf FiltrarClientes)

        ' Unchecked by default, so trunks stay hidden until asked for.
        chkIncluirTronkales = New CheckBox With {
            .Text = "Incluir tronkales",
            .Location = New Point(676, 32),
            .Size = New Size(140, 22),
            .Checked = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
        }
        AddHandler chkIncluirTronkales.CheckedChanged, Sub() FiltrarClientes()
        pestana.Controls.Add(chkIncluirTronkales)

        dgvClientes = New DataGridView With {
            .Location = New Point(12, 62),
            .Size = New Size(940, 412),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler dgvClientes.CellFormatting, AddressOf dgvClientes_CellFormatting
        pestana.Controls.Add(dgvClientes)

        lblResumenClientes = New Label With {
            .Location = New Point(12, 480),
            .Size = New Size(940, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(lblResumenClientes)

        Return pestana
    End Function

    ''' <summary>
    ''' Grid plus a summary line only; the data comes from CargarInventario.
    ''' </summary>
    Private Function ConstruirPestanaInventario() As TabPage
        Dim pestana As TabPage = Sesion.NuevaPestana(pestanas, "Inventario por modelo")

        pestana.Controls.Add(New Label With {
            .Text = "Cuántos equipos hay instalados de cada modelo. Son los que están puestos en campo; las existencias de almacén están en Inventarios.",
            .Location = New Point(12, 10),
            .Size = New Size(830, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        Dim btnActualizar As New Button With {
            .Text = "Actualizar",
            .Location = New Point(842, 6),
            .Size = New Size(110, 28),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler btnActualizar.Click, Sub() CargarInventario()
        pestana.Controls.Add(btnActualizar)

        dgvInventario = New DataGridView With {
            .Location = New Point(12, 40),
            .Size = New Size(940, 434),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(dgvInventario)

        lblResumenInventario = New Label With {
            .Location = New Point(12, 480),
            .Size = New Size(940, 20),
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        pestana.Controls.Add(lblResumenInventario)

        Return pestana
    End Function

    ''' <summary>
    ''' Brands and communities are read on one connection, then bound through their id and display
    ''' columns. Setting SelectedValue to 0 picks the entry with id 0 if the list has one. The
    ''' explicit CargarModelos call covers the case where binding the brand raised no change event.
    ''' </summary>
    Private Sub CargarCatalogos()
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                cboMarca.DataSource = CatalogoEquipos.MarcasParaCombo(conexion, 0)
                cboComunidad.DataSource = CatalogoEquipos.ComunidadesParaCombo(conexion)
            End Using
            cboMarca.DisplayMember = "nombre"
            cboMarca.ValueMember = "id"
            cboMarca.SelectedValue = 0

            cboComunidad.DisplayMember = "descripcion"
            cboComunidad.ValueMember = "id"

            CargarModelos(0)
        Catch ex As Exception
            MostrarEstado("No se pudo cargar el catálogo de equipos: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the model combo for the selected brand and selects modeloActual, which is also passed
    ''' to ModelosParaCombo. With no brand (value 0) the combo is cleared and disabled, so no model
    ''' can be chosen without a brand. cargando is saved and restored rather than set False at the
    ''' end, so a call from inside the selection handler doesn't switch it off early. Finally also
    ''' restores it on the early Return and on errors.
    ''' </summary>
    Private Sub CargarModelos(ByVal modeloActual As Integer)
        Dim estadoCarga As Boolean = cargando
        cargando = True
        Try
            Dim marcaId As Integer = ValorEntero(cboMarca)
            If marcaId = 0 Then
                ' DataSource is set to Nothing before Items.Clear because the items of a bound
                ' ComboBox can't be changed directly.
                cboModelo.DataSource = Nothing
                cboModelo.Items.Clear()
                cboModelo.Enabled = False
                Return
            End If

            Using conexion As MySqlConnection = Datos.AbrirConexion()
                cboModelo.DataSource = CatalogoEquipos.ModelosParaCombo(conexion, marcaId, modeloActual)
            End Using
            cboModelo.DisplayMember = "etiqueta"
            cboModelo.ValueMember = "id"
            cboModelo.Enabled = True
            cboModelo.SelectedValue = modeloActual
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los modelos: " & ex.Message, True)
        Finally
            cargando = estadoCarga
        End Try
    End Sub

    ''' <summary>
    ''' Reads a combo's SelectedValue as an integer id. It returns 0 for no selection, DBNull or
    ''' text that doesn't parse, and 0 means "not chosen" across the form. Example: a value of 7
    ''' gives 7; a value "x" gives 0.
    ''' </summary>
    Private Function ValorEntero(ByVal combo As ComboBox) As Integer
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return 0
        Dim valor As Integer
        If Integer.TryParse(Convert.ToString(combo.SelectedValue), valor) Then Return valor
        Return 0
    End Function

    ''' <summary>
    ''' Replaces tablaSistema with a fresh result, then FiltrarSistema rebinds the grid through the
    ''' current filters, so a reload keeps what the user had typed. If the query throws, the
    ''' previous table stays. A successful load clears the status line, so callers that report
    ''' success do it after calling this.
    ''' </summary>
    Private Sub CargarSistema()
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                tablaSistema = CatalogoEquipos.EquiposDelSistema(conexion)
            End Using
            ' If cargando is set, FiltrarSistema returns early and the grid stays on the
            ' unfiltered table bound here.
            dgvSistema.DataSource = tablaSistema
            FiltrarSistema()
            MostrarEstado("", False)
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los equipos del sistema: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every rebind, because binding a new view regenerates the grid's columns and their
    ''' headers. Id columns are hidden because they only feed the capture fields. Encabezado and
    ''' OcultarColumnas skip columns the query didn't return.
    ''' </summary>
    Private Sub FormatearSistema()
        OcultarColumnas(dgvSistema, "id", "marca_id", "modelo_id", "comunidad_id")
        Encabezado(dgvSistema, "comunidad", "Comunidad")
        Encabezado(dgvSistema, "rol", "Rol")
        Encabezado(dgvSistema, "nombre", "Nombre")
        Encabezado(dgvSistema, "ip", "IP")
        Encabezado(dgvSistema, "mac", "MAC")
        Encabezado(dgvSistema, "marca", "Marca")
        Encabezado(dgvSistema, "modelo", "Modelo")
        Encabezado(dgvSistema, "tipo", "Tipo")
        Encabezado(dgvSistema, "banda", "Banda")
        Encabezado(dgvSistema, "firmware", "Firmware")
        Encabezado(dgvSistema, "probado", "Última prueba")
        Encabezado(dgvSistema, "resultado", "Cómo salió")
        Encabezado(dgvSistema, "en_trazo", "En el trazo")
        Encabezado(dgvSistema, "activo", "Activo")
        If dgvSistema.Columns.Contains("probado") Then
            dgvSistema.Columns("probado").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as CargarSistema: a new table, then FiltrarClientes rebinds through the current
    ''' filters. This method doesn't clear the status line on success.
    ''' </summary>
    Private Sub CargarClientes()
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                tablaClientes = CatalogoEquipos.EquiposDeClientes(conexion)
            End Using
            dgvClientes.DataSource = tablaClientes
            FiltrarClientes()
        Catch ex As Exception
            MostrarEstado("No se pudieron cargar los equipos de clientes: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' tronkal is hidden from view but stays in the data, so FiltrarClientes can still filter on
    ''' it.
    ''' </summary>
    Private Sub FormatearClientes()
        OcultarColumnas(dgvClientes, "id", "tronkal")
        Encabezado(dgvClientes, "comunidad", "Comunidad")
        Encabezado(dgvClientes, "cliente", "Cliente")
        Encabezado(dgvClientes, "ip", "IP")
        Encabezado(dgvClientes, "mac", "MAC")
        Encabezado(dgvClientes, "marca", "Marca")
        Encabezado(dgvClientes, "modelo", "Modelo")
        Encabezado(dgvClientes, "banda", "Banda")
        Encabezado(dgvClientes, "firmware", "Firmware")
        Encabezado(dgvClientes, "estado_cliente", "Cliente")
    End Sub

    ''' <summary>
    ''' The per-model table and the count of active equipment without a model are read on one
    ''' connection. Headers are set here on each load, since the grid is rebound every time.
    ''' </summary>
    Private Sub CargarInventario()
        Try
            Dim tabla As DataTable
            Dim sinModelo As Integer
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                tabla = CatalogoEquipos.Inventario(conexion)
                sinModelo = CatalogoEquipos.SinModelo(conexion)
            End Using
            dgvInventario.DataSource = tabla

            Encabezado(dgvInventario, "marca", "Marca")
            Encabezado(dgvInventario, "modelo", "Modelo")
            Encabezado(dgvInventario, "tipo", "Tipo")
            Encabezado(dgvInventario, "banda", "Banda")
            Encabezado(dgvInventario, "del_sistema", "Del sistema")
            Encabezado(dgvInventario, "de_clientes", "De clientes")
            Encabezado(dgvInventario, "total", "Total")

            ' The headline total sums the total column of every row, and SinModelo is reported
            ' separately. Example: rows with totals 12 and 5 and SinModelo 3 give 17 equipment in
            ' 2 models and 3 still without a model.
            Dim totalEquipos As Integer = 0
            For Each fila As DataRow In tabla.Rows
                totalEquipos += Convert.ToInt32(fila("total"))
            Next
            lblResumenInventario.Text = String.Format("{0} equipo(s) con modelo identificado en {1} modelo(s) del catálogo · ", totalEquipos, tabla.Rows.Count) & _
                String.Format("{0} equipo(s) activos todavía sin modelo", sinModelo)
        Catch ex As Exception
            MostrarEstado("No se pudo cargar el inventario: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Missing columns are skipped, so a query that returns fewer columns doesn't raise an error.
    ''' </summary>
    Private Sub OcultarColumnas(ByVal rejilla As DataGridView, ByVal ParamArray columnas As String())
        For Each columna As String In columnas
            If rejilla.Columns.Contains(columna) Then
                rejilla.Columns(columna).Visible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rule as OcultarColumnas: a missing column is ignored.
    ''' </summary>
    Private Sub Encabezado(ByVal rejilla As DataGridView, ByVal columna As String, ByVal texto As String)
        If rejilla.Columns.Contains(columna) Then
            rejilla.Columns(columna).HeaderText = texto
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected row into the capture fields and keeps its id in equipoSeleccionado, so
    ''' Guardar updates that row instead of creating one. cargando is set while this runs, so
    ''' setting combos doesn't re-enter this handler or the filters, and Finally clears it even if a
    ''' lookup throws.
    ''' </summary>
    Private Sub dgvSistema_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If cargando OrElse dgvSistema.CurrentRow Is Nothing Then Return
        Dim drv As DataRowView = TryCast(dgvSistema.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing Then Return

        cargando = True
        Try
            equipoSeleccionado = Convert.ToInt32(drv.Row("id"))
            txtNombre.Text = Convert.ToString(drv.Row("nombre"))
            txtMac.Text = Convert.ToString(drv.Row("mac"))
            txtFirmware.Text = Convert.ToString(drv.Row("firmware"))
            chkActivo.Checked = Convert.ToBoolean(drv.Row("activo"))
            lblUbicacion.Text = String.Format("{0} · ", DiagnosticoRed.DescribirRol(Convert.ToString(drv.Row("rol")))) & _
                String.Format("{0} · {1}", Convert.ToString(drv.Row("comunidad")), Convert.ToString(drv.Row("ip")))

            ' A null community becomes 0, the "not chosen" value that ValorEntero also returns.
            cboComunidad.SelectedValue = If(drv.Row.IsNull("comunidad_id"), 0, Convert.ToInt32(drv.Row("comunidad_id")))
            SeleccionarRol(Convert.ToString(drv.Row("rol")))
            txtIp.Text = Convert.ToString(drv.Row("ip"))

            Dim modeloId As Integer = If(drv.Row.IsNull("modelo_id"), 0, Convert.ToInt32(drv.Row("modelo_id")))
            Dim marcaId As Integer = If(drv.Row.IsNull("marca_id"), 0, Convert.ToInt32(drv.Row("marca_id")))
            ' A row with a model but no brand gets its brand looked up from the model, so the
            ' brand combo can show it and the model list can be built. Example: marca_id null and
            ' modelo_id 14 leads to MarcaDelModelo(14).
            If marcaId = 0 AndAlso modeloId > 0 Then
                Using conexion As MySqlConnection = Datos.AbrirConexion()
                    marcaId = CatalogoEquipos.MarcaDelModelo(conexion, modeloId)
                End Using
            End If
            ' Brand first: its change handler reloads models with nothing selected, then
            ' CargarModelos(modeloId) builds the list again and selects the stored model. In the
            ' reverse order the model would end up empty.
            cboMarca.SelectedValue = marcaId
            CargarModelos(modeloId)
        Finally
            cargando = False
        End Try
    End Sub

    ''' <summary>
    ''' Switches the capture block to new-equipment mode; equipoSeleccionado 0 is what makes Guardar
    ''' insert instead of update. The fields are cleared under cargando, so ClearSelection and the
    ''' combo changes don't re-enter the selection handler. cboComunidad is not reset, so the last
    ''' chosen community stays.
    ''' </summary>
    Private Sub btnNuevo_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "capturar equipos") Then Return

        cargando = True
        Try
            equipoSeleccionado = 0
            dgvSistema.ClearSelection()
            txtNombre.Clear()
            txtIp.Clear()
            txtMac.Clear()
            txtFirmware.Clear()
            chkActivo.Checked = True
            cboMarca.SelectedValue = 0
            SeleccionarRol("emisor_cliente")
            lblUbicacion.Text = "Antena nueva — captura la comunidad, el rol y la IP."
        Finally
            cargando = False
        End Try
        CargarModelos(0)
        MostrarEstado("Captura los datos y dale a Guardar equipo. Nace dentro del trazo, así que entra a la revisión de la mañana desde el día siguiente.", False)
        txtNombre.Focus()
    End Sub

    ''' <summary>
    ''' Validates, then inserts or updates depending on equipoSeleccionado, and reloads the system
    ''' and inventory tabs. Checks run in this order and stop at the first failure, with a message
    ''' in the status line: MAC format if one was typed; for new equipment, community and role; IP
    ''' required for new equipment; IP format whenever one is present. Existing equipment is saved
    ''' with whatever the community and role combos hold.
    ''' </summary>
    Private Sub btnGuardar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "capturar equipos") Then Return
        ' La MAC no es obligatoria porque puede capturarse luego, pero si
        ' se escribe hay que guardarla normalizada.
        Dim mac As String = ""
        If txtMac.Text.Trim() <> "" Then
            ' NormalizarMac returns "" for text it can't read, and the normalized form is what
            ' gets saved.
            mac = MikrotikServicio.NormalizarMac(txtMac.Text)
            If mac = "" Then
                MostrarEstado(String.Format("'{0}' no es una MAC válida. Usa el formato AA:BB:CC:DD:EE:FF.", txtMac.Text.Trim()), True)
                Return
            End If
        End If

        ' Un equipo nuevo necesita su comunidad y su rol.
        Dim ip As String = txtIp.Text.Trim()
        Dim rol As String = RolSeleccionado()
        Dim comunidadId As Integer = ValorEntero(cboComunidad)
        If equipoSeleccionado = 0 Then
            If comunidadId = 0 Then
                MostrarEstado("Elige la comunidad donde va la antena.", True)
                Return
            End If
            If rol = "" Then
                MostrarEstado("Elige el rol de la antena: de qué le sirve a la red.", True)
                Return
            End If
        End If
        ' Con IP es obligatorio que sea válida; un equipo existente puede
        ' quedarse sin IP, pero al crearlo no.
        If ip = "" AndAlso equipoSeleccionado = 0 Then
            MostrarEstado("Captura la IP de la antena: es con lo que se le hace ping y con lo que se le sigue el rastro.", True)
            Return
        End If
        If ip <> "" AndAlso Not EsIpValida(ip) Then
            MostrarEstado(String.Format("'{0}' no es una dirección IP válida.", ip), True)
            Return
        End If

        ' If the insert throws, equipoSeleccionado is never assigned and stays 0, so the form
        ' stays in new mode and the user can correct and retry. Error 1062 is MySQL's
        ' duplicate-key code.
        Try
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                If equipoSeleccionado = 0 Then
                    ' The new id is kept in equipoSeleccionado, so the follow-up update below
                    ' targets the row just created.
                    equipoSeleccionado = CatalogoEquipos.CrearEquipoDelSistema(conexion, comunidadId, rol, txtNombre.Text.Trim(), ip, mac, txtFirmware.Text.Trim(), ValorEntero(cboMarca), ValorEntero(cboModelo))
                    ' El alta no recibe la casilla Activo; si se desmarcó, se guarda enseguida.
                    If Not chkActivo.Checked Then
                        CatalogoEquipos.GuardarEquipoDelSistema(conexion, equipoSeleccionado, txtNombre.Text.Trim(), mac, txtFirmware.Text.Trim(), ValorEntero(cboMarca), ValorEntero(cboModelo), False, comunidadId, rol, ip)
                    End If
                Else
                    CatalogoEquipos.GuardarEquipoDelSistema(conexion, equipoSeleccionado, txtNombre.Text.Trim(), mac, txtFirmware.Text.Trim(), ValorEntero(cboMarca), ValorEntero(cboModelo), chkActivo.Checked, comunidadId, rol, ip)
                End If
            End Using
            ' Reloads after the connection is closed. Inventory is reloaded too, since a changed
            ' model changes the per-model counts.
            CargarSistema()
            CargarInventario()
            MostrarEstado("Equipo guardado.", False)
        Catch ex As MySqlException When ex.Number = 1062
            ' La IP ya la tiene otro equipo en esa comunidad.
            MostrarEstado("En esa comunidad ya hay un equipo con esa IP. Búscalo en la lista: puede que sea el mismo aparato capturado antes.", True)
        Catch ex As Exception
            MostrarEstado("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected equipment after a confirmation that warns how many clients hang from
    ''' it.
    ''' </summary>
    Private Sub btnEliminar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "eliminar equipos") Then Return
        If equipoSeleccionado = 0 Then
            MostrarEstado("Selecciona el equipo que vas a eliminar.", True)
            Return
        End If
        ' Without a name, the location label text identifies the equipment in the messages.
        Dim nombre As String = If(txtNombre.Text.Trim() = "", lblUbicacion.Text, txtNombre.Text.Trim())

        Try
            Dim colgando As Integer
            Using conexion As MySqlConnection = Datos.AbrirConexion()
                ' Counted on its own connection, which is closed before the dialog, so no
                ' connection stays open while the user decides.
                colgando = CatalogoEquipos.ClientesQueCuelgan(conexion, equipoSeleccionado)
            End Using

            ' The warning is added only when colgando is above 0; otherwise an empty string is
            ' added to the message.
            Dim aviso As String = If(colgando = 0, "",
                "" & vbCrLf & vbCrLf &
                String.Format("OJO: {0} cliente(s) tienen capturado que cuelgan de este equipo. Se les va a quitar esa ", colgando) &
                "referencia, y su diagnóstico volverá a recorrer la cadena completa del segmento.")

            ' The default button is No (Button2), and any answer other than Yes cancels.
            If MessageBox.Show(Me,
                String.Format("Se va a eliminar '{0}' del inventario.", nombre) & vbCrLf & vbCrLf &
                "Se pierde lo que se sabe de él: marca, modelo, MAC y firmware. " &
                "Si el equipo sigue montado y sólo dejó de ocuparse, es mejor marcarlo como 'No se audita' en Red › Diagnóstico de enlace." &
                aviso & vbCrLf & vbCrLf &
                "¿Eliminarlo?",
                "Eliminar equipo", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

            Using conexion As MySqlConnection = Datos.AbrirConexion()
                CatalogoEquipos.Eliminar(conexion, equipoSeleccionado)
            End Using
            ' Reset so the buttons no longer act on the deleted id.
            equipoSeleccionado = 0
            CargarSistema()
            CargarInventario()
            MostrarEstado(String.Format("Equipo '{0}' eliminado del inventario.", nombre), False)
        Catch ex As Exception
            MostrarEstado("No se pudo eliminar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Connects to the router through MikrotikServicio. Only if Conectar reports success does it
    ''' pass the router and a database connection to DescubrirDesdeRouter, which returns how many
    ''' models it completed. The early Return on a failed connection still runs Finally, so the wait
    ''' cursor is always restored. All three tabs are reloaded afterwards to show what was written.
    ''' </summary>
    Private Sub btnDetectar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Sesion.BloqueadoPorSoloConsulta(Me, "capturar equipos") Then Return

        Me.Cursor = Cursors.WaitCursor
        Try
            Dim completados As Integer
            Using mikrotik As New MikrotikServicio()
                Dim resultado As ResultadoMikrotik = mikrotik.Conectar()
                If Not resultado.Exito Then
                    MostrarEstado(resultado.Mensaje, True)
                    Return
                End If
                Using conexion As MySqlConnection = Datos.AbrirConexion()
                    completados = CatalogoEquipos.DescubrirDesdeRouter(mikrotik, conexion)
                End Using
            End Using
            CargarSistema()
            CargarClientes()
            CargarInventario()
            MostrarEstado(String.Format("Se completó el modelo de {0} equipo(s) con lo que reporta el router. ", completados) & _
                "El modelo ya capturado no se toca; la MAC y el firmware sí se refrescan.", False)
        Catch ex As Exception
            MostrarEstado("No se pudo consultar el router: " & ex.Message, True)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every cell, so the whole row is coloured. The missing-model yellow is applied
    ''' first, and a "No responde" or "Lento" verdict then replaces that background for the same
    ''' row. The match is a case-sensitive prefix, so the verdict text must start exactly with those
    ''' words.
    ''' </summary>
    Private Sub dgvSistema_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        PintarSinModelo(dgvSistema, e)
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvSistema.Rows.Count Then Return
        Dim drv As DataRowView = TryCast(dgvSistema.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains("resultado") Then Return

        ' "resultado" lleva el veredicto más reciente del diagnóstico;
        ' aquí sólo se resalta lo que no responde o va lento.
        Dim resultado As String = Convert.ToString(drv.Row("resultado"))
        If resultado.StartsWith("No responde") Then
            e.CellStyle.BackColor = Color.MistyRose
            e.CellStyle.ForeColor = Color.Firebrick
        ElseIf resultado.StartsWith("Lento") Then
            e.CellStyle.BackColor = Color.PapayaWhip
        End If
    End Sub

    ''' <summary>
    ''' Client rows only get the missing-model highlight.
    ''' </summary>
    Private Sub dgvClientes_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        PintarSinModelo(dgvClientes, e)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns a DBNull model into "", so both a null and an empty model are
    ''' painted. Indexes outside the grid's rows are ignored.
    ''' </summary>
    Private Sub PintarSinModelo(ByVal rejilla As DataGridView, ByVal e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= rejilla.Rows.Count Then Return
        Dim drv As DataRowView = TryCast(rejilla.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains("modelo") Then Return

        If Convert.ToString(drv.Row("modelo")) = "" Then
            e.CellStyle.BackColor = Color.LightGoldenrodYellow
        End If
    End Sub

    ''' <summary>
    ''' Red text for errors, green otherwise; an empty message clears the line.
    ''' </summary>
    Private Sub MostrarEstado(ByVal mensaje As String, ByVal esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.DarkGreen)
        lblEstado.Text = mensaje
    End Sub

End Class
