' Lists receipts that are already paid and changes the payment method recorded on them, leaving an
' audit row for each correction. Cobrados and CobradosDeTodos feed selection screens. Aplicar
' validates the chosen receipt ids against the database. Inside one transaction it then writes a
' reference per receipt, updates pagos.forma_pago and inserts a forma_correccion row that carries
' the prebuilt notice text. Those rows start with avisado = 0, so PorAvisar returns them until
' something marks them sent. Aplicar returns the id of the new row and, through comprobantePara,
' the reference that should receive the uploaded proof photo.
Imports MySql.Data.MySqlClient

''' <summary> Corrección de la forma de pago de recibos que ya están cobrados, sin borrar
''' nada y dejando rastro de quién, cuándo y por qué.
''' Cambiar la forma de pago cambia también el efectivo esperado en caja, así que el
''' aviso lleva ese efecto en el mismo mensaje.</summary>
Public Module CorreccionFormaPago

    ''' <summary>
    ''' These are the status values for forma_correccion rows. Aplicar writes EstadoAplicado
    ''' directly, so a correction is stored as already applied rather than waiting for approval.
    ''' </summary>
    Public Const EstadoPendiente As String = "PENDIENTE"
    Public Const EstadoAutorizado As String = "AUTORIZADO"
    Public Const EstadoRechazado As String = "RECHAZADO"
    Public Const EstadoAplicado As String = "APLICADO"
    Public Const EstadoError As String = "ERROR"

    ''' <summary> Recibos ya cobrados de un cliente (fecha_pago no nula), los que podrían
    ''' tener mal la forma de pago. Se acota a los últimos días indicados.</summary>
    Public Function Cobrados(ByVal conn As MySqlConnection, ByVal clienteId As Integer,
                             Optional ByVal desde As Integer = 120) As DataTable
        ' The window counts back desde days from today's date (default 120), and the newest
        ' payments come first. tiene_referencia is a count, so it is 0 when the receipt has no
        ' reference rows. The %M month name follows the session's lc_time_names, which the dialog
        ' sets on the same connection before calling this.
        Return Datos.Consultar(conn, "SELECT p.id, p.fecha_cargo, p.fecha_pago, p.cantidad,
                    p.forma_pago AS forma_id,
                    COALESCE(f.descripcion, '(sin forma)') AS forma,
                    DATE_FORMAT(p.fecha_cargo, '%M %Y') AS mes_que_cubre,
                    (SELECT COUNT(*) FROM pago_referencia r WHERE r.pago_id = p.id) AS tiene_referencia
               FROM pagos p
               LEFT JOIN formapagos f ON f.id = p.forma_pago
              WHERE p.cliente_id = @cli AND p.fecha_pago IS NOT NULL
                AND p.fecha_pago >= DATE_SUB(CURDATE(), INTERVAL @dias DAY)
              ORDER BY p.fecha_pago DESC, p.fecha_cargo DESC",
            Datos.Parametros("@cli", clienteId, "@dias", desde))
    End Function

    ''' <summary> Recibos cobrados de todos los clientes desde una fecha, para localizar
    ''' el día.</summary>
    Public Function CobradosDeTodos(ByVal conn As MySqlConnection,
                                    ByVal desde As Date) As DataTable
        ' The inner join with cliente drops payments whose client row does not exist. respaldo is
        ' the text 'con respaldo' when at least one reference row exists, otherwise an empty
        ' string.
        Return Datos.Consultar(conn, "SELECT p.cliente_id, c.id AS clave, c.nombre,
                    DATE_FORMAT(p.fecha_cargo, '%M %Y') AS mes_que_cubre,
                    p.fecha_pago, p.cantidad,
                    COALESCE(f.descripcion, '(sin forma)') AS forma,
                    p.forma_pago AS forma_id,
                    IF(EXISTS(SELECT 1 FROM pago_referencia r WHERE r.pago_id = p.id),
                       'con respaldo', '') AS respaldo
               FROM pagos p
               JOIN cliente c ON c.id = p.cliente_id
               LEFT JOIN formapagos f ON f.id = p.forma_pago
              WHERE p.fecha_pago IS NOT NULL AND p.fecha_pago >= @desde
              ORDER BY p.fecha_pago DESC, c.nombre",
            Datos.Parametros("@desde", desde))
    End Function

    ''' <summary> Aplica la corrección sobre los pagos de un cliente. Todo o nada: el
    ''' cambio en los pagos, el rastro que queda de la corrección y su referencia van
    ''' en una sola transacción. </summary>
    Public Function Aplicar(ByVal conn As MySqlConnection, ByVal clienteId As Integer,
                            ByVal nombre As String, ByVal pagosIds As IEnumerable(Of Integer),
                            ByVal formaNueva As Integer, ByVal respaldo As ReferenciaDePago,
                            ByVal motivo As String, ByRef comprobantePara As Integer) As Integer
        ' All argument checks run before any query, so bad input fails without touching the data.
        ' Duplicate ids are removed so that the count comparison against the database below
        ' matches.
        Datos.ExigirBaseDeOperacion()
        comprobantePara = 0
        Dim ids = pagosIds.Distinct().ToList()
        If ids.Count = 0 Then Throw New ArgumentException("No señalaste ningún recibo que corregir.")
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("Sin motivo no se corrige.")

        ' A folio is demanded only when the new method needs a reference. For a method that needs
        ' none, respaldo may be Nothing.
        If ReferenciaPago.RequiereReferencia(formaNueva) Then
            If respaldo Is Nothing OrElse String.IsNullOrWhiteSpace(respaldo.Folio) Then
                Throw New ArgumentException("Para decir que ese pago entró por " &
                    ReferenciaPago.DescripcionForma(formaNueva) & " hace falta el folio de la " &
                    "operación. Sin él, el día que alguien reclame no hay con qué encontrarlo " &
                    "en el estado de cuenta.")
            End If
        End If

        '   Los recibos corregidos pueden abarcar varias formas viejas: se cuentan y se
        '   suman juntos para la cabecera de la solicitud.
        Dim enLista = String.Join(",", ids)
        ' An aggregate with no GROUP BY always returns exactly one row, so Rows(0) exists even
        ' when nothing matches. In that case cuantos is 0 and COALESCE makes total 0. Rows that
        ' belong to another client or are unpaid are not counted.
        Dim rango = Datos.Consultar(conn,
            "SELECT COUNT(*) AS cuantos, COALESCE(SUM(p.cantidad),0) AS total,
                    MIN(p.fecha_pago) AS fecha, MIN(p.forma_pago) AS forma_antes,
                    COUNT(DISTINCT p.forma_pago) AS formas
               FROM pagos p
              WHERE p.id IN (" & enLista & ") AND p.cliente_id = @cli AND p.fecha_pago IS NOT NULL",
            Datos.Parametros("@cli", clienteId)).Rows(0)
        ' For example, three ids where one was unpaid give cuantos 2 against ids.Count 3, so the
        ' call throws before any write.
        If Convert.ToInt32(rango("cuantos")) <> ids.Count Then
            Throw New InvalidOperationException("Alguno de esos recibos ya no aparece cobrado " &
                "o ya no es de ese cliente. Vuelve a abrir la pantalla.")
        End If
        ' forma_antes is the MIN of the old methods. With receipts on methods 1 and 3, formaAntes
        ' is 1 and formas is 2, so the same-method check passes and the notice and audit row name
        ' method 1 as the old one. COUNT DISTINCT ignores NULL, so if every method is NULL then
        ' formas is 0 and formaAntes is 0.
        Dim formaAntes = If(rango.IsNull("forma_antes"), 0, Convert.ToInt32(rango("forma_antes")))
        If Convert.ToInt32(rango("formas")) = 1 AndAlso formaAntes = formaNueva Then
            Throw New InvalidOperationException("Esos recibos ya están capturados con esa " &
                "forma de pago.")
        End If
        Dim conComprobante = respaldo IsNot Nothing AndAlso respaldo.RutaComprobante <> ""

        ' The reference inserts, the UPDATE, the audit INSERT and LAST_INSERT_ID all pass tx. Any
        ' exception undoes all of them together.
        Using tx = conn.BeginTransaction()
            Try
                '   Cada recibo recibe su propia referencia con el respaldo capturado. Sin
                '   folio no se guarda referencia vacía.
                If respaldo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(respaldo.Folio) Then
                    ' Each receipt gets its own reference row carrying the same respaldo.
                    ' comprobantePara keeps only the first positive reference id, and only when a
                    ' photo path exists. The caller uploads the photo to that id after commit.
                    For Each idPago In ids
                        Dim refId = ReferenciaPago.Guardar(conn, tx, idPago, clienteId,
                                                           formaNueva, respaldo, 0)
                        If comprobantePara = 0 AndAlso refId > 0 AndAlso conComprobante Then
                            comprobantePara = refId
                        End If
                    Next
                End If

                ' The cliente_id filter is repeated here, so the update touches the same rows that
                ' were counted above.
                Datos.Ejecutar(conn, tx,
                    "UPDATE pagos SET forma_pago = @nueva WHERE id IN (" & enLista & ") AND cliente_id = @cli",
                    Datos.Parametros("@nueva", formaNueva, "@cli", clienteId))

                ' The notice text is built before the INSERT and stored in the mensaje column, so
                ' it can be sent later from PorAvisar. The two booleans say whether the old and
                ' the new methods are cash-like, meaning they need no reference.
                Dim aviso = AvisoTelegram.DeFormaDePago(nombre, clienteId,
                    Convert.ToDecimal(rango("total")), ids.Count,
                    ReferenciaPago.DescripcionForma(formaAntes),
                    ReferenciaPago.DescripcionForma(formaNueva),
                    Not ReferenciaPago.RequiereReferencia(formaAntes),
                    Not ReferenciaPago.RequiereReferencia(formaNueva),
                    If(respaldo Is Nothing, "", respaldo.Folio),
                    If(respaldo Is Nothing, "", respaldo.CuentaAbono),
                    conComprobante, motivo, Sesion.NombreUsuarioActual, Date.Now)
                ' avisado = 0 places the row in the PorAvisar queue. fecha_resolucion is set with
                ' NOW() because the row is already APLICADO. Recortar caps the texts at 120, 60
                ' and 255 characters.
                Datos.Ejecutar(conn, tx,
                    "INSERT INTO forma_correccion
                        (fecha, usuario, cliente_id, nombre, pagos_ids, fecha_pago, importe,
                         forma_antes, forma_antes_txt, forma_despues, forma_despues_txt,
                         folio, banco, tiene_comprobante, motivo, estado, avisado, fecha_resolucion,
                         mensaje)
                     VALUES (@fecha, @usuario, @cli, @nom, @ids, @fpago, @importe,
                             @fa, @fatxt, @fd, @fdtxt, @folio, @banco, @foto, @mot, @est, 0, NOW(),
                             @msg)",
                    Datos.Parametros(
                        "@fecha", Date.Now, "@usuario", Sesion.NombreUsuarioActual,
                        "@cli", clienteId, "@nom", Recortar(nombre, 120), "@ids", enLista,
                        "@fpago", rango("fecha"), "@importe", Convert.ToDecimal(rango("total")),
                        "@fa", formaAntes, "@fatxt", Recortar(ReferenciaPago.DescripcionForma(formaAntes), 60),
                        "@fd", formaNueva, "@fdtxt", Recortar(ReferenciaPago.DescripcionForma(formaNueva), 60),
                        "@folio", If(respaldo Is Nothing, "", Recortar(respaldo.Folio, 60)),
                        "@banco", If(respaldo Is Nothing, "", Recortar(respaldo.CuentaAbono, 60)),
                        "@foto", If(conComprobante, 1, 0), "@mot", Recortar(motivo, 255),
                        "@est", EstadoAplicado, "@msg", aviso))
                ' This reads on the same connection and inside the transaction, so it returns the
                ' id of the forma_correccion row just inserted. The dialog shows that id as the
                ' folio.
                Dim solicitud = Datos.EscalarEntero(conn, tx, "SELECT LAST_INSERT_ID()", Nothing, 0)
                tx.Commit()
                Return solicitud
            Catch
                ' Errors from Rollback are swallowed so that Throw re-raises the original
                ' exception.
                Try : tx.Rollback() : Catch : End Try
                Throw
            End Try
        End Using
    End Function

    ''' <summary> Lo que no ha salido a Telegram todavía. </summary>
    Public Function PorAvisar(ByVal conn As MySqlConnection) As DataTable
        ' Results come oldest first, so notices go out in the order the corrections were made.
        Return Datos.Consultar(conn,
            "SELECT id, fecha, usuario, cliente_id, nombre, pagos_ids, importe,
                    forma_antes, forma_antes_txt, forma_despues, forma_despues_txt,
                    folio, banco, tiene_comprobante, motivo, mensaje
               FROM forma_correccion WHERE avisado = 0 ORDER BY fecha", Nothing)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. Otherwise text is cut to tope characters, so
    ''' Recortar("abcdef", 4) gives "abcd" and shorter text is returned unchanged.
    ''' </summary>
    Private Function Recortar(ByVal texto As String, ByVal tope As Integer) As String
        If texto Is Nothing Then Return ""
        Return If(texto.Length <= tope, texto, texto.Substring(0, tope))
    End Function

End Module
