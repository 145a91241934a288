Imports MySql.Data.MySqlClient

''' <summary>
''' Bitácora de CADA APARATO: cada movimiento con su fecha, y con llave
''' por la mac.
'''
''' La mac es la identidad del aparato: no cambia aunque cambie de
''' dueño, así que su historia sobrevive a la baja del cliente.
'''
''' Los movimientos posibles:
'''
''' <list type="bullet">
''' <item><description><b>INSTALADO</b> — el aparato está con un cliente.</description></item>
''' <item><description><b>RETIRADO</b> — se recogió y puede reinstalarse.</description></item>
''' <item><description><b>REINSTALADO</b> — vuelve a estar con un cliente.</description></item>
''' <item><description><b>NO_RECUPERADO</b> — se quedó con el cliente.</description></item>
''' <item><description><b>BAJA</b> — el aparato ya no sirve.</description></item>
''' <item><description><b>PERDIDA</b> — el cliente no lo entregó.</description></item>
''' </list>
''' </summary>
Public Module EquipoBitacora

    ' Los movimientos posibles.
    Public Const Instalado As String = "INSTALADO"
    Public Const Retirado As String = "RETIRADO"
    Public Const Reinstalado As String = "REINSTALADO"
    Public Const NoRecuperado As String = "NO_RECUPERADO"
    Public Const Baja As String = "BAJA"
    ''' <summary>
    ''' A movement is stored as whatever text the caller passes. These constants are the values
    ''' EnPalabras knows how to translate.
    ''' </summary>
    Public Const Perdida As String = "PERDIDA"   'no la recuperamos: se considera perdida

    ''' <summary>Qué es, en palabras llanas, un movimiento.</summary>
    Public Function EnPalabras(movimiento As String) As String
        ' The value is upper-cased so that lower-case stored movements still match. Unknown values
        ' come back unchanged, and Nothing becomes "".
        Select Case (If(movimiento, "")).ToUpperInvariant()
            Case Instalado : Return "Instalado"
            Case Retirado : Return "Retirado (recuperado)"
            Case Reinstalado : Return "Reinstalado"
            Case NoRecuperado : Return "NO RECUPERADO — se quedó con el cliente"
            Case Baja : Return "Baja — ya no sirve"
            Case Perdida : Return "PERDIDA — el cliente no la entregó"
            Case Else : Return If(movimiento, "")
        End Select
    End Function

    ''' <summary>
    ''' Same rule as in BajaBitacora: the CREATE runs once per process unless forzar is passed.
    ''' </summary>
    Private _verificado As Boolean = False

    Public Sub Asegurar(conn As MySqlConnection, Optional forzar As Boolean = False)
        If SoloConsulta Then Exit Sub
        If _verificado AndAlso Not forzar Then Exit Sub
        Datos.Ejecutar(conn,
            "
            CREATE TABLE IF NOT EXISTS `equipo_bitacora` (
                `id` int NOT NULL AUTO_INCREMENT,
                `mac` varchar(20) NOT NULL COMMENT 'La identidad del aparato: no cambia aunque cambie de dueño',
                `fecha` datetime NOT NULL,
                `movimiento` varchar(20) NOT NULL COMMENT 'INSTALADO/RETIRADO/REINSTALADO/NO_RECUPERADO/BAJA',
                `cliente_id` int DEFAULT NULL COMMENT 'Puede quedar huérfano: el cliente se va al baúl',
                `cliente_nombre` varchar(120) DEFAULT NULL COMMENT 'Copiado a propósito, para que sobreviva a la baja',
                `comunidad` varchar(60) DEFAULT NULL,
                `ip` varchar(20) DEFAULT NULL,
                `marca` varchar(30) DEFAULT NULL,
                `modelo` varchar(60) DEFAULT NULL,
                `usuario` varchar(60) DEFAULT NULL,
                `nota` varchar(255) DEFAULT NULL,
                PRIMARY KEY (`id`),
                KEY `idx_equipo_bitacora_mac` (`mac`, `fecha`),
                KEY `idx_equipo_bitacora_mov` (`movimiento`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)
        ' This is only reached after a successful CREATE, so a failure leaves the flag False and
        ' the next call tries again.
        _verificado = True
    End Sub


    ''' <summary>
    ''' Anota un movimiento en la bitácora de LA ANTENA. Nunca corta lo
    ''' que la llamó: si algo falla acá, el error se traga y el llamador
    ''' sigue.
    ''' </summary>
    Public Sub Anotar(conn As MySqlConnection,
                      mac As String, movimiento As String,
                      Optional clienteId As Integer = 0,
                      Optional clienteNombre As String = "",
                      Optional comunidad As String = "",
                      Optional ip As String = "",
                      Optional marca As String = "",
                      Optional modelo As String = "",
                      Optional nota As String = "")
        ' The Try also covers Asegurar and the normalization, so a failure to create the table is
        ' swallowed as well.
        Try
            ' Sin mac no hay a qué anotar: el aparato es el lazo.
            Dim m As String = MikrotikServicio.NormalizarMac(mac)
            ' The mac is saved in the form NormalizarMac returns. HistorialDe and ResumenDe
            ' normalize theirs the same way so that lookups match.
            If m = "" Then Exit Sub

            Asegurar(conn)

            Datos.Ejecutar(conn,
                "
                INSERT INTO equipo_bitacora
                    (mac, fecha, movimiento, cliente_id, cliente_nombre, comunidad, ip,
                     marca, modelo, usuario, nota)
                VALUES (@mac, @fecha, @mov, @cliente, @nombre, @comunidad, @ip,
                        @marca, @modelo, @usuario, @nota)",
                Parametros(New Object() {
                    "@mac", m, "@fecha", Date.Now, "@mov", movimiento,
                    "@cliente", If(clienteId > 0, CObj(clienteId), Nothing),
                    "@nombre", Recortar(clienteNombre, 120),
                    "@comunidad", Recortar(comunidad, 60),
                    "@ip", Recortar(ip, 20),
                    "@marca", Recortar(marca, 30),
                    "@modelo", Recortar(modelo, 60),
                    "@usuario", Recortar(NombreUsuarioActual, 60),
                    "@nota", Recortar(nota, 255)}))
        Catch
            ' La bitácora del aparato no es indispensable.
        End Try
    End Sub

    ''' <summary>
    ''' Igual que <c>Anotar</c>, pero abre su propia conexión. Tampoco
    ''' corta al que la llamó si algo falla.
    ''' </summary>
    Public Sub AnotarSuelto(mac As String, movimiento As String,
                            Optional clienteId As Integer = 0,
                            Optional clienteNombre As String = "",
                            Optional comunidad As String = "",
                            Optional ip As String = "",
                            Optional marca As String = "",
                            Optional modelo As String = "",
                            Optional nota As String = "")
        ' The Try also covers AbrirConexion, so even a failed connection never reaches the caller.
        Try
            Using conn As MySqlConnection = AbrirConexion()
                Anotar(conn, mac, movimiento, clienteId, clienteNombre,
                       comunidad, ip, marca, modelo, nota)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>La historia de un aparato, del movimiento más nuevo al más viejo.</summary>
    Public Function HistorialDe(conn As MySqlConnection, mac As String) As DataTable
        Asegurar(conn)
        ' When two movements share the same second, the higher id is treated as the later one.
        Return Datos.Consultar(conn,
            "SELECT fecha, movimiento, cliente_nombre, comunidad, ip, marca, modelo,
                    usuario, nota
               FROM equipo_bitacora
              WHERE mac = @mac
              ORDER BY fecha DESC, id DESC",
            Parametros(New Object() {"@mac", MikrotikServicio.NormalizarMac(mac)}))
    End Function

    ''' <summary>
    ''' En qué terminó cada equipo: el último movimiento de cada mac, nada
    ''' más. Opcionalmente, solo los que terminaron en un movimiento dado.
    ''' </summary>
    Public Function EstadoDeCadaEquipo(conn As MySqlConnection,
                                       Optional soloMovimiento As String = "") As DataTable
        Asegurar(conn)
        ' The filter runs after the join to each mac's last row. A device only appears if its
        ' latest movement matches, not any earlier one. Passing Nothing also counts as "" and
        ' means no filter.
        Dim filtro As String = If(soloMovimiento = "", "", " WHERE b.movimiento = @mov")
        Return Datos.Consultar(conn,
            "SELECT b.mac, b.fecha, b.movimiento, b.cliente_nombre, b.comunidad, b.ip,
                    b.marca, b.modelo, b.usuario, b.nota
               FROM equipo_bitacora b
               INNER JOIN (SELECT mac, MAX(id) AS ultimo
                             FROM equipo_bitacora GROUP BY mac) u
                       ON u.ultimo = b.id" & filtro & "
              ORDER BY b.fecha DESC",
            If(soloMovimiento = "", Nothing, Parametros(New Object() {"@mov", soloMovimiento})))
    End Function

    Public Function SinRecuperar(conn As MySqlConnection) As DataTable
        Return EstadoDeCadaEquipo(conn, NoRecuperado)
    End Function

    ''' <summary>
    ''' Equipos perdidos: aquellos cuyo último movimiento es PERDIDA.
    ''' </summary>
    Public Function Perdidas(conn As MySqlConnection) As DataTable
        Return EstadoDeCadaEquipo(conn, Perdida)
    End Function

    ''' <summary>
    ''' Una línea con el último movimiento de un aparato:
    ''' "Retirado (recuperado) · cliente · 31/08/2022".
    ''' </summary>
    Public Function ResumenDe(conn As MySqlConnection, mac As String) As String
        ' Any error returns "", the same as a mac with no history.
        Try
            Asegurar(conn)
            Dim t As DataTable = Datos.Consultar(conn,
                "SELECT fecha, movimiento, COALESCE(cliente_nombre,'') AS quien
                   FROM equipo_bitacora WHERE mac = @mac
                  ORDER BY fecha DESC, id DESC LIMIT 1",
                Parametros(New Object() {"@mac", MikrotikServicio.NormalizarMac(mac)}))
            If t.Rows.Count = 0 Then Return ""
            Dim r As DataRow = t.Rows(0)
            Dim quien As String = Convert.ToString(r("quien"))
            ' This gives, for example, "Retirado (recuperado) · <client> · dd/MM/yyyy". The middle
            ' part is left out when no client name was saved.
            Return String.Format("{0}", EnPalabras(Convert.ToString(r("movimiento")))) &
                   If(quien = "", "", String.Format(" · {0}", quien)) &
                   String.Format(" · {0:dd/MM/yyyy}", Convert.ToDateTime(r("fecha")))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' This trims spaces and turns blank or null text into Nothing instead of "", so empty fields
    ''' are not saved as blank strings.
    ''' </summary>
    Private Function Recortar(texto As String, tope As Integer) As String
        If texto Is Nothing Then Return Nothing
        Dim t As String = texto.Trim()
        If t = "" Then Return Nothing
        Return If(t.Length <= tope, t, t.Substring(0, tope))
    End Function

End Module
