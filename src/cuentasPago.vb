Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports System.Windows.Forms.DataGridViewSelectionMode
Imports System.Windows.Forms.DataGridViewAutoSizeColumnsMode

''' <summary>
''' Catálogo de dónde le cae el dinero a la casa: las cuentas, CLABEs y tarjetas
''' a las que depositan los clientes.
'''
''' Esto es el otro lado del respaldo de un pago: el cliente deposita en una
''' cuenta de la casa y el banco regresa un comprobante. Ahí solo sale la
''' terminación de la cuenta (···9416). Con este catálogo se sabe en qué cuenta
''' cayó el pago, y salta de inmediato cuando el respaldo no coincide con ninguna.
''' </summary>
Public Class cuentasPago

    ''' <summary>
    ''' Snapshot from the last Cargar. Seleccionada looks up the selected row's Id here, so this
    ''' list and the grid are always refreshed together.
    ''' </summary>
    Private cuentas As List(Of CuentaCasa)

    Public Sub New()
        Text = "Cuentas para pagos"
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ClientSize = New Size(900, 520)

        Construir()
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {
            .Text = "Aquí cae el dinero de los clientes. Lo que se captura en el " &
                    "respaldo de un pago se compara contra esta lista: si la cuenta " &
                    "que recibió no está aquí, el sistema avisa.",
            .Location = New Point(14, 12),
            .Size = New Size(870, 34),
            .ForeColor = Color.DimGray
        })

        ' Read-only grid with single, full-row selection. Every action works on CurrentRow.
        rejilla = New DataGridView() With {
            .Location = New Point(14, 50),
            .Size = New Size(870, 250),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = Fill
        }
        ' Changing the selection refreshes the lower panel. Double-click goes through the
        ' parameterless Editar, which is allowed by relaxed delegate conversion.
        AddHandler rejilla.SelectionChanged, AddressOf MostrarComoAparece
        AddHandler rejilla.CellDoubleClick, AddressOf Editar
        Controls.Add(rejilla)

        ' "Cómo aparece" es para saber a simple vista en el estado de cuenta
        ' de qué cuenta son cargados los depósitos.
        Controls.Add(New Label() With {
            .Text = "Cómo se ve en el estado de cuenta:",
            .Location = New Point(14, 312),
            .Size = New Size(260, 20),
            .Font = New Font(Font, FontStyle.Bold)
        })
        lblComoAparece = New Label() With {
            .Location = New Point(14, 334),
            .Size = New Size(870, 100),
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(8)
        }
        Controls.Add(lblComoAparece)

        ' Buttons are placed 118 px apart starting at x=14, so they land at 14, 132, 250 and 368.
        Dim x = 14
        For Each b As (String, Action) In {("Agregar", New Action(AddressOf Agregar)),
                       ("Editar…", New Action(AddressOf Editar)),
                       ("Dar de baja", New Action(AddressOf DarDeBaja)),
                       ("Reactivar", New Action(AddressOf Reactivar))}
            Dim boton As New Button() With {.Text = b.Item1, .Location = New Point(x, 448), .Size = New Size(110, 30)}
            Dim accion = b.Item2
            ' Each handler calls the Action paired with its own caption in the tuple array.
            AddHandler boton.Click, Sub(s, ev) accion()
            Controls.Add(boton)
            x += 118
        Next

        Dim cerrar As New Button() With {
            .Text = "Cerrar",
            .Location = New Point(774, 448),
            .Size = New Size(110, 30),
            .DialogResult = DialogResult.OK
        }
        Controls.Add(cerrar)
        ' Cerrar returns OK and is also the CancelButton, so Esc closes the catalog.
        CancelButton = cerrar

        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            cuentas = CuentasCasa.Todas(False)

            ' The grid is bound to anonymous projections, not to the CuentaCasa objects. The Id
            ' column is the only link back to the account.
            rejilla.DataSource = cuentas.Select(
                Function(c) New With {
                    .Id = c.Id,
                    .[Alias] = c.Alias_,
                    .Banco = c.Banco,
                    .Tipo = c.Tipo,
                    .Numero = c.Numero,
                    .Respaldo = "···" & c.Terminacion,
                    .[Para] = ReferenciaPago.DescripcionForma(c.FormaPagoId),
                    .Estado = If(c.Activa, "vigente", "DADA DE BAJA")
                }).ToList()

            ' Id stays in the grid as a hidden column because Seleccionada reads it.
            If rejilla.Columns.Contains("Id") Then
                rejilla.Columns("Id").Visible = False
            End If

            ' Pintar must run after binding, since it walks the rows just created.
            ' MostrarComoAparece then shows the row that is now current.
            Pintar()
            MostrarComoAparece()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar las cuentas: " & ex.Message,
                "Cuentas para pagos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Any row whose Estado is not exactly "vigente" is drawn red and struck through. This depends
    ''' on the Estado text produced in Cargar.
    ''' </summary>
    Private Sub Pintar()
        For Each fila As DataGridViewRow In rejilla.Rows
            If Convert.ToString(fila.Cells("Estado").Value) <> "vigente" Then
                fila.DefaultCellStyle.ForeColor = Color.Firebrick
                fila.DefaultCellStyle.Font = New Font(rejilla.Font, FontStyle.Strikeout)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is current, the Id cell is empty, or the Id is not in cuentas.
    ''' Every caller treats Nothing as "do nothing".
    ''' </summary>
    Private Function Seleccionada() As CuentaCasa
        If rejilla.CurrentRow Is Nothing Then Return Nothing

        Dim celda = rejilla.CurrentRow.Cells("Id")
        If celda Is Nothing OrElse celda.Value Is Nothing Then Return Nothing

        Dim id = Convert.ToInt32(celda.Value)
        Return cuentas.FirstOrDefault(Function(c) c.Id = id)
    End Function

    Private Sub MostrarComoAparece()
        Dim cuenta = Seleccionada()
        If cuenta Is Nothing Then
            lblComoAparece.Text = ""
            Return
        End If

        ' "Cómo aparece" y notas van juntos: a veces la cuenta no tiene
        ' un "cómo aparece" escrito pero esconde observaciones importantes.
        Dim texto As New List(Of String)
        ' Empty texts are skipped so no blank paragraphs appear. For an inactive account with both
        ' texts, the panel reads: warning, ComoAparece, Notas, separated by blank lines.
        If cuenta.ComoAparece <> "" Then texto.Add(cuenta.ComoAparece)
        If cuenta.Notas <> "" Then texto.Add(cuenta.Notas)
        If Not cuenta.Activa Then
            texto.Insert(0, "DADA DE BAJA: lo que se deposite aquí el banco se lo devuelve al cliente.")
        End If

        lblComoAparece.Text = String.Join(vbCrLf & vbCrLf, texto)
        lblComoAparece.ForeColor = If(cuenta.Activa, Color.Black, Color.Firebrick)
    End Sub

    ''' <summary>
    ''' Every action that changes data checks the read-only session first. Adding reuses the editor
    ''' with a fresh CuentaCasa.
    ''' </summary>
    Private Sub Agregar()
        If Sesion.BloqueadoPorSoloConsulta(Me, "cuentas para pagos") Then Return
        Editar(New CuentaCasa())
    End Sub

    Private Sub Editar()
        If Sesion.BloqueadoPorSoloConsulta(Me, "cuentas para pagos") Then Return

        Dim cuenta = Seleccionada()
        If cuenta Is Nothing Then Return

        Editar(cuenta)
    End Sub

    ''' <summary>
    ''' The grid reloads only when the dialog returns OK. Returning inside Using still disposes the
    ''' dialog.
    ''' </summary>
    Private Sub Editar(cuenta As CuentaCasa)
        Using dlg As New cuentaPagoDialogo(cuenta)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Cargar()
    End Sub

    Private Sub DarDeBaja()
        If Sesion.BloqueadoPorSoloConsulta(Me, "cuentas para pagos") Then Return

        Dim cuenta = Seleccionada()
        ' Only active accounts can be deactivated. Reactivar applies the opposite rule.
        If cuenta Is Nothing OrElse Not cuenta.Activa Then Return

        ' The interpolated {cuenta} uses the account's ToString.
        If MessageBox.Show(Me,
            $"¿Dar de baja {cuenta}?" & vbCrLf & vbCrLf &
            "No se borra: se queda para poder explicar los depósitos que sigan " &
            "llegando ahí. A partir de ahora, si alguien captura un pago a esta " &
            "cuenta, el sistema va a avisar que el banco se lo va a devolver al " &
            "cliente.", "Dar de baja",
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

        ' The note records today's date as dd/MM/yyyy and the current user's name. How it is
        ' stored is up to CuentasCasa.DarDeBaja.
        CuentasCasa.DarDeBaja(cuenta.Id,
            $"Dada de baja el {Date.Today:dd/MM/yyyy} por {Sesion.NombreUsuarioActual}.")
        Cargar()
    End Sub

    Private Sub Reactivar()
        If Sesion.BloqueadoPorSoloConsulta(Me, "cuentas para pagos") Then Return

        Dim cuenta = Seleccionada()
        If cuenta Is Nothing OrElse cuenta.Activa Then Return

        ' Reactivation has no confirmation. It flips Activa and saves through the same
        ' CuentasCasa.Guardar the dialog uses.
        cuenta.Activa = True
        CuentasCasa.Guardar(cuenta)
        Cargar()
    End Sub
End Class
