''' <summary>
''' Administra los lugares del inventario (bodegas, estantes, vehiculos)
''' en forma de arbol: se elige DONDE VA el nuevo y se crea adentro.
''' El tipo lo escoge el usuario en la lista.
''' </summary>
Public Class ubicacionesInventario

    ''' <summary>
    ''' Order matters: the combo is filled in this order and BtnAgregar_Click maps the selected
    ''' index back to Codigo, so reordering entries changes which code each label saves; the last
    ''' entry is the default selection.
    ''' </summary>
    Private ReadOnly _tipos() As (Codigo As String, Etiqueta As String) = {
        ("bodega", "Bodega"),
        ("estante", "Estante"),
        ("repisa", "Repisa"),
        ("vitrina", "Vitrina"),
        ("vehiculo", "Camioneta"),
        ("torre", "Torre"),
        ("sitio", "Sitio de cliente"),
        ("otro", "Otro")
    }

    Private Sub ubicacionesInventario_Load(sender As Object, e As EventArgs) Handles Me.Load
        ComboTipo.Items.Clear()
        For Each t In _tipos
            ComboTipo.Items.Add(t.Etiqueta)
        Next
        ComboTipo.SelectedIndex = _tipos.Length - 1 ' "Otro"
        Cargar()
    End Sub

#Region "Arbol"

    Private Sub Cargar()
        Try
            Dim lista = Inventario.Ubicaciones(False)
            ' Counts active inventory rows per location; a location with no active pieces has no
            ' key here and shows its bare name.
            Dim dtConteo = Datos.Consultar(
                "SELECT ubicacion_id, COUNT(*) AS n FROM inventarios" & vbLf &
                "                 WHERE activo = 1 AND ubicacion_id IS NOT NULL GROUP BY ubicacion_id", Nothing)
            Dim conteo As New Dictionary(Of Integer, Integer)
            For Each r As DataRow In dtConteo.Rows
                conteo(Convert.ToInt32(r("ubicacion_id"))) = Convert.ToInt32(r("n"))
            Next

            Arbol.BeginUpdate()
            Arbol.Nodes.Clear()

            Dim nodos As New Dictionary(Of Integer, TreeNode)
            For Each u In lista
                Dim texto = u.Nombre
                If conteo.ContainsKey(u.Id) Then
                    texto &= $"   ({conteo(u.Id)})"
                End If
                Dim n As New TreeNode(texto) With {.Tag = u}
                nodos(u.Id) = n
                ' A node is nested only if its parent's node was built earlier in the loop, so the
                ' tree relies on parents coming before their children in lista; a parent listed
                ' later, or missing, leaves the child at the root.
                If u.PadreId > 0 AndAlso nodos.ContainsKey(u.PadreId) Then
                    nodos(u.PadreId).Nodes.Add(n)
                Else
                    ' sin padre en el arbol: a la raíz
                    Arbol.Nodes.Add(n)
                End If
            Next
            Arbol.ExpandAll()
            Arbol.EndUpdate()
            ' The count covers every location returned, not only those holding pieces.
            LabelCuantos.Text = $"{lista.Count} lugares. El número entre paréntesis es cuántas piezas hay ahí."
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron cargar los lugares: " & ex.Message,
                            "Lugares", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnAgregar_Click(sender As Object, e As EventArgs) Handles BtnAgregar.Click
        Dim nombre = TextNombre.Text.Trim()
        If nombre = "" Then
            MessageBox.Show(Me, "Escribe el nombre del lugar.", "Lugares",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            TextNombre.Focus()
            Return
        End If

        ' el lugar señalado es el PADRE; sin señalar nada = raíz
        Dim padre = TryCast(If(Arbol.SelectedNode Is Nothing, Nothing, Arbol.SelectedNode.Tag),
                            UbicacionInventario)
        ' SelectedIndex is -1 when nothing is chosen; Math.Max turns that into 0, falling back to
        ' the first entry, "bodega".
        Dim tipo = _tipos(Math.Max(0, ComboTipo.SelectedIndex)).Codigo

        Try
            Dim idNuevo = Inventario.AgregarUbicacion(If(padre Is Nothing, 0, padre.Id), nombre, tipo)
            TextNombre.Text = ""
            ' Cargar rebuilds every node, which drops the selection, so Señalar finds the new node
            ' again by id.
            Cargar()
            Señalar(idNuevo)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Lugares", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search by location id; if no node matches, the selection and focus are left
    ''' unchanged.
    ''' </summary>
    Private Sub Señalar(id As Integer)
        For Each nodo In TodosLosNodos(Arbol.Nodes)
            Dim u = TryCast(nodo.Tag, UbicacionInventario)
            If u IsNot Nothing AndAlso u.Id = id Then
                Arbol.SelectedNode = nodo
                nodo.EnsureVisible()
                TextNombre.Focus()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recursive pre-order walk: each node is yielded before all of its descendants, at any depth.
    ''' </summary>
    Private Iterator Function TodosLosNodos(coleccion As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each n As TreeNode In coleccion
            Yield n
            For Each h In TodosLosNodos(n.Nodes)
                Yield h
            Next
        Next
    End Function

#End Region

End Class
