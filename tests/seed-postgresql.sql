-- Test data for the central database and an Equinsa park's saga, dated relative to now.
\c dratetor
SET search_path = dbo, public;
DELETE FROM parking;
DELETE FROM estado_admin;
DELETE FROM estado_admin_mes;
-- 1 and 2 are processed; 3 is inactive, 4 an S.L, 5 has no connectionstring2, 6 another system,
-- 7's own database refuses its login, 8's refuses its day query. 1, 7 and 8 have earlier snapshot rows.
INSERT INTO parking VALUES
    (1, 'Centro', 1, 'Equinsa', 'saga', 10, '127.0.0.1', 'estadocaja', 'estadocaja'),
    (2, 'Estación', 1, 'ImasDtres', '3access', 20, '127.0.0.1', 'estadocaja', 'estadocaja'),
    (3, 'Cerrado', 0, 'Equinsa', 'saga', 10, '127.0.0.1', 'estadocaja', 'estadocaja'),
    (4, 'Garajes S.L', 1, 'Equinsa', 'saga', 10, '127.0.0.1', 'estadocaja', 'estadocaja'),
    (5, 'Sin conexión', 1, 'Equinsa', NULL, 10, '127.0.0.1', 'estadocaja', 'estadocaja'),
    (6, 'Otro sistema', 1, 'Otro', 'saga', 10, '127.0.0.1', 'estadocaja', 'estadocaja'),
    (7, 'Clave errónea', 1, 'Equinsa', 'saga', 10, '127.0.0.1', 'estadocaja', 'errónea'),
    (8, 'Solo cobros', 1, 'ImasDtres', '3access', 20, '127.0.0.1', 'cobros', 'cobros');
INSERT INTO estado_admin (idparking, ultima_actualizacion, total) VALUES (1, '2026-01-01', 99), (7, '2026-01-01', 99), (8, '2026-01-01', 99);
INSERT INTO estado_admin_mes (idparking, ultima_actualizacion, facturado) VALUES (1, '2026-01-01', 99), (7, '2026-01-01', 99), (8, '2026-01-01', 99);

\c saga
SET search_path = dbo, public;
DELETE FROM grupro;
DELETE FROM proencir;
DELETE FROM cob;
DELETE FROM detcob;
DELETE FROM cli;
DELETE FROM renpro;
DELETE FROM entsal;
INSERT INTO grupro VALUES (1, 'ROTACION', 0), (2, 'ABONO MENSUAL', 0), (3, 'Reserva web', 0), (4, 'App EasyPark', 16);
-- Cars present: one of each group; the fourth is flagged indestpag 1.
INSERT INTO proencir VALUES (1, 1, NULL, 3, 0), (2, 2, 1, 3, 0), (3, 3, NULL, 3, 0), (4, 1, NULL, 3, 1);
-- Today: 10.50 cash at the manual till, 60.00 card at the ATM for a subscription (codtipcon 9),
-- 8.00 in another form at a Telpark till; 99.00 a month ago.
INSERT INTO cob VALUES (1, 1, localtimestamp, 0, 4, 'Caja'), (1, 2, localtimestamp, 1, 7, 'ATM'),
    (1, 3, localtimestamp, 5, 4, 'Telpark'), (1, 4, localtimestamp - interval '1 month', 0, 4, 'Caja');
INSERT INTO detcob VALUES (1, 1, 1, 1, 10.50), (1, 2, 2, 9, 60), (1, 3, 1, 1, 8), (1, 4, 1, 1, 99);
INSERT INTO cli VALUES (1);
-- Current periods: 60 collected, 40 pending at the till, 30 by transfer, 20 by bank charge, 1 too
-- small to count; one period that has ended.
INSERT INTO renpro VALUES
    (2, localtimestamp - interval '5 days', localtimestamp + interval '25 days', 60, 7, 0),
    (2, localtimestamp - interval '5 days', localtimestamp + interval '25 days', 40, NULL, 1),
    (2, localtimestamp - interval '5 days', localtimestamp + interval '25 days', 30, NULL, 4),
    (2, localtimestamp - interval '5 days', localtimestamp + interval '25 days', 20, NULL, 3),
    (2, localtimestamp - interval '5 days', localtimestamp + interval '25 days', 1, NULL, 0),
    (2, localtimestamp - interval '2 months', localtimestamp - interval '1 month', 50, NULL, 0);
-- App exits: 12 counts; 600 is too large and 5 is not in an app group.
INSERT INTO entsal VALUES (4, localtimestamp, 12), (4, localtimestamp, 600), (1, localtimestamp, 5);
