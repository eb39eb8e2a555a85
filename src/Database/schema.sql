-- eStock database schema (SQL Server): the tables and columns that clsAlertScanner and
-- clsEStockScheduler read and write.

-- Alert scanning and e-mail
CREATE TABLE alert_configuration (scan_time datetime, enable_email_sent int, smtp nvarchar(100),
    port_no int, email_address nvarchar(100), email_displayname nvarchar(100),
    email_subject nvarchar(200), user_name nvarchar(100), password nvarchar(400));
CREATE TABLE alert_sel_event (alert_id int, event_code nvarchar(10), activate int, company_id int);
CREATE TABLE alert_item_filter (alert_id int, item_id int, item_code nvarchar(50), company_id int);
CREATE TABLE alert_parameter (alert_id int, company_id int, parameter1 int);
CREATE TABLE alert_user_email (alert_id int, company_id int, email nvarchar(100));
CREATE TABLE company_profile (id int, company_name nvarchar(100));
CREATE TABLE item_master (id int, item_code nvarchar(50), item_desc nvarchar(200), uom nvarchar(20));
CREATE TABLE item_sub (item_id int, item_max_level float, item_reorder_level float, item_min_level float);
CREATE TABLE stock (item_code nvarchar(50), item_desc nvarchar(200), serial_no nvarchar(50), qty float,
    uom nvarchar(20), produce_date datetime, expiry_date datetime, company_id int);
CREATE TABLE storage (serial_no nvarchar(50), lct_code nvarchar(50));
CREATE TABLE stock_reserve (txn_no nvarchar(50), create_datetime datetime, company_id int);
CREATE TABLE stock_reserve_detail (txn_no nvarchar(50), item_code nvarchar(50), item_desc nvarchar(200),
    serial_no nvarchar(50), reserve_qty float, release_qty float, uom nvarchar(20), lct_code nvarchar(50),
    status_id int);
CREATE TABLE alert_trigger_msg_inventory (id int IDENTITY(1,1), alert_id int, event_code nvarchar(10),
    event_desc nvarchar(100), item_code nvarchar(50), item_desc nvarchar(200), uom nvarchar(20),
    item_max_level float, item_reorder_level float, item_min_level float, current_qty float,
    trigger_datetime datetime, company_id int, email_sent int DEFAULT 0);
CREATE TABLE alert_trigger_msg_shelf_life (id int IDENTITY(1,1), alert_id int, event_code nvarchar(10),
    event_desc nvarchar(100), item_code nvarchar(50), item_desc nvarchar(200), serial_no nvarchar(50),
    qty float, uom nvarchar(20), lct_code nvarchar(50), expiry_date datetime, balance_shelflife int,
    trigger_datetime datetime, company_id int, email_sent int DEFAULT 0);
CREATE TABLE alert_trigger_msg_reserve (id int IDENTITY(1,1), alert_id int, event_code nvarchar(10),
    event_desc nvarchar(100), item_code nvarchar(50), item_desc nvarchar(200), serial_no nvarchar(50),
    qty float, uom nvarchar(20), lct_code nvarchar(50), reserve_date datetime, duration int,
    trigger_datetime datetime, company_id int, email_sent int DEFAULT 0);

-- Scheduler settings; the scheduler renames total_run_time and data_archive_time on its first run
CREATE TABLE chronos_system (company_id int, total_run_time datetime, data_archive_time datetime,
    last_data_archive_time datetime, data_backup_interval nvarchar(20), data_backup_dir nvarchar(260));
CREATE TABLE predef_chronos_system (total_run_time datetime, data_archive_time datetime);

-- Hit rankings
CREATE TABLE hit_rank (type nvarchar(20), company_id int, value_frm int, value_to int, rank_desc nvarchar(50));
CREATE TABLE item_hit_rank (item_code nvarchar(50), item_uom nvarchar(20), hit bigint, accum_qty float,
    rank_desc nvarchar(50), company_id int);
CREATE TABLE location_hit_rank (lct_code nvarchar(50), hit bigint, rank_desc nvarchar(50));
CREATE TABLE item_hitrank_perloc (item_code nvarchar(50), item_uom nvarchar(20), lct_code nvarchar(50),
    hit int, company_id int, accum_qty float, rank_desc nvarchar(50));
CREATE TABLE work_space_item_hit_rank (item_code nvarchar(50), item_uom nvarchar(20), rank_desc nvarchar(50),
    company_id int);
CREATE TABLE work_space_location_hit_rank (lct_code nvarchar(50), rank_desc nvarchar(50));
CREATE TABLE work_space_item_hitrank_perloc (item_code nvarchar(50), item_uom nvarchar(20),
    lct_code nvarchar(50), rank_desc nvarchar(50), company_id int);

-- History archive: each *_hist / *_archive table is its source's columns, in order, then log_date
CREATE TABLE inventory (idx int, item_id int, item_code nvarchar(50), uom nvarchar(20), actual_qty float,
    reserve_qty float, available_qty float, company_id int);
CREATE TABLE inventory_detail (idx int, item_id int, item_code nvarchar(50), uom nvarchar(20),
    actual_qty float, reserve_qty float, available_qty float, company_id int);
CREATE TABLE label_format (label_id int, print_item_type int, position_x float, position_y float,
    font_size float, paper_width float, paper_height float, char_limit int, orientation int,
    picture_oid int, free_text nvarchar(200), enable_barcode int, label_name nvarchar(100),
    font_type nvarchar(50), label_type int, company_id int, printer_name nvarchar(100),
    print_func_type int, last_modified datetime, label_oid int, paper_source nvarchar(50),
    paper_orientation int);
SELECT *, CAST(NULL AS datetime) AS log_date INTO inventory_hist FROM inventory WHERE 1 = 0;
SELECT *, CAST(NULL AS datetime) AS log_date INTO inventory_detail_hist FROM inventory_detail WHERE 1 = 0;
SELECT *, CAST(NULL AS datetime) AS log_date INTO item_hit_rank_archive FROM item_hit_rank WHERE 1 = 0;
SELECT *, CAST(NULL AS datetime) AS log_date INTO item_hitrank_perloc_archive FROM item_hitrank_perloc WHERE 1 = 0;
SELECT *, CAST(NULL AS datetime) AS log_date INTO label_format_archive FROM label_format WHERE 1 = 0;
SELECT *, CAST(NULL AS datetime) AS log_date INTO location_hit_rank_archive FROM location_hit_rank WHERE 1 = 0;
