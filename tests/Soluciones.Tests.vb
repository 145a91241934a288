Imports System.Reflection

''' <summary>
''' La pestaña «Clientes Soluciones» de Principal (DataGridView2 con clientesn); su botón Reportes
''' abre repQueClienten -> altaReportesn, el doble clic de un reporte abre modReportesn (seguimiento y
''' cierre), y el doble clic de un cliente abre su ficha modClientesn.
''' </summary>
Public Class SolucionesTests

    <Fact>
    Public Sub ReporteDeClienteSolucionesAltaSeguimientoCierreYFicha()
        Entrar()
        Datos.Ejecutar("INSERT INTO clientesn (nombre, telefono, celular, ciudad) VALUES ('Ferretería Luna', '555-1000', '555-2000', 'Tepic')")
        Dim cliente = Convert.ToInt32(Entorno.Valor("SELECT idcliente FROM clientesn WHERE nombre = 'Ferretería Luna'"))
        Using avisos As New Avisos(DialogResult.Yes)
            Dim ventana = VentanaPrincipal()
            ' Consulta de clientes (Principal), pestaña «Clientes Soluciones», botón Reportes.
            ventana.NewToolStripButton.PerformClick()
            ReportesDe(Hija(Of Principal)(ventana), cliente)
            Dim quejas = Hija(Of repQueClienten)(ventana)
            Assert.Equal(CStr(cliente), quejas.TextBox1.Text)
            Pulsar(quejas.Button1)

            ' Alta del reporte.
            Dim alta = Hija(Of altaReportesn)(ventana)
            Assert.Equal("Ferretería Luna", alta.TextBox2.Text)
            alta.RichTextBox1.Text = "Sin señal desde ayer"
            Pulsar(alta.Button1)
            Dim reporte = Convert.ToInt32(Entorno.Valor("SELECT idreporte FROM reportesn WHERE idcliente = @c AND status = 0 AND detalle = 'Sin señal desde ayer'", "@c", cliente))

            ' De vuelta en Principal: Reportes y doble clic en el reporte, el seguimiento.
            ReportesDe(Hija(Of Principal)(ventana), cliente)
            AbrirReporte(Hija(Of repQueClienten)(ventana), reporte)
            Dim seguimiento = Hija(Of modReportesn)(ventana)
            Assert.Equal("Sin señal desde ayer", seguimiento.RichTextBox1.Text)
            seguimiento.RichTextBox2.Text = "Se revisó la antena"
            Pulsar(seguimiento.Button1)
            ' Una respuesta a un reporte activo lo deja en proceso.
            Assert.Equal("1|Se revisó la antena|", Entorno.Valor("SELECT CONCAT_WS('|', status, respuesta, IFNULL(fecha_termino, '')) FROM reportesn WHERE idreporte = @r", "@r", reporte))

            ' El cierre pide decir qué se hizo.
            ReportesDe(Hija(Of Principal)(ventana), cliente)
            AbrirReporte(Hija(Of repQueClienten)(ventana), reporte)
            Dim cierre = Hija(Of modReportesn)(ventana)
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
            Dim pantalla = Hija(Of Principal)(ventana)
            pantalla.TabControl1.SelectedIndex = 1
            Application.DoEvents()
            Dim fila = SeñalarCliente(pantalla, cliente)
            Llamar(pantalla, "DataGridView2_CellContentDoubleClick", pantalla.DataGridView2, New DataGridViewCellEventArgs(1, fila))
            Dim ficha = Hija(Of modClientesn)(ventana)
            Assert.Equal("Tepic", ficha.TextBox5.Text)
            ficha.TextBox3.Text = "555-3000"
            ficha.TextBox5.Text = "Xalisco"
            Pulsar(ficha.Button1)
            Assert.Equal("Ferretería Luna|555-3000|555-2000|Xalisco", Entorno.Valor("SELECT CONCAT_WS('|', nombre, telefono, celular, ciudad) FROM clientesn WHERE idcliente = @c", "@c", cliente))
            Assert.DoesNotContain("No se pud", avisos.Todo)
            Hija(Of Principal)(ventana).Close()
        End Using
    End Sub

    ''' <summary>Base nueva y la sesión de admin como la deja el login (catálogo de formularios y permisos).</summary>
    Private Shared Sub Entrar()
        Entorno.BaseNueva()
        Entorno.PermisosDelLogin()
    End Sub

    Private Shared Function Hija(Of T As Form)(ventana As MDIParent1) As T
        Application.DoEvents()
        Return ventana.MdiChildren.OfType(Of T)().Where(Function(f) Not f.IsDisposed).Single()
    End Function

    ''' <summary>Pestaña «Clientes Soluciones», el cliente señalado y el botón Reportes.</summary>
    Private Shared Sub ReportesDe(pantalla As Principal, cliente As Integer)
        pantalla.TabControl1.SelectedIndex = 1
        Application.DoEvents()
        SeñalarCliente(pantalla, cliente)
        Pulsar(pantalla.Button6)
    End Sub

    Private Shared Function SeñalarCliente(pantalla As Principal, cliente As Integer) As Integer
        Dim fila = pantalla.DataGridView2.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Convert.ToInt32(f.Cells(0).Value) = cliente)
        pantalla.DataGridView2.CurrentCell = fila.Cells(1)
        Return fila.Index
    End Function

    ''' <summary>El doble clic en el renglón de ese reporte.</summary>
    Private Shared Sub AbrirReporte(quejas As repQueClienten, reporte As Integer)
        Dim fila = quejas.DataGridView1.Rows.Cast(Of DataGridViewRow)().Single(Function(f) Not f.IsNewRow AndAlso Convert.ToInt32(f.Cells("idreporte").Value) = reporte)
        quejas.DataGridView1.CurrentCell = fila.Cells(1)
        Llamar(quejas, "DataGridView1_CellContentDoubleClick", quejas.DataGridView1, New DataGridViewCellEventArgs(1, fila.Index))
    End Sub

    ''' <summary>Lo que hace el doble clic del usuario: llama al manejador del evento de la forma.</summary>
    Private Shared Sub Llamar(forma As Form, manejador As String, ParamArray argumentos() As Object)
        forma.GetType().GetMethod(manejador, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(forma, argumentos)
    End Sub

End Class
