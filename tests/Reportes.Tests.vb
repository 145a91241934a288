Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports ClosedXML.Excel

''' <summary>
''' Reportes: RepQuejas «Pendientes» -> modReportes (seguimiento y cierre), repPagMes y
''' reportePagosSimple, repCli (llenado y exportación .xlsx), repEquipos (llenado y exportación .xlsx),
''' repDiagnosticos, resumenMensual y repQueCliente -> altaReportes -> modReportes; la regla: un reporte no se cierra sin decir qué se hizo, y una instalación
''' pendiente no se guarda desde modReportes.
''' </summary>
Public Class ReportesTests

    <Fact>
    Public Sub PendientesSeguimientoYCierre()
        ' Entrar has to run before any seeding, because it rebuilds the base and closes what the
        ' startup opened. That leaves the rows below as the only reports and makes Abierta count
        ' only the forms this test opens.
        Entrar()
        Dim cliente = NuevoCliente("LUCIA PENDIENTE", NuevaComunidad("San Blas"))
        Dim visita = TipoDe("VISITA")
        ' Status 0 is an unattended report. Status 2 is finished, and NuevoReporte stamps
        ' fecha_cierre only for that value. The finished one is the control: it must stay out of
        ' «Pendientes» and still be 2 at the end.
        Dim abierto = NuevoReporte(cliente, visita, "No navega", 0)
        Dim cerrado = NuevoReporte(cliente, visita, "Ya resuelto", 2)
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                Dim lista = Abrir(Of RepQuejas)(Ventana.PendientesToolStripMenuItem)
                ' IsNewRow is filtered out so the grid's blank entry row, when it shows, is never
                ' read as a report.
                Dim filas = lista.DataGridView1.Rows.Cast(Of DataGridViewRow)().Where(Function(f) Not f.IsNewRow).ToList()
                ' «Pendientes» muestra el sin atender y no el terminado.
                Assert.Equal({abierto}, filas.Select(Function(f) Convert.ToInt32(f.Cells("No_Reporte").Value)).ToArray())
                ' The current cell points at the same row that the event args carry, so the
                ' handler lands on this report whichever of the two it reads.
                lista.DataGridView1.CurrentCell = filas(0).Cells("No_Reporte")
                ' The double-click handler is invoked through reflection, and Llamar then pumps
                ' messages so the follow-up form it opens is already an MDI child when Abierta
                ' looks for it.
                Llamar(lista, "DataGridView1_CellContentDoubleClick", lista.DataGridView1,
                       New DataGridViewCellEventArgs(filas(0).Cells("No_Reporte").ColumnIndex, 0))

                ' Seguimiento: escribir algo a un reporte sin atender lo deja en seguimiento.
                Dim seguimiento = Abierta(Of modReportes)()
                ' modReportes shows the report's detalles in RichTextBox1 and the client's name in
                ' TextBox2.
                Assert.Equal("No navega", seguimiento.RichTextBox1.Text)
                Assert.Equal("LUCIA PENDIENTE", seguimiento.TextBox2.Text)
                ' The note has two lines. The assertion below expects pendiente to hold only the
                ' first line, so a save stores just that line as the pending note.
                seguimiento.RichTextBox2.Text = "Falta cambiar el conector" & vbCrLf & "Volver el lunes"
                Pulsar(seguimiento.Button1)
                ' CONCAT_WS joins the columns with '|'. "1|…" means the status moved from 0 to 1
                ' (in follow-up) and the first line was stored.
                Assert.Equal("1|Falta cambiar el conector", Entorno.Valor(
                    "SELECT CONCAT_WS('|', status, pendiente) FROM reporte WHERE id = @r", "@r", abierto))
                ' Exactly one history row records the change to status 1, made by 'admin', the
                ' user that PermisosDelLogin sets up.
                Assert.Equal(1, Numero("SELECT COUNT(*) FROM reporte_seguimiento WHERE reporte_id = @r AND status_nuevo = 1 AND usuario = 'admin'", "@r", abierto))

                ' Cierre, desde la lista otra vez (la que el guardado volvió a abrir).
                Dim otraVez = Abierta(Of RepQuejas)()
                ' Single proves the reopened list holds one report: the one in follow-up. The
                ' finished control report is still hidden.
                Dim fila = otraVez.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Not f.IsNewRow)
                ' The list now labels the report "En seguimiento" instead of listing it as
                ' unattended.
                Assert.Equal("En seguimiento", Convert.ToString(fila.Cells("estado").Value))
                ' The current cell and the event args are again aligned on the same row, here
                ' taken from fila.Index rather than a fixed 0.
                otraVez.DataGridView1.CurrentCell = fila.Cells("No_Reporte")
                ' The same double-click opens modReportes again, this time on a report already in
                ' follow-up.
                Llamar(otraVez, "DataGridView1_CellContentDoubleClick", otraVez.DataGridView1,
                       New DataGridViewCellEventArgs(fila.Cells("No_Reporte").ColumnIndex, fila.Index))
                ' Abierta needs exactly one modReportes, so this also proves the first follow-up
                ' form closed when it saved.
                Dim cierre = Abierta(Of modReportes)()
                ' The combo opens at index 1, matching status 1. Index 2 below is the finished
                ' state.
                Assert.Equal(1, cierre.ComboBox1.SelectedIndex)
                ' Choosing index 2 asks for the close. The text below is the required description
                ' of what was done.
                cierre.ComboBox1.SelectedIndex = 2
                cierre.RichTextBox2.Text = "Se cambió el conector"
                ' Pressing Button1 with status 2 and a description performs the close.
                Pulsar(cierre.Button1)
                ' "2|…|1|1" reads as: status 2, respuesta holds the typed text, fecha_cierre is
                ' set, and pendiente was cleared to NULL. Each comparison renders as 1 when true.
                Assert.Equal("2|Se cambió el conector|1|1", Entorno.Valor(
                    "SELECT CONCAT_WS('|', status, respuesta, fecha_cierre IS NOT NULL, pendiente IS NULL) FROM reporte WHERE id = @r", "@r", abierto))
                ' One history row per save: the follow-up and the close give 2.
                Assert.Equal(2, Numero("SELECT COUNT(*) FROM reporte_seguimiento WHERE reporte_id = @r", "@r", abierto))
                ' The "No se pud" fragment matches any failure message starting with "No se
                ' pudo…", so the check covers every failed save.
                Assert.DoesNotContain("No se pud", avisos.Todo)
                ' The finished control report must still be 2, untouched by the other report's
                ' saves.
                Assert.Equal(2, Numero("SELECT status FROM reporte WHERE id = @r", "@r", cerrado))
            End Using
        Finally
            ' CerrarTodo sits in Finally so that a failed assertion still closes the forms.
            ' Otherwise the next test's Abierta would find duplicates.
            CerrarTodo()
        End Try
    End Sub

    <Fact>
    Public Sub CerrarPideQueSeHizoYLaInstalacionNoSeGuardaAqui()
        ' A fresh base means no reporte_seguimiento rows exist, which the table-wide count below
        ' relies on.
        Entrar()
        Dim cliente = NuevoCliente("RAUL REGLA", NuevaComunidad("Jala"))
        Dim visita = NuevoReporte(cliente, TipoDe("VISITA"), "Lento", 0)
        ' The second report uses the installation type, the one kind that modReportes must not
        ' save.
        Dim instalacion = NuevoReporte(cliente, TipoDe(ReporteTipos.ClaveInstalacion), "Instalar antena", 0)
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                ' Terminado sin respuesta: se rechaza y nada cambia.
                Dim pantalla = Seguimiento(visita)
                ' Index 2 asks to finish the report while the description is only spaces, so
                ' whitespace counts as empty.
                pantalla.ComboBox1.SelectedIndex = 2
                pantalla.RichTextBox2.Text = "   "
                Pulsar(pantalla.Button1)
                Assert.Contains("hay que escribir qué se hizo", avisos.Todo)
                ' "0|0": the status stayed 0 and no close date was written.
                Assert.Equal("0|0", Entorno.Valor("SELECT CONCAT_WS('|', status, fecha_cierre IS NOT NULL) FROM reporte WHERE id = @r", "@r", visita))
                ' The count covers the whole table: no history row at all was written by the
                ' rejected save.
                Assert.Equal(0, Numero("SELECT COUNT(*) FROM reporte_seguimiento"))
                ' The form is closed so that the next Seguimiento call finds a single modReportes.
                pantalla.Close()

                ' Instalación pendiente: el combo queda bloqueado y guardar remite a su cierre.
                Dim otra = Seguimiento(instalacion)
                ' For a pending installation the status combo is disabled, so it cannot be moved
                ' to finished here.
                Assert.False(otra.ComboBox1.Enabled)
                ' The installation's own close button is read from its private field by name and
                ' must be visible.
                Assert.True(Campo(Of Button)(otra, "btnCerrarInstalacion").Visible)
                otra.RichTextBox2.Text = "Ya se instaló"
                ' The save is pressed with a note typed in; the message below is expected to send
                ' the user to "Cerrar instalación" instead.
                Pulsar(otra.Button1)
                Assert.Contains("Cerrar instalación", avisos.Todo)
                ' IFNULL turns a NULL respuesta into '', so "0|" proves the status stayed 0 and
                ' the typed note was not stored.
                Assert.Equal("0|", Entorno.Valor("SELECT CONCAT_WS('|', status, IFNULL(respuesta, '')) FROM reporte WHERE id = @r", "@r", instalacion))
            End Using
        Finally
            CerrarTodo()
        End Try
    End Sub

    <Fact>
    Public Sub PagosPorMesYSimple()
        ' Fresh base before seeding, so the counts below see only these receipts.
        Entrar()
        Dim norte = NuevaComunidad("Norte")
        Dim sur = NuevaComunidad("Sur")
        Dim ana = NuevoCliente("ANA NORTE", norte)
        Dim beto = NuevoCliente("BETO SUR", sur)
        ' estatus 0 marks a client who left. Their receipt below has to be ignored.
        Dim baja = NuevoCliente("CIRO BAJA", norte, estatus:=0)
        ' El mes elegido de entrada es el actual: cuenta el cargo del día 4 del mes anterior.
        Dim mesAnterior = Date.Today.AddMonths(-1)
        Dim cargo = New Date(mesAnterior.Year, mesAnterior.Month, 4)
        ' Ana's charge is paid today and Beto's is unpaid, both against the same charge date.
        Dim pagado = NuevoPago(ana, 350D, cargo, Date.Today)
        ' Beto's unpaid receipt is the one the "Sur" filter must return below.
        Dim sinPagar = NuevoPago(beto, 400D, cargo, Nothing)
        NuevoPago(baja, 999D, cargo, Nothing)                 ' cliente de baja: no cuenta
        NuevoPago(ana, 888D, cargo.AddMonths(-1), Nothing)    ' otro mes: no cuenta
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                ' The monthly payments report opens from its menu item and fills itself on load.
                Dim porMes = Abrir(Of repPagMes)(Ventana.ReportePagosToolStripMenuItem)
                ' Only Ana's and Beto's receipts qualify, giving 2. The total is 350 + 400 = 750,
                ' formatted as currency in the current culture.
                Assert.Equal("2", porMes.TextBox1.Text)
                Assert.Equal(750D.ToString("C2"), porMes.TextBox2.Text)
                ' ComboBox3 filters by community; "Sur" leaves only Beto's unpaid receipt.
                porMes.ComboBox3.SelectedItem = "Sur"
                Assert.Equal({sinPagar}, Recibos(porMes.DataGridView1))
                ' Index 0 clears the community filter, and ComboBox4 then keeps only paid
                ' receipts, so only Ana's remains.
                porMes.ComboBox3.SelectedIndex = 0
                porMes.ComboBox4.SelectedItem = "Pagados"
                Assert.Equal({pagado}, Recibos(porMes.DataGridView1))
                ' Cancelar el recibo pagado lo deja sin pagar.
                porMes.DataGridView1.Rows(0).Selected = True
                Pulsar(porMes.Button2)
                ' Cancelling clears fecha_pago, so the receipt counts as unpaid again.
                Assert.True(IsDBNull(Entorno.Valor("SELECT fecha_pago FROM pagos WHERE id = @id", "@id", pagado)))
                ' The grid is reloaded after the cancel, so under "Pagados" it is now empty.
                Assert.Empty(Recibos(porMes.DataGridView1))

                ' The simple report opens after the cancel and still counts the same 2 receipts of
                ' the month.
                Dim simple = Abrir(Of reportePagosSimple)(Ventana.ReportePagosSimpleToolStripMenuItem)
                Assert.Equal("2", simple.TextBox1.Text)
                ' The cancelled receipt now sits with Beto's under "No pagados". Both sides are
                ' sorted because the grid's order is not what is tested.
                simple.ComboBox4.SelectedItem = "No pagados"
                Assert.Equal({pagado, sinPagar}.OrderBy(Function(x) x).ToArray(), Recibos(simple.DataGridView1).OrderBy(Function(x) x).ToArray())
                ' Restricting to "Norte" drops Beto's receipt, and the other Norte client's
                ' receipt still does not count.
                simple.ComboBox3.SelectedItem = "Norte"
                Assert.Equal({pagado}, Recibos(simple.DataGridView1))
                ' No message containing "Error" may appear while filtering or cancelling.
                Assert.DoesNotContain("Error", avisos.Todo)
            End Using
        Finally
            ' Closes the forms even if an assertion fails.
            CerrarTodo()
        End Try
    End Sub

    <Fact>
    Public Sub ReporteClientesYSuExcel()
        ' Fresh base, so the three clients below are the only ones listed.
        Entrar()
        Dim norte = NuevaComunidad("Norte")
        NuevoCliente("ANA ACTIVA", norte)
        NuevoCliente("BETO SUR", NuevaComunidad("Sur"))
        ' CIRO is inactive. He must appear only under the "Inactivos" filter.
        NuevoCliente("CIRO BAJA", norte, estatus:=0)
        ' A new folder per run keeps the Clientes_*.xlsx search below from matching files left by
        ' earlier runs.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "reportes-repcli-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        ' The working directory is process-wide, so it is saved here and restored in Finally.
        Dim antes = Environment.CurrentDirectory
        Try
            Using avisos As New Avisos()
                Dim reporte = Abrir(Of repCli)(Ventana.ReporteClientesToolStripMenuItem)
                ' The default filter lists active clients of every community: Ana and Beto,
                ' without the inactive Ciro.
                Assert.Equal({"ANA ACTIVA", "BETO SUR"}, Nombres(reporte.DataGridView1, "Nombre"))
                ' ComboBox2 filters by community; with "Norte" only Ana stays.
                reporte.ComboBox2.SelectedItem = "Norte"
                Assert.Equal({"ANA ACTIVA"}, Nombres(reporte.DataGridView1, "Nombre"))
                ' ComboBox1 filters by status. With "Norte" still selected, "Inactivos" yields
                ' only Ciro.
                reporte.ComboBox1.SelectedItem = "Inactivos"
                Assert.Equal({"CIRO BAJA"}, Nombres(reporte.DataGridView1, "Nombre"))
                ' Back to "Activos", so the export below holds only Ana under "Norte".
                reporte.ComboBox1.SelectedItem = "Activos"

                ' El libro se guarda en la carpeta de trabajo (Clientes_<fecha>.xlsx).
                Environment.CurrentDirectory = carpeta
                ' The export button is read from its private field by name.
                Pulsar(Campo(Of Button)(reporte, "_Button2"))
                ' Single requires exactly one exported workbook in the folder.
                Dim archivo = Directory.GetFiles(carpeta, "Clientes_*.xlsx").Single()
                Using libro As New XLWorkbook(archivo)
                    Dim hoja = libro.Worksheet("Clientes")
                    ' Row 1 holds headers, and column 2 is the name.
                    Assert.Equal("Nombre", hoja.Cell(1, 2).GetString())
                    Assert.Equal("ANA ACTIVA", hoja.Cell(2, 2).GetString())
                    ' Column 8 carries the community.
                    Assert.Equal("Norte", hoja.Cell(2, 8).GetString())
                    ' An empty row 3 proves the sheet holds only the filtered view, one client.
                    Assert.True(hoja.Cell(3, 2).IsEmpty())
                End Using
            End Using
        Finally
            ' The directory is restored before the folder is deleted, because a folder that is the
            ' current directory generally cannot be removed.
            Environment.CurrentDirectory = antes
            CerrarTodo()
            ' The whole temporary folder is removed, exported workbook included.
            Directory.Delete(carpeta, True)
        End Try
    End Sub

    <Fact>
    Public Sub ClientesYEquiposYSuExcel()
        ' Fresh base, so only these three clients are listed.
        Entrar()
        Dim norte = NuevaComunidad("Norte")
        ' Only Ana has a MAC and IP, which the "Sin MAC" filter relies on.
        Dim ana = NuevoCliente("ANA AL CORRIENTE", norte, mac:="AA:BB:CC:00:00:01", ip:="127.0.0.20")
        Dim beto = NuevoCliente("BETO DEUDOR", norte)
        NuevoCliente("CIRO BAJA", norte, estatus:=0)
        ' Beto debe dos cargos vencidos antes del cargo de este mes.
        Dim vencido = CorteAdeudo.FechaCargoDelMes(Date.Today).AddMonths(-1)
        ' Beto's first overdue charge, unpaid.
        NuevoPago(beto, 300D, vencido, Nothing)
        ' Beto's second overdue charge, also unpaid, one month earlier.
        NuevoPago(beto, 300D, vencido.AddMonths(-1), Nothing)
        ' A unique path under the temp folder, handed to the save dialog through GuardarComo.
        Dim ruta = Path.Combine(Path.GetTempPath(), "reportes-equipos-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Try
            ' The export is expected to end up at this path, as the status label check confirms.
            Using ventanas As New Ventanas(GuardarComo(ruta))
                Dim reporte = Abrir(Of repEquipos)(Ventana.ReporteEquiposToolStripMenuItem)
                Dim rejilla = Campo(Of DataGridView)(reporte, "dgv")
                ' The expected order puts the debtor before the client who is up to date. Ciro,
                ' being inactive, is left out.
                Assert.Equal({"BETO DEUDOR", "ANA AL CORRIENTE"}, Nombres(rejilla, "Cliente"))
                Assert.Equal("Debe 2 meses", Convert.ToString(rejilla.Rows(0).Cells("Situacion").Value))
                ' Two unpaid charges of 300 give 600.
                Assert.Equal(600D, Convert.ToDecimal(rejilla.Rows(0).Cells("Adeudo").Value))
                ' Only the start is checked: 2 listed clients, 1 with late payments.
                Assert.StartsWith("2 cliente(s) · 1 con pagos atrasados", Campo(Of Label)(reporte, "lblResumen").Text)
                ' "Sin MAC" keeps clients with no MAC, which leaves only Beto.
                Campo(Of ComboBox)(reporte, "cboFalta").SelectedItem = "Sin MAC"
                Assert.Equal({"BETO DEUDOR"}, Nombres(rejilla, "Cliente"))
                ' Index 0 removes the filter so the export covers both clients.
                Campo(Of ComboBox)(reporte, "cboFalta").SelectedIndex = 0

                ' The export button is located by its text, since no field name is used for it.
                Pulsar(reporte.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Exportar a Excel"))
                ' The status label fills only once the export finishes, which may be after Pulsar
                ' returns. Esperar pumps messages until it has text or 10 seconds pass.
                Esperar(Function() Campo(Of Label)(reporte, "lblEstado").Text <> "")
                Assert.Equal("Exportado a " & ruta, Campo(Of Label)(reporte, "lblEstado").Text)
                ' Any failure gathered by Ventanas during the export makes this assertion fail.
                Assert.Empty(ventanas.Fallas)
                Using libro As New XLWorkbook(ruta)
                    Dim hoja = libro.Worksheet("Clientes y equipos")
                    Assert.Equal("Cliente", hoja.Cell(1, 2).GetString())
                    Assert.Equal("BETO DEUDOR", hoja.Cell(2, 2).GetString())
                    Assert.Equal("ANA AL CORRIENTE", hoja.Cell(3, 2).GetString())
                    ' Rows 2 and 3 hold the two clients in the grid's order, and row 4 is empty.
                    Assert.True(hoja.Cell(4, 2).IsEmpty())
                End Using
            End Using
        Finally
            CerrarTodo()
            ' The file is deleted only if it was written, so a failed export does not throw here.
            If File.Exists(ruta) Then File.Delete(ruta)
        End Try
    End Sub

    <Fact>
    Public Sub ReincidenciaDeFallas()
        ' Fresh base, so only the diagnostics below are counted.
        Entrar()
        Dim norte = NuevaComunidad("Norte")
        Dim ana = NuevoCliente("ANA FALLAS", norte)
        Dim beto = NuevoCliente("BETO BIEN", norte)
        Datos.Ejecutar("INSERT INTO comunidad_dispositivo (comunidad_id, rol, nombre, ip, activo, auditoria)
                        VALUES (@c, 'emisor_oficina', 'Emisor Norte', '127.0.0.9', 1, 'enlace')", Datos.Parametros("@c", norte))
        ' Ana has a failure 5 days ago and a success 2 days ago: 2 checks, 1 failure, 50%.
        Dim d1 = NuevoDiagnostico(ana, norte, Date.Now.AddDays(-5), "FALLA")
        Dim d2 = NuevoDiagnostico(ana, norte, Date.Now.AddDays(-2), "OK")
        ' Beto has a single success. His failure 200 days ago falls outside the period, so he
        ' shows 1 check and 0 failures.
        Dim d3 = NuevoDiagnostico(beto, norte, Date.Now.AddDays(-1), "OK")
        NuevoDiagnostico(beto, norte, Date.Now.AddDays(-200), "FALLA")   ' fuera del periodo
        ' The emitter is probed in d1, d2 and d3, giving 3 probes, and it missed only in d1,
        ' giving 1. Loss is set to 100 there.
        NuevoDetalle(d1, "emisor_oficina", "127.0.0.9", False, Nothing)
        NuevoDetalle(d2, "emisor_oficina", "127.0.0.9", True, 10D)
        ' This detail has the 'cliente' role and another IP, so it does not add a row to the
        ' equipment grid, which keeps one row.
        NuevoDetalle(d2, "cliente", "127.0.0.20", True, 20D)
        NuevoDetalle(d3, "emisor_oficina", "127.0.0.9", True, 30D)
        Try
            ' No Avisos block wraps this report, so any message it raised is not intercepted.
            Dim reporte = Abrir(Of repDiagnosticos)(Ventana.ReporteDiagnosticosToolStripMenuItem)
            Dim clientes = Campo(Of DataGridView)(reporte, "dgvClientes")
            ' Ana is listed first, with the higher failure rate.
            Assert.Equal({"ANA FALLAS", "BETO BIEN"}, Nombres(clientes, "cliente"))
            Assert.Equal("2|1|50", String.Join("|", {"revisiones", "fallas", "porcentaje_falla"}.Select(Function(c) Convert.ToString(clientes.Rows(0).Cells(c).Value))))
            Assert.Equal("1|0", String.Join("|", {"revisiones", "fallas"}.Select(Function(c) Convert.ToString(clientes.Rows(1).Cells(c).Value))))
            Dim comunidades = Campo(Of DataGridView)(reporte, "dgvComunidades")
            ' Norte adds up d1, d2 and d3 (3 checks, 1 failure) across 2 distinct clients. The old
            ' failure stays out.
            Assert.Equal("Norte|3|1|2", String.Join("|", {"comunidad", "revisiones", "fallas", "clientes_revisados"}.Select(Function(c) Convert.ToString(comunidades.Rows(0).Cells(c).Value))))
            Dim equipos = Campo(Of DataGridView)(reporte, "dgvEquipos")
            Assert.Equal(1, equipos.Rows.Count)
            ' One miss out of three probes is labelled "Se monitorea".
            Assert.Equal("Emisor Norte|3|1|Se monitorea", String.Join("|", {"equipo", "veces_probado", "veces_sin_responder", "situacion"}.Select(Function(c) Convert.ToString(equipos.Rows(0).Cells(c).Value))))
            Assert.StartsWith("Del ", Campo(Of Label)(reporte, "lblEstado").Text)
            ' The summary label repeats the counts: 2 clients, 1 with a failure, 1 device.
            Assert.Contains("2 cliente(s) revisado(s), 1 con al menos una falla, 1 equipo(s)", Campo(Of Label)(reporte, "lblEstado").Text)
        Finally
            CerrarTodo()
        End Try
    End Sub

    <Fact>
    Public Sub ResumenMensualDelAnio()
        ' Fresh base, so the yearly summary covers only these rows.
        Entrar()
        Dim ana = NuevoCliente("ANA PAGA", NuevaComunidad("Norte"))
        Dim anio = Date.Today.Year
        ' Grouping follows the payment date: the February and March charges were both paid in
        ' March (2 receipts, 700), and the January one in January.
        NuevoPago(ana, 350D, New Date(anio, 2, 4), New Date(anio, 3, 5))
        NuevoPago(ana, 350D, New Date(anio, 3, 4), New Date(anio, 3, 20))
        NuevoPago(ana, 350D, New Date(anio, 1, 4), New Date(anio, 1, 6))
        ' An unpaid receipt has no payment date, so it falls in no month.
        NuevoPago(ana, 350D, New Date(anio, 4, 4), Nothing)     ' sin pagar: no cuenta
        Datos.Ejecutar("INSERT INTO gastos_concepto (descripcion) VALUES ('Prueba instalaciones')")
        ' MAX(id) right after the insert is the new concept's id. The same is done for the second
        ' concept.
        Dim instalaciones = Numero("SELECT MAX(id) FROM gastos_concepto")
        Datos.Ejecutar("INSERT INTO gastos_concepto (descripcion) VALUES ('Prueba gasolina')")
        Dim gasolina = Numero("SELECT MAX(id) FROM gastos_concepto")
        ' March also gets 800 of other income and 200 + 100 of expenses. Negative amounts are
        ' expenses.
        NuevoMovimiento(instalaciones, 800D, New Date(anio, 3, 10))
        NuevoMovimiento(gasolina, -200D, New Date(anio, 3, 11))
        NuevoMovimiento(gasolina, -100D, New Date(anio, 3, 12))
        Try
            Using avisos As New Avisos()
                ' This menu item is added in code, so it is found by its Tag rather than by a
                ' field.
                Dim resumen = Abrir(Of resumenMensual)(Renglon(Ventana.MenuStrip.Items, "resumenMensual"))
                Dim meses = Campo(Of DataGridView)(resumen, "dgvMeses")
                ' Only months with activity are listed, newest first: March, then January.
                Assert.Equal({"Marzo", "Enero"}, Nombres(meses, "Mes"))
                ' March: 700 + 800 − 300 = 1200 net.
                Assert.Equal("2|700|800|300|1200", String.Join("|", {"Recibos", "Mensualidades", "Otros_ingresos", "Egresos", "Neto"}.Select(
                    Function(c) Convert.ToDecimal(meses.Rows(0).Cells(c).Value).ToString("0"))))
                ' The year's net is 1200 (March) + 350 (January) = 1550, shown as currency without
                ' decimals.
                Assert.Contains("Neto " & 1550D.ToString("C0"), Campo(Of Label)(resumen, "lblEncabezado").Text)
                ' El desglose del mes elegido (marzo, el de arriba), por concepto.
                Dim conceptos = Campo(Of DataGridView)(resumen, "dgvConceptos")
                ' Gasolina sums its two movements to −300 and comes before instalaciones, at 800.
                Assert.Equal({"Prueba gasolina", "Prueba instalaciones"}, Nombres(conceptos, "Concepto"))
                Assert.Equal(-300D, Convert.ToDecimal(conceptos.Rows(0).Cells("Importe").Value))
                Assert.Equal(2, Convert.ToInt32(conceptos.Rows(0).Cells("Movimientos").Value))
                ' An empty message text proves nothing was shown.
                Assert.Equal("", avisos.Todo)
            End Using
        Finally
            CerrarTodo()
        End Try
    End Sub

    <Fact>
    Public Sub ReportesDelClienteAltaYSeguimiento()
        ' Fresh base, so the client lists below hold only these reports.
        Entrar()
        Dim cliente = NuevoCliente("MARTA QUEJA", NuevaComunidad("Sur"))
        Dim otro = NuevoCliente("OTRO CLIENTE", NuevaComunidad("Norte"))
        Dim visita = TipoDe("VISITA")
        ' Marta's old report is already finished, yet her report list still shows it. The other
        ' client's report must not appear.
        Dim viejo = NuevoReporte(cliente, visita, "Queja vieja", 2)
        NuevoReporte(otro, visita, "De otro", 0)
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                ' The New button is what leaves Principal open, where ReportesDelCliente looks for
                ' the client.
                Ventana.NewToolStripButton.PerformClick()
                Dim quejas = ReportesDelCliente(cliente)
                ' repQueCliente shows the client's id in TextBox1.
                Assert.Equal(CStr(cliente), quejas.TextBox1.Text)
                Assert.Equal({viejo}, quejas.DataGridView1.Rows.Cast(Of DataGridViewRow)().Where(Function(f) Not f.IsNewRow).
                                 Select(Function(f) Convert.ToInt32(f.Cells("No_Reporte").Value)).ToArray())
                ' Button1 of the client's report list opens the new-report form.
                Pulsar(quejas.Button1)

                ' Alta del reporte, del tipo visita técnica.
                Dim alta = Abierta(Of altaReportes)()
                ' The new-report form comes filled with the client's name.
                Assert.Equal("MARTA QUEJA", alta.TextBox2.Text)
                ' The type combo is bound by id, so the visit type is chosen through
                ' SelectedValue.
                Campo(Of ComboBox)(alta, "cboTipo").SelectedValue = visita
                alta.RichTextBox1.Text = "Sin señal desde ayer"
                ' Saving the new report writes it as unattended (status 0).
                Pulsar(alta.Button1)
                ' The new report is found by its content, since the form does not expose its id.
                Dim nuevo = Numero("SELECT id FROM reporte WHERE cliente_id = @c AND tipo_id = @t AND status = 0 AND detalles = 'Sin señal desde ayer'",
                                   "@c", cliente, "@t", visita)

                ' De vuelta en sus reportes, doble clic al nuevo: el seguimiento.
                Dim otraVez = ReportesDelCliente(cliente)
                Dim fila = otraVez.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Convert.ToInt32(f.Cells("No_Reporte").Value) = nuevo)
                ' Column 0 is both the current cell and the event's column, so the handler sees
                ' this row either way.
                otraVez.DataGridView1.CurrentCell = fila.Cells(0)
                Llamar(otraVez, "DataGridView1_CellContentDoubleClick", otraVez.DataGridView1, New DataGridViewCellEventArgs(0, fila.Index))
                Dim seguimiento = Abierta(Of modReportes)()
                ' The follow-up form shows the detalles just saved.
                Assert.Equal("Sin señal desde ayer", seguimiento.RichTextBox1.Text)
                seguimiento.RichTextBox2.Text = "Se reorientó la antena"
                ' Saving a note on a status-0 report moves it to status 1.
                Pulsar(seguimiento.Button1)
                ' This time the typed note is checked in respuesta.
                Assert.Equal("1|Se reorientó la antena", Entorno.Valor("SELECT CONCAT_WS('|', status, respuesta) FROM reporte WHERE id = @r", "@r", nuevo))
                ' The history row carries the report's client id.
                Assert.Equal(cliente, Numero("SELECT cliente_id FROM reporte_seguimiento WHERE reporte_id = @r", "@r", nuevo))
                Assert.DoesNotContain("No se pud", avisos.Todo)
            End Using
        Finally
            ' Also closes Principal and the client's report forms.
            CerrarTodo()
        End Try
    End Sub

#Region "Ayudas"

    ''' <summary>Base nueva, la sesión de admin como la deja el login y MDIParent1 a la vista: sus hijas,
    ''' sin mostrarla, no se cargan en Mono. Su Load (el arranque) corre aquí, antes de los datos.</summary>
    Private Shared Sub Entrar()
        ' Must precede any seeding: the test rows are written into the new base.
        Entorno.BaseNueva()
        Entorno.PermisosDelLogin()
        Dim mdi = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        ' The parent form is shown only once per process. Later calls reuse the visible instance.
        If Not mdi.Visible Then
            ' Avisos answers Yes to whatever the startup asks, so Show does not block on a prompt.
            Using avisos As New Avisos(DialogResult.Yes)
                mdi.Show()
                ' Pumping messages lets the Load handler finish before the data is seeded.
                Application.DoEvents()
            End Using
        End If
        ' Lo que el arranque dejó abierto (el monitor y su timer) se cierra.
        For Each hijo In mdi.MdiChildren.ToList()
            hijo.Close()
        Next
    End Sub

    ''' <summary>
    ''' The parameters are name/value pairs passed straight to Entorno.Valor. The scalar is
    ''' converted to Integer.
    ''' </summary>
    Private Shared Function Numero(sql As String, ParamArray parametros() As Object) As Integer
        Return Convert.ToInt32(Entorno.Valor(sql, parametros))
    End Function

    Private Shared Function NuevaComunidad(nombre As String) As Integer
        ' Every community is created active, with estatus 1.
        Datos.Ejecutar("INSERT INTO comunidad (descripcion, estatus) VALUES (@d, 1)", Datos.Parametros("@d", nombre))
        ' Each helper takes MAX(id) right after its single insert, so it returns the row it just
        ' wrote.
        Return Numero("SELECT MAX(id) FROM comunidad")
    End Function

    Private Shared Function NuevoCliente(nombre As String, comunidad As Integer, Optional estatus As Integer = 1,
                                         Optional mac As String = Nothing, Optional ip As String = Nothing) As Integer
        ' Amount 350, client type 1 and today's date are fixed. A missing MAC or IP is stored as
        ' NULL.
        Datos.Ejecutar("INSERT INTO cliente (nombre, estatus, cantidad, id_tiposcliente, id_comunidad, fecha_alta, mac, ip)
                        VALUES (@nombre, @estatus, 350, 1, @comunidad, CURDATE(), @mac, @ip)",
                       Datos.Parametros("@nombre", nombre, "@estatus", estatus, "@comunidad", comunidad,
                                        "@mac", If(mac, DBNull.Value), "@ip", If(ip, DBNull.Value)))
        Return Numero("SELECT MAX(id) FROM cliente")
    End Function

    Private Shared Function NuevoPago(cliente As Integer, cantidad As Decimal, cargo As Date, pago As Date?) As Integer
        ' A payment date also sets forma_pago to 1. Without one, both stay NULL and the receipt is
        ' unpaid.
        Datos.Ejecutar("INSERT INTO pagos (cliente_id, fecha_cargo, cantidad, fecha_pago, forma_pago) VALUES (@c, @cargo, @cantidad, @pago, @forma)",
                       Datos.Parametros("@c", cliente, "@cargo", cargo, "@cantidad", cantidad,
                                        "@pago", If(pago.HasValue, CType(pago.Value, Object), DBNull.Value),
                                        "@forma", If(pago.HasValue, CType(1, Object), DBNull.Value)))
        Return Numero("SELECT MAX(id) FROM pagos")
    End Function

    Private Shared Sub NuevoMovimiento(concepto As Integer, cantidad As Decimal, fecha As Date)
        ' The amount's sign tells income from expense. All movements share the name 'Prueba'.
        Datos.Ejecutar("INSERT INTO entradassalidas (concepto_id, cantidad, fecha, nombre) VALUES (@c, @cantidad, @fecha, 'Prueba')",
                       Datos.Parametros("@c", concepto, "@cantidad", cantidad, "@fecha", fecha))
    End Sub

    ''' <summary>El id del tipo de reporte de esa clave (el catálogo se siembra al pedirlo).</summary>
    Private Shared Function TipoDe(clave As String) As Integer
        ' DataTable.Select filters the type catalog by key. Indexing (0) throws if no type has
        ' that key.
        Return Convert.ToInt32(ReporteTipos.Obtener().Select("clave = '" & clave & "'")(0)("id"))
    End Function

    Private Shared Function NuevoReporte(cliente As Integer, tipo As Integer, detalles As String, status As Integer) As Integer
        ' fecha_alta is one day back. fecha_cierre is set only when the status is 2, mirroring a
        ' closed report.
        Datos.Ejecutar("INSERT INTO reporte (cliente_id, tipo_id, detalles, status, fecha_alta, fecha_cierre)
                        VALUES (@c, @t, @d, @s, NOW() - INTERVAL 1 DAY, IF(@s = 2, NOW(), NULL))",
                       Datos.Parametros("@c", cliente, "@t", tipo, "@d", detalles, "@s", status))
        Return Numero("SELECT MAX(id) FROM reporte")
    End Function

    Private Shared Function NuevoDiagnostico(cliente As Integer, comunidad As Integer, fecha As Date, resultado As String) As Integer
        Datos.Ejecutar("INSERT INTO diagnostico_red (fecha, comunidad_id, cliente_id, usuario, resultado) VALUES (@f, @com, @c, 'admin', @r)",
                       Datos.Parametros("@f", fecha, "@com", comunidad, "@c", cliente, "@r", resultado))
        Return Numero("SELECT MAX(id) FROM diagnostico_red")
    End Function

    Private Shared Sub NuevoDetalle(diagnostico As Integer, rol As String, ip As String, respondio As Boolean, latencia As Decimal?)
        ' The role doubles as the name. No response means 100% loss, and a missing latency becomes
        ' NULL.
        Datos.Ejecutar("INSERT INTO diagnostico_detalle (diagnostico_id, rol, nombre, ip, respondio, perdida, latencia_ms)
                        VALUES (@d, @rol, @rol, @ip, @resp, @perdida, @lat)",
                       Datos.Parametros("@d", diagnostico, "@rol", rol, "@ip", ip, "@resp", If(respondio, 1, 0),
                                        "@perdida", If(respondio, 0, 100),
                                        "@lat", If(latencia.HasValue, CType(latencia.Value, Object), DBNull.Value)))
    End Sub

    Private Shared Function Recibos(rejilla As DataGridView) As Integer()
        ' Receipt numbers are read from the NoRecibo column, skipping the new-row placeholder.
        Return rejilla.Rows.Cast(Of DataGridViewRow)().Where(Function(f) Not f.IsNewRow).
            Select(Function(f) Convert.ToInt32(f.Cells("NoRecibo").Value)).ToArray()
    End Function

    Private Shared Function Nombres(rejilla As DataGridView, columna As String) As String()
        ' Reads one column as text from every data row, in grid order.
        Return rejilla.Rows.Cast(Of DataGridViewRow)().Where(Function(f) Not f.IsNewRow).
            Select(Function(f) Convert.ToString(f.Cells(columna).Value)).ToArray()
    End Function

    Private Shared ReadOnly Property Ventana As MDIParent1
        Get
            ' The parent form's default instance, the same one Entrar shows.
            Return SistemaAdministrativo.My.MyProject.Forms.MDIParent1
        End Get
    End Property

    ''' <summary>Abre la pantalla con su renglón del menú de MDIParent1 y la devuelve (su hija).</summary>
    Private Shared Function Abrir(Of T As Form)(renglon As ToolStripItem) As T
        ' The menu item's click opens the form. The pump lets it become a child before it is
        ' looked up.
        renglon.PerformClick()
        Application.DoEvents()
        Return Abierta(Of T)()
    End Function

    ''' <summary>El renglón del menú que lleva esa etiqueta (los que MDIParent1 agrega en código).</summary>
    Private Shared Function Renglon(items As ToolStripItemCollection, etiqueta As String) As ToolStripMenuItem
        ' Searches depth-first through nested drop-downs and compares each item's Tag with the
        ' label.
        For Each item In items.OfType(Of ToolStripMenuItem)()
            If Convert.ToString(item.Tag) = etiqueta Then Return item
            Dim hallado = Renglon(item.DropDownItems, etiqueta)
            If hallado IsNot Nothing Then Return hallado
        Next
        ' No match at any level returns Nothing.
        Return Nothing
    End Function

    ''' <summary>Reportes > Pendientes y doble clic en el renglón de ese reporte: su seguimiento.</summary>
    Private Shared Function Seguimiento(reporte As Integer) As modReportes
        ' Single fails if the report is not listed in «Pendientes», or is listed twice.
        Dim lista = Abrir(Of RepQuejas)(Ventana.PendientesToolStripMenuItem)
        Dim fila = lista.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Not f.IsNewRow AndAlso Convert.ToInt32(f.Cells("No_Reporte").Value) = reporte)
        lista.DataGridView1.CurrentCell = fila.Cells("No_Reporte")
        Llamar(lista, "DataGridView1_CellContentDoubleClick", lista.DataGridView1,
               New DataGridViewCellEventArgs(fila.Cells("No_Reporte").ColumnIndex, fila.Index))
        Return Abierta(Of modReportes)()
    End Function

    ''' <summary>En la consulta de clientes (Principal, ya abierta), el cliente señalado y el botón de sus reportes.</summary>
    Private Shared Function ReportesDelCliente(cliente As Integer) As repQueCliente
        Dim consulta = Abierta(Of Principal)()
        ' The first cell holds the client id, which identifies the row.
        Dim fila = consulta.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Not f.IsNewRow AndAlso Convert.ToInt32(f.Cells(0).Value) = cliente)
        ' The first visible cell is used because a hidden cell cannot become the current cell.
        consulta.DataGridView1.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        ' Button5 opens the reports of the selected client.
        Pulsar(consulta.Button5)
        Return Abierta(Of repQueCliente)()
    End Function

    ''' <summary>El clic del usuario (OnClick: PerformClick pide que el botón se pueda enfocar).</summary>
    Private Shared Sub Pulsar(boton As Button)
        ' OnClick raises Click without the focus check that PerformClick applies.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(boton, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>Llama un método no público (el manejador de un evento que dispara el usuario).</summary>
    Private Shared Sub Llamar(objeto As Object, metodo As String, ParamArray argumentos() As Object)
        ' Both public and non-public instance methods are searched, so either kind of handler can
        ' be called.
        objeto.GetType().GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(objeto, argumentos)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Waits for the condition, polling every 20 ms while pumping messages.
    ''' </summary>
    Private Shared Sub Esperar(condicion As Func(Of Boolean))
        ' After 10 seconds it returns without error, and the caller's assertion then reports the
        ' failure.
        Dim limite = Date.Now.AddSeconds(10)
        Do Until condicion() OrElse Date.Now > limite
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Las hijas abiertas de MDIParent1.</summary>
    Private Shared Function Abiertas() As List(Of Form)
        ' Pumping first lets pending closes finish, and disposed forms are filtered out.
        Application.DoEvents()
        Return Ventana.MdiChildren.Where(Function(f) Not f.IsDisposed).ToList()
    End Function

    Private Shared Function Abierta(Of T As Form)() As T
        ' Single throws if there is no open child of that type, or more than one.
        Return Abiertas().OfType(Of T)().Single()
    End Function

    ''' <summary>Cierra lo que estas pruebas abren (y Principal, que altaReportes y repQueCliente vuelven a mostrar).</summary>
    Private Shared Sub CerrarTodo()
        ' A copy of the list is taken because closing a child changes MdiChildren.
        For Each f In Abiertas().Where(Function(x) TypeOf x Is RepQuejas OrElse TypeOf x Is modReportes OrElse TypeOf x Is repPagMes OrElse
                                           TypeOf x Is reportePagosSimple OrElse TypeOf x Is repCli OrElse TypeOf x Is repEquipos OrElse
                                           TypeOf x Is repDiagnosticos OrElse TypeOf x Is resumenMensual OrElse TypeOf x Is repQueCliente OrElse
                                           TypeOf x Is altaReportes OrElse TypeOf x Is Principal).ToList()
            f.Close()
        Next
    End Sub

#End Region

End Class
