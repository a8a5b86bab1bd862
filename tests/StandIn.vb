''' <summary>
''' The SQL Server stand-in on a free loopback port, serving a new SQLite file that holds CLIENTES,
''' written here through SqlClient.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    ''' <summary>
    ''' GetTempFileName leaves an empty file, which SQLite opens as a new empty database.
    ''' </summary>
    Private ReadOnly file As String = Path.GetTempFileName()
    Private ReadOnly server As SqlServerStandIn

    Public Sub New()
        ' Port 0 lets the system choose a free loopback port; Port reads it back from the listener
        ' once it has started.
        server = New SqlServerStandIn(0, file)
        server.Start()
        ConnectionString = "Server=127.0.0.1," & server.Port & ";User ID=sa;Password=test"
        Using cnn As New SqlConnection(ConnectionString)
            cnn.Open()
            Call New SqlCommand("CREATE TABLE CLIENTES (CODEMPRESA INTEGER, ID TEXT, NUMERO TEXT, NOMBRE TEXT, LOCALIDAD TEXT)", cnn).ExecuteNonQuery()
            For Each row As String In {"1|C01|0001|ACME SA|ROSARIO", "1|C02|0002|BETA SRL   |CORDOBA", _
                                       "1|C03|0003|CASA O'BRIEN|MENDOZA", "1|C04|0004|DELTA ACME|ROSARIO", "2|C05|0001|OTRA|SALTA"}
                Dim values As String() = row.Split("|"c)
                Dim insert As New SqlCommand("INSERT INTO CLIENTES VALUES (@Empresa, @Id, @Numero, @Nombre, @Localidad)", cnn)
                insert.Parameters.AddWithValue("@Empresa", CInt(values(0)))
                insert.Parameters.AddWithValue("@Id", values(1))
                insert.Parameters.AddWithValue("@Numero", values(2))
                insert.Parameters.AddWithValue("@Nombre", values(3))
                insert.Parameters.AddWithValue("@Localidad", values(4))
                insert.ExecuteNonQuery()
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        server.Stop()
        IO.File.Delete(file)
    End Sub
End Class
