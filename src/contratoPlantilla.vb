' A window, built entirely in code, for editing the contract text that is printed behind the cover
' page. On Load, Cargar reads the current text with Contratos.TextoVigente and keeps it in
' textoOriginal. Guardar compares the box against that copy so unchanged text is not saved again,
' and updates it after each successful save. The placeholder list inserts keys from
' PlantillaContrato.Marcadores at the cursor, and the "de siempre" button loads
' PlantillaContrato.Texto into the box without saving. On a SoloConsulta database the box and the
' Guardar button are locked after loading.
Imports MySql.Data.MySqlClient

Partial Public Class contratoPlantilla

    ''' <summary>
    ''' Qué texto tiene la base ahora mismo. Sirve para saber si hubo
    ''' cambios y para no guardar la misma cosa dos veces.
    ''' </summary>
    Private textoOriginal As String = ""

    ''' <summary>
    ''' The constructor only builds the controls. The text is read later by the Load handler, so
    ''' cajaTexto already exists when Cargar fills it.
    ''' </summary>
    Public Sub New()
        ConstruirInterfaz()
    End Sub

    ''' <summary>
    ''' Construye la ventana por código.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        Text = "Texto del contrato"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 620)
        MinimumSize = New Size(700, 480)

        Controls.Add(New Label With {
            .Text = "Esto es lo que se imprime DETRÁS de la carátula del contrato. La carátula —los datos " &
                   "del cliente, el paquete, la mensualidad y las firmas— la arma el sistema y no se captura " &
                   "aquí.",
            .Location = New Point(14, 12),
            .Size = New Size(700, 34),
            .ForeColor = Color.DimGray
        })

        ' On a TextBox, MaxLength = 0 removes the default 32767-character limit, so a long
        ' contract is not cut off while it is being typed or pasted.
        cajaTexto = New TextBox With {
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .WordWrap = True,
            .Location = New Point(14, 52),
            .Size = New Size(660, 500),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font("Consolas", 9.0F),
            .MaxLength = 0
        }
        Controls.Add(cajaTexto)

        Dim lista As New ListBox With {
            .Location = New Point(686, 72),
            .Size = New Size(200, 400),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right,
            .IntegralHeight = False
        }
        ' Items are added in the same order as Marcadores, so the list's SelectedIndex is also the
        ' array index that InsertarMarcador reads.
        For Each marcador In PlantillaContrato.Marcadores
            lista.Items.Add($"{marcador.Clave}  —  {marcador.Etiqueta}")
        Next
        ' A double-click with nothing selected passes -1, which InsertarMarcador ignores.
        AddHandler lista.DoubleClick, Sub() InsertarMarcador(lista.SelectedIndex)

        Controls.Add(New Label With {
            .Text = "Se llenan al imprimir (doble clic para insertar):",
            .Location = New Point(686, 52),
            .Size = New Size(200, 18),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .ForeColor = Color.DimGray
        })
        Controls.Add(lista)

        lblEstado = New Label With {
            .Location = New Point(14, 562),
            .Size = New Size(660, 34),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .ForeColor = Color.DimGray
        }
        Controls.Add(lblEstado)

        botonGuardar = New Button With {
            .Text = "Guardar",
            .Location = New Point(686, 480),
            .Size = New Size(200, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        AddHandler botonGuardar.Click, Sub() Guardar()
        Controls.Add(botonGuardar)

        Dim botonTraer As New Button With {
            .Text = "Traer el contrato de siempre",
            .Location = New Point(686, 516),
            .Size = New Size(200, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        AddHandler botonTraer.Click, Sub() TraerElDeLaCasa()
        Controls.Add(botonTraer)

        Dim botonCerrar As New Button With {
            .Text = "Cerrar",
            .Location = New Point(686, 552),
            .Size = New Size(200, 30),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        AddHandler botonCerrar.Click, Sub() Close()
        Controls.Add(botonCerrar)

        AddHandler Me.Load, Sub() Cargar()
    End Sub

#Region "Cargar"

    Private Sub Cargar()
        Try
            ' The connection is closed right after the read, before any control is touched.
            Using con = AbrirConexion()
                textoOriginal = Contratos.TextoVigente(con)
            End Using

            cajaTexto.Text = textoOriginal

            ' Text made only of whitespace counts as empty here.
            If textoOriginal.Trim() = "" Then
                lblEstado.ForeColor = Color.Firebrick
                lblEstado.Text = "No hay ningún texto capturado: hoy el contrato se imprime sólo con la " &
                                 "carátula. Usa ""Traer el contrato de siempre"" y guárdalo."
            Else
                lblEstado.ForeColor = Color.DimGray
                lblEstado.Text = $"Texto vigente, {textoOriginal.Length:N0} caracteres. " &
                                 "Al guardar se conserva el anterior como versión no vigente."
            End If
        Catch ex As Exception
            ' If the read fails, textoOriginal keeps its previous value (initially "") and the box
            ' stays as it was. The read-only check below still runs.
            MessageBox.Show(Me, "No se pudo leer el texto del contrato: " & ex.Message)
        End Try

        ' This runs even when loading failed, and it replaces whichever status message was set
        ' above.
        If SoloConsulta Then
            cajaTexto.ReadOnly = True
            botonGuardar.Enabled = False
            lblEstado.Text = "Base de sólo consulta: el texto se puede leer pero no cambiar."
        End If
    End Sub

#End Region

#Region "Marcadores"

    ''' <summary>
    ''' Mete el marcador seleccionado en la posición donde está el cursor
    ''' de la caja. Doble clic = insertar.
    ''' </summary>
    Private Sub InsertarMarcador(indice As Integer)
        ' The index is checked against Marcadores and not against the list, and nothing is
        ' inserted into a read-only box.
        If indice < 0 OrElse indice >= PlantillaContrato.Marcadores.Length OrElse cajaTexto.ReadOnly Then Exit Sub

        Dim nombre = PlantillaContrato.Marcadores(indice).Clave
        ' The key goes in before any selected text and does not replace it. Setting Text moves the
        ' caret, so it is put back after the key: caret 10 with an 8-character key ends at 18.
        Dim posicion = cajaTexto.SelectionStart
        cajaTexto.Text = cajaTexto.Text.Insert(posicion, nombre)
        cajaTexto.SelectionStart = posicion + nombre.Length
        cajaTexto.Focus()
    End Sub

#End Region

#Region "Guardar y traer"

    Private Sub TraerElDeLaCasa()
        If cajaTexto.ReadOnly Then Exit Sub
        ' Confirmation is asked only when the box holds non-blank text that differs from the
        ' template once surrounding whitespace is trimmed. An empty box, or one already holding
        ' the template, is replaced without asking.
        If cajaTexto.Text.Trim() <> "" AndAlso cajaTexto.Text.Trim() <> PlantillaContrato.Texto.Trim() Then
            If MessageBox.Show(Me,
                               "Esto reemplaza lo que está en la caja por el contrato que la casa firma " &
                               "hoy. Todavía no se guarda: puedes cerrar sin guardar si no era lo que " &
                               "querías." & vbCrLf & vbCrLf & "¿Traerlo?",
                               "Texto del contrato", MessageBoxButtons.YesNo, MessageBoxIcon.Question) _
                <> DialogResult.Yes Then Exit Sub
        End If

        ' textoOriginal is left untouched, so Guardar still sees a difference and saves the
        ' template as a new version.
        cajaTexto.Text = PlantillaContrato.Texto
        lblEstado.ForeColor = Color.DarkGreen
        lblEstado.Text = "Cargado el contrato de siempre. Revísalo y dale Guardar para que se empiece " &
                         "a imprimir con él."
    End Sub

    Private Sub Guardar()
        Dim texto = cajaTexto.Text
        If texto.Trim() = "" Then
            MessageBox.Show(Me, "El texto está vacío. Sin cláusulas el contrato se imprime nada más con la " &
                            "carátula.", "Texto del contrato", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' This is an exact comparison, so a change made only to spaces or line breaks still saves
        ' a new version.
        If texto = textoOriginal Then
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = "No cambió nada: no se guardó una versión nueva."
            Exit Sub
        End If

        Try
            Using con = AbrirConexion()
                ' NombreDeLaVersion reads cajaTexto.Text again, which at this point is the same as
                ' texto.
                Contratos.GuardarTexto(con, NombreDeLaVersion(), texto)
            End Using
            ' textoOriginal changes only after the save succeeds, so a failed save can be retried
            ' with the same text.
            textoOriginal = texto
            lblEstado.ForeColor = Color.DarkGreen
            lblEstado.Text = "Guardado. Los contratos que se impriman desde ahora usan este texto."
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nombre corto para la versión que queda guardada en el historial:
    ''' "el de siempre" si coincide con el contrato original; si no, la
    ''' fecha y quién la guardó.
    ''' </summary>
    Private Function NombreDeLaVersion() As String
        ' A trimmed match with the template gets the fixed name, wherever the text came from.
        If cajaTexto.Text.Trim() = PlantillaContrato.Texto.Trim() Then
            Return "Contrato de prestación de servicios (el de siempre)"
        End If
        ' The date with its separator takes 13 characters, so only user names longer than 47
        ' characters get cut by the 60-character limit.
        Dim nombre = $"{DateTime.Today:dd/MM/yyyy} — {Sesion.NombreUsuarioActual}"
        Return If(nombre.Length > 60, nombre.Substring(0, 60), nombre)
    End Function

#End Region

End Class
