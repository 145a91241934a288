// Stand-in for the installer that the update portal publishes, used when running/testing here; not part of
// the program. It only notes that it ran, and with which arguments (/SILENT /NORESTART /RELANZAR=si).
class Instalador
{
    static void Main(string[] argumentos)
    {
        var bitacora = System.Environment.GetEnvironmentVariable("WISP_INSTALADOR_BITACORA") ?? "/tmp/wisp-instalador.log";
        System.IO.File.AppendAllText(bitacora, System.DateTime.Now.ToString("s") + " instalador ejecutado: " + string.Join(" ", argumentos) + "\n");
    }
}
