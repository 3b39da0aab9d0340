Imports MySql.Data.MySqlClient

''' <summary>
''' Every schema step runs through the public CreateTables on one open connection. The private
''' helpers differ in how they handle errors: ExecuteSQL lets failures abort the whole run, while
''' GetCount, AddColumn and AlterColumn swallow them so the run continues.
''' </summary>
Module modDatabaseBuilder

    ''' <summary>
    ''' CreateTables compares this against MAX(version) from system_db_version and appends a new row
    ''' after each full run, so the table keeps every past stamp. For example, a database stamped 16
    ''' with this at 17 runs the full build and gets a 17 row; the next start reads 17, and since 17
    ''' &gt;= 17 it exits early.
    ''' </summary>
    Public Const APP_DB_VERSION As Integer = 17 ' Increment this to force a schema check

    ''' <summary>
    ''' Either returns at once because the stored version is current, or runs four phases in order:
    ''' create tables, seed empty tables, upgrade older tables, then stamp the version. Nearly every
    ''' statement is guarded (IF NOT EXISTS, count checks, column checks), so a repeated full pass
    ''' changes nothing that already exists. Any error that reaches the outer Catch skips the stamp,
    ''' and the whole pass is retried on the next call.
    ''' </summary>
    Public Sub CreateTables(ByVal connString As String)
        ' A new server has no database yet: create it over a connection that names none.
        Dim builder As New MySqlConnectionStringBuilder(connString)
        Dim targetDb As String = builder.Database
        builder.Database = ""
        Try
            Using rootConn As New MySqlConnection(builder.ConnectionString)
                rootConn.Open()
                Using cmd As New MySqlCommand($"CREATE DATABASE IF NOT EXISTS `{targetDb}`", rootConn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
            ' The server may refuse it while the database exists; the Open below tells.
        End Try
        Dim conn As New MySqlConnection(connString)

        Try
            ' A failed Open jumps straight to the outer Catch, so no table is touched and no
            ' version is written.
            conn.Open()

            ' 1. MODERN VERSION CONTROL TABLE
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS system_db_version (version INT)")

            ' Strict check: Only proceed if DB version is older than APP_DB_VERSION
            Dim dbVer As Integer = 0
            ' MAX over an empty table returns one NULL row, not zero rows, so on a fresh database
            ' ExecuteScalar yields DBNull.
            Using verCmd As New MySqlCommand("SELECT MAX(version) FROM system_db_version", conn)
                Dim res = verCmd.ExecuteScalar()
                ' Both the Nothing and the DBNull cases leave dbVer at 0, which is below any
                ' positive APP_DB_VERSION, so a brand-new database always takes the full build
                ' path.
                If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                    dbVer = Convert.ToInt32(res)
                End If
            End Using

            ' Uses >= rather than =, so a database stamped with a higher number than this build
            ' knows also skips the build and is left unchanged.
            If dbVer >= APP_DB_VERSION Then
                ' If DB is already updated, skip the heavy table creation logic.
                conn.Close()
                Exit Sub
            End If

            ' --- PROCEED WITH TABLE CREATION/MIGRATION ---

            ' 2. Core Tables
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS users (user_id INT AUTO_INCREMENT PRIMARY KEY, username VARCHAR(50) UNIQUE NOT NULL, password_hash VARCHAR(255) NOT NULL, role VARCHAR(50) DEFAULT NULL, is_active TINYINT(1) DEFAULT 1, assigned_printer VARCHAR(255) DEFAULT '', can_delete_items TINYINT DEFAULT 0, can_view_reports TINYINT DEFAULT 0, full_name VARCHAR(100) DEFAULT NULL, default_printer_type VARCHAR(20) DEFAULT 'Thermal', vehicle_no VARCHAR(50) DEFAULT '', mobile_no VARCHAR(20) DEFAULT '', can_access_reports TINYINT(1) DEFAULT 0, can_edit_items TINYINT(1) DEFAULT 0, can_delete_bill TINYINT(1) DEFAULT 0, can_settings TINYINT(1) DEFAULT 0, can_discount TINYINT(1) DEFAULT 0, print_template VARCHAR(50) DEFAULT 'Thermal', is_van_user TINYINT(1) DEFAULT 0, mobile_edit_price TINYINT(1) DEFAULT 0, mobile_delete_bill TINYINT(1) DEFAULT 0, mobile_collection TINYINT(1) DEFAULT 1, can_open_sales TINYINT(1) DEFAULT 1, can_open_purchases TINYINT(1) DEFAULT 0, can_open_payments TINYINT(1) DEFAULT 0, can_open_inventory TINYINT(1) DEFAULT 0, can_open_accounts TINYINT(1) DEFAULT 0, can_open_vansale TINYINT(1) DEFAULT 0, can_edit_price TINYINT(1) DEFAULT 0, max_discount_percent DECIMAL(5,2) DEFAULT 0.00)")

            ' Neither routes nor vans declares a foreign key. A route_id of 0 matches no
            ' AUTO_INCREMENT row, because those ids start at 1.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS routes (route_id INT AUTO_INCREMENT PRIMARY KEY, route_name VARCHAR(100), is_active TINYINT(1) DEFAULT 1)")
            ' driver_id and route_id are plain integers with no reference check, so any value is
            ' accepted here.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS vans (van_id INT AUTO_INCREMENT PRIMARY KEY, van_name VARCHAR(100), plate_number VARCHAR(50), driver_id INT, route_id INT DEFAULT 0, is_active TINYINT(1) DEFAULT 1)")

            ' Tables named by later FOREIGN KEY clauses must be created first. That is why
            ' customers, suppliers, salesmen, categories, units and users all come before
            ' products, sales_header, purchase_header and the ledgers.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS customers (cust_id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100) NOT NULL, trn VARCHAR(20) DEFAULT NULL, phone VARCHAR(20) DEFAULT NULL, address TEXT, credit_limit DECIMAL(10,2) DEFAULT 0.00, current_balance DECIMAL(10,2) DEFAULT 0.00, opening_balance DECIMAL(10,2) DEFAULT 0.00, is_active TINYINT(1) DEFAULT 1, route_id INT DEFAULT 0, default_payment VARCHAR(50) DEFAULT 'CASH')")
            ' Must exist before purchase_header, supplier_ledger and supplier_payments, which all
            ' reference supp_id.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS suppliers (supp_id INT AUTO_INCREMENT PRIMARY KEY, company_name VARCHAR(100) NOT NULL, trn VARCHAR(20) DEFAULT NULL, contact_person VARCHAR(50) DEFAULT NULL, phone VARCHAR(20) DEFAULT NULL, address TEXT, balance DECIMAL(10,2) DEFAULT 0.00)")

            ' Referenced by sales_header.sman_id; one 'Counter Staff' row is seeded below when
            ' this table is empty.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS salesmen (sman_id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(100) NOT NULL, mobile VARCHAR(20) DEFAULT NULL, commission_rate DECIMAL(5,2) DEFAULT 0.00)")
            ' cat_name is UNIQUE, so inserting the same category name twice fails.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS categories (cat_id INT AUTO_INCREMENT PRIMARY KEY, cat_name VARCHAR(50) NOT NULL UNIQUE)")
            ' unit_name is UNIQUE; the four default units are seeded below only while the table is
            ' empty.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS units (unit_id INT AUTO_INCREMENT PRIMARY KEY, unit_name VARCHAR(20) NOT NULL UNIQUE)")

            ' Company Info with the base columns
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS company_info (id INT AUTO_INCREMENT PRIMARY KEY, company_name VARCHAR(100) NOT NULL, company_name_arabic VARCHAR(100) DEFAULT NULL, trn_number VARCHAR(20) NOT NULL, address TEXT, address_arabic TEXT, phone VARCHAR(20) DEFAULT NULL, email VARCHAR(100) DEFAULT NULL, logo_path VARCHAR(255) DEFAULT NULL, logo_data LONGBLOB, terms_conditions TEXT, license_key VARCHAR(255) DEFAULT NULL)")

            ' 3. System Tables (Logs & Licensing)
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS activity_logs (log_id INT AUTO_INCREMENT PRIMARY KEY, log_date DATETIME DEFAULT NULL, user_id INT DEFAULT NULL, action_type VARCHAR(50) DEFAULT NULL, description TEXT, ip_address VARCHAR(50) DEFAULT NULL, INDEX idx_log_date (log_date))")
            ' machine_id is UNIQUE, so each machine can hold only one activation row; a second
            ' insert for the same machine fails.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS device_activations (id INT AUTO_INCREMENT PRIMARY KEY, machine_id VARCHAR(100) UNIQUE NOT NULL, license_key VARCHAR(255) NOT NULL, activation_date DATETIME DEFAULT CURRENT_TIMESTAMP)")

            ' 4. Expense Logic
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS expense_categories (cat_id INT AUTO_INCREMENT PRIMARY KEY, cat_name VARCHAR(100) UNIQUE NOT NULL)")
            ' cat_id is NOT NULL here but has no foreign key. By contrast, the expenses table
            ' below ties cat_id to expense_categories, which therefore has to be created first.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS business_expenses (exp_id INT AUTO_INCREMENT PRIMARY KEY, exp_date DATETIME NOT NULL, cat_id INT NOT NULL, amount DECIMAL(10,2) NOT NULL, payment_mode VARCHAR(20) DEFAULT 'CASH', description VARCHAR(255), user_id INT)")

            ' 4.1 Expenses table
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS expenses (exp_id INT AUTO_INCREMENT PRIMARY KEY, exp_date DATETIME, cat_id INT, amount DECIMAL(10,2), payment_mode VARCHAR(50) DEFAULT 'CASH', description VARCHAR(255) DEFAULT '', user_id INT, FOREIGN KEY (cat_id) REFERENCES expense_categories(cat_id))")

            ' 5. Inventory & Transactions (Master Template Standard)
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS products (prod_id INT AUTO_INCREMENT PRIMARY KEY, item_code VARCHAR(50) UNIQUE DEFAULT NULL, barcode VARCHAR(50) UNIQUE DEFAULT NULL, item_name VARCHAR(200) NOT NULL, arabic_name VARCHAR(200) DEFAULT NULL, cat_id INT DEFAULT NULL, unit_id INT DEFAULT NULL, cost_price DECIMAL(10,2) DEFAULT 0.00, purchase_price DECIMAL(10,2) DEFAULT 0.00, sale_price DECIMAL(10,2) DEFAULT 0.00, vat_percent DECIMAL(5,2) DEFAULT 5.00, stock_qty DECIMAL(10,2) DEFAULT 0.00, min_stock_alert INT DEFAULT 10, is_active TINYINT(1) DEFAULT 1, INDEX idx_prod_name (item_name), FOREIGN KEY (cat_id) REFERENCES categories(cat_id), FOREIGN KEY (unit_id) REFERENCES units(unit_id))")

            ' ON DELETE CASCADE removes a product's packaging rows together with the product, so
            ' packaging never blocks a product delete.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS product_packaging (pack_id INT AUTO_INCREMENT PRIMARY KEY, prod_id INT, pack_barcode VARCHAR(50), pack_name VARCHAR(50), qty_multiplier DECIMAL(10,2), pack_price DECIMAL(10,2), FOREIGN KEY (prod_id) REFERENCES products(prod_id) ON DELETE CASCADE)")

            ' invoice_no is UNIQUE. The three foreign keys reject a cust_id, sman_id or user_id
            ' that has no matching row, although NULL is allowed for each.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_header (invoice_id INT AUTO_INCREMENT PRIMARY KEY, invoice_no VARCHAR(20) NOT NULL UNIQUE, invoice_date DATETIME DEFAULT CURRENT_TIMESTAMP, cust_id INT DEFAULT NULL, sman_id INT DEFAULT NULL, user_id INT DEFAULT NULL, payment_type VARCHAR(50) DEFAULT 'CASH', total_amount_excl_vat DECIMAL(10,2) DEFAULT 0.00, total_vat_amount DECIMAL(10,2) DEFAULT 0.00, grand_total DECIMAL(10,2) DEFAULT 0.00, remarks TEXT, source VARCHAR(50) DEFAULT 'DESKTOP', is_return TINYINT(1) DEFAULT 0, return_ref VARCHAR(50) DEFAULT NULL, round_off DECIMAL(10,2) DEFAULT 0.00, Other_Charges DECIMAL(18,2) DEFAULT 0.00, FOREIGN KEY (cust_id) REFERENCES customers(cust_id), FOREIGN KEY (sman_id) REFERENCES salesmen(sman_id), FOREIGN KEY (user_id) REFERENCES users(user_id))")
            ' Re-run on every full pass. InnoDB never lowers the counter below the highest
            ' existing id plus one, so an existing invoice table keeps numbering from where it
            ' was.
            ExecuteSQL(conn, "ALTER TABLE sales_header AUTO_INCREMENT = 1000")

            ' Neither foreign key cascades. A sales_header or products row that still has detail
            ' rows cannot be deleted until those details are removed.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_details (detail_id INT AUTO_INCREMENT PRIMARY KEY, invoice_id INT DEFAULT NULL, prod_id INT DEFAULT NULL, unit_name VARCHAR(20) DEFAULT NULL, arabic_name VARCHAR(200) DEFAULT NULL, qty DECIMAL(10,2) NOT NULL, rate DECIMAL(10,2) NOT NULL, vat_amt DECIMAL(10,2) NOT NULL, total_amt DECIMAL(10,2) NOT NULL, cost_price DECIMAL(10,2) DEFAULT 0.00, is_marked TINYINT(1) DEFAULT 0, FOREIGN KEY (invoice_id) REFERENCES sales_header(invoice_id), FOREIGN KEY (prod_id) REFERENCES products(prod_id))")

            ' The 'CREDIT' default written here is replaced by 'CASH' further down on every full
            ' pass, so after a run the column's effective default is 'CASH'.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS purchase_header (purchase_id INT AUTO_INCREMENT PRIMARY KEY, supp_inv_no VARCHAR(50) DEFAULT NULL, txn_date DATETIME DEFAULT CURRENT_TIMESTAMP, supp_id INT DEFAULT NULL, total_amount_excl_vat DECIMAL(10,2) DEFAULT NULL, total_vat_amount DECIMAL(10,2) DEFAULT NULL, grand_total DECIMAL(10,2) DEFAULT NULL, payment_type VARCHAR(50) DEFAULT 'CREDIT', bill_image_path VARCHAR(255) DEFAULT NULL, user_id INT DEFAULT NULL, status VARCHAR(20) DEFAULT 'Active', remarks TEXT, FOREIGN KEY (supp_id) REFERENCES suppliers(supp_id))")
            ' rem_qty and sale_price may be NULL at creation; the upgrade phase below back-fills
            ' both for rows where they are still NULL.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS purchase_details (detail_id INT AUTO_INCREMENT PRIMARY KEY, purchase_id INT DEFAULT NULL, prod_id INT DEFAULT NULL, qty DECIMAL(10,2) DEFAULT NULL, rem_qty DECIMAL(10,2) DEFAULT NULL, cost_price DECIMAL(10,2) DEFAULT NULL, sale_price DECIMAL(10,2) DEFAULT NULL, vat_amt DECIMAL(10,2) DEFAULT NULL, total_amt DECIMAL(10,2) DEFAULT NULL, expiry_date DATE DEFAULT NULL, FOREIGN KEY (purchase_id) REFERENCES purchase_header(purchase_id), FOREIGN KEY (prod_id) REFERENCES products(prod_id))")

            ' 6. Ledgers & Payments
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS customer_ledger (ledger_id INT AUTO_INCREMENT PRIMARY KEY, cust_id INT DEFAULT NULL, txn_date DATETIME DEFAULT CURRENT_TIMESTAMP, txn_type VARCHAR(50) DEFAULT NULL, reference_no VARCHAR(50) DEFAULT NULL, description VARCHAR(200) DEFAULT NULL, debit DECIMAL(10,2) DEFAULT 0.00, credit DECIMAL(10,2) DEFAULT 0.00, balance DECIMAL(10,2) DEFAULT 0.00, FOREIGN KEY (cust_id) REFERENCES customers(cust_id))")
            ' received_by_user_id and entered_by_user_id are plain integers with no reference
            ' check, unlike cust_id.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS customer_payments (payment_id INT AUTO_INCREMENT PRIMARY KEY, receipt_no VARCHAR(50) DEFAULT NULL, payment_date DATETIME DEFAULT NULL, cust_id INT DEFAULT NULL, amount DECIMAL(10,2) DEFAULT NULL, payment_mode VARCHAR(20) DEFAULT NULL, received_by_user_id INT DEFAULT NULL, entered_by_user_id INT DEFAULT NULL, remarks TEXT, FOREIGN KEY (cust_id) REFERENCES customers(cust_id))")
            ' supplier_ledger has no purchase_id at creation; the upgrade phase adds one with
            ' default 0.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS supplier_ledger (ledger_id INT AUTO_INCREMENT PRIMARY KEY, supp_id INT DEFAULT NULL, txn_date DATETIME DEFAULT CURRENT_TIMESTAMP, description VARCHAR(200) DEFAULT NULL, debit DECIMAL(10,2) DEFAULT 0.00, credit DECIMAL(10,2) DEFAULT 0.00, balance DECIMAL(10,2) DEFAULT 0.00, FOREIGN KEY (supp_id) REFERENCES suppliers(supp_id))")
            ' Only supp_id is checked by a foreign key; user_id accepts any value.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS supplier_payments (pay_id INT AUTO_INCREMENT PRIMARY KEY, supp_id INT DEFAULT NULL, pay_date DATETIME DEFAULT NULL, amount DECIMAL(10,2) DEFAULT NULL, pay_mode VARCHAR(20) DEFAULT NULL, remarks TEXT, user_id INT DEFAULT NULL, FOREIGN KEY (supp_id) REFERENCES suppliers(supp_id))")

            ' 7. Held Bills
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_hold_header (hold_id INT AUTO_INCREMENT PRIMARY KEY, hold_date DATETIME DEFAULT NULL, cust_id INT DEFAULT NULL, cust_name VARCHAR(100) DEFAULT NULL, total_amount DECIMAL(10,2) DEFAULT NULL, note VARCHAR(100) DEFAULT NULL)")
            ' ON DELETE CASCADE means deleting a held bill header also deletes its lines.
            ' multiplier defaults to 1.00 when not supplied.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_hold_details (id INT AUTO_INCREMENT PRIMARY KEY, hold_id INT DEFAULT NULL, prod_id INT DEFAULT NULL, item_name VARCHAR(200) DEFAULT NULL, arabic_name VARCHAR(200) DEFAULT NULL, unit VARCHAR(20) DEFAULT NULL, price DECIMAL(10,2) DEFAULT NULL, qty DECIMAL(10,2) DEFAULT NULL, total DECIMAL(10,2) DEFAULT NULL, multiplier DECIMAL(10,2) DEFAULT 1.00, FOREIGN KEY (hold_id) REFERENCES sales_hold_header(hold_id) ON DELETE CASCADE)")

            ' 8. Van Sales / Mobile Sync Tables
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS van_inventory (id INT AUTO_INCREMENT PRIMARY KEY, van_id INT, prod_id INT, qty DECIMAL(10,2) DEFAULT 0.00, UNIQUE KEY unique_van_prod (van_id, prod_id), FOREIGN KEY (van_id) REFERENCES vans(van_id) ON DELETE CASCADE, FOREIGN KEY (prod_id) REFERENCES products(prod_id) ON DELETE CASCADE)")
            ' van_transfers has no foreign keys, so van_id and user_id are not checked against
            ' vans or users.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS van_transfers (transfer_id INT AUTO_INCREMENT PRIMARY KEY, transfer_date DATETIME, van_id INT, direction VARCHAR(20), total_qty DECIMAL(10,2), user_id INT, status VARCHAR(20) DEFAULT 'Completed')")
            ' Items cascade with their transfer, but prod_id is not checked against products.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS van_transfer_items (id INT AUTO_INCREMENT PRIMARY KEY, transfer_id INT, prod_id INT, qty DECIMAL(10,2), FOREIGN KEY (transfer_id) REFERENCES van_transfers(transfer_id) ON DELETE CASCADE)")
            ' sales_invoices declares no foreign keys, so van, user and customer ids are stored as
            ' given. created_at fills itself on insert, while invoice_date must be supplied.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_invoices (invoice_id INT AUTO_INCREMENT PRIMARY KEY, van_id INT, user_id INT, cust_id INT, total_amount DECIMAL(10,2), cash_amt DECIMAL(10,2) DEFAULT 0, card_amt DECIMAL(10,2) DEFAULT 0, credit_amt DECIMAL(10,2) DEFAULT 0, invoice_date DATETIME, created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP)")
            ' Like the invoice table, sales_invoice_items has no links, so invoice_id and prod_id
            ' are not checked.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_invoice_items (item_id INT AUTO_INCREMENT PRIMARY KEY, invoice_id INT, prod_id INT, qty DECIMAL(10,2), price DECIMAL(10,2), total DECIMAL(10,2))")
            ' pay_date is supplied by the caller; created_at records the insert time separately.
            ExecuteSQL(conn, "CREATE TABLE IF NOT EXISTS sales_collections (collection_id INT AUTO_INCREMENT PRIMARY KEY, van_id INT, user_id INT, cust_id INT, amount DECIMAL(10,2), pay_mode VARCHAR(20), pay_date DATETIME, created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP)")

            ' -------------------------------------------------------------
            ' DEFAULT DATA INITIALIZATION
            ' -------------------------------------------------------------
            If GetCount(conn, "users") = 0 Then
                ' Runs only when users has no rows, so an existing admin or any edited users are
                ' never touched. max_discount_percent is set to 100.00, while every other user
                ' defaults to 0.00.
                ExecuteSQL(conn, "INSERT INTO users (username, password_hash, role, full_name, is_active, is_van_user, max_discount_percent) VALUES ('admin', 'admin123', 'ADMIN', 'Administrator', 1, 1, 100.00)")
            End If

            ' The seed sets cust_id 1 explicitly, which is the same id that the rename step near
            ' the end matches on. Inserting an explicit id also moves the AUTO_INCREMENT counter
            ' past it.
            If GetCount(conn, "customers") = 0 Then
                ' A multi-row insert here would fail as a whole if any value broke a constraint,
                ' but the count check means this runs only while the table is empty.
                ExecuteSQL(conn, "INSERT INTO customers (cust_id, name, phone, address, current_balance) VALUES (1, 'Walking Customer', '0000000000', 'Local Market', 0.00)")
            End If

            If GetCount(conn, "units") = 0 Then
                ' One statement inserts all four units, so either all four are added or none are.
                ExecuteSQL(conn, "INSERT INTO units (unit_name) VALUES ('PCS'), ('BOX'), ('KG'), ('DOZEN')")
            End If

            ' Each single-line seed follows the same rule: insert one default row only while the
            ' table is empty.
            If GetCount(conn, "categories") = 0 Then ExecuteSQL(conn, "INSERT INTO categories (cat_name) VALUES ('General')")
            If GetCount(conn, "salesmen") = 0 Then ExecuteSQL(conn, "INSERT INTO salesmen (name, mobile, commission_rate) VALUES ('Counter Staff', '0000000000', 0)")
            If GetCount(conn, "routes") = 0 Then ExecuteSQL(conn, "INSERT INTO routes (route_name) VALUES ('MAIN ROUTE')")

            ' trn_number is NOT NULL with no default, so the seed has to supply a value for it.
            If GetCount(conn, "company_info") = 0 Then
                ExecuteSQL(conn, "INSERT INTO company_info (company_name, trn_number) VALUES ('My Company', '00000000')")
            End If

            ' 9. THE UPGRADER LOGIC (For existing older databases)
            ' This ensures older installations don't crash when reading company settings
            AddColumn(conn, "company_info", "admin_override_pin", "VARCHAR(4) DEFAULT '1234'")
            ' CREATE TABLE IF NOT EXISTS never changes a table that already exists, so tables
            ' built by older releases are brought up to date here. On a fresh database these calls
            ' find the column already present and do nothing. When a column is added, existing
            ' rows receive its DEFAULT value.
            AddColumn(conn, "users", "is_van_user", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "max_discount_percent", "DECIMAL(5,2) DEFAULT 0.00")
            AddColumn(conn, "users", "mobile_edit_price", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "mobile_delete_bill", "TINYINT(1) DEFAULT 0")

            ' User permissions
            AddColumn(conn, "users", "assigned_printer", "VARCHAR(255) DEFAULT ''")
            ' Each call is independent. A failure on one column is swallowed inside AddColumn, so
            ' the remaining columns are still attempted.
            AddColumn(conn, "users", "can_delete_items", "TINYINT DEFAULT 0")
            AddColumn(conn, "users", "can_view_reports", "TINYINT DEFAULT 0")
            AddColumn(conn, "users", "full_name", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "users", "default_printer_type", "VARCHAR(20) DEFAULT 'Thermal'")
            AddColumn(conn, "users", "vehicle_no", "VARCHAR(50) DEFAULT ''")
            AddColumn(conn, "users", "mobile_no", "VARCHAR(20) DEFAULT ''")

            ' Detailed user rights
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
            ' can_edit_sales, can_edit_purchases and can_delete_transactions are not in the users
            ' CREATE statement, so even a brand-new database gets them only from these calls.
            AddColumn(conn, "users", "can_edit_sales", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_edit_purchases", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "users", "can_delete_transactions", "TINYINT(1) DEFAULT 0")

            ' Make sure Products table has purchase_price and barcode and stock_qty
            AddColumn(conn, "products", "barcode", "VARCHAR(50) UNIQUE DEFAULT NULL")
            ' Existing products receive 0.00 for new price and stock columns, and 10 for
            ' min_stock_alert.
            AddColumn(conn, "products", "purchase_price", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "products", "stock_qty", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "products", "min_stock_alert", "INT DEFAULT 10")
            AddColumn(conn, "products", "cost_price", "DECIMAL(10,2) DEFAULT 0.00")

            ' Older sales lines get cost_price 0.00 and is_marked 0 when these columns are added.
            AddColumn(conn, "sales_details", "cost_price", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "sales_details", "is_marked", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "sales_details", "arabic_name", "VARCHAR(200) DEFAULT NULL")
            ' The held-bill detail table gets the same arabic_name column as sales_details, so
            ' both line tables carry it.
            AddColumn(conn, "sales_hold_details", "arabic_name", "VARCHAR(200) DEFAULT NULL")

            ' Customer columns for proper master data
            AddColumn(conn, "customers", "trn", "VARCHAR(20) DEFAULT NULL")
            ' Existing customers get NULL, 0.00, 'CASH' or 0 in each new column, according to that
            ' column's default.
            AddColumn(conn, "customers", "phone", "VARCHAR(20) DEFAULT NULL")
            AddColumn(conn, "customers", "address", "TEXT")
            AddColumn(conn, "customers", "credit_limit", "DECIMAL(10,2) DEFAULT 0.00")
            AddColumn(conn, "customers", "default_payment", "VARCHAR(50) DEFAULT 'CASH'")
            AddColumn(conn, "customers", "route_id", "INT DEFAULT 0")
            AddColumn(conn, "customers", "opening_balance", "DECIMAL(10,2) DEFAULT 0.00")

            ' Additional header fields for Mobile API compatibility
            AddColumn(conn, "sales_header", "source", "VARCHAR(50) DEFAULT 'DESKTOP'")
            ' These sales_header additions match columns already present in its CREATE statement,
            ' so they matter only for tables created by older releases.
            AddColumn(conn, "sales_header", "is_return", "TINYINT(1) DEFAULT 0")
            AddColumn(conn, "sales_header", "return_ref", "VARCHAR(50) DEFAULT NULL")
            AddColumn(conn, "sales_header", "remarks", "TEXT")
            AddColumn(conn, "sales_header", "round_off", "DECIMAL(10,2) DEFAULT 0.00")

            ' Other_Charges uses DECIMAL(18,2), which is wider than the (10,2) used by the other
            ' money columns in the header.
            AddColumn(conn, "sales_header", "Other_Charges", "DECIMAL(18,2) DEFAULT 0.00")
            ' Arabic fields for company and products
            AddColumn(conn, "company_info", "company_name_arabic", "VARCHAR(100) DEFAULT NULL")
            ' company_info is a single seeded row, so adding a column here sets that one row to
            ' the column's default.
            AddColumn(conn, "company_info", "address_arabic", "TEXT")
            AddColumn(conn, "products", "arabic_name", "VARCHAR(200) DEFAULT NULL")

            ' Expense table columns
            AddColumn(conn, "expenses", "cat_id", "INT DEFAULT 0")
            ' These calls give the expenses columns defaults (0, 'CASH', '') only when the column
            ' is missing; columns that already exist keep their original definition.
            AddColumn(conn, "expenses", "amount", "DECIMAL(10,2) DEFAULT 0")
            AddColumn(conn, "expenses", "payment_mode", "VARCHAR(50) DEFAULT 'CASH'")
            AddColumn(conn, "expenses", "description", "VARCHAR(255) DEFAULT ''")
            AddColumn(conn, "expenses", "user_id", "INT DEFAULT 0")

            ' Add Company logo column if missing
            AddColumn(conn, "company_info", "logo_data", "LONGBLOB")
            ' Add SMTP Email Configuration Columns
            AddColumn(conn, "company_info", "smtp_host", "VARCHAR(100) DEFAULT NULL")
            ' 587 is the standard SMTP submission port, and smtp_ssl defaults to 1 (on).
            AddColumn(conn, "company_info", "smtp_port", "INT DEFAULT 587")
            AddColumn(conn, "company_info", "smtp_user", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "company_info", "smtp_pass", "VARCHAR(100) DEFAULT NULL")
            AddColumn(conn, "company_info", "smtp_ssl", "TINYINT DEFAULT 1")
            AddColumn(conn, "company_info", "owner_emails", "TEXT DEFAULT NULL")
            ' Existing installations start with use_fifo_pricing set to 0 (off).
            AddColumn(conn, "company_info", "use_fifo_pricing", "TINYINT DEFAULT 0")

            ' FIFO: Add remaining qty and sale price to purchase_details
            AddColumn(conn, "purchase_details", "rem_qty", "DECIMAL(10,2) DEFAULT NULL")
            ' The back-fill UPDATEs that follow read and write rem_qty and sale_price, so these
            ' columns must be added first. Otherwise those statements would throw and abort the
            ' run, because ExecuteSQL does not catch errors.
            AddColumn(conn, "purchase_details", "sale_price", "DECIMAL(10,2) DEFAULT NULL")
            ' Rows that exist when expiry_date is added stay NULL; no back-fill sets it.
            AddColumn(conn, "purchase_details", "expiry_date", "DATE DEFAULT NULL")

            ' Initialize rem_qty for existing purchase records (set to original qty)
            ExecuteSQL(conn, "UPDATE purchase_details SET rem_qty = qty WHERE rem_qty IS NULL")
            ' Initialize sale_price for existing records from products
            ExecuteSQL(conn, "UPDATE purchase_details pd JOIN products p ON pd.prod_id = p.prod_id SET pd.sale_price = p.sale_price WHERE pd.sale_price IS NULL")

            ' Ensure columns are correct types
            AlterColumn(conn, "sales_details", "qty", "DECIMAL(10,3) NOT NULL")
            ' MODIFY COLUMN redefines the column from the type string alone. The qty change just
            ' above keeps three decimals, so 0.125 is stored as 0.125 rather than 0.13. These run
            ' on every full pass, even when the type already matches.
            AlterColumn(conn, "sales_details", "rate", "DECIMAL(10,2) NOT NULL")
            AlterColumn(conn, "sales_details", "total_amt", "DECIMAL(10,2) NOT NULL")
            AlterColumn(conn, "sales_header", "total_amount_excl_vat", "DECIMAL(10,2) DEFAULT 0.00")
            AlterColumn(conn, "sales_header", "total_vat_amount", "DECIMAL(10,2) DEFAULT 0.00")
            AlterColumn(conn, "sales_header", "grand_total", "DECIMAL(10,2) DEFAULT 0.00")
            ' Like every AlterColumn call, a failure here is swallowed, so it cannot stop the
            ' version stamp.
            AlterColumn(conn, "customer_ledger", "txn_type", "VARCHAR(50)")

            ' Missing columns causing "Unknown column" errors in some views
            AddColumn(conn, "supplier_ledger", "purchase_id", "INT DEFAULT 0")
            ' AddColumn checks before altering, so naming a column that already exists, as
            ' round_off does here, changes nothing.
            AddColumn(conn, "sales_header", "round_off", "DECIMAL(10,2) DEFAULT 0.00")

            ' Version Migration: Default 'CASH' instead of 'Cash'
            Try
                ' All four statements share one Try. The first failure skips the rest of the block
                ' but does not reach the outer Catch, so the version is still recorded.
                ExecuteSQL(conn, "ALTER TABLE sales_header MODIFY payment_type VARCHAR(50) DEFAULT 'CASH'")
                ExecuteSQL(conn, "ALTER TABLE purchase_header MODIFY payment_type VARCHAR(50) DEFAULT 'CASH'")
                ' This runs after the earlier AUTO_INCREMENT = 1000, so on an empty sales_header
                ' the first invoice_id becomes 1001. With existing rows, InnoDB keeps the counter
                ' above the highest id.
                ExecuteSQL(conn, "ALTER TABLE sales_header AUTO_INCREMENT = 1001")
                ' The rename touches row 1 only while it still carries the old name, so repeating
                ' it has no effect.
                ExecuteSQL(conn, "UPDATE customers SET name = 'Walking Customer' WHERE cust_id = 1 AND name = 'CASH CUSTOMER'")
            Catch ex As Exception
                ' Silent
            End Try

            ' Record the version at the end of successful builder sync
            Using cmd As New MySqlCommand("INSERT INTO system_db_version (version) VALUES (@v)", conn)
                ' The parameter carries this build's constant. The stamp is appended as a new row,
                ' not updated, which is why the check at the top reads MAX.
                cmd.Parameters.AddWithValue("@v", APP_DB_VERSION)
                ' Reached only when no ExecuteSQL call in the sequence threw. A failed run
                ' therefore leaves the old version in place, and the next call runs the whole
                ' build again.
                cmd.ExecuteNonQuery()
            End Using

            ' Shown only after a full build pass; the early-exit path returns silently.
            MsgBox("Database Structure Created & Updated Successfully!", MsgBoxStyle.Information)

        Catch ex As Exception
            ' Any error from Open, ExecuteSQL or the version insert lands here and ends the run
            ' without a stamp. Statements that had already executed stay applied.
            MsgBox("MySQL Upgrade Error: " & ex.Message, MsgBoxStyle.Critical, "Builder Debug")
        Finally
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Errors are not caught here. They propagate to CreateTables and end the run, unlike those in
    ''' AddColumn and AlterColumn.
    ''' </summary>
    Private Sub ExecuteSQL(ByVal conn As MySqlConnection, ByVal sql As String)
        Using cmd As New MySqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The table name is joined into the SQL text, and every call in this module passes a fixed
    ''' name. Any error returns 0, which the callers read as an empty table and therefore attempt
    ''' their seed insert.
    ''' </summary>
    Private Function GetCount(ByVal conn As MySqlConnection, ByVal tableName As String) As Integer
        Try
            ' COUNT(*) always returns exactly one row, so ExecuteScalar does not yield Nothing
            ' here.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM " & tableName, conn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Looks up the column in information_schema for the current database, DATABASE(), and issues
    ''' ALTER TABLE ... ADD COLUMN only when the lookup count is 0. Any error, including a missing
    ''' table, is swallowed.
    ''' </summary>
    Private Sub AddColumn(ByVal conn As MySqlConnection, ByVal tableName As String, ByVal columnName As String, ByVal columnDef As String)
        Try
            Dim sqlCheck As String = "SELECT COUNT(*) FROM information_schema.COLUMNS " &
            "WHERE TABLE_SCHEMA = DATABASE() " &
            "AND TABLE_NAME = @t AND COLUMN_NAME = @c"
            ' Table and column names are bound as parameters in the lookup, but they have to be
            ' joined into the ALTER text below, since identifiers cannot be parameters.
            Using cmd As New MySqlCommand(sqlCheck, conn)
                cmd.Parameters.AddWithValue("@t", tableName)
                cmd.Parameters.AddWithValue("@c", columnName)
                Dim count As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                ' For example, AddColumn(conn, "users", "can_edit_sales", "TINYINT(1) DEFAULT 0")
                ' finds a count of 0 on an older table and builds "ALTER TABLE users ADD COLUMN
                ' can_edit_sales TINYINT(1) DEFAULT 0". A count of 1 skips the ALTER.
                If count = 0 Then
                    Dim alterSql As String = String.Format("ALTER TABLE {0} ADD COLUMN {1} {2}", tableName, columnName, columnDef)
                    Using alterCmd As New MySqlCommand(alterSql, conn)
                        alterCmd.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch ex As Exception
            ' Silent
        End Try
    End Sub

    ''' <summary>
    ''' Issues MODIFY COLUMN with no existence check, so the ALTER runs on every call. When the
    ''' table or column is missing, MySQL's error is swallowed.
    ''' </summary>
    Private Sub AlterColumn(ByVal conn As MySqlConnection, ByVal tableName As String, ByVal columnName As String, ByVal columnDef As String)
        Try
            ' For example, ("sales_details", "qty", "DECIMAL(10,3)") builds "ALTER TABLE
            ' sales_details MODIFY COLUMN qty DECIMAL(10,3)".
            Dim alterSql As String = String.Format("ALTER TABLE {0} MODIFY COLUMN {1} {2}", tableName, columnName, columnDef)
            Using alterCmd As New MySqlCommand(alterSql, conn)
                alterCmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Silent
        End Try
    End Sub

End Module
