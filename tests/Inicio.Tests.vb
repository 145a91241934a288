''' <summary>Jobs 1 and 2: the login and a new database from the embedded schema.</summary>
Public Class InicioTests

    <Fact>
    Public Sub EntraComoAdminEnUnaBaseNueva()
        Entorno.BaseNueva()
        Using avisos As New Avisos(DialogResult.Yes), login As New PLoginForm1()
            login.Show()
            login.usuario.Text = "admin"
            login.contraseña.Text = "admin"
            login.OK.PerformClick()
            Assert.True(SistemaAdministrativo.My.MyProject.Forms.MDIParent1.Visible, avisos.Todo)
            Assert.Equal(1, Sesion.UsuarioActualID)
            Assert.Equal(1, Convert.ToInt32(Entorno.Valor("SELECT COUNT(*) FROM log_login WHERE exito = 1")))
        End Using
    End Sub
End Class
