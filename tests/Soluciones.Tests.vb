Imports System.Reflection

''' <summary>
''' Job 56: la pestaña «Clientes Soluciones» de Principal (DataGridView2 con clientesn), Reportes ->
''' repQueClienten -> altaReportesn; el seguimiento y cierre en modReportesn (desde repQueClienten y
''' desde RepQuejasn); la ficha modClientesn.
''' </summary>
Public Class SolucionesTests

    <Fact>
    Public Sub ReporteDeClienteSolucionesAltaSeguimientoCierreYFicha()
        Entrar()
        Datos.Ejecutar("INSERT INTO clientesn (nombre, telefono, celular, ciudad) VALUES ('Ferretería Luna', '555-1000', '555-2000', 'Tepic')")
        Dim cliente = Convert.ToInt32(Entorno.Valor("SELECT idcliente FROM clientesn WHERE nombre = 'Ferretería Luna'"))
        Try
            Using avisos As New Avisos(DialogResult.Yes)
                ' Las pantallas que Principal abre son hijas de MDIParent1: sin mostrarla, Mono no las carga.
                Dim mdi = SistemaAdministrativo.My.MyProject.Forms.MDIParent1
                If Not mdi.Visible Then mdi.Show()
                Application.DoEvents()
                Console.WriteLine("MDI: " & avisos.Todo)
                ' Principal, pestaña «Clientes Soluciones», botón Reportes.
                Dim pantalla As New Principal()
                pantalla.Show()
                Application.DoEvents()
                pantalla.TabControl1.SelectedIndex = 1
                SeñalarCliente(pantalla, cliente)
                Pulsar(pantalla.Button6)

                Dim quejas = Abierta(Of repQueClienten)()
                Assert.Equal(CStr(cliente), quejas.TextBox1.Text)
                Pulsar(quejas.Button1)

                ' Alta del reporte.
                Dim alta = Abierta(Of altaReportesn)()
                Assert.Equal("Ferretería Luna", alta.TextBox2.Text)
                alta.RichTextBox1.Text = "Sin señal desde ayer"
                Pulsar(alta.Button1)
                Dim reporte = Convert.ToInt32(Entorno.Valor("SELECT idreporte FROM reportesn WHERE idcliente = @c AND status = 0 AND detalle = 'Sin señal desde ayer'", "@c", cliente))

                ' Desde las quejas del cliente, doble clic: el seguimiento.
                variables.idclienten = CStr(cliente)
                Dim otraVez As New repQueClienten()
                otraVez.Show()
                Application.DoEvents()
                Dim fila = otraVez.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Not f.IsNewRow)
                otraVez.DataGridView1.CurrentCell = fila.Cells(1)
                Llamar(otraVez, "DataGridView1_CellContentDoubleClick", otraVez.DataGridView1, New DataGridViewCellEventArgs(1, fila.Index))

                Dim seguimiento = Abierta(Of modReportesn)()
                Assert.Equal("Sin señal desde ayer", seguimiento.RichTextBox1.Text)
                seguimiento.RichTextBox2.Text = "Se revisó la antena"
                Pulsar(seguimiento.Button1)
                ' Una respuesta a un reporte activo lo deja en proceso.
                Assert.Equal("1|Se revisó la antena|", Entorno.Valor("SELECT CONCAT_WS('|', status, respuesta, IFNULL(fecha_termino, '')) FROM reportesn WHERE idreporte = @r", "@r", reporte))

                ' Desde la lista de pendientes (En proceso): cerrarlo pide decir qué se hizo.
                Dim pendientes As New RepQuejasn()
                pendientes.Show()
                Application.DoEvents()
                pendientes.ComboBox1.SelectedIndex = 2
                Dim pendiente = pendientes.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Not f.IsNewRow)
                pendientes.DataGridView1.CurrentCell = pendiente.Cells(1)
                Llamar(pendientes, "DataGridView1_CellContentDoubleClick", pendientes.DataGridView1, New DataGridViewCellEventArgs(1, pendiente.Index))

                Dim cierre = Abierta(Of modReportesn)()
                Assert.Equal("Se revisó la antena", cierre.RichTextBox2.Text)
                cierre.ComboBox1.SelectedIndex = 2
                cierre.RichTextBox2.Text = ""
                Pulsar(cierre.Button1)
                Assert.Contains("hay que escribir qué se hizo", avisos.Todo)
                Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT status FROM reportesn WHERE idreporte = @r", "@r", reporte)))
                cierre.RichTextBox2.Text = "Se cambió el conector"
                Pulsar(cierre.Button1)
                Assert.Equal("2|Se cambió el conector|1", Entorno.Valor("SELECT CONCAT_WS('|', status, respuesta, fecha_termino IS NOT NULL) FROM reportesn WHERE idreporte = @r", "@r", reporte))

                ' La ficha del cliente: doble clic en la pestaña.
                Dim otraPantalla As New Principal()
                otraPantalla.Show()
                Application.DoEvents()
                SeñalarCliente(otraPantalla, cliente)
                Llamar(otraPantalla, "DataGridView2_CellContentDoubleClick", otraPantalla.DataGridView2, New DataGridViewCellEventArgs(1, otraPantalla.DataGridView2.CurrentRow.Index))
                Dim ficha = Abierta(Of modClientesn)()
                Assert.Equal("Tepic", ficha.TextBox5.Text)
                ficha.TextBox3.Text = "555-3000"
                ficha.TextBox5.Text = "Xalisco"
                Pulsar(ficha.Button1)
                Assert.Equal("Ferretería Luna|555-3000|555-2000|Xalisco", Entorno.Valor("SELECT CONCAT_WS('|', nombre, telefono, celular, ciudad) FROM clientesn WHERE idcliente = @c", "@c", cliente))
                Assert.DoesNotContain("No se pud", avisos.Todo)
            End Using
        Finally
            For Each f In Abiertas().Where(Function(x) TypeOf x Is Principal OrElse TypeOf x Is repQueClienten OrElse TypeOf x Is altaReportesn OrElse
                                                                            TypeOf x Is modReportesn OrElse TypeOf x Is RepQuejasn OrElse TypeOf x Is modClientesn).ToList()
                f.Close()
            Next
        End Try
    End Sub

    ''' <summary>Base nueva y la sesión de admin como la deja el login (catálogo de formularios y permisos).</summary>
    Private Shared Sub Entrar()
        Entorno.BaseNueva()
        Using cn = Datos.AbrirConexion()
            Sesion.SincronizarCatalogoFormularios(cn)
            PerfilesUsuario.AplicarPermisos(cn, Sesion.UsuarioActualID, Sesion.PerfilActual)
            Sesion.cargarPerfiles(cn)
        End Using
    End Sub

    ''' <summary>El clic del usuario. Las hijas de MDIParent1 (oculta en las pruebas) no aceptan PerformClick.</summary>
    Private Shared Sub Pulsar(boton As Button)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(boton, {EventArgs.Empty})
    End Sub

    ''' <summary>Las formas abiertas, también las hijas de MDIParent1 (que sin mostrarse no entran en OpenForms).</summary>
    Private Shared Function Abiertas() As List(Of Form)
        Return SistemaAdministrativo.My.MyProject.Forms.MDIParent1.MdiChildren.Concat(Application.OpenForms.Cast(Of Form)()).
            Where(Function(f) Not f.IsDisposed).Distinct().ToList()
    End Function

    Private Shared Function Abierta(Of T As Form)() As T
        Return Abiertas().OfType(Of T)().Single()
    End Function

    Private Shared Sub SeñalarCliente(pantalla As Principal, cliente As Integer)
        Dim fila = pantalla.DataGridView2.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Convert.ToInt32(f.Cells(0).Value) = cliente)
        pantalla.DataGridView2.CurrentCell = fila.Cells(1)
    End Sub

    ''' <summary>Lo que hace el doble clic del usuario: llama al manejador del evento de la forma.</summary>
    Private Shared Sub Llamar(forma As Form, manejador As String, ParamArray argumentos() As Object)
        forma.GetType().GetMethod(manejador, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(forma, argumentos)
    End Sub

End Class
