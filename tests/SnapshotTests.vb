Imports Xunit

''' <summary>
''' One run of the program over the rows of seed-postgresql.sql and seed-mariadb.sql; the figures
''' expected are worked out by hand from those rows.
''' </summary>
Public Class SnapshotTests
    Implements IClassFixture(Of ProgramRun)

    ''' <summary>
    ''' Reads back through psql what the program wrote into dbo.estado_admin and
    ''' dbo.estado_admin_mes in its single run under the shared class fixture. Query gives psql's
    ''' unaligned output, so each expected string joins a row's columns with | in SELECT order and
    ''' separates rows with a line feed.
    ''' </summary>
    Private Shared Function Query(sql As String) As String
        Return ProgramRun.Query(sql)
    End Function

    <Fact>
    Public Sub EquinsaDaySnapshot()
        ' Total is the sum of the three kinds: 1 + 1 + 1 here, and 2 + 0 + 1 for park 2.
        Assert.Equal("3|1|1|1", Query("SELECT total, rotacion, reserva, abonado_reserva FROM dbo.estado_admin WHERE idparking = 1"))
        ' Facturado sums efectivo, tarjeta and otros (10.50 + 60.00 + 8.00 = 78.50), and caja and
        ' atm repeat efectivo and tarjeta.
        Assert.Equal("78.50|18.50|10.50|60.00|8.00|10.50|60.00",
                     Query("SELECT facturado, frotacion, efectivo, tarjeta, otros, caja, atm FROM dbo.estado_admin WHERE idparking = 1"))
        ' Media is total_cobrar over abonos, 150 / 4 = 37.50; cobrado 60 + pendiente 90 = 150, and
        ' pendiente splits as 40 + 30 + 20 = 90.
        Assert.Equal("4|37.50|150.00|60.00|90.00|40.00|30.00|20.00",
                     Query("SELECT abonos, media, total_cobrar, cobrado, pendiente, pendiente_caja, pendiente_trans, pendiente_banco FROM dbo.estado_admin WHERE idparking = 1"))
    End Sub

    <Fact>
    Public Sub EquinsaMonthSnapshot()
        Assert.Equal("70.50|10.50|150.00|12.00|170.00",
                     Query("SELECT facturado, frotacion, abonados, rotacion_apps, reservas FROM dbo.estado_admin_mes WHERE idparking = 1"))
    End Sub

    <Fact>
    Public Sub ImasDtresDaySnapshot()
        Assert.Equal("1550.00|1520.00|30.00|1500.00|20.00|30.00|1500.00",
                     Query("SELECT facturado, frotacion, efectivo, tarjeta, otros, caja, atm FROM dbo.estado_admin WHERE idparking = 2"))
        Assert.Equal("3|2|0|1|3|43.33|130.00|50.00|80.00|30.00|0.00|50.00",
                     Query("SELECT total, rotacion, reserva, abonado_reserva, abonos, media, total_cobrar, cobrado, pendiente, pendiente_caja, pendiente_trans, pendiente_banco FROM dbo.estado_admin WHERE idparking = 2"))
    End Sub

    <Fact>
    Public Sub ImasDtresMonthSnapshot()
        Assert.Equal("65.00|25.00|130.00|12.50|1325.00",
                     Query("SELECT facturado, frotacion, abonados, rotacion_apps, reservas FROM dbo.estado_admin_mes WHERE idparking = 2"))
    End Sub

    <Fact>
    Public Sub OnlyActiveParksOfKnownSystemsAreWrittenAndAFailedParkKeepsItsRows()
        Assert.Equal("1,2,7,8", Query("SELECT string_agg(idparking::text, ',' ORDER BY idparking) FROM dbo.estado_admin"))
        Assert.Equal("1,2,7,8", Query("SELECT string_agg(idparking::text, ',' ORDER BY idparking) FROM dbo.estado_admin_mes"))
        ' Parks 7 and 8 must still hold 99 in both tables, and their two rows come back separated
        ' by a line feed.
        Assert.Equal("7|99|99.00" & vbLf & "8|99|99.00",
                     Query("SELECT idparking, d.total, m.facturado FROM dbo.estado_admin d JOIN dbo.estado_admin_mes m USING (idparking) WHERE idparking IN (7, 8) ORDER BY idparking"))
    End Sub
End Class
