-- Central database (connection DratetorConnectionString): the parks to process and their snapshots.
CREATE TABLE dbo.parking (
    idparking int NOT NULL PRIMARY KEY,
    nombre varchar(100) NOT NULL,
    activo int NOT NULL,
    equipos varchar(20),
    connectionstring2 varchar(500),
    imasdtres_id int,
    ip varchar(100),
    bbdd_user varchar(100),
    bbdd_pass varchar(100)
);

CREATE TABLE dbo.estado_admin (
    idparking int NOT NULL,
    ultima_actualizacion datetime NOT NULL,
    total int,
    rotacion int,
    reserva int,
    abonado_reserva int,
    facturado decimal(18, 2),
    frotacion decimal(18, 2),
    efectivo decimal(18, 2),
    tarjeta decimal(18, 2),
    otros decimal(18, 2),
    caja decimal(18, 2),
    atm decimal(18, 2),
    abonos int,
    media decimal(18, 2),
    total_cobrar decimal(18, 2),
    cobrado decimal(18, 2),
    pendiente decimal(18, 2),
    pendiente_caja decimal(18, 2),
    pendiente_trans decimal(18, 2),
    pendiente_banco decimal(18, 2)
);

CREATE TABLE dbo.estado_admin_mes (
    idparking int NOT NULL,
    ultima_actualizacion datetime NOT NULL,
    facturado decimal(18, 2),
    abonados decimal(18, 2),
    frotacion decimal(18, 2),
    rotacion_apps decimal(18, 2),
    reservas decimal(18, 2)
);
