-- The eSFA, interface and ERP company tables, in schema dbo of one PostgreSQL database (esfa),
-- only with the columns that the program reads or writes. Loading it drops what was there.
SET client_min_messages = warning;
DROP SCHEMA IF EXISTS dbo CASCADE;
CREATE SCHEMA dbo;
SET search_path = dbo;

-- eSFA
CREATE TABLE t_invoice (
    doc_entry integer PRIMARY KEY, series varchar(20), doc_num integer, object_type integer NOT NULL DEFAULT 13,
    card_code varchar(30), slp_code integer, vendedor_id varchar(30), route_id varchar(30), system_company_id varchar(30),
    doc_date timestamp, doc_due_date timestamp, comments varchar(254), hand_written varchar(1) NOT NULL DEFAULT 'N',
    canceled varchar(1) NOT NULL DEFAULT 'N', pend_total numeric(19, 6) NOT NULL DEFAULT 0,
    esfa_status varchar(1) NOT NULL DEFAULT '0', vm_reference varchar(30), erp_comments text);
CREATE TABLE t_invoice_row (
    doc_entry integer, line_num integer, item_code varchar(30), quantity numeric(19, 6), price numeric(19, 6), whs_code varchar(30),
    PRIMARY KEY (doc_entry, line_num));
CREATE TABLE t_inv_serie_x_row (doc_entry integer, line_num integer, serie_num varchar(50));

CREATE TABLE t_sale_order (
    doc_entry integer PRIMARY KEY, series varchar(20), doc_num integer, card_code varchar(30), slp_code integer,
    doc_date timestamp, doc_due_date timestamp, comments varchar(254), hand_written varchar(1) NOT NULL DEFAULT 'N',
    canceled varchar(1) NOT NULL DEFAULT 'N', esfa_status varchar(1) NOT NULL DEFAULT '0', vm_reference varchar(30), erp_comments text);
CREATE TABLE t_sale_order_row (
    doc_entry integer, line_num integer, item_code varchar(30), quantity numeric(19, 6), price numeric(19, 6), whs_code varchar(30),
    PRIMARY KEY (doc_entry, line_num));

CREATE TABLE t_movbode (
    doc_entry integer PRIMARY KEY, esfa_series varchar(20), esfa_doc_num integer, fecha timestamp, doc_due_date timestamp,
    route_id varchar(30), system_company_id varchar(30), card_code varchar(30), card_name varchar(100),
    esfa_status varchar(1) NOT NULL DEFAULT '0', vm_reference varchar(30), erp_comments text);
CREATE TABLE t_movbode_row (
    doc_entry integer, line_num integer, sede varchar(30), part_id varchar(30), req_qty numeric(19, 6),
    PRIMARY KEY (doc_entry, line_num));

CREATE TABLE t_inventory_list (
    doc_entry integer PRIMARY KEY, date_ timestamp, warehouse_id varchar(30), location_id varchar(30),
    esfa_status varchar(1) NOT NULL DEFAULT '0', vm_reference varchar(30), erp_comments text);
CREATE TABLE t_inventory_list_row (
    doc_entry integer, line_num integer, item_id varchar(30), qty_product numeric(19, 6),
    PRIMARY KEY (doc_entry, line_num));

CREATE TABLE t_payment (
    doc_entry integer PRIMARY KEY, series varchar(20), doc_num integer, card_code varchar(30), doc_date timestamp,
    hand_written varchar(1) NOT NULL DEFAULT 'N', gl_account varchar(30), comments varchar(254), deposit_bol varchar(30),
    esfa_status varchar(1) NOT NULL DEFAULT '0', vm_reference varchar(30), erp_comments text);
-- pay_type: 'E' cash, 'C' check, 'D' deposit.
CREATE TABLE t_payment_row (
    doc_entry integer, line_num integer, pay_type varchar(1), inv_serie varchar(20), inv_doc_num integer,
    sum_applied numeric(19, 6), dep_serie varchar(20), dep_doc_num integer,
    PRIMARY KEY (doc_entry, line_num));

CREATE TABLE t_bank_deposit (
    doc_entry integer PRIMARY KEY, serie_id varchar(20), doc_num integer, vendedor_id varchar(30),
    esfa_status varchar(1) NOT NULL DEFAULT '0');
CREATE TABLE t_bank_deposit_row (
    doc_entry integer, bank_id varchar(30), account_num varchar(50), receipt_num varchar(50), cash_sum numeric(19, 6),
    amount numeric(19, 6), date_ timestamp, gl_account varchar(30), esfa_status varchar(1) NOT NULL DEFAULT '0', comments varchar(1000));
CREATE VIEW vista_consola_subdepositos AS
    SELECT d.doc_entry, d.serie_id, d.doc_num, d.vendedor_id, r.bank_id, r.account_num, r.receipt_num, r.cash_sum,
           r.amount, r.date_, r.gl_account AS GLAccount, r.esfa_status, r.comments
    FROM t_bank_deposit d JOIN t_bank_deposit_row r ON r.doc_entry = d.doc_entry;

-- interface
CREATE TABLE t_route_interface (
    route_id varchar(30), system_company_id varchar(30), sap_series_id integer, sede_warehouse_id varchar(30),
    PRIMARY KEY (route_id, system_company_id));
CREATE TABLE t_series_x_item (
    item_id varchar(30), warehouse_id varchar(30), serie_num varchar(50), erp_serial varchar(50), status varchar(1));
CREATE TABLE v_vendedores (vendedor_id varchar(30) PRIMARY KEY, cuenta varchar(30));

-- ERP company
CREATE TABLE ocrd (cardcode varchar(30) PRIMARY KEY, u_codagencia varchar(30));
