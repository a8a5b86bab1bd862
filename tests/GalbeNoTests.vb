' One GalbeNo on a shown form, as a host joins it; its rows come from the SQL Server stand-in.
' Windows Forms under Mono wants one thing at a time: no test runs in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test, so each test gets a fresh form and GalbeNo, while the
''' one StandIn fixture, and so the CLIENTES rows, is shared by the whole class; Dispose disposes
''' the form, and with it the control.
''' </summary>
Public Class GalbeNoTests
    Implements IClassFixture(Of StandIn), IDisposable

    ''' <summary>
    ''' Reaches GalbeNo's private fields and methods, and the protected WndProc and OnMouseUp of
    ''' Control, which the helpers below call through reflection.
    ''' </summary>
    Private Const Privado As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly form As New Form
    Private ReadOnly buscador As New GalbeNo

    ''' <summary>
    ''' The names match the CLIENTES table that StandIn writes, and CodEmpresa 1 selects four of its
    ''' five rows; row C05 belongs to company 2.
    ''' </summary>
    Public Sub New(ByVal db As StandIn)
        buscador.SqlConección = New SqlConnection(db.ConnectionString)
        buscador.NombreTablas = "CLIENTES"
        buscador.CampoCodigo = "ID"
        buscador.CampoNumCodigo = "NUMERO"
        buscador.NombreDescripcion = "NOMBRE"
        buscador.NombreCampo1 = "LOCALIDAD"
        buscador.CodEmpresa = 1
        form.ClientSize = buscador.Size
        form.Controls.Add(buscador)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

#Region "Helpers"

    Private Function Find(Of T As Control)(ByVal name As String) As T
        ' Searches the whole control tree under buscador; a name that matches nothing gives an
        ' empty array, so indexing it throws IndexOutOfRangeException.
        Return CType(buscador.Controls.Find(name, True)(0), T)
    End Function

    Private ReadOnly Property Grid() As DataGrid
        Get
            Return Find(Of DataGrid)("dgResultado")
        End Get
    End Property

    Private ReadOnly Property Texto() As TextBox
        Get
            Return Find(Of TextBox)("TxtBuscar")
        End Get
    End Property

    Private ReadOnly Property Total() As String
        Get
            Return Find(Of Label)("Label2").Text
        End Get
    End Property

    Private ReadOnly Property Vista() As DataView
        Get
            ' The private dtResultado table's DefaultView carries the RowFilter and Sort that the
            ' tests check, and Vista.Count is the number of rows that pass the filter.
            Return CType(GetType(GalbeNo).GetField("dtResultado", Privado).GetValue(buscador), DataTable).DefaultView
        End Get
    End Property

    Private Sub Mostrar()
        form.Show()
        ' Pumps the queued messages, so the control's Load and handle creation have run before a
        ' test looks at it.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Loads as CargarGrillaRegistros does up to its licence-file check, which refuses on these
    ''' machines and clears the rows; like it, swallowing an error.
    ''' </summary>
    Private Sub CargarTrasLaLicencia()
        Try
            Dim tabla As DataTable = buscador.CargarBuscadorGrilla(buscador.NombreTablas, buscador.CampoCodigo, _
                buscador.CampoNumCodigo, buscador.NombreDescripcion, CStr(buscador.CodEmpresa), _
                If(buscador.DescripcionCheckeado(), 1, 0), buscador.SqlConección, buscador.SentenciaWhere, _
                buscador.AgrupadoPor, buscador.FitrandoAgrupamiento, buscador.OrderBy, buscador.NombreCampo1, _
                buscador.NombreCampo2, buscador.NombreCampo3, buscador.NombreCampo4)
            ' Sets the two private fields by hand because the loader is bypassed;
            ' RegistroTotalCargado is stored as a Long, the type given to SetValue here.
            GetType(GalbeNo).GetField("dtResultado", Privado).SetValue(buscador, tabla)
            GetType(GalbeNo).GetField("RegistroTotalCargado", Privado).SetValue(buscador, CLng(tabla.Rows.Count))
            Ejecutar("Mostrar_datagrid")
            Ejecutar("MakeStyle")
            ' Moves to row 0 only when the table has a row to select.
            If tabla.Rows.Count > 0 Then
                Grid.CurrentRowIndex = 0
                Grid.Select(0)
            End If
            Ejecutar("MostrarTotalRegistro")
            Grid.Refresh()
            Ejecutar("OrdenarRegistros")
            Texto.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Ejecutar(ByVal metodo As String)
        ' GetMethod with Privado finds only non-public instance methods; any other name gives
        ' Nothing and Invoke then throws NullReferenceException, which CargarTrasLaLicencia
        ' swallows.
        GetType(GalbeNo).GetMethod(metodo, Privado).Invoke(buscador, Nothing)
    End Sub

    ''' <summary>Runs what shows a message box; a timer looks at the control, then closes the box.</summary>
    Private Function Mensaje(ByVal accion As Action, Optional ByVal mientras As Action = Nothing) As String
        Dim texto As String = Nothing
        ' This is the Windows Forms timer, so its Tick runs on this thread, and only while
        ' messages are pumped: inside the modal loop of the box that accion opens.
        Dim reloj As New Timer With {.Interval = 100}
        AddHandler reloj.Tick, Sub()
                                   ' ToList copies OpenForms first, because Close takes the box
                                   ' out of that collection during the loop.
                                   For Each caja As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text = "Buscador").ToList()
                                       ' Stopped on the first box found, so later ticks cannot act
                                       ' on another box; if no box ever opens, texto stays
                                       ' Nothing.
                                       reloj.Stop()
                                       texto = CStr(caja.GetType().GetField("msgbox_text", Privado).GetValue(caja))
                                       ' Runs while the box is still open, so mientras sees the
                                       ' control's state at that moment, before accion goes on
                                       ' past the box.
                                       If mientras IsNot Nothing Then mientras()
                                       caja.Close()
                                   Next
                               End Sub
        reloj.Start()
        accion()
        reloj.Dispose()
        Return texto
    End Function

    ''' <summary>
    ''' A key as the message loop hands it on: to the focused control, first through
    ''' PreProcessMessage, then its WndProc. WM_KEYDOWN, WM_CHAR where the key has a character,
    ''' WM_KEYUP.
    ''' </summary>
    Private Sub Tecla(ByVal tecla As Keys, Optional ByVal caracter As Integer = 0)
        ' Enfocado picks the innermost focused control, so the keys go where a real keystroke
        ' would; a caracter of 0 sends no WM_CHAR.
        Dim destino As Control = Enfocado(form)
        Enviar(destino, &H100, tecla)
        If caracter <> 0 Then Enviar(destino, &H102, caracter)
        Enviar(destino, &H101, tecla)
        Application.DoEvents()
    End Sub

    Private Sub Escribir(ByVal texto As String)
        For Each letra As Char In texto
            ' Keys.None as the key code plus the letter as WM_CHAR; for "ac" that is six messages,
            ' down, char and up for each letter.
            Tecla(Keys.None, AscW(letra))
        Next
    End Sub

    ''' <summary>
    ''' Follows ContainsFocus down the tree to the control that has the focus; if no child holds it,
    ''' padre itself is returned.
    ''' </summary>
    Private Function Enfocado(ByVal padre As Control) As Control
        For Each hijo As Control In padre.Controls
            If hijo.Focused Then Return hijo
            If hijo.ContainsFocus Then Return Enfocado(hijo)
        Next
        Return padre
    End Function

    Private Sub Enviar(ByVal destino As Control, ByVal mensaje As Integer, ByVal valor As Integer)
        Dim m As Message = Message.Create(destino.Handle, mensaje, New IntPtr(valor), IntPtr.Zero)
        ' PreProcessMessage returns True when it handled the key itself, as with dialog keys; only
        ' otherwise does the key reach WndProc, which is protected and so called through
        ' reflection.
        If Not destino.PreProcessMessage(m) Then
            GetType(Control).GetMethod("WndProc", Privado).Invoke(destino, New Object() {m})
        End If
    End Sub

    ''' <summary>The button's release over a row's description, the event the control handles.</summary>
    Private Sub Clic(ByVal boton As MouseButtons, ByVal fila As Integer)
        ' Column 2 is the description; the point 5 pixels inside the cell's top-left corner keeps
        ' the hit test inside that row and column.
        Dim celda As Drawing.Rectangle = Grid.GetCellBounds(fila, 2)
        Dim args As New MouseEventArgs(boton, 1, celda.X + 5, celda.Y + 5, 0)
        ' OnMouseUp is raised directly, with no mouse-down before it, because the release is the
        ' event the control handles.
        GetType(Control).GetMethod("OnMouseUp", Privado).Invoke(Grid, New Object() {args})
        Application.DoEvents()
    End Sub

#End Region

    <Fact>
    Public Sub Build_TheControlLivesInTheRootNamespace()
        Assert.Equal("GalbeNo.GalbeNo", GetType(GalbeNo).FullName)
        Assert.True(GetType(UserControl).IsAssignableFrom(GetType(GalbeNo)))
    End Sub

    <Theory>
    <InlineData("", "CLIENTES")>
    <InlineData("Buscar Clientes", "Buscar Clientes")>
    Public Sub Show_TitleOptionsAndExtraFields(ByVal titulo As String, ByVal esperado As String)
        ' An empty title is expected to fall back to the table name, CLIENTES, as the InlineData
        ' shows.
        buscador.TituloBuscador = titulo
        buscador.NombreCampo2 = "RUBRO"
        buscador.TituloCampo2 = "zona de venta"
        Mostrar()
        Assert.Equal(esperado, buscador.Text)
        Assert.Equal(esperado, Grid.CaptionText)
        Assert.Equal("&Codigo", Find(Of RadioButton)("opCodigo").Text)
        Assert.Equal("&Descripción", Find(Of RadioButton)("opDescripcion").Text)
        Assert.Equal("De&scendente", Find(Of CheckBox)("CheckBox1").Text)
        Assert.Equal("Localidad", Find(Of RadioButton)("optCampo1").Text)
        ' TituloCampo2 "zona de venta" is expected back with each word capitalised, and optCampo1
        ' takes "Localidad" from NombreCampo1 "LOCALIDAD", as no title is set for it.
        Assert.Equal("Zona De Venta", Find(Of RadioButton)("optCampo2").Text)
        Assert.True(Find(Of RadioButton)("optCampo1").Visible)
        ' No NombreCampo3 is set, so its option is expected to stay hidden.
        Assert.False(Find(Of RadioButton)("optCampo3").Visible)
    End Sub

    <Fact>
    Public Sub LoadRows_BindsSortedRowsOfTheCompanyBeforeTheLicenceCheck()
        Mostrar()
        buscador.DescripcionCheck()
        Dim visto As String = Nothing
        ' The licence box opens partway through CargarGrillaRegistros; mientras records the grid
        ' while the box is up, which is before the rows are cleared.
        Mensaje(AddressOf buscador.CargarGrillaRegistros, _
                Sub() visto = Total & "|" & Grid.TableStyles(0).MappingName & "|" & Vista.Sort & "|" & _
                              Grid.CurrentRowIndex & "|" & String.Join(",", Vista.Cast(Of DataRowView).Select(Function(r) r("DESCRIPCION"))))
        ' "BETA SRL   " is stored with trailing spaces but is expected without them, and sorted by
        ' DESCRIPCION it comes second; the total reads "1  de 4", with two spaces.
        Assert.Equal("1  de 4|dtResultado| DESCRIPCION  ASC |0|ACME SA,BETA SRL,CASA O'BRIEN,DELTA ACME", visto)
    End Sub

    <Fact>
    Public Sub LicenceCheck_RefusesHere_ShowsItsMessageAndClearsTheRows()
        Mostrar()
        buscador.CodigoCheck()
        Dim aviso As String = Mensaje(AddressOf buscador.CargarGrillaRegistros)
        Assert.Equal("Es Hora que dejes de Truchar...Comuniquese con el Proveedor", aviso)
        Assert.Equal(0, Vista.Table.Rows.Count)
        Assert.Null(Grid.DataSource)
        ' Checks the condition under which the refusal is expected: the licence file is absent on
        ' this machine.
        Assert.False(File.Exists("C:\Windows\System32\GarteRo.dll"))
    End Sub

    <Fact>
    Public Sub CargarBuscadorGrilla_ReturnsTheRowsOfTheCompany()
        ' Arguments are table, code, number and description fields, company "1", 0 for the code
        ' option, then the connection; the columns come back under the fixed names CODIGO,
        ' NUMCODIGO and DESCRIPCION.
        Dim tabla As DataTable = buscador.CargarBuscadorGrilla("CLIENTES", "ID", "NUMERO", "NOMBRE", "1", 0, buscador.SqlConección)
        Assert.Equal("dtResultado", tabla.TableName)
        Assert.Equal({"CODIGO", "NUMCODIGO", "DESCRIPCION"}, tabla.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"0001", "0002", "0003", "0004"}, tabla.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NUMCODIGO"))))
        Assert.Equal("BETA SRL", tabla.Rows(1)("DESCRIPCION"))
    End Sub

    <Fact>
    Public Sub CargarBuscadorGrilla_WhereExtraFieldsGroupingAndOrder()
        Dim cnn As SqlConnection = buscador.SqlConección
        ' The eighth argument is the where fragment, and the twelfth, LOCALIDAD, becomes CAMPO1;
        ' only OTRA, the company 2 row, is expected back.
        Dim otra As DataTable = buscador.CargarBuscadorGrilla("CLIENTES", "ID", "NUMERO", "NOMBRE", "1", 1, cnn, "CODEMPRESA <>", , , , "LOCALIDAD")
        Assert.Equal("OTRA|SALTA", otra.Rows(0)("DESCRIPCION") & "|" & otra.Rows(0)("CAMPO1"))
        Assert.Equal(1, otra.Rows.Count)
        Assert.False(otra.Columns.Contains("CAMPO2"))
        ' Grouped by LOCALIDAD with HAVING COUNT(*) > 1, company 1 leaves only ROSARIO, from rows
        ' C01 and C04, so NUMCODIGO reads "2".
        Dim agrupada As DataTable = buscador.CargarBuscadorGrilla("CLIENTES", "LOCALIDAD", "COUNT(*)", "LOCALIDAD", "1", 1, cnn, , "LOCALIDAD", "COUNT(*) > 1")
        Assert.Equal("ROSARIO|2", agrupada.Rows(0)("DESCRIPCION") & "|" & agrupada.Rows(0)("NUMCODIGO"))
        Assert.Equal(1, agrupada.Rows.Count)
        ' LOCALIDAD is given thirteenth, so it fills CAMPO2 while CAMPO1 is left out; with option
        ' 1 the rows are expected in description order.
        Dim porDescripcion As DataTable = buscador.CargarBuscadorGrilla("CLIENTES", "ID", "NUMERO", "NOMBRE", "1", 1, cnn, , , , , , "LOCALIDAD")
        Assert.Equal({"ACME SA", "BETA SRL", "CASA O'BRIEN", "DELTA ACME"}, porDescripcion.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPCION"))))
        Assert.Equal("ROSARIO", porDescripcion.Rows(0)("CAMPO2"))
        Assert.False(porDescripcion.Columns.Contains("CAMPO1"))
        Dim fallida As DataTable = Nothing
        Assert.Contains("NO_EXISTE", Mensaje(Sub() fallida = buscador.CargarBuscadorGrilla("NO_EXISTE", "ID", "NUMERO", "NOMBRE", "1", 0, cnn)))
        Assert.Equal(0, fallida.Rows.Count)
    End Sub

    <Theory>
    <InlineData("D AC", True, "AC", 2)>
    <InlineData("C 0003", False, "0003", 1)>
    <InlineData("X AC", False, "", 4)>
    <InlineData("D", True, "", 4)>
    Public Sub FirstLetters_AtLoadCheckAnOptionAndFilter(ByVal primeras As String, ByVal descripcion As Boolean, _
                                                          ByVal texto As String, ByVal filas As Integer)
        buscador.CodigoCheck()
        CargarTrasLaLicencia()
        ' Set after loading and before the first show, so the control's Load applies it: the first
        ' letter, D or C, picks the option and the rest is the filter text; an unknown letter, as
        ' with X, is expected to leave the text empty and all four rows visible.
        buscador.PrimerasPalabrasIntroducidas = primeras
        Mostrar()
        Assert.Equal(descripcion, buscador.DescripcionCheckeado())
        Assert.Equal(texto, Me.Texto.Text)
        Assert.Equal(filas, Vista.Count)
    End Sub

    <Fact>
    Public Sub Filter_AsYouTypeMatchesAnywhereAndMakesTheFirstMatchCurrent()
        buscador.DescripcionCheck()
        Mostrar()
        CargarTrasLaLicencia()
        ' SelectAll makes the typed letters replace the text that loading left in the box.
        Texto.SelectAll()
        Escribir("ac")
        ' The lowercase "ac" is expected back upper-cased, and it matches inside the text too, so
        ' DELTA ACME passes along with ACME SA.
        Assert.Equal("AC", Texto.Text)
        Assert.Equal({"ACME SA", "DELTA ACME"}, Vista.Cast(Of DataRowView).Select(Function(r) CStr(r("DESCRIPCION"))))
        Assert.Equal("1  de 2", Total)
        Assert.Equal(0, Grid.CurrentRowIndex)
    End Sub

    <Fact>
    Public Sub Filter_DoublesQuotesAndShowsNoneWhenNothingMatches()
        buscador.DescripcionCheck()
        Mostrar()
        CargarTrasLaLicencia()
        Texto.SelectAll()
        ' The quote must be doubled in the RowFilter expression; the test expects one match, CASA
        ' O'BRIEN, then none once "z" makes the text O'BZ.
        Escribir("o'b")
        Assert.Equal("CASA O'BRIEN", buscador.DescripcionBuscar())
        Assert.Equal(1, Vista.Count)
        Escribir("z")
        Assert.Equal(0, Vista.Count)
        Assert.EndsWith("de 0", Total)
    End Sub

    <Fact>
    Public Sub Sort_AnOptionClearsTheFilterAndSortsByItsColumn_DescendenteTurnsIt()
        buscador.CodigoCheck()
        Mostrar()
        CargarTrasLaLicencia()
        Texto.SelectAll()
        Escribir("3")
        ' Typing "3" first leaves a filter active, so the click shows that choosing an option
        ' clears both the text and the filter.
        Find(Of RadioButton)("optCampo1").PerformClick()
        Assert.Equal("", Texto.Text)
        Assert.Equal(4, Vista.Count)
        Assert.Equal(" CAMPO1  ASC ", Vista.Sort)
        ' CAMPO1 ascending orders CORDOBA, MENDOZA, ROSARIO, ROSARIO; Descendente reverses it, so
        ' a ROSARIO row comes first.
        Assert.Equal("CORDOBA", Vista(0)("CAMPO1"))
        Find(Of CheckBox)("CheckBox1").Checked = True
        Assert.Equal(" CAMPO1  DESC ", Vista.Sort)
        Assert.Equal("ROSARIO", Vista(0)("CAMPO1"))
    End Sub

    <Fact>
    Public Sub Move_DownCopiesTheNextRowIntoTheTextBox()
        buscador.DescripcionCheck()
        Mostrar()
        CargarTrasLaLicencia()
        ' Down from row 0 to row 1; with the description option the text box gets BETA SRL without
        ' its trailing spaces.
        Tecla(Keys.Down)
        Assert.Equal(1, Grid.CurrentRowIndex)
        Assert.Equal("BETA SRL", Texto.Text)
        Assert.Equal("2  de 4", Total)
    End Sub

    <Fact>
    Public Sub Move_WrapsAtBothEndsAndKeepsTheFocusInTheTextBox()
        buscador.CodigoCheck()
        Mostrar()
        CargarTrasLaLicencia()
        ' Up on the first of four rows wraps to row 4, and Down from there wraps back to row 1;
        ' with the code option the box shows NUMCODIGO, "0001".
        Tecla(Keys.Up)
        Assert.Equal("4  de 4", Total)
        Assert.True(Texto.Focused)
        Tecla(Keys.Down)
        Assert.Equal("1  de 4", Total)
        Assert.Equal("0001", Texto.Text)
        Assert.True(Texto.Focused)
    End Sub

    <Fact>
    Public Sub Pick_EnterHandsBackTheCurrentRow()
        buscador.DescripcionCheck()
        Mostrar()
        CargarTrasLaLicencia()
        Tecla(Keys.Down)
        ' Character 13 with Keys.Enter; CodigoBuscar gives the ID C02 and NumeroBuscar the NUMERO
        ' 0002 of the row that Down made current.
        Tecla(Keys.Enter, 13)
        Assert.True(buscador.encontrado)
        Assert.Equal("C02|0002|BETA SRL|CORDOBA", buscador.CodigoBuscar() & "|" & buscador.NumeroBuscar() & "|" & _
                     buscador.DescripcionBuscar() & "|" & buscador.Campo1())
        Assert.True(buscador.DescripcionCheckeado())
    End Sub

    <Fact>
    Public Sub Pick_LeftClickPicks_RightClickChangesNothing_EscapeIsNotFound()
        buscador.CodigoCheck()
        Mostrar()
        CargarTrasLaLicencia()
        ' A left click on row index 2 picks C03; the right click on row 3 is expected to change
        ' neither the pick nor the text, and Escape clears encontrado but leaves CodigoBuscar at
        ' C03.
        Clic(MouseButtons.Left, 2)
        Assert.True(buscador.encontrado)
        Assert.Equal("C03|0003", buscador.CodigoBuscar() & "|" & Texto.Text)
        Clic(MouseButtons.Right, 3)
        Assert.Equal("C03|0003", buscador.CodigoBuscar() & "|" & Texto.Text)
        Tecla(Keys.Escape, 27)
        Assert.False(buscador.encontrado)
        Assert.Equal("C03", buscador.CodigoBuscar())
    End Sub
End Class
