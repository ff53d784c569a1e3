Imports Mono.Data.Sqlite

''' <summary>
''' The jobs of the window, through the form as the program creates it, against the SQL Server
''' stand-in started on a free port with a new database file for each test.
''' </summary>
Public Class AntDWHTests
    Implements IDisposable

    Private ReadOnly db As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    Private ReadOnly f As New AntDWH
    Private ReadOnly servidor As String

    Public Sub New()
        servidor = "127.0.0.1," & CType(ServidorSql.ServidorSql.Iniciar(db, 0).LocalEndpoint, Net.IPEndPoint).Port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Espera(Function() Not f.bgwProceso.IsBusy)
        f.Dispose()
    End Sub

    ' Pumps the window's messages until the condition holds; fails after 30 seconds.
    Private Sub Espera(ByVal condicion As Func(Of Boolean))
        Dim limite = Now.AddSeconds(30)
        Do Until condicion()
            Assert.True(Now < limite, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub Iniciar()
        f.btnIniciar.PerformClick()
        Assert.True(f.pbUpdate.Visible)
        Espera(Function() Not f.pbUpdate.Visible)
    End Sub

    Private Function Sql(ByVal texto As String, ByVal ParamArray valores As Object()) As Object
        Using cn As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand(texto, cn)
            cn.Open()
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' A row of office 1, document type 1, an international fare of 100 and 200 at a rate of 20.5.
    Private Sub Fila(ByVal tabla As String, ByVal folio As Integer, ByVal dias As Integer, ByVal oficina As String)
        Sql("INSERT INTO " & tabla & " (IDOficina, IDTipoDoc, FolioDoc, FechaEmiDoc, Oficina, IntNal, TarifaEconomica, TarifaAlta, TipoCambioDoc) VALUES (1, 1, @p0, @p1, @p2, 'I', 100, 200, 20.5)", folio, Format(Today.AddDays(dias), "yyyyMMdd"), oficina)
    End Sub

    Private Function Ventas() As String
        Return Sql("SELECT group_concat(x, ' ') FROM (SELECT FolioDoc || ':' || Oficina || ':' || IFNULL(IDEstatus, '') || IFNULL(DocEstatus, '') AS x FROM Ventas ORDER BY FolioDoc)").ToString()
    End Function

    <Fact>
    Public Sub ArrancaYCuenta()
        f.Show()
        Assert.Equal("ANT DataWareHouse", f.Text)
        Espera(Function() f.lblContador.Text <> "Proceso de información en:")
        Assert.Equal("Proceso de información en: 1:59 min.", f.lblContador.Text)
        Espera(Function() f.lblContador.Text = "Proceso de información en: 1:58 min.")
    End Sub

    <Fact>
    Public Sub IniciarSinServidorNoHaceNada()
        f.Show()
        f.btnIniciar.PerformClick()
        Assert.False(f.bgwProceso.IsBusy)
        Assert.False(f.pbUpdate.Visible)
        Assert.True(f.tmrProceso.Enabled)
    End Sub

    <Fact>
    Public Sub DetenerParaLaCuenta()
        f.Show()
        f.btnDetener.PerformClick()
        Assert.False(f.tmrProceso.Enabled)
        Assert.False(f.tmrUpdate.Enabled)
        Assert.Equal("Proceso detenido.", f.lblContador.Text)
        Threading.Thread.Sleep(1200)
        Application.DoEvents()
        Assert.Equal("Proceso detenido.", f.lblContador.Text)
    End Sub

    <Fact>
    Public Sub OcultarYDobleClicEnElIcono()
        f.Show()
        f.btnOcultar.PerformClick()
        Assert.Equal(0.0, f.Opacity)
        Assert.False(f.TopMost)
        GetType(NotifyIcon).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.niAntDWH, {EventArgs.Empty})
        Assert.Equal(1.0, f.Opacity)
        Assert.True(f.TopMost)
    End Sub

    <Fact>
    Public Sub HistoricoUnaSemana()
        Sql("UPDATE datawarehouse_actualizacion SET dw_act = 1")
        Fila("Ventas", 1, 0, "dw")
        Fila("Ventas", 2, -10, "dw")
        Fila("Ventas", 3, -20, "dw")
        Fila("Ventas", 4, -40, "dw")
        Sql("INSERT INTO documento VALUES (1, 1, 2, 0), (1, 1, 4, 0)")
        Sql("INSERT INTO nota_credito VALUES (1, 1, 3, 1)")
        Fila("viewVentas", 5, 0, "vista")
        Fila("viewVentas", 6, -1, "vista")
        f.Show()
        f.txtServidor.Text = servidor
        Iniciar()
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d Proceso OK\.$", f.lblProcesando.Text)
        Assert.Equal("2:dw:0CANCELADO 3:dw:1ACTIVO 4:dw: 5:vista:", Ventas())
        Assert.Equal("null 2050 4100 0 '' ''", Sql("SELECT IFNULL(Columna2, 'null') || ' ' || TarifaEconomica || ' ' || TarifaAlta || ' ' || BoletoConjunto || ' ' || quote(IDCorporativo) || ' ' || quote(TW) FROM Ventas WHERE FolioDoc = 5"))
        Assert.Equal(0L, Sql("SELECT dw_act FROM datawarehouse_actualizacion"))
        Espera(Function() f.lblContador.Text = "Proceso de información en: 9:59 min.")
    End Sub

    <Fact>
    Public Sub RangoDeFechas()
        For dias = -4 To 0
            Fila("Ventas", 10 + dias, dias, "dw")
            Fila("viewVentas", 20 + dias, dias, "vista")
        Next
        f.Show()
        f.txtServidor.Text = servidor
        f.rbRangoFechas.Checked = True
        f.dtFecIni.Value = Today.AddDays(-3)
        f.dtFecFin.Value = Today.AddDays(-1)
        ' Each deleted row takes a while, and the start date is moved during the delete: the
        ' insert still covers the dates that were deleted.
        Sql("CREATE TABLE n AS WITH RECURSIVE c(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM c WHERE x < 5000) SELECT x FROM c")
        Sql("CREATE TRIGGER lento BEFORE DELETE ON Ventas BEGIN SELECT sum(a.x * b.x) FROM n a, n b; END")
        f.btnIniciar.PerformClick()
        Dim cambio = Now.AddSeconds(1)
        Espera(Function() Now > cambio)
        f.dtFecIni.Value = Today.AddDays(-4)
        Espera(Function() Not f.pbUpdate.Visible)
        Assert.Equal("6:dw: 10:dw: 17:vista: 18:vista: 19:vista:", Ventas())
    End Sub

    <Fact>
    Public Sub PasoQueFallaDeshaceTodo()
        Fila("Ventas", 1, 0, "dw")
        Fila("Ventas", 2, -10, "dw")
        Sql("INSERT INTO documento VALUES (1, 1, 2, 0)")
        Sql("ALTER TABLE viewVentas RENAME TO otra")
        f.Show()
        f.txtServidor.Text = servidor
        Iniciar()
        Assert.Matches("(?s)^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d Ocurrió el siguiente error: '.*viewVentas.*'\.$", f.lblProcesando.Text)
        Assert.Equal("1:dw: 2:dw:", Ventas())
        Assert.Equal(0L, Sql("SELECT dw_act FROM datawarehouse_actualizacion"))
        Assert.True(f.tmrProceso.Enabled)
    End Sub

    <Fact>
    Public Sub ServidorAlCargarIniciaEnSeguida()
        Fila("viewVentas", 1, 0, "vista")
        f.txtServidor.Text = servidor
        f.Show()
        Assert.True(f.pbUpdate.Visible)
        Espera(Function() Not f.pbUpdate.Visible)
        Assert.Equal("1:vista:", Ventas())
    End Sub

    ' The next run comes one interval after the end of the last one, also after a run started by hand.
    <Fact>
    Public Sub ActualizacionPeriodica()
        f.tmrUpdate.Interval = 2000
        f.Show()
        f.txtServidor.Text = servidor
        Iniciar()
        Dim pausa = Now.AddSeconds(1)
        Espera(Function() Now > pausa)
        Iniciar()
        Dim fin = Now
        Fila("viewVentas", 1, 0, "vista")
        Espera(Function() f.pbUpdate.Visible)
        Assert.True(Now > fin.AddSeconds(1.5))
        Espera(Function() Not f.pbUpdate.Visible)
        Assert.Equal("1:vista:", Ventas())
    End Sub

    <Fact>
    Public Sub ServidorInalcanzable()
        Dim libre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        libre.Start()
        f.Show()
        f.txtServidor.Text = "127.0.0.1," & CType(libre.LocalEndpoint, Net.IPEndPoint).Port
        libre.Stop()
        f.btnIniciar.PerformClick()
        ' Detener is ignored while the run is busy.
        f.btnDetener.PerformClick()
        Assert.NotEqual("Proceso detenido.", f.lblContador.Text)
        Dim aviso As Form = Nothing
        Espera(Function()
                   aviso = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Text = "Error de conexión")
                   Return aviso IsNot Nothing
               End Function)
        aviso.Invoke(New MethodInvoker(AddressOf aviso.Close))
        Espera(Function() Not f.pbUpdate.Visible)
        Assert.True(f.tmrProceso.Enabled)
        Assert.True(f.tmrUpdate.Enabled)
    End Sub
End Class
