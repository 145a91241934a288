''' <summary>
''' Los datos variables del contrato de un cliente: folio, firma, plazo,
''' reconexion, equipo, forma de pago, instalacion y plan.
''' </summary>
Public Class Contrato
    ''' <summary>
    ''' A new Contrato already carries defaults: signed today, reconnection charged, equipment
    ''' on COMODATO, paid in EFECTIVO, and every amount at 0.
    ''' </summary>
    Public Property Id As Integer
    Public Property ClienteId As Integer
    Public Property FolioCrt As String = ""
    ''' <summary>
    ''' Date.Today is read when the object is built, so a form left open past midnight keeps the
    ''' earlier date.
    ''' </summary>
    Public Property FechaFirma As Date = Date.Today

    ''' <summary>
    ''' Plazo forzoso al firmar, en meses. 0 = sin plazo forzoso.
    ''' </summary>
    Public Property PlazoForzosoMeses As Integer

    ''' <summary>
    ''' Tarifa de reconexion, como la tenga pactada.
    ''' </summary>
    Public Property TarifaReconexion As Decimal

    ''' <summary>
    ''' Si se cobra reconexion.
    ''' </summary>
    Public Property AplicaReconexion As Boolean = True

    ''' <summary>
    ''' Como se le entrego el equipo al cliente (por ejemplo COMODATO).
    ''' </summary>
    Public Property ModalidadEquipo As String = "COMODATO"

    ''' <summary>
    ''' El monto del equipo cuando se le vende aparte.
    ''' </summary>
    Public Property MontoEquipo As Decimal

    ''' <summary>
    ''' Como paga el cliente, por ejemplo EFECTIVO o TRANSFERENCIA.
    ''' </summary>
    Public Property MetodoPago As String = "EFECTIVO"

    ''' <summary>
    ''' El costo de la instalacion.
    ''' </summary>
    Public Property CostoInstalacion As Decimal

    ''' <summary>
    ''' El plan contratado y su tarifa.
    ''' </summary>
    Public Property PlanId As Integer
    Public Property Tarifa As Decimal

    ''' <summary>
    ''' Notas libres.
    ''' </summary>
    Public Property Notas As String = ""
End Class
