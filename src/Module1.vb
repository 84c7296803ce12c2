' Builds a per-park dashboard of today's and this month's parking figures and stores it in a
' central SQL Server database. buscar_parkings first loads every park's monthly app rotation and
' booking revenue from a web MySQL database into one DataTable. It then reads the active parks and
' starts one task per park. Each task connects to that park's own system, SQL Server for one
' equipment type and MySQL for the other, gathers today's takings, occupancy and subscription
' balance, and writes them through anadir_datos. The subscription total to collect is then handed
' to the month routine, which adds the month's revenue and the DataTable values and writes them
' through anadir_datos_mes.
Imports System.Data.SqlClient
Imports MySqlConnector
Module Module1
    ''' <summary>
    ''' Module-level command, assigned only in buscar_parkings for the query that lists the parks.
    ''' </summary>
    Dim myCommand As SqlCommand
    Sub Main()
        ' The program ends when buscar_parkings returns, and that happens only after every park
        ' task has finished.
        buscar_parkings()

    End Sub
    Sub buscar_parkings()
        ' The DataTable is built once, before any task starts, and is shared by all park tasks.
        ' Each month routine only looks up its own park's row in it, so the web database is not
        ' queried once per park.
        Dim Dtdatosrotacion As DataTable = ObtenerDatosReservasYRotaciones(Year(Now), Month(Now))
        ' The central connection stays open while the loop reads park rows. It closes only after
        ' all tasks have been waited on.
        Using myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            Dim myReader As SqlDataReader
            myConnection.Open()
            ' Only active parks whose name does not contain 'S.L' are processed, in name order.
            ' The order only decides when each task starts.
            myCommand = New SqlCommand("Select * from parking where activo=1 and nombre not like '%S.L%' order by nombre", myConnection)
            myReader = myCommand.ExecuteReader()
            Dim tasks As New List(Of Task)
            While myReader.Read()
                ' Every column is copied into locals declared inside the loop before the task is
                ' created. The lambda runs later, after the reader has moved on to other rows. For
                ' optional fields a DBNull becomes Nothing.
                Dim parking As Integer = myReader("idparking")
                Dim myconnectionstring As String
                ' connectionstring2 serves only as a switch. A park with no value there is
                ' skipped, and inside the task the text is replaced by a string built from ip,
                ' user and password.
                myconnectionstring = If(IsDBNull(myReader("connectionstring2")), Nothing, myReader("connectionstring2").ToString())
                Dim equipo As String = myReader("equipos").ToString()
                Dim imasdetres_id As String = If(IsDBNull(myReader("imasdtres_id")), Nothing, myReader("imasdtres_id").ToString())
                Dim ip As String = If(IsDBNull(myReader("ip")), Nothing, myReader("ip").ToString())
                Dim bbdd_user As String = If(IsDBNull(myReader("bbdd_user")), Nothing, myReader("bbdd_user").ToString())
                Dim bbdd_pass As String = If(IsDBNull(myReader("bbdd_pass")), Nothing, myReader("bbdd_pass").ToString())

                ' Each park runs on its own thread-pool task, so several parks are queried at the
                ' same time, each over its own connections.
                Dim task As Task = Task.Run(
                    Sub()

                        Dim total_cobrar_mes As Double = 0

                        If myconnectionstring Is Nothing = False Then

                            ' Any exception from either branch is caught and dropped here, so one
                            ' unreachable park does not stop the others. If the day step fails,
                            ' the park's rows keep their previous values; if only the month step
                            ' fails, the daily row is already updated.
                            Try
                                ' A park whose equipo matches neither value passes the gate above
                                ' but does nothing.
                                If equipo = "Equinsa" Then


                                    ' Connects to a named SQL Server instance on the park's host,
                                    ' using the saga catalog and a 60 second connection timeout.
                                    myconnectionstring = "Server= " & ip & "\SAGA;User Id=" & bbdd_user & ";Password=" & bbdd_pass & ";TrustServerCertificate=True;Initial Catalog=saga;Persist Security Info=True;Connection Timeout=60"

                                    Using myconn As New SqlClient.SqlConnection(myconnectionstring)
                                        ' Both calls share one connection: the day routine opens
                                        ' it, the month routine finds it already open, and End
                                        ' Using closes it. If the day routine throws, the month
                                        ' routine is not run for this park.
                                        total_cobrar_mes = Buscar_datos_equinsa(parking, myconn)
                                        ' The day's subscription total to collect is passed on and
                                        ' stored as the abonados value of the month row.
                                        Buscar_datos_equinsa_mes(parking, myconn, total_cobrar_mes, Dtdatosrotacion, imasdetres_id)
                                    End Using

                                ElseIf equipo = "ImasDtres" Then

                                    ' MySQL branch, connecting to the park's own database on its
                                    ' host. imasdetres_id is the park's id in the web database and
                                    ' in the shared DataTable.
                                    myconnectionstring = "Server=" & ip & ";User ID=" & bbdd_user & ";Password=" + bbdd_pass + ";Persist Security Info=True;Database=3access;Connect Timeout=60"
                                    Using myConn As New MySqlConnection(myconnectionstring)
                                        total_cobrar_mes = Buscar_datos_imasdtres(parking, myConn, imasdetres_id)
                                        Buscar_datos_imasdtres_mes(parking, myConn, imasdetres_id, total_cobrar_mes, Dtdatosrotacion)
                                    End Using
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                    End Sub)
                tasks.Add(task)
            End While
            ' WaitAll blocks until every park task ends. Each task catches its own exceptions, so
            ' a failed park does not make this call throw.
            Task.WaitAll(tasks.ToArray())
            myReader.Close()
        End Using


    End Sub
    ''' <summary>
    ''' Reads today's takings and current occupancy from the park's SQL Server, then its current
    ''' subscription balance. It writes them with anadir_datos and returns the subscription total
    ''' still to collect. The park id arrives as text and is converted implicitly when passed on as
    ''' an Integer.
    ''' </summary>
    Function Buscar_datos_equinsa(parking As String, myConn As SqlConnection) As Double

        ' Every figure starts at 0 and stays 0 when its query yields no row or a NULL.
        Dim total As Integer = 0
        Dim rotacion As Integer = 0
        Dim abonado_reserva As Integer = 0
        Dim pendiente_reserva As Integer = 0
        Dim facturado As Double = 0
        Dim frotacion As Double = 0
        Dim efectivo As Double = 0
        Dim tarjeta As Double = 0
        Dim otros As Double = 0
        Dim caja As Double = 0
        Dim atm As Double = 0
        Dim abonos As Integer = 0
        Dim media As Double = 0
        Dim total_cobrar As Double = 0
        Dim cobrado As Double = 0
        Dim pendiente As Double = 0
        Dim pendiente_caja As Double = 0
        Dim pendiente_trans As Double = 0
        Dim pendiente_banco As Double = 0


        If myConn.State = ConnectionState.Closed Then
            myConn.Open()
        End If

        ' Sums today's payment lines by payment method and cashier type, comparing calendar days
        ' on the database clock. It cross-joins one row of counts of vehicles present (estpre 3,
        ' indestpag not 1), classified by product description. Grouping by the four counts gives a
        ' single row. With no payments today, the WHERE leaves nothing to group and no row comes
        ' back, so the occupancy counts also stay 0.
        Dim comandEstadoP As New SqlCommand("SELECT SUM(dbo.detcob.imptot) AS Facturado,SUM(CASE WHEN [codtipcon]  not in (9) then dbo.detcob.imptot else 0 END) AS Rotacion, 
													 SUM(CASE WHEN codforpag in (0) then dbo.detcob.imptot else 0 END) AS Efectivo,
SUM(CASE WHEN codforpag in (1,2,6) and mos not like '%Telpark%'  then dbo.detcob.imptot else 0 END) AS Tarjeta,
SUM(CASE WHEN codforpag not in (0,1,2,6) then dbo.detcob.imptot else 0 END) AS Otros,
SUM(CASE WHEN tipapa =4 and mos not like '%Telpark%'  then dbo.detcob.imptot else 0 END) AS [Caja manual],
SUM(CASE WHEN tipapa =7 and mos not like '%Telpark%'  then dbo.detcob.imptot else 0 END) AS [ATM],
coches.Totales, coches.Rotacion, coches.Reservas, coches.Abonados
FROM  dbo.cob 
INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob 
INNER JOIN grupro on grupro.cod = detcob.codgrupro
CROSS JOIN
(SELECT 
	COUNT(dbo.proencir.codgrupro) AS Totales, 
	SUM(CASE WHEN des LIKE  '%ROTACION%' or des LIKE '%EasyPark%'  THEN 1 ELSE 0 END) AS Rotacion,
	SUM(CASE WHEN des LIKE '%ABONO%' THEN 1 ELSE 0 END) AS Abonados, 
	SUM(CASE WHEN des LIKE '%Reserva web%' or des like '%ElParking (bonos)%' THEN 1 ELSE 0 END) AS Reservas  
	FROM dbo.proencir 
	INNER JOIN dbo.grupro ON dbo.proencir.codgrupro = dbo.grupro.cod 
	WHERE 
	(dbo.proencir.estpre = 3) AND (dbo.proencir.indestpag <> 1))
coches 
WHERE 
(CONVERT(date,dbo.cob.fechor) =CONVERT(date,GETDATE()))
GROUP BY 
coches.Totales,coches.Rotacion,coches.Reservas, coches.Abonados", myConn)

        ' A timeout of 0 lets this query run without a time limit.
        comandEstadoP.CommandTimeout = 0

        Dim sdrEstadoP As SqlDataReader = comandEstadoP.ExecuteReader()
        While sdrEstadoP.Read()
            facturado = If(IsDBNull(sdrEstadoP("Facturado")) = False, sdrEstadoP("Facturado"), 0)
            ' The result has two columns named Rotacion, and a lookup by name returns the first
            ' one. That is ordinal 1, the money from products with codtipcon not 9, which goes to
            ' frotacion. Ordinals run 0 Facturado to 6 ATM, then 7 Totales, 8 Rotacion, 9
            ' Reservas, 10 Abonados.
            frotacion = If(IsDBNull(sdrEstadoP("Rotacion")) = False, sdrEstadoP("Rotacion"), 0)
            total = If(IsDBNull(sdrEstadoP("Totales")) = False, sdrEstadoP("Totales"), 0)
            ' Ordinal 8 is coches.Rotacion, the count of vehicles on rotation or app products.
            ' Adding a column earlier in the SELECT would shift this index.
            rotacion = If(IsDBNull(sdrEstadoP(8)) = False, sdrEstadoP(8), 0)
            ' Vehicles on subscription products go to abonado_reserva, and those on booking
            ' products go to pendiente_reserva, which anadir_datos stores as reserva.
            abonado_reserva = If(IsDBNull(sdrEstadoP("Abonados")) = False, sdrEstadoP("Abonados"), 0)
            pendiente_reserva = If(IsDBNull(sdrEstadoP("Reservas")) = False, sdrEstadoP("Reservas"), 0)
            efectivo = If(IsDBNull(sdrEstadoP("Efectivo")) = False, sdrEstadoP("Efectivo"), 0)
            tarjeta = If(IsDBNull(sdrEstadoP("Tarjeta")) = False, sdrEstadoP("Tarjeta"), 0)
            otros = If(IsDBNull(sdrEstadoP("Otros")) = False, sdrEstadoP("Otros"), 0)
            caja = If(IsDBNull(sdrEstadoP("Caja manual")) = False, sdrEstadoP("Caja manual"), 0)
            atm = If(IsDBNull(sdrEstadoP("ATM")) = False, sdrEstadoP("ATM"), 0)
        End While
        sdrEstadoP.Close()

        ' Covers subscription periods that include now and have more than 1 still to collect. Rows
        ' with a codcobpen count as collected and the rest as pending. Pending is split by
        ' codforpag: 0, 1, 2 and 6 as till, 4 as transfer, 3 as bank charge, so any other code is
        ' in PENDIENTE but in none of its parts. Without GROUP BY the query returns one row, with
        ' NULL sums when nothing matches.
        Dim consulta As String = "SELECT COUNT(dbo.renpro.idepro) AS ABONOS, AVG(dbo.renpro.imppencob) AS MEDIA, SUM(dbo.renpro.imppencob) AS [TOTAL A COBRAR], 
SUM(CASE WHEN codcobpen IS NOT NULL THEN dbo.renpro.imppencob ELSE 0 END) AS COBRADO,  
SUM(CASE WHEN codcobpen IS NULL THEN dbo.renpro.imppencob ELSE 0 END) AS PENDIENTE, 
SUM(CASE WHEN (codcobpen IS NULL AND codforpag IN (0, 1, 2, 6)) THEN dbo.renpro.imppencob ELSE 0 END) AS [PENDIENTE CAJA], 
 SUM(CASE WHEN (codcobpen IS NULL AND codforpag = 4) THEN dbo.renpro.imppencob ELSE 0 END) AS [PENDIENTE TRANSFERENCIA],
SUM(CASE WHEN (codcobpen IS NULL AND codforpag = 3) THEN dbo.renpro.imppencob ELSE 0 END) AS [PENDIENTE CARGO EN CUENTA]
FROM     dbo.renpro INNER JOIN dbo.proencir ON dbo.renpro.idepro = dbo.proencir.idepro INNER JOIN dbo.cli ON dbo.proencir.codcli = dbo.cli.cod 
WHERE imppencob>1 and  
(GETDATE() BETWEEN dbo.renpro.initra AND dbo.renpro.fintra)"

        Dim comand As New SqlCommand(consulta, myConn)
        Dim sdr As SqlDataReader = comand.ExecuteReader()
        While sdr.Read()
            abonos = If(IsDBNull(sdr("ABONOS")) = False, sdr("ABONOS"), 0)
            media = If(IsDBNull(sdr("MEDIA")) = False, sdr("MEDIA"), 0)
            total_cobrar = If(IsDBNull(sdr("TOTAL A COBRAR")) = False, sdr("TOTAL A COBRAR"), 0)
            cobrado = If(IsDBNull(sdr("COBRADO")) = False, sdr("COBRADO"), 0)
            pendiente = If(IsDBNull(sdr("PENDIENTE")) = False, sdr("PENDIENTE"), 0)
            pendiente_caja = If(IsDBNull(sdr("PENDIENTE CAJA")) = False, sdr("PENDIENTE CAJA"), 0)
            pendiente_trans = If(IsDBNull(sdr("PENDIENTE TRANSFERENCIA")) = False, sdr("PENDIENTE TRANSFERENCIA"), 0)
            pendiente_banco = If(IsDBNull(sdr("PENDIENTE CARGO EN CUENTA")) = False, sdr("PENDIENTE CARGO EN CUENTA"), 0)
        End While
        sdr.Close()
        ' Writes the daily row through its own connection to the central database. The park
        ' connection stays open for the month routine.
        anadir_datos(parking, total, rotacion, pendiente_reserva, abonado_reserva, facturado, efectivo, tarjeta, otros, caja, atm, abonos, media, total_cobrar, cobrado, pendiente, pendiente_caja, pendiente_trans, pendiente_banco, frotacion)


        ' Example: pending subscriptions of 40 and 60 plus a collected one of 50 give cobrado 50
        ' and pendiente 100, and 150 is both stored as total_cobrar and returned.
        Return total_cobrar
    End Function
    ''' <summary>
    ''' Gathers the same figures as Buscar_datos_equinsa for a park on the MySQL system. Today's
    ''' takings come from the web database by the park's external id; occupancy and subscriptions
    ''' come from the park's own database.
    ''' </summary>
    Function Buscar_datos_imasdtres(parking As String, myconn As MySqlConnection, imasdetres_id As Integer) As Double
        Dim total As Integer = 0
        Dim rotacion As Integer = 0
        Dim abonado_reserva As Integer = 0
        Dim pendiente_reserva As Integer = 0
        Dim facturado As Double = 0
        Dim frotacion As Double = 0
        Dim efectivo As Double = 0
        Dim tarjeta As Double = 0
        Dim otros As Double = 0
        Dim caja As Double = 0
        Dim atm As Double = 0
        Dim abonos As Integer = 0
        Dim Media As Double = 0
        Dim total_cobrar As Double = 0
        Dim cobrado As Double = 0
        Dim pendiente As Double = 0
        Dim pendiente_caja As Double = 0
        Dim pendiente_trans As Double = 0
        Dim pendiente_banco As Double = 0
        ' On any failure the catch throws the error on, so neither anadir_datos nor the month
        ' snapshot runs and the park keeps its previous rows.
        Try

            Using conexionWeb As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("velmeren").ConnectionString)
                conexionWeb.Open()
                ' Sums today's external payments for one park, taking the day after converting the
                ' UTC payment time to Madrid time. Rotacion leaves out subscription updates
                ' described in three languages, and Otros is everything not cash or card. Each sum
                ' comes back as text from FORMAT with de_DE, for example 1234.5 as '1.234,50', and
                ' the assignments below turn it into Double using the process culture. A park with
                ' no matched payment item gives no row, so its takings stay 0.
                Dim comand As New MySqlCommand("SELECT id, name, IFNULL(FORMAT(sum(amount),2,'de_DE'),0) as Facturado, IFNULL(FORMAT(SUM(CASE WHEN description not in ('Actualización de suscripción','Subscription update','Actualització de la subscripció') then amount  else 0 END ),2,'de_DE'),0) as Rotacion, IFNULL(FORMAT(SUM(CASE WHEN payment_method='Cash' then amount  else 0 END ),2,'de_DE'),0) as Efectivo, IFNULL(FORMAT(SUM(CASE WHEN payment_method in ('CreditCard','DebitCard')then amount  else 0 END ),2,'de_DE'),0) as Tarjeta, IFNULL(FORMAT(SUM(CASE WHEN payment_method in ('CreditCard','DebitCard','Cash')then 0  else amount END ),2,'de_DE'),0) as Otros, IFNULL(FORMAT(SUM(CASE WHEN terminal_product_code='3Checkout' then amount ELSE 0 END),2,'de_DE'),0) as 'Caja manual', IFNULL(FORMAT(SUM(CASE WHEN terminal_product_code='3ATM' then amount ELSE 0 END),2,'de_DE'),0) as 'ATM'  from (SELECT distinct parkings.id, parkings.name,  external_payments.amount, payment_method, terminal_product_code, description, external_payments.date    FROM parkings left join parkapp.external_payments on parkings.id=external_payments.id_parking and date(now())=date(CONVERT_TZ((external_payments.date) , 'UTC', 'Europe/Madrid')) inner join external_payments_items on external_payments.id=external_payments_items.id_external_payment) datos WHERE id=@idparking  GROUP By id,name order by name;", conexionWeb)

                comand.CommandTimeout = 0
                ' The id arrives as text from the park row and is converted to Integer by the
                ' call.
                comand.Parameters.AddWithValue("@idparking", imasdetres_id)
                Dim myreader As MySqlDataReader = comand.ExecuteReader()
                While myreader.Read()
                    facturado = If(IsDBNull(myreader("Facturado")) = False, myreader("Facturado"), 0)
                    frotacion = If(IsDBNull(myreader("Rotacion")) = False, myreader("Rotacion"), 0)
                    efectivo = If(IsDBNull(myreader("Efectivo")) = False, myreader("Efectivo"), 0)
                    tarjeta = If(IsDBNull(myreader("Tarjeta")) = False, myreader("Tarjeta"), 0)
                    otros = If(IsDBNull(myreader("Otros")) = False, myreader("Otros"), 0)
                    caja = If(IsDBNull(myreader("Caja manual")) = False, myreader("Caja manual"), 0)
                    atm = If(IsDBNull(myreader("ATM")) = False, myreader("ATM"), 0)
                End While
                myreader.Close()

            End Using


            ' The connection is opened here only if it is closed, so the caller may pass it either
            ' way.
            If myconn.State = ConnectionState.Closed Then
                myconn.Open()
            End If
            ' Cross-joins two single-row aggregates. The first counts present credentials, as
            ' rotation when pc_cr_id is null and as subscribers when it is set. The second covers
            ' active, non-expired type-4 client accounts on type-2 fares with a non-zero period
            ' cost. A due date after now counts as collected and one before now as pending.
            ' Pending with method 8 goes to bank charge and any other method to till, while
            ' transfer is fixed at 0.
            Dim sqlEstadoP As String = "SELECT * FROM (SELECT count(pc_id) as TOTAL, SUM(CASE WHEN pc_cr_id is null then 1 else 0 END) as ROTACION, SUM(CASE WHEN pc_cr_id is null then 0 else 1 END) as ABONADOS FROM 3access.presentCredential) as coches cross join (SELECT COUNT(cl_id) as ABONOS,ifnull(AVG(fap_cost),0) as MEDIA, ifnull(SUM(fap_cost),0) as 'TOTAL A COBRAR',ifnull(SUM(CASE WHEN acc_paymentDueDate>NOW() THEN fap_cost else 0  END),0) as COBRADO ,ifnull(SUM(CASE WHEN acc_paymentDueDate<NOW() THEN fap_cost else 0  END),0) as PENDIENTE, ifnull(SUM(CASE WHEN acc_paymentMethod !=8 and acc_paymentDueDate<NOW() then fap_cost else 0 END ),0) as 'PENDIENTE CAJA' , 0 as 'PENDIENTE TRANSFERENCIA', ifnull(SUM(CASE WHEN acc_paymentMethod in (8) and acc_paymentDueDate<NOW() then fap_cost else 0 END ),0) as 'PENDIENTE CARGO EN CUENTA'  FROM 3access.client inner join account on account.acc_cl_id=cl_id and cl_deleted=0 and cl_active=1 and acc_deleted=0 and acc_active=1 and acc_type=4 and (cl_expirationDate>now() or cl_expirationDate is null) inner join fare on acc_fa_id= fare.fa_id inner join farePeriod on fap_fa_id= fare.fa_id and fa_type=2 where fap_cost !=0) as abonados;"

            Dim myCommandP As MySqlCommand = New MySqlCommand(sqlEstadoP, myconn)
            Dim myReaderP As MySqlDataReader = myCommandP.ExecuteReader()

            While myReaderP.Read()
                total = If(IsDBNull(myReaderP("TOTAL")) = False, myReaderP("TOTAL"), 0)
                rotacion = If(IsDBNull(myReaderP("ROTACION")) = False, myReaderP("ROTACION"), 0)
                abonado_reserva = If(IsDBNull(myReaderP("ABONADOS")) = False, myReaderP("ABONADOS"), 0)
                ' This system gives no booking count, so reserva is stored as 0.
                pendiente_reserva = 0
                ' Both halves are aggregates without GROUP BY, so exactly one row comes back.
                ' Every subscription column except the never-null COUNT is wrapped in IFNULL,
                ' which is why these values are read without the DBNull check.
                abonos = myReaderP("ABONOS")
                Media = myReaderP("MEDIA")
                total_cobrar = myReaderP("TOTAL A COBRAR")
                cobrado = myReaderP("COBRADO")
                pendiente = myReaderP("PENDIENTE")
                pendiente_caja = myReaderP("PENDIENTE CAJA")
                pendiente_trans = myReaderP("PENDIENTE TRANSFERENCIA")
                pendiente_banco = myReaderP("PENDIENTE CARGO EN CUENTA")


            End While
            myReaderP.Close()
            anadir_datos(parking, total, rotacion, pendiente_reserva, abonado_reserva, facturado, efectivo, tarjeta, otros, caja, atm, abonos, Media, total_cobrar, cobrado, pendiente, pendiente_caja, pendiente_trans, pendiente_banco, frotacion)
        Catch ex As Exception
            Throw
        End Try

        Return total_cobrar
    End Function
    ''' <summary>
    ''' Replaces the park's single row in estado_admin: it deletes any row for idparking, then
    ''' inserts one with every figure. The delete and insert are two separate commands on one
    ''' connection, so between them the park has no row.
    ''' </summary>
    Sub anadir_datos(idparking As Integer, total As Integer, rotacion As Integer, reserva As Integer, abonado_reserva As Integer, facturado As Double, efectivo As Double, tarjeta As Double, otros As Double, caja As Double, atm As Double, abonos As Integer, Media As Double, total_cobrar As Double, cobrado As Double, pendiente As Double, pendiente_caja As Double, pendiente_trans As Double, pendiente_banco As Double, frotacion As Double)

        Dim comand As New SqlCommand
        Using myConn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConn.Open()


            comand = New SqlCommand("DELETE from estado_admin where idparking=@idparking", myConn)
            comand.Parameters.AddWithValue("@idparking", idparking)
            comand.ExecuteNonQuery()


            Dim sqlinsert As New SqlCommand


            ' SqlClient binds these parameters by name, so adding @frotacion out of column order
            ' does not matter.
            sqlinsert = New SqlCommand("INSERT INTO [dbo].[estado_admin]([idparking],[ultima_actualizacion],[total],[rotacion],[reserva],[abonado_reserva],[facturado],[efectivo],[tarjeta],[otros],[caja],[atm],[abonos],[media],[total_cobrar],[cobrado],[pendiente],[pendiente_caja],[pendiente_trans],[pendiente_banco], frotacion) VALUES (@idparking,@ultima_actualizacion,@total,@rotacion,@reserva,@abonado_reserva,@facturado,@efectivo,@tarjeta,@otros,@caja,@atm,@abonos,@media,@total_cobrar,@cobrado,@pendiente,@pendiente_caja,@pendiente_trans,@pendiente_banco, @frotacion)", myConn)
            sqlinsert.Parameters.AddWithValue("@idparking", idparking)
            ' Now() is the local time of the machine running this program, not the database
            ' server's time.
            sqlinsert.Parameters.AddWithValue("@ultima_actualizacion", Now())
            sqlinsert.Parameters.AddWithValue("@total", total)
            sqlinsert.Parameters.AddWithValue("@rotacion", rotacion)
            sqlinsert.Parameters.AddWithValue("@reserva", reserva)
            sqlinsert.Parameters.AddWithValue("@abonado_reserva", abonado_reserva)
            sqlinsert.Parameters.AddWithValue("@facturado", facturado)
            sqlinsert.Parameters.AddWithValue("@frotacion", frotacion)
            sqlinsert.Parameters.AddWithValue("@efectivo", efectivo)
            sqlinsert.Parameters.AddWithValue("@tarjeta", tarjeta)
            sqlinsert.Parameters.AddWithValue("@otros", otros)
            sqlinsert.Parameters.AddWithValue("@caja", caja)
            sqlinsert.Parameters.AddWithValue("@atm", atm)
            sqlinsert.Parameters.AddWithValue("@abonos", abonos)
            sqlinsert.Parameters.AddWithValue("@media", Media)
            sqlinsert.Parameters.AddWithValue("@total_cobrar", total_cobrar)
            sqlinsert.Parameters.AddWithValue("@cobrado", cobrado)
            sqlinsert.Parameters.AddWithValue("@pendiente", pendiente)
            sqlinsert.Parameters.AddWithValue("@pendiente_caja", pendiente_caja)
            sqlinsert.Parameters.AddWithValue("@pendiente_trans", pendiente_trans)
            sqlinsert.Parameters.AddWithValue("@pendiente_banco", pendiente_banco)
            sqlinsert.ExecuteNonQuery()

        End Using
    End Sub
    ''' <summary>
    ''' Gathers month totals for a SQL Server park: this month's takings in payment methods 0, 1, 2
    ''' and 6, app rotation from exit records, and booking revenue from the shared DataTable. The
    ''' three are stored together with the day's subscription total through anadir_datos_mes.
    ''' </summary>
    Sub Buscar_datos_equinsa_mes(parking As String, myConn As SqlConnection, total_cobrar_mes As Double, dtResultados As DataTable, imasdetres_id As Integer)
        Dim total As Double = 0
        Dim rotacion As Double = 0
        Dim rotacion_apps As Double = 0
        Dim reservas As Double = 0

        If myConn.State = ConnectionState.Closed Then
            myConn.Open()
        End If


        ' Lines whose description matches the excluded operator text are left out of both sums.
        ' ROTACION also leaves out products whose description contains ABONO or LAVADO. The month
        ' comes from the database clock.
        Dim comand As New SqlCommand("SELECT SUM(dbo.detcob.imptot) as TOTAL, SUM(CASE WHEN grupro.des not like '%ABONO%' and not grupro.des like '%LAVADO%'  then (dbo.detcob.imptot) ELSE 0 END) AS ROTACION FROM  dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob  INNER JOIN grupro on grupro.cod = detcob.codgrupro  WHERE  MONTH(dbo.cob.fechor)=MONTH(GETDATE()) and YEAR(dbo.cob.fechor)=YEAR(GETDATE())   and codforpag in (0,1,2,6) and des not like '%Telpark%'", myConn)
        comand.CommandTimeout = 0
        Dim myreader As SqlClient.SqlDataReader = comand.ExecuteReader()
        While myreader.Read()
            total = If(IsDBNull(myreader("TOTAL")) = False, myreader("TOTAL"), 0)
            rotacion = If(IsDBNull(myreader("ROTACION")) = False, myreader("ROTACION"), 0)
        End While
        myreader.Close()

        'Rotacion APP
        Dim sqlQuery2 As String = "Select SUM([imp]) As rotacion From [saga].[dbo].[entsal]  inner join grupro on entsal.codgrupro=grupro.cod and grupro.codtipsop=16  Where [imp] < 500 And Year(fechor) =@anio And Month(fechor) =@mes And des Not Like '%bonos%' and des not like '%reserva%'"
        ' Sums exit charges of product groups with codtipsop 16 below 500 in the current month,
        ' leaving out descriptions containing bonos or reserva. Unlike the query above, the year
        ' and month come from this machine's clock.
        Dim comandApps As New SqlClient.SqlCommand(sqlQuery2, myConn)
        comandApps.Parameters.AddWithValue("@anio", Year(Now))
        comandApps.Parameters.AddWithValue("@mes", Month(Now))

        ' The first reader was closed above. Without MARS, SqlClient allows only one open reader
        ' per connection.
        myreader = comandApps.ExecuteReader()
        While myreader.Read

            rotacion_apps = If(IsDBNull(myreader("rotacion")) = False, myreader("rotacion"), 0)

        End While

        ' Finds the park's row in the shared DataTable by its web id; an id of 12 gives the filter
        ' id_parking = 12. Only reservas is taken from the row here, since rotacion_apps comes
        ' from the query above.
        Dim filasFiltradas As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
        ' Verificar si se encontraron filas
        If filasFiltradas.Length > 0 Then
            Dim reservasStr As String = filasFiltradas(0)("reservas").ToString()

            ' TryParse reads the es_ES formatted text with the process culture. When parsing fails
            ' it sets the value to 0, so reservas becomes 0.
            Dim reservasDec As Decimal

            ' Intentar convertir la cadena a decimal
            Decimal.TryParse(reservasStr, reservasDec)

            ' Convertir el valor decimal a double
            reservas = CDbl(reservasDec)
        Else
            ' Si no se encontraron filas, manejar según tus necesidades
            Console.WriteLine("Parking no encontrado.")
        End If

        ' facturado receives the month total, abonados the day's subscription total to collect,
        ' and frotacion the month rotation.
        anadir_datos_mes(parking, total, total_cobrar_mes, rotacion, rotacion_apps, reservas)
    End Sub
    ''' <summary>
    ''' Gathers month totals for a MySQL park: this month's payments from the park's own database,
    ''' with app rotation and bookings both taken from the shared DataTable.
    ''' </summary>
    Sub Buscar_datos_imasdtres_mes(parking As String, myconn As MySqlConnection, imasdetres_id As Integer, total_cobrar_mes As Double, dtResultados As DataTable)
        Dim sqlestadop As String = ""
        Dim total As Double = 0
        Dim rotacion As Double = 0
        Dim reservas As Double = 0
        Dim rotacion_apps As Double = 0

        ' Any exception is dropped by the empty catch, so nothing is written and the park's
        ' previous month row stays.
        Try
            If myconn.State = ConnectionState.Closed Then
                myconn.Open()
            End If
            ' Counts payments in methods 1, 2 and 3 that are not cancelled or refunded and are
            ' above 0. Each payment is joined only to its product line with the highest ppr_line,
            ' so a payment with several lines is counted once and classified by that last line.
            ' The query has no park filter because it runs on this park's own database.
            sqlestadop = "SELECT 
    SUM(p.pa_amount) AS Total, 
    SUM(CASE WHEN ppr_pr_desc IN ('Actualización de suscripción','Actualització de la subscripció', 'Subscription update') THEN 0 ELSE p.pa_amount END) AS Rotacion
FROM 
    payment p
JOIN 
    (
    SELECT 
        ppr.*
    FROM 
        payment_product ppr
    JOIN 
        (
        SELECT 
            ppr_pa_id, 
            MAX(ppr_line) AS max_line 
        FROM 
            payment_product 
        GROUP BY 
            ppr_pa_id
        ) max_ppr ON ppr.ppr_pa_id = max_ppr.ppr_pa_id AND ppr.ppr_line = max_ppr.max_line
    ) ppr ON p.pa_id = ppr.ppr_pa_id
WHERE 
    MONTH(pa_dateTime) = MONTH(CURDATE())
    AND YEAR(pa_dateTime) = YEAR(CURDATE())
    AND pa_method IN (1, 2, 3)
    AND pa_cancelled = 0
    AND pa_refunded = 0
    AND pa_amount > 0;
"
            Dim comand As New MySqlCommand(sqlestadop, myconn)


            comand.CommandTimeout = 0
            comand.Parameters.AddWithValue("@idparking", imasdetres_id)


            Dim myreader As MySqlDataReader = comand.ExecuteReader()

            While myreader.Read()
                total = If(IsDBNull(myreader("Total")) = False, myreader("Total"), 0)
                rotacion = If(IsDBNull(myreader("Rotacion")) = False, myreader("Rotacion"), 0)
            End While
            myreader.Close()

            ' Both rotacion_apps and reservas are read from the park's row. Unlike the SQL Server
            ' path, app rotation is not queried from the park itself.
            Dim filasFiltradas As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
            ' Verificar si se encontraron filas
            If filasFiltradas.Length > 0 Then
                Dim rotacionStr As String = filasFiltradas(0)("rotacion").ToString()


                Dim rotacionDec As Decimal

                ' Intentar convertir la cadena a decimal
                Decimal.TryParse(rotacionStr, rotacionDec)

                ' Convertir el valor decimal a double
                rotacion_apps = CDbl(rotacionDec)

                Dim reservasStr As String = filasFiltradas(0)("reservas").ToString()
                ' rotacionDec is reused here. TryParse overwrites it, or sets it to 0 on failure,
                ' so the rotacion value never carries into reservas.
                Decimal.TryParse(reservasStr, rotacionDec)
                reservas = CDbl(rotacionDec)

            Else
                ' Si no se encontraron filas, manejar según tus necesidades
                Console.WriteLine("Parking no encontrado.")
            End If

            anadir_datos_mes(parking, total, total_cobrar_mes, rotacion, rotacion_apps, reservas)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Replaces the park's single row in estado_admin_mes the same way anadir_datos does: delete by
    ''' idparking, then insert with the local time. abonados receives an amount to collect, not a
    ''' count.
    ''' </summary>
    Sub anadir_datos_mes(idparking As Integer, facturado As Double, abonados As Double, frotacion As Double, rotacion_apps As Double, reservas As Double)


        Dim comand As New SqlCommand
        Using myConn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConn.Open()


            comand = New SqlCommand("DELETE from estado_admin_mes where idparking=@idparking", myConn)
            comand.Parameters.AddWithValue("@idparking", idparking)
            comand.ExecuteNonQuery()

            Dim sqlinsert As New SqlCommand
            sqlinsert = New SqlCommand("INSERT INTO [dbo].[estado_admin_mes]([idparking],[ultima_actualizacion],[facturado],abonados,frotacion, rotacion_apps, reservas) VALUES (@idparking,@ultima_actualizacion,@facturado,@abonados,@frotacion, @rotacion_apps, @reservas)", myConn)
            sqlinsert.Parameters.AddWithValue("@idparking", idparking)
            sqlinsert.Parameters.AddWithValue("@ultima_actualizacion", Now())
            sqlinsert.Parameters.AddWithValue("@facturado", facturado)
            sqlinsert.Parameters.AddWithValue("@frotacion", frotacion)
            sqlinsert.Parameters.AddWithValue("@abonados", abonados)
            sqlinsert.Parameters.AddWithValue("@rotacion_apps", rotacion_apps)
            sqlinsert.Parameters.AddWithValue("@reservas", reservas)
            sqlinsert.ExecuteNonQuery()
        End Using


    End Sub
    ''' <summary>
    ''' Returns one row per park in the web database's parkings table, holding its id, the month's
    ''' app rotation and its net booking revenue. Both figures are text formatted for es_ES, or 0
    ''' when the park had none. The caller passes the current local year and month.
    ''' </summary>
    Public Function ObtenerDatosReservasYRotaciones(ByVal anio As Integer, ByVal mes As Integer) As DataTable
        ' Crear el DataTable para almacenar los resultados
        Dim dt As New DataTable()

        ' Consulta SQL
        Dim sqlQuery As String = "select id as id_parking, COALESCE(rotacion, 0) AS rotacion, COALESCE(reservas, 0) AS reservas from parkings as p left join " &
            " (SELECT FORMAT(sum(price), 2, 'es_ES') as rotacion, id_parking FROM (SELECT GROUP_CONCAT(ac.number) As credentials, a.id_parking, ao.start_datetime, ao.end_datetime, " &
            " case when aef.value='local_app' then 'VelmeRen' else " &
            " case when  aef.value='easypark' then 'EasyPark'else " &
            " case when aef.value='elparking' then 'ElParking' ELSE aef.value END end end  AS external_integration, p.id AS parking_id, p.name AS parking_name, price " &
            " FROM access_operations ao " &
            " JOIN access a ON a.id_access_operation = ao.id " &
            " JOIN access_credentials ac ON ac.id_access = a.id " &
            " JOIN access_extra_fields aef ON aef.id_access = a.id AND aef.field_name = 'externally_validated_by'" &
            " JOIN parkings p ON a.id_parking = p.id" &
            " WHERE type='plate' and id_access_direction=2 and id_booking is null and price is not null " &
            " GROUP BY ao.id  ORDER BY ao.start_datetime DESC) datos" &
            " where year(end_datetime)=@anio and month(end_datetime)=@mes and price is not null  and price<500 " &
            " group by id_parking order by id_parking) as rot on p.id=rot.id_parking" &
            " left join" &
            " (SELECT id_parking, format(SUM(CASE WHEN empresa='ElParking' then importe * (1 - (@elparking / 100.0))" &
            " WHEN empresa='Parkapp' then importe * (1 - (@parkapp / 100.0))" &
            " WHEN empresa='Parkimeter' then importe * (1 - (@parkimeter / 100.0))" &
            " WHEN empresa='Parclick' then importe * (1 - (@parclick / 100.0))" &
            " WHEN empresa='VelmeRen' then importe * (1 - (@velmeren / 100.0))" &
            " WHEN empresa='TelPark' then importe * (1 - (@telpark / 100.0))" &
            " WHEN empresa='WeSmartPark' then importe * (1 - (@wesmartpark / 100.0))" &
            " END), 2, 'es_ES') as reservas " &
            " FROM (SELECT parkings.name, id_parking, " &
            " Case WHEN id_operator is null then 'VelmeRen' else CASE WHEN operator='Elparking' then 'ElParking' ELSE operator END END as empresa, " &
            " CASE WHEN operator='Parclick' then (CONVERT_TZ(start_datetime, 'UTC', 'Europe/Madrid')) ELSE (CONVERT_TZ(end_datetime, 'UTC', 'Europe/Madrid')) END as fecha, " &
            " final_price as importe " &
            " From parkapp.complete_bookings inner join parkings on id_parking=parkings.id where id_booking_state=2" &
            " ) as datos where year(fecha)=@anio " &
            " and month(fecha)=@mes " &
            " GROUP by name,id_parking) as res on p.id=res.id_parking order by id_parking;" ' Utilizar parámetros

        ' Ejecutar la consulta
        Using connection As New MySqlConnector.MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("velmeren").ConnectionString)
            Using command As New MySqlConnector.MySqlCommand(sqlQuery, connection)
                ' Agregar parámetros
                command.Parameters.AddWithValue("@anio", anio)
                command.Parameters.AddWithValue("@mes", mes)

                ' Commission percentages deducted per operator, for example an ElParking booking
                ' of 100 counts as 85 and a VelmeRen one as 80. A booking without an operator is
                ' treated as VelmeRen. An operator not listed yields null and is left out of the
                ' sum.
                command.Parameters.AddWithValue("@elparking", 15)
                command.Parameters.AddWithValue("@parkapp", 20)
                command.Parameters.AddWithValue("@parkimeter", 20)
                command.Parameters.AddWithValue("@parclick", 20)
                command.Parameters.AddWithValue("@velmeren", 20)
                command.Parameters.AddWithValue("@telpark", 15)
                command.Parameters.AddWithValue("@wesmartpark", 20)

                Dim adapter As New MySqlConnector.MySqlDataAdapter(command)
                ' Fill opens and closes the connection itself and creates the id_parking, rotacion
                ' and reservas columns from the result.
                adapter.Fill(dt)
            End Using
        End Using

        ' Devolver el DataTable con los resultados
        Return dt
    End Function
End Module
