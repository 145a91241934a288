Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Inventario (búsqueda, mover, ficha con foto, lugares, tamaños de etiqueta e impresión), Comunidades
''' y Rutas de comunidades (aviso y luego Equipos), Planes de servicio y Tipos de reporte.
''' </summary>
Public Class InventarioTests

    ' ---------------------------------------------------------------- Inventario

    <Fact>
    Public Sub AltaDeArticuloConFotoBusquedaYMovimiento()
        Entrar()
        ' Entrar gives each test a fresh database and an admin session, so fixed codes such as
        ' INV-09000 cannot collide with rows left by another test.
        Using avisos As New Avisos(DialogResult.Yes)
            Dim ventana = VentanaPrincipal()
            ' The migrations run before the inserts because those inserts look up location ids
            ' through vista_inventario_ubicacion, by paths such as 'Bodega / Vitrina'.
            AplicarEsquemaDeInicio()
            Datos.Ejecutar("INSERT INTO familias (descripcion) VALUES ('Antenas')")
            ' This existing article, with serial CAB-1, gives the later search a row that the
            ' filter "lb-7788" must leave out.
            Datos.Ejecutar("INSERT INTO inventarios (codigo, descripcion, noserie, ubicacion_id, activo) VALUES ('INV-09000', 'Cable UTP', 'CAB-1', @u, 1)",
                           Datos.Parametros("@u", Entorno.Valor("SELECT id FROM vista_inventario_ubicacion WHERE ruta = 'Bodega / Vitrina'")))

            ' La ficha nueva (BtnNuevo la abre con id_inventarios = 0).
            variables.id_inventarios = "0"
            ' The code is read from the form's label after saving because the form assigns it. The
            ' row id is then looked up by that code.
            Dim codigo As String
            Using ficha As New altainventario()
                ficha.Show()
                Application.DoEvents()
                ficha.TextDescripcion.Text = "Antena LiteBeam M5"
                ficha.TextSerie.Text = "LB-778899"
                ' Lugar picks the combo item by its full path instead of by index, so the test
                ' does not depend on the order of the combo items.
                ficha.ComboLugar.SelectedItem = Lugar(ficha.ComboLugar, "Bodega / Estante 1 / Repisa 2")
                ' Index 1 is what the assertion below expects to read back as estado_fisico
                ' 'nuevo'.
                ficha.ComboEstado.SelectedIndex = 1
                Pulsar(ficha.BtnGuardar)
                codigo = ficha.LabelCodigo.Text
            End Using
            Dim id = Convert.ToInt32(Entorno.Valor("SELECT id FROM inventarios WHERE codigo = @c", "@c", codigo))
            ' CONCAT_WS joins the four fields with '|', so a single comparison checks description,
            ' serial, condition and location path together.
            Assert.Equal("Antena LiteBeam M5|LB-778899|nuevo|Bodega / Estante 1 / Repisa 2",
                         Entorno.Valor("SELECT CONCAT_WS('|', descripcion, noserie, estado_fisico, ubicacion) FROM vista_inventario WHERE id = @id", "@id", id))
            ' Saving a new article must log exactly one movement of type 'alta'.
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM inventario_movimiento WHERE inventario_id = @id AND tipo = 'alta'", "@id", id)))

            ' La foto va al servicio de la caja del rack y la ficha la vuelve a traer.
            Dim foto = Path.Combine(Path.GetTempPath(), "inventario-foto-" & Guid.NewGuid().ToString("N") & ".png")
            ' A 7x5 image is tiny and has a distinctive size. That size is the only thing the
            ' reload check compares, and the single red pixel keeps the image from being blank.
            Using imagen As New Bitmap(7, 5)
                imagen.SetPixel(3, 2, Color.Red)
                imagen.Save(foto, Imaging.ImageFormat.Png)
            End Using
            ' RackDeEstaBase starts the photo service against this test's database and gives back
            ' the configured port on Dispose, so both the upload and the reload happen inside this
            ' block.
            Using rack = RackDeEstaBase()
                ' Subir returns the stored file name, and the foto column of the view must equal
                ' it.
                Dim archivo = FotoInventario.Subir(codigo, foto)
                Assert.Equal(archivo, Entorno.Valor("SELECT foto FROM vista_inventario WHERE id = @id", "@id", id))
                ' The global id is set before the form is built, so this second instance opens the
                ' saved article instead of a blank one.
                variables.id_inventarios = CStr(id)
                Using ficha As New altainventario()
                    ficha.Show()
                    Application.DoEvents()
                    ' Matching the original 7x5 size shows that the photo made the round trip
                    ' through the service, not merely that the picture box holds some image.
                    Assert.Equal(New Size(7, 5), ficha.CuadroFoto.Image.Size)
                End Using
            End Using

            ' Búsqueda por serie y traslado a la vitrina (Inventario > Consulta).
            ventana.ConsultaToolStripMenuItem.PerformClick()
            ' Single also asserts that the menu item opened exactly one query window.
            Using consulta = ventana.MdiChildren.OfType(Of ConsultaInventario)().Single()
                ' A lowercase fragment of the serial must match 'LB-778899' and nothing else. The
                ' Equal below requires exactly one row, with the new code.
                consulta.TextFiltro.Text = "lb-7788"
                Dim filas = consulta.DataGridView1.Rows.Cast(Of DataGridViewRow)().ToList()
                Assert.Equal({codigo}, filas.Select(Function(f) Convert.ToString(f.Cells("codigo").Value)).ToArray())
                consulta.DataGridView1.ClearSelection()
                ' The grid is cleared first, so the move acts only on the row chosen here and not
                ' on one selected by default.
                filas(0).Selected = True
                consulta.ComboDestino.SelectedItem = Lugar(consulta.ComboDestino, "Bodega / Vitrina")
                ' The move must change the article's location and log one 'traslado' whose origin,
                ' resolved through the location view, is the old shelf path.
                Pulsar(consulta.BtnMover)
                Assert.Equal("Bodega / Vitrina", Entorno.Valor("SELECT ubicacion FROM vista_inventario WHERE id = @id", "@id", id))
                Assert.Equal(1, Convert.ToInt32(Entorno.Valor(
                    "SELECT COUNT(*) FROM inventario_movimiento m JOIN vista_inventario_ubicacion o ON o.id = m.ubicacion_origen_id
                      WHERE m.inventario_id = @id AND m.tipo = 'traslado' AND o.ruta = 'Bodega / Estante 1 / Repisa 2'", "@id", id)))

                ' Moverla otra vez al mismo lugar no deja otro rastro.
                consulta.DataGridView1.ClearSelection()
                ' Row 0 is still the same article, because the filter leaves only that row.
                consulta.DataGridView1.Rows(0).Selected = True
                Pulsar(consulta.BtnMover)
                ' Moving to the current location only shows a notice. The count staying at 1
                ' proves that no second traslado row was written.
                Assert.Contains("ya estaban ahí", avisos.Todo)
                Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM inventario_movimiento WHERE inventario_id = @id AND tipo = 'traslado'", "@id", id)))
            End Using
            ' Any message starting "No se pud" anywhere in the flow fails the test, even when the
            ' data checks passed.
            Assert.DoesNotContain("No se pud", avisos.Todo)
        End Using
    End Sub

    <Fact>
    Public Sub LugarNuevoTamanoDeEtiquetaEImpresion()
        Entrar()
        ' The folder searched for the printed output comes from WISP_ETIQUETAS, or is
        ' /tmp/etiquetas when that variable is unset.
        Dim carpeta = If(Environment.GetEnvironmentVariable("WISP_ETIQUETAS"), "/tmp/etiquetas")
        ' A random printer name makes the .prn file name unique to this run, so the Single lookup
        ' below ignores files left by earlier runs.
        Dim impresora = "Zebra-" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Choosing a dpi in the sizes form changes a shared setting. The previous value is kept so
        ' Finally can put it back.
        Dim pppAntes = EtiquetaInventario.PuntosPorPulgada
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Dim ventana = VentanaPrincipal()
                AplicarEsquemaDeInicio()
                ' Un lugar dentro de la Bodega.
                Using lugares As New ubicacionesInventario()
                    lugares.Show()
                    Application.DoEvents()
                    ' Each root node's Tag holds a UbicacionInventario. The new place goes under
                    ' the node named Bodega, which yields the path 'Bodega / Camioneta 2'.
                    lugares.Arbol.SelectedNode = lugares.Arbol.Nodes.Cast(Of TreeNode)().First(Function(n) DirectCast(n.Tag, UbicacionInventario).Nombre = "Bodega")
                    lugares.TextNombre.Text = "Camioneta 2"
                    ' Index 4 of the type combo is stored as tipo 'vehiculo', as the next
                    ' assertion checks.
                    lugares.ComboTipo.SelectedIndex = 4
                    Pulsar(lugares.BtnAgregar)
                End Using
                Assert.Equal("vehiculo", Entorno.Valor("SELECT u.tipo FROM vista_inventario_ubicacion v JOIN inventario_ubicacion u ON u.id = v.id WHERE v.ruta = 'Bodega / Camioneta 2'"))

                ' Un tamaño de etiqueta y la impresora de 300 ppp.
                Using tamanos As New tamanosEtiqueta()
                    tamanos.Show()
                    Application.DoEvents()
                    tamanos.TextNombre.Text = "Cable"
                    tamanos.TextAncho.Text = "30"
                    tamanos.TextAlto.Text = "15"
                    Pulsar(tamanos.BtnAgregar)
                    ' The size is saved before the dpi combo changes. Index 1 selects the 300 ppp
                    ' that the printed output is checked against.
                    tamanos.ComboPpp.SelectedIndex = 1
                End Using
                Assert.Equal("30x15", Entorno.Valor("SELECT CONCAT(ancho_mm, 'x', alto_mm) FROM etiqueta_tipo WHERE nombre = 'Cable' AND activo = 1"))
                ' Cargar reloads the label settings so the new size and dpi take effect. The
                ' printer name is assigned afterwards so the reload cannot overwrite it.
                EtiquetaInventario.Cargar()
                EtiquetaInventario.Impresora = impresora

                ' The article is placed in the new vehicle location, so printing runs on an
                ' article stored inside the place just created.
                Datos.Ejecutar("INSERT INTO inventarios (codigo, descripcion, ubicacion_id, activo) VALUES ('INV-00077', 'Bobina UTP', @u, 1)",
                               Datos.Parametros("@u", Entorno.Valor("SELECT id FROM vista_inventario_ubicacion WHERE ruta = 'Bodega / Camioneta 2'")))

                ventana.ConsultaToolStripMenuItem.PerformClick()
                Using consulta = ventana.MdiChildren.OfType(Of ConsultaInventario)().Single()
                    consulta.DataGridView1.ClearSelection()
                    ' The row is found by its code rather than by position, because the grid may
                    ' hold other articles.
                    consulta.DataGridView1.Rows.Cast(Of DataGridViewRow)().First(Function(f) Convert.ToString(f.Cells("codigo").Value) = "INV-00077").Selected = True
                    ' PanelEtiquetas holds buttons whose text is "Imprimir " followed by a size
                    ' name. Clicking "Imprimir Cable" prints the selected row at 30 x 15 mm.
                    Pulsar(consulta.PanelEtiquetas.Controls.Cast(Of Button)().First(Function(b) b.Text = "Imprimir Cable"))
                End Using
                Assert.DoesNotContain("No se pud", avisos.Todo)
            End Using

            ' Single fails the test if no file or more than one file matches this run's printer
            ' name.
            Dim prn = Directory.GetFiles(carpeta, "*" & impresora & ".prn").Single()
            Dim zpl = File.ReadAllText(prn)
            ' 30 x 15 mm a 300 ppp: 354 x 177 puntos; sólo cabe el código debajo del QR.
            Assert.Contains("^PW354", zpl)
            ' In ZPL, ^PW is the print width and ^LL the label length, both in dots. 30 / 25.4 ×
            ' 300 ≈ 354.3 and 15 / 25.4 × 300 ≈ 177.2, which become 354 and 177.
            Assert.Contains("^LL177", zpl)
            ' The label must contain the article's link from LigaDe, and also the plain code as
            ' its own ^FD…^FS text field.
            Assert.Contains(EtiquetaInventario.LigaDe("INV-00077"), zpl)
            Assert.Contains("^FDINV-00077^FS", zpl)
            ' Printing must also stamp etiqueta_impresa on the article row.
            Assert.NotNull(Entorno.Valor("SELECT etiqueta_impresa FROM inventarios WHERE codigo = 'INV-00077'"))
        Finally
            ' Finally restores the dpi, clears the printer and persists both with Guardar, so a
            ' failed assertion cannot leave changed label settings for later tests.
            EtiquetaInventario.PuntosPorPulgada = pppAntes
            EtiquetaInventario.Impresora = ""
            EtiquetaInventario.Guardar()
        End Try
    End Sub

    <Fact>
    Public Sub TamanosDeEtiquetaRechazaMedidasImposiblesYNoSeQuedaSinNinguno()
        Entrar()
        Using avisos As New Avisos(), tamanos As New tamanosEtiqueta()
            tamanos.Show()
            Application.DoEvents()
            ' Each tuple is a name, a width and a height, and all four must be refused: 105 mm is
            ' wider than the 104 mm limit, 9 mm wide and 7 mm high are too small, and "51 x 25 mm"
            ' repeats the name of the existing size.
            For Each medida In {("Ancha", "105", "25"), ("Chica", "9", "25"), ("Baja", "30", "7"), ("51 x 25 mm", "51", "25")}
                tamanos.TextNombre.Text = medida.Item1
                tamanos.TextAncho.Text = medida.Item2
                tamanos.TextAlto.Text = medida.Item3
                Pulsar(tamanos.BtnAgregar)
            Next
            Assert.Contains("104 mm", avisos.Todo)
            Assert.Contains("demasiado chica", avisos.Todo)
            Assert.Contains("Ya hay un tamaño que se llama ""51 x 25 mm""", avisos.Todo)
            ' Only the single size already in the fresh database remains, so none of the four
            ' attempts inserted a row.
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM etiqueta_tipo")))

            ' 104 mm de ancho sí entra.
            tamanos.TextNombre.Text = "Ancha"
            ' 104 mm wide is accepted at the limit, and 8 mm high passes where 7 mm failed.
            tamanos.TextAncho.Text = "104"
            tamanos.TextAlto.Text = "8"
            Pulsar(tamanos.BtnAgregar)
            Assert.Equal(2, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM etiqueta_tipo WHERE activo = 1")))

            ' Se retiran las dos: la última se queda.
            For i = 1 To 2
                ' Row 0 is targeted on both passes. Setting CurrentCell is what tells the form
                ' which size to retire.
                tamanos.Lista.CurrentCell = tamanos.Lista.Rows(0).Cells("Para qué es")
                Pulsar(tamanos.BtnRetirar)
            Next
            ' The second attempt must be refused because it would leave no active size.
            Assert.Contains("Es el único tamaño que queda", avisos.Todo)
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM etiqueta_tipo WHERE activo = 1")))
        End Using
    End Sub

    ' ---------------------------------------------------------------- Comunidades y rutas

    <Fact>
    Public Sub ComunidadAltaCambioYBaja()
        Entrar()
        Using avisos As New Avisos(DialogResult.Yes)
            Dim ventana = VentanaPrincipal()
            ventana.AltaComunidadesToolStripMenuItem.PerformClick()
            Dim forma = ventana.MdiChildren.OfType(Of altaComunidades)().Single()
            Campo(Of TextBox)(forma, "txtDescripcion").Text = "San Pedro"
            Pulsar(Campo(Of Button)(forma, "btnGuardar"))
            ' Estatus 1 marks the community as active. The end of the test expects 0 after the
            ' deactivation.
            Dim id = Convert.ToInt32(Entorno.Valor("SELECT id FROM comunidad WHERE descripcion = 'San Pedro' AND estatus = 1"))
            ' Guardada, la pantalla queda lista para otra comunidad nueva, sin cargar la primera de la lista.
            Assert.True(Campo(Of Button)(forma, "btnGuardar").Enabled)
            ' After saving, the form stays ready for a new community instead of loading the first
            ' row of the list.
            Assert.Equal("", Campo(Of TextBox)(forma, "txtDescripcion").Text)

            Dim rejilla = Campo(Of DataGridView)(forma, "dgvComunidades")
            ' Moving the current cell to this community's row is what makes Modificar act on its
            ' id.
            rejilla.CurrentCell = rejilla.Rows.Cast(Of DataGridViewRow)().First(Function(f) Convert.ToInt32(f.Cells("id").Value) = id).Cells("descripcion")
            Campo(Of TextBox)(forma, "txtDescripcion").Text = "San Pedro Norte"
            Pulsar(Campo(Of Button)(forma, "btnModificar"))
            Assert.Equal("San Pedro Norte", Entorno.Valor("SELECT descripcion FROM comunidad WHERE id = @id", "@id", id))

            ' Con un cliente operando no se inactiva; dado de baja el cliente, sí.
            Datos.Ejecutar("INSERT INTO cliente (nombre, id_comunidad, estatus) VALUES ('Rosa Pérez', @c, 1)", Datos.Parametros("@c", id))
            ' The row is reselected before each toggle so the button acts on this community.
            Seleccionar(rejilla, id)
            Pulsar(Campo(Of Button)(forma, "btnEstatus"))
            Assert.Contains("tiene 1 cliente(s) operando", avisos.Todo)
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT estatus FROM comunidad WHERE id = @id", "@id", id)))

            ' With its only client set to estatus 0, the same toggle now deactivates the
            ' community.
            Datos.Ejecutar("UPDATE cliente SET estatus = 0 WHERE id_comunidad = @c", Datos.Parametros("@c", id))
            Seleccionar(rejilla, id)
            Pulsar(Campo(Of Button)(forma, "btnEstatus"))
            Assert.Equal(0, Convert.ToInt32(Entorno.Valor("SELECT estatus FROM comunidad WHERE id = @id", "@id", id)))
            ' No message containing "Error" may appear during the whole sequence.
            Assert.DoesNotContain("Error", avisos.Todo)
            forma.Close()
        End Using
    End Sub

    <Fact>
    Public Sub RutasDeComunidadesAvisaYAbreEquipos()
        Entrar()
        Using avisos As New Avisos(DialogResult.Yes)
            Dim mdi = VentanaPrincipal()
            ' Messages raised while opening the main window are dropped, so the assertion only
            ' sees what the menu item produces.
            avisos.Textos.Clear()
            mdi.AltaRutasComunidadesToolStripMenuItem.PerformClick()
            ' The routes menu item only shows this notice, then opens the equipos window.
            Assert.Contains("Las rutas de comunidad se retiraron", avisos.Todo)
            Dim abierta = mdi.MdiChildren.OfType(Of equipos)().SingleOrDefault()
            Assert.True(abierta IsNot Nothing AndAlso abierta.Created, avisos.Todo)
            abierta.Close()
        End Using
    End Sub

    ' ---------------------------------------------------------------- Planes de servicio

    <Fact>
    Public Sub PlanNuevoRevisionPorTarifaYBajaDeUnPlanEnUso()
        Entrar()
        ' The client charges 650 with speeds 4M and 12M and has no plan. This matches the plan
        ' created below, so the review lists the client.
        Datos.Ejecutar("INSERT INTO cliente (nombre, estatus, cantidad, velocidad_subida, velocidad_bajada) VALUES ('Luis Gómez', 1, 650, '4M', '12M')")
        Using avisos As New Avisos(DialogResult.Yes)
            Dim ventana = VentanaPrincipal()
            ventana.PlanesToolStripMenuItem.PerformClick()
            Dim forma = ventana.MdiChildren.OfType(Of planes)().Single()
            Dim estado = Campo(Of Label)(forma, "lblEstado")
            Pulsar(Boton(forma, "Nuevo"))
            Campo(Of TextBox)(forma, "txtNombre").Text = "Plus"
            Campo(Of TextBox)(forma, "txtTarifa").Text = "650"
            Campo(Of TextBox)(forma, "txtSubida").Text = "4M"
            ' "12 Mb" is not in the accepted speed format, so Guardar must refuse with a status
            ' message and write no row.
            Campo(Of TextBox)(forma, "txtBajada").Text = "12 Mb"
            Pulsar(Boton(forma, "Guardar"))
            Assert.Contains("formato RouterOS", estado.Text)
            Assert.Null(Entorno.Valor("SELECT id FROM plan_servicio WHERE nombre = 'Plus'"))

            ' With "12M" the same data saves.
            Campo(Of TextBox)(forma, "txtBajada").Text = "12M"
            Pulsar(Boton(forma, "Guardar"))
            Assert.Equal("Plan guardado.", estado.Text)
            Dim plan = Convert.ToInt32(Entorno.Valor("SELECT id FROM plan_servicio WHERE nombre = 'Plus' AND tarifa = 650 AND velocidad_subida = '4M' AND velocidad_bajada = '12M' AND activo = 1"))

            ' Revisión: el cliente cobra lo del plan pero no lo tiene; se le asigna por tarifa.
            Dim fuera = Campo(Of DataGridView)(forma, "dgvFuera")
            ' dgvFuera lists clients whose plan does not match. Its estado column says this client
            ' has no plan assigned.
            Assert.Equal("Sin plan asignado", Convert.ToString(fuera.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Convert.ToString(f.Cells("nombre").Value) = "Luis Gómez").Cells("estado").Value))
            ' The button assigns plans by matching each client's cantidad to a plan's tarifa: 650
            ' matches the new plan, whose id is checked next.
            Pulsar(Boton(forma, "Asignar plan por tarifa"))
            Assert.Equal(CStr(plan), Convert.ToString(Entorno.Valor("SELECT plan_id FROM cliente WHERE nombre = 'Luis Gómez'")))

            ' Un plan con clientes no se borra: se desactiva.
            Dim rejilla = Campo(Of DataGridView)(forma, "dgvPlanes")
            rejilla.CurrentCell = rejilla.Rows.Cast(Of DataGridViewRow)().First(Function(f) Convert.ToInt32(f.Cells("id").Value) = plan).Cells("nombre")
            ' The plan is now used by a client, so Eliminar deactivates it instead of deleting it.
            Pulsar(Boton(forma, "Eliminar"))
            Assert.Contains("se desactivó", estado.Text)
            Assert.Equal(0, Convert.ToInt32(Entorno.Valor("SELECT activo FROM plan_servicio WHERE id = @id", "@id", plan)))
            forma.Close()
        End Using
    End Sub

    ' ---------------------------------------------------------------- Tipos de reporte

    <Fact>
    Public Sub TipoDeReporteAltaYRetiro()
        Entrar()
        ' A type with a clave counts as a system type. Types added in the form get a NULL clave,
        ' as the lookup below checks.
        Datos.Ejecutar("INSERT INTO reporte_tipo (clave, descripcion, orden) VALUES ('VISITA', 'Visita técnica', 20)")
        Using avisos As New Avisos(DialogResult.Yes)
            Dim ventana = VentanaPrincipal()
            ventana.TiposReporteToolStripMenuItem.PerformClick()
            Dim forma = ventana.MdiChildren.OfType(Of tiposReporte)().Single()
            Campo(Of TextBox)(forma, "txtDescripcion").Text = "Cambio de domicilio"
            Campo(Of TextBox)(forma, "txtOrden").Text = "50"
            Campo(Of TextBox)(forma, "txtNotas").Text = "El cliente se muda"
            Pulsar(Boton(forma, "Guardar"))
            Assert.Equal("Tipo agregado.", Campo(Of Label)(forma, "lblEstado").Text)
            Dim nuevo = Convert.ToInt32(Entorno.Valor("SELECT id FROM reporte_tipo WHERE clave IS NULL AND descripcion = 'Cambio de domicilio' AND orden = 50 AND activo = 1"))

            ' Uno dado de alta aquí y sin uso se borra; uno del sistema sólo se desactiva.
            Dim rejilla = Campo(Of DataGridView)(forma, "dgvTipos")
            ' The new type has no clave and no use, so Eliminar must remove the row entirely.
            Seleccionar(rejilla, nuevo)
            Pulsar(Campo(Of Button)(forma, "btnEliminar"))
            Assert.Null(Entorno.Valor("SELECT id FROM reporte_tipo WHERE id = @id", "@id", nuevo))

            Dim visita = Convert.ToInt32(Entorno.Valor("SELECT id FROM reporte_tipo WHERE clave = 'VISITA'"))
            ' VISITA has a clave, so the same button only sets activo to 0 and the status label
            ' names it a system type.
            Seleccionar(rejilla, visita)
            Pulsar(Campo(Of Button)(forma, "btnEliminar"))
            Assert.Equal(0, Convert.ToInt32(Entorno.Valor("SELECT activo FROM reporte_tipo WHERE id = @id", "@id", visita)))
            Assert.Contains("tipo del sistema", Campo(Of Label)(forma, "lblEstado").Text)
            forma.Close()
        End Using
    End Sub

    ' ---------------------------------------------------------------- Ayudas

    ''' <summary>Base nueva y la sesión de admin como la deja el login (catálogo de formularios y permisos).</summary>
    Private Shared Sub Entrar()
        ' A fresh database first, then the permissions the login would load, then the web
        ' credentials kept in Sesion.
        Entorno.BaseNueva()
        Entorno.PermisosDelLogin()
        Sesion.UsuarioWeb = "admin"
        Sesion.ClaveWeb = "admin"
    End Sub

    ''' <summary>Los pasos de esquema que MDIParent1 aplica al arrancar (entre ellos InventarioEsquema).</summary>
    Private Shared Sub AplicarEsquemaDeInicio()
        ' A connection of its own is opened just to run the pending migrations, and it is closed
        ' when the Using block ends.
        Using cn = Datos.AbrirConexion()
            MigracionesBD.AplicarPendientes(cn, Nothing)
        End Using
    End Sub

    Private Shared Function Lugar(combo As ComboBox, ruta As String) As UbicacionInventario
        ' First throws when no item has that path, so a missing location fails the test at this
        ' point.
        Return combo.Items.OfType(Of UbicacionInventario)().First(Function(u) u.Ruta = ruta)
    End Function

    ''' <summary>
    ''' Depth-first search of nested containers for a Button with exactly this text. It returns
    ''' Nothing when none matches.
    ''' </summary>
    Private Shared Function Boton(raiz As Control, texto As String) As Button
        For Each c As Control In raiz.Controls
            If TypeOf c Is Button AndAlso c.Text = texto Then Return DirectCast(c, Button)
            Dim hallado = Boton(c, texto)
            If hallado IsNot Nothing Then Return hallado
        Next
        Return Nothing
    End Function

    ''' <summary>Señala la fila de ese id como lo hace el usuario con un clic.</summary>
    Private Shared Sub Seleccionar(rejilla As DataGridView, id As Integer)
        ' First throws if no row has that id.
        Dim fila = rejilla.Rows.Cast(Of DataGridViewRow)().First(Function(f) Convert.ToInt32(f.Cells("id").Value) = id)
        ' The first visible cell is used because WinForms refuses to make a cell in a hidden
        ' column the current cell. Setting the current cell is what the forms read as the chosen
        ' row.
        rejilla.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        fila.Selected = True
    End Sub

    ''' <summary>
    ''' The rack stand-in reads the database named by WISP_BD when it starts; this starts a copy of
    ''' stubs/rack.py for the test's database on free ports and points ConfigLocal at it.
    ''' </summary>
    Private Shared Function RackDeEstaBase() As RackPropio
        ' SELECT DATABASE() names the database this test's connection uses, so the service reads
        ' the same rows.
        Return New RackPropio(Convert.ToString(Entorno.Valor("SELECT DATABASE()")))
    End Function

    ''' <summary>
    ''' Runs the service as a child process for the length of a Using block and points
    ''' ConfigLocal.Puerto at it, restoring the previous port when disposed.
    ''' </summary>
    Private NotInheritable Class RackPropio
        Implements IDisposable
        Private ReadOnly _proceso As Process
        Private ReadOnly _puertoAntes As Integer

        Public Sub New(base As String)
            ' The script path is resolved four directories above the test output folder.
            Dim rack = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "rack.py"))
            ' Two free ports are taken: one for the service itself and one passed as
            ' LECTOR_PUERTO.
            Dim puerto = PuertoLibre(), lector = PuertoLibre()
            Dim inicio As New ProcessStartInfo("/usr/bin/python3", """" & rack & """") With {.UseShellExecute = False}
            inicio.EnvironmentVariables("RACK_ESCUCHA") = "127.0.0.1"
            inicio.EnvironmentVariables("RACK_PUERTO") = CStr(puerto)
            inicio.EnvironmentVariables("LECTOR_PUERTO") = CStr(lector)
            inicio.EnvironmentVariables("RACK_CARPETA") = Path.Combine(Path.GetTempPath(), "inventario-rack")
            ' The connection details come from Entorno, so the child process opens the same server
            ' and database as the test.
            inicio.EnvironmentVariables("WISP_BD") = base
            inicio.EnvironmentVariables("WISP_BD_HOST") = Entorno.Servidor
            inicio.EnvironmentVariables("WISP_BD_PUERTO") = Entorno.Puerto
            inicio.EnvironmentVariables("WISP_BD_USUARIO") = Entorno.Usuario
            inicio.EnvironmentVariables("WISP_BD_CLAVE") = Entorno.Clave
            _proceso = Process.Start(inicio)
            ' The loop polls the port every 100 ms for up to 10 s. After the deadline the Catch
            ' filter no longer matches, so the connection error ends the constructor.
            Dim limite = DateTime.Now.AddSeconds(10)
            Do
                Try
                    Using c As New TcpClient("127.0.0.1", puerto)
                        Exit Do
                    End Using
                Catch When DateTime.Now < limite
                    Threading.Thread.Sleep(100)
                End Try
            Loop
            ' ConfigLocal is loaded before its port is read, so the value restored on Dispose is
            ' the configured one, not a default.
            ConfigLocal.Cargar()
            _puertoAntes = ConfigLocal.Puerto
            ConfigLocal.Puerto = puerto
        End Sub

        Private Shared Function PuertoLibre() As Integer
            ' Port 0 lets the operating system pick a free loopback port. It is read from the
            ' bound endpoint and then released so the child can bind it.
            Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
            l.Start()
            Dim p = DirectCast(l.LocalEndpoint, Net.IPEndPoint).Port
            l.Stop()
            Return p
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The port is restored first. Kill is only called when the process is still running,
            ' and the process handle is then released.
            ConfigLocal.Puerto = _puertoAntes
            If Not _proceso.HasExited Then _proceso.Kill()
            _proceso.Dispose()
        End Sub
    End Class

End Class
