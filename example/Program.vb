' Example host: a form holding one GalbeNo, its properties taken from the command line.
' mono GalbeNo.Example.exe CONNECTION_STRING [Descripcion] [Property=Value ...]
Module Program
    <STAThread()>
    Sub Main(ByVal args As String())
        Dim buscador As New GalbeNo
        buscador.SqlConección = New SqlClient.SqlConnection(args(0))
        For Each arg As String In args.Skip(1).Where(Function(a) a.Contains("="))
            Dim parts As String() = arg.Split(New Char() {"="c}, 2)
            CallByName(buscador, parts(0), CallType.Let, parts(1))
        Next
        If args.Contains("Descripcion") Then buscador.DescripcionCheck() Else buscador.CodigoCheck()
        ' Loaded before the form is shown, so the control's Load applies the first letters.
        buscador.CargarGrillaRegistros()
        Dim form As New Form
        form.ClientSize = buscador.Size
        form.Controls.Add(buscador)
        Application.Run(form)
        Console.WriteLine("encontrado=" & buscador.encontrado & " Codigo=" & buscador.CodigoBuscar() & _
                          " Numero=" & buscador.NumeroBuscar() & " Descripcion=" & buscador.DescripcionBuscar() & _
                          " Campo1=" & buscador.Campo1() & " Campo2=" & buscador.Campo2() & _
                          " Campo3=" & buscador.Campo3() & " Campo4=" & buscador.Campo4())
    End Sub
End Module
