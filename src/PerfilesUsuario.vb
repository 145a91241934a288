Imports MySql.Data.MySqlClient

''' <summary>
''' Perfiles de los usuarios del sistema y la política de permisos que se
''' deriva de ellos (spec §2.8). Son DOS perfiles por ahora:
'''
'''  - <b>ADMIN</b> (y el interno <c>supervisor</c>, que entra inicialmente):
'''    ve y hace TODO, sin candados.
'''  - <b>COLABORADOR</b>: ve TODO lo del día a día (clientes, contratos,
'''    pagos, suspensión, soporte) y NO ve lo financiero consolidado ni la
'''    gestión del sistema; sólo los cortes periódicos DIARIOS.
'''
'''  El perfil es POR USUARIO, ajustable por el administrador a posteriori; al
'''  crear un usuario el perfil inicial lo dicta el checkbox de la pantalla de
'''  altas. El supervisor, siempre ADMIN.
'''
''' El perfil vive en <c>usuarios.perfil</c> (columna VARCHAR). Los PERMISOS
''' efectivos, en cambio, viven en la tabla <c>permisos</c> (una fila por
''' usuario y formulario, columna <c>puede_abrir</c>): así la pantalla de
''' permisos sigue siendo la única fuente de verdad para «quién ve qué».
''' <see cref="AplicarPermisos"/> vuelca la política del perfil a esa tabla,
''' para inicializar un usuario nuevo en su perfil y para el botón de la
''' pantalla de permisos que devuelve a un usuario al arquetipo de su perfil.
''' </summary>
Public Module PerfilesUsuario

    ''' <summary>Perfil con autoridad total.</summary>
    Public Const Administrador As String = "ADMIN"
    ''' <summary>Perfil operativo: el día a día, sin lo financiero ni la
    ''' gestión del sistema.</summary>
    Public Const Colaborador As String = "COLABORADOR"

    ''' <summary>Procedimientos que un COLABORADOR no debe ver nunca (lo
    ''' financiero y la gestión del sistema). Por <c>clave</c> del catálogo de
    ''' permisos.</summary>
    Public ReadOnly Property Vedadas As String()
        Get
            ' A new array is built on every read, so no caller can alter the list. Adding a key
            ' here takes that form away from a collaborator on the next AplicarPermisos.
            Return {
                "repPagos", "repPagMes", "reportePagosSimple",
                "reportePagosConsolidado", "resumenMensual",
                "conciliacionBancaria", "corteMensual", "IngresosEgresos",
                "cajaGeneral",
                "permisos", "altaUsuarios", "mantenimientoBD",
                "empresaConfig", "contratoPlantilla",
                "mikrotikConfig", "planes", "baul", "cuentasPago",
                "apiConfig"}
        End Get
    End Property

    ''' <summary>¿La clave es una de las vedadas a un colaborador?</summary>
    Public Function EsVedadaParaColaborador(clave As String) As Boolean
        ' A null key counts as allowed. Matching ignores case, so "PERMISOS" matches "permisos".
        Return clave IsNot Nothing AndAlso Vedadas.Contains(clave, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Normaliza un perfil a <see cref="Administrador"/> o
    ''' <see cref="Colaborador"/>; cualquier valor desconocido cae a
    ''' <c>ADMIN</c>.</summary>
    Public Function Normalizar(perfil As String) As String
        ' Only "COLABORADOR", after trimming and uppercasing, gives Colaborador: " colaborador "
        ' does, while null, "" or any other text gives ADMIN. The invariant culture keeps the
        ' uppercasing independent of the machine's regional settings.
        If perfil IsNot Nothing AndAlso perfil.Trim().ToUpperInvariant() = Colaborador Then Return Colaborador
        Return Administrador
    End Function

    ' ---------------------------------------------------------------- Periodo
    ' El día de CORTE de la empresa lo elige el administrador (spec §2.8:
    ' "día 20 cada mes; el administrador lo ajusta"). Esta es la ÚNICA
    ' lectura/cálculo de ese día; lo demás lo consulta aquí.

    ''' <summary>Día de corte (1..28) leído una sola vez de la empresa; se
    ''' mantiene en memoria hasta que <see cref="OlvidarDiaInicio"/> lo
    ''' suelta.</summary>
    Private _diaInicio As Integer = 0

    ''' <summary>La última fecha de corte (día configurado del mes) que no es
    ''' futura respecto a <paramref name="hoy"/>: la frontera del periodo
    ''' actual. Se acota a 1..28 para que el mismo número de día exista en
    ''' febrero.</summary>
    Public Function InicioDelPeriodo(hoy As Date, diaInicio As Integer) As Date
        ' Clamp the day: 0 or a negative becomes 1, and 31 becomes 28.
        Dim d As Integer = Math.Min(Math.Max(diaInicio, 1), 28)
        Dim inicioEsteMes As Date = New Date(hoy.Year, hoy.Month,
                                             Math.Min(d, Date.DaysInMonth(hoy.Year, hoy.Month)))
        ' The comparison uses the date only, so any time on the cutoff day already falls in the
        ' new period. With a cutoff of 20, the 25th of a month gives the 20th of that month, and
        ' the 15th gives the 20th of the previous month.
        If hoy.Date >= inicioEsteMes Then Return inicioEsteMes
        ' Subtracting one month from January lands in December of the previous year. Only the year
        ' and month of prev are used, so its day does not matter.
        Dim prev As Date = hoy.AddMonths(-1)
        Return New Date(prev.Year, prev.Month, Math.Min(d, Date.DaysInMonth(prev.Year, prev.Month)))
    End Function

    ''' <summary>Inicio del periodo actual (el día-de-corte configurado más
    ''' reciente) para <c>hoy</c>.</summary>
    Public Function InicioDelPeriodoActual() As Date
        ' Date.Today reads the local clock of the machine.
        Return InicioDelPeriodo(Date.Today, DiaInicioPeriodoConfigurado())
    End Function

    ''' <summary>El día de corte (1..28), leído una sola vez de la empresa;
    ''' default 20 (spec §2.8) si la columna está vacía o la conexión
    ''' falla.</summary>
    Public Function DiaInicioPeriodoConfigurado() As Integer
        ' 0 means not read yet. A cached value is never 0, because every path below leaves at
        ' least 20.
        If _diaInicio > 0 Then Return _diaInicio
        Try
            Using conn = Datos.AbrirConexion()
                _diaInicio = DatosEmpresa.Obtener(conn).DiaInicioPeriodo
            End Using
        Catch
            ' Any exception is swallowed, and the fallback is cached as well, so the database is
            ' not read again until OlvidarDiaInicio.
            _diaInicio = 20
        End Try
        ' This covers a stored 0 or negative. A stored value above 28 is returned as it is; only
        ' InicioDelPeriodo clamps it.
        If _diaInicio <= 0 Then _diaInicio = 20
        Return _diaInicio
    End Function

    ''' <summary>Suelta el caché del día de corte, para que un cambio del
    ''' administrador tenga efecto en la próxima consulta (spec §2.8).</summary>
    Public Sub OlvidarDiaInicio()
        ' The next call to DiaInicioPeriodoConfigurado reads the company record again.
        _diaInicio = 0
    End Sub

    ' --------------------------------------------------------------- Esquema

    ''' <summary>Garantiza la columna <c>usuarios.perfil</c>. Idempotente: solo
    ''' la añade si falta, y no hace nada en modo de solo consulta.</summary>
    Public Sub Asegurar(conn As MySqlConnection)
        ' In read-only mode the column is never added, so later reads may fail; Del turns that
        ' failure into ADMIN.
        If variables.SoloConsulta Then Exit Sub
        ' DATABASE() limits the check to the current schema. A count of 0 means the column is
        ' missing.
        If Datos.EscalarEntero(conn,
                               "SELECT COUNT(*) FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'usuarios' AND COLUMN_NAME = 'perfil'", Nothing, 0) <= 0 Then
            ' With DEFAULT 'ADMIN', every existing user becomes ADMIN when the column appears,
            ' which matches the fallback of Normalizar.
            Datos.Ejecutar(conn, "ALTER TABLE `usuarios` ADD COLUMN `perfil` varchar(20) NOT NULL DEFAULT 'ADMIN' COMMENT 'ADMIN | COLABORADOR (ver PerfilesUsuario.vb)'", Nothing)
        End If
    End Sub

    ' ----------------------------------------------------- Lectura / escritura

    ''' <summary>El perfil del usuario. Cualquier fallo (sin columna, sin el
    ''' registro, base inaccesible) se resuelve a <see cref="Administrador"/>:
    ''' la regla de la instalación, en duda, es no recortar a nadie de lo que
    ''' ya ve.</summary>
    Public Function Del(conn As MySqlConnection, usuarioId As Integer) As String
        Try
            ' The column is ensured first, so that in writable mode the SELECT does not fail
            ' because the column is missing.
            Asegurar(conn)
            Return Normalizar(Convert.ToString(Datos.Escalar(conn,
                                               "SELECT perfil FROM usuarios WHERE id = @id",
                                               Datos.Parametros("@id", usuarioId))))
        Catch
            ' A missing row also ends as ADMIN: Convert.ToString gives an empty string for Nothing
            ' or DBNull, and Normalizar maps that to ADMIN.
            Return Administrador
        End Try
    End Function

    ''' <summary>Anota el perfil del usuario (el de la pantalla de altas y el
    ''' de un ajuste posterior por el administrador).</summary>
    Public Sub Guardar(conn As MySqlConnection, usuarioId As Integer, perfil As String)
        ' An unknown profile is stored as ADMIN. An id that matches no row changes nothing and
        ' raises no error.
        Asegurar(conn)
        Datos.Ejecutar(conn, "UPDATE usuarios SET perfil = @perfil WHERE id = @id",
                       Datos.Parametros("@perfil", Normalizar(perfil), "@id", usuarioId))
    End Sub

    ''' <summary>Vuelca la política del <paramref name="perfil"/> a la tabla
    ''' <c>permisos</c> del <paramref name="usuarioId"/>, PARA TODOS los
    ''' formularios del catálogo <see cref="CatalogoFormularios.Formularios"/> (sólo los
    ''' que ya existan en la tabla <c>formularios</c>). Para
    ''' el ADMIN abre todos los formularios del catálogo; para un COLABORADOR
    ''' revoca los vedados (abre los demás). Devuelve cuántas filas movió o
    ''' creó.</summary>
    Public Function AplicarPermisos(conn As MySqlConnection, usuarioId As Integer,
                                    perfil As String) As Integer
        Asegurar(conn)
        Dim p As String = Normalizar(perfil)
        Dim movidas As Integer = 0
        ' Item1 serves both as nombre_formulario in the table and as the key checked against
        ' Vedadas, so the two must be spelled alike.
        For Each item In CatalogoFormularios.Formularios
            Dim formularioId As Integer = Datos.EscalarEntero(conn,
                "SELECT id FROM formularios WHERE nombre_formulario = @nombre",
                Datos.Parametros("@nombre", item.Item1), 0)
            If formularioId <= 0 Then Continue For   ' el formulario aún no está dado de alta
            If p = Administrador OrElse Not EsVedadaParaColaborador(item.Item1) Then
                ' A row is inserted only when none exists. An existing row that does not allow
                ' opening is set to allow it and counts as moved; otherwise it adds 0 to the count.
                movidas += Datos.Ejecutar(conn,
                    "INSERT INTO permisos (usuario_id, formulario_id, puede_abrir)
                     SELECT @usuario, @formulario, 1 FROM DUAL
                      WHERE NOT EXISTS (SELECT 1 FROM permisos
                                         WHERE usuario_id = @usuario AND formulario_id = @formulario)",
                    Datos.Parametros("@usuario", usuarioId, "@formulario", formularioId))
                movidas += Datos.Ejecutar(conn,
                    "UPDATE permisos SET puede_abrir = 1
                      WHERE usuario_id = @usuario AND formulario_id = @formulario
                        AND COALESCE(puede_abrir, 0) <> 1",
                    Datos.Parametros("@usuario", usuarioId, "@formulario", formularioId))
            Else
                ' Revoking removes the row. The count adds one for each row removed, or 0 when
                ' there was none.
                movidas += Datos.Ejecutar(conn,
                    "DELETE FROM permisos WHERE usuario_id = @usuario AND formulario_id = @formulario",
                    Datos.Parametros("@usuario", usuarioId, "@formulario", formularioId))
            End If
        Next
        ' Rows created, reopened or removed. 0 means every listed form was already registered in
        ' formularios matched the profile.
        Return movidas
    End Function

End Module
