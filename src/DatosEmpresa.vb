Imports System.IO
Imports MySql.Data.MySqlClient

''' <summary>
''' Ficha de la empresa: los datos que van en el encabezado del PDF (nombre,
''' propietario, RFC, datos de contacto y el logo). El sistema es de un solo
''' negocio, así que la tabla <c>empresa</c> solo guarda una fila (id = 1).
''' </summary>
Public Class FichaEmpresa
    Public Property Nombre As String = ""
    Public Property Propietario As String = ""
    Public Property Rfc As String = ""
    Public Property Domicilio As String = ""
    Public Property Poblacion As String = ""
    Public Property CodigoPostal As String = ""
    Public Property Telefono As String = ""
    Public Property Correo As String = ""
    Public Property SitioWeb As String = ""
    Public Property CostoInstalacion As Decimal = 1200
    ''' <summary>TR141: el periodo de cobro arranca el día de la fecha de entrada
    ''' de cada cliente; a la empresa le queda el día en que arrancan los pagos
    ''' (por defecto, el 20).</summary>
    Public Property DiaInicioPeriodo As Integer = 20

    Public Property Logo As Byte() = Nothing
    Public Property LogoNombre As String = ""

    Public ReadOnly Property TieneLogo As Boolean
        Get
            Return Logo IsNot Nothing AndAlso Logo.Length > 0
        End Get
    End Property
End Class

Public Module DatosEmpresa

    ''' <summary>Tamaño máximo aceptado para el logo, en bytes.</summary>
    Public Const MaximoBytesLogo As Integer = 2 * 1024 * 1024

    Private _verificado As Boolean = False

    ''' <summary>Crea la tabla de empresa si falta y garantiza su única fila.</summary>
    Public Sub Asegurar(conn As MySqlConnection)
        ' The flag is per process, so the schema checks run at most once per run. In read-only
        ' mode nothing is created or inserted.
        If _verificado OrElse SoloConsulta Then Exit Sub

        Datos.Ejecutar(conn, "
            CREATE TABLE IF NOT EXISTS `empresa` (
                `id` int NOT NULL,
                `nombre` varchar(120) DEFAULT NULL,
                `propietario` varchar(120) DEFAULT NULL,
                `rfc` varchar(20) DEFAULT NULL,
                `domicilio` varchar(200) DEFAULT NULL,
                `poblacion` varchar(120) DEFAULT NULL,
                `codigo_postal` varchar(10) DEFAULT NULL,
                `telefono` varchar(40) DEFAULT NULL,
                `correo` varchar(120) DEFAULT NULL,
                `sitio_web` varchar(120) DEFAULT NULL,
                `costo_instalacion` decimal(10,2) NOT NULL DEFAULT '1200.00',
                `dia_inicio_periodo` int NOT NULL DEFAULT '20' COMMENT 'Dia en que arranca el periodo de cobros',
                `logo` longblob,
                `logo_nombre` varchar(120) DEFAULT NULL,
                `actualizado` datetime DEFAULT NULL,
                PRIMARY KEY (`id`)
            ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb3", Nothing)

        ' TR141: una base que ya tenga la tabla (sin la columna del día) no
        ' recibe el cambio con el CREATE TABLE; se agrega a mano.
        Datos.Ejecutar(conn, "INSERT IGNORE INTO `empresa` (`id`) VALUES (1)", Nothing)
        AsegurarDiaDePeriodo(conn)
        _verificado = True
    End Sub

    ''' <summary>TR141: agrega el día de inicio de periodo a una base existente.</summary>
    Public Sub AsegurarDiaDePeriodo(conn As MySqlConnection)
        If SoloConsulta Then Exit Sub
        ' MySQL's ALTER TABLE has no IF NOT EXISTS for columns, so the column is looked up first.
        ' Adding it a second time would fail as a duplicate column.
        If Datos.EscalarEntero(conn, "SELECT COUNT(*) FROM information_schema.COLUMNS
              WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'empresa' AND COLUMN_NAME = 'dia_inicio_periodo'", Nothing, 0) <= 0 Then
            Datos.Ejecutar(conn, "ALTER TABLE `empresa` ADD COLUMN `dia_inicio_periodo` int NOT NULL DEFAULT '20' COMMENT 'Dia en que arranca el periodo de cobros'", Nothing)
        End If
    End Sub

    ''' <summary>Lee la ficha de la empresa.</summary>
    Public Function Obtener(conn As MySqlConnection) As FichaEmpresa
        Asegurar(conn)
        Dim dt = Datos.Consultar(conn, "SELECT * FROM empresa WHERE id = 1", Nothing)
        ' With no row 1, which can happen in read-only mode because Asegurar skips the insert, the
        ' defaults of a new FichaEmpresa are returned.
        If dt.Rows.Count = 0 Then Return New FichaEmpresa()

        Dim r = dt.Rows(0)
        ' The Contains checks let a table without these columns still load, falling back to 1200
        ' and 20. The logo column is read without that check.
        Return New FichaEmpresa With {
            .Nombre = Texto(r, "nombre"),
            .Propietario = Texto(r, "propietario"),
            .Rfc = Texto(r, "rfc"),
            .Domicilio = Texto(r, "domicilio"),
            .Poblacion = Texto(r, "poblacion"),
            .CodigoPostal = Texto(r, "codigo_postal"),
            .Telefono = Texto(r, "telefono"),
            .Correo = Texto(r, "correo"),
            .SitioWeb = Texto(r, "sitio_web"),
            .CostoInstalacion = If(r.Table.Columns.Contains("costo_instalacion") AndAlso Not r.IsNull("costo_instalacion"),
                                   Convert.ToDecimal(r("costo_instalacion")), 1200D),
            .DiaInicioPeriodo = If(r.Table.Columns.Contains("dia_inicio_periodo") AndAlso Not r.IsNull("dia_inicio_periodo"),
                                   Convert.ToInt32(r("dia_inicio_periodo")), 20),
            .LogoNombre = Texto(r, "logo_nombre"),
            .Logo = If(r.IsNull("logo"), Nothing, DirectCast(r("logo"), Byte()))
        }
    End Function

    ''' <summary>Guarda la ficha de la empresa. Si <paramref name="tocarLogo"/>
    ''' es falso no modifica el logo (sigue el que ya había).</summary>
    Public Sub Guardar(conn As MySqlConnection, ficha As FichaEmpresa, tocarLogo As Boolean)
        Asegurar(conn)
        Dim sql As String = "UPDATE empresa SET nombre=@nombre, propietario=@propietario, rfc=@rfc,
                    domicilio=@domicilio, poblacion=@poblacion, codigo_postal=@cp,
                    telefono=@telefono, correo=@correo, sitio_web=@web,
                    costo_instalacion=@instalacion, dia_inicio_periodo=@diaPeriodo, actualizado=@ahora"
        ' The logo columns are appended only when tocarLogo is set, so a save without a new logo
        ' leaves the stored bytes as they were. The parameters added below must follow the same
        ' condition.
        If tocarLogo Then sql &= ", logo=@logo, logo_nombre=@logoNombre"
        sql &= " WHERE id = 1"

        Using cmd As New MySqlCommand(sql, conn)
            With cmd.Parameters
                .AddWithValue("@nombre", ficha.Nombre.Trim())
                .AddWithValue("@propietario", ficha.Propietario.Trim())
                ' The RFC is always stored trimmed and in upper case.
                .AddWithValue("@rfc", ficha.Rfc.Trim().ToUpperInvariant())
                .AddWithValue("@domicilio", ficha.Domicilio.Trim())
                .AddWithValue("@poblacion", ficha.Poblacion.Trim())
                .AddWithValue("@cp", ficha.CodigoPostal.Trim())
                .AddWithValue("@telefono", ficha.Telefono.Trim())
                .AddWithValue("@correo", ficha.Correo.Trim())
                .AddWithValue("@web", ficha.SitioWeb.Trim())
                .AddWithValue("@instalacion", ficha.CostoInstalacion)
                ' Clamped to 1..28 so the start day exists in every month, February included. For
                ' example, 31 is stored as 28 and 0 as 1. The value in the ficha object itself is
                ' not changed.
                .AddWithValue("@diaPeriodo", Math.Min(Math.Max(ficha.DiaInicioPeriodo, 1), 28))
                .AddWithValue("@ahora", DateTime.Now)
                If tocarLogo Then
                    ' A ficha with no logo, or with an empty array, stores NULL and an empty name,
                    ' which erases the saved logo.
                    .AddWithValue("@logo", If(ficha.TieneLogo, CObj(ficha.Logo), DBNull.Value))
                    .AddWithValue("@logoNombre", If(ficha.TieneLogo, ficha.LogoNombre, ""))
                End If
            End With
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Convierte los bytes del logo en una imagen para pintarla en pantalla.</summary>
    Public Function LogoComoImagen(ficha As FichaEmpresa) As Image
        If ficha Is Nothing OrElse Not ficha.TieneLogo Then Return Nothing
        Try
            ' Image.FromStream needs its stream to stay open for as long as the image lives, so
            ' the MemoryStream is left undisposed. Bytes that are corrupt or not an image return
            ' Nothing instead of throwing.
            Return Image.FromStream(New MemoryStream(ficha.Logo))
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Texto(fila As DataRow, columna As String) As String
        ' A missing column and a NULL value both read as "".
        If Not fila.Table.Columns.Contains(columna) OrElse fila.IsNull(columna) Then Return ""
        Return Convert.ToString(fila(columna))
    End Function
End Module
