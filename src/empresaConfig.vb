' Dialog for editing the company record. On Load it reads one FichaEmpresa through
' DatosEmpresa.Obtener and fills the text boxes and the logo preview. Guardar validates the boxes,
' builds a new FichaEmpresa and writes it with DatosEmpresa.Guardar. Logo changes from CargarLogo
' and QuitarLogo stay in three fields until Guardar, which passes the logoTocado flag along and
' clears it only after the write succeeds. Every outcome is reported in the bottom label through
' MostrarEstado. The constructor builds the controls in code, so it must run before Load touches
' them.
Imports System.Windows.Forms

Public Class empresaConfig

    ' Mientras se edita, cargar-imagen o quitar-logotipo dejan el cambio
    ' aquí hasta que se presione Guardar: no se le escribe a la base a mitad.
    Private logoNuevo As Byte() = Nothing
    Private logoNuevoNombre As String = ""
    ''' <summary>
    ''' Needed besides logoNuevo: a fresh form and a removal both leave logoNuevo Nothing, and only
    ''' this flag, set True by QuitarLogo, tells them apart.
    ''' </summary>
    Private logoTocado As Boolean = False

    Public Sub New()
        ConstruirInterfaz()
    End Sub

    Private Sub ConstruirInterfaz()
        Text = "Datos de la empresa"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(720, 524)

        Controls.Add(New Label() With {.Text = "Así se presenta el sistema en el contrato, los recibos y los reportes.", _
                                       .Location = New Point(20, 14), .Size = New Size(500, 20), .ForeColor = Color.DimGray})

        ' -- Lado izquierdo: los datos ------------------------------------
        Dim y As Integer = 46
        ' Rows are 32 px apart, so Nombre sits at y 46 and Sitio web at 302; the extra 40 after
        ' that puts Costo de instalación at 342 and Periodo de cobros at 382.
        txtNombre = Campo("Nombre comercial:", y, 330)
        y += 32
        txtPropietario = Campo("Propietario:", y, 330)
        y += 32
        txtRfc = Campo("RFC:", y, 160)
        y += 32
        txtDomicilio = Campo("Domicilio:", y, 330)
        y += 32
        txtPoblacion = Campo("Población y estado:", y, 330)
        y += 32
        txtCp = Campo("Código postal:", y, 100)
        y += 32
        txtTelefono = Campo("Teléfono:", y, 180)
        y += 32
        txtCorreo = Campo("Correo:", y, 330)
        y += 32
        txtWeb = Campo("Sitio web:", y, 330)
        y += 40

        txtInstalacion = Campo("Costo de instalación:", y, 100)
        Controls.Add(New Label() With {.Text = "Lo que se cobra al dar de alta. Se puede cambiar cuando cambie.", _
                                       .Location = New Point(272, y + 3), .Size = New Size(220, 32), .ForeColor = Color.DimGray})
        y += 40
        txtDiaPeriodo = Campo("Periodo de cobros:", y, 60)
        Controls.Add(New Label() With {.Text = "Día en que arranca el periodo (del 20 al 20). Es hasta dónde ve el corte un colaborador.", _
                                       .Location = New Point(232, y + 3), .Size = New Size(260, 44), .ForeColor = Color.DimGray})

        ' -- Lado derecho: el logotipo ------------------------------------
        y += 48
        Controls.Add(New Label() With {.Text = "Logotipo", .Location = New Point(500, 46), _
                                       .Size = New Size(200, 20), .Font = New Font(Font, FontStyle.Bold)})
        cuadroLogo = New PictureBox() With {.Location = New Point(500, 70), .Size = New Size(196, 120), _
            .BorderStyle = BorderStyle.FixedSingle, .SizeMode = PictureBoxSizeMode.Zoom, _
            .BackColor = SystemColors.ControlLightLight}
        Controls.Add(cuadroLogo)
        lblLogo = New Label() With {.Location = New Point(500, 194), .Size = New Size(200, 32), _
                                    .ForeColor = Color.DimGray}
        Controls.Add(lblLogo)
        Boton("Cargar imagen…", 500, 230, 196, AddressOf CargarLogo)
        Boton("Quitar logotipo", 500, 264, 196, AddressOf QuitarLogo)

        ' -- Lo de abajo ---------------------------------------------------
        lblEstado = New Label() With {.Location = New Point(20, 440), .Size = New Size(680, 34)}
        Controls.Add(lblEstado)
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Location = New Point(500, 480), .Size = New Size(96, 30)}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)
        ' Enter in a box triggers Guardar; Cerrar carries the Cancel result, which closes the
        ' dialog when it is shown modally and is also what Esc fires.
        AcceptButton = btnGuardar
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Location = New Point(604, 480), .Size = New Size(96, 30), _
            .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCerrar)
        CancelButton = btnCerrar
    End Sub

    ' Etiqueta + caja de texto, alineadas; regresa la caja.
    Private Function Campo(etiqueta As String, y As Integer, ancho As Integer) As TextBox
        ' The label starts 3 px lower than the box so their texts line up; the label column ends
        ' at x 160 and the boxes start at 164.
        Controls.Add(New Label() With {.Text = etiqueta, .Location = New Point(20, y + 3), .Size = New Size(140, 20)})
        Dim caja As New TextBox() With {.Location = New Point(164, y), .Size = New Size(ancho, 24)}
        Controls.Add(caja)
        Return caja
    End Function

    Private Sub Boton(texto As String, x As Integer, y As Integer, ancho As Integer, accion As EventHandler)
        Dim b As New Button() With {.Text = texto, .Location = New Point(x, y), .Size = New Size(ancho, 28)}
        AddHandler b.Click, accion
        Controls.Add(b)
    End Sub

    ' -- Leer / guardar ----------------------------------------------------

    Private Sub empresaConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim f As FichaEmpresa
            ' The connection is released before the controls are filled; if reading fails, the
            ' boxes stay empty and only the status line explains why.
            Using cn = Datos.AbrirConexion()
                f = DatosEmpresa.Obtener(cn)
            End Using
            txtNombre.Text = f.Nombre
            txtPropietario.Text = f.Propietario
            txtRfc.Text = f.Rfc
            txtDomicilio.Text = f.Domicilio
            txtPoblacion.Text = f.Poblacion
            txtCp.Text = f.CodigoPostal
            txtTelefono.Text = f.Telefono
            txtCorreo.Text = f.Correo
            txtWeb.Text = f.SitioWeb
            ' '0.##' drops trailing zeros: 350.50 shows as 350.5 and 350 shows as 350.
            txtInstalacion.Text = f.CostoInstalacion.ToString("0.##")
            txtDiaPeriodo.Text = f.DiaInicioPeriodo.ToString()
            ' Only the preview comes from the stored logo; logoNuevo stays Nothing and logoTocado
            ' stays False, which is why Guardar needs the flag.
            MostrarLogo(DatosEmpresa.LogoComoImagen(f), f.LogoNombre, f.Logo)
        Catch ex As Exception
            MostrarEstado("No se pudieron leer los datos de la empresa: " & ex.Message, True)
        End Try
    End Sub

    ' Pone en pantalla el logotipo y un renglón con su nombre y tamaño.
    Private Sub MostrarLogo(imagen As Image, nombre As String, bytes As Byte())
        cuadroLogo.Image = imagen
        If imagen Is Nothing Then
            lblLogo.Text = "Sin logotipo cargado."
            Return
        End If
        ' Integer division rounds down: 150000 bytes show as 146 KB, and anything under 1024 bytes
        ' shows as 0 KB.
        Dim kilobytes As Integer = If(bytes Is Nothing, 0, bytes.Length \ 1024)
        lblLogo.Text = (If(nombre = "", "logotipo", nombre)) & vbCrLf & _
            String.Format("{0} x {1} px · {2} KB", imagen.Width, imagen.Height, kilobytes)
    End Sub

    Private Sub CargarLogo(sender As Object, e As EventArgs)
        Using dialogo As New OpenFileDialog()
            dialogo.Title = "Elige el logotipo"
            dialogo.Filter = "Imágenes (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim bytes As Byte() = System.IO.File.ReadAllBytes(dialogo.FileName)
                ' The limit is 2097152 bytes and is checked before decoding, so an oversized file
                ' is never turned into an Image; one byte over is rejected, with 2048 KB named in
                ' the message.
                If bytes.Length > 2 * 1024 * 1024 Then
                    MostrarEstado(String.Format("Esa imagen pesa {0} KB y el máximo son ", bytes.Length \ 1024) & _
                                  String.Format("{0} KB. Un membrete no necesita más: ", 2048) & _
                                  "guárdala más chica y vuelve a cargarla.", True)
                    Return
                End If
                ' Que de verdad sea una imagen: esto lanza si los bytes no se dejan leer.
                Dim imagen As Image = Image.FromStream(New System.IO.MemoryStream(bytes))
                logoNuevo = bytes
                logoNuevoNombre = System.IO.Path.GetFileName(dialogo.FileName)
                logoTocado = True
                MostrarLogo(imagen, logoNuevoNombre, bytes)
                MostrarEstado("Logotipo listo. Se guarda al presionar Guardar.", False)
            Catch ex As Exception
                MostrarEstado("Ese archivo no se pudo leer como imagen: " & ex.Message, True)
            End Try
        End Using
    End Sub

    Private Sub QuitarLogo(sender As Object, e As EventArgs)
        ' Clears the pending bytes but marks the logo as touched, so the next Guardar sends a
        ' FichaEmpresa with no logo and the flag set.
        logoNuevo = Nothing
        logoNuevoNombre = ""
        logoTocado = True
        MostrarLogo(Nothing, "", Nothing)
        MostrarEstado("El logotipo se quita al presionar Guardar.", False)
    End Sub

    Private Sub Guardar()
        ' Checks run in order and stop at the first failure, focusing the offending box: read-only
        ' session first, then empty name, installation cost and period day.
        If Sesion.BloqueadoPorSoloConsulta(Me, "cambiar los datos de la empresa") Then Return
        If txtNombre.Text.Trim() = "" Then
            MostrarEstado("Captura el nombre comercial: es el que encabeza el contrato y los recibos.", True)
            txtNombre.Focus() : Return
        End If
        Dim instalacion As Decimal
        ' Zero is accepted, while 'abc' or '-5' fail; parsing follows the current-culture rules of
        ' Decimal.TryParse.
        If Not Decimal.TryParse(txtInstalacion.Text.Trim(), instalacion) OrElse instalacion < 0 Then
            MostrarEstado("El costo de instalación debe ser un número válido.", True)
            txtInstalacion.Focus() : Return
        End If
        Dim diaPeriodo As Integer
        ' The range is 1 to 28, so 29, 30 and 31 are refused and the chosen day exists in every
        ' month.
        If Not Integer.TryParse(txtDiaPeriodo.Text.Trim(), diaPeriodo) OrElse diaPeriodo < 1 OrElse diaPeriodo > 28 Then
            MostrarEstado("El día en que arranca el periodo de cobros debe ir del 1 al 28.", True)
            txtDiaPeriodo.Focus() : Return
        End If

        ' Logo and LogoNombre come from the pending fields, not from what Load read, so they are
        ' Nothing and empty when the logo was never touched.
        Dim f As New FichaEmpresa() With {
            .Nombre = txtNombre.Text, .Propietario = txtPropietario.Text, .Rfc = txtRfc.Text,
            .Domicilio = txtDomicilio.Text, .Poblacion = txtPoblacion.Text, .CodigoPostal = txtCp.Text,
            .Telefono = txtTelefono.Text, .Correo = txtCorreo.Text, .SitioWeb = txtWeb.Text,
            .CostoInstalacion = instalacion, .DiaInicioPeriodo = diaPeriodo,
            .Logo = logoNuevo, .LogoNombre = logoNuevoNombre}
        Try
            Using cn = Datos.AbrirConexion()
                DatosEmpresa.Guardar(cn, f, logoTocado)
            End Using
            ' The flag is reset only after a successful write; if the save throws, it stays True
            ' and the next attempt still carries the logo change.
            logoTocado = False
            ' Runs only once the new record, possibly with a new period day, has been stored.
            PerfilesUsuario.OlvidarDiaInicio()
            MostrarEstado("Datos de la empresa guardados.", False)
        Catch ex As Exception
            MostrarEstado("No se pudieron guardar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Firebrick marks errors and SeaGreen marks confirmations; each call replaces the previous
    ''' message.
    ''' </summary>
    Private Sub MostrarEstado(texto As String, esError As Boolean)
        lblEstado.Text = texto
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
    End Sub
End Class
