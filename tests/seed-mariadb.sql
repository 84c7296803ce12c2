-- Test data for the booking platform and an ImasDtres park's 3access, dated relative to now.
SET NAMES utf8mb4;
USE parkapp;
DELETE FROM parkings;
DELETE FROM external_payments;
DELETE FROM external_payments_items;
DELETE FROM access_operations;
DELETE FROM access;
DELETE FROM access_credentials;
DELETE FROM access_extra_fields;
DELETE FROM complete_bookings;
-- The platform stores UTC and the program compares in Europe/Madrid time.
SET @now_utc = CONVERT_TZ(NOW(), 'Europe/Madrid', 'UTC');
INSERT INTO parkings VALUES (10, 'Centro'), (20, 'Estación');
-- Park 20 today: 1500 by card at the ATM (two equal item rows), a 30 cash subscription update at the
-- till, 20 in another way; 99 a month ago.
INSERT INTO external_payments VALUES (1, 20, @now_utc, 1500, 'CreditCard'), (2, 20, @now_utc, 30, 'Cash'),
    (3, 20, @now_utc, 20, 'Bizum'), (4, 20, @now_utc - INTERVAL 1 MONTH, 99, 'Cash');
INSERT INTO external_payments_items VALUES (1, 'Ticket', '3ATM'), (1, 'Ticket', '3ATM'),
    (2, 'Actualización de suscripción', '3Checkout'), (3, 'Ticket', 'APP'), (4, 'Ticket', '3Checkout');
-- Exits validated by an app: 12.50 counts; 600 is too large and 7.50 belongs to a booking.
INSERT INTO access_operations VALUES (1, NOW(), NOW(), 12.50, NULL), (2, NOW(), NOW(), 600, NULL), (3, NOW(), NOW(), 7.50, 5);
INSERT INTO access VALUES (1, 1, 20, 2), (2, 2, 20, 2), (3, 3, 20, 2);
INSERT INTO access_credentials VALUES (1, '1234ABC', 'plate'), (2, '5678DEF', 'plate'), (3, '9012GHI', 'plate');
INSERT INTO access_extra_fields VALUES (1, 'externally_validated_by', 'easypark'),
    (2, 'externally_validated_by', 'easypark'), (3, 'externally_validated_by', 'easypark');
-- Completed bookings: own 1500 (less 20%), ElParking 100 (less 15%), Parclick 50 ending in two months
-- (dated by start, less 20%), one not completed; park 10: TelPark 200 (less 15%).
INSERT INTO complete_bookings VALUES (20, NULL, NULL, @now_utc, @now_utc, 1500, 2),
    (20, 3, 'Elparking', @now_utc, @now_utc, 100, 2), (20, 4, 'Parclick', @now_utc, @now_utc + INTERVAL 2 MONTH, 50, 2),
    (20, NULL, NULL, @now_utc, @now_utc, 70, 3), (10, 5, 'TelPark', @now_utc, @now_utc, 200, 2);

USE `3access`;
-- Park 8's login may read the month's payments only, so its day query is refused.
CREATE USER IF NOT EXISTS 'cobros'@'%' IDENTIFIED BY 'cobros';
GRANT SELECT ON payment TO 'cobros'@'%';
GRANT SELECT ON payment_product TO 'cobros'@'%';
DELETE FROM presentCredential;
DELETE FROM client;
DELETE FROM fare;
DELETE FROM farePeriod;
DELETE FROM account;
DELETE FROM payment;
DELETE FROM payment_product;
-- Two cars without credential, one subscriber.
INSERT INTO presentCredential VALUES (1, NULL), (2, NULL), (3, 5);
-- Subscriptions: 50 due later, 50 due by bank charge, 30 due at the till; client 3 has expired.
INSERT INTO client VALUES (1, 0, 1, NULL), (2, 0, 1, NOW() + INTERVAL 1 YEAR), (3, 0, 1, NOW() - INTERVAL 1 DAY), (4, 0, 1, NULL);
INSERT INTO fare VALUES (1, 2), (2, 2);
INSERT INTO farePeriod VALUES (1, 50), (2, 30);
INSERT INTO account VALUES (1, 1, 4, 0, 1, NOW() + INTERVAL 10 DAY, 1), (2, 1, 4, 0, 1, NOW() - INTERVAL 10 DAY, 8),
    (3, 1, 4, 0, 1, NOW() - INTERVAL 10 DAY, 1), (4, 2, 4, 0, 1, NOW() - INTERVAL 10 DAY, 2);
-- This month: 40 whose last product line is a subscription update, 25 a ticket; one cancelled, one
-- a month ago.
INSERT INTO payment VALUES (1, NOW(), 40, 1, 0, 0), (2, NOW(), 25, 2, 0, 0), (3, NOW(), 100, 1, 1, 0),
    (4, NOW() - INTERVAL 1 MONTH, 60, 1, 0, 0);
INSERT INTO payment_product VALUES (1, 1, 'Ticket'), (1, 2, 'Actualización de suscripción'), (2, 1, 'Ticket'),
    (3, 1, 'Ticket'), (4, 1, 'Ticket');
