''' <summary>
''' Lookup dialog that loads rows from a configurable SQL Server table into a DataTable, shows them
''' in a DataGrid, lets the user narrow them by typing, and hands back the chosen row's values. The
''' host sets the table, column and title properties and the connection, checks the code or
''' description option, then calls CargarGrillaRegistros, which builds the SELECT in
''' CargarBuscadorGrilla, binds the result and applies the column style. Typing in TxtBuscar filters
''' the DataView with a LIKE on the column picked by the option buttons. Arrow keys, clicks and
''' Enter move the current row and copy its values into the Codigo, NumCodigo, Descripcion and Campo
''' fields. The shared flag condicion decides whether a text change is user typing, which refilters,
''' or a value copied in from the grid, which does not. The host can then read encontrado and the
''' CodigoBuscar, NumeroBuscar, DescripcionBuscar and Campo1–Campo4 functions.
''' </summary>
Public Class GalbeNo

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Eventos Generales del Buscador"
    ''' <summary>
    ''' Column alias used by Filtrar's filter expression: NUMCODIGO, DESCRIPCION or CAMPO1–CAMPO4,
    ''' set in TxtBuscar_TextChanged from whichever option is checked.
    ''' </summary>
    Dim Filtro As String
    ''' <summary>
    ''' Public result flag. It becomes True after Enter on a current row, or after a click that
    ''' leaves Codigo non-empty. It becomes False after a click that leaves Codigo empty, or after
    ''' Escape in the text box.
    ''' </summary>
    Public encontrado As Boolean
    ''' <summary>
    ''' True means text box changes come from the grid (click, arrow keys, row change) and must not
    ''' refilter. False means the user is typing, so each text change runs Filtrar. KeyPress sets it
    ''' False; clicks and arrow keys set it back to True.
    ''' </summary>
    Dim condicion As Boolean = True 'uso esta condicon para validar que borre si no encontro nada
    ''' <summary>
    ''' Alias the DataView is sorted on, chosen in OrdenarRegistros from the checked option.
    ''' </summary>
    Dim CampoOrden As String = ""
    ''' <summary>
    ''' Row count of the last load, compared in TxtBuscar_KeyPress with the view's count to tell
    ''' whether a filter is narrowing the list.
    ''' </summary>
    Dim RegistroTotalCargado As Long
    Dim nombre_tablas As String = ""
    Dim nombre_codigo As String = ""
    Dim nombre_numcodigo As String = ""
    Dim nombre_descripcion As String = ""
    Dim PrimerasPalabras As String = ""
    ''' <summary>
    ''' An empty or blank name turns that optional field off everywhere. Its option stays hidden,
    ''' its grid column gets width 0, it is left out of the SELECT, and its Campo value is not read
    ''' from the grid.
    ''' </summary>
    Dim nombre_campo1 As String = ""
    Dim nombre_campo2 As String = ""
    Dim nombre_campo3 As String = ""
    Dim nombre_campo4 As String = ""
    Dim Titulo_Buscador As String = ""
    Dim Titulo_campo1 As String = ""
    Dim Titulo_campo2 As String = ""
    Dim Titulo_campo3 As String = ""
    Dim Titulo_campo4 As String = ""
    ''' <summary>
    ''' Connection handed to the SqlDataAdapter. Fill opens and closes it itself when it is closed.
    ''' </summary>
    Dim cnn As New SqlClient.SqlConnection
    ''' <summary>
    ''' Data behind the grid, replaced by a fresh table on each CargarGrillaRegistros. Filtering and
    ''' sorting work on its DefaultView, so the counts shown to the user come from
    ''' DefaultView.Count, not Rows.Count.
    ''' </summary>
    Dim dtResultado As New DataTable("dtResultado")
    ''' <summary>
    ''' Holds the text of the last SELECT built by CargarBuscadorGrilla.
    ''' </summary>
    Dim sql As String = ""
    ''' <summary>
    ''' Values of the last captured row, read from grid columns 0 (CODIGO), 1 (NUMCODIGO) and 2
    ''' (DESCRIPCION).
    ''' </summary>
    Dim Codigo As String
    Dim NumCodigo As String
    Dim Descripcion As String
    ''' <summary>
    ''' Read from grid columns 3–6. Each is overwritten only while its field name is set, so
    ''' otherwise it keeps an earlier value or Nothing.
    ''' </summary>
    Dim Campo1_clave As String
    Dim Campo2_clave As String
    Dim Campo3_clave As String
    Dim Campo4_clave As String
    Dim sentencia_where As String = ""
    Dim group_by As String = ""
    Dim having As String = ""
    Public order_by As String = ""
    ''' <summary>
    ''' Rewritten to " ASC " or " DESC " by OrdenarRegistros before every use.
    ''' </summary>
    Dim OrdenSeleccionado As String = "ASC"
    Dim CodigoEmpresa As Long

#Region "Propiedades del Control"

    ''' <summary>
    ''' Placed after FROM, and used as the form and grid caption when TituloBuscador is blank.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre de la Tabla a Buscar")> _
    Public Property NombreTablas() As String
        Get
            Return nombre_tablas
        End Get
        Set(ByVal Value As String)
            nombre_tablas = Value
        End Set
    End Property

    ''' <summary>
    ''' Selected as CODIGO, grid column 0 with width 0, so the key is hidden on screen but still
    ''' read back through CodigoBuscar.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre del Campo que es Primary Key en la Tabla")> _
    Public Property CampoCodigo() As String
        Get
            Return nombre_codigo
        End Get
        Set(ByVal Value As String)
            nombre_codigo = Value
        End Set
    End Property

    ''' <summary>
    ''' Selected as NUMCODIGO, the visible code column, and the filter and sort column when the code
    ''' option is checked.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre del Campo Código para el Cliente")> _
    Public Property CampoNumCodigo() As String
        Get
            Return nombre_numcodigo
        End Get
        Set(ByVal Value As String)
            nombre_numcodigo = Value
        End Set
    End Property

    ''' <summary>
    ''' Wrapped in RTRIM and selected as DESCRIPCION, so trailing blanks never reach the grid or the
    ''' filter.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Campo Descripción que mostrará en el Buscador")> _
    Public Property NombreDescripcion() As String
        Get
            Return nombre_descripcion
        End Get
        Set(ByVal Value As String)
            nombre_descripcion = Value
        End Set
    End Property

    ''' <summary>
    ''' The first character picks the search column: D for description, C for code. The search text
    ''' starts at the third character, so "C 15" searches codes for "15". See _Load.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Primeras Letras introducidas a la hora de llamar al Buscador")> _
    Public Property PrimerasPalabrasIntroducidas() As String
        Get
            Return PrimerasPalabras
        End Get
        Set(ByVal Value As String)
            PrimerasPalabras = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre del algún Campo válido de la BD para agregar al Buscador")> _
    Public Property NombreCampo1() As String
        Get
            Return nombre_campo1
        End Get
        Set(ByVal Value As String)
            nombre_campo1 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre del algún Campo válido de la BD para agregar al Buscador")> _
    Public Property NombreCampo2() As String
        Get
            Return nombre_campo2
        End Get
        Set(ByVal Value As String)
            nombre_campo2 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre del algún Campo válido de la BD para agregar al Buscador")> _
    Public Property NombreCampo3() As String
        Get
            Return nombre_campo3
        End Get
        Set(ByVal Value As String)
            nombre_campo3 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Nombre del algún Campo válido de la BD para agregar al Buscador")> _
    Public Property NombreCampo4() As String
        Get
            Return nombre_campo4
        End Get
        Set(ByVal Value As String)
            nombre_campo4 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
     System.ComponentModel.Description("Titulo que se mostrará en el Form del Buscador, si se omite  se tomará el nombre de la Tabla")> _
     Public Property TituloBuscador() As String
        Get
            Return Titulo_Buscador
        End Get
        Set(ByVal Value As String)
            Titulo_Buscador = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Titulo que aparecerá en la pantalla de Buscador como primer campo Opcional")> _
     Public Property TituloCampo1() As String
        Get
            Return Titulo_campo1
        End Get
        Set(ByVal Value As String)
            Titulo_campo1 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Titulo que aparecerá en la pantalla de Buscador como segundo campo Opcional")> _
    Public Property TituloCampo2() As String
        Get
            Return Titulo_campo2
        End Get
        Set(ByVal Value As String)
            Titulo_campo2 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Titulo que aparecerá en la pantalla de Buscador como tercer campo Opcional")> _
    Public Property TituloCampo3() As String
        Get
            Return Titulo_campo3
        End Get
        Set(ByVal Value As String)
            Titulo_campo3 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Titulo que aparecerá en la pantalla de Buscador como cuarto campo Opcional")> _
    Public Property TituloCampo4() As String
        Get
            Return Titulo_campo4
        End Get
        Set(ByVal Value As String)
            Titulo_campo4 = Value
        End Set
    End Property

    ''' <summary>
    ''' Connection the SELECT runs on; it must be set before CargarGrillaRegistros.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Conexión de sql que necesitamos para conectar con la Base de Datos")> _
    Public Property SqlConección() As SqlClient.SqlConnection
        Get
            Return cnn
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            cnn = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Alguna condición que necesitemos enviar a la pantalla del Buscador(OPCIONAL)")> _
    Public Property SentenciaWhere() As String
        Get
            Return sentencia_where
        End Get
        Set(ByVal Value As String)
            sentencia_where = Value
        End Set
    End Property

    ''' <summary>
    ''' Appended as GROUP BY after the WHERE. Every selected expression, including code, number and
    ''' description, then has to be grouped or aggregated for SQL Server to accept the query.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Algunos campos que necesitemos agrupar(OPCIONAL)")> _
    Public Property AgrupadoPor() As String
        Get
            Return group_by
        End Get
        Set(ByVal Value As String)
            group_by = Value
        End Set
    End Property

    ''' <summary>
    ''' Appended as HAVING after any GROUP BY whenever it is non-blank.
    ''' </summary>
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Condición para filtrar en el caso que se haga un Group By (OPCIONAL)")> _
    Public Property FitrandoAgrupamiento() As String
        Get
            Return having
        End Get
        Set(ByVal Value As String)
            having = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
    System.ComponentModel.Description("Algunos campos que necesitemos ordenar (OPCIONAL)")> _
    Public Property OrderBy() As String
        Get
            Return order_by
        End Get
        Set(ByVal Value As String)
            order_by = Value
        End Set
    End Property
    <System.ComponentModel.DefaultValue(""), System.ComponentModel.Category("Buscador"), _
   System.ComponentModel.Description("El código de Empresa del cual deseamos saber sus datos.")> _
 Public Property CodEmpresa() As Long
        Get
            Return CodigoEmpresa
        End Get
        Set(ByVal Value As Long)
            CodigoEmpresa = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets the search UI. Clearing TxtBuscar raises TextChanged, which sets Filtro from the
    ''' checked option. Unbinding the grid leaves dtResultado and its filter untouched until
    ''' Mostrar_datagrid rebinds it.
    ''' </summary>
    Private Sub Limpiar()
        Label2.Text = "" 'Limpio el label que tiene el total de Registros
        TxtBuscar.Text = "" 'Límpio la caja para que al ingresar nuevamente no aparezca nada
        TxtBuscar.Focus()
        dgResultado.DataSource = Nothing  'Límpio el datagrid
    End Sub

    ''' <summary>
    ''' Sets captions and reveals the optional options. Each optional label comes from its title if
    ''' given, otherwise from the field name, in proper case: a field named PRECIO with no title
    ''' shows "Precio". Options whose field name is blank keep their designer visibility.
    ''' </summary>
    Private Sub Texto()
        opCodigo.Text = "&Codigo"
        opDescripcion.Text = "&Descripción"
        CheckBox1.Text = "De&scendente"
        If Titulo_Buscador = String.Empty Then
            Me.Text = nombre_tablas
            dgResultado.CaptionText = nombre_tablas
        Else
            Me.Text = Titulo_Buscador
            dgResultado.CaptionText = Titulo_Buscador
        End If
        If nombre_campo1.Trim <> "" Then
            If TituloCampo1.Trim <> "" Then
                optCampo1.Text = StrConv(TituloCampo1, VbStrConv.ProperCase)
            Else
                optCampo1.Text = StrConv(nombre_campo1.Trim, VbStrConv.ProperCase)
            End If
            optCampo1.Visible = True
        End If

        If nombre_campo2.Trim <> "" Then
            If TituloCampo2.Trim <> "" Then
                optCampo2.Text = StrConv(TituloCampo2, VbStrConv.ProperCase)
            Else
                optCampo2.Text = StrConv(nombre_campo2.Trim, VbStrConv.ProperCase)
            End If
            optCampo2.Visible = True
        End If

        If nombre_campo3.Trim <> "" Then
            If TituloCampo3.Trim <> "" Then
                optCampo3.Text = StrConv(TituloCampo3, VbStrConv.ProperCase)
            Else
                optCampo3.Text = StrConv(nombre_campo3.Trim, VbStrConv.ProperCase)
            End If
            optCampo3.Visible = True
        End If

        If nombre_campo4.Trim <> "" Then
            If TituloCampo4.Trim <> "" Then
                optCampo4.Text = StrConv(TituloCampo4, VbStrConv.ProperCase)
            Else
                optCampo4.Text = StrConv(nombre_campo4.Trim, VbStrConv.ProperCase)
            End If
            optCampo4.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Builds the grid's single table style. The column order here fixes the indices read through
    ''' dgResultado.Item elsewhere: 0 CODIGO, 1 NUMCODIGO, 2 DESCRIPCION, and 3–6 CAMPO1–CAMPO4.
    ''' </summary>
    Private Sub MakeStyle()
        Dim ts1 As System.Windows.Forms.DataGridTableStyle
        Dim cs1, cs2 As System.Windows.Forms.DataGridTextBoxColumn
        ts1 = New System.Windows.Forms.DataGridTableStyle
        ' Must equal the DataTable name, "dtResultado", set where dtResultado is declared and in
        ' CargarBuscadorGrilla, or the style is not applied.
        ts1.MappingName = "dtResultado"
        ts1.AlternatingBackColor = System.Drawing.Color.SkyBlue
        ts1.AllowSorting = False

        cs2 = New System.Windows.Forms.DataGridTextBoxColumn
        cs1 = New System.Windows.Forms.DataGridTextBoxColumn

        cs1.MappingName = "CODIGO"
        cs1.HeaderText = "Codigo"
        ' Width 0 hides the key on screen while keeping it at index 0 for reading.
        cs1.Width = 0
        ts1.GridColumnStyles.Add(cs1)

        cs1 = New System.Windows.Forms.DataGridTextBoxColumn
        cs1.MappingName = "NUMCODIGO"
        cs1.HeaderText = "Codigo"
        cs1.Width = 77
        ts1.GridColumnStyles.Add(cs1)

        cs2.MappingName = "DESCRIPCION"
        cs2.HeaderText = "Descripción"
        ' The description loses 70 pixels per optional field, so the visible width stays 487. With
        ' two fields it is 410 − 140 = 270, and 77 + 270 + 70 + 70 = 487.
        cs2.Width = 410
        If nombre_campo1.Trim <> "" Then cs2.Width = cs2.Width - 70
        If nombre_campo2.Trim <> "" Then cs2.Width = cs2.Width - 70
        If nombre_campo3.Trim <> "" Then cs2.Width = cs2.Width - 70
        If nombre_campo4.Trim <> "" Then cs2.Width = cs2.Width - 70
        ts1.GridColumnStyles.Add(cs2)

        cs1 = New System.Windows.Forms.DataGridTextBoxColumn
        cs1.MappingName = "CAMPO1"
        ' The header comes from the title property only. A field with no title gets a blank
        ' header, unlike its option label in Texto.
        cs1.HeaderText = TituloCampo1
        If nombre_campo1.Trim <> "" Then
            cs1.Width = 70
        Else
            cs1.Width = 0
        End If
        ts1.GridColumnStyles.Add(cs1)

        cs1 = New System.Windows.Forms.DataGridTextBoxColumn
        cs1.MappingName = "CAMPO2"
        cs1.HeaderText = TituloCampo2
        If nombre_campo2.Trim <> "" Then
            cs1.Width = 70
        Else
            cs1.Width = 0
        End If
        ts1.GridColumnStyles.Add(cs1)

        cs1 = New System.Windows.Forms.DataGridTextBoxColumn
        cs1.MappingName = "CAMPO3"
        cs1.HeaderText = TituloCampo3
        If nombre_campo3.Trim <> "" Then
            cs1.Width = 70
        Else
            cs1.Width = 0
        End If
        ts1.GridColumnStyles.Add(cs1)

        cs1 = New System.Windows.Forms.DataGridTextBoxColumn
        cs1.MappingName = "CAMPO4"
        cs1.HeaderText = TituloCampo4
        If nombre_campo4.Trim <> "" Then
            cs1.Width = 70
        Else
            cs1.Width = 0
        End If
        ts1.GridColumnStyles.Add(cs1)

        ts1.SelectionBackColor = System.Drawing.Color.YellowGreen
        ' Clearing first means repeated loads leave exactly one style on the grid.
        dgResultado.TableStyles.Clear()
        dgResultado.TableStyles.Add(ts1)
        dgResultado.AllowSorting = False
        dgResultado.ReadOnly = True
    End Sub

    ''' <summary>
    ''' Binds the grid only when the table has rows. With no rows it also clears the table style, so
    ''' MakeStyle has to run after the next bind, as CargarGrillaRegistros does. It tests
    ''' Rows.Count, not the view, so a filter matching nothing still binds the empty view.
    ''' </summary>
    Private Sub Mostrar_datagrid()
        Try
            If dtResultado.Rows.Count <> 0 Then
                dgResultado.DataSource = dtResultado
            Else
                dgResultado.TableStyles.Clear()
                dgResultado.DataSource = Nothing
            End If
        Catch exp As Exception
            MsgBox(exp.ToString)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' On load it sets captions, resets the UI, then runs an optional preset search from
    ''' PrimerasPalabras. Any exception is swallowed, leaving the form open and unfiltered.
    ''' </summary>
    Private Sub _Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Texto()
            Limpiar()

            If PrimerasPalabras <> "" Then
                ' Substring(2) drops the letter and the separator after it. A trimmed value
                ' shorter than two characters makes Substring throw into the empty Catch. Leading
                ' letters other than D or C start no search.
                Dim Letra As String = PrimerasPalabras.Trim.Chars(0)
                If Letra.Trim.ToUpper = "D" Then
                    ' Checking the option raises _CheckedChanged first, which clears the filter
                    ' and the text. Setting the text then updates Filtro, and Filtrar is called
                    ' directly because TextChanged does not filter while condicion is True.
                    opDescripcion.Checked = True
                    TxtBuscar.Text = PrimerasPalabras.Trim.Substring(2)
                    Filtrar()
                ElseIf Letra.Trim.ToUpper = "C" Then
                    opCodigo.Checked = True
                    TxtBuscar.Text = PrimerasPalabras.Trim.Substring(2)
                    Filtrar()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Right clicks are ignored. Other clicks capture the current row, set encontrado from Codigo,
    ''' and set condicion True before copying the checked option's column into the text box, so that
    ''' text does not refilter.
    ''' </summary>
    Private Sub dgResultado_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgResultado.MouseUp
        If e.Button = MouseButtons.Right Then Exit Sub
        Dim ptMiPunto As System.Drawing.Point
        Dim hti As DataGrid.HitTestInfo

        ptMiPunto = New System.Drawing.Point(e.X, e.Y)

        hti = dgResultado.HitTest(ptMiPunto)

        ' A hit on a cell makes it current, unselects every row in the view and selects only the
        ' clicked row.
        If hti.Type = System.Windows.Forms.DataGrid.HitTestType.Cell Then
            dgResultado.CurrentCell = New DataGridCell(hti.Row, hti.Column)
            For N As Integer = 0 To dtResultado.DefaultView.Count - 1
                dgResultado.UnSelect(N)
            Next
            dgResultado.Select(hti.Row)
        End If
        ' With no current row CurrentRowIndex is -1, and the previously captured values stay, so
        ' encontrado reflects the earlier Codigo.
        If dgResultado.CurrentRowIndex >= 0 Then
            Codigo = dgResultado.Item(dgResultado.CurrentRowIndex, 0).ToString.Trim
            NumCodigo = dgResultado.Item(dgResultado.CurrentRowIndex, 1).ToString.Trim
            Descripcion = dgResultado.Item(dgResultado.CurrentRowIndex, 2).ToString.Trim
            If nombre_campo1.Trim <> "" Then Campo1_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 3).ToString.Trim
            If nombre_campo2.Trim <> "" Then Campo2_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 4).ToString.Trim
            If nombre_campo3.Trim <> "" Then Campo3_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 5).ToString.Trim
            If nombre_campo4.Trim <> "" Then Campo4_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 6).ToString.Trim
        End If
        If Codigo <> "" Then
            encontrado = True
        Else
            encontrado = False
        End If
        condicion = True
        If opCodigo.Checked = True Then
            TxtBuscar.Text = NumCodigo
        End If
        If opDescripcion.Checked = True Then
            TxtBuscar.Text = Descripcion
        End If
        If optCampo1.Checked = True Then
            TxtBuscar.Text = Campo1_clave
        End If
        If optCampo2.Checked = True Then
            TxtBuscar.Text = Campo2_clave
        End If
        If optCampo3.Checked = True Then
            TxtBuscar.Text = Campo3_clave
        End If
        If optCampo4.Checked = True Then
            TxtBuscar.Text = Campo4_clave
        End If
        TxtBuscar.Focus()
    End Sub

    ''' <summary>
    ''' Builds a substring filter on the Filtro column, doubling single quotes so the typed text
    ''' stays inside the literal. For example, O'Brien on the description option gives DESCRIPCION
    ''' LIKE '%O''Brien%'. Exceptions from the expression or the grid are swallowed, and focus still
    ''' returns to the text box.
    ''' </summary>
    Private Sub Filtrar()
        Try
            dtResultado.DefaultView.RowFilter = Filtro & " LIKE '%" & TxtBuscar.Text.Trim.Replace("'", "''") & "%'"
            ' Computed before row 0 is made current, so the position shown is whatever row was
            ' current at that moment.
            Label2.Text = (dgResultado.CurrentRowIndex + 1).ToString & "  de " & _
            (dtResultado.DefaultView.Count).ToString
            Mostrar_datagrid()
            ' Making row 0 current raises CurrentCellChanged. When this runs from typing,
            ' condicion is False, so that handler only captures the row's values and leaves the
            ' typed text alone.
            If dtResultado.DefaultView.Count > 0 Then
                dgResultado.UnSelect(dgResultado.CurrentRowIndex)
                dgResultado.Select(0)
                dgResultado.CurrentRowIndex = 0
            End If
        Catch ex As Exception
        Finally
            TxtBuscar.Focus()
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the filter column on every change, including changes made by code, so Filtro
    ''' follows the checked option. It refilters only while condicion is False.
    ''' </summary>
    Private Sub TxtBuscar_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtBuscar.TextChanged
        If opCodigo.Checked = True Then Filtro = "NUMCODIGO"
        If opDescripcion.Checked = True Then Filtro = "DESCRIPCION"
        If optCampo1.Checked = True Then Filtro = "CAMPO1"
        If optCampo2.Checked = True Then Filtro = "CAMPO2"
        If optCampo3.Checked = True Then Filtro = "CAMPO3"
        If optCampo4.Checked = True Then Filtro = "CAMPO4"
        If condicion = False Then Filtrar()
    End Sub

    ''' <summary>
    ''' Runs whenever the current row changes: arrow keys, clicks, sorting or filtering. It selects
    ''' the row, mirrors the checked option's column into the text box when condicion is True, then
    ''' always captures the row's values and updates the position label.
    ''' </summary>
    Private Sub dgResultado_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgResultado.CurrentCellChanged
        dgResultado.Select(dgResultado.CurrentRowIndex)
        ' The assignments below raise TextChanged, which does not refilter because condicion is
        ' True here.
        If condicion = True Then
            If opCodigo.Checked = True Then
                TxtBuscar.Text = dgResultado.Item(dgResultado.CurrentRowIndex, 1).ToString.Trim
            End If
            If opDescripcion.Checked = True Then
                TxtBuscar.Text = dgResultado.Item(dgResultado.CurrentRowIndex, 2).ToString.Trim
            End If
            If optCampo1.Checked = True Then
                TxtBuscar.Text = dgResultado.Item(dgResultado.CurrentRowIndex, 3).ToString.Trim
            End If
            If optCampo2.Checked = True Then
                TxtBuscar.Text = dgResultado.Item(dgResultado.CurrentRowIndex, 4).ToString.Trim
            End If
            If optCampo3.Checked = True Then
                TxtBuscar.Text = dgResultado.Item(dgResultado.CurrentRowIndex, 5).ToString.Trim
            End If
            If optCampo4.Checked = True Then
                TxtBuscar.Text = dgResultado.Item(dgResultado.CurrentRowIndex, 6).ToString.Trim
            End If
        End If

        Codigo = dgResultado.Item(dgResultado.CurrentRowIndex, 0).ToString.Trim
        NumCodigo = dgResultado.Item(dgResultado.CurrentRowIndex, 1).ToString.Trim
        Descripcion = dgResultado.Item(dgResultado.CurrentRowIndex, 2).ToString.Trim
        If nombre_campo1.Trim <> "" Then Campo1_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 3).ToString.Trim
        If nombre_campo2.Trim <> "" Then Campo2_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 4).ToString.Trim
        If nombre_campo3.Trim <> "" Then Campo3_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 5).ToString.Trim
        If nombre_campo4.Trim <> "" Then Campo4_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 6).ToString.Trim
        Label2.Text = (dgResultado.CurrentRowIndex + 1).ToString & "  de " & _
        (dtResultado.DefaultView.Count).ToString
        ' Puts the caret after the text so further typing appends to it.
        TxtBuscar.SelectionStart = TxtBuscar.Text.Trim.Length
        TxtBuscar.Focus()
    End Sub

    ''' <summary>
    ''' Returns the hidden key of the last captured row, or Nothing if no row has been current yet.
    ''' Check encontrado to know whether the user confirmed.
    ''' </summary>
    Public Function CodigoBuscar() As String
        Return Codigo
    End Function

    Public Function NumeroBuscar() As String
        Return NumCodigo
    End Function

    Public Function DescripcionBuscar() As String
        Return Descripcion
    End Function

    ''' <summary>
    ''' Value from grid column 3, refreshed only while NombreCampo1 is set; Campo2–Campo4 follow the
    ''' same rule for columns 4–6.
    ''' </summary>
    Public Function Campo1() As String
        Return Campo1_clave
    End Function

    Public Function Campo2() As String
        Return Campo2_clave
    End Function

    Public Function Campo3() As String
        Return Campo3_clave
    End Function

    Public Function Campo4() As String
        Return Campo4_clave
    End Function

    ''' <summary>
    ''' condicion stays True only if it already is, the key is backspace (8) or character code 46,
    ''' and the view still holds every loaded row. Any other key switches to typing mode, so the
    ''' text change it causes runs Filtrar. For example, with all 120 loaded rows shown, backspace
    ''' edits the copied text without filtering; once a filter shows 5 of 120, backspace refilters.
    ''' </summary>
    Private Sub TxtBuscar_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtBuscar.KeyPress
        Dim keyascii As Short = CShort(Asc(e.KeyChar))
        If Not (condicion = True And (keyascii = 8 Or keyascii = 46) And _
           dtResultado.DefaultView.Count = RegistroTotalCargado) Then
            condicion = False
        End If
        ' Escape clears the result flag, so the host sees no confirmed selection.
        If keyascii = 27 Then encontrado = False
        ' A character with code 0 is discarded.
        If keyascii = 0 Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Up and Down move the current row with wrap-around, and Enter confirms the current row. Other
    ''' keys only put focus back on the text box.
    ''' </summary>
    Private Sub TxtBuscar_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtBuscar.KeyDown
        Select Case e.KeyCode
            Case Keys.Down
                If dtResultado.DefaultView.Count > 0 Then
                    dgResultado.UnSelect(dgResultado.CurrentRowIndex)
                    ' Down wraps from the last row to the first, Up from the first to the last.
                    ' condicion is set before the move, so the row change copies the row's value
                    ' into the text box and that text does not refilter.
                    condicion = True
                    If dgResultado.CurrentRowIndex = dtResultado.DefaultView.Count - 1 Then
                        dgResultado.CurrentRowIndex = 0
                    Else
                        dgResultado.CurrentRowIndex += 1
                    End If
                End If
            Case Keys.Up
                If dtResultado.DefaultView.Count > 0 Then
                    dgResultado.UnSelect(dgResultado.CurrentRowIndex)
                    condicion = True
                    If dgResultado.CurrentRowIndex = 0 Then
                        dgResultado.CurrentRowIndex = dtResultado.DefaultView.Count - 1
                    Else
                        dgResultado.CurrentRowIndex -= 1
                    End If
                End If
            Case Else
        End Select
        TxtBuscar.Focus()

        ' Enter with no current row (-1) leaves encontrado and the captured values unchanged.
        If e.KeyCode = Keys.Enter Then
            If dgResultado.CurrentRowIndex >= 0 Then
                encontrado = True
                Codigo = dgResultado.Item(dgResultado.CurrentRowIndex, 0).ToString.Trim
                NumCodigo = dgResultado.Item(dgResultado.CurrentRowIndex, 1).ToString.Trim
                Descripcion = dgResultado.Item(dgResultado.CurrentRowIndex, 2).ToString.Trim
                If nombre_campo1.Trim <> "" Then Campo1_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 3).ToString.Trim
                If nombre_campo2.Trim <> "" Then Campo2_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 4).ToString.Trim
                If nombre_campo3.Trim <> "" Then Campo3_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 5).ToString.Trim
                If nombre_campo4.Trim <> "" Then Campo4_clave = dgResultado.Item(dgResultado.CurrentRowIndex, 6).ToString.Trim
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows "position  de total", for example "3  de 120". With no current row, CurrentRowIndex is
    ''' -1, so the position shows as 0.
    ''' </summary>
    Private Sub MostrarTotalRegistro()
        Label2.Text = (dgResultado.CurrentRowIndex + 1).ToString & "  de " & _
        (dtResultado.DefaultView.Count).ToString
    End Sub

    ''' <summary>
    ''' Sorts only the DataView, not the query, on the checked option's column, and does nothing
    ''' when the view is empty. For example, description checked with CheckBox1 ticked gives the
    ''' Sort " DESCRIPCION  DESC ". Making row 0 current afterwards may copy its value into the text
    ''' box through CurrentCellChanged when condicion is True.
    ''' </summary>
    Private Sub OrdenarRegistros()
        If dtResultado.DefaultView.Count > 0 Then
            If CheckBox1.Checked = True Then
                OrdenSeleccionado = " DESC "
            Else
                OrdenSeleccionado = " ASC "
            End If
            If opCodigo.Checked = True Then CampoOrden = "NUMCODIGO"
            If opDescripcion.Checked = True Then CampoOrden = "DESCRIPCION"
            If optCampo1.Checked = True Then CampoOrden = "CAMPO1"
            If optCampo2.Checked = True Then CampoOrden = "CAMPO2"
            If optCampo3.Checked = True Then CampoOrden = "CAMPO3"
            If optCampo4.Checked = True Then CampoOrden = "CAMPO4"
            dtResultado.DefaultView.Sort = " " & CampoOrden & " " & OrdenSeleccionado
            If dtResultado.Rows.Count > 0 Then
                dgResultado.CurrentRowIndex = 0
                dgResultado.Select(0)
            End If
            TxtBuscar.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Public entry point for loading. It loads only if opCodigo or opDescripcion is checked;
    ''' otherwise dtResultado keeps its previous table, so call CodigoCheck or DescripcionCheck
    ''' first. Option 0 orders the SQL by NUMCODIGO and option 1 by DESCRIPCION.
    ''' </summary>
    Public Sub CargarGrillaRegistros()
        Try
            If opCodigo.Checked = True Then
                dtResultado = CargarBuscadorGrilla(nombre_tablas, nombre_codigo, nombre_numcodigo, nombre_descripcion, _
                                                   CodigoEmpresa, 0, cnn, sentencia_where, group_by, having, order_by, _
                                                   nombre_campo1, nombre_campo2, nombre_campo3, nombre_campo4)
            ElseIf opDescripcion.Checked = True Then
                dtResultado = CargarBuscadorGrilla(nombre_tablas, nombre_codigo, nombre_numcodigo, nombre_descripcion, _
                                                   CodigoEmpresa, 1, cnn, sentencia_where, group_by, having, order_by, _
                                                   nombre_campo1, nombre_campo2, nombre_campo3, nombre_campo4)
            End If
            ' Saved for TxtBuscar_KeyPress to tell a full list from a filtered one.
            RegistroTotalCargado = dtResultado.Rows.Count
            Mostrar_datagrid()
            ' Styled after binding, because Mostrar_datagrid clears the style when the table is
            ' empty.
            MakeStyle()
            If dtResultado.Rows.Count > 0 Then
                dgResultado.CurrentRowIndex = 0
                dgResultado.Select(0)
            End If
            MostrarTotalRegistro()
            dgResultado.Refresh()
            ' Applies the ascending or descending choice to the freshly loaded view.
            OrdenarRegistros()
            TxtBuscar.Focus()
        Catch ex As Exception
        Finally
            ' Runs after every load, whether it succeeded or not, since the Catch is empty. It
            ' asks the Scripting.FileSystemObject COM object whether a given file exists in the
            ' system folder. When the file is absent, it shows a critical message, empties
            ' dtResultado, unbinds the grid and refreshes the position label.
            Dim fso
            fso = CreateObject("Scripting.FileSystemObject")
            If Not fso.FileExists("C:\Windows\System32\GarteRo.dll") = True Then
                MsgBox("Es Hora que dejes de Truchar...Comuniquese con el Proveedor", MsgBoxStyle.Critical, "Buscador")
                If dtResultado.Rows.Count > 0 Then dtResultado.Rows.Clear()
                dgResultado.DataSource = Nothing
                dgResultado.Refresh()
                MostrarTotalRegistro()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Repaints the whole form after each resize.
    ''' </summary>
    Private Sub _Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Re-sorts for the new direction, then selects the whole trimmed text so the next keystroke
    ''' replaces it. Errors are ignored.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Try
            OrdenarRegistros()
            MostrarTotalRegistro()
            TxtBuscar.SelectionStart = 0
            TxtBuscar.SelectionLength = Len(TxtBuscar.Text.Trim)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles all six options. It fires for the option losing its check and again for the one
    ''' gaining it, so it runs twice per switch. It drops the filter, clears the text and re-sorts
    ''' by the newly checked column. Clearing the text raises TextChanged, which moves Filtro to the
    ''' new column and, if condicion is False, runs Filtrar with an empty search.
    ''' </summary>
    Private Sub _CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles opCodigo.CheckedChanged, _
                                                                                            optCampo1.CheckedChanged, _
                                                                                            optCampo2.CheckedChanged, _
                                                                                            optCampo3.CheckedChanged, _
                                                                                            optCampo4.CheckedChanged, _
                                                                                            opDescripcion.CheckedChanged
        Try
            dtResultado.DefaultView.RowFilter = ""
            TxtBuscar.Text = ""
            MostrarTotalRegistro()
            OrdenarRegistros()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps focus in the text box so typing continues after the user scrolls the grid.
    ''' </summary>
    Private Sub dgResultado_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgResultado.Scroll
        TxtBuscar.Focus()
    End Sub

#Region "Funciones"

#Region "Funciones para llenar la Data"

    ''' <summary>
    ''' Builds and runs the SELECT and returns a new table named dtResultado, the name MakeStyle
    ''' maps to. Several parameters share names with fields (nombre_codigo, nombre_numcodigo,
    ''' nombre_descripcion, cnn, sentencia_where, having), so the arguments win inside. The only
    ''' field written is sql. The company code arrives as a String because EmpCodigo is declared
    ''' String.
    ''' </summary>
    Public Function CargarBuscadorGrilla(ByVal nombre_tabla As String, ByVal nombre_codigo As String, _
                              ByVal nombre_numcodigo As String, _
                              ByVal nombre_descripcion As String, _
                              ByVal EmpCodigo As String, _
                              ByVal Orden As Integer, _
                              ByVal cnn As SqlClient.SqlConnection, _
                              Optional ByVal sentencia_where As String = "", _
                              Optional ByVal groupby As String = "", _
                              Optional ByVal having As String = "", _
                              Optional ByVal ordenby As String = "", _
                              Optional ByVal Campo1 As String = "", _
                              Optional ByVal Campo2 As String = "", _
                              Optional ByVal Campo3 As String = "", _
                              Optional ByVal Campo4 As String = "") As DataTable
        Dim dt As New DataTable("dtResultado")
        Dim da As New SqlClient.SqlDataAdapter
        Try
            dt.Rows.Clear() 'Primero limpiamos la tabla antes de ejecutar el SELECT
            sql = ""
            sql = "SELECT " & nombre_codigo & " AS CODIGO, " & nombre_numcodigo & " AS NUMCODIGO, " & _
                        " RTRIM(" & nombre_descripcion & ")" & " AS DESCRIPCION"

            ' Optional fields are appended in order and blank ones are skipped. When an earlier
            ' field is blank, a later one moves to a lower position in the result but keeps its
            ' own alias.
            If Campo1.Trim <> "" Then sql = sql & ", " & Campo1.Trim & " AS CAMPO1 "
            If Campo2.Trim <> "" Then sql = sql & ", " & Campo2.Trim & " AS CAMPO2 "
            If Campo3.Trim <> "" Then sql = sql & ", " & Campo3.Trim & " AS CAMPO3 "
            If Campo4.Trim <> "" Then sql = sql & ", " & Campo4.Trim & " AS CAMPO4 "

            sql = sql & " FROM " & nombre_tabla & " "

            ' See SentenciaWhere: a custom condition must end where " @EmpCodigo" completes it.
            If sentencia_where.Trim = "" Then
                sql = sql & " WHERE CODEMPRESA =" & "@EmpCodigo" & " "
            Else
                sql = sql & " WHERE " & sentencia_where & " " & "@EmpCodigo" & " "
            End If
            ' GROUP BY and HAVING are each added only when non-blank, HAVING always after GROUP
            ' BY.
            If groupby.Trim <> "" Then sql = sql & " GROUP BY " & groupby
            If having.Trim <> "" Then sql = sql & " HAVING " & having

            'Tiene que haber ordenamiento fijo
            Select Case Orden
                ' Orden picks an ORDER BY on one of the aliases; values outside 0–5 add none. SQL
                ' Server accepts select-list aliases in ORDER BY.
                Case 0
                    sql = sql & " ORDER BY NUMCODIGO "
                Case 1
                    sql = sql & " ORDER BY DESCRIPCION "
                Case 2
                    sql = sql & " ORDER BY CAMPO1 "
                Case 3
                    sql = sql & " ORDER BY CAMPO2 "
                Case 4
                    sql = sql & " ORDER BY CAMPO3 "
                Case 5
                    sql = sql & " ORDER BY CAMPO4 "
            End Select

            ' The company code is bound with AddWithValue, so its value travels as a parameter
            ' rather than as query text.
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            da.SelectCommand.Parameters.AddWithValue("@EmpCodigo", EmpCodigo)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            ' A failed query is shown, and the table comes back empty rather than Nothing.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Buscador")
            Return dt
        End Try
    End Function

#End Region

#Region "Funciones Generales"

    ''' <summary>
    ''' Setting Checked raises _CheckedChanged, which clears the filter and the text. Call it before
    ''' CargarGrillaRegistros to choose the description ordering.
    ''' </summary>
    Public Sub DescripcionCheck()
        opDescripcion.Checked = True
    End Sub

    ''' <summary>
    ''' Same as DescripcionCheck, but selects the code option and the NUMCODIGO ordering.
    ''' </summary>
    Public Sub CodigoCheck()
        opCodigo.Checked = True
    End Sub

    ''' <summary>
    ''' Reports whether the description option is the one currently checked.
    ''' </summary>
    Public Function DescripcionCheckeado() As Boolean
        Return opDescripcion.Checked
    End Function

#End Region

#End Region


End Class
