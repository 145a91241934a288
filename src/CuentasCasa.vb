Imports MySql.Data.MySqlClient

''' <summary>
''' Las cuentas de la CASA: la alcancia, la reserva, la caja chica del
''' negocio. A donde le cae el dinero al cliente.
'''
''' Este bloque administra el catalogo: darlas de alta, corregirlas y dejar
''' claro a que forma de pago pertenece cada una. Las terminaciones se
''' comparan contra los ultimos digitos del comprobante.
''' </summary>
Public Module CuentasCasa

    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        ' In read-only mode nothing is created or seeded and the flag stays False, so every later
        ' call also returns here.
        If SoloConsulta Then Return
        ' After the first full pass the table is taken as ready for the rest of the process. Only
        ' forzar repeats the CREATE and the seeding check.
        If _verificado AndAlso Not forzar Then Return

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `cuenta_casa` (
                `id` int NOT NULL AUTO_INCREMENT,
                `alias` varchar(60) NOT NULL,
                `banco` varchar(40) DEFAULT NULL,
                `tipo` varchar(12) NOT NULL DEFAULT 'CUENTA' COMMENT 'CUENTA | CLABE | TARJETA',
                `numero` varchar(24) NOT NULL COMMENT 'El numero completo, el que se le dicta al cliente',
                `terminacion` varchar(8) NOT NULL COMMENT 'Ultimos digitos: lo unico que trae el comprobante',
                `forma_pago_id` int DEFAULT NULL COMMENT 'A que forma de pago le cae aqui el dinero',
                `titular` varchar(80) DEFAULT NULL,
                `como_aparece` varchar(400) DEFAULT NULL COMMENT 'Con que concepto se ve el dinero del cliente en el estado de cuenta',
                `activa` tinyint(1) NOT NULL DEFAULT '1',
                `orden` int NOT NULL DEFAULT '100',
                `notas` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_cuenta_casa_forma` (`forma_pago_id`, `activa`),
                KEY `idx_cuenta_casa_terminacion` (`terminacion`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        Sembrar(conn)
        ' The flag is set only after seeding returns. If the CREATE or Sembrar fails, the next
        ' call tries again.
        _verificado = True
    End Sub

    ''' <summary>
    ''' La instalacion arranca con tres cuentas. Si la tabla ya trajo las
    ''' suyas, no se mete nada: se respeta.
    ''' </summary>
    Private Sub Sembrar(conn As MySqlConnection)
        Dim existe = Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM cuenta_casa", Nothing, 0)
        ' Any row, even an inactive one, means the installation already has its accounts. Seeding
        ' only runs on an empty table.
        If existe > 0 Then Return

        ' Either id is 0 when no payment method matches. The seeded account is then stored with a
        ' NULL forma_pago_id.
        Dim formaTransfer = IdDeForma(conn, "TRANSFER")
        Dim formaOxxo = IdDeForma(conn, "OXXO")

        ' La manera mas limpia de recibirlo: por CLABE SPEI. Llega el mismo dia.
        Sembrar(conn, "CLABE SPEI", "BBVA", "CLABE", "012215001234567894",
                formaTransfer, 10,
                "Cuando el cliente transfiere desde OTRO banco. Se refleja el mismo dia.",
                "SPEI recibido")

        ' La misma cuenta, registrada por su numero. Es por donde le cae al
        ' cliente cuando transfiere DESDE BBVA, o cuando llega a la practicaja
        ' y deposita en efectivo en ventanilla.
        Sembrar(conn, "Cuenta BBVA", "BBVA", "CUENTA", "0123456789",
                formaTransfer, 20,
                "Cuando transfiere desde BBVA, o deposita efectivo en ventanilla o practicaja.",
                "Pago cuenta de terceros  (transfiere desde BBVA)" & vbCrLf &
                "Deposito de tercero  ·  Su pago en efectivo  (efectivo en ventanilla)")

        ' El OXXO abona a la TARJETA, no a la cuenta. Son dos casillas
        ' distintas del banco y por eso entran aqui como una cuenta mas.
        Sembrar(conn, "Tarjeta (OXXO)", "BBVA", "TARJETA", "4000123412341234",
                formaOxxo, 30,
                "Los pagos en OXXO abonan a la TARJETA, no a la cuenta.",
                "Su pago oxxo<tienda>  —  y en NEGATIVO: en una tarjeta el dinero que entra es un pago a la tarjeta, no un abono. La tienda va pegada al concepto (oxxovillagran, oxxo aldama...), que es lo que lo casa con la casilla Tienda.")
    End Sub

    Private Sub Sembrar(conn As MySqlConnection, alias_ As String, banco As String,
                        tipo As String, numero As String, formaPagoId As Integer, orden As Integer,
                        Optional notas As String = "", Optional comoAparece As String = "")
        ' The termination is always derived from the number here, so both columns agree from the
        ' start. An id of 0 or less goes in as NULL.
        Datos.Ejecutar(conn,
            "INSERT INTO cuenta_casa (alias, banco, tipo, numero, terminacion, forma_pago_id,
                                      titular, activa, orden, notas, como_aparece)
             VALUES (@alias, @banco, @tipo, @numero, @termina, @forma, @titular, 1, @orden, @notas, @aparece)",
            Datos.Parametros("@alias", alias_, "@banco", banco, "@tipo", tipo, "@numero", numero,
                             "@termina", TerminacionDe(numero),
                             "@forma", If(formaPagoId > 0, CObj(formaPagoId), DBNull.Value),
                             "@titular", "JUANA EJEMPLO LOPEZ", "@orden", orden,
                             "@notas", notas, "@aparece", comoAparece))
    End Sub

    ''' <summary>
    ''' Busca la forma de pago por su descripcion, para no escribir el id a
    ''' mano y depender de como haya sido la carga en cada instalacion.
    ''' </summary>
    Private Function IdDeForma(conn As MySqlConnection, contiene As String) As Integer
        ' MIN over no rows is NULL, so COALESCE turns "not found" into 0. With several matches the
        ' lowest id wins, and the LIKE matches the text anywhere in the upper-cased description.
        Return Datos.EscalarEntero(conn,
            "SELECT COALESCE(MIN(id), 0) FROM formapagos WHERE UPPER(descripcion) LIKE @texto",
            Datos.Parametros("@texto", "%" & contiene.ToUpperInvariant() & "%"), 0)
    End Function

    ''' <summary>
    ''' Los ultimos 4 digitos de lo que se le dicta al cliente: el unico
    ''' pedazo que trae el comprobante.
    ''' </summary>
    Public Function TerminacionDe(numero As String) As String
        ' Every character that is not a digit is dropped, and Nothing becomes empty. Example:
        ' "4000 1234-5678 9012" gives "9012", and "12 3" gives "123" because fewer than four
        ' digits are returned whole.
        Dim soloDigitos = New String((numero & "").Where(AddressOf Char.IsDigit).ToArray())
        If soloDigitos.Length <= 4 Then Return soloDigitos
        Return soloDigitos.Substring(soloDigitos.Length - 4)
    End Function


    ''' <summary>
    ''' Las cuentas que le dicen a un cliente para ESTA forma de pago: el
    ''' cliente debe pagarle a la que le toca, no a una que se invente.
    ''' </summary>
    Public Function DeLaForma(formaPagoId As Integer, Optional soloActivas As Boolean = True) As List(Of CuentaCasa)
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            Return Leer(Datos.Consultar(conn,
                "SELECT * FROM cuenta_casa
                  WHERE forma_pago_id = @forma" &
                  If(soloActivas, " AND activa = 1", "") & "
                  ORDER BY orden, alias",
                Datos.Parametros("@forma", formaPagoId)))
        End Using
    End Function

    ''' <summary>
    ''' Todas las cuentas, para el formulario de mantenimiento.
    ''' </summary>
    Public Function Todas(Optional soloActivas As Boolean = False) As List(Of CuentaCasa)
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            Return Leer(Datos.Consultar(conn,
                "SELECT * FROM cuenta_casa" &
                If(soloActivas, " WHERE activa = 1", "") &
                " ORDER BY activa DESC, orden, alias", Nothing))
        End Using
    End Function

    Private Function Leer(tabla As DataTable) As List(Of CuentaCasa)
        Dim lista As New List(Of CuentaCasa)
        For Each r As DataRow In tabla.Rows
            lista.Add(New CuentaCasa With {
                .Id = Convert.ToInt32(r("id")),
                .Alias_ = Convert.ToString(r("alias")),
                .Banco = Convert.ToString(r("banco")),
                .Tipo = Convert.ToString(r("tipo")),
                .Numero = Convert.ToString(r("numero")),
                .Terminacion = Convert.ToString(r("terminacion")),
                .FormaPagoId = If(r.IsNull("forma_pago_id"), 0, Convert.ToInt32(r("forma_pago_id"))),
                .Titular = Convert.ToString(r("titular")),
                .ComoAparece = Convert.ToString(r("como_aparece")),
                .Activa = Convert.ToInt32(r("activa")) = 1,
                .Notas = Convert.ToString(r("notas"))})
        Next
        Return lista
    End Function


    Public Enum Veredicto
        Correcta          ' es la cuenta de la casa de esa forma de pago, o una sin forma asignada
        OtraDeLaCasa      ' es nuestra, pero para otra forma
        DadaDeBaja        ' era nuestra, ya no
        Desconocida       ' no la tenemos registrada
        SinDatos          ' no hay terminacion o todavia no se dan de alta las cuentas
    End Enum

    ''' <summary>
    ''' Juzga la terminacion capturada de un comprobante contra las cuentas
    ''' de la casa, con la forma de pago del flujo ya definida (transfer,
    ''' oxxo, etc.).
    '''
    ''' El flujo amarra UNA sola clase de pago: el transfer llega por SPEI a
    ''' la cuenta de BBVA, el oxxo abona a la tarjeta. Por eso un desfase aqui
    ''' indica que el cliente mando la plata a otro lado. No se rechaza el
    ''' pago: el dinero ya entro.
    ''' </summary>
    Public Function Juzgar(formaPagoId As Integer, terminacionCapturada As String) As (Veredicto As Veredicto, Cuenta As CuentaCasa)
        ' The captured text goes through the same normalisation as the stored number, so
        ' "****1234" compares equal to a stored "1234".
        Dim term = TerminacionDe(terminacionCapturada)
        If term = "" Then Return (Veredicto.SinDatos, Nothing)

        ' Inactive accounts are included. Without them a retired account could not be told apart
        ' from an unknown one.
        Dim cuentas = Todas()
        If cuentas.Count = 0 Then Return (Veredicto.SinDatos, Nothing)

        ' Nothing keeps terminations unique, so several accounts may match. An active match is
        ' preferred over any inactive one.
        Dim coinciden = cuentas.Where(Function(c) c.Terminacion = term).ToList()
        If coinciden.Count = 0 Then Return (Veredicto.Desconocida, Nothing)

        Dim cuenta = If(coinciden.FirstOrDefault(Function(c) c.Activa AndAlso (c.FormaPagoId = formaPagoId OrElse c.FormaPagoId = 0)),
                        coinciden.FirstOrDefault(Function(c) c.Activa))
        If cuenta Is Nothing Then Return (Veredicto.DadaDeBaja, coinciden.First())
        ' An account with no payment method assigned is accepted for any method.
        If cuenta.FormaPagoId = formaPagoId OrElse cuenta.FormaPagoId = 0 Then
            Return (Veredicto.Correcta, cuenta)
        End If
        Return (Veredicto.OtraDeLaCasa, cuenta)
    End Function

    Public Sub Guardar(cuenta As CuentaCasa)
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            ' Every text property must be non-Nothing because each one is trimmed. Tipo is
            ' upper-cased to match CUENTA, CLABE and TARJETA. The termination is recomputed from
            ' the number so it cannot drift from it.
            Dim p = Datos.Parametros("@alias", cuenta.Alias_.Trim(), "@banco", cuenta.Banco.Trim(),
                "@tipo", cuenta.Tipo.Trim().ToUpperInvariant(), "@numero", cuenta.Numero.Trim(),
                "@termina", TerminacionDe(cuenta.Numero),
                "@forma", If(cuenta.FormaPagoId > 0, CObj(cuenta.FormaPagoId), DBNull.Value),
                "@titular", cuenta.Titular.Trim(), "@activa", If(cuenta.Activa, 1, 0),
                "@notas", cuenta.Notas.Trim(), "@aparece", cuenta.ComoAparece.Trim(), "@id", cuenta.Id)
            ' An Id above 0 updates and anything else inserts. orden is never written here:
            ' inserts take the column default of 100 and updates keep the stored order.
            If cuenta.Id > 0 Then
                Datos.Ejecutar(conn,
                    "UPDATE cuenta_casa SET alias=@alias, banco=@banco, tipo=@tipo, numero=@numero,
                            terminacion=@termina, forma_pago_id=@forma, titular=@titular,
                            activa=@activa, notas=@notas, como_aparece=@aparece
                      WHERE id=@id", p)
            Else
                Datos.Ejecutar(conn,
                    "INSERT INTO cuenta_casa (alias, banco, tipo, numero, terminacion,
                                              forma_pago_id, titular, activa, notas, como_aparece)
                     VALUES (@alias, @banco, @tipo, @numero, @termina, @forma, @titular, @activa, @notas, @aparece)", p)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Accounts are only deactivated, never deleted, so Juzgar can still report them as DadaDeBaja.
    ''' </summary>
    Public Sub DarDeBaja(id As Integer, Optional motivo As String = "")
        Using conn = Datos.AbrirConexion()
            Asegurar(conn)
            ' The reason is appended to the existing notes. Example: "cerrada" on notes "X" gives
            ' "X cerrada". On NULL notes, TRIM removes the leading space.
            Datos.Ejecutar(conn,
                "UPDATE cuenta_casa SET activa = 0,
                        notas = TRIM(CONCAT(COALESCE(notas,''), ' ', @motivo))
                  WHERE id = @id",
                Datos.Parametros("@id", id, "@motivo", motivo))
        End Using
    End Sub

End Module
