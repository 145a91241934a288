Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient

''' <summary>
''' One schema step. Sqls run in array order. AccionCondicional receives the connection for changes
''' that static SQL cannot express.
''' </summary>
Public Class DefinicionMigracion

    ''' Identificador único, en orden cronológico, p. ej. "2026_05_mikrotik_nas".
    Public Property Id As String = ""

    ''' Número de esquema que introduce este cambio.
    Public Property NumeroEsquema As Integer

    Public Property VersionApp As String = ""
    Public Property Descripcion As String = ""

    ''' Sentencias DDL/DML, en el orden en que van.
    Public Property Sqls As String() = {}

    ''' Tabla y columna que identifican el cambio. Se dejan vacías cuando no aportan.
    Public Property TablaClave As String = ""
    Public Property ColumnaClave As String = ""

    ''' Para cambios que no caben en DDL estático, por ejemplo adaptar datos
    ''' existentes.
    Public Property AccionCondicional As Action(Of MySqlConnection) = Nothing

End Class
