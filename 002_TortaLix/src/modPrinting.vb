Option Strict Off
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing

''' <summary>
''' Holds every piece of print state as module-level fields. Callers fill one group of fields first:
''' the Print* fields and PrintItems (through PreparePrintData or PrepareGuestBillPrintData), the
''' Rep_* totals, the KOT fields or the payment fields. They then call a print or save routine,
''' whose PrintPage handler reads those fields while the document prints. Because the fields are
''' shared, one job has to finish before the next one changes them.
''' </summary>
Module modPrinting


    ''' <summary>
    ''' Expense rows for the daily closing report. The page handler reads the cat_name, description
    ''' and amount columns and pages through the rows with m_DailyExpIndex. Nothing or an empty
    ''' table skips the expense breakdown altogether.
    ''' </summary>
    Public Rep_ExpTable As DataTable
    ''' <summary>
    ''' Invoice lines shared by every receipt layout. The prepare routines build it with the text
    ''' columns colName, colArabicName, colQty, colPrice, colTotal, colBarcode, colMark and colSNo.
    ''' The thermal, A4 and dot-matrix handlers parse the numeric columns back through GetSafeDec.
    ''' The thermal and dot-matrix handlers read it without a null check, so it must be set before
    ''' any receipt is printed or saved.
    ''' </summary>
    Public PrintItems As DataTable
    ''' <summary>
    ''' Date shown in the header of both closing-report layouts. It is formatted as dd-MMM-yyyy and
    ''' is not used to query anything here.
    ''' </summary>
    Public ReportDate As Date
    ''' <summary>
    ''' Sales totals for the closing reports. Net sales are derived at print time as Rep_Sales minus
    ''' Rep_Return. The credit, cash and card splits appear only on the Z report, where the cash and
    ''' card splits are also added into the day totals.
    ''' </summary>
    Public Rep_Sales, Rep_CreditSales, Rep_CashSales, Rep_CardSales As Decimal
    Public Rep_CountSales As Integer
    ''' <summary>
    ''' Customer receipt totals. On the Z report the cash and card receipts are added to the cash
    ''' and card sales to give the day's received totals.
    ''' </summary>
    Public Rep_Rec, Rep_CashRec, Rep_CardRec As Decimal
    Public Rep_CountRec As Integer
    ''' <summary>
    ''' Purchase totals. The daily report prints only Rep_Purch. The Z report lists the count and
    ''' the credit, cash and card splits, and adds the cash and card purchase payments to the day's
    ''' paid totals.
    ''' </summary>
    Public Rep_Purch, Rep_CredPurch, Rep_CashPurch, Rep_CardPurch As Decimal
    Public Rep_CountPurch As Integer
    ''' <summary>
    ''' Expense totals. Rep_Exp is the expense line on both reports, and its cash and card parts
    ''' join the Z report's paid totals.
    ''' </summary>
    Public Rep_Exp, Rep_CashExp, Rep_CardExp As Decimal
    Public Rep_CountExp As Integer
    ''' <summary>
    ''' Supplier payment totals, shown only on the Z report, where the cash and card parts join the
    ''' paid totals.
    ''' </summary>
    Public Rep_SupPay, Rep_CashSup, Rep_CardSup As Decimal
    Public Rep_CountSupPay As Integer
    ''' <summary>
    ''' Sales return totals. Only Rep_Return is printed, and it is subtracted from Rep_Sales to give
    ''' net sales: 1,000.00 of sales and 150.00 of returns print 850.00.
    ''' </summary>
    Public Rep_Return, Rep_CashReturn, Rep_CardReturn, Rep_CreditReturn As Decimal
    Public Rep_CountReturn As Integer
    ''' <summary>
    ''' Rep_Net is printed as the net cash figure exactly as supplied, with no arithmetic here.
    ''' Rep_Paid is the daily report's paid-to-supplier line.
    ''' </summary>
    Public Rep_Net, Rep_Paid As Decimal


    ' Helper: Check printer and Preview PDF, Print A4/Dot-Matrix
    Private Sub PrintOrPreview(pDoc As PrintDocument, printerName As String)
        ' The target printer is set only when a name is given. An empty name leaves the system
        ' default printer in place and skips the virtual-printer test, so the document goes
        ' straight to Print.
        If Not String.IsNullOrEmpty(printerName) Then
            pDoc.PrinterSettings.PrinterName = printerName
        End If

        ' NOTE: PDF printers (Microsoft Print to PDF, Foxit, CutePDF, etc.) often block 
        ' programmatic control because they save to a file. We must force Preview for them.
        If Not String.IsNullOrEmpty(printerName) Then
            ' Matching is done on the lower-cased name, so any capitalisation of the keywords
            ' counts. A printer named "Office PDF Writer" matches both pdf and writer and opens
            ' the preview instead of printing.
            Dim pUpper As String = printerName.ToLower()
            If pUpper.Contains("pdf") OrElse pUpper.Contains("xps") OrElse pUpper.Contains("writer") OrElse pUpper.Contains("virtual") Then
                ' Force Preview for File or Data based virtual printers
                Dim preview As New PrintPreviewDialog()
                ' The preview dialog renders the document through the same PrintPage handler, so
                ' any state the handler resets at its end is reset here too.
                preview.Document = pDoc
                preview.WindowState = FormWindowState.Maximized
                preview.TopMost = True ' Ensure it stands out
                preview.ShowDialog()
                ' Returning here keeps the document from also being sent with Print after the
                ' preview closes.
                Return
            End If
        End If

        ' For physical printers -> Send to Printer
        pDoc.Print()
    End Sub

    ''' <summary>
    ''' Prints a one-page test slip through PrintOrPreview, so a PDF or other virtual printer shows
    ''' it in the preview window. Any error, such as an unknown printer name, ends in a message box
    ''' instead of reaching the caller.
    ''' </summary>
    Public Sub PrintTestPage(printerName As String)
        Try
            Dim pDoc As New PrintDocument()
            AddHandler pDoc.PrintPage, AddressOf PrintPage_Test
            PrintOrPreview(pDoc, printerName)
        Catch ex As Exception
            MsgBox("Test Print Error: " & ex.Message, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a fixed test layout centred on x = 140, half of the 280-unit thermal width used
    ''' throughout this module. It reads the printer name back from the sender, so it must be raised
    ''' by a PrintDocument and not called with Nothing.
    ''' </summary>
    Private Sub PrintPage_Test(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        ' Turns off anti-aliasing so glyph edges are drawn as pure black pixels instead of grey
        ' shades.
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        Dim fontTitle As New Font("Arial", 16, FontStyle.Bold)
        Dim fontBody As New Font("Arial", 10, FontStyle.Regular)
        Dim sfCenter As New StringFormat()
        sfCenter.Alignment = StringAlignment.Center

        ' Each line moves y down by a fixed step (40, 30, 30, 50) sized to the font just drawn, so
        ' the closing rule lands 150 units below the first line.
        Dim startY As Integer = 50
        Dim centerX As Integer = 140 ' For 80mm paper

        g.DrawString("--- TEST PRINT ---", fontTitle, Brushes.Black, CSng(centerX), CSng(startY), sfCenter)
        startY += 40
        g.DrawString("Printer Name: " & CType(sender, PrintDocument).PrinterSettings.PrinterName, fontBody, Brushes.Black, CSng(centerX), CSng(startY), sfCenter)
        startY += 30
        g.DrawString("Date: " & Date.Now.ToString(), fontBody, Brushes.Black, CSng(centerX), CSng(startY), sfCenter)
        startY += 30
        g.DrawString("Status: WORKING OK", fontTitle, Brushes.Black, CSng(centerX), CSng(startY), sfCenter)
        startY += 50
        g.DrawString("------------------", fontBody, Brushes.Black, CSng(centerX), CSng(startY), sfCenter)

        e.HasMorePages = False
    End Sub


    ' --- PREVIEW MODULE VARIABLES ---
    Public PrintInvoiceNo As String = "", PrintDate As String = "", PrintCustomer As String = "", PrintCustAddress As String = "", PrintCustPhone As String = "", PrintCustTRN As String = ""
    ''' <summary>
    ''' Header and total values are all held as already-formatted strings. The thermal and
    ''' dot-matrix layouts print them as they are, and any total that needs arithmetic is parsed
    ''' back through GetSafeDec.
    ''' </summary>
    Public PrintTotal As String = "", PrintSubTotal As String = "", PrintVAT As String = "", PrintOldBalance As String = ""
    Public PrintRoundOff As String = "", PrintOtherCharges As String = "", PrintRemark As String = ""
    ''' <summary>
    ''' Switches every receipt layout to its credit-note or return title. It also makes
    ''' GetTrueCustomerBalances add the unpaid bill to the current balance, instead of subtracting
    ''' it, when working back to the previous balance.
    ''' </summary>
    Public IsReturnReceipt As Boolean = False
    ''' <summary>
    ''' While true, the thermal handler lifts its page limit so the whole receipt is drawn in one
    ''' call. SaveReceiptAsPNG raises it only around its own drawing call.
    ''' </summary>
    Public IsWhatsAppSharing As Boolean = False
    ''' <summary>
    ''' Printed as the Mode of Payment line on the thermal receipt when not empty. Guest bills set a
    ''' fixed pending text here.
    ''' </summary>
    Public PrintPaymentMode As String = ""

    ''' <summary>
    ''' Returns every shared receipt field to its blank state, including IsGuestBill and both mode
    ''' flags, so a new prepare starts without values from the previous bill. PrintItems keeps its
    ''' table object but loses its rows; the prepare routines then assign a freshly built table.
    ''' </summary>
    Public Sub ResetPrintingVariables()
        IsGuestBill = False ' Reset
        PrintInvoiceNo = "" : PrintDate = "" : PrintCustomer = "" : PrintCustAddress = ""
        PrintCustPhone = "" : PrintCustTRN = "" : PrintTotal = "" : PrintSubTotal = ""
        PrintVAT = "" : PrintOldBalance = "" : PrintRoundOff = "" : PrintOtherCharges = "" : PrintRemark = ""
        IsReturnReceipt = False
        IsWhatsAppSharing = False
        PrintPaymentMode = ""
        ' The Nothing check lets the first reset, before any table exists, pass without error.
        If Not PrintItems Is Nothing Then PrintItems.Clear()
    End Sub

    ''' <summary>
    ''' Marks a running restaurant bill printed before payment. The thermal layout uses it to add
    ''' the two unpaid banners and the guest-copy title. Only PrepareGuestBillPrintData sets it, and
    ''' every reset clears it.
    ''' </summary>
    Public IsGuestBill As Boolean = False

    ''' <summary>
    ''' Loads a restaurant order from restaurant_kot_master and its detail lines into the shared
    ''' print fields, in the same shape PreparePrintData produces for a sales invoice, so
    ''' PrintReceipt and SaveReceiptAsPNG can print it unchanged. A missing order leaves the header
    ''' fields blank but still installs an empty item table.
    ''' </summary>
    Public Sub PrepareGuestBillPrintData(kotID As Integer)
        Try
            ResetPrintingVariables()
            ' Must come after the reset, because the reset clears this flag.
            IsGuestBill = True

            ' Exit Sub inside the Try still runs the Finally block, so DisconnectDB is called even
            ' when the connection could not be opened.
            If ConnectDB() = False Then Exit Sub

            ' 1. Get Header Data from restaurant_kot_master
            ' We join with customers to get the correct name and balance
            Dim strHead As String = "SELECT h.*, IFNULL(c.name, 'Walking Customer') as cname, " &
                                   "IFNULL(c.address, '') as cadd, IFNULL(c.phone, '') as cph, " &
                                   "IFNULL(c.trn, '') as ctrn, IFNULL(c.current_balance, 0) as cbal " &
                                   "FROM restaurant_kot_master h " &
                                   "LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                                   "WHERE h.kot_id = " & kotID

            ' The header reader is disposed before the item query runs, because the same dbConn
            ' serves only one open reader at a time.
            Using reader As MySqlDataReader = New MySqlCommand(strHead, dbConn).ExecuteReader()
                If reader.Read() Then
                    PrintInvoiceNo = reader("kot_no").ToString()
                    PrintDate = Convert.ToDateTime(reader("order_date")).ToString("dd-MM-yyyy HH:mm")
                    PrintCustomer = reader("cname").ToString()
                    PrintCustAddress = reader("cadd").ToString()
                    PrintCustPhone = reader("cph").ToString()
                    PrintCustTRN = reader("ctrn").ToString()

                    PrintTotal = Convert.ToDecimal(reader("grand_total")).ToString("N2")
                    ' The stored order total includes VAT, so the sub total is derived by
                    ' subtraction: a grand_total of 105.00 with a vat_amt of 5.00 prints a sub
                    ' total of 100.00.
                    Dim decTot As Decimal = Convert.ToDecimal(reader("grand_total"))
                    Dim decVat As Decimal = Convert.ToDecimal(reader("vat_amt"))
                    PrintSubTotal = (decTot - decVat).ToString("N2")
                    PrintVAT = decVat.ToString("N2")

                    ' Orders carry no round-off or remark here. The payment mode is fixed text
                    ' because the bill is not yet paid.
                    PrintRoundOff = "0.00"
                    PrintRemark = ""
                    ' The old balance is the customer's current balance. The IFNULL in the query
                    ' turns an order without a customer row into 0.00.
                    PrintOldBalance = Format(reader("cbal"), "0.00")
                    PrintPaymentMode = "PENDING / COUNTER"
                End If
            End Using

            ' 2. Get Items from restaurant_kot_details
            Dim items As New DataTable
            ' Columns are added without a type, so they are string columns and every value,
            ' including qty, rate and amount, is stored as text. The layouts parse them back with
            ' GetSafeDec.
            items.Columns.Add("colName")
            items.Columns.Add("colArabicName")
            items.Columns.Add("colQty")
            items.Columns.Add("colPrice")
            items.Columns.Add("colTotal")
            items.Columns.Add("colBarcode")
            items.Columns.Add("colMark")
            items.Columns.Add("colSNo")

            ' Join with products to get current names and barcodes
            Dim strDet As String = "SELECT d.*, p.item_name as pName, p.arabic_name as pArName, p.barcode as pBarcode, pv.variant_name " &
                                   "FROM restaurant_kot_details d " &
                                   "LEFT JOIN products p ON d.prod_id = p.prod_id " &
                                   "LEFT JOIN product_variants pv ON d.variant_id = pv.variant_id " &
                                   "WHERE d.kot_id = " & kotID

            ' Product columns come through a LEFT JOIN, so a detail whose product row is missing
            ' still prints, labelled Unknown Item with no Arabic name or barcode.
            Using reader As MySqlDataReader = New MySqlCommand(strDet, dbConn).ExecuteReader()
                Dim sno As Integer = 1
                While reader.Read()
                    Dim arName As String = If(IsDBNull(reader("pArName")), "", reader("pArName").ToString())
                    Dim barcode As String = If(IsDBNull(reader("pBarcode")), "", reader("pBarcode").ToString())
                    Dim rName As String = If(IsDBNull(reader("pName")), "Unknown Item", reader("pName").ToString())
                    Dim varName As String = If(IsDBNull(reader("variant_name")), "", reader("variant_name").ToString())
                    ' The variant is appended in brackets: an item Burger with variant Large
                    ' becomes "Burger (Large)", and colName then carries the whole label.
                    If varName <> "" Then rName = rName & " (" & varName & ")"

                    ' Only a note of exactly [MARKED] sets colMark to YES, which the receipt
                    ' layouts draw as an underline and a circled quantity. Any other note text is
                    ' dropped from the bill.
                    Dim mark As String = If(Not IsDBNull(reader("note")) AndAlso reader("note").ToString() = "[MARKED]", "YES", "NO")

                    ' sno numbers the lines from 1 in reader order. The query has no ORDER BY, so
                    ' that order is whatever the server returns.
                    items.Rows.Add(rName, arName, reader("qty"), reader("rate"), reader("amount"), barcode, mark, sno)
                    sno += 1
                End While
            End Using

            ' The table is installed only after every row is read. If a query throws, PrintItems
            ' keeps the empty table left by the reset.
            PrintItems = items

        Catch ex As Exception
            ' Errors are shown and swallowed, so the caller cannot tell whether the data loaded
            ' completely.
            MsgBox("Error preparing guest bill data: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ' --- PREVIEW & PRINT MODULE ---
    Public Sub PreparePrintData(invID As Integer)
        ' Fills the shared print fields for one sales invoice from sales_header, the customer row
        ' and sales_details. Call it before PrintReceipt, PrintReturnReceipt or the save routines,
        ' which only read these fields. IsGuestBill stays false through the reset, so the standard
        ' invoice titles are used.
        Try
            ResetPrintingVariables()


            If ConnectDB() = False Then Throw New Exception("Could not connect to the database.")

            ' 1. Get Header Data
            Dim strHead As String = "SELECT h.*, IFNULL(c.name, 'Walking Customer') as cname, " &
                                   "IFNULL(c.address, '') as cadd, IFNULL(c.phone, '') as cph, " &
                                   "IFNULL(c.trn, '') as ctrn, IFNULL(c.current_balance, 0) as cbal " &
                                   "FROM sales_header h " &
                                   "LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                                   "WHERE h.invoice_id = " & invID

            ' With no matching invoice the header fields stay blank from the reset, and the item
            ' query below returns no rows, so the layouts print a bill with no lines.
            Using reader As MySqlDataReader = New MySqlCommand(strHead, dbConn).ExecuteReader()
                If reader.Read() Then
                    PrintInvoiceNo = reader("invoice_no").ToString()
                    PrintDate = Convert.ToDateTime(reader("invoice_date")).ToString("dd-MM-yyyy HH:mm")
                    PrintCustomer = reader("cname").ToString()
                    PrintCustAddress = reader("cadd").ToString()
                    PrintCustPhone = reader("cph").ToString()
                    PrintCustTRN = reader("ctrn").ToString()

                    PrintTotal = Convert.ToDecimal(reader("grand_total")).ToString("N2")
                    Dim decTot As Decimal = Convert.ToDecimal(reader("grand_total"))
                    ' Same derivation as the guest bill, but from total_vat_amount: the stored
                    ' grand total includes VAT, and the sub total is the difference.
                    Dim decVat As Decimal = Convert.ToDecimal(reader("total_vat_amount"))
                    PrintSubTotal = (decTot - decVat).ToString("N2")
                    PrintVAT = decVat.ToString("N2")

                    ' A NULL round_off becomes 0.00 and a NULL remark becomes an empty string. The
                    ' thermal layout hides a round-off of exactly 0.00 and an empty remark.
                    PrintRoundOff = If(IsDBNull(reader("round_off")), "0.00", Convert.ToDecimal(reader("round_off")).ToString("N2"))
                    PrintRemark = If(IsDBNull(reader("remarks")), "", reader("remarks").ToString())
                    ' Format with "0.00" adds no thousands separator, unlike the N2 strings above.
                    PrintOldBalance = Format(reader("cbal"), "0.00")
                    PrintPaymentMode = reader("payment_type").ToString()
                End If
            End Using

            ' 2. Get Items
            Dim items As New DataTable
            items.Columns.Add("colName")
            items.Columns.Add("colArabicName")
            items.Columns.Add("colQty")
            items.Columns.Add("colPrice")
            items.Columns.Add("colTotal")
            items.Columns.Add("colBarcode")
            items.Columns.Add("colMark")
            items.Columns.Add("colSNo")

            ' Arabic name and barcode come from the products table.
            Dim strDet As String = "SELECT d.*, p.item_name as pName, p.arabic_name as pArName, p.barcode as pBarcode " &
                                   "FROM sales_details d " &
                                   "LEFT JOIN products p ON d.prod_id = p.prod_id " &
                                   "WHERE d.invoice_id = " & invID

            ' Unlike the guest bill, no variant name is joined in; the product name alone becomes
            ' colName.
            Using reader As MySqlDataReader = New MySqlCommand(strDet, dbConn).ExecuteReader()
                Dim sno As Integer = 1
                While reader.Read()
                    Dim arName As String = If(IsDBNull(reader("pArName")), "", reader("pArName").ToString())
                    Dim barcode As String = If(IsDBNull(reader("pBarcode")), "", reader("pBarcode").ToString())
                    Dim pName As String = If(IsDBNull(reader("pName")), "Unknown Item", reader("pName").ToString())
                    ' Same marking rule as the guest bill: only the exact note [MARKED] sets YES.
                    Dim mark As String = If(Not IsDBNull(reader("note")) AndAlso reader("note").ToString() = "[MARKED]", "YES", "NO")

                    ' The line total comes from total_amt. The layouts treat it as VAT-inclusive
                    ' when they split out per-line VAT.
                    items.Rows.Add(pName, arName, reader("qty"), reader("rate"), reader("total_amt"), barcode, mark, sno)
                    sno += 1
                End While
            End Using
            PrintItems = items

        Catch ex As Exception
            Throw New Exception("Error preparing print data: " & ex.Message, ex)
        Finally
            DisconnectDB()
        End Try
    End Sub


    ''' <summary>
    ''' Prints the prepared invoice on UserPrinter, or on the default printer when that is blank.
    ''' UserPaperType chooses the layout: A4, DotMatrix, or thermal for any other value. This
    ''' routine calls Print directly rather than PrintOrPreview, so virtual printers get no forced
    ''' preview here.
    ''' </summary>
    Public Sub PrintReceipt()
        Try

            ' The thermal handler resumes from this index across pages. Resetting it first stops a
            ' job that ended partway from making the next receipt start mid-list.
            m_ThermalItemIndex = 0 ' Reset for new print job
            ' Ensure settings are fresh
            LoadGlobalCompanySettings()

            ' Assuming PrintItems is already populated via PreparePrintData

            Dim pDoc As New PrintDocument()

            ' If printer not set, use default
            If UserPrinter <> "" Then pDoc.PrinterSettings.PrinterName = UserPrinter

            ' Route based on size
            If UserPaperType = "A4" Then
                AddHandler pDoc.PrintPage, AddressOf PrintPage_A4
            ElseIf UserPaperType = "DotMatrix" Then
                AddHandler pDoc.PrintPage, AddressOf PrintPage_DotMatrix
            Else
                AddHandler pDoc.PrintPage, AddressOf PrintPage_Thermal
            End If

            ' Print is synchronous: the chosen handler runs for every page before it returns. That
            ' is what lets PrintReturnReceipt clear its flag right after this call.
            pDoc.Print()

        Catch ex As Exception
            ' A failure is reported and swallowed. No shared field is restored.
            MsgBox("Printing Error: " & ex.Message, vbCritical)
        End Try
    End Sub

    ' OPEN DRAWER
    Public Sub OpenDrawer()
        Try
            ' No command is sent to the printer; only a notification is shown.
            Alert("Cash Drawer Release Signal Sent", "")
        Catch ex As Exception
            MsgBox("Drawer Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the prepared data as a credit note by raising IsReturnReceipt for the duration of
    ''' PrintReceipt. PrintReceipt catches its own errors, so the flag is lowered again even when
    ''' printing fails.
    ''' </summary>
    Public Sub PrintReturnReceipt()
        ' Wrapper to access Private PrintPage_Thermal
        IsReturnReceipt = True
        PrintReceipt()
        IsReturnReceipt = False
    End Sub

    ' --- KOT PRINTING MODULE ---
    Public KOT_Items As DataTable
    ''' <summary>
    ''' Shared state for the kitchen ticket drawn by PrintPage_KOT_Thermal. PrintKOT_Job overwrites
    ''' it once per kitchen, just before printing that kitchen's ticket.
    ''' </summary>
    Public KOT_TableName As String = "", KOT_Type As String = "", KOT_KitchenName As String = ""

    ''' <summary>
    ''' Splits an order's lines by kitchen and prints one ticket per kitchen on that kitchen's
    ''' printer. The items table must have a kitchen_id column plus colName and colQty; colVariant,
    ''' colNote and colArabicName are used when present. Lines with a null or non-positive
    ''' kitchen_id never reach any ticket.
    ''' </summary>
    Public Sub PrintKOT_Job(items As DataTable, tableName As String, saleType As String, invoiceNo As String)
        Try
            ' Group items by Kitchen ID
            Dim kitchenIDs As New List(Of Integer)
            ' Kitchen IDs are collected in first-seen order without duplicates. Rows with kitchens
            ' 2, 0, 3, 2 give the list {2, 3}, so kitchen 2's ticket prints first.
            For Each row As DataRow In items.Rows
                Dim kID As Integer = If(IsDBNull(row("kitchen_id")), 0, Convert.ToInt32(row("kitchen_id")))
                If kID > 0 AndAlso Not kitchenIDs.Contains(kID) Then kitchenIDs.Add(kID)
            Next

            ' Nothing is printed when no line has a kitchen. This returns before any connection is
            ' opened, and the Finally still calls DisconnectDB.
            If kitchenIDs.Count = 0 Then Exit Sub

            LoadGlobalCompanySettings()

            For Each kID As Integer In kitchenIDs
                Dim kName As String = ""
                Dim printerName As String = ""

                ' ConnectDB is called for every kitchen. If it fails, printerName stays empty and
                ' that kitchen is skipped without a message.
                If ConnectDB() Then
                    Using reader As MySqlDataReader = New MySqlCommand("SELECT location_name, printer_name FROM kitchen_locations WHERE kitchen_id=" & kID, dbConn).ExecuteReader()
                        If reader.Read() Then
                            kName = reader(0).ToString()
                            printerName = reader(1).ToString()
                        End If
                    End Using
                End If

                ' A kitchen without a kitchen_locations row, or with a blank printer_name, gets no
                ' ticket.
                If printerName <> "" Then
                    KOT_KitchenName = kName
                    KOT_TableName = tableName
                    KOT_Type = saleType
                    ' This writes the same invoice-number field the receipt layouts print, so
                    ' receipt data must be prepared again after a KOT job.
                    PrintInvoiceNo = invoiceNo
                    ' Clone copies only the column layout, and ImportRow then copies in this
                    ' kitchen's rows, so KOT_Items holds only the lines whose kitchen_id equals
                    ' kID.
                    KOT_Items = items.Clone()
                    For Each row As DataRow In items.Rows
                        If Not IsDBNull(row("kitchen_id")) AndAlso Convert.ToInt32(row("kitchen_id")) = kID Then
                            KOT_Items.ImportRow(row)
                        End If
                    Next

                    Dim pDoc As New PrintDocument()
                    AddHandler pDoc.PrintPage, AddressOf PrintPage_KOT_Thermal
                    ' PrintOrPreview sends the ticket, or opens a preview for a virtual printer.
                    ' The handler reads the KOT fields set just above, so they must not change
                    ' until it returns.
                    PrintOrPreview(pDoc, printerName)
                End If
            Next
        Catch ex As Exception
            ' An error ends the loop, so kitchens later in the list get no ticket.
            MsgBox("KOT Print Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Draws one kitchen ticket on a single page from the KOT fields. The header carries the
    ''' kitchen, the table or order type, the invoice number and the print time. The lines follow
    ''' with their quantities, variants, Arabic names and notes.
    ''' </summary>
    Private Sub PrintPage_KOT_Thermal(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit

        ' Fonts scaled for 80mm printer optimization
        Dim fBase As New Font("Arial", 12, FontStyle.Bold)
        Dim fBig As New Font("Arial", 14, FontStyle.Bold)
        Dim fHuge As New Font("Arial", 22, FontStyle.Bold)
        Dim fSmall As New Font("Arial", 11, FontStyle.Bold)

        Dim sfCenter As New StringFormat()
        sfCenter.Alignment = StringAlignment.Center

        Dim y As Integer = 10
        Dim centerX As Integer = 140

        ' HEADER
        g.DrawString("*** " & KOT_KitchenName.ToUpper() & " ***", fBase, Brushes.Black, CSng(centerX), CSng(y), sfCenter)
        y += 25
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 10

        ' TABLE & TYPE
        If KOT_Type.ToUpper() = "DINE-IN" Then
            ' Only an order type of DINE-IN, in any letter case, prints the table name. Every
            ' other type prints the type itself in the large font.
            g.DrawString("TABLE: " & KOT_TableName, fHuge, Brushes.Black, CSng(centerX), CSng(y), sfCenter)
            y += 35
        Else
            g.DrawString(KOT_Type.ToUpper(), fHuge, Brushes.Black, CSng(centerX), CSng(y), sfCenter)
            y += 35
        End If

        ' INVOICE & TIME
        g.DrawString("Inv: " & PrintInvoiceNo, fSmall, Brushes.Black, 5, y)
        ' The time shown is the moment the ticket prints, not the order time.
        Dim timeStr As String = Date.Now.ToString("HH:mm")
        g.DrawString("Time: " & timeStr, fSmall, Brushes.Black, 275, CSng(y), New StringFormat With {.Alignment = StringAlignment.Far})
        y += 25
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 10

        ' ITEMS
        For Each row As DataRow In KOT_Items.Rows
            Dim name As String = row("colName").ToString()
            ' colVariant and colNote are optional. Without the column, the text is blank instead
            ' of raising an error.
            Dim vName As String = If(KOT_Items.Columns.Contains("colVariant"), row("colVariant").ToString(), "")
            ' The quantity is parsed from colQty and shown with up to three decimals and no
            ' trailing zeros: 2 prints as "2" and 1.5 as "1.5". A non-numeric colQty throws here.
            Dim qty As String = Convert.ToDecimal(row("colQty")).ToString("0.###")
            Dim remark As String = If(KOT_Items.Columns.Contains("colNote"), row("colNote").ToString(), "")

            Dim itemStr As String = qty & " x " & name
            If vName <> "" Then itemStr += " (" & vName & ")"

            ' The item line wraps within 270 units, and y advances by the measured height, so long
            ' names push later lines down instead of overlapping them.
            Dim mSize As SizeF = g.MeasureString(itemStr, fBig, 270)
            g.DrawString(itemStr, fBig, Brushes.Black, New RectangleF(5, y, 270, mSize.Height))
            y += CInt(mSize.Height) + 2

            ' Arabic Name for Thermal (if column exists)
            If KOT_Items.Columns.Contains("colArabicName") AndAlso Not IsDBNull(row("colArabicName")) Then
                Dim arName As String = row("colArabicName").ToString()
                If arName <> "" Then
                    g.DrawString(arName, fSmall, Brushes.Black, New RectangleF(5, y, 270, 20), New StringFormat With {.Alignment = StringAlignment.Near})
                    y += 20
                End If
            End If

            ' Extra Remarks / Notes
            If remark <> "" Then
                ' Notes are indented to x = 15 and fixed to one 20-unit line, so longer notes are
                ' clipped to that rectangle.
                g.DrawString(">> NOTE: " & remark, fSmall, Brushes.Gray, New RectangleF(15, y, 260, 20))
                y += 20
            End If

            y += 8
            g.DrawLine(Pens.Gray, 20, y, 260, y)
            y += 8
        Next

        y += 20
        g.DrawString("----------------------------", fBase, Brushes.Black, CSng(centerX), CSng(y), sfCenter)

        e.HasMorePages = False
    End Sub


    ' --- GLOBAL PRINT HELPERS ---
    Private m_ThermalItemIndex As Integer = 0

    ' --- HELPER FOR FILE SAVING ---
    ' We reuse PrintPage_Thermal but for a dynamic height image.
    Public Sub SaveReceiptAsPNG(filePath As String)
        ' Renders the prepared thermal receipt onto a bitmap instead of a printer, saves it as PNG
        ' when a path is given, and copies it to the clipboard. The height comes from
        ' CalculateThermalHeight, measured on a screen Graphics, plus a margin. PrintPage_Thermal
        ' then draws the whole receipt in one call, because IsWhatsAppSharing lifts its page
        ' limit.
        Try
            LoadGlobalCompanySettings()

            ' Calculate height by doing a dry-run measurement
            Dim totalHeight As Integer = 500 ' Default min
            ' Graphics.FromHwnd(IntPtr.Zero) gives a desktop Graphics, used only to measure text
            ' before the bitmap exists.
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                totalHeight = CalculateThermalHeight(g)
            End Using

            ' The padding absorbs any gap between the estimate and the real layout: an estimate of
            ' 620 gives a 770-pixel bitmap. Content drawn below the bitmap is lost.
            Dim finalHeight As Integer = totalHeight + 150

            ' Same width as used for thermal printing
            Dim totalWidth As Integer = 300

            ' The 300-pixel width leaves 20 pixels to the right of the 280-unit thermal layout.
            Using bmp As New Bitmap(totalWidth, finalHeight)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit

                    ' Create PrintPageEventArgs manually
                    Dim bounds As New Rectangle(0, 0, totalWidth, finalHeight)
                    Dim pageBounds As New Rectangle(0, 0, totalWidth, finalHeight)
                    ' The handler only uses the event's Graphics and HasMorePages, so a hand-built
                    ' event with default page settings is enough to drive it outside a print job.
                    Dim ev As New PrintPageEventArgs(g, bounds, pageBounds, New PageSettings())

                    ' CALL THE ACTUAL DRAWING ROUTINE
                    Try
                        IsWhatsAppSharing = True ' Enable "Clean" mode for sharing
                        m_ThermalItemIndex = 0
                        ' Drawing starts at m_ThermalItemIndex, which PrintPage_Thermal sets back
                        ' to zero when it completes, so the index must be zero before this call.
                        PrintPage_Thermal(Nothing, ev)
                    Finally
                        ' The Finally restores the flag even if drawing throws, so a later paper
                        ' print keeps its page limit.
                        IsWhatsAppSharing = False
                    End Try
                End Using

                ' An empty path skips the file, and only the clipboard copy is made.
                If filePath <> "" Then
                    bmp.Save(filePath, System.Drawing.Imaging.ImageFormat.Png)
                End If

                ' ALSO COPY TO CLIPBOARD FOR CONVENIENCE
                Try
                    ' Clipboard access needs an STA thread. Failures here are ignored, so the
                    ' saved file still counts as success.
                    Clipboard.SetImage(bmp)
                Catch clipEx As Exception
                    ' Ignore clipboard errors (e.g. if in background thread)
                End Try
            End Using

        Catch ex As Exception
            MsgBox("Error generating bill image: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Public Sub SaveReceiptAsA4_PNG(filePath As String)
        ' Renders the prepared invoice with PrintPage_A4 onto a bitmap, saves it to filePath as
        ' PNG and copies it to the clipboard. The path is not checked, so an empty one fails in
        ' Save and ends in the error message.
        Try
            LoadGlobalCompanySettings()
            ' A4 Standard: 8.27 x 11.69 inches. At 100 DPI, that's 827 x 1169.
            Dim width As Integer = 827
            Dim height As Integer = 1169

            ' Extend the height when there are many items
            If PrintItems.Rows.Count > 30 Then
                ' Each line beyond 30 adds 20 pixels: 45 lines give 1169 + 15 × 20 = 1469.
                ' PrintItems must be set, or the check above throws into the error message.
                height += (PrintItems.Rows.Count - 30) * 20
            End If

            Using bmp As New Bitmap(width, height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit

                    Dim bounds As New Rectangle(0, 0, width, height)
                    Dim pageBounds As New Rectangle(0, 0, width, height)
                    Dim ev As New PrintPageEventArgs(g, bounds, pageBounds, New PageSettings())
                    ' The A4 handler has no page limit, so one call draws everything that fits the
                    ' bitmap.
                    PrintPage_A4(Nothing, ev)
                End Using

                bmp.Save(filePath, System.Drawing.Imaging.ImageFormat.Png)

                Try
                    Clipboard.SetImage(bmp)
                Catch
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Error generating A4 bill image: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    Public Sub SavePaymentReceiptAsA4_PNG(receiptNo As String, custName As String, amount As String, pDate As Date, pMode As String, remarks As String)
        ' Draws an A4-width payment slip onto an 827 by 800 bitmap, then saves it as a Payment
        ' file under a per-customer folder and copies it to the clipboard. The customer's address,
        ' phone and TRN come from the shared Print fields, not from the parameters, so they show
        ' whatever the last prepare or reset left there.
        Try
            LoadGlobalCompanySettings()
            Dim width As Integer = 827
            Dim height As Integer = 800 ' Smaller height for payment slip

            Dim bmp As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit

                Dim fontTitle As New Font("Segoe UI", 16, FontStyle.Bold)
                Dim fontBold As New Font("Segoe UI", 12, FontStyle.Bold)
                Dim fontReg As New Font("Segoe UI", 12, FontStyle.Regular)
                Dim penLine As New Pen(Color.LightGray, 1)

                ' marginR of 777 leaves a 50-pixel right margin on the 827-pixel width, giving
                ' contentW = 727 for the wrapped header lines.
                Dim marginX As Integer = 50
                Dim marginR As Integer = 777
                Dim startY As Integer = 50

                Dim sfRight As New StringFormat With {.Alignment = StringAlignment.Far}
                Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}
                Dim contentW As Integer = marginR - marginX

                ' 1. HEADER (Company Name/Address)
                Dim cName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "DEMO RETAIL STORE", GlobalCompanyName)
                Dim sizeName As SizeF = g.MeasureString(cName, fontTitle, contentW)
                g.DrawString(cName, fontTitle, Brushes.Black, New RectangleF(marginX, startY, contentW, sizeName.Height))
                startY += CInt(sizeName.Height) + 5

                ' The binary If keeps GlobalAddress whenever it is not Nothing, so an empty
                ' address prints as blank; only Nothing falls back to the default text.
                Dim cAddr As String = If(GlobalAddress, "Dubai, UAE")
                Dim sizeAddr As SizeF = g.MeasureString(cAddr, fontReg, contentW)
                g.DrawString(cAddr, fontReg, Brushes.Gray, New RectangleF(marginX, startY, contentW, sizeAddr.Height))
                startY += CInt(sizeAddr.Height) + 5

                ' Arabic Address
                If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
                    Dim sizeAddrAr As SizeF = g.MeasureString(GlobalAddressArabic, fontReg, contentW)
                    g.DrawString(GlobalAddressArabic, fontReg, Brushes.Gray, New RectangleF(marginX, startY, contentW, sizeAddrAr.Height))
                    startY += CInt(sizeAddrAr.Height) + 5
                End If

                If GlobalTRN <> "" Then
                    g.DrawString("TRN: " & GlobalTRN, fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                    startY += 25
                End If

                ' Divider
                g.DrawLine(penLine, marginX, startY, marginR, startY)
                startY += 20

                ' 2. TITLE
                Dim titleArr As New SolidBrush(Color.MediumPurple)
                ' The title is centred on marginX + contentW / 2 = 50 + 363.5 = 413.5.
                g.DrawString("PAYMENT RECEIPT", New Font("Segoe UI", 20, FontStyle.Bold), titleArr, CSng(marginX + contentW / 2), CSng(startY), sfCenter)
                startY += 50

                ' 3. DETAILS
                g.DrawString("Receipt No:", fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                ' On every detail row, the value starts 150 pixels to the right of the label
                ' column.
                g.DrawString(receiptNo, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                startY += 35

                g.DrawString("Date:", fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                g.DrawString(pDate.ToString("dd MMM yyyy"), fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                startY += 35

                g.DrawString("Customer:", fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                g.DrawString(custName, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                startY += 25

                ' Full Customer Details
                If PrintCustAddress <> "" Then
                    ' Address, phone and TRN lines sit under the customer name at the value
                    ' column, and each adds 25 pixels of height only when it is not empty.
                    g.DrawString(PrintCustAddress, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                    startY += 25
                End If
                If PrintCustPhone <> "" Then
                    g.DrawString("Mobile: " & PrintCustPhone, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                    startY += 25
                End If
                If PrintCustTRN <> "" Then
                    g.DrawString("TRN: " & PrintCustTRN, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                    startY += 25
                End If

                startY += 10
                g.DrawString("Payment Mode:", fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                g.DrawString(pMode, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                startY += 35

                If remarks <> "" Then
                    g.DrawString("Remarks:", fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                    g.DrawString(remarks, fontReg, Brushes.Black, CSng(marginX + 150), CSng(startY))
                    startY += 35
                End If

                ' 4. AMOUNT BOX
                startY += 20
                g.DrawLine(penLine, marginX, startY, marginR, startY)
                startY += 30

                ' The amount band reuses the purple title brush as a filled 60-pixel bar, with
                ' white text drawn on it.
                g.FillRectangle(titleArr, marginX, startY, marginR - marginX, 60)
                g.DrawString("AMOUNT RECEIVED", fontTitle, Brushes.White, CSng(marginX + 20), CSng(startY + 15))

                ' The amount arrives as text, is parsed with GetSafeDec and is reformatted with N2
                ' for both the band and the words line.
                g.DrawString("AED " & GetSafeDec(amount).ToString("N2"), New Font("Segoe UI", 20, FontStyle.Bold), Brushes.White, CSng(marginR - 20), CSng(startY + 10), sfRight)
                startY += 90

                ' 5. WORDS
                Dim amtVal As Decimal = GetSafeDec(amount)
                g.DrawString("Amount in Words:", fontBold, Brushes.Black, CSng(marginX), CSng(startY))
                ' NumberToWords supplies the closing "Only": 250.5 reads "UAE Dirhams Two Hundred
                ' Fifty and Fifty Fils Only (AED 250.50)".
                g.DrawString("UAE Dirhams " & NumberToWords(amtVal) & " (AED " & amtVal.ToString("N2") & ")", fontReg, Brushes.Gray, CSng(marginX + 150), CSng(startY))
                startY += 80

                g.DrawLine(penLine, marginX, startY, marginR, startY)
                startY += 20
                g.DrawString("Authorized Signatory", fontReg, Brushes.Black, CSng(marginR), CSng(startY), sfRight)
                g.DrawString(If(GlobalFooter = "", "Thank You!", GlobalFooter), fontReg, Brushes.Gray, CSng(marginX), CSng(startY))

            End Using

            ' SAVE A4 PAYMENT RECEIPT
            Dim safeCName As String = System.Text.RegularExpressions.Regex.Replace(custName, "[\\/:*?""<>|]", "").Trim()
            ' Characters that Windows forbids in folder names are stripped from the customer name
            ' first, so "A/B Traders" becomes the folder "AB Traders". A blank BillSaveFolder
            ' setting falls back to the fixed default folder.
            Dim baseFolder As String = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)
            ' TrimEnd removes any trailing backslash, so exactly one separator joins the base
            ' folder and the customer folder.
            Dim customerFolder As String = baseFolder.TrimEnd("\"c) & "\" & safeCName
            ' CreateDirectory also creates any missing parent folders along the path.
            If Not System.IO.Directory.Exists(customerFolder) Then System.IO.Directory.CreateDirectory(customerFolder)

            ' The RCP- prefix is swapped for Payment_, so receipt RCP-0042 is saved as
            ' Payment_0042.png. Numbers without that prefix keep their own text.
            Dim finalPath As String = customerFolder & "\" & receiptNo.Replace("RCP-", "Payment_") & ".png"

            bmp.Save(finalPath, System.Drawing.Imaging.ImageFormat.Png)

            Try
                Clipboard.SetImage(bmp)
            Catch
            End Try
        Catch ex As Exception
            MsgBox("Error generating Payment A4 image: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the 80 mm receipt from the shared Print fields and PrintItems, paging through the
    ''' items with m_ThermalItemIndex. The header is drawn only while the index is 0. Item rows then
    ''' continue from the index until y passes the page limit; HasMorePages asks for another page,
    ''' and the next call resumes at the saved index. Totals, balances and the barcode follow the
    ''' last item, after which the index returns to 0.
    ''' </summary>
    Private Sub PrintPage_Thermal(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit ' Solid black text for POS
        g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality

        ' --- SETUP ---
        Dim pFontNormal As New Font("Arial", 11, FontStyle.Bold)
        Dim pFontBold As New Font("Arial", 13, FontStyle.Bold)
        Dim pFontSmall As New Font("Arial", 9, FontStyle.Bold)
        Dim pFontTiny As New Font("Arial", 8, FontStyle.Bold)
        Dim pFontHeaderMd As New Font("Arial", 9, FontStyle.Bold)
        Dim pFontHeaderLg As New Font("Arial", 16, FontStyle.Bold) ' Large font for the final total

        Dim y As Integer = 10
        Dim centerX As Integer = 140
        Dim sfCenter As New StringFormat() : sfCenter.Alignment = StringAlignment.Center
        Dim sfRight As New StringFormat() : sfRight.Alignment = StringAlignment.Far

        ' --- DYNAMIC PAGINATION SETUP ---
        ' Only limit if printing continues on new pages. If we are just saving an image, 
        ' we force it to print everything so GetTrueCustomerBalances executes exactly ONCE.
        Dim thermalMaxY As Integer = If(IsWhatsAppSharing, 999999, 750)
        ' The header block is drawn only on the first page of a job. The page limit is checked
        ' only after a whole item is drawn, so a page can run one item past it.
        If m_ThermalItemIndex = 0 Then

            ' --- HEADER (LOGO) ---
            If GlobalLogo IsNot Nothing Then
                Try
                    ' Detect Logo Aspect Ratio
                    Dim origW As Integer = GlobalLogo.Width
                    Dim origH As Integer = GlobalLogo.Height

                    ' Limit width to 180 (roughly 60% of 280 width)
                    Dim targetW As Integer = Math.Min(origW, 180)
                    Dim targetH As Integer = CInt((targetW / origW) * origH)

                    ' Center Horizontal (Paper width 280)
                    Dim startX As Integer = (280 - targetW) \ 2

                    g.DrawImage(GlobalLogo, startX, y, targetW, targetH)
                    y += targetH + 10
                Catch
                End Try
            End If

            ' Business Name - ENGLISH
            Dim sName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
            ' Each header line is measured with the same 280 width and centred format it is drawn
            ' with, so wrapped names advance y by their true height. Adding the Single height to
            ' the Integer y rounds it to a whole unit.
            Dim sNameSize As SizeF = g.MeasureString(sName, pFontNormal, 280, sfCenter)
            g.DrawString(sName, pFontNormal, Brushes.Black, New RectangleF(0, y, 280, sNameSize.Height), sfCenter)
            y += sNameSize.Height + 5

            ' BUSINESS NAME IN ARABIC - BOLD
            If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
                Dim sNameArSize As SizeF = g.MeasureString(GlobalCompanyNameArabic, pFontBold, 280, sfCenter)
                g.DrawString(GlobalCompanyNameArabic, pFontBold, Brushes.Black, New RectangleF(0, y, 280, sNameArSize.Height), sfCenter)
                y += sNameArSize.Height + 5
            End If

            ' Address Line
            Dim sAddr As String = If(GlobalAddress = "", "UAE", GlobalAddress)
            Dim sAddrSize As SizeF = g.MeasureString(sAddr, pFontSmall, 280, sfCenter)
            g.DrawString(sAddr, pFontSmall, Brushes.Black, New RectangleF(0, y, 280, sAddrSize.Height), sfCenter)
            y += sAddrSize.Height + 5

            Dim headerText As String = "TAX INVOICE / فاتورة ضريبية"
            ' The credit-note title wins over the guest-bill title when both flags are set.
            If IsReturnReceipt Then
                headerText = "*** CREDIT NOTE / إشعار دائن ***"
            ElseIf IsGuestBill Then
                headerText = "SIMPLIFIED TAX INVOICE - GUEST COPY"
            End If
            g.DrawString(headerText, pFontHeaderMd, Brushes.Black, centerX, y, sfCenter)

            y += 25

            ' RUNNING BILL WARNING
            If IsGuestBill Then
                ' A black bar 35 units tall with white text; y then moves 45 to leave a 10-unit
                ' gap before the TRN.
                g.FillRectangle(Brushes.Black, 5, y, 270, 35)
                Dim warnFont As New Font("Arial", 11, FontStyle.Bold)
                g.DrawString("⚠️ NOT PAID - SUBMIT TO COUNTER ⚠️", warnFont, Brushes.White, New RectangleF(5, y + 8, 270, 25), sfCenter)
                y += 45
            End If

            If GlobalTRN <> "" Then
                g.DrawString("TRN: " & GlobalTRN, pFontHeaderMd, Brushes.Black, centerX, y, sfCenter)
                y += 20
            End If

            ' --- SEPARATOR LINE ---
            g.DrawLine(Pens.Black, 5, y, 280, y)
            y += 5

            ' --- INVOICE DETAILS ---
            g.DrawString("Invoice #: " & PrintInvoiceNo & " / رقم الفاتورة", pFontSmall, Brushes.Black, 5, y)
            y += 15
            g.DrawString("Date: " & PrintDate & " / التاريخ", pFontSmall, Brushes.Black, 5, y)
            y += 18

            ' --- SEPARATOR LINE ---
            g.DrawLine(Pens.Black, 5, y, 280, y)
            y += 5

            ' --- CUSTOMER DETAILS ---
            Dim cName As String = "Customer: " & PrintCustomer
            ' The name line is measured at 275 width only to get its height. The name is then
            ' drawn unwrapped at x = 5, with the Arabic label right-aligned at 275 on the same
            ' line.
            Dim cSize As SizeF = g.MeasureString(cName, pFontSmall, 275)
            Dim pxAddr As SizeF
            ' pxAddr is measured only when an address exists, and the same condition guards its
            ' use below.
            If Not String.IsNullOrEmpty(PrintCustAddress) Then
                pxAddr = g.MeasureString("Address: " & PrintCustAddress, pFontSmall, 200)
            End If

            ' Draw Customer Name (English left, Arabic label right)
            g.DrawString("Customer: " & PrintCustomer, pFontSmall, Brushes.Black, 5, y)
            g.DrawString("العميل", pFontSmall, Brushes.Black, 275, y, sfRight)
            y += CInt(Math.Ceiling(cSize.Height)) + 2

            If Not String.IsNullOrEmpty(PrintCustPhone) Then
                g.DrawString("Mobile: " & PrintCustPhone, pFontSmall, Brushes.Black, 5, y)
                g.DrawString("هاتف", pFontSmall, Brushes.Black, 275, y, sfRight)
                y += 18
            End If

            If Not String.IsNullOrEmpty(PrintCustAddress) Then
                Dim pxFull As String = "Address: " & PrintCustAddress
                ' The address wraps in a 200-unit column, which stays clear of the Arabic label at
                ' the right edge.
                g.DrawString(pxFull, pFontSmall, Brushes.Black, New RectangleF(5, y, 200, pxAddr.Height))
                g.DrawString("العنوان", pFontSmall, Brushes.Black, 275, y, sfRight)
                y += CInt(Math.Ceiling(pxAddr.Height)) + 2
            End If

            If Not String.IsNullOrEmpty(PrintCustTRN) Then
                g.DrawString("TRN: " & PrintCustTRN, pFontSmall, Brushes.Black, 5, y)
                g.DrawString("الرقم الضريبي", pFontSmall, Brushes.Black, 275, y, sfRight)
                y += 18
            End If

            ' --- PAYMENT MODE ---
            If Not String.IsNullOrEmpty(PrintPaymentMode) Then
                g.DrawString("Mode of Payment: " & PrintPaymentMode, pFontHeaderMd, Brushes.Black, 5, y)
                y += 18
            End If

            y += 5

            ' --- ITEM HEADER ---
            g.DrawString("DESC / الوصف", pFontHeaderMd, Brushes.Black, 5, y)
            y += 15

            ' The column headings sit at 5, 70, 150 and right-aligned at 275. The item rows below
            ' place their values at 5, 130 and right-aligned at 270.
            g.DrawString("QTY/كمية", pFontHeaderMd, Brushes.Black, 5, y)
            g.DrawString("RATE/سعر", pFontHeaderMd, Brushes.Black, 70, y)
            g.DrawString("VAT/ضريبة", pFontHeaderMd, Brushes.Black, 150, y)
            g.DrawString("TOTAL/صافي", pFontHeaderMd, Brushes.Black, 275, y, sfRight)
            y += 15

            ' --- SEPARATOR LINE ---
            g.DrawLine(Pens.Black, 5, y, 280, y)
            y += 5
        Else
            ' Continuing from previous page
            y = 5
        End If

        ' --- ITEMS LOOP ---
        For i As Integer = m_ThermalItemIndex To PrintItems.Rows.Count - 1
            ' The loop resumes from m_ThermalItemIndex, which is 0 on the first page. With an
            ' empty item table the loop is skipped, and the totals print straight under the
            ' header.
            Dim row As DataRow = PrintItems.Rows(i)

            Dim pName As String = row("colName").ToString()
            ' The Arabic name column is optional; without it only the English name line is drawn.
            Dim pArName As String = If(PrintItems.Columns.Contains("colArabicName"), row("colArabicName").ToString(), "")

            Dim pQty As Decimal = GetSafeDec(row("colQty"))
            Dim pPrice As Decimal = GetSafeDec(row("colPrice"))
            Dim pTotal As Decimal = GetSafeDec(row("colTotal"))

            ' Calc VAT dynamically for display
            Dim rate As Decimal = 1 + (GlobalVATRate / 100)
            ' Line totals include VAT, so VAT is backed out with the configured rate. A 105.00
            ' total at a GlobalVATRate of 5 gives 105 / 1.05 = 100 net and 5.00 VAT. This figure
            ' is only displayed and is not summed anywhere in this layout.
            Dim pVatAmt As Decimal = pTotal - (pTotal / rate)

            ' 1. Description in English
            Dim sz1 As SizeF = g.MeasureString(pName, pFontSmall, 270)
            g.DrawString(pName, pFontSmall, Brushes.Black, New RectangleF(5, y, 270, sz1.Height))

            ' Draw "Hand Drawn" Line Underneath if MARKED
            If row("colMark").ToString() = "YES" Then
                ' Marked lines get a 2-unit-thick underline at the bottom of the name's measured
                ' height, as wide as the measured text.
                Using pen As New Pen(Color.Black, 2)
                    ' Use dynamic height
                    g.DrawLine(pen, 5, y + CInt(sz1.Height), 5 + sz1.Width, y + CInt(sz1.Height))
                End Using
            End If

            y += CInt(Math.Ceiling(sz1.Height))

            ' 1b. Arabic Name
            If pArName <> "" Then
                Dim szAr As SizeF = g.MeasureString(pArName, pFontSmall, 270)
                g.DrawString(pArName, pFontSmall, Brushes.Black, New RectangleF(5, y, 270, szAr.Height))
                y += CInt(Math.Ceiling(szAr.Height))
            End If

            y += 2

            ' 2. Details: Qty (Highlighted if mark) | Price | VAT | Total
            Dim qtyStr As String = pQty.ToString("0.###")

            If row("colMark").ToString() = "YES" Then
                Dim qtySize As SizeF = g.MeasureString(qtyStr, pFontSmall)
                ' The circle's box is square, with a side equal to the larger of the quantity
                ' text's width and height, plus 4, centred on that text. Text 10 wide and 14 high
                ' gives an 18-unit box at x = 5 + (10 − 18) \ 2 = 1 and a y offset of (14 − 18) \
                ' 2 = −2.
                Dim boxSize As Integer = Math.Max(CInt(qtySize.Width), CInt(qtySize.Height)) + 4
                Dim boxRect As New Rectangle(5 + (CInt(qtySize.Width) - boxSize) \ 2, y + (CInt(qtySize.Height) - boxSize) \ 2, boxSize, boxSize)
                Using pen As New Pen(Color.Black, 2.5)
                    g.DrawEllipse(pen, boxRect)
                End Using
                ' A thin outline is drawn again over the thick 2.5-unit circle.
                g.DrawEllipse(Pens.Black, boxRect)
            End If

            ' Construct rest of line: Rate (Price)
            Dim details As String = qtyStr & "          x   " & pPrice.ToString("0.00")
            ' Quantity and unit price form one string drawn at x = 5. The VAT goes at 130 and the
            ' line total right-aligned at 270.
            g.DrawString(details, pFontSmall, Brushes.Black, 5, y)

            ' Explicitly draw VAT Amount (Small Font)
            g.DrawString(pVatAmt.ToString("0.00"), pFontTiny, Brushes.Black, 130, y)

            g.DrawString(pTotal.ToString("0.00"), pFontHeaderMd, Brushes.Black, 270, y, sfRight)

            y += 18
            ' The index advances before the page check, so the item just drawn is never repeated
            ' on the next page.
            m_ThermalItemIndex += 1

            ' Check if we need to break to next page
            If y > thermalMaxY Then
                ' If the last item crosses the limit, the next page draws no items and holds only
                ' the totals and footer.
                e.HasMorePages = True
                Return
            End If
        Next
        y += 10
        ' --- SEPARATOR LINES ---
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        ' --- FOOTER: TOTALS ---

        ' Sub Total
        g.DrawString("Sub Total / المجموع الفرعي:", pFontSmall, Brushes.Black, 5, y)
        ' Sub total and VAT are printed from the prepared strings as they are, not from the
        ' per-line VAT computed above.
        g.DrawString(PrintSubTotal, pFontSmall, Brushes.Black, 270, y, sfRight)
        y += 15

        ' VAT
        g.DrawString("VAT (5%) / ضريبة:", pFontSmall, Brushes.Black, 5, y)
        g.DrawString(PrintVAT, pFontSmall, Brushes.Black, 270, y, sfRight)
        y += 15

        ' ROUND OFF (If exists)
        If PrintRoundOff <> "" AndAlso PrintRoundOff <> "0.00" Then
            ' The round-off line appears only when the text is not empty and is not exactly 0.00.
            g.DrawString("Round-Off / التقريب:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(PrintRoundOff, pFontSmall, Brushes.Black, 270, y, sfRight)
            y += 15
        End If

        ' Separator
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        ' OTHER CHARGES & FINAL TOTAL
        Dim decOtherCharges As Decimal = GetSafeDec(PrintOtherCharges)
        If decOtherCharges > 0 Then
            ' Show Original Total
            g.DrawString("Original Total / المجموع الأصلي:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(PrintTotal, pFontSmall, Brushes.Black, 270, y, sfRight)
            y += 15
        Else
            ' Final Total Normal
            g.DrawString(PrintTotal, pFontHeaderLg, Brushes.Black, 270, y, sfRight)
            y += 25
        End If

        decOtherCharges = GetSafeDec(PrintOtherCharges)
        If decOtherCharges > 0 Then
            ' Show Other Charges
            g.DrawString("Other Charges / رسوم أخرى:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(decOtherCharges.ToString("N2"), pFontSmall, Brushes.Black, 270, y, sfRight)
            y += 15

            ' Show Final Total
            Dim finalGT As Decimal = GetSafeDec(PrintTotal) + decOtherCharges
            g.DrawString("Final Total / الإجمالي النهائي:", pFontNormal, Brushes.Black, 5, y)
            g.DrawString(finalGT.ToString("N2"), pFontHeaderLg, Brushes.Black, 270, y, sfRight)
            y += 25
        End If

        ' --- CASH / CARD GIVEN ---

        If frmPOS.FinalCashTendered > 0 Then
            ' Cash, card and change figures are read from frmPOS, not from the prepared invoice
            ' data, and each line appears only when its value is positive.
            g.DrawString("Cash Given / مبلغ المدفوع:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(frmPOS.FinalCashTendered.ToString("N2"), pFontSmall, Brushes.Black, 270, y, sfRight)
            y += 15
        End If


        If frmPOS.FinalCardTendered > 0 Then
            g.DrawString("Card Paid / مدفوع بالبطاقة:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(frmPOS.FinalCardTendered.ToString("N2"), pFontSmall, Brushes.Black, 270, y, sfRight)
            y += 15
        End If

        ' --- CHANGE ---
        If frmPOS.FinalChangeAmount > 0 Then
            g.DrawString("Change / مبلغ المتبق:", pFontHeaderMd, Brushes.Black, 5, y)
            g.DrawString(frmPOS.FinalChangeAmount.ToString("N2"), pFontHeaderMd, Brushes.Black, 270, y, sfRight)
            y += 20
        End If


        ' --- TRUE BALANCE CALCULATION & PRINT ---
        Dim billAmt As Decimal = GetSafeDec(PrintTotal)
        Dim trueOld As Decimal = 0
        Dim trueNew As Decimal = 0
        ' This runs for every receipt, including walk-in customers whose figures are then not
        ' printed. It opens its own connection each time it is called.
        GetTrueCustomerBalances(PrintInvoiceNo, billAmt, trueOld, trueNew)

        ' The balance block is skipped when the customer name contains WALKING or CASH in any
        ' case, which covers the Walking Customer default set by the prepare queries.
        If Not PrintCustomer.ToUpper().Contains("WALKING") AndAlso Not PrintCustomer.ToUpper().Contains("CASH") Then
            ' Separator
            g.DrawLine(Pens.Black, 5, y, 280, y)
            y += 5

            ' Prev Balance
            g.DrawString("Prev. Balance / الرصيد السابق:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(trueOld.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18

            ' NEW BALANCE BOX
            g.FillRectangle(Brushes.WhiteSmoke, 5, y, 275, 40)
            ' The shaded box is a fixed 40 units tall and y moves 45, including a 5-unit gap. With
            ' the separator and the previous balance line, 5 + 18 + 45 = 68 is the height
            ' CalculateThermalHeight reserves for this block.
            g.DrawString("New Balance / الرصيد الجديد:", pFontSmall, Brushes.Black, 7, y + 10)
            g.DrawString(trueNew.ToString("N2"), pFontBold, Brushes.Black, 275, y + 5, sfRight)
            y += 45
        End If

        ' --- PRODUCT COUNT ---
        Dim totItems As Integer = PrintItems.Rows.Count
        ' The count is the number of rows in PrintItems, that is lines, not the sum of quantities.
        g.DrawString(totItems & " PRODUCTS / منتجات", pFontHeaderMd, Brushes.Black, centerX, y, sfCenter)
        y += 20 ' Gap before Note

        ' --- NOTE (Black BG, White Text) ---
        If Not String.IsNullOrEmpty(PrintRemark) Then
            ' The black note box is sized from the measured wrapped height plus 4. The white text
            ' is inset 2 units so it sits inside the fill.
            Dim noteStr As String = "Note / ملاحظة: " & PrintRemark
            ' Measure height
            Dim szNote As SizeF = g.MeasureString(noteStr, pFontHeaderMd, 270)

            ' Draw Rectangle Background
            g.FillRectangle(Brushes.Black, 5, y, 275, szNote.Height + 4)

            ' Draw Text
            Dim noteRect As New RectangleF(7, y + 2, 271, szNote.Height)
            g.DrawString(noteStr, pFontHeaderMd, Brushes.White, noteRect)

            y += CInt(Math.Ceiling(szNote.Height)) + 10
        End If

        ' --- FOOTER & THANK YOU ---
        Dim disc As String = If(GlobalFooter = "", "Thank You!", GlobalFooter)
        ' The footer text is centred in a 260 by 100 box, and y then advances a fixed 40 units
        ' however many lines it wraps to.
        Dim retPolicy As New RectangleF(10, y, 260, 100) ' Wrapper for safety

        g.DrawString(disc, pFontSmall, Brushes.Black, retPolicy, sfCenter)

        y += 40

        If IsGuestBill Then
            ' Highlight for running bill
            g.FillRectangle(Brushes.Black, 5, y, 270, 45)
            Dim sucFont As New Font("Arial", 9, FontStyle.Bold)
            ' The guest bill ends with a second black banner holding two white lines, so an unpaid
            ' copy is marked at both top and bottom.
            g.DrawString("⚠️ THIS IS A GUEST BILL COPY (NOT PAID) ⚠️" & vbCrLf & "Please submit this to Cashier at the counter.", sucFont, Brushes.White, New RectangleF(5, y + 5, 270, 35), sfCenter)
            y += 55
        End If

        ' --- BARCODE (Centered) ---
        Try
            ' Code 39 text needs the asterisk start and stop characters around the data, so
            ' invoice INV-1001 is drawn as *INV-1001*. An empty invoice number draws no barcode.
            If PrintInvoiceNo <> "" Then
                ' Code 39 Font
                Dim pFontBarcode39 As New Font("3 of 9 Barcode", 28, FontStyle.Regular)

                ' Start and Stop chars for Code 39
                Dim codeStr As String = "*" & PrintInvoiceNo & "*"

                ' Draw Barcode
                g.DrawString(codeStr, pFontBarcode39, Brushes.Black, New RectangleF(5, y, 270, 40), sfCenter)
                y += 40
            End If
        Catch ex As Exception
            ' Fallback
            g.DrawString(PrintInvoiceNo, pFontHeaderMd, Brushes.Black, New RectangleF(5, y, 270, 20), sfCenter)
            y += 20
        End Try

        ' Reset for next print
        m_ThermalItemIndex = 0

        ' Reaching here means every item and the footer are drawn. The index was reset just above,
        ' so the next job, or a shared image, starts again from the header.
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Estimates the full receipt height for SaveReceiptAsPNG without drawing. Wrapped text is
    ''' measured again the way PrintPage_Thermal measures it, and fixed steps stand in for the rest.
    ''' Some steps are sums of the drawing increments: 43 = 5 + 15 + 18 + 5 covers the two
    ''' separators with the invoice and date lines. The caller adds 150 to cover any difference.
    ''' </summary>
    Private Function CalculateThermalHeight(g As Graphics) As Integer
        ' Dry-run replication of PrintPage_Thermal logic to measure height
        Dim y As Integer = 10

        ' Setup Fonts
        Dim pFontNormal As New Font("Arial", 11, FontStyle.Bold)
        Dim pFontBold As New Font("Arial", 13, FontStyle.Bold)
        Dim pFontSmall As New Font("Arial", 9, FontStyle.Bold)
        Dim pFontTiny As New Font("Arial", 8, FontStyle.Bold)

        Dim sfCenter As New StringFormat() : sfCenter.Alignment = StringAlignment.Center
        ' 1. LOGO
        If GlobalLogo IsNot Nothing Then
            ' The same 180-unit cap and aspect ratio as the drawing code, plus its 10-unit gap.
            Dim w As Integer = GlobalLogo.Width : Dim h As Integer = GlobalLogo.Height
            Dim targetW As Integer = Math.Min(w, 180)
            Dim targetH As Integer = CInt((targetW / w) * h)
            y += targetH + 10
        End If

        ' BIZ NAME ENG
        Dim sName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim sNameSize As SizeF = g.MeasureString(sName, pFontNormal, 280, sfCenter)
        y += sNameSize.Height + 5

        ' BIZ NAME AR
        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim sNameArSize As SizeF = g.MeasureString(GlobalCompanyNameArabic, pFontBold, 280, sfCenter)
            y += sNameArSize.Height + 5
        End If

        ' 2. ADDRESS
        Dim sAddr As String = If(GlobalAddress = "", "Dubai, UAE", GlobalAddress)
        Dim sAddrSize As SizeF = g.MeasureString(sAddr, pFontSmall, 280, sfCenter)
        y += sAddrSize.Height + 5

        ' ADDRESS AR
        If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
            Dim sAddrArSize As SizeF = g.MeasureString(GlobalAddressArabic, pFontSmall, 280, sfCenter)
            y += sAddrArSize.Height + 5
        End If

        ' 4. INVOICE TITLE
        y += 25

        ' 5. TRN
        If GlobalTRN <> "" Then y += 20

        ' 6. SEPARATORS + INVOICE DETAILS
        y += 43

        ' 7. CUSTOMER INFO
        Dim cName As String = "Customer / العميل: " & PrintCustomer
        ' The phone, address and TRN add to custH only when present, matching the conditional
        ' lines in the layout.
        Dim cSize As SizeF = g.MeasureString(cName, pFontNormal, 275)
        Dim custH As Integer = CInt(Math.Ceiling(cSize.Height)) + 2

        ' Phone
        If Not String.IsNullOrEmpty(PrintCustPhone) Then custH += 18

        ' Address
        If Not String.IsNullOrEmpty(PrintCustAddress) Then
            Dim szAddr As SizeF = g.MeasureString("Address / العنوان: " & PrintCustAddress, pFontSmall, 270)
            custH += CInt(Math.Ceiling(szAddr.Height)) + 5
        End If

        ' TRN
        If Not String.IsNullOrEmpty(PrintCustTRN) Then custH += 18

        y += custH + 10

        ' Payment Mode
        If Not String.IsNullOrEmpty(PrintPaymentMode) Then y += 18
        y += 5

        ' 9. ITEM HEADER
        y += 35

        ' 10. ITEMS
        For Each row As DataRow In PrintItems.Rows
            ' Each item adds its measured English name, its measured Arabic name when present, and
            ' a fixed 20 for the detail row.
            Dim pName As String = row("colName").ToString()
            Dim szName As SizeF = g.MeasureString(pName, pFontSmall, 270)
            y += CInt(Math.Ceiling(szName.Height))

            If PrintItems.Columns.Contains("colArabicName") Then
                Dim arabicName As String = row("colArabicName").ToString()
                If arabicName <> "" Then
                    Dim szAr As SizeF = g.MeasureString(arabicName, pFontSmall, 270)
                    y += CInt(Math.Ceiling(szAr.Height))
                End If
            End If

            y += 20
        Next
        y += 15 ' Final gap before total section

        ' 11. TOTALS
        y += 35
        If PrintRoundOff <> "" AndAlso PrintRoundOff <> "0.00" Then y += 15

        ' Final Total section
        y += 30
        ' Other charges add 40 for the extra labelled lines, on top of the 30 reserved for the
        ' plain total.
        If GetSafeDec(PrintOtherCharges) > 0 Then y += 40 ' Extra spacing for Original Total/Final Total

        If frmPOS.FinalCashTendered > 0 Then y += 15
        If frmPOS.FinalCardTendered > 0 Then y += 15
        If frmPOS.FinalChangeAmount > 0 Then y += 20

        ' True Balance Section
        If Not PrintCustomer.ToUpper().Contains("WALKING") AndAlso Not PrintCustomer.ToUpper().Contains("CASH") Then
            ' 68 matches the balance block's 5 + 18 + 45 in the layout.
            y += 68
        End If

        ' 13. NOTE
        y += 20
        If Not String.IsNullOrEmpty(PrintRemark) Then
            Dim szNote As SizeF = g.MeasureString("Note / ملاحظة: " & PrintRemark, pFontSmall, 270)
            y += CInt(Math.Ceiling(szNote.Height)) + 10
        End If

        ' 14. FOOTER
        y += 80


        ' The result excludes the caller's 150-unit padding.
        Return y
    End Function
    ' --- A4 Professional Print ---
    Private Sub PrintPage_A4(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws the full invoice on one A4 page from the shared Print fields and PrintItems. A
        ' bilingual header and title come first, then the customer and invoice details side by
        ' side. An item table with a purple heading follows, then the totals and balances beside
        ' the amount in words, the remarks and a barcode. HasMorePages is never set, so items
        ' running past the page bottom are not carried to a second page.
        Dim g As Graphics = e.Graphics

        ' Font Definitions
        Dim fontHead As New Font("Segoe UI", 16, FontStyle.Bold)
        Dim fontSub As New Font("Segoe UI", 10, FontStyle.Bold)
        Dim fontText As New Font("Segoe UI", 10, FontStyle.Regular)
        Dim fontSmall As New Font("Segoe UI", 9, FontStyle.Regular)
        Dim penLine As New Pen(Color.LightGray, 1)

        ' Layout Constants
        Dim marginX As Integer = 30
        Dim marginR As Integer = 797 ' A4 Width
        Dim startY As Integer = 30

        Dim contentWidth As Integer = marginR - marginX
        ' halfWidth is contentWidth / 2 = 767 / 2 = 383.5 stored in an Integer, which rounds to
        ' the even 384 under Option Strict Off.
        Dim halfWidth As Integer = contentWidth / 2

        ' Right Aligned Logic properties
        Dim sfRight As New StringFormat With {.Alignment = StringAlignment.Far}
        Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}

        ' --- 1. HEADER SECTION ---
        ' Company Name (Bold, Larger) - ENGLISH
        Dim cName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "DEMO RETAIL STORE", GlobalCompanyName)
        ' Measure
        Dim sizeName As SizeF = g.MeasureString(cName, fontHead, contentWidth)
        g.DrawString(cName, fontHead, Brushes.Black, New RectangleF(marginX, startY, contentWidth, sizeName.Height))
        startY += sizeName.Height + 5

        ' Company Address (One Line) - ENGLISH
        Dim cAddr As String = If(GlobalAddress, "Dubai, UAE")
        Dim sizeAddr As SizeF = g.MeasureString(cAddr, fontText, contentWidth)
        g.DrawString(cAddr, fontText, Brushes.Gray, New RectangleF(marginX, startY, contentWidth, sizeAddr.Height))
        startY += sizeAddr.Height + 5


        ' ARABIC ADDRESS HEADER (A4)
        If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
            Dim sizeAddrAr As SizeF = g.MeasureString(GlobalAddressArabic, fontText, contentWidth)
            g.DrawString(GlobalAddressArabic, fontText, Brushes.Gray, New RectangleF(marginX, startY, contentWidth, sizeAddrAr.Height))
            startY += sizeAddrAr.Height + 5
        End If

        ' TRN
        If GlobalTRN <> "" Then
            g.DrawString("TRN: " & GlobalTRN, fontSub, Brushes.Black, marginX, startY)
            startY += 25
        End If

        ' Horizontal Line
        g.DrawLine(penLine, marginX, startY, marginR, startY)
        startY += 10

        ' --- 2. INVOICE TITLE & DETAILS ---
        ' "Tax Invoice"
        Dim brushPurple As New SolidBrush(Color.MediumPurple)
        ' A return switches the title to the credit-note text in a larger red style.
        ' GetTrueCustomerBalances below reads the same flag.
        Dim titleText As String = If(IsReturnReceipt, "CREDIT NOTE / SALES RETURN", "Tax Invoice")

        ' Title centered
        Dim titleBrush As Brush = If(IsReturnReceipt, New SolidBrush(Color.IndianRed), brushPurple)
        Dim titleFont As Font = If(IsReturnReceipt, New Font("Segoe UI", 24, FontStyle.Bold), New Font("Segoe UI", 18, FontStyle.Bold))

        ' The title is centred on marginX + contentWidth / 2 = 30 + 383.5 = 413.5.
        g.DrawString(titleText, titleFont, titleBrush, CSng(marginX + (contentWidth / 2)), startY, sfCenter)
        startY += 40

        ' Customer Details (Left)
        g.DrawString("Bill To", fontSub, Brushes.Black, marginX, startY)
        g.DrawString("فاتورة ل", fontSub, Brushes.Black, marginX, startY + 20)

        ' Customer lines are joined with line breaks and drawn into a box 364 wide (halfWidth −
        ' 20) and 100 high, so text beyond that box is clipped.
        Dim custStr As String = PrintCustomer
        If Not String.IsNullOrEmpty(PrintCustAddress) Then
            custStr &= vbCrLf & "Address / العنوان: " & PrintCustAddress
        End If
        If Not String.IsNullOrEmpty(PrintCustPhone) Then
            custStr &= vbCrLf & "Mobile / جوال: " & PrintCustPhone
        End If
        If Not String.IsNullOrEmpty(PrintCustTRN) Then
            custStr &= vbCrLf & "TRN / رقم الضريبي: " & PrintCustTRN
        End If

        Dim custRect As New RectangleF(marginX, startY + 45, halfWidth - 20, 100)
        g.DrawString(custStr, fontText, Brushes.Black, custRect)

        ' Invoice Details (Right)
        g.DrawString("Invoice Details", fontSub, Brushes.Black, marginX + contentWidth, startY, sfRight)
        g.DrawString("تفاصيل فاتورة", fontSub, Brushes.Black, marginX + contentWidth, startY + 20, sfRight)

        g.DrawString("Invoice No. / رقم الفاتورة: " & PrintInvoiceNo, fontText, Brushes.Black, marginX + contentWidth, startY + 45, sfRight)

        ' Splitting Date and Time like thermal
        Dim datePart As String = PrintDate.Split(" "c)(0)
        ' PrintDate is split at its first space into the dd-MM-yyyy date and the HH:mm time that
        ' the prepare routines produce. With no space, the time line prints empty.
        Dim timePart As String = ""
        If PrintDate.Contains(" ") Then timePart = PrintDate.Split(" "c)(1)

        g.DrawString("Date / التاريخ: " & datePart, fontText, Brushes.Black, marginX + contentWidth, startY + 70, sfRight)
        g.DrawString("Time / الوقت: " & timePart, fontText, Brushes.Black, marginX + contentWidth, startY + 95, sfRight)

        ' A fixed 160-unit block holds both the customer box and the four right-hand detail lines.
        startY += 160

        ' --- 3. ITEM TABLE ---
        ' Header Background
        g.FillRectangle(brushPurple, marginX, startY, (marginR - marginX), 30)

        ' Column x positions: serial at 35, name at 70, quantity cell at 450, rate at 540, VAT at
        ' 640, and total from 700 to the right margin.
        Dim c2 As Integer = marginX + 5
        Dim c3 As Integer = marginX + 40
        Dim c4 As Integer = 450
        Dim c5 As Integer = 540
        Dim c6 As Integer = 640 : Dim c6End As Integer = 700

        ' Column Headers
        g.DrawString("Description / الوصف", fontSub, Brushes.White, c3, startY + 5)
        g.DrawString("Qty/كمية", fontSub, Brushes.White, c4 + 20, startY + 5, sfRight)
        g.DrawString("Rate/سعر", fontSub, Brushes.White, c5 + 20, startY + 5, sfRight)
        g.DrawString("VAT/ضريبة", fontSub, Brushes.White, c6 + 20, startY + 5, sfRight)
        g.DrawString("Total/المجموع", fontSub, Brushes.White, marginR - 5, startY + 5, sfRight)
        startY += 40

        ' Items
        Dim sNo As Integer = 1
        Dim totalQty As Decimal = 0
        Dim totalVatSum As Decimal = 0

        If Not PrintItems Is Nothing Then
            For Each r As DataRow In PrintItems.Rows
                ' Extract Data
                Dim pName As String = r("colName").ToString()
                Dim pArName As String = ""
                If PrintItems.Columns.Contains("colArabicName") Then pArName = r("colArabicName").ToString()

                Dim pQty As Decimal = GetSafeDec(r("colQty"))
                Dim pTotal As Decimal = GetSafeDec(r("colTotal"))
                Dim pRate As Decimal = GetSafeDec(r("colPrice")) ' Unit Price
                Dim pBarcode As String = ""
                If PrintItems.Columns.Contains("colBarcode") Then pBarcode = r("colBarcode").ToString()


                ' Calculations
                ' Replicate Thermal VAT Inc Logic (Total is Inc VAT)
                Dim r_rate As Decimal = 1 + (GlobalVATRate / 100)
                ' VAT is backed out of the VAT-inclusive line total as on the thermal receipt, and
                ' summed into the table's total row.
                Dim item_net As Decimal = pTotal / r_rate
                Dim item_vat As Decimal = pTotal - item_net

                ' Display Name
                Dim dispName As String = pName & If(pArName <> "", " | " & pArName, "")

                ' Append Barcode if exists
                If pBarcode <> "" Then
                    dispName &= vbCrLf & "BC: " & pBarcode
                End If
                ' The display text, barcode line included, is cut to 80 characters before drawing.
                If dispName.Length() > 80 Then dispName = dispName.Substring(0, 80)
                totalQty += pQty
                totalVatSum += item_vat

                ' Rects
                Dim rNo As New RectangleF(c2, startY, 30, 80)
                Dim rName As New RectangleF(c3, startY, 380, 80)

                Dim rQty As New RectangleF(c4, startY, 60, 80)
                Dim rRate As New RectangleF(c5, startY, 70, 80)
                Dim rVat As New RectangleF(c6, startY, 70, 80)
                Dim rTotal As New RectangleF(c6End, startY, 100, 80)

                ' Draw Name (Left)
                g.DrawString(dispName, fontText, Brushes.Black, rName)

                ' Draw Qty (with highlight border like thermal)
                Dim qtyStr As String = pQty.ToString("0.###")
                ' The circle is centred in the 60 by 80 quantity cell: a 22-unit circle sits at x
                ' = 450 + (60 − 22) \ 2 = 469 and at startY + (80 − 22) \ 2 = startY + 29.
                If r("colMark").ToString() = "YES" Then
                    ' Draw highlight circle around qty (matching thermal style)
                    Dim qtySize As SizeF = g.MeasureString(qtyStr, fontText)
                    Dim boxSize As Integer = Math.Max(CInt(qtySize.Width), CInt(qtySize.Height)) + 4
                    Dim boxRect As New Rectangle(
                        CInt(rQty.Left) + (CInt(rQty.Width) - boxSize) \ 2,
                        startY + (CInt(rQty.Height) - boxSize) \ 2,
                        boxSize, boxSize)
                    Using penH As New Pen(Color.Black, 2.5)
                        g.DrawEllipse(penH, boxRect)
                    End Using
                End If
                g.DrawString(pQty.ToString("0.###"), fontText, Brushes.Black, rQty, sfCenter)

                ' Rate and VAT Value
                g.DrawString(pRate.ToString("N2"), fontText, Brushes.Black, rRate, sfCenter)
                g.DrawString(item_vat.ToString("0.00"), fontText, Brushes.Black, rVat, sfCenter)

                ' Total
                g.DrawString(pTotal.ToString("N2"), fontText, Brushes.Black, rTotal, sfRight)

                ' The row height is the wrapped name height plus 10, with a minimum of 25. A
                ' one-line name measuring 17.6 is stored as 18, giving a 28-unit row.
                Dim h As Integer = g.MeasureString(dispName, fontText, 380).Height
                startY += Math.Max(25, h + 10)

                sNo += 1
            Next
        End If

        ' --- 4. TOTALS SECTION ---
        ' Separator
        g.DrawLine(penLine, marginX, startY, marginR, startY)
        startY += 5

        g.DrawString("Total  المجموع", fontSub, Brushes.Black, c3, startY)

        g.DrawString(totalQty.ToString("0.###"), fontText, Brushes.Black, c4 + 20, startY, sfRight)
        g.DrawString(totalVatSum.ToString("N2"), fontText, Brushes.Black, c6 + 20, startY, sfRight)

        ' The grand total is parsed from PrintTotal after removing any AED text. It drives the
        ' total row, the amount in words, the highlighted total line and the balance lookup.
        Dim grandTotal As Decimal = GetSafeDec(PrintTotal.Replace("AED", "").Trim())

        g.DrawString(grandTotal.ToString("N2"), fontText, Brushes.Black, marginR - 5, startY, sfRight)
        startY += 25

        ' Separator before Amount Words
        g.DrawLine(penLine, marginX, startY, marginR, startY)
        startY += 10

        ' The left column (words, terms) and the right column (totals drawn with AddLine) both
        ' start at currentFooterY, and only the right column keeps advancing it.
        Dim currentFooterY As Integer = startY
        g.DrawString("Invoice Amount In Words / مبلغ الفاتورة بالكلمات", fontSub, Brushes.Black, marginX, currentFooterY)
        Dim words As String = NumberToWords(grandTotal)
        g.DrawString("UAE Dirhams " & words & " (AED " & grandTotal.ToString("N2") & ")", fontText, Brushes.Gray, New RectangleF(marginX, currentFooterY + 25, halfWidth * 2, 40))

        ' Footer
        g.DrawString("Terms and Conditions / الشروط والأحكام", fontSub, Brushes.Black, marginX, currentFooterY + 70)
        g.DrawString(If(GlobalFooter = "", "Thanks for doing business with us!", GlobalFooter), fontText, Brushes.Gray, marginX, currentFooterY + 95)

        ' OTHER INFO SECTION
        Dim fontRes As New Font("Segoe UI", 10, FontStyle.Bold)
        Dim rxPos As Integer = c5 ' Shift right to c5
        ' Draws one label and value pair between x = 540 and x = 700, adding " AED" to the value.
        ' Highlighted rows get a purple bar 175 wide ((700 − 540) + 15) and 23 high, with bold
        ' white text.
        Dim AddLine As New Action(Of String, String, Boolean, Integer)(
        Sub(lbl, val, highlight, byValY)
            ' X positions from c5 to c6End
            If highlight Then
                g.FillRectangle(brushPurple, rxPos - 10, byValY - 2, (c6End - rxPos) + 15, 23)
            End If
            g.DrawString(lbl, If(highlight, fontRes, fontText), If(highlight, Brushes.White, Brushes.Black), rxPos, byValY)
            g.DrawString(val & " AED", If(highlight, fontRes, fontText), If(highlight, Brushes.White, Brushes.Black), c6End - 5, byValY, sfRight)
        End Sub)

        ' Extract strictly numeric values to prevent double text overlapping from Invoice generator
        Dim netVal As String = PrintSubTotal.Replace("AED", "").Replace("Sub:", "").Trim()
        Dim vatVal As String = PrintVAT.Replace("AED", "").Replace("VAT:", "").Replace("VAT (5%):", "").Trim()

        AddLine("Sub Total / المجموع الفرعي", GetSafeDec(netVal).ToString("N2"), False, currentFooterY)
        currentFooterY += 25
        AddLine("VAT@5% / إجمالي الضريبة", GetSafeDec(vatVal).ToString("N2"), False, currentFooterY)
        currentFooterY += 25
        AddLine("Total / الصافي", grandTotal.ToString("N2"), True, currentFooterY)
        currentFooterY += 25

        ' OTHER CHARGES
        Dim decOtherCharges As Decimal = GetSafeDec(PrintOtherCharges)
        If decOtherCharges > 0 Then
            AddLine("Other Charges / رسوم أخرى", decOtherCharges.ToString("N2"), False, currentFooterY)
            currentFooterY += 25
            ' The final total adds the other charges to the grand total: 500.00 + 25.00 = 525.00.
            Dim finalT As Decimal = grandTotal + decOtherCharges
            AddLine("Final Total / الإجمالي النهائي", finalT.ToString("N2"), True, currentFooterY)
            currentFooterY += 25
        End If

        ' Cash Given
        Dim _cash As Decimal = 0

        If _cash > 0 Then AddLine("Received / مستلم", _cash.ToString("N2"), False, currentFooterY) : currentFooterY += 25

        ' TRUE BALANCE CALCULATION
        Dim billAmt As Decimal = grandTotal
        Dim trueOld As Decimal = 0
        Dim trueNew As Decimal = 0
        ' Balances appear when either figure is non-zero. For a cash customer
        ' GetTrueCustomerBalances returns zeros, so these lines are hidden.
        GetTrueCustomerBalances(PrintInvoiceNo, billAmt, trueOld, trueNew)

        If trueOld <> 0 OrElse trueNew <> 0 Then
            currentFooterY += 10 ' Add gap
            AddLine("Prev Balance / الرصيد السابق", trueOld.ToString("N2"), False, currentFooterY)
            currentFooterY += 25
            AddLine("New Balance / الرصيد الجديد", trueNew.ToString("N2"), False, currentFooterY)
            currentFooterY += 25
        End If

        ' ----- REMARKS SECTION (A4) -----
        If Not String.IsNullOrEmpty(PrintRemark) Then

            Dim tNote As String = "Note / ملاحظة: " & PrintRemark
            ' Measure height
            Dim sLim As SizeF = g.MeasureString(tNote, fontText, contentWidth)

            Dim rNote As New RectangleF(marginX, currentFooterY, contentWidth, sLim.Height)
            g.DrawString(tNote, fontText, Brushes.Black, rNote)

            ' The remark wraps across the full content width and moves the barcode down below it.
            currentFooterY += Math.Ceiling(sLim.Height) + 10
        End If

        ' Barcode
        Try
            If PrintInvoiceNo <> "" Then
                Dim pFontBC As New Font("3 of 9 Barcode", 28, FontStyle.Regular)
                Dim codeStr As String = "*" & PrintInvoiceNo & "*"
                ' The barcode is drawn at the left margin. Errors while creating the font or
                ' drawing are ignored.
                g.DrawString(codeStr, pFontBC, Brushes.Black, marginX, currentFooterY)
            End If
        Catch
        End Try

    End Sub


    ' --- DOT MATRIX PRINT (Continuous Form) ---
    Private Sub PrintPage_DotMatrix(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws a monospaced continuous-form invoice on one page. The company block sits at the
        ' left and the title and invoice details at fixed positions to the right. One 25-unit row
        ' follows per item, then totals, balances and remarks, with the footer pinned at y = 1000.
        Dim g As Graphics = e.Graphics

        ' Font: Monospace / Courier for Dot Matrix feel.
        Dim fontText As New Font("Courier New", 10, FontStyle.Regular)
        Dim fontBold As New Font("Courier New", 10, FontStyle.Bold)

        ' Column positions
        ' Qty | Item Name | Rate | Amt|

        Dim x As Integer = 20
        ' Column x positions for quantity, rate, VAT and total. The rules run from x = 20 to col4
        ' + 100 = 780.
        Dim col1 As Integer = 350 ' Qty
        Dim col2 As Integer = 420 ' Rate
        Dim col3 As Integer = 550 ' VAT
        Dim col4 As Integer = 680 ' Total

        Dim y As Integer = 40 ' Dot matrix usually prints from top

        ' Header
        Dim s1 As SizeF = g.MeasureString(If(GlobalCompanyName, ""), fontBold, 300)
        ' If(GlobalCompanyName, "") replaces Nothing with an empty string. The header wraps in a
        ' 300-unit column, keeping it left of the title block.
        g.DrawString(If(GlobalCompanyName, ""), fontBold, Brushes.Black, New RectangleF(x, y, 300, s1.Height))
        y += s1.Height + 5

        ' Arabic
        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim s2 As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontBold, 300)
            g.DrawString(GlobalCompanyNameArabic, fontBold, Brushes.Black, New RectangleF(x, y, 300, s2.Height))
            y += s2.Height + 5
        End If

        Dim s3 As SizeF = g.MeasureString(GlobalAddress, fontText, 300)
        g.DrawString(GlobalAddress, fontText, Brushes.Black, New RectangleF(x, y, 300, s3.Height))
        y += s3.Height + 5

        ' ARABIC ADDRESS (Matrix)
        If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
            Dim s3_ar As SizeF = g.MeasureString(GlobalAddressArabic, fontText, 300)
            g.DrawString(GlobalAddressArabic, fontText, Brushes.Black, New RectangleF(x, y, 300, s3_ar.Height))
            y += s3_ar.Height + 5
        End If

        ' TRN
        If GlobalTRN <> "" Then
            g.DrawString("TRN / رقم ضريبة القيمة المضافة: " & GlobalTRN, fontBold, Brushes.Black, x, y)
            y += 30
        End If

        ' Title & Info (Right Aligned Mostly)
        Dim h As String = If(IsReturnReceipt, "SALES RETURN", "TAX INVOICE / فاتورة ضريبية")
        ' The title and invoice lines use the absolute y values 40, 70 and 90 rather than y, so
        ' they sit beside the company block at the top right.
        g.DrawString(h, fontBold, Brushes.Black, CSng(col4 - 50), 40)
        g.DrawString("Inv No / رقم : " & PrintInvoiceNo, fontText, Brushes.Black, CSng(col4 - 120), 70)
        g.DrawString("Date / التاريخ : " & PrintDate, fontText, Brushes.Black, CSng(col4 - 120), 90)

        ' Customer
        g.DrawString("Customer / العميل: " & PrintCustomer, fontBold, Brushes.Black, x, y)
        y += 30

        ' Table Header
        g.DrawLine(Pens.Black, x, y, col4 + 100, y)
        y += 5
        g.DrawString("ITEM DESCRIPTION / الوصف", fontBold, Brushes.Black, x, y)
        g.DrawString("QTY", fontBold, Brushes.Black, col1, y)
        g.DrawString("RATE", fontBold, Brushes.Black, col2, y)
        g.DrawString("VAT", fontBold, Brushes.Black, col3, y)
        g.DrawString("TOTAL", fontBold, Brushes.Black, col4, y)
        y += 20
        g.DrawLine(Pens.Black, x, y, col4 + 100, y)
        y += 10

        ' Items
        For Each row As DataRow In PrintItems.Rows
            Dim pName As String = row("colName").ToString()
            Dim pArName As String = ""
            If PrintItems.Columns.Contains("colArabicName") Then pArName = row("colArabicName").ToString()

            Dim fullName As String = pName & If(pArName <> "", " | " & pArName, "")
            ' The name, with its Arabic text appended, is cut to 35 characters so it ends before
            ' the quantity column at 350.
            If fullName.Length > 35 Then fullName = fullName.Substring(0, 35)

            Dim qty As Decimal = GetSafeDec(row("colQty"))
            Dim total As Decimal = GetSafeDec(row("colTotal"))
            Dim rate As Decimal = GetSafeDec(row("colPrice"))

            ' VAT inclusive logic
            Dim r As Decimal = 1 + (GlobalVATRate / 100)
            ' VAT is backed out of the VAT-inclusive line total: 210.00 at a 5% rate gives 200.00
            ' net and 10.00 VAT.
            Dim net As Decimal = total / r
            Dim vat_amt As Decimal = total - net

            g.DrawString(fullName, fontText, Brushes.Black, x, y)

            g.DrawString(qty.ToString("0.###"), fontText, Brushes.Black, col1, y)
            If row("colMark").ToString() = "YES" Then
                Dim qtySz As SizeF = g.MeasureString(qty.ToString("0.###"), fontText)
                ' The marked quantity is ringed by an ellipse reaching 2 units outside its
                ' measured text on every side.
                Dim rect As New Rectangle(col1 - 2, y - 2, CInt(qtySz.Width) + 4, CInt(qtySz.Height) + 4)
                g.DrawEllipse(Pens.Black, rect)
            End If
            g.DrawString(rate.ToString("0.00"), fontText, Brushes.Black, col2, y)
            g.DrawString(vat_amt.ToString("0.00"), fontText, Brushes.Black, col3, y) ' VAT
            g.DrawString(total.ToString("0.00"), fontText, Brushes.Black, col4, y)

            ' Increment Y
            y += 25
        Next

        y += 5
        g.DrawLine(Pens.Black, x, y, col4 + 100, y)
        y += 10

        ' Totals Section
        ' Labels at Col3 - 100, values at Col 4
        Dim labelX As Integer = col3 - 100
        Dim valRightX As Integer = col4

        ' Draw Sub Total
        g.DrawString("Sub Total / المجموع الفرعي:", fontBold, Brushes.Black, labelX, y)
        g.DrawString(PrintSubTotal.PadLeft(10), fontText, Brushes.Black, valRightX, y)
        y += 20

        ' Draw Total VAT
        g.DrawString("Total VAT / إجمالي الضريبة:", fontBold, Brushes.Black, labelX, y)
        g.DrawString(PrintVAT.PadLeft(10), fontText, Brushes.Black, valRightX, y)
        y += 20

        ' Draw Final Total
        g.DrawString(PrintTotal.PadLeft(10), fontBold, Brushes.Black, valRightX, y)
        y += 30

        ' --- OTHER CHARGES SECTION (Monospace style) ---
        Dim decOtherChargesDM As Decimal = GetSafeDec(PrintOtherCharges)
        If decOtherChargesDM > 0 Then
            g.DrawString("Other Charges / رسوم أخرى:", fontBold, Brushes.Black, labelX, y)
            g.DrawString(decOtherChargesDM.ToString("N2").PadLeft(10), fontText, Brushes.Black, valRightX, y)
            y += 20

            ' Final Total
            Dim finalGT As Decimal = GetSafeDec(PrintTotal) + decOtherChargesDM
            g.DrawString("Final Total / الإجمالي النهائي:", fontBold, Brushes.Black, labelX, y)
            g.DrawString(finalGT.ToString("N2").PadLeft(10), fontBold, Brushes.Black, valRightX, y)
            y += 30
        End If

        ' TRUE BALANCE (Big Block)
        Dim billAmt As Decimal = GetSafeDec(PrintTotal)
        Dim trueOld As Decimal = 0
        Dim trueNew As Decimal = 0
        GetTrueCustomerBalances(PrintInvoiceNo, billAmt, trueOld, trueNew)

        ' The same rule as the thermal receipt: names containing WALKING or CASH get no balance
        ' lines.
        If Not PrintCustomer.ToUpper().Contains("WALKING") AndAlso Not PrintCustomer.ToUpper().Contains("CASH") Then
            g.DrawString("Prev. Balance / الرصيد السابق:", fontBold, Brushes.Black, labelX, y)
            g.DrawString(trueOld.ToString("N2").PadLeft(10), fontText, Brushes.Black, valRightX, y)
            y += 20
            g.DrawString("New Balance / الرصيد الجديد:", fontBold, Brushes.Black, labelX, y)
            g.DrawString(trueNew.ToString("N2").PadLeft(10), fontBold, Brushes.Black, valRightX, y)
            y += 20
        End If

        ' REMARKS SECTION
        If Not String.IsNullOrEmpty(PrintRemark) Then
            y += 10
            Dim noteText As String = "Note: " & PrintRemark
            ' Use DrawString with a wrapping rectangle
            Dim szn As SizeF = g.MeasureString(noteText, fontText, CInt(col4 - x + 100))
            Dim rn As New RectangleF(x, y, CInt(col4 - x + 100), szn.Height)
            g.DrawString(noteText, fontText, Brushes.Black, rn)
            y += Math.Ceiling(szn.Height) + 15
        End If

        ' The footer goes to a fixed y of 1000, whatever height the content above reached.
        y = 1000 ' Go to bottom of page

        ' Footer
        Dim footTxt As String = If(GlobalFooter = "", "Thank You!", GlobalFooter)
        g.DrawString(footTxt, fontText, Brushes.Black, x, y)

        g.DrawString("Auth. Signatory", fontText, Brushes.Black, col4, y)

    End Sub

    ''' <summary>
    ''' Estimates the daily closing report's height from fixed section heights plus 15 per expense
    ''' row. The 23 for the expense title is the layout's 5 + 18. Only Rep_ExpTable changes the
    ''' result.
    ''' </summary>
    Private Function CalculateDailyReportHeight(g As Graphics) As Integer
        Dim pFontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim pFontBold As New Font("Consolas", 10, FontStyle.Bold) ' Monospace Bold
        Dim pFontSmall As New Font("Consolas", 9, FontStyle.Regular)

        Dim y As Integer = 10

        ' Header
        y += 55

        ' Sales
        y += 138

        ' Purchase
        y += 66

        ' Cash Move
        y += 74

        ' Expense Breakdown
        If Rep_ExpTable IsNot Nothing AndAlso Rep_ExpTable.Rows.Count > 0 Then
            ' Title
            y += 23
            ' Rows
            For Each r As DataRow In Rep_ExpTable.Rows
                y += 15
            Next
            y += 5 ' Gap
        End If

        ' Footer
        y += 65

        Return y
    End Function
    ' --- PRINT DAILY REPORT ---
    Public Sub PrintDailyReport()
        ' Prints the daily closing report from the Rep_* fields, ReportDate and Rep_ExpTable,
        ' which the caller must fill first. The page handler pages through the expense rows using
        ' m_DailyExpIndex. It is reset here so that a job which ended early does not skip rows in
        ' the next one.
        Try
            ' Reset item index for pagination
            m_DailyExpIndex = 0

            Dim pDoc As New PrintDocument()
            If UserPrinter <> "" Then pDoc.PrinterSettings.PrinterName = UserPrinter

            ' --- DAILY REPORT PAGINATION ---
            AddHandler pDoc.PrintPage, AddressOf PrintPage_DailyReport_Thermal
            pDoc.Print()

        Catch ex As Exception
            MsgBox("Print Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the daily closing report. The fixed header and summary sections appear only while
    ''' m_DailyExpIndex is 0. Expense rows then run from the saved index until y passes 750, and the
    ''' net cash footer closes the report. A page that breaks resumes at y = 5 with the remaining
    ''' expense rows.
    ''' </summary>
    Private Sub PrintPage_DailyReport_Thermal(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        Dim pFontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim pFontBold As New Font("Consolas", 10, FontStyle.Bold) ' Monospace Bold
        Dim pFontSmall As New Font("Consolas", 9, FontStyle.Regular)

        Dim y As Integer = 10
        Dim sfCenter As New StringFormat() : sfCenter.Alignment = StringAlignment.Center
        Dim sfRight As New StringFormat() : sfRight.Alignment = StringAlignment.Far

        ' --- DYNAMIC PAGINATION SETUP ---
        Dim thermalMaxY As Integer = 750

        ' --- HEADER ---
        ' Only print header if this is the FIRST page.
        ' We use m_DailyExpIndex to track pagination.
        ' If index is 0, it means we haven't printed anything yet.

        If m_DailyExpIndex = 0 Then
            ' Header
            g.DrawString("DAILY CLOSING REPORT", pFontTitle, Brushes.Black, CSng(280 / 2), CSng(y), sfCenter)
            y += 25
            g.DrawString("Date: " & ReportDate.ToString("dd-MMM-yyyy"), pFontSmall, Brushes.Black, CSng(280 / 2), CSng(y), sfCenter)
            y += 20

            g.DrawLine(Pens.Black, 0, y, 280, y)
            y += 10

            ' SALES
            g.DrawString("--- SALES ---", pFontBold, Brushes.Black, 5, y)
            y += 20
            g.DrawString("Total Sales:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(Rep_Sales.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18

            ' Returns Block
            g.DrawString("Sales Returns:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(Rep_Return.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18
            g.DrawString("Net Sales:", pFontBold, Brushes.Black, 5, y)
            ' Net sales are computed here, as sales minus returns.
            g.DrawString((Rep_Sales - Rep_Return).ToString("N2"), pFontBold, Brushes.Black, 280, y, sfRight)
            y += 20

            g.DrawString("Bills Count:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(Rep_CountSales.ToString(), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18

            ' --- PURCHASE ---
            y += 10
            g.DrawString("--- PURCHASE ---", pFontBold, Brushes.Black, 5, y)
            y += 20
            g.DrawString("Total Purchase:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(Rep_Purch.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18

            ' --- CASH MOVEMENT ---
            y += 10
            g.DrawString("--- CASH MOVEMENT ---", pFontBold, Brushes.Black, 5, y)
            y += 20
            g.DrawString("(+) Rec. from Cust:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(Rep_Rec.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18
            g.DrawString("(-) Paid to Supp:", pFontSmall, Brushes.Black, 5, y)
            ' This line shows Rep_Paid; the Z report's supplier section uses Rep_SupPay instead.
            g.DrawString(Rep_Paid.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18
            g.DrawString("(-) Expenses:", pFontSmall, Brushes.Black, 5, y)
            g.DrawString(Rep_Exp.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
            y += 18
        Else
            ' Continuing from previous page
            y = 5
        End If

        ' --- EXPENSE BREAKDOWN ---
        If Rep_ExpTable IsNot Nothing AndAlso Rep_ExpTable.Rows.Count > 0 Then
            ' The breakdown title appears only before the first expense row, so continuation pages
            ' show rows only.
            If m_DailyExpIndex = 0 Then
                y += 5
                g.DrawString("- EXPENSE BREAKDOWN -", pFontSmall, Brushes.Black, CSng(280 / 2), CSng(y), sfCenter)
                y += 18
            End If

            For i As Integer = m_DailyExpIndex To Rep_ExpTable.Rows.Count - 1
                Dim r As DataRow = Rep_ExpTable.Rows(i)
                ' Each row shows its category, indented, with the description in brackets when
                ' present: category Fuel with description Van gives "  Fuel (Van)".
                Dim eCat As String = "  " & r("cat_name").ToString()
                If r("description").ToString() <> "" Then eCat &= " (" & r("description").ToString() & ")"
                ' amount must convert to Decimal. A NULL amount throws out of the handler, and
                ' PrintDailyReport reports the error.
                Dim eAmt As String = Convert.ToDecimal(r("amount")).ToString("N2")

                g.DrawString(eCat, pFontSmall, Brushes.Black, 5, y)
                g.DrawString(eAmt, pFontSmall, Brushes.Black, 280, y, sfRight)
                y += 15
                ' The index advances before the page check, so a row is never printed twice across
                ' pages.
                m_DailyExpIndex += 1

                If y > thermalMaxY Then
                    e.HasMorePages = True
                    Return
                End If
            Next
        End If

        ' --- FOOTER ---
        y += 10
        g.DrawLine(Pens.Black, 0, y, 280, y)
        y += 5

        g.DrawString("NET CASH:", pFontTitle, Brushes.Black, 5, y)
        ' Rep_Net is printed as supplied, not derived from the lines above.
        g.DrawString(Rep_Net.ToString("N2"), pFontTitle, Brushes.Black, 280, y, sfRight)
        y += 30

        g.DrawString("Generated: " & Now.ToString("HH:mm"), pFontSmall, Brushes.Gray, CSng(280 / 2), CSng(y), sfCenter)

        ' Reset index for next print
        m_DailyExpIndex = 0
        ' The index is cleared so the next job begins with the header.
        e.HasMorePages = False
    End Sub


    ''' <summary>
    ''' Works out a customer's balance before and after an invoice. The new balance is the
    ''' customer's current_balance. The old balance is that figure minus the invoice's credit part
    ''' (the only part posted to the customer) not covered by ledger payments, or plus it for a
    ''' return. A current balance of 500, a credit part of 300 and payments of 100 leave 200 unpaid,
    ''' so the old balance is 300 for a sale and 700 for a return. It opens its own connection
    ''' rather than using dbConn.
    ''' </summary>
    Public Sub GetTrueCustomerBalances(invNo As String, billAmount As Decimal, ByRef trueOldBal As Decimal, ByRef trueNewBal As Decimal)
        ' Blank these calculations entirely if the bill is for a cash customer
        trueNewBal = 0
        trueOldBal = 0
        ' Names containing CASH, in any case, return zeros without a query. The callers then hide
        ' or skip the balance lines.
        If PrintCustomer IsNot Nothing AndAlso PrintCustomer.ToUpper().Contains("CASH") Then Return
        Try


            ' The connection string is built from the saved settings; a blank port setting falls
            ' back to 3311.
            Dim port As String = If(String.IsNullOrEmpty(My.Settings.db_port), "3311", My.Settings.db_port)
            Dim connTemp As String = $"Server={My.Settings.db_server};Port={port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};"
            Using conn As New MySqlConnection(connTemp)
                conn.Open()
                ' Payments are summed from customer_ledger rows of type Payment whose reference_no
                ' starts with the invoice number. COALESCE makes "no payments" count as 0.
                Dim q As String = "SELECT c.current_balance, s.credit_amt, " &
                                  "(SELECT COALESCE(SUM(credit), 0) FROM customer_ledger WHERE reference_no LIKE CONCAT(@inv, '%') AND txn_type = 'Payment') as total_paid " &
                                  "FROM customers c JOIN sales_header s ON c.cust_id = s.cust_id WHERE s.invoice_no = @inv"
                Using cmd As New MySqlCommand(q, conn)
                    cmd.Parameters.AddWithValue("@inv", invNo)
                    Using rdr As MySqlDataReader = cmd.ExecuteReader()
                        ' With no matching invoice or customer row, both results stay at 0.
                        If rdr.Read() Then
                            Dim dNewBal As Decimal = If(IsDBNull(rdr("current_balance")), 0, Convert.ToDecimal(rdr("current_balance")))
                            Dim dCredit As Decimal = If(IsDBNull(rdr("credit_amt")), 0, Convert.ToDecimal(rdr("credit_amt")))
                            Dim dPaid As Decimal = If(IsDBNull(rdr("total_paid")), 0, Convert.ToDecimal(rdr("total_paid")))

                            ' Part of the bill not settled by payments
                            Dim netSaleTotal As Decimal = dCredit - dPaid

                            trueNewBal = dNewBal ' Absolute actual DB value

                            If IsReturnReceipt Then
                                ' For a Sales Return (Credit), the old balance was the balance before the credit.
                                trueOldBal = trueNewBal + netSaleTotal
                            Else
                                ' For a Sales Bill, the old balance was what they owed before the bill.
                                trueOldBal = trueNewBal - netSaleTotal
                            End If

                        End If
                    End Using
                End Using
            End Using
        Catch
            ' Fallback only if DB query fails
            trueNewBal = GetSafeDec(PrintOldBalance)
            If IsReturnReceipt Then
                ' On any failure, the old balance is rebuilt from the caller's billAmount and
                ' the customer balance loaded with the print data.
                trueOldBal = trueNewBal + billAmount
            Else
                trueOldBal = trueNewBal - billAmount
            End If
        End Try
    End Sub

    ' --- PRODUCT BARCODE LABEL ---
    Private BarcodeItemName As String = ""
    ''' <summary>
    ''' The label content is held in these fields between PrintProductBarcode and its page handler,
    ''' since the handler receives only the print event.
    ''' </summary>
    Private BarcodeArabicName As String = ""
    Private BarcodeCode As String = ""
    Private BarcodePrice As String = ""
    Private BarcodeProdDate As String = ""
    Private BarcodeExpDate As String = ""
    Private BarcodeIncludePrice As Boolean = True

    ''' <summary>
    ''' Prints qty copies of a 60 by 35 mm product label on the configured barcode printer. A
    ''' missing printer setting or a blank barcode stops with a message before anything is sent.
    ''' </summary>
    Public Sub PrintProductBarcode(name As String, arName As String, bcode As String, price As String, qty As Integer, Optional prodDate As String = "", Optional expDate As String = "", Optional showPrice As Boolean = True)
        If String.IsNullOrEmpty(My.Settings.BarcodePrinter) Then
            MsgBox("Barcode printer is not configured. Please set it in Settings.", MsgBoxStyle.Exclamation)
            Return
        End If

        BarcodeItemName = name
        BarcodeArabicName = arName
        BarcodeCode = bcode
        BarcodePrice = price
        BarcodeProdDate = prodDate
        BarcodeExpDate = expDate
        BarcodeIncludePrice = showPrice

        If String.IsNullOrWhiteSpace(bcode) Then
            MsgBox("Item does not have a barcode.", MsgBoxStyle.Exclamation)
            Return
        End If

        Try
            Dim pDoc As New PrintDocument()
            AddHandler pDoc.PrintPage, AddressOf PrintPage_ProductBarcode
            ' Label size 60x35 mm
            pDoc.DefaultPageSettings.PaperSize = New PaperSize("60x35", 236, 137)
            pDoc.PrinterSettings.PrinterName = My.Settings.BarcodePrinter
            ' Copies is a Short, so a qty above 32767 overflows, and the catch below reports it.
            pDoc.PrinterSettings.Copies = CShort(qty)
            pDoc.Print()
        Catch ex As Exception
            MsgBox("Error printing barcode: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one label. Every part is measured first so the whole stack (name, Arabic name,
    ''' barcode, code text, dates and price) can be centred vertically in the 137-unit height. The
    ''' parts are then drawn top to bottom in the same order and with the same heights.
    ''' </summary>
    Private Sub PrintPage_ProductBarcode(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None
        g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Dim fName As New Font("Arial", 8, FontStyle.Bold)
        Dim fCode As New Font("Arial", 8, FontStyle.Bold)
        Dim fArabic As New Font("Arial", 9, FontStyle.Bold)
        Dim fCurrency As New Font("Arial", 8, FontStyle.Bold)
        Dim fPrice As New Font("Arial", 18, FontStyle.Bold)
        Dim fDate As New Font("Arial", 7, FontStyle.Regular)

        Dim labelW As Integer = 236
        Dim totalH As Single = 0
        Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}

        Dim itemName As String = BarcodeItemName.Trim().ToUpper()
        Dim arabicName As String = BarcodeArabicName.Trim()
        Dim code As String = BarcodeCode.Trim()
        Dim codeStr As String = "*" & code & "*"
        Dim priceTxt As String = BarcodePrice.Trim()

        ' --- Measure the content to center it vertically ---
        Dim szName As SizeF = g.MeasureString(itemName, fName, labelW)
        totalH += szName.Height

        Dim szArabic As New SizeF(0, 0)
        If arabicName <> "" Then
            szArabic = g.MeasureString(arabicName, fArabic, labelW)
            totalH += szArabic.Height + 1
        End If

        totalH += 2
        ' 35 units are reserved for the barcode, matching the step taken after drawing it.
        totalH += 35 ' Barcode

        Dim szCode As SizeF = g.MeasureString(code, fCode, labelW)
        totalH += szCode.Height

        Dim szProd As New SizeF(0, 0)
        If BarcodeProdDate <> "" Then
            szProd = g.MeasureString("PROD: " & BarcodeProdDate, fDate, labelW)
            totalH += szProd.Height
        End If

        Dim szExp As New SizeF(0, 0)
        If BarcodeExpDate <> "" Then
            szExp = g.MeasureString("EXP: " & BarcodeExpDate, fDate, labelW)
            totalH += szExp.Height
        End If

        Dim szPrice As New SizeF(0, 0)
        Dim szVat As New SizeF(0, 0)
        If BarcodeIncludePrice Then
            szPrice = g.MeasureString(priceTxt, fPrice)
            totalH += szPrice.Height + 1
            szVat = g.MeasureString("(Inc. VAT)", fDate, labelW)
            totalH += szVat.Height
        End If

        ' The vertical start is half the unused height: content 117 units tall starts at (137 −
        ' 117) / 2 = 10. Content taller than the label starts at 2 and runs off the bottom.
        Dim yPos As Single = (137 - totalH) / 2
        If yPos < 2 Then yPos = 2

        ' --- Item name ---
        g.DrawString(itemName, fName, Brushes.Black, New RectangleF(0, yPos, labelW, szName.Height + 2), sfCenter)
        yPos += szName.Height

        If arabicName <> "" Then
            g.DrawString(arabicName, fArabic, Brushes.Black, New RectangleF(0, yPos, labelW, szArabic.Height + 2), sfCenter)
            yPos += szArabic.Height + 1
        End If

        yPos += 2

        ' --- Barcode (Code 39 font, scaled to fit the label) ---
        Try
            Dim fBarcode As New Font("3 of 9 Barcode", 14, FontStyle.Regular)
            ' The graphics state is saved so that the translate and scale used for the barcode are
            ' undone before the text below is drawn.
            Dim state As System.Drawing.Drawing2D.GraphicsState = g.Save()
            Dim bcW As Single = g.MeasureString(codeStr, fBarcode).Width
            Dim scaleX As Single = 1
            ' Wide codes are squeezed horizontally to the 236-unit label width: a measured width
            ' of 300 gives scaleX = 236 / 300 ≈ 0.79. Narrower codes keep a scale of 1 and are
            ' centred, so one 150 wide starts at (236 − 150) / 2 = 43.
            If bcW > labelW Then scaleX = labelW / bcW
            g.TranslateTransform((labelW - bcW * scaleX) / 2, yPos)
            ' Doubling the vertical scale makes the 14-point bars twice as tall without widening
            ' them.
            g.ScaleTransform(scaleX, 2)
            g.DrawString(codeStr, fBarcode, Brushes.Black, 0, 0)
            g.Restore(state)
            yPos += 35
        Catch ex As Exception
            ' Plain text replaces the barcode when creating the font or drawing throws, and it
            ' takes 15 units instead of 35.
            g.DrawString("BC: " & code, fCode, Brushes.Black, New RectangleF(0, yPos, labelW, 15), sfCenter)
            yPos += 15
        End Try

        g.DrawString(code, fCode, Brushes.Black, New RectangleF(0, yPos, labelW, szCode.Height), sfCenter)
        yPos += szCode.Height

        If BarcodeProdDate <> "" Then
            g.DrawString("PROD: " & BarcodeProdDate, fDate, Brushes.Black, New RectangleF(0, yPos, labelW, szProd.Height), sfCenter)
            yPos += szProd.Height
        End If

        If BarcodeExpDate <> "" Then
            g.DrawString("EXP: " & BarcodeExpDate, fDate, Brushes.Black, New RectangleF(0, yPos, labelW, szExp.Height), sfCenter)
            yPos += szExp.Height
        End If

        ' --- Price ---
        If BarcodeIncludePrice Then
            ' AED and the price are centred as one group, whose width is the currency width + 4 +
            ' the price width. The smaller currency text is lowered to sit near the bottom of the
            ' larger price text.
            Dim szCur As SizeF = g.MeasureString("AED", fCurrency)
            Dim szPriceTxt As SizeF = g.MeasureString(priceTxt, fPrice)
            Dim totalW As Single = szCur.Width + 4 + szPriceTxt.Width
            Dim startX As Single = (labelW - totalW) / 2
            g.DrawString("AED", fCurrency, Brushes.Black, startX, yPos + (szPriceTxt.Height - szCur.Height - 4))
            g.DrawString(priceTxt, fPrice, Brushes.Black, startX + szCur.Width + 2, yPos)
            yPos += szPriceTxt.Height
            g.DrawString("(Inc. VAT)", fDate, Brushes.Black, New RectangleF(0, yPos, labelW, szVat.Height), sfCenter)
        End If

        e.HasMorePages = False
    End Sub

    ' --- AMOUNT IN WORDS ---
    Public Function NumberToWords(number As Decimal) As String
        ' Spells an amount in English words, with fils for the fraction and a trailing "Only":
        ' 1234.5 gives "One Thousand Two Hundred Thirty Four and Fifty Fils Only". Zero returns
        ' "Zero" without "Only". A negative amount gets a "Minus " prefix before its spelled
        ' absolute value.
        If number = 0 Then
            Return "Zero"
        ElseIf number < 0 Then
            Return "Minus " & NumberToWords(Math.Abs(number))
        End If

        Dim words As String = ""
        Dim intPart As Long = Convert.ToInt64(Math.Truncate(number))
        ' Fils are the fraction times 100, rounded. 12.345 gives 34.5, which rounds to 34 under
        ' Math.Round's default round-half-to-even rule.
        Dim fils As Integer = Convert.ToInt32(Math.Round((number - intPart) * 100))

        ' A whole part of 0 is skipped, so 0.75 reads "Seventy Five Fils Only".
        If intPart > 0 Then words = NumberToWordsInt(intPart)

        If fils > 0 Then
            If words <> "" Then words &= " and "
            words = words & NumberToWordsInt(fils) & " Fils"
        End If

        Return words & " Only"
    End Function

    ''' <summary>
    ''' Spells a whole number below one billion recursively. It splits at a hundred, a thousand and
    ''' a million and spells the quotient and remainder separately: 1234 is "One" + " Thousand" + "
    ''' " + "Two Hundred Thirty Four". Both 0 and values of a billion or more return an empty
    ''' string.
    ''' </summary>
    Private Function NumberToWordsInt(number As Long) As String
        If number = 0 Then
            Return ""
        ElseIf number < 20 Then
            Dim ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten", "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
            Return ones(CInt(number))
        ElseIf number < 100 Then
            Dim tens() As String = {"", "Ten", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}
            ' Tens and units are joined with a space and no hyphen: 47 gives "Forty Seven", and 40
            ' gives "Forty" alone.
            Return tens(CInt(number \ 10)) & If(number Mod 10 > 0, " " & NumberToWordsInt(number Mod 10), "")
        ElseIf number < 1000 Then
            Return NumberToWordsInt(number \ 100) & " Hundred" & If(number Mod 100 > 0, " " & NumberToWordsInt(number Mod 100), "")
        ElseIf number < 1000000 Then
            Return NumberToWordsInt(number \ 1000) & " Thousand" & If(number Mod 1000 > 0, " " & NumberToWordsInt(number Mod 1000), "")
        ElseIf number < 1000000000 Then
            Return NumberToWordsInt(number \ 1000000) & " Million" & If(number Mod 1000000 > 0, " " & NumberToWordsInt(number Mod 1000000), "")
        Else
            Return ""
        End If
    End Function

    ' --- KOT PRINTING MODULE (Dedicated Tool) ---
    Public Sub PrintKOT(invoiceID As Integer, Optional isUpdate As Boolean = False)
        ' Prints one ticket per kitchen printer for a restaurant order, reading everything from
        ' the database. The header and each kitchen's lines travel to PrintPage_KOT through the
        ' m_KOT fields, which are refreshed for each kitchen before its ticket prints. isUpdate
        ' only changes the banner at the top of the ticket.
        Try
            ' Store update status for layout use
            m_KOTIsUpdate = isUpdate
            If ConnectDB() = False Then Exit Sub

            ' 1. Check for "PENDING" status (Live Mode)
            ' If specific pending rows exist, we ONLY print those.
            ' If no pending rows exist (Re-print mode), we print ALL.
            Dim hasPending As Boolean = False
            Dim chk As New MySqlCommand("SELECT COUNT(*) FROM restaurant_kot_details WHERE kot_id=" & invoiceID & " AND kot_status='PENDING'", dbConn)
            hasPending = (Convert.ToInt32(chk.ExecuteScalar()) > 0)

            ' cond restricts every later query to pending lines when there are any. In reprint
            ' mode it is empty, so all lines match.
            Dim cond As String = ""
            If hasPending Then
                cond = " AND d.kot_status='PENDING'"
            End If

            ' 2. Get Header Info
            Dim strH As String = "SELECT h.service_mode as sale_type, h.kot_no as invoice_no, t.table_name, c.name as cust_name, c.phone as cust_phone " &
                                 "FROM restaurant_kot_master h " &
                                 "LEFT JOIN dining_tables t ON h.table_id = t.table_id " &
                                 "LEFT JOIN customers c ON h.cust_id = c.cust_id " &
                                 "WHERE h.kot_id=" & invoiceID

            ' This reader is closed explicitly below, before the adapters query the same dbConn,
            ' because the connection serves one open reader at a time. If no header row is found,
            ' the previous order's m_KOT header values stay in place.
            Dim reader As MySqlDataReader = New MySqlCommand(strH, dbConn).ExecuteReader()
            If reader.Read() Then
                m_KOTType = reader("sale_type").ToString()
                ' A missing table prints "-", and a missing kot_no falls back to the numeric order
                ' id.
                m_KOTTable = If(IsDBNull(reader("table_name")), "-", reader("table_name").ToString())
                m_KOTNo = If(IsDBNull(reader("invoice_no")), invoiceID.ToString(), reader("invoice_no").ToString())
                m_KOTCustName = If(IsDBNull(reader("cust_name")), "", reader("cust_name").ToString())
                m_KOTCustPhone = If(IsDBNull(reader("cust_phone")), "", reader("cust_phone").ToString())
            End If
            reader.Close()

            ' 3. Detect Kitchens and Printer Assignments
            Dim kSql As String = "SELECT DISTINCT   (CASE WHEN d.kitchen_id > 0 THEN d.kitchen_id         WHEN p.kitchen_id > 0 THEN p.kitchen_id         ELSE IFNULL(c.kitchen_id, 0) END) as target_kid,   kl.printer_name, kl.location_name " &
                                 "FROM restaurant_kot_details d " &
                                 "JOIN products p ON d.prod_id = p.prod_id " &
                                 "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                 "JOIN kitchen_locations kl ON kl.kitchen_id = (CASE WHEN d.kitchen_id > 0 THEN d.kitchen_id WHEN p.kitchen_id > 0 THEN p.kitchen_id ELSE IFNULL(c.kitchen_id, 0) END) " &
                                 "WHERE d.kot_id=" & invoiceID & cond

            ' Each line's kitchen is resolved in priority order: the line's own kitchen_id if
            ' above 0, else the product's, else the category's, else 0. A line with 0 whose
            ' product has 3 goes to kitchen 3. The inner join to kitchen_locations drops lines
            ' whose resolved kitchen has no location row, so they never print. DISTINCT yields one
            ' row per kitchen and printer.
            Dim dtK As New DataTable()
            Dim daK As New MySqlDataAdapter(kSql, dbConn)
            daK.Fill(dtK)

            For Each rowK As DataRow In dtK.Rows
                ' target_kid is converted to Integer implicitly under Option Strict Off.
                Dim tKid As Integer = rowK("target_kid")
                Dim tPrin As String = rowK("printer_name").ToString()
                m_KOTKitchenName = rowK("location_name").ToString()

                ' 4. Fetch Items for this kitchen
                Dim iSql As String = "SELECT d.id as detail_id, d.prod_id, p.item_name, p.arabic_name, d.qty, pv.variant_name, d.note AS remarks " &
                                     "FROM restaurant_kot_details d " &
                                     "JOIN products p ON d.prod_id = p.prod_id " &
                                     "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                     "LEFT JOIN product_variants pv ON d.variant_id = pv.variant_id " &
                                     "WHERE d.kot_id=" & invoiceID & cond & " AND (CASE WHEN d.kitchen_id > 0 THEN d.kitchen_id WHEN p.kitchen_id > 0 THEN p.kitchen_id ELSE IFNULL(c.kitchen_id, 0) END) = " & tKid

                ' The item query repeats the same kitchen expression and cond, so each ticket
                ' holds exactly the lines its kitchen row was found from.
                m_KOTItems = New DataTable()
                Dim daI As New MySqlDataAdapter(iSql, dbConn)
                daI.Fill(m_KOTItems)

                If m_KOTItems.Rows.Count > 0 Then
                    Dim pDoc As New PrintDocument()
                    AddHandler pDoc.PrintPage, AddressOf PrintPage_KOT
                    ' For a virtual printer this opens the preview, and the lines below are marked
                    ' only after the dialog closes.
                    PrintOrPreview(pDoc, tPrin)

                    ' Mark items as PRINTED if we were in LIVE mode
                    If hasPending Then
                        ' Lines are marked PRINTED one UPDATE per detail id, after their kitchen's
                        ' ticket was sent. If printing throws, the outer catch ends the run, and
                        ' these lines stay PENDING for the next one.
                        For Each item As DataRow In m_KOTItems.Rows
                            ExecuteSQL(dbConn, "UPDATE restaurant_kot_details SET kot_status='PRINTED' WHERE id=" & item("detail_id"))
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            MsgBox("KOT Error: " & ex.Message)
        Finally
            DisconnectDB()
        End Try
    End Sub

    ''' <summary>
    ''' Estimates the payment history height: the measured company names, then fixed steps that
    ''' match the layout, then 15 per grid row and 55 for the footer. The fixed steps are 25 = 20 +
    ''' 5 for the title, 40 = 15 + 20 + 5 for the entity and period, and 20 = 15 + 5 for the table
    ''' header.
    ''' </summary>
    Private Function CalculatePaymentHistoryHeight(g As Graphics) As Integer
        Dim pFontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim pFontSmall As New Font("Consolas", 9, FontStyle.Bold)

        Dim y As Integer = 10
        Dim printW As Integer = 280

        ' Company Name
        Dim coName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim s1 As SizeF = g.MeasureString(coName, pFontTitle, printW)
        y += CInt(s1.Height) + 5

        ' ARABIC NAME HEADER
        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim s2 As SizeF = g.MeasureString(GlobalCompanyNameArabic, New Font("Arial", 13, FontStyle.Bold), printW)
            y += CInt(s2.Height) + 5
        End If

        ' Header (Payment Report, Entity, Period)
        y += 25 ' Title
        y += 40 ' Entity + Period

        y += 20 ' Table Header

        ' Rows
        If PrintHist_Grid IsNot Nothing Then
            ' Counts every grid row, including the new-row placeholder that the printer skips.
            For i As Integer = 0 To PrintHist_Grid.Rows.Count - 1
                y += 15
            Next
        End If

        ' Footer
        y += 55

        Return y
    End Function


    Private m_DailyExpIndex As Integer = 0

    ' --- PAYMENT RECEIPT (Thermal) ---
    Public PayRec_No As String = ""
    ''' <summary>
    ''' Payment slip data shared between ExecutePaymentThermalPrint and its page handler, which
    ''' receives only the print event.
    ''' </summary>
    Public PayRec_Date As Date = Now
    Public PayRec_CustName As String = ""
    Public PayRec_Amount As Decimal = 0
    Public PayRec_Mode As String = ""
    Public PayRec_Remarks As String = ""

    ''' <summary>
    ''' Prints a thermal payment slip, shares it as an image, or both. Each path sizes the slip with
    ''' CalculatePaymentSlipHeight and draws it with PrintPage_Payment_Thermal. Printing sets a
    ''' custom paper size; sharing renders to a 300-pixel-wide bitmap. doPrint and doShare are
    ''' independent, so both, one or neither may run.
    ''' </summary>
    Public Sub ExecutePaymentThermalPrint(receiptNo As String, custName As String, amount As Decimal, pDate As Date, pMode As String, remarks As String, doPrint As Boolean, doShare As Boolean, filePath As String)
        ' Store data globally
        PayRec_No = receiptNo
        PayRec_Date = pDate
        PayRec_CustName = custName
        PayRec_Amount = amount
        PayRec_Mode = pMode
        PayRec_Remarks = remarks


        LoadGlobalCompanySettings()

        If doPrint Then
            Try
                Dim pDoc As New PrintDocument()
                If UserPrinter <> "" Then pDoc.PrinterSettings.PrinterName = UserPrinter
                ' Measured with a screen Graphics, as the share branch below does. The paper is then
                ' 280 by the height + 50 in hundredths of an inch, so an estimate of 420 gives a 2.8
                ' by 4.7 inch page.
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    Dim totalHeight As Integer = CalculatePaymentSlipHeight(g)
                    pDoc.DefaultPageSettings.PaperSize = New PaperSize("Custom", 280, totalHeight + 50)
                End Using
                AddHandler pDoc.PrintPage, AddressOf PrintPage_Payment_Thermal
                pDoc.Print()
            Catch ex As Exception
                MsgBox("Printer Error: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If

        If doShare Then
            Try
                Dim finalHeight As Integer = 500
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    finalHeight = CalculatePaymentSlipHeight(g)
                End Using

                Using bmp As New Bitmap(300, finalHeight + 50)
                    Using gg As Graphics = Graphics.FromImage(bmp)
                        gg.Clear(Color.White)
                        gg.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit

                        Dim b As New Rectangle(0, 0, 300, finalHeight + 50)
                        Dim ev As New PrintPageEventArgs(gg, b, b, New PageSettings())
                        PrintPage_Payment_Thermal(Nothing, ev)
                    End Using

                    ' The file is written only when a path is given and the SaveBillsLocally
                    ' setting is on. The clipboard copy happens either way.
                    If filePath <> "" AndAlso My.Settings.SaveBillsLocally Then
                        bmp.Save(filePath, System.Drawing.Imaging.ImageFormat.Png)
                    End If

                    Try
                        Clipboard.SetImage(bmp)
                    Catch
                    End Try
                End Using
            Catch ex As Exception
                MsgBox("Error generating WhatsApp image: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Height estimate: the measured company name, Arabic name and address, then 325 units of fixed
    ''' blocks (65 + 120 + 30 + 50 + 60) for the details, amount, balances and footer.
    ''' </summary>
    Private Function CalculatePaymentSlipHeight(g As Graphics) As Integer
        Dim y As Integer = 10
        Dim pFontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim pFontSmall As New Font("Consolas", 8, FontStyle.Regular)
        Dim pFontAmount As New Font("Arial", 14, FontStyle.Bold)
        Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}

        ' Company Name
        Dim coName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim s1 As SizeF = g.MeasureString(coName, pFontTitle, 280, sfCenter)
        y += s1.Height + 5

        ' Arabic Name
        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim fAr As New Font("Arial", 13, FontStyle.Bold)
            Dim s2 As SizeF = g.MeasureString(GlobalCompanyNameArabic, fAr, 280, sfCenter)
            y += s2.Height + 5
        End If

        ' Address
        Dim sAddr As String = If(GlobalAddress = "", "Dubai, UAE", GlobalAddress)
        Dim s3 As SizeF = g.MeasureString(sAddr, pFontSmall, 280, sfCenter)
        y += s3.Height + 5

        y += 65
        y += 120
        y += 30
        y += 50
        y += 60

        Return y
    End Function

    ''' <summary>
    ''' Draws the payment slip from the PayRec fields: header, receipt details and the received
    ''' amount, then the balances before and after the payment, looked up live by customer name.
    ''' </summary>
    Private Sub PrintPage_Payment_Thermal(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        Dim pFontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim pFontArabic As New Font("Arial", 13, FontStyle.Bold)
        Dim pFontSmall As New Font("Consolas", 8, FontStyle.Regular)
        Dim pFontBold As New Font("Consolas", 9, FontStyle.Bold)
        Dim pFontAmount As New Font("Arial", 14, FontStyle.Bold)

        Dim y As Integer = 10
        Dim centerX As Integer = 140
        Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat With {.Alignment = StringAlignment.Far}

        ' --- HEADER ---
        Dim coName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim s1 As SizeF = g.MeasureString(coName, pFontTitle, 280, sfCenter)
        g.DrawString(coName, pFontTitle, Brushes.Black, New RectangleF(0, y, 280, s1.Height), sfCenter)
        y += CInt(s1.Height) + 5

        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim s2 As SizeF = g.MeasureString(GlobalCompanyNameArabic, pFontArabic, 280, sfCenter)
            g.DrawString(GlobalCompanyNameArabic, pFontArabic, Brushes.Black, New RectangleF(0, y, 280, s2.Height), sfCenter)
            y += CInt(s2.Height) + 5
        End If

        g.DrawString("PAYMENT RECEIPT / سند قبض", pFontBold, Brushes.Black, centerX, y, sfCenter)
        y += 25
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        ' --- RECEIPT DETAILS ---
        g.DrawString("Receipt No: " & PayRec_No, pFontSmall, Brushes.Black, 5, y)
        y += 15
        g.DrawString("Time Date: " & PayRec_Date.ToString("dd-MMM-yyyy HH:mm"), pFontSmall, Brushes.Black, 5, y)
        y += 18
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        ' --- CUSTOMER ---
        g.DrawString("Customer / العميل:", pFontSmall, Brushes.Black, 5, y)
        y += 15
        g.DrawString(PayRec_CustName, pFontBold, Brushes.Black, 5, y)
        y += 20
        g.DrawString("Pay Mode / طريقة الدفع: " & PayRec_Mode, pFontSmall, Brushes.Black, 5, y)
        y += 20

        If PayRec_Remarks <> "" Then
            g.DrawString("Remarks: " & PayRec_Remarks, pFontSmall, Brushes.Black, 5, y)
            y += 20
        End If

        ' --- AMOUNT ---
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 10
        g.DrawString("AMOUNT RECEIVED / المبلغ المستلم:", pFontBold, Brushes.Black, centerX, y, sfCenter)
        y += 20
        g.DrawString("AED " & PayRec_Amount.ToString("N2"), pFontAmount, Brushes.Black, centerX, y, sfCenter)
        y += 30

        ' --- BALANCE (current balance already includes this payment) ---
        Dim remainingBal As Decimal = 0
        Dim balLoaded As Boolean = False
        Try
            Dim port As String = If(String.IsNullOrEmpty(My.Settings.db_port), "3311", My.Settings.db_port)
            Dim connTemp As String = $"Server={My.Settings.db_server};Port={port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};"
            Using conn As New MySqlConnection(connTemp)
                conn.Open()
                ' The lookup uses the exact customer name. If several customers share that name,
                ' ExecuteScalar returns the first row's balance. No match leaves the balance at
                ' 0; an error leaves the balance lines off the slip.
                Dim cmd As New MySqlCommand("SELECT current_balance FROM customers WHERE name = @name", conn)
                cmd.Parameters.AddWithValue("@name", PayRec_CustName)
                Dim result As Object = cmd.ExecuteScalar()
                balLoaded = True
                If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                    remainingBal = Convert.ToDecimal(result)
                End If
            End Using
        Catch
        End Try

        ' The previous balance is rebuilt by adding the payment back: 300.00 remaining after a
        ' 200.00 payment shows a previous balance of 500.00. The balance lines are drawn only
        ' when the lookup ran.
        Dim prevBal As Decimal = remainingBal + PayRec_Amount

        If balLoaded Then
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5
        g.DrawString("Prev Balance / الرصيد السابق:", pFontSmall, Brushes.Black, 5, y)
        g.DrawString(prevBal.ToString("N2"), pFontSmall, Brushes.Black, 280, y, sfRight)
        y += 18
        g.DrawString("Remaining / الرصيد المتبقي:", pFontBold, Brushes.Black, 5, y)
        g.DrawString(remainingBal.ToString("N2"), pFontBold, Brushes.Black, 280, y, sfRight)
        y += 25
        End If

        ' --- FOOTER ---
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 10
        g.DrawString("Authorized Signatory", pFontSmall, Brushes.Black, 280, y, sfRight)
        y += 20

        Dim footTxt As String = If(GlobalFooter = "", "Thank You!", GlobalFooter)
        g.DrawString(footTxt, pFontSmall, Brushes.Black, New RectangleF(10, y, 260, 50), sfCenter)
    End Sub

    ''' <summary>
    ''' Prints the payments listed in a DataGridView on the thermal printer. The arguments are kept
    ''' in module fields because the page handler runs once per page and receives only the print
    ''' event. m_HistRowIndex is reset so the list starts at the first row. An EntID of 0 means the
    ''' grid lists several customers or suppliers.
    ''' </summary>
    Public Sub PrintPaymentHistory_Thermal(FromD As Date, ToD As Date, EntName As String, EntID As Integer, Grid As DataGridView, pType As String)
        ' Global variables to persist across pages
        PrintHist_From = FromD
        PrintHist_To = ToD
        PrintHist_EntityName = EntName
        PrintHist_EntityID = EntID
        PrintHist_Grid = Grid
        PrintHist_Type = pType
        m_HistRowIndex = 0

        LoadGlobalCompanySettings()

        Try
            Dim pDoc As New PrintDocument()
            If UserPrinter <> "" Then pDoc.PrinterSettings.PrinterName = UserPrinter

            AddHandler pDoc.PrintPage, AddressOf PrintPage_PaymentHistory_Thermal
            pDoc.Print()
        Catch ex As Exception
            MsgBox("Printer Error: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub



    ' --- PAYMENT HISTORY THERMAL PRINT ---
    Private m_HistRowIndex As Integer = 0
    ''' <summary>
    ''' PrintHist_Type chooses the customer or supplier wording and balance table: CUSTOMER for
    ''' customers, any other value for suppliers.
    ''' </summary>
    Private PrintHist_From, PrintHist_To As Date
    Private PrintHist_EntityName As String
    Private PrintHist_EntityID As Integer
    Private PrintHist_Grid As DataGridView
    Private PrintHist_Type As String

    ''' <summary>
    ''' Draws the payment history across pages. The title block appears only on the first page,
    ''' while the table header repeats on every page. Grid rows run from m_HistRowIndex until y
    ''' passes 750, and the balance and print time follow the last row.
    ''' </summary>
    Private Sub PrintPage_PaymentHistory_Thermal(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics
        Dim pFontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim pFontArabic As New Font("Arial", 13, FontStyle.Bold)
        Dim pFontSmall As New Font("Consolas", 8, FontStyle.Regular)
        Dim pFontBold As New Font("Consolas", 9, FontStyle.Bold)
        Dim pFontTiny As New Font("Consolas", 7, FontStyle.Regular)

        Dim centerX As Integer = 140
        Dim printW As Integer = 280
        Dim y As Integer = 10
        Dim sfCenter As New StringFormat With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat With {.Alignment = StringAlignment.Far}

        ' Rows stop at 750 per page. With a single entity the second column holds mode and
        ' reference from x = 80; listing all entities, it holds the name from x = 120.
        Dim thermalMaxY As Integer = 750
        ' Second column is wider when listing all entities
        Dim col2X As Integer = If(PrintHist_EntityID = 0, 120, 80)

        If m_HistRowIndex = 0 Then
            ' --- HEADER ---
            Dim coName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
            Dim s1 As SizeF = g.MeasureString(coName, pFontTitle, printW, sfCenter)
            g.DrawString(coName, pFontTitle, Brushes.Black, New RectangleF(0, y, printW, s1.Height), sfCenter)
            y += CInt(s1.Height) + 5

            If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
                Dim s2 As SizeF = g.MeasureString(GlobalCompanyNameArabic, pFontArabic, printW, sfCenter)
                g.DrawString(GlobalCompanyNameArabic, pFontArabic, Brushes.Black, New RectangleF(0, y, printW, s2.Height), sfCenter)
                y += CInt(s2.Height) + 5
            End If

            Dim title As String = If(PrintHist_Type = "CUSTOMER", "CUSTOMER PAYMENT HISTORY", "SUPPLIER PAYMENT HISTORY")
            g.DrawString(title, pFontBold, Brushes.Black, centerX, y, sfCenter)
            y += 20
            g.DrawLine(Pens.Black, 5, y, printW, y)
            y += 5

            g.DrawString(If(PrintHist_Type = "CUSTOMER", "Customer: ", "Supplier: ") & PrintHist_EntityName, pFontBold, Brushes.Black, 5, y)
            y += 15
            g.DrawString("Period: " & PrintHist_From.ToString("dd-MM-yyyy") & " to " & PrintHist_To.ToString("dd-MM-yyyy"), pFontSmall, Brushes.Black, 5, y)
            y += 20
            g.DrawLine(Pens.Black, 5, y, printW, y)
            y += 5
        Else
            ' Continuing from previous page
            y = 5
        End If

        ' --- TABLE HEADER ---
        g.DrawString("Date", pFontBold, Brushes.Black, 5, y)
        g.DrawString(If(PrintHist_EntityID = 0, "Name/Mode", "Mode/Ref"), pFontBold, Brushes.Black, col2X, y)
        g.DrawString("Amount", pFontBold, Brushes.Black, printW - 5, y, sfRight)
        y += 15
        g.DrawLine(Pens.Black, 5, y, printW, y)
        y += 5

        ' --- ROWS ---
        For i As Integer = m_HistRowIndex To PrintHist_Grid.Rows.Count - 1
            Dim row As DataGridViewRow = PrintHist_Grid.Rows(i)
            ' The grid's new-row placeholder is skipped but still counted, so the index stays
            ' aligned with the grid rows.
            If row.IsNewRow Then
                m_HistRowIndex += 1
            Else
                ' Date and Amount are read without a guard, so the grid must have columns with
                ' those names. A missing one throws out of the handler into the caller's error
                ' message.
                Dim dateVal As Object = row.Cells("Date").Value
                ' Non-date values print blank and non-numeric amounts print as 0.00. Dates are
                ' shortened to day and month.
                Dim dateStr As String = If(IsDate(dateVal), Convert.ToDateTime(dateVal).ToString("dd-MMM"), "")
                Dim amtVal As Object = row.Cells("Amount").Value
                Dim amt As Decimal = If(IsNumeric(amtVal), Convert.ToDecimal(amtVal), 0D)

                Dim payMode As String = ""
                ' Optional columns are read inside empty catches, so a missing column or a null
                ' value leaves the text blank.
                Try
                    payMode = row.Cells("Mode").Value.ToString()
                Catch
                End Try

                Dim refText As String = ""
                If PrintHist_EntityID = 0 Then
                    Try
                        ' All-entity mode shows the customer or supplier name, cut to 15
                        ' characters.
                        refText = row.Cells(If(PrintHist_Type = "CUSTOMER", "Customer", "Supplier")).Value.ToString()
                    Catch
                    End Try
                    If refText.Length > 15 Then refText = refText.Substring(0, 15)
                Else
                    Try
                        refText = row.Cells("Rec #").Value.ToString()
                    Catch
                    End Try
                    ' Single-entity mode prefers the receipt number and falls back to the remarks.
                    ' The text is cut to 15 characters and prefixed with the payment mode, as in
                    ' "Cash / RCP-0042".
                    If refText = "" Then
                        Try
                            refText = row.Cells("Remarks").Value.ToString()
                        Catch
                        End Try
                    End If
                    If refText.Length > 15 Then refText = refText.Substring(0, 15)
                    refText = payMode & " / " & refText
                End If

                g.DrawString(dateStr, pFontTiny, Brushes.Black, 5, y)
                g.DrawString(refText, pFontTiny, Brushes.Black, col2X, y)
                g.DrawString(amt.ToString("N2"), pFontTiny, Brushes.Black, printW - 5, y, sfRight)
                y += 15
                m_HistRowIndex += 1

                If y > thermalMaxY Then
                    e.HasMorePages = True
                    Return
                End If
            End If
        Next

        ' --- CURRENT BALANCE (single entity only) ---
        If PrintHist_EntityID > 0 Then
            ' The balance comes from a fresh query on its own connection:
            ' customers.current_balance or suppliers.balance, depending on PrintHist_Type. Errors
            ' leave it at 0.00.
            Dim curBal As Decimal = 0
            Try
                Dim port As String = If(String.IsNullOrEmpty(My.Settings.db_port), "3311", My.Settings.db_port)
                Dim connTemp As String = $"Server={My.Settings.db_server};Port={port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};"
                Using conn As New MySqlConnection(connTemp)
                    conn.Open()
                    Dim q As String = If(PrintHist_Type = "CUSTOMER", "SELECT current_balance FROM customers WHERE cust_id = @id", "SELECT balance FROM suppliers WHERE supp_id = @id")
                    Dim cmd As New MySqlCommand(q, conn)
                    cmd.Parameters.AddWithValue("@id", PrintHist_EntityID)
                    Dim result As Object = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                        curBal = Convert.ToDecimal(result)
                    End If
                End Using
            Catch
            End Try

            g.DrawLine(Pens.Black, 5, y, printW, y)
            y += 5
            g.DrawString("CURRENT BALANCE:", pFontBold, Brushes.Black, 5, y)
            g.DrawString(curBal.ToString("N2"), pFontBold, Brushes.Black, printW, y, sfRight)
            y += 25
        End If

        g.DrawString("Printed On: " & Now.ToString("dd-MMM-yyyy HH:mm"), pFontTiny, Brushes.Black, centerX, y, sfCenter)

        ' Reset index for next print
        m_HistRowIndex = 0
        ' The index was cleared just above, so the next job starts with the title block.
        e.HasMorePages = False
    End Sub

    ' --- Z REPORT THERMAL PRINT ---
    Private Function CalculateZReportHeight(g As Graphics) As Integer
        ' Dry-run height of PrintPage_ZReport_Thermal
        Dim y As Integer = 10

        ' Setup Fonts
        Dim pFontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim pFontBold As New Font("Arial", 9, FontStyle.Bold)

        ' A fixed estimate for the Z report: 10 + 55 + 135 + 90 + 90 + 75 + 75 + 70 = 600 units,
        ' whatever the data.
        Return y + 55 + 135 + 90 + 90 + 75 + 75 + 70
    End Function

    ' --- Z REPORT ---
    Public Sub PrintZReport()
        ' Prints the Z report from the Rep_* fields and ReportDate on UserPrinter, or on the
        ' default printer when that is blank. The layout is a single page with no pagination.
        Try
            m_ThermalItemIndex = 0
            ' Ensure settings are fresh
            LoadGlobalCompanySettings()

            Dim pDoc As New PrintDocument()

            ' If printer not set, use default
            If UserPrinter <> "" Then pDoc.PrinterSettings.PrinterName = UserPrinter

            AddHandler pDoc.PrintPage, AddressOf PrintPage_ZReport_Thermal
            pDoc.Print()

        Catch ex As Exception
            MsgBox("Printing Error: " & ex.Message, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the closing report section by section. Each section shows its total in the larger
    ''' font, followed by its count and payment-type splits. The day's combined cash and card flows
    ''' come next, then the net cash figure.
    ''' </summary>
    Private Sub PrintPage_ZReport_Thermal(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics

        ' Setup Fonts
        Dim pFontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim pFontBold As New Font("Arial", 9, FontStyle.Bold)
        Dim pFontSmall As New Font("Consolas", 8, FontStyle.Regular)
        Dim pFontMed As New Font("Consolas", 8, FontStyle.Bold)
        Dim pFontHuge As New Font("Consolas", 10, FontStyle.Bold)
        Dim pFontNet As New Font("Arial", 12, FontStyle.Bold) ' Net Cash
        Dim pFontTiny As New Font("Consolas", 6, FontStyle.Regular) ' Footer

        Dim y As Integer = 10
        Dim centerX As Integer = 140
        Dim sfCenter As New StringFormat() : sfCenter.Alignment = StringAlignment.Center
        Dim sfRight As New StringFormat() : sfRight.Alignment = StringAlignment.Far

        ' Header & Date
        g.DrawString("DAILY CLOSING REPORT", pFontTitle, Brushes.Black, centerX, y, sfCenter)
        y += 25
        g.DrawString("Date: " & ReportDate.ToString("dd-MMM-yyyy"), pFontBold, Brushes.Black, centerX, y, sfCenter)
        y += 25
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        ' Define internal Helper to Draw Rows
        ' A = Text, B = Value, C = Highlight
        Dim AddBar = Sub(title As String, val As String, highlight As Boolean)
                         ' AddBar captures y from this method, so each call draws one row and
                         ' moves the shared y down 15. The direct DrawString calls between AddBar
                         ' calls continue from where it left off.
                         Dim f As Font = If(highlight, pFontMed, pFontSmall)
                         g.DrawString(title, f, Brushes.Black, 5, y)
                         g.DrawString(val, f, Brushes.Black, 275, y, sfRight)
                         y += 15
                     End Sub

        ' 1. SALES SECTION
        g.DrawString("--- SALES ---", pFontBold, Brushes.Black, 5, y)
        y += 20
        g.DrawString("Total Sales:", pFontHuge, Brushes.Black, 5, y)
        g.DrawString(Rep_Sales.ToString("N2"), pFontHuge, Brushes.Black, 275, y, sfRight)
        y += 18

        ' Returns Block
        AddBar("Sales Returns:", Rep_Return.ToString("N2"), False)
        g.DrawString("Net Sales:", pFontHuge, Brushes.Black, 5, y)
        g.DrawString((Rep_Sales - Rep_Return).ToString("N2"), pFontHuge, Brushes.Black, 275, y, sfRight)
        y += 18

        AddBar("Bills Count:", Rep_CountSales.ToString(), False)
        AddBar("Credit Sales:", Rep_CreditSales.ToString("N2"), False)
        AddBar("Cash Sales:", Rep_CashSales.ToString("N2"), False)
        AddBar("Card Sale:", Rep_CardSales.ToString("N2"), False)
        y += 10

        ' Receipts from customers
        g.DrawString("---Payment Recieved From Cust--", pFontBold, Brushes.Black, 5, y)
        y += 20
        g.DrawString("Total Recieved:", pFontHuge, Brushes.Black, 5, y)
        g.DrawString(Rep_Rec.ToString("N2"), pFontHuge, Brushes.Black, 275, y, sfRight)
        y += 18

        AddBar("Count:", Rep_CountRec.ToString(), False)
        AddBar("Cash Recieved:", Rep_CashRec.ToString("N2"), False)
        AddBar("Card Recieved:", Rep_CardRec.ToString("N2"), False)
        y += 10

        ' 2. PURCHASE SECTION
        g.DrawString("--- PURCHASE ---", pFontBold, Brushes.Black, 5, y)
        y += 20
        g.DrawString("Total Purchase:", pFontHuge, Brushes.Black, 5, y)
        g.DrawString(Rep_Purch.ToString("N2"), pFontHuge, Brushes.Black, 275, y, sfRight)
        y += 18

        AddBar("Bills Count:", Rep_CountPurch.ToString(), False)
        AddBar("Credit Purchase:", Rep_CredPurch.ToString("N2"), False)
        AddBar("Cash Pur Payment:", Rep_CashPurch.ToString("N2"), False)
        AddBar("Card Pur Payment:", Rep_CardPurch.ToString("N2"), False)
        y += 10

        ' 3. EXPENSE SECTION
        g.DrawString("--- Expenses ---", pFontBold, Brushes.Black, 5, y)
        y += 20
        g.DrawString("Total Expenses:", pFontHuge, Brushes.Black, 5, y)
        g.DrawString(Rep_Exp.ToString("N2"), pFontHuge, Brushes.Black, 275, y, sfRight)
        y += 18

        AddBar("Bills Count:", Rep_CountExp.ToString(), False)
        AddBar("Cash Exp Payment:", Rep_CashExp.ToString("N2"), False)
        AddBar("Card Exp Payment:", Rep_CardExp.ToString("N2"), False)
        y += 10

        ' Supplier Payments
        g.DrawString("---Supplier Payments--", pFontBold, Brushes.Black, 5, y)
        y += 20
        g.DrawString("Total Payments:", pFontHuge, Brushes.Black, 5, y)
        g.DrawString(Rep_SupPay.ToString("N2"), pFontHuge, Brushes.Black, 275, y, sfRight)
        y += 18

        AddBar("Bills Count:", Rep_CountSupPay.ToString(), False)
        AddBar("Cash Sup Payment:", Rep_CashSup.ToString("N2"), False)
        AddBar("Card Sup Payment:", Rep_CardSup.ToString("N2"), False)
        y += 15

        ' Total Summary Logic
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5
        g.DrawString("Today Total", pFontBold, Brushes.Black, 5, y)
        y += 20

        ' The day totals combine sections. Cash received is cash sales + cash receipts, e.g.
        ' 800.00 + 200.00 = 1,000.00. Cash paid is cash purchases + cash expenses + cash supplier
        ' payments. The card lines add up the same way.
        AddBar("Cash Recieved:", (Rep_CashSales + Rep_CashRec).ToString("N2"), True)
        AddBar("Card Recieved:", (Rep_CardSales + Rep_CardRec).ToString("N2"), True)
        AddBar("Cash Payed:", (Rep_CashPurch + Rep_CashExp + Rep_CashSup).ToString("N2"), True)
        AddBar("Card Payed:", (Rep_CardPurch + Rep_CardExp + Rep_CardSup).ToString("N2"), True)

        y += 15
        ' NET CASH (Prominent)
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        g.DrawString("NET CASH IN HAND:", pFontNet, Brushes.Black, 5, y)
        ' Rep_Net is printed as supplied, not derived from the lines above.
        g.DrawString(Rep_Net.ToString("N2"), pFontNet, Brushes.Black, 275, y, sfRight)

        y += 25

        y += 30

        ' --- FOOTER ---
        g.DrawString("- End of Closing Report -", pFontTiny, Brushes.Black, centerX, y, sfCenter)
        e.HasMorePages = False
    End Sub


    ' --- KOT PRINTING MODULE (Dedicated Tool) ---
    Private m_KOTItems As DataTable
    ''' <summary>
    ''' Header and line data for PrintPage_KOT, set by PrintKOT before each kitchen's ticket. The
    ''' values persist between orders until they are overwritten.
    ''' </summary>
    Private m_KOTTable, m_KOTType, m_KOTNo, m_KOTCustName, m_KOTCustPhone, m_KOTKitchenName As String
    ''' <summary>
    ''' True prints the running-order banner; false prints the NEW ORDER heading.
    ''' </summary>
    Private m_KOTIsUpdate As Boolean

    ' ----------------------------------

    ' Dedicated KOT Worker
    Private Sub PrintPage_KOT(sender As Object, e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws one kitchen ticket from the m_KOT fields. The items table must have the item_name,
        ' arabic_name, variant_name, qty and remarks columns selected by PrintKOT's item query.
        Dim g As Graphics = e.Graphics
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit


        ' Fonts (Large for KOT)
        Dim fTiny As New Font("Arial", 8)
        Dim fSmall As New Font("Arial", 10, FontStyle.Bold)
        Dim fMed As New Font("Arial", 12, FontStyle.Bold)
        Dim fLarge As New Font("Arial", 18, FontStyle.Bold)
        Dim sfCenter As New StringFormat() : sfCenter.Alignment = StringAlignment.Center

        Dim y As Integer = 10
        Dim cX As Integer = 140 ' 80mm center
        Dim itemW As Integer = 270

        ' ORDER STATUS IDENTIFICATION
        If m_KOTIsUpdate Then
            g.FillRectangle(Brushes.Black, 5, y, 270, 35)
            Dim updFont = New Font("Arial", 14, FontStyle.Bold)
            g.DrawString("⚠️ RUNNING ORDER ⚠️", updFont, Brushes.White, New RectangleF(5, y + 5, 270, 30), sfCenter)
            y += 45
        Else
            g.DrawString("NEW ORDER", fLarge, Brushes.Black, cX, y, sfCenter)
            y += 30
        End If

        ' 2. ORDER NO (Bold)
        g.DrawString("KOT No: " & m_KOTNo, fMed, Brushes.Black, cX, y, sfCenter)
        y += 25

        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5

        ' 3. KITCHEN LOCATION (Name from kitchen_locations)
        g.DrawString(m_KOTKitchenName.ToUpper(), fMed, Brushes.DimGray, cX, y, sfCenter)
        y += 20

        ' 4. SALE TYPE (Strings cleaned of brackets)
        Dim saleTypeClean As String = m_KOTType.Replace("[", "").Replace("]", "").ToUpper()
        ' Square brackets are removed from the service mode and it is upper-cased, so "[dine-in]"
        ' becomes "DINE-IN". That contains DINE, so the table line is shown.
        g.DrawString("MODE: " & saleTypeClean, fSmall, Brushes.Black, 5, y)

        ' 5. TIME (Small)
        Dim tStr As String = Date.Now.ToString("HH:mm")
        g.DrawString("TIME: " & tStr, fSmall, Brushes.Black, 275, y, New StringFormat With {.Alignment = StringAlignment.Far})
        y += 20

        ' TABLE (Large Bold)
        If saleTypeClean.Contains("DINE") Then
            g.DrawString("TABLE: " & m_KOTTable, fLarge, Brushes.Black, cX, y, sfCenter)
            y += 35
        End If

        ' CUSTOMER
        If Not String.IsNullOrEmpty(m_KOTCustName) Then
            g.DrawLine(Pens.LightGray, 10, y, 270, y)
            y += 5
            g.DrawString("Cust: " & m_KOTCustName, fTiny, Brushes.Black, 5, y)
            If Not String.IsNullOrEmpty(m_KOTCustPhone) Then g.DrawString("Ph: " & m_KOTCustPhone, fTiny, Brushes.Black, 275, y, New StringFormat With {.Alignment = StringAlignment.Far})
            y += 15
        End If

        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 10

        ' 6. ITEMS (QTY, NAME, VARIANT)
        For Each row As DataRow In m_KOTItems.Rows
            Dim pName As String = row("item_name").ToString()
            Dim pArName As String = If(IsDBNull(row("arabic_name")), "", row("arabic_name").ToString())
            Dim pVar As String = If(IsDBNull(row("variant_name")), "", row("variant_name").ToString())
            Dim pQty As Decimal = Convert.ToDecimal(row("qty"))
            Dim pRem As String = If(IsDBNull(row("remarks")), "", row("remarks").ToString())

            ' The quantity is formatted with no decimals, so a fractional quantity appears rounded
            ' to a whole number.
            Dim lineTxt As String = pQty.ToString("0") & " x " & pName
            If pVar <> "" Then lineTxt &= " (" & pVar & ")"

            ' Wrapped item text advances y by its measured height, so long lines do not overlap
            ' the Arabic name below.
            Dim mSize As SizeF = g.MeasureString(lineTxt, fMed, itemW)
            g.DrawString(lineTxt, fMed, Brushes.Black, New RectangleF(5, y, itemW, mSize.Height))
            y += CInt(mSize.Height) + 2

            ' Arabic Name (Below Item)
            If pArName <> "" Then
                g.DrawString(pArName, fSmall, Brushes.Black, 5, y)
                y += 18
            End If

            ' 7. NOTES / REMARKS (Below Arabic)
            If pRem <> "" Then
                g.DrawString("  >> NOTE: " & pRem, fTiny, Brushes.Black, 5, y)
                y += 15
            End If

            y += 5 ' Gap between items
        Next

        y += 10
        g.DrawLine(Pens.Black, 5, y, 280, y)
        y += 5
        g.DrawString("PRINTED AT " & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"), fTiny, Brushes.DimGray, cX, y, sfCenter)
    End Sub


    ''' <summary>
    ''' Runs one non-query statement on the caller's open connection. Any error reaches the caller,
    ''' which in PrintKOT is its outer catch.
    ''' </summary>
    Private Sub ExecuteSQL(conn As MySqlConnection, sql As String)
        Dim cmd As New MySqlCommand(sql, conn)
        cmd.ExecuteNonQuery()
    End Sub

End Module
