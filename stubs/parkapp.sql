-- Stand-in for the booking platform's database (MySQL, connection velmeren, database parkapp), on
-- MariaDB: only the tables and columns that the program's statements name.
CREATE TABLE parkings (id int PRIMARY KEY, name varchar(100));
CREATE TABLE external_payments (id int PRIMARY KEY, id_parking int, date datetime, amount decimal(10, 2),
    payment_method varchar(30));
CREATE TABLE external_payments_items (id_external_payment int, description varchar(100), terminal_product_code varchar(30));
CREATE TABLE access_operations (id int PRIMARY KEY, start_datetime datetime, end_datetime datetime,
    price decimal(10, 2), id_booking int);
CREATE TABLE access (id int PRIMARY KEY, id_access_operation int, id_parking int, id_access_direction int);
CREATE TABLE access_credentials (id_access int, number varchar(30), type varchar(20));
CREATE TABLE access_extra_fields (id_access int, field_name varchar(50), value varchar(50));
CREATE TABLE complete_bookings (id_parking int, id_operator int, operator varchar(30), start_datetime datetime,
    end_datetime datetime, final_price decimal(10, 2), id_booking_state int);
