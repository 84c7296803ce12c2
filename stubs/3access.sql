-- Stand-in for an ImasDtres park's own database (MySQL, database 3access), on MariaDB: only the
-- tables and columns that the program's statements name.
CREATE TABLE presentCredential (pc_id int PRIMARY KEY, pc_cr_id int);
CREATE TABLE client (cl_id int PRIMARY KEY, cl_deleted tinyint, cl_active tinyint, cl_expirationDate datetime);
CREATE TABLE fare (fa_id int PRIMARY KEY, fa_type int);
CREATE TABLE farePeriod (fap_fa_id int, fap_cost decimal(10, 2));
CREATE TABLE account (acc_cl_id int, acc_fa_id int, acc_type int, acc_deleted tinyint, acc_active tinyint,
    acc_paymentDueDate datetime, acc_paymentMethod int);
CREATE TABLE payment (pa_id int PRIMARY KEY, pa_dateTime datetime, pa_amount decimal(10, 2), pa_method int,
    pa_cancelled tinyint, pa_refunded tinyint);
CREATE TABLE payment_product (ppr_pa_id int, ppr_line int, ppr_pr_desc varchar(100));
