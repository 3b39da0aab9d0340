Imports MySql.Data.MySqlClient

''' <summary>
''' Builds and upgrades the schema through one public entry point, CreateTables. The private helpers
''' all run their statements on the single connection that CreateTables opens, so they work against
''' whatever database that connection selected.
''' </summary>
Module modDatabaseBuilder

    ''' <summary>
    ''' Compared with the highest row in system_db_version. When the stored value is 34 or more,
    ''' CreateTables returns before touching any table. Any new table, column or backfill added
    ''' below must come with a higher value here, or databases already stamped 34 will never run it.
    ''' </summary>
    Public Const APP_DB_VERSION As Integer = 34

    ''' <summary>
    ''' Works in a fixed order: ensure the database exists, check the stored version, create missing
    ''' tables, seed empty ones, add or reshape columns, then record the version. Every step uses IF
    ''' NOT EXISTS, an existence check or an idempotent WHERE, so a pass that fails halfway can
    ''' simply be run again in full.
    ''' </summary>
    Public Sub CreateTables(connString As String)
        Dim conn As MySqlConnection

        ' --- AUTO-CREATE DATABASE IF NOT EXISTS (PREVENTS OPEN ERROR) ---
        Try
            ' Parses the caller's connection string so the target database name can be read and
            ' then removed without rebuilding the rest of the settings by hand.
            Dim builder As New MySql.Data.MySqlClient.MySqlConnectionStringBuilder(connString)
            Dim targetDb As String = builder.Database
            ' Opening a connection that names a database which does not exist yet would fail, so
            ' the server is reached with no default schema first.
            builder.Database = "" ' Clear db name to connect to server root

            ' This short-lived connection is used only for the CREATE DATABASE statement and is
            ' disposed before the real work starts.
            Using rootConn As New MySqlConnection(builder.ConnectionString)
                rootConn.Open()
                ' Backticks quote the name as an identifier, and IF NOT EXISTS makes this a no-op
                ' on an existing database.
                Using cmd As New MySqlCommand($"CREATE DATABASE IF NOT EXISTS `{targetDb}`", rootConn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' If root connection fails, try the direct connection (in case DB exists but permission is restricted)
        End Try
        ' ----------------------------------------------------------------

        conn = New MySqlConnection(connString)
        Try
            ' From here until the final Catch, any exception that a helper does not swallow jumps
            ' straight to the error message box, and the version row is not written.
            conn.Open()

            ' 0. VERSION CHECK SYSTEM
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS system_db_version (version INT)")
            ' Stays 0 when the table is empty. MAX over no rows returns NULL, which arrives as
            ' DBNull, so a brand-new database always falls through to the full build.
            Dim currentDbV As Integer = 0
            ' MAX is used because a new row is appended on every completed upgrade. For example,
            ' rows 33 and 34 give 34, which equals the constant and ends the call.
            Using cmd As New MySqlCommand("SELECT MAX(version) FROM system_db_version", conn)
                Dim res = cmd.ExecuteScalar()
                If res IsNot Nothing AndAlso Not IsDBNull(res) Then currentDbV = Convert.ToInt32(res)
            End Using

            ' On this early-exit path no message box is shown, so an up-to-date database starts
            ' silently.
            If currentDbV >= APP_DB_VERSION Then
                conn.Close()
                Return ' EXIT: Database is already up to date!
            End If

            ' 1. USERS
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS users (user_id INT AUTO_INCREMENT PRIMARY KEY, username VARCHAR(50) UNIQUE NOT NULL, password_hash VARCHAR(255) NOT NULL, role VARCHAR(50) DEFAULT NULL, is_active TINYINT(1) DEFAULT 1, assigned_printer VARCHAR(255) DEFAULT '', can_delete_items TINYINT DEFAULT 0, can_view_reports TINYINT DEFAULT 0, full_name VARCHAR(100) DEFAULT NULL, default_printer_type VARCHAR(20) DEFAULT 'Thermal', vehicle_no VARCHAR(50) DEFAULT '', mobile_no VARCHAR(20) DEFAULT '', can_access_reports TINYINT(1) DEFAULT 0, can_edit_items TINYINT(1) DEFAULT 0, can_delete_bill TINYINT(1) DEFAULT 0, can_settings TINYINT(1) DEFAULT 0, can_discount TINYINT(1) DEFAULT 0, print_template VARCHAR(50) DEFAULT 'Thermal', is_van_user TINYINT(1) DEFAULT 0, mobile_edit_price TINYINT(1) DEFAULT 0, mobile_delete_bill TINYINT(1) DEFAULT 0, mobile_collection TINYINT(1) DEFAULT 1, can_open_sales TINYINT(1) DEFAULT 1, can_open_purchases TINYINT(1) DEFAULT 0, can_open_payments TINYINT(1) DEFAULT 0, can_open_inventory TINYINT(1) DEFAULT 0, can_open_accounts TINYINT(1) DEFAULT 0, can_open_vansale TINYINT(1) DEFAULT 0, can_edit_price TINYINT(1) DEFAULT 0, max_discount_percent DECIMAL(5,2) DEFAULT 0.00)")

            ' 2. PARTIES
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS customers (cust_id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100) NOT NULL, trn VARCHAR(20) DEFAULT NULL, phone VARCHAR(20) DEFAULT NULL, address TEXT, credit_limit DECIMAL(10,2) DEFAULT 0.00, current_balance DECIMAL(10,2) DEFAULT 0.00, opening_balance DECIMAL(10,2) DEFAULT 0.00, is_active TINYINT(1) DEFAULT 1, route_id INT DEFAULT 0, default_payment VARCHAR(50) DEFAULT 'CASH')")
            ' Must exist before purchase_header, supplier_ledger and supplier_payments, whose
            ' foreign keys point at supp_id.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS suppliers (supp_id INT AUTO_INCREMENT PRIMARY KEY, company_name VARCHAR(100) NOT NULL, trn VARCHAR(20) DEFAULT NULL, contact_person VARCHAR(50) DEFAULT NULL, phone VARCHAR(20) DEFAULT NULL, address TEXT, balance DECIMAL(10,2) DEFAULT 0.00)")
            ' Created ahead of sales_header, which references sman_id. The default counter
            ' salesman seeded below keeps that reference usable on a fresh install.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS salesmen (sman_id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100) NOT NULL, mobile VARCHAR(20) DEFAULT NULL, commission_rate DECIMAL(5,2) DEFAULT 0.00)")

            ' 3. ITEM MASTER
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS categories (cat_id INT AUTO_INCREMENT PRIMARY KEY, cat_name VARCHAR(50) NOT NULL UNIQUE, cat_color VARCHAR(20) DEFAULT '#3c64c8', is_active TINYINT(1) DEFAULT 1, sort_order INT DEFAULT 0)")
            ' Categories and units must both exist before products, because the products statement
            ' declares foreign keys to them and would fail otherwise.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS units (unit_id INT AUTO_INCREMENT PRIMARY KEY, unit_name VARCHAR(20) NOT NULL UNIQUE)")

            ' 4. SYSTEM
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS company_info (id INT AUTO_INCREMENT PRIMARY KEY, company_name VARCHAR(100) NOT NULL, company_name_arabic VARCHAR(100) DEFAULT NULL, trn_number VARCHAR(20) NOT NULL, address TEXT, address_arabic TEXT, phone VARCHAR(20) DEFAULT NULL, email VARCHAR(100) DEFAULT NULL, logo_path VARCHAR(255) DEFAULT NULL, logo_data LONGBLOB, terms_conditions TEXT, license_key VARCHAR(255) DEFAULT NULL)")
            ' log_date is indexed, which helps date-range lookups on what can become a large
            ' table.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS activity_logs (log_id INT AUTO_INCREMENT PRIMARY KEY, log_date DATETIME DEFAULT NULL, user_id INT DEFAULT NULL, action_type VARCHAR(50) DEFAULT NULL, description TEXT, ip_address VARCHAR(50) DEFAULT NULL, INDEX idx_log_date (log_date))")
            ' machine_id is UNIQUE, so a second insert for the same machine fails instead of
            ' creating another activation row.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS device_activations (id INT AUTO_INCREMENT PRIMARY KEY, machine_id VARCHAR(100) UNIQUE NOT NULL, license_key VARCHAR(255) NOT NULL, activation_date DATETIME DEFAULT CURRENT_TIMESTAMP)")
            ' Created before expenses, whose cat_id foreign key references this table. cat_name is
            ' UNIQUE, so duplicate category names are rejected.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS expense_categories (cat_id INT AUTO_INCREMENT PRIMARY KEY, cat_name VARCHAR(100) UNIQUE NOT NULL)")

            ' Port defaults to 9100. The kitchen_id columns in products, categories, sales_details
            ' and the KOT tables are plain INTs defaulting to 0, with no foreign key to this
            ' table.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS kitchen_locations (kitchen_id INT AUTO_INCREMENT PRIMARY KEY, location_name VARCHAR(100) NOT NULL, printer_name VARCHAR(255), ip_address VARCHAR(50), port INT DEFAULT 9100, is_active TINYINT(1) DEFAULT 1)")
            ' Columns elsewhere named delivery_boy_id are plain INTs with no foreign key to db_id.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS delivery_boys (db_id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100) NOT NULL, phone VARCHAR(20), is_active TINYINT(1) DEFAULT 1)")
            ' Only a name and an active flag are kept for each waiter.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS waiters (waiter_id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100) NOT NULL, is_active TINYINT(1) DEFAULT 1)")

            ' Must precede dining_tables, whose group_id foreign key points here.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS table_groups (group_id INT AUTO_INCREMENT PRIMARY KEY, group_name VARCHAR(100) NOT NULL)")
            ' current_invoice_id defaults to 0 rather than NULL and has no foreign key, so no
            ' constraint checks it against sales_header.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS dining_tables (table_id INT AUTO_INCREMENT PRIMARY KEY, table_name VARCHAR(50) NOT NULL, group_id INT, status VARCHAR(20) DEFAULT 'Available', current_invoice_id INT DEFAULT 0, FOREIGN KEY (group_id) REFERENCES table_groups(group_id))")
            ' cat_id is NOT NULL but carries no foreign key, unlike the expenses table created
            ' next.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS business_expenses (exp_id INT AUTO_INCREMENT PRIMARY KEY, exp_date DATETIME NOT NULL, cat_id INT NOT NULL, amount DECIMAL(10,2) NOT NULL, payment_mode VARCHAR(20) DEFAULT 'CASH', description VARCHAR(255), user_id INT)")

            ' Expenses Table
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS expenses (exp_id INT AUTO_INCREMENT PRIMARY KEY, exp_date DATETIME, cat_id INT, amount DECIMAL(10,2), payment_mode VARCHAR(50) DEFAULT 'CASH', description VARCHAR(255) DEFAULT '', user_id INT, FOREIGN KEY (cat_id) REFERENCES expense_categories(cat_id))")

            ' item_code and barcode are UNIQUE but default to NULL. MySQL allows many NULLs in a
            ' unique index, so any number of products may lack a code while two equal non-NULL
            ' codes are refused.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS products (prod_id INT AUTO_INCREMENT PRIMARY KEY, item_code VARCHAR(50) UNIQUE DEFAULT NULL, barcode VARCHAR(50) UNIQUE DEFAULT NULL, item_name VARCHAR(200) NOT NULL, arabic_name VARCHAR(200) DEFAULT NULL, cat_id INT DEFAULT NULL, unit_id INT DEFAULT NULL, cost_price DECIMAL(10,2) DEFAULT 0.00, purchase_price DECIMAL(10,2) DEFAULT 0.00, sale_price DECIMAL(10,2) DEFAULT 0.00, vat_percent DECIMAL(5,2) DEFAULT 5.00, stock_qty DECIMAL(10,2) DEFAULT 0.00, min_stock_alert INT DEFAULT 10, item_color VARCHAR(20) DEFAULT '#2d3035', item_image LONGBLOB, is_active TINYINT(1) DEFAULT 1, kitchen_id INT DEFAULT 0, INDEX idx_prod_name (item_name), FOREIGN KEY (cat_id) REFERENCES categories(cat_id), FOREIGN KEY (unit_id) REFERENCES units(unit_id))")

            ' 5. PACKAGING & VARIANTS & INGREDIENTS
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS product_packaging (pack_id INT AUTO_INCREMENT PRIMARY KEY, prod_id INT, pack_barcode VARCHAR(50), pack_name VARCHAR(50), qty_multiplier DECIMAL(10,2), pack_price DECIMAL(10,2), FOREIGN KEY (prod_id) REFERENCES products(prod_id) ON DELETE CASCADE)")
            ' ON DELETE CASCADE removes a product's variants together with the product row.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS product_variants (variant_id INT AUTO_INCREMENT PRIMARY KEY, prod_id INT, variant_name VARCHAR(100), sale_price DECIMAL(10,2), FOREIGN KEY (prod_id) REFERENCES products(prod_id) ON DELETE CASCADE)")
            ' Both product references cascade, so deleting a product removes recipes that use it
            ' as parent or as ingredient. variant_id is a plain INT. qty_required keeps three
            ' decimals, for example 0.125.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS product_ingredients (id INT AUTO_INCREMENT PRIMARY KEY, parent_prod_id INT, variant_id INT DEFAULT 0, ingredient_prod_id INT, qty_required DECIMAL(10,3), FOREIGN KEY (parent_prod_id) REFERENCES products(prod_id) ON DELETE CASCADE, FOREIGN KEY (ingredient_prod_id) REFERENCES products(prod_id) ON DELETE CASCADE)")

            ' 6. SALES MODULE (Header/Details)
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_header (invoice_id INT AUTO_INCREMENT PRIMARY KEY, invoice_no VARCHAR(20) NOT NULL UNIQUE, invoice_date DATETIME DEFAULT CURRENT_TIMESTAMP, cust_id INT DEFAULT NULL, sman_id INT DEFAULT NULL, user_id INT DEFAULT NULL, payment_type VARCHAR(50) DEFAULT 'CASH', total_amount_excl_vat DECIMAL(10,2) DEFAULT 0.00, total_vat_amount DECIMAL(10,2) DEFAULT 0.00, grand_total DECIMAL(10,2) DEFAULT 0.00, remarks TEXT, source VARCHAR(50) DEFAULT 'DESKTOP', is_return TINYINT(1) DEFAULT 0, return_ref VARCHAR(50) DEFAULT NULL, round_off DECIMAL(10,2) DEFAULT 0.00, Other_Charges DECIMAL(18,2) DEFAULT 0.00, cash_amt DECIMAL(10,2) DEFAULT 0.00, card_amt DECIMAL(10,2) DEFAULT 0.00, credit_amt DECIMAL(10,2) DEFAULT 0.00, sale_type VARCHAR(50) DEFAULT 'Takeaway', table_id INT DEFAULT NULL, delivery_boy_id INT DEFAULT NULL, delivery_status VARCHAR(20) DEFAULT 'Pending', FOREIGN KEY (cust_id) REFERENCES customers(cust_id), FOREIGN KEY (sman_id) REFERENCES salesmen(sman_id), FOREIGN KEY (user_id) REFERENCES users(user_id))")
            ' Runs on every upgrade pass, not only at creation. InnoDB will not lower the counter
            ' below the highest id in use, so it only changes where a table is new or empty. The
            ' later payment-column block sets 1001, which is where a fresh database ends up.
            ExecuteSQL(conn, "ALTER TABLE sales_header AUTO_INCREMENT = 1000")

            ' The foreign keys have no cascade, so a sales_header row that still has details
            ' cannot be deleted. qty is created with two decimals and widened to three by the
            ' later column reshaping.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_details (detail_id INT AUTO_INCREMENT PRIMARY KEY, invoice_id INT DEFAULT NULL, prod_id INT DEFAULT NULL, unit_name VARCHAR(20) DEFAULT NULL, arabic_name VARCHAR(200) DEFAULT NULL, qty DECIMAL(10,2) NOT NULL, rate DECIMAL(10,2) NOT NULL, vat_amt DECIMAL(10,2) NOT NULL, total_amt DECIMAL(10,2) NOT NULL, cost_price DECIMAL(10,2) DEFAULT 0.00, is_marked TINYINT(1) DEFAULT 0, note TEXT, kitchen_id INT DEFAULT 0, kot_status VARCHAR(20) DEFAULT 'PENDING', FOREIGN KEY (invoice_id) REFERENCES sales_header(invoice_id), FOREIGN KEY (prod_id) REFERENCES products(prod_id))")

            ' 7. PURCHASE MODULE
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS purchase_header (purchase_id INT AUTO_INCREMENT PRIMARY KEY, supp_inv_no VARCHAR(50) DEFAULT NULL, txn_date DATETIME DEFAULT CURRENT_TIMESTAMP, supp_id INT DEFAULT NULL, total_amount_excl_vat DECIMAL(10,2) DEFAULT NULL, total_vat_amount DECIMAL(10,2) DEFAULT NULL, grand_total DECIMAL(10,2) DEFAULT NULL, payment_type VARCHAR(50) DEFAULT 'CREDIT', bill_image_path VARCHAR(255) DEFAULT NULL, user_id INT DEFAULT NULL, status VARCHAR(20) DEFAULT 'Active', remarks TEXT, FOREIGN KEY (supp_id) REFERENCES suppliers(supp_id))")
            ' rem_qty and sale_price start NULL here and are filled by the backfill statements
            ' further down for rows that predate those columns.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS purchase_details (detail_id INT AUTO_INCREMENT PRIMARY KEY, purchase_id INT DEFAULT NULL, prod_id INT DEFAULT NULL, qty DECIMAL(10,2) DEFAULT NULL, rem_qty DECIMAL(10,2) DEFAULT NULL, cost_price DECIMAL(10,2) DEFAULT NULL, sale_price DECIMAL(10,2) DEFAULT NULL, vat_amt DECIMAL(10,2) DEFAULT NULL, total_amt DECIMAL(10,2) DEFAULT NULL, expiry_date DATE DEFAULT NULL, FOREIGN KEY (purchase_id) REFERENCES purchase_header(purchase_id), FOREIGN KEY (prod_id) REFERENCES products(prod_id))")

            ' 8. LEDGERS
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS customer_ledger (ledger_id INT AUTO_INCREMENT PRIMARY KEY, cust_id INT DEFAULT NULL, txn_date DATETIME DEFAULT CURRENT_TIMESTAMP, txn_type VARCHAR(50) DEFAULT NULL, reference_no VARCHAR(50) DEFAULT NULL, description VARCHAR(200) DEFAULT NULL, debit DECIMAL(10,2) DEFAULT 0.00, credit DECIMAL(10,2) DEFAULT 0.00, balance DECIMAL(10,2) DEFAULT 0.00, FOREIGN KEY (cust_id) REFERENCES customers(cust_id))")
            ' received_by_user_id and entered_by_user_id are separate plain INTs with no foreign
            ' keys.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS customer_payments (payment_id INT AUTO_INCREMENT PRIMARY KEY, receipt_no VARCHAR(50) DEFAULT NULL, payment_date DATETIME DEFAULT NULL, cust_id INT DEFAULT NULL, amount DECIMAL(10,2) DEFAULT NULL, payment_mode VARCHAR(20) DEFAULT NULL, received_by_user_id INT DEFAULT NULL, entered_by_user_id INT DEFAULT NULL, remarks TEXT, FOREIGN KEY (cust_id) REFERENCES customers(cust_id))")
            ' purchase_id is not created here. It is added only by the migration AddColumn further
            ' down, so even a fresh database gets it that way.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS supplier_ledger (ledger_id INT AUTO_INCREMENT PRIMARY KEY, supp_id INT DEFAULT NULL, txn_date DATETIME DEFAULT CURRENT_TIMESTAMP, description VARCHAR(200) DEFAULT NULL, debit DECIMAL(10,2) DEFAULT 0.00, credit DECIMAL(10,2) DEFAULT 0.00, balance DECIMAL(10,2) DEFAULT 0.00, FOREIGN KEY (supp_id) REFERENCES suppliers(supp_id))")
            ' Payments reference the supplier only, and the link to a specific purchase is not
            ' stored here.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS supplier_payments (pay_id INT AUTO_INCREMENT PRIMARY KEY, supp_id INT DEFAULT NULL, pay_date DATETIME DEFAULT NULL, amount DECIMAL(10,2) DEFAULT NULL, pay_mode VARCHAR(20) DEFAULT NULL, remarks TEXT, user_id INT DEFAULT NULL, FOREIGN KEY (supp_id) REFERENCES suppliers(supp_id))")

            ' 9. HOLD BILLS
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_hold_header (hold_id INT AUTO_INCREMENT PRIMARY KEY, hold_date DATETIME DEFAULT NULL, cust_id INT DEFAULT NULL, cust_name VARCHAR(100) DEFAULT NULL, total_amount DECIMAL(10,2) DEFAULT NULL, note VARCHAR(100) DEFAULT NULL)")
            ' Deleting a held bill header cascades to its detail lines. multiplier defaults to
            ' 1.00.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_hold_details (id INT AUTO_INCREMENT PRIMARY KEY, hold_id INT DEFAULT NULL, prod_id INT DEFAULT NULL, item_name VARCHAR(200) DEFAULT NULL, arabic_name VARCHAR(200) DEFAULT NULL, unit VARCHAR(20) DEFAULT NULL, price DECIMAL(10,2) DEFAULT NULL, qty DECIMAL(10,2) DEFAULT NULL, total DECIMAL(10,2) DEFAULT NULL, multiplier DECIMAL(10,2) DEFAULT 1.00, FOREIGN KEY (hold_id) REFERENCES sales_hold_header(hold_id) ON DELETE CASCADE)")

            ' --- BASE INITIALIZATION ---
            If GetCount(conn, "users") = 0 Then ExecuteSQL(conn, "INSERT INTO users (username, password_hash, role, full_name, is_active, is_van_user, max_discount_percent) VALUES ('admin', 'admin123', 'ADMIN', 'Administrator', 1, 1, 100.00)")
            ' GetCount returns 0 on any error as well as on an empty table, so a failing count
            ' still leads to an insert attempt. cust_id is fixed at 1 because the name correction
            ' below and the KOT cust_id default both use customer 1.
            If GetCount(conn, "customers") = 0 Then ExecuteSQL(conn, "INSERT INTO customers (cust_id, name, phone, address, current_balance) VALUES (1, 'Walking Customer', '0000000000', 'Local Market', 0.00)")
            ' Seeds all four units in one statement, but only when units is completely empty. An
            ' existing single unit suppresses every one of them.
            If GetCount(conn, "units") = 0 Then ExecuteSQL(conn, "INSERT INTO units (unit_name) VALUES ('PCS'), ('BOX'), ('KG'), ('DOZEN')")
            ' Gives products at least one valid cat_id to reference on a fresh database.
            If GetCount(conn, "categories") = 0 Then ExecuteSQL(conn, "INSERT INTO categories (cat_name) VALUES ('General')")
            ' Gives sales_header a valid sman_id to reference on a fresh database.
            If GetCount(conn, "salesmen") = 0 Then ExecuteSQL(conn, "INSERT INTO salesmen (name, mobile, commission_rate) VALUES ('Counter Staff', '0000000000', 0)")
            ' trn_number is NOT NULL, so the seed supplies a value for it along with the name.
            If GetCount(conn, "company_info") = 0 Then ExecuteSQL(conn, "INSERT INTO company_info (company_name, trn_number) VALUES ('My Company', '00000000')")

            ' --- MIGRATIONS (Safely adds new columns) ---
            AddColumn(conn, "company_info", "admin_override_pin", "VARCHAR(4) DEFAULT '1234'")

            ' AddColumn checks first, so on a database created from the current CREATE statements
            ' these calls find the column and do nothing. They only change tables built from older
            ' definitions, for example a users table lacking is_van_user.
            AddColumn(conn, "users", "is_van_user", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "max_discount_percent", "DECIMAL(5,2) DEFAULT 0.00")
            AddColumn(conn, "users", "mobile_edit_price", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "mobile_delete_bill", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "assigned_printer", "VARCHAR(255) DEFAULT ''")
            AddColumn(conn, "users", "can_delete_items", "TINYINT DEFAULT 0")
            AddColumn(conn, "users", "can_view_reports", "TINYINT DEFAULT 0")
            AddColumn(conn, "users", "full_name", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "users", "default_printer_type", "VARCHAR(20) DEFAULT 'Thermal'")
            AddColumn(conn, "users", "vehicle_no", "VARCHAR(50) DEFAULT ''")
            AddColumn(conn, "users", "mobile_no", "VARCHAR(20) DEFAULT ''")
            AddColumn(conn, "users", "can_access_reports", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_edit_items", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_delete_bill", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_settings", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_discount", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "print_template", "VARCHAR(50) DEFAULT 'Thermal'")
            AddColumn(conn, "users", "mobile_collection", "TINYINT(1) DEFAULT 1")


            AddColumn(conn, "users", "can_open_sales", "TINYINT(1) DEFAULT 1")
            AddColumn(conn, "users", "can_open_purchases", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_open_payments", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_open_inventory", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_open_accounts", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_open_vansale", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_edit_price", "TINYINT(1) DEFAULT 0")

            ' can_edit_sales, can_edit_purchases and can_delete_transactions are missing from the
            ' users CREATE statement, so these calls add them even on a brand-new database.
            AddColumn(conn, "users", "can_edit_sales", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_edit_purchases", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_delete_transactions", "TINYINT(1) DEFAULT 0")
            ' The new column is entirely NULL when added, so the UNIQUE index can be built without
            ' conflicts.
            AddColumn(conn, "products", "barcode", "VARCHAR(50) UNIQUE DEFAULT NULL")
            AddColumn(conn, "products", "purchase_price", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "products", "stock_qty", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "products", "min_stock_alert", "INT DEFAULT 10")
            AddColumn(conn, "products", "cost_price", "DECIMAL(10,2) DEFAULT 0.00")
            ' cost_price on each sale line sits beside the product's own cost_price.
            AddColumn(conn, "sales_details", "cost_price", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "sales_details", "is_marked", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "sales_details", "arabic_name", "VARCHAR(200) DEFAULT NULL")
            AddColumn(conn, "sales_hold_details", "arabic_name", "VARCHAR(200) DEFAULT NULL")
            AddColumn(conn, "customers", "trn", "VARCHAR(20) DEFAULT NULL")
            AddColumn(conn, "customers", "phone", "VARCHAR(20) DEFAULT NULL")
            AddColumn(conn, "customers", "address", "TEXT")
            AddColumn(conn, "customers", "credit_limit", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "customers", "default_payment", "VARCHAR(50) DEFAULT 'CASH'")
            AddColumn(conn, "customers", "route_id", "INT DEFAULT 0")
            AddColumn(conn, "customers", "opening_balance", "DECIMAL(10,2) DEFAULT 0.00")
            ' Several sales_header columns here repeat ones already in its CREATE statement. Each
            ' repeat is a no-op once the column exists.
            AddColumn(conn, "sales_header", "source", "VARCHAR(50) DEFAULT 'DESKTOP'")
            AddColumn(conn, "sales_header", "is_return", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "sales_header", "return_ref", "VARCHAR(50) DEFAULT NULL")
            AddColumn(conn, "sales_header", "remarks", "TEXT")
            AddColumn(conn, "sales_header", "round_off", "DECIMAL(10,2) DEFAULT 0.00")
            ' Other_Charges uses DECIMAL(18,2), unlike the (10,2) used for the other money
            ' columns.
            AddColumn(conn, "sales_header", "Other_Charges", "DECIMAL(18,2) DEFAULT 0.00")
            AddColumn(conn, "company_info", "company_name_arabic", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "company_info", "address_arabic", "TEXT")
            AddColumn(conn, "products", "arabic_name", "VARCHAR(200) DEFAULT NULL")
            ' On a new database these expenses columns already exist without defaults, so the
            ' defaults given here apply only where the column is missing.
            AddColumn(conn, "expenses", "cat_id", "INT DEFAULT 0")
            AddColumn(conn, "expenses", "amount", "DECIMAL(10,2) DEFAULT 0")
            AddColumn(conn, "expenses", "payment_mode", "VARCHAR(50) DEFAULT 'CASH'")
            AddColumn(conn, "expenses", "description", "VARCHAR(255) DEFAULT ''")
            AddColumn(conn, "expenses", "user_id", "INT DEFAULT 0")
            AddColumn(conn, "company_info", "logo_data", "LONGBLOB")

            ' Mail settings are stored as columns on the single company_info row. smtp_port
            ' defaults to 587 and smtp_ssl to 1.
            AddColumn(conn, "company_info", "smtp_host", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "company_info", "smtp_port", "INT DEFAULT 587")
            AddColumn(conn, "company_info", "smtp_user", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "company_info", "smtp_pass", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "company_info", "smtp_ssl", "TINYINT DEFAULT 1")

            ' owner_emails is TEXT, so it has no fixed length limit in the way the VARCHAR columns
            ' do.
            AddColumn(conn, "company_info", "owner_emails", "TEXT DEFAULT NULL")

            ' Stored as 0 or 1 on company_info and defaults to 0.
            AddColumn(conn, "company_info", "use_fifo_pricing", "TINYINT DEFAULT 0")

            ' These three columns must exist before the two backfill statements that follow read
            ' and write them.
            AddColumn(conn, "purchase_details", "rem_qty", "DECIMAL(10,2) DEFAULT NULL")
            AddColumn(conn, "purchase_details", "sale_price", "DECIMAL(10,2) DEFAULT NULL")
            AddColumn(conn, "purchase_details", "expiry_date", "DATE DEFAULT NULL")

            ' The WHERE clause limits this to rows never filled, so rerunning it changes nothing.
            ' It is not wrapped in a Try, so a failure here aborts the rest of the pass and leaves
            ' the version unsaved.
            ExecuteSQL(conn, "UPDATE purchase_details SET rem_qty = qty WHERE rem_qty IS NULL")
            ' Copies the product's current sale_price into old purchase lines. A line whose
            ' prod_id matches no product stays NULL because the inner join skips it. For example,
            ' a line for product 5 priced 12.50 receives 12.50.
            ExecuteSQL(conn, "UPDATE purchase_details pd JOIN products p ON pd.prod_id = p.prod_id SET pd.sale_price = p.sale_price WHERE pd.sale_price IS NULL")

            ' Widens quantities to three decimals, for example 0.125. MODIFY replaces the whole
            ' column definition, so NOT NULL and the defaults are repeated here.
            AlterColumn(conn, "sales_details", "qty", "DECIMAL(10,3) NOT NULL")
            AlterColumn(conn, "sales_details", "rate", "DECIMAL(10,2) NOT NULL")
            AlterColumn(conn, "sales_details", "total_amt", "DECIMAL(10,2) NOT NULL")
            AlterColumn(conn, "sales_header", "total_amount_excl_vat", "DECIMAL(10,2) DEFAULT 0.00")
            AlterColumn(conn, "sales_header", "total_vat_amount", "DECIMAL(10,2) DEFAULT 0.00")
            AlterColumn(conn, "sales_header", "grand_total", "DECIMAL(10,2) DEFAULT 0.00")
            ' Reapplies the VARCHAR(50) length on every pass. A failure is swallowed by
            ' AlterColumn.
            AlterColumn(conn, "customer_ledger", "txn_type", "VARCHAR(50)")
            ' This is the only statement that creates supplier_ledger.purchase_id, so it must not
            ' be removed.
            AddColumn(conn, "supplier_ledger", "purchase_id", "INT DEFAULT 0")
            AddColumn(conn, "sales_header", "round_off", "DECIMAL(10,2) DEFAULT 0.00")
            ' categories has no kitchen_id in its CREATE statement, so this call adds it on every
            ' database.
            AddColumn(conn, "categories", "kitchen_id", "INT DEFAULT 0")

            ' The first AddColumn to run decides the definition. A new database keeps the CREATE
            ' default of NULL for table_id and delivery_boy_id, while an older one gets 0 here,
            ' and the later forced block cannot change it because the column then exists.
            AddColumn(conn, "sales_header", "sale_type", "VARCHAR(50) DEFAULT 'Takeaway'")
            AddColumn(conn, "sales_header", "table_id", "INT DEFAULT 0")
            AddColumn(conn, "sales_header", "delivery_boy_id", "INT DEFAULT 0")
            ' is_kot_printed appears only through migrations, on both sales_header and
            ' sales_details.
            AddColumn(conn, "sales_header", "is_kot_printed", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "sales_details", "variant_id", "INT DEFAULT 0")
            AddColumn(conn, "sales_details", "is_kot_printed", "TINYINT(1) DEFAULT 0")
            ' kitchen_note is added alongside the note column that the CREATE statement already
            ' defines.
            AddColumn(conn, "sales_details", "kitchen_note", "TEXT")
            AddColumn(conn, "sales_details", "kitchen_id", "INT DEFAULT 0")
            ' customer_address is not in the sales_header CREATE statement, so this adds it
            ' everywhere.
            AddColumn(conn, "sales_header", "customer_address", "TEXT")
            AddColumn(conn, "sales_header", "cash_amt", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "sales_header", "card_amt", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "sales_header", "credit_amt", "DECIMAL(10,2) DEFAULT 0.00")

            AddColumn(conn, "categories", "cat_color", "VARCHAR(20) DEFAULT '#3c64c8'")
            AddColumn(conn, "categories", "is_active", "TINYINT(1) DEFAULT 1")
            AddColumn(conn, "categories", "sort_order", "INT DEFAULT 0")
            AddColumn(conn, "products", "item_color", "VARCHAR(20) DEFAULT '#2d3035'")
            AddColumn(conn, "products", "item_image", "LONGBLOB")
            ' prompt_notes exists only through this migration and defaults to 0.
            AddColumn(conn, "products", "prompt_notes", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "products", "kitchen_id", "INT DEFAULT 0")
            AddColumn(conn, "sales_details", "note", "TEXT")
            AddColumn(conn, "sales_details", "kitchen_id", "INT DEFAULT 0")
            ' kot_status on sale lines defaults to 'PENDING', the same as on KOT detail lines.
            AddColumn(conn, "sales_details", "kot_status", "VARCHAR(20) DEFAULT 'PENDING'")

            ' cust_id defaults to 1, the seeded default customer. There are no foreign keys, so
            ' the ids are not checked.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS restaurant_kot_master (kot_id INT AUTO_INCREMENT PRIMARY KEY, kot_no VARCHAR(20), order_date DATETIME DEFAULT CURRENT_TIMESTAMP, cust_id INT DEFAULT 1, table_id INT DEFAULT 0, service_mode VARCHAR(50), total_excl_vat DECIMAL(10,2) DEFAULT 0.00, vat_amt DECIMAL(10,2) DEFAULT 0.00, grand_total DECIMAL(10,2) DEFAULT 0.00, user_id INT)")
            ' Deleting a KOT master row cascades to its detail lines. qty keeps three decimals,
            ' matching the widened sales_details.qty.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS restaurant_kot_details (id INT AUTO_INCREMENT PRIMARY KEY, kot_id INT, prod_id INT, variant_id INT DEFAULT 0, qty DECIMAL(10,3), rate DECIMAL(10,2), amount DECIMAL(10,2), note TEXT, kitchen_id INT DEFAULT 0, kot_status VARCHAR(20) DEFAULT 'PENDING', FOREIGN KEY (kot_id) REFERENCES restaurant_kot_master(kot_id) ON DELETE CASCADE)")

            ' --- Force Add Payment Columns ---
            Try
                ' The surrounding Try isolates this block. An error from an ExecuteSQL here skips
                ' the remaining statements in the block, yet the version row is still written
                ' afterwards, so a database stamped 34 will not run the skipped statements again.
                AddColumn(conn, "sales_header", "cash_amt", "DECIMAL(10,2) DEFAULT 0.00")
                AddColumn(conn, "sales_header", "card_amt", "DECIMAL(10,2) DEFAULT 0.00")
                AddColumn(conn, "sales_header", "credit_amt", "DECIMAL(10,2) DEFAULT 0.00")
                AddColumn(conn, "sales_header", "sale_type", "VARCHAR(50) DEFAULT 'Takeaway'")
                AddColumn(conn, "sales_header", "table_id", "INT DEFAULT NULL")
                AddColumn(conn, "sales_header", "delivery_boy_id", "INT DEFAULT NULL")
                AddColumn(conn, "sales_header", "delivery_status", "VARCHAR(20) DEFAULT 'Pending'")
                ' MODIFY rewrites the column, so later inserts that omit payment_type receive
                ' 'CASH'.
                ExecuteSQL(conn, "ALTER TABLE sales_header MODIFY payment_type VARCHAR(50) DEFAULT 'CASH'")
                ' This changes purchase_header's default from the 'CREDIT' set in its CREATE
                ' statement to 'CASH', so new purchases without an explicit type become CASH.
                ExecuteSQL(conn, "ALTER TABLE purchase_header MODIFY payment_type VARCHAR(50) DEFAULT 'CASH'")
                ' On a fresh database this runs after the earlier 1000 setting, so the first
                ' invoice_id is 1001. On a table that already holds rows above that, InnoDB keeps
                ' the higher counter.
                ExecuteSQL(conn, "ALTER TABLE sales_header AUTO_INCREMENT = 1001")

                AddColumn(conn, "company_info", "vat_rate", "DECIMAL(5,2) DEFAULT 5.00")
                AddColumn(conn, "company_info", "enable_shift_management", "TINYINT(1) DEFAULT 0")
                ' Created inside the guarded block, so an earlier failure in the block leaves it
                ' uncreated. The cash, card, credit and expense totals each default to 0.00.
                ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS pos_shifts (shift_id INT AUTO_INCREMENT PRIMARY KEY, user_id INT NOT NULL, start_time DATETIME NOT NULL, end_time DATETIME DEFAULT NULL, opening_cash DECIMAL(10,2) NOT NULL DEFAULT 0.00, expected_cash DECIMAL(10,2) NOT NULL DEFAULT 0.00, actual_cash DECIMAL(10,2) DEFAULT NULL, difference_cash DECIMAL(10,2) DEFAULT NULL, status VARCHAR(20) DEFAULT 'OPEN', card_sales DECIMAL(10,2) DEFAULT 0.00, credit_sales DECIMAL(10,2) DEFAULT 0.00, cash_sales DECIMAL(10,2) DEFAULT 0.00, expenses DECIMAL(10,2) DEFAULT 0.00)")
                ' shift_id is a plain nullable INT on both sales and expenses, with no foreign key
                ' to pos_shifts.
                AddColumn(conn, "sales_header", "shift_id", "INT DEFAULT NULL")
                AddColumn(conn, "expenses", "shift_id", "INT DEFAULT NULL")

                ' Both settings live on the single company_info row. The folder defaults to an
                ' empty string.
                AddColumn(conn, "company_info", "enable_purchase_images", "TINYINT(1) DEFAULT 0")
                AddColumn(conn, "company_info", "purchase_image_folder", "VARCHAR(255) DEFAULT ''")

                ' Added with default 0, matching the plain-INT style of the other delivery_boy_id
                ' columns.
                AddColumn(conn, "restaurant_kot_master", "delivery_boy_id", "INT DEFAULT 0")


                ' The platform is stored as text, not as an id, on both sales_header and
                ' restaurant_kot_master.
                AddColumn(conn, "sales_header", "online_platform", "VARCHAR(50) DEFAULT NULL")
                AddColumn(conn, "restaurant_kot_master", "online_platform", "VARCHAR(50) DEFAULT NULL")

                ' --- Correct Default Customer Name ---
                ExecuteSQL(conn, "UPDATE customers SET name = 'Walking Customer' WHERE cust_id = 1 AND name = 'CASH CUSTOMER'")

                ' platform_name is UNIQUE. The seed below runs only when the table is empty, so
                ' reruns cannot insert duplicates.
                ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS online_platforms (platform_id INT AUTO_INCREMENT PRIMARY KEY, platform_name VARCHAR(100) UNIQUE NOT NULL)")
                ' Seeds a fixed list of platform names in one statement, only when no platform
                ' exists yet.
                If GetCount(conn, "online_platforms") = 0 Then ExecuteSQL(conn, "INSERT INTO online_platforms (platform_name) VALUES ('Talabat'), ('Deliveroo'), ('UberEats'), ('HungerStation'), ('Jahez'), ('Own Website')")
            Catch ex As Exception
            End Try

            ' 10. SAVE VERSION
            Using cmd As New MySqlCommand("INSERT INTO system_db_version (version) VALUES (@v)", conn)
                ' Appends a row instead of updating one. The version check reads MAX, so older
                ' rows do no harm.
                cmd.Parameters.AddWithValue("@v", APP_DB_VERSION) : cmd.ExecuteNonQuery()
            End Using
            ' Reached only after a full pass. The early return for an up-to-date database skips
            ' this message.
            MsgBox("Database Structure Created & Updated Successfully!", MsgBoxStyle.Information)

        Catch ex As Exception
            ' Catches anything thrown outside the guarded block and outside the swallowing
            ' helpers. Because the version row is not written, the next call runs the whole
            ' sequence again.
            MsgBox("MySQL Upgrade Error: " & ex.Message, MsgBoxStyle.Critical, "Builder Debug")
        Finally
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Does not catch anything, so a failing statement propagates to CreateTables and, outside the
    ''' guarded block, ends the whole pass.
    ''' </summary>
    Private Sub ExecuteSQL(conn As MySqlConnection, sql As String)
        Using cmd As New MySqlCommand(sql, conn) : cmd.ExecuteNonQuery() : End Using
    End Sub
    ''' <summary>
    ''' The table name is concatenated into the SQL text, and every caller here passes a fixed
    ''' literal. Any error, such as a missing table, yields 0.
    ''' </summary>
    Private Function GetCount(conn As MySqlConnection, tableName As String) As Integer
        Try
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM " & tableName, conn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch : Return 0 : End Try
    End Function
    ''' <summary>
    ''' Asks information_schema whether the column exists in the connection's current schema, via
    ''' DATABASE(), and issues ALTER TABLE only when the count is 0. Errors are swallowed, so one
    ''' failing column never stops the rest of the migration list.
    ''' </summary>
    Private Sub AddColumn(conn As MySqlConnection, tableName As String, columnName As String, columnDef As String)
        Try
            Dim sqlCheck = "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c"
            Using cmdCheck As New MySqlCommand(sqlCheck, conn)
                cmdCheck.Parameters.AddWithValue("@t", tableName) : cmdCheck.Parameters.AddWithValue("@c", columnName)
                If Convert.ToInt32(cmdCheck.ExecuteScalar()) = 0 Then
                    ' Table and column names cannot be bound as parameters, so they are
                    ' interpolated. columnDef is appended verbatim and must be a complete MySQL
                    ' column definition.
                    Dim sqlAdd = $"ALTER TABLE {tableName} ADD COLUMN {columnName} {columnDef}"
                    Using cmdAdd As New MySqlCommand(sqlAdd, conn) : cmdAdd.ExecuteNonQuery() : End Using
                End If
            End Using
        Catch ex As Exception : End Try
    End Sub
    ''' <summary>
    ''' Unlike AddColumn, this does not check anything first and reruns the MODIFY on every pass.
    ''' Errors, such as a missing column or data that no longer fits, are swallowed.
    ''' </summary>
    Private Sub AlterColumn(conn As MySqlConnection, tableName As String, columnName As String, columnDef As String)
        Try
            Dim sql = $"ALTER TABLE {tableName} MODIFY COLUMN {columnName} {columnDef}"
            Using cmd As New MySqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Module
