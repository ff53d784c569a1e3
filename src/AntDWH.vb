' Rebuilds the Ventas table of the ant SQL Server database on a repeating cycle, with the work
' done on a BackgroundWorker so the form stays responsive. A run starts when the form loads with a
' server name already filled in, when the start button is pressed, or on a tick of tmrUpdate; the
' start button and tmrUpdate both check IsBusy first, so they never start a second run while one
' is in flight. DoWork runs every statement inside one transaction. RunWorkerCompleted then resets
' the countdown to 10:00 and re-enables both timers, and that is what keeps the cycle going.
' tmrProceso only drives the countdown text, and the stop button switches both timers off between
' runs.
Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class AntDWH


    Private Sub AntDWH_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' DoWork writes lblProcesando.Text from the worker thread, and this setting lets those
        ' writes go through without the cross-thread exception.
        CheckForIllegalCrossThreadCalls = False
        ' A run only starts here when txtServidor already holds a server name at load. With it
        ' empty, the form waits for the start button.
        If txtServidor.Text.Length > 0 Then
            'Detiene el proceso                      
            tmrProceso.Enabled = False
            'Muestra el gif                 
            pbUpdate.Visible = True
            'Inicia el backgroundworker
            bgwProceso.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Countdown shown by tmrProceso_Tick. Every start, stop and completion resets it to 10:00, so
    ''' the 2:00 start value only shows if the countdown ticks before any of those.
    ''' </summary>
    Private intMinutos As Int32 = 2
    Private intSegundos As Int32 = 0

    Private bAvisos As Boolean = True

    'Conexión
    Function DbConn() As SqlClient.SqlConnection
        ' The server comes straight from txtServidor at call time. The database and login are
        ' fixed.
        Dim conn As New SqlConnection("data source=" & Me.txtServidor.Text & ";initial catalog=ant;password=YOUR_PASSWORD;persist security info=True;user id=ant;packet size=4096")
        Try
            conn.Open()
        Catch x As SqlException
            MessageBox.Show("No se puede conectar a la base de datos debido a la siguiente causa: " & x.Message, "Error de conexión", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Nothing is the failure signal that DoWork checks. The message box has already
            ' explained the cause.
            Return Nothing
        End Try
        Return conn
    End Function

    'Proceso general
    Private Sub btnIniciar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIniciar.Click
        ' RunWorkerAsync throws if the worker is already running, so the IsBusy check turns a
        ' second click during a run into a no-op.
        If txtServidor.Text.Length > 0 AndAlso Not bgwProceso.IsBusy Then
            intSegundos = 0
            intMinutos = 10
            'Detiene el proceso
            tmrProceso.Enabled = False
            ' Both timers are off for the whole run. RunWorkerCompleted switches them back on.
            tmrUpdate.Enabled = False
            'Muestra el gif
            Me.pbUpdate.Visible = True
            'Muestra el label de procesando
            Me.lblProcesando.Visible = True
            'Inicia el backgroundworker
            bgwProceso.RunWorkerAsync()
        End If


    End Sub

    Private Sub btnDetener_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetener.Click
        ' While a run is in progress the click does nothing. Stopping mid-run is not possible, and
        ' completion re-enables the timers in any case.
        If Not bgwProceso.IsBusy Then
            intSegundos = 0
            intMinutos = 10
            'Detiene los procesos
            tmrProceso.Enabled = False
            tmrUpdate.Enabled = False
            'Oculta el gif
            Me.pbUpdate.Visible = False
            ' Only the timers are stopped. The form stays open, and the start button resumes the
            ' cycle.
            lblContador.Text = "Proceso detenido."
        End If
    End Sub


    Private Sub tmrProceso_Tick(sender As Object, e As EventArgs) Handles tmrProceso.Tick
        ' Minutes drop only when seconds wrap, e.g. 10:00 goes to 9:59, then 9:58 down to 9:00,
        ' then 8:59.
        If intSegundos = 0 Then
            intMinutos -= 1
            intSegundos = 59
        Else
            intSegundos -= 1
        End If
        ' Single-digit seconds get a leading zero, e.g. intMinutos 9 and intSegundos 5 show "9:05"
        ' rather than "9:5".
        If intSegundos.ToString.Length = 1 Then
            Me.lblContador.Text = "Proceso de información en: " & intMinutos & ":0" & intSegundos & " min."
        Else
            Me.lblContador.Text = "Proceso de información en: " & intMinutos & ":" & intSegundos & " min."
        End If
    End Sub

    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        ' Each tick launches a run unless one is still going. Disabling both timers here means no
        ' further ticks arrive until RunWorkerCompleted restarts them.
        If Not bgwProceso.IsBusy Then
            'Detiene el proceso
            tmrProceso.Enabled = False
            tmrUpdate.Enabled = False
            'Muestra el gif
            Me.pbUpdate.Visible = True
            'Inicia el backgroundworker
            bgwProceso.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: raise the dw_act flag, refresh statuses from documento,
    ''' refresh statuses from nota_credito, delete and reload the chosen dates from viewVentas,
    ''' clear the flag, then commit. Any failure rolls back everything done so far and leaves the
    ''' error in lblProcesando.
    ''' </summary>
    Private Sub bgwProceso_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwProceso.DoWork

        'Hace la conexión
        Dim cn As SqlConnection = DbConn()
        ' DbConn has already shown the reason. RunWorkerCompleted still runs after this exit, so
        ' the timers restart and a later tmrUpdate tick tries again.
        If cn Is Nothing Then
            Exit Sub
        End If

        'Variables
        Dim tran As SqlTransaction
        ' One command object is reused for every statement and keeps the same connection and
        ' transaction throughout; only its text changes.
        Dim cmd As New SqlCommand
        Dim strSQL As String = ""
        Dim strFiltro As String

        'Inicia la transacción
        tran = cn.BeginTransaction(IsolationLevel.ReadUncommitted)

        ' A timeout of 0 lets each statement run with no time limit, which the large delete and
        ' insert can need.
        cmd.CommandTimeout = 0
        cmd.Connection = cn
        cmd.Transaction = tran

        ' dw_act is set to 1 here and back to 0 just before the commit, in the same transaction. A
        ' rollback therefore also undoes this change.
        strSQL = "UPDATE datawarehouse_actualizacion SET dw_act = 1 "
        cmd.CommandText = strSQL

        'Ejecuta el comando
        Try
            ' ExecuteScalar is used for statements that return no rows, so its result is ignored
            ' and only the side effect counts.
            cmd.ExecuteScalar()
        Catch ex As Exception
            ' Each failure path rolls back and closes the connection before exiting, because the
            ' normal close at the end of the method is skipped.
            tran.Rollback()
            cn.Close()
            Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Ocurrió el siguiente error: '" & ex.Message & "'."
            Exit Sub
        End Try

        'Actualiza el estatus de los documentos
        strSQL = "UPDATE Ventas "
        strSQL += "SET "
        strSQL += "IDEstatus = a.doc_estatus, "
        ' A doc_estatus of 1 maps to 'ACTIVO', and every other value, including 0, maps to
        ' 'CANCELADO'.
        strSQL += "DocEstatus = (CASE a.doc_estatus WHEN 1 THEN 'ACTIVO' ELSE 'CANCELADO' END) "
        strSQL += "FROM "
        strSQL += "documento a "
        strSQL += "WHERE "
        strSQL += "IDOficina = a.suc_id AND "
        strSQL += "IDTipoDoc = a.tipdoc_id AND "
        strSQL += "FolioDoc = a.doc_folio AND "
        ' Rows are matched on office, document type and folio, but only if issued within 31 days
        ' of today. Dates are written as eight unseparated digits, year first, which SQL Server
        ' reads the same under any language setting.
        strSQL += "FechaEmiDoc >= DATEADD(day, -31, '" & Format(Now, "yyyyMMdd") & "')"
        cmd.CommandText = strSQL
        'Ejecuta el comando
        Try
            cmd.ExecuteScalar()
        Catch ex As Exception
            tran.Rollback()
            cn.Close()
            Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Ocurrió el siguiente error: '" & ex.Message & "'."
            Exit Sub
        End Try


        'Actualiza el estatus de las notas de crédito
        strSQL = "UPDATE Ventas "
        strSQL += "SET "
        strSQL += "IDEstatus = a.nc_estatus, "
        strSQL += "DocEstatus = (CASE a.nc_estatus WHEN 1 THEN 'ACTIVO' ELSE 'CANCELADO' END) "
        strSQL += "FROM "
        strSQL += "nota_credito a "
        strSQL += "WHERE "
        strSQL += "IDOficina = a.suc_id AND "
        strSQL += "IDTipoDoc = a.tipdoc_id AND "
        strSQL += "FolioDoc = a.nc_folio AND "
        ' Same matching and 31-day window as the documento update, using the credit note's folio
        ' column.
        strSQL += "FechaEmiDoc >= DATEADD(day, -31, '" & Format(Now, "yyyyMMdd") & "')"
        cmd.CommandText = strSQL
        'Ejecuta el comando
        Try
            cmd.ExecuteScalar()
        Catch ex As Exception
            tran.Rollback()
            cn.Close()
            Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Ocurrió el siguiente error: '" & ex.Message & "'."
            Exit Sub
        End Try

        ' The delete and the later insert must cover the same dates, or rows are lost or
        ' duplicated. The WHERE clause is built once, here, and the insert reuses it, so a
        ' change of the controls or of the date during the run does not reach the insert.
        strSQL = "DELETE FROM Ventas "
        strSQL += "WHERE "
        ' With rbHistSem checked, only today's rows are reloaded. Otherwise the range from
        ' dtFecIni to dtFecFin is used, and BETWEEN includes both end dates.
        If Me.rbHistSem.Checked Then
            strFiltro = "FechaEmiDoc = '" & Format(Now, "yyyyMMdd") & "'"
        Else
            strFiltro = "FechaEmiDoc BETWEEN '" & Format(Me.dtFecIni.Value, "yyyyMMdd") & "' AND '" & Format(Me.dtFecFin.Value, "yyyyMMdd") & "'"
        End If
        strSQL += strFiltro

        cmd.CommandText = strSQL

        'Ejecuta el comando
        Try
            cmd.ExecuteScalar()
            strSQL = "INSERT INTO Ventas "
            ' The insert has no column list, so this select must give the columns in exactly the
            ' order and number of Ventas. A new column in Ventas needs a matching entry at the
            ' same position here.
            strSQL += "SELECT [IDOficina]"
            ' The second column of Ventas is always loaded as NULL.
            strSQL += ",NULL"
            strSQL += ",[Oficina]"
            strSQL += ",[Iata]"
            strSQL += ",[IDTipoDoc]"
            strSQL += ",[TipoDoc]"
            strSQL += ",[FolioDoc]"
            strSQL += ",[FechaEmiDoc]"
            strSQL += ",[IDMoneda]"
            strSQL += ",[MonedaDoc]"
            strSQL += ",[TipoCambioDoc]"
            strSQL += ",[IDCliente]"
            strSQL += ",[DKDoc]"
            strSQL += ",[IDDepto]"
            strSQL += ",[DeptoCteDoc]"
            strSQL += ",[IDCC]"
            strSQL += ",[CCCteDoc]"
            strSQL += ",[ClienteRS]"
            strSQL += ",[ClienteRFC]"
            strSQL += ",[IDContactoTit]"
            strSQL += ",[IDContactoAux]"
            strSQL += ",[ConTitNombre]"
            strSQL += ",[ConAuxNombre]"
            strSQL += ",[TotalDoc]"
            strSQL += ",[DocSolicitadoPor]"
            strSQL += ",[IDGDS]"
            strSQL += ",[DocGDS]"
            strSQL += ",[DocClaveRerservacion]"
            strSQL += ",[IDEstatus]"
            strSQL += ",[DocEstatus]"
            strSQL += ",[DocReferencia]"
            strSQL += ",[Boleto]"
            ' ISNULL replaces missing values with 0 or an empty string, here and in the other
            ' wrapped columns.
            strSQL += ",ISNULL([BoletoConjunto], 0)"
            strSQL += ",[IDProveedor]"
            strSQL += ",[ProvClaveRes]"
            strSQL += ",[ProvNomComer]"
            strSQL += ",[ProvRS]"
            strSQL += ",[IDServicio]"
            strSQL += ",[Servicio]"
            strSQL += ",[IntNal]"
            strSQL += ",[Concepto]"
            strSQL += ",[Pasajero]"
            strSQL += ",[IDPasajero]"
            strSQL += ",[Tarifa]"
            strSQL += ",[Impuestos]"
            strSQL += ",[TotalBoleto]"
            strSQL += ",[Tarifa0]"
            strSQL += ",[Tarifa16]"
            strSQL += ",[Tarifa11]"
            strSQL += ",[Tarifa4]"
            strSQL += ",[Clase]"

            strSQL += ",[CtaContCte]"

            strSQL += ",ISNULL([IDCorporativo], '')"
            strSQL += ",[Corporativo]"
            strSQL += ",[TipoDocTipo]"
            strSQL += ",[IDTipoProv]"
            strSQL += ",[TipoProv]"
            strSQL += ",[IDTipServ]"
            strSQL += ",[TipoServicio]"
            strSQL += ",[IVA]"
            strSQL += ",[IVA0]"
            strSQL += ",[IVA16]"
            strSQL += ",[IVA11]"
            strSQL += ",[IVA4]"
            strSQL += ",[OtrosImpuestos]"
            strSQL += ",[IDFormaPago]"
            strSQL += ",[FormaPago]"
            strSQL += ",[NumeroTarjeta]"
            strSQL += ",[ISH]"
            strSQL += ",[Propinas]"
            strSQL += ",[Base]"
            strSQL += ",[PctComAg]"
            strSQL += ",[ComisionAg]"
            strSQL += ",[IVAComisionAg]"
            strSQL += ",[FechaPago]"
            strSQL += ",ISNULL([MontoPago], 0)"
            strSQL += ",[FechaSalida] "
            strSQL += ",[FechaRegreso]"
            strSQL += ",[TarifaCxS]"
            strSQL += ",[Origen]"
            strSQL += ",[Destino]"
            strSQL += ",ISNULL([TW], '')"
            strSQL += ",ISNULL([TP], 0)"
            strSQL += ",ISNULL([TB], 0)"
            strSQL += ",ISNULL([FSV], '')"
            strSQL += ",ISNULL([Ahorro], '')"
            strSQL += ",[BolRevisado]"
            strSQL += ",[TourCode]"

            ' International rows (IntNal 'I') are converted with the document exchange rate, e.g.
            ' TarifaEconomica 100 with TipoCambioDoc 20 loads as 2000. Other rows load unchanged.
            strSQL += ",(CASE WHEN IntNal = 'I' THEN ([TarifaEconomica] * [TipoCambioDoc]) ELSE [TarifaEconomica] END)"

            strSQL += ",(CASE WHEN IntNal = 'I' THEN ([TarifaAlta] * [TipoCambioDoc]) ELSE [TarifaAlta] END)"

            strSQL += ",[CodigoJustificacionTarifa]"
            strSQL += ",[AC1]"
            strSQL += ",[AC2]"
            strSQL += ",[AC3]"
            strSQL += ",[AC4]"
            strSQL += ",[AC5]"
            strSQL += ",[AC6]"
            strSQL += ",[AC7]"
            strSQL += ",[AC8]"
            strSQL += ",[AC9]"
            strSQL += ",[AC10]"
            strSQL += ",[AC11]"
            strSQL += ",[AC12]"
            strSQL += ",[AC13]"
            strSQL += ",[AC14]"
            strSQL += ",[AC15]"
            strSQL += ",[AC16]"
            strSQL += ",[AC17]"
            strSQL += ",[AC18]"
            strSQL += ",[AC19]"
            strSQL += ",[AC20]"
            strSQL += ",[DES01]"
            strSQL += ",[DES02]"
            strSQL += ",[DES03]"
            strSQL += ",[ClienteEmail]"
            strSQL += ",[OrdenCompra]"
            strSQL += ",[DocumentoLigado]"
            strSQL += ",[NumServicio]"
            strSQL += ",[LF]"
            strSQL += ",[FF]"
            strSQL += ",[FJ]"
            strSQL += ",[EstatusBoleto]"
            strSQL += ",[CodigoImpVW]"
            strSQL += ",[BoletosVendidos]"
            strSQL += ",[BoletosDevueltos]"
            strSQL += ",[MontoVenta]"
            strSQL += ",[MontoDevolucion]"
            strSQL += ",[PseudoCity]"
            strSQL += ",[DebitoCredito]"
            strSQL += ",[UDID1]"
            strSQL += ",[UDID2]"
            strSQL += ",[UDID3]"
            strSQL += ",[UDID4]"
            strSQL += ",[UDID5]"
            strSQL += ",[UDID6]"
            strSQL += ",[UDID7]"
            strSQL += ",[UDID8]"
            strSQL += ",[UDID9]"
            strSQL += ",[HTLCadena]"
            strSQL += ",[HTLPropiedad]"
            strSQL += ",[HTLNoches]"
            strSQL += ",[HTLCuartos]"
            strSQL += ",[HTLTarifaNoche]"
            strSQL += ",[HTLConfirmacion]"
            strSQL += ",[HTLTipoCuarto]"
            strSQL += ",[HTLTipoMonedaHotel]"
            strSQL += ",[HTLTipoMonedaLocal]"
            strSQL += ",[HTLCodigoApto]"
            strSQL += ",[HTLDireccion]"
            strSQL += ",[HTLFechaIn]"
            strSQL += ",[HTLFechaOut]"
            strSQL += ",[DocRefacturado]"
            strSQL += ",[PctSCom]"
            strSQL += ",[MontoSCom]"
            strSQL += ",[IVASCom]"
            strSQL += ",[TipoFormaPago]"
            strSQL += ",[PctComAgBSP]"
            strSQL += ",[ComisionAgBSP]"
            strSQL += ",[IVAComisionAgBSP]"
            strSQL += ",[TarifaBajoCosto]"
            strSQL += ",[IvaBajoCosto]"
            strSQL += ",[OtrosImpuestosBajoCosto]"
            strSQL += ",ISNULL([CentroCostoAg], '') "
            strSQL += ",[DES04]"
            strSQL += ",[DES05]"
            strSQL += ",[DES06]"
            strSQL += ",[DES07]"
            strSQL += ",[DES08]"
            strSQL += ",[DES09]"
            strSQL += ",[DES10]"
            strSQL += ",[DES11]"
            strSQL += ",[DES12]"
            strSQL += ",[DES13]"
            strSQL += ",[DES14]"
            strSQL += ",[DES15]"
            strSQL += ",[DES16]"
            strSQL += ",[DES17]"
            strSQL += ",[DES18]"
            strSQL += ",[DES19]"
            strSQL += ",[DES20] "
            strSQL += ",[TarifaPrecompra] "
            strSQL += ",[Break1] "
            strSQL += ",[Break2] "
            strSQL += ",[Break3] "
            strSQL += ",[Break4] "
            strSQL += ",[Break5] "
            strSQL += ",[Break6] "
            strSQL += "FROM [ant].[dbo].[viewVentas] "
            strSQL += "WHERE "
            ' The same condition as the delete above.
            strSQL += strFiltro
            cmd.CommandText = strSQL

            cmd.ExecuteScalar()

            ' Clearing the flag is the last statement before the commit, so dw_act is only 0 once
            ' the reload is complete.
            strSQL = "UPDATE datawarehouse_actualizacion SET dw_act = 0 "
            cmd.CommandText = strSQL

            'Ejecuta el comando
            Try
                cmd.ExecuteScalar()
            Catch ex As Exception
                tran.Rollback()
                cn.Close()
                Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Ocurrió el siguiente error: '" & ex.Message & "'."
                Exit Sub
            End Try

            'Inica el commit
            tran.Commit()
            ' Only this path reports success. The connection is closed after the Try.
            Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Proceso OK."
        Catch ex As Exception
            ' Catches a failure in the delete, the insert or the commit. The earlier status
            ' updates are rolled back along with them.
            tran.Rollback()
            cn.Close()
            Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Ocurrió el siguiente error: '" & ex.Message & "'."
            Exit Sub
        End Try
        'Cierra la conexión
        cn.Close()
    End Sub

    ''' <summary>
    ''' Runs after success, after failure, and after an early exit from DoWork alike, and shows an
    ''' error that DoWork did not catch. The first countdown tick after this shows 9:59.
    ''' </summary>
    Private Sub bgwProceso_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgwProceso.RunWorkerCompleted
        ' The countdown and timers restart whatever the outcome of the run, so a failed run is
        ' simply retried on a later tmrUpdate tick.
        If e.Error IsNot Nothing Then
            Me.lblProcesando.Text = Format(Now, "dd/MM/yyyy HH:mm:ss") & " Ocurrió el siguiente error: '" & e.Error.Message & "'."
        End If

        intSegundos = 0
        intMinutos = 10

        'Iniciar los procesos
        tmrProceso.Enabled = True
        tmrUpdate.Enabled = True

        'Oculta el gif 
        Me.pbUpdate.Visible = False

    End Sub

    'Icono de las notificaciones del sistema
    Private Sub niAntDWH_DoubleClick(sender As Object, e As EventArgs) Handles niAntDWH.DoubleClick
        ' Opacity runs from 0 to 1, so this shows the form fully opaque again after btnOcultar hid
        ' it.
        Me.Opacity = 100
        Me.TopMost = True
    End Sub

    Private Sub btnOcultar_Click(sender As Object, e As EventArgs) Handles btnOcultar.Click
        ' Hides the form without closing it. The timers and any run in progress carry on, and
        ' double-clicking the tray icon brings the form back.
        Me.Opacity = 0
        Me.TopMost = False
    End Sub
End Class
