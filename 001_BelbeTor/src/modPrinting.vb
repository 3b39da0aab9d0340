Imports System.Drawing
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Drawing.Text
Imports System.Text.RegularExpressions
Imports System.IO

''' <summary>
''' Holds every print layout of the point of sale together with the shared values those layouts
''' read. A caller fills the public Print*, Rep_* or PayRec_* fields and then calls an entry point.
''' That entry point either builds a PrintDocument with one PrintPage handler, or builds a bitmap
''' and calls the same handler directly with a PrintPageEventArgs wrapped around the bitmap's
''' Graphics. All of this state is module-level, so one document's values stay until
''' ResetPrintingVariables or the next caller replaces them. Two documents must therefore not be
''' prepared at the same time.
''' </summary>
Module modPrinting
    ' ---------------------------------------------------------
    ' 1. GLOBAL VARIABLES
    ' ---------------------------------------------------------
    ' Data Holders
    Public PrintItems As DataTable
    ''' <summary>
    ''' While True, the thermal receipt prints a credit-note heading and the dot-matrix receipt a
    ''' sales-return heading, while the A4 layout prints a larger red title. GetTrueCustomerBalances
    ''' also adds the bill back instead of subtracting it when it derives the previous balance.
    ''' </summary>
    Public IsReturnReceipt As Boolean = False
    ''' <summary>
    ''' While True, PrintPage_Thermal raises its page cut-off far above any receipt, so the whole
    ''' receipt draws in one call. SaveReceiptAsPNG sets it around that single call and clears it
    ''' again in a Finally block.
    ''' </summary>
    Public IsWhatsAppSharing As Boolean = False

    ' Variables to hold Daily Closing Data (Set by frmDailyReports)
    Public Rep_ExpTable As DataTable
    ''' <summary>
    ''' The Rep_* values are only read in this module, never assigned. The daily report and the Z
    ''' report print them as supplied, and Rep_ExpTable supplies the expense breakdown rows through
    ''' its columns cat_name, description and amount.
    ''' </summary>
    Public ReportDate As Date
    ''' <summary>
    ''' Both closing reports print net sales as Rep_Sales minus Rep_Return. The Z report also lists
    ''' the credit, cash and card splits and adds the cash and card splits into its closing totals.
    ''' </summary>
    Public Rep_Sales, Rep_CreditSales, Rep_CashSales, Rep_CardSales As Decimal
    Public Rep_CountSales As Integer
    Public Rep_Rec, Rep_CashRec, Rep_CardRec As Decimal
    Public Rep_CountRec As Integer
    Public Rep_Purch, Rep_CredPurch, Rep_CashPurch, Rep_CardPurch As Decimal
    Public Rep_CountPurch As Integer
    Public Rep_Exp, Rep_CashExp, Rep_CardExp As Decimal
    Public Rep_CountExp As Integer
    Public Rep_SupPay, Rep_CashSup, Rep_CardSup As Decimal
    Public Rep_CountSupPay As Integer
    Public Rep_Return, Rep_CashReturn, Rep_CardReturn, Rep_CreditReturn As Decimal
    Public Rep_CountReturn As Integer
    ''' <summary>
    ''' Both reports print Rep_Net as the final cash figure without recomputing it from the other
    ''' fields. Rep_Paid appears only on the daily report's supplier line; the Z report uses
    ''' Rep_SupPay and its cash and card splits instead.
    ''' </summary>
    Public Rep_Net, Rep_Paid As Decimal

    ' Printing Variables (Set before calling print)
    Public PrintInvoiceNo As String = ""
    ''' <summary>
    ''' The A4 layout splits PrintDate at spaces, taking the first piece as the date and the second
    ''' as the time. The other layouts print it whole.
    ''' </summary>
    Public PrintDate As String = ""
    Public PrintCustomer As String = ""
    Public PrintCustAddress As String = ""
    Public PrintCustPhone As String = ""
    Public PrintCustTRN As String = ""
    ''' <summary>
    ''' PrintTotal, PrintSubTotal, PrintVAT and PrintOtherCharges are drawn as text and also turned
    ''' back into numbers through GetSafeDec. PrintTotal feeds the final total with other charges
    ''' and the balance fallback. Before parsing, the A4 layout strips "AED", "Sub:", "VAT:" and
    ''' "VAT (5%):" from the subtotal and VAT strings.
    ''' </summary>
    Public PrintTotal As String = ""
    Public PrintSubTotal As String = ""
    Public PrintVAT As String = ""
    Public PrintOldBalance As String = ""
    ''' <summary>
    ''' Only an empty string or exactly "0.00" hides the round-off line on the thermal receipt, so
    ''' any other spelling of zero, such as "0", still prints a row.
    ''' </summary>
    Public PrintRoundOff As String = ""
    Public PrintOtherCharges As String = ""
    Public PrintRemark As String = ""
    ''' <summary>
    ''' Drawn under the customer box on the thermal receipt only, and only when it is not empty.
    ''' </summary>
    Public PrintPaymentMode As String = ""

    ''' <summary>
    ''' Index of the next PrintItems row for PrintPage_Thermal. It lives outside the handler so a
    ''' receipt longer than one page continues where the previous page stopped, and only the value 0
    ''' makes the handler draw the header block.
    ''' </summary>
    Private m_ThermalItemIndex As Integer = 0
    ''' <summary>
    ''' Index of the next Rep_ExpTable row for the daily report handler. It plays the same
    ''' page-to-page role, and 0 again means the first page with its header.
    ''' </summary>
    Private m_DailyExpIndex As Integer = 0
    ''' <summary>
    ''' Index of the next grid row for the payment history handler; 0 means the first page, which
    ''' carries the company and entity header.
    ''' </summary>
    Private m_HistRowIndex As Integer = 0

    ' ---------------------------------------------------------
    ' 2. RESET FUNCTION
    ' ---------------------------------------------------------
    Public Sub ResetPrintingVariables()
        ' Clears only the receipt fields; the Rep_*, PayRec_*, barcode label and payment history
        ' fields keep their values.
        PrintInvoiceNo = "" : PrintDate = "" : PrintCustomer = "" : PrintCustAddress = "" : PrintCustPhone = "" : PrintCustTRN = "" : PrintTotal = "" : PrintSubTotal = "" : PrintVAT = "" : PrintOldBalance = ""
        PrintRoundOff = "" : PrintOtherCharges = "" : PrintRemark = ""
        ' Both flags are cleared here as well, so a receipt prepared after a reset always starts
        ' as a normal sale with the page cut-off active.
        IsReturnReceipt = False : IsWhatsAppSharing = False
        PrintPaymentMode = "" ' Reset payment details
        ' Clear removes the rows but keeps the table and its columns, so the caller can refill the
        ' same PrintItems. When the table is Nothing it stays Nothing.
        If PrintItems IsNot Nothing Then PrintItems.Clear()
    End Sub

    ' ---------------------------------------------------------
    ' 3. SALES & RETURN RECEIPT PRINTING
    ' ---------------------------------------------------------
    Public Sub PrintReceipt()
        Try
            ' Starting from 0 makes the first page draw the header and begin at item 1. This holds
            ' even if an earlier thermal job stopped before reaching its totals, which is the only
            ' point where the handler clears the index itself.
            m_ThermalItemIndex = 0
            ' Ensure Company Settings are loaded BEFORE printing
            LoadGlobalCompanySettings()

            ' LoadGlobalCompanySettings has already run at this point, so the company name,
            ' address, TRN, logo and footer that every layout reads are current for this job.
            Dim PrintDoc As New Printing.PrintDocument
            ' An empty UserPrinter leaves the document on the system default printer.
            If UserPrinter <> "" Then PrintDoc.PrinterSettings.PrinterName = UserPrinter

            ' --- ROUTE BASED ON SELECTED PAPER TYPE ---
            If UserPaperType = "A4" Then
                ' Only the exact strings "A4" and "DotMatrix" select those layouts; anything else,
                ' including an empty setting, falls through to the thermal roll. Only the thermal
                ' handler paginates. The A4 and dot-matrix handlers never set HasMorePages, so
                ' they always produce a single page.
                AddHandler PrintDoc.PrintPage, AddressOf PrintPage_A4
            ElseIf UserPaperType = "DotMatrix" Then
                AddHandler PrintDoc.PrintPage, AddressOf PrintPage_DotMatrix
            Else
                ' Default to Thermal 80mm
                AddHandler PrintDoc.PrintPage, AddressOf PrintPage_Thermal
            End If

            ' Print runs the PrintPage handler for every page before it returns, so the shared
            ' Print* fields and IsReturnReceipt must stay unchanged until then. PrintReturnReceipt
            ' depends on this when it clears the return flag right after the call.
            PrintDoc.Print()
        Catch ex As Exception
            ' Failures in settings, printer selection and drawing all end here, so callers of
            ' PrintReceipt and PrintReturnReceipt never receive an exception.
            MsgBox("Printing Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ' ***************************************************************
    '  RETURN RECEIPT HELPER
    ' ***************************************************************
    Public Sub PrintReturnReceipt()
        ' 1. Enable Return Mode
        IsReturnReceipt = True

        ' 2. Call Standard Print
        PrintReceipt()

        ' 3. Reset Mode
        IsReturnReceipt = False
    End Sub

    ' ***************************************************************
    '  THERMAL RECEIPT (With Mode of Payment)
    ' ***************************************************************
    Private Sub PrintPage_Thermal(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws one page of the 80 mm receipt on a layout 280 units wide. On the first page, when
        ' m_ThermalItemIndex is 0, it draws the header, customer box and column headings. On every
        ' page it draws items from the index onward until the y position passes the cut-off. Only
        ' after every item is drawn does it add totals, balances, note, footer and barcode, then
        ' clear the index and end the job.
        Dim g = e.Graphics
        ' Text is drawn as single-bit glyphs without anti-aliasing, so every pixel of a character
        ' is either fully black or blank.
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

        ' --- FONTS ---
        Dim fontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim fontCompArb As New Font("Arial", 13, FontStyle.Bold)
        Dim fontMeta As New Font("Arial", 9, FontStyle.Bold)
        Dim fontSmall As New Font("Arial", 8, FontStyle.Bold)
        Dim fontHeaderSm As New Font("Arial", 9, FontStyle.Bold)
        Dim fontTotal As New Font("Arial", 16, FontStyle.Bold)

        ' xRight is 140, half of the 280-unit width, so strings drawn at xRight with sfCenter are
        ' centred on the roll.
        Dim currentY As Integer = 10 : Dim xRight As Integer = 140
        Dim sfCenter As New StringFormat : sfCenter.Alignment = StringAlignment.Center
        Dim sfRight As New StringFormat : sfRight.Alignment = StringAlignment.Far

        ' With a limit of 750, a page ends once an item takes y past it, so a page can exceed the
        ' limit by one item's height. The sharing value of 999999 is never reached, so the bitmap
        ' render gets every item and the totals in its single call.
        Dim cutOffYLimit As Integer = If(IsWhatsAppSharing, 999999, 750)

        ' =================================================
        '             HEADER SECTION
        ' =================================================
        If m_ThermalItemIndex = 0 Then

            ' Example: a 400 x 200 logo gives scaledW = 180, scaledH = 180 / 400 * 200 = 90 and x
            ' = (280 - 180) \ 2 = 50. A 120-wide logo keeps its size and is centred at x = 80.
            If GlobalLogo IsNot Nothing Then
                ' The empty Catch skips a logo that cannot be drawn. Because currentY is only
                ' advanced after DrawImage, the text then starts where the logo would have been.
                Try
                    Dim imgOriginalW = GlobalLogo.Width
                    Dim scaledW = Math.Min(imgOriginalW, 180) ' Max Width for Thermal
                    Dim scaledH As Integer = CInt(scaledW / imgOriginalW * GlobalLogo.Height)
                    g.DrawImage(GlobalLogo, (280 - scaledW) \ 2, currentY, scaledW, scaledH)
                    currentY += scaledH + 10
                Catch : End Try
            End If

            ' Draw Company Name
            Dim compNameToDraw As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
            ' Measuring with the same 280 width and centred format returns the wrapped height. A
            ' company name that wraps onto two lines therefore pushes the blocks below down
            ' instead of overlapping them.
            Dim szComp As SizeF = g.MeasureString(compNameToDraw, fontTitle, 280, sfCenter)
            g.DrawString(compNameToDraw, fontTitle, Brushes.Black, New RectangleF(0, currentY, 280, szComp.Height), sfCenter)
            currentY += szComp.Height + 5

            ' --- ARABIC NAME ---
            If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
                Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontCompArb, 280, sfCenter)
                g.DrawString(GlobalCompanyNameArabic, fontCompArb, Brushes.Black, New RectangleF(0, currentY, 280, szCompArb.Height), sfCenter)
                currentY += szCompArb.Height + 5
            End If

            ' --- ADDRESS ---
            Dim addrToDraw As String = If(GlobalAddress = "", "UAE", GlobalAddress)
            ' An empty GlobalAddress is replaced by a default before measuring. A long address
            ' wraps within 280 and advances currentY by its full measured height.
            Dim szAddr As SizeF = g.MeasureString(addrToDraw, fontMeta, 280, sfCenter)
            g.DrawString(addrToDraw, fontMeta, Brushes.Black, New RectangleF(0, currentY, 280, szAddr.Height), sfCenter)
            currentY += szAddr.Height + 5

            ' The heading and the TRN use fixed steps of 25 and 20 instead of measured heights,
            ' which works because each is a single short line.
            Dim headerText As String = If(IsReturnReceipt, "*** CREDIT NOTE / إشعار دائن ***", "TAX INVOICE / فاتورة ضريبية")
            g.DrawString(headerText, fontHeaderSm, Brushes.Black, xRight, currentY, sfCenter) : currentY += 25
            If GlobalTRN <> "" Then
                g.DrawString("TRN: " & GlobalTRN, fontHeaderSm, Brushes.Black, xRight, currentY, sfCenter)
                currentY += 20
            End If
            g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5

            g.DrawString("Invoice #: " & PrintInvoiceNo & " / رقم الفاتورة", fontMeta, Brushes.Black, 5, currentY) : currentY += 15
            g.DrawString("Date: " & PrintDate & " / التاريخ", fontMeta, Brushes.Black, 5, currentY) : currentY += 18
            g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5

            ' --- Customer Box Layout ---
            Dim boxY As Integer = currentY
            ' The customer box is filled black first and its text drawn in white, so the box
            ' height must be known before any text is drawn. The estimate is the name's measured
            ' height plus 2, 18 each for phone and TRN, and the address's measured height plus 5.
            Dim szCust = g.MeasureString("Customer: " & PrintCustomer, fontTitle, 275)
            Dim estimatedBoxHeight As Integer = CInt(Math.Ceiling(szCust.Height)) + 2

            If Not String.IsNullOrEmpty(PrintCustPhone) Then estimatedBoxHeight += 18
            Dim szCustAddr As SizeF = Nothing
            If Not String.IsNullOrEmpty(PrintCustAddress) Then
                szCustAddr = g.MeasureString("Address: " & PrintCustAddress, fontMeta, 200)
                estimatedBoxHeight += CInt(Math.Ceiling(szCustAddr.Height)) + 5
            End If
            If Not String.IsNullOrEmpty(PrintCustTRN) Then estimatedBoxHeight += 18

            ' The fill is 4 units taller than the estimate, so the last white line keeps a small
            ' margin below it.
            g.FillRectangle(Brushes.Black, 5, currentY, 275, estimatedBoxHeight + 4)

            g.DrawString("Customer: " & PrintCustomer, fontTitle, Brushes.White, 7, currentY + 2)
            g.DrawString("العميل", fontTitle, Brushes.White, 275, currentY + 2, sfRight)
            ' Each row below advances from the actual name height. These advances only place the
            ' rows inside the box, because the position after the box comes from the estimate.
            currentY += CInt(Math.Ceiling(szCust.Height)) + 4

            If Not String.IsNullOrEmpty(PrintCustPhone) Then
                g.DrawString("Mobile: " & PrintCustPhone, fontTitle, Brushes.White, 7, currentY)
                g.DrawString("هاتف", fontTitle, Brushes.White, 275, currentY, sfRight)
                currentY += 18
            End If

            If Not String.IsNullOrEmpty(PrintCustAddress) Then
                ' The address wraps inside a 200-wide rectangle so it stays clear of the
                ' right-aligned Arabic label that ends at 275. The rectangle's height comes from
                ' the earlier measurement.
                g.DrawString("Address: " & PrintCustAddress, fontTitle, Brushes.White, New RectangleF(7, currentY, 200, szCustAddr.Height))
                g.DrawString("العنوان", fontTitle, Brushes.White, 275, currentY, sfRight)
                currentY += CInt(Math.Ceiling(szCustAddr.Height)) + 5
            End If

            If Not String.IsNullOrEmpty(PrintCustTRN) Then
                g.DrawString("TRN: " & PrintCustTRN, fontTitle, Brushes.White, 7, currentY)
                g.DrawString("الرقم الضريبي", fontTitle, Brushes.White, 275, currentY, sfRight)
                currentY += 18
            End If

            ' Restarting from boxY means the content below always begins 8 units under the
            ' estimated box height, whatever the white rows added on their own.
            currentY = boxY + estimatedBoxHeight + 8

            ' Mode of Payment
            If Not String.IsNullOrEmpty(PrintPaymentMode) Then
                g.DrawString("Mode of Payment : " & PrintPaymentMode, fontHeaderSm, Brushes.Black, 5, currentY)
                currentY += 18
            End If

            currentY += 7
            ' Headings use two rows to match each item's layout: the name alone on one line, then
            ' quantity, rate, VAT and total on the next.
            g.DrawString("DESC / الوصف", fontHeaderSm, Brushes.Black, 5, currentY) : currentY += 15
            g.DrawString("QTY/كمية", fontHeaderSm, Brushes.Black, 5, currentY)
            g.DrawString("RATE/سعر", fontHeaderSm, Brushes.Black, 70, currentY)
            g.DrawString("VAT/ضريبة", fontHeaderSm, Brushes.Black, 150, currentY)
            g.DrawString("TOTAL/صافي", fontHeaderSm, Brushes.Black, 275, currentY, sfRight)
            currentY += 15 : g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5
        Else
            ' Continuation pages skip the header and begin almost at the top of the paper.
            currentY = 5
        End If

        ' =================================================
        '             ITEMS SECTION
        ' =================================================
        For i As Integer = m_ThermalItemIndex To PrintItems.Rows.Count - 1
            ' Every PrintItems row must have colName, colQty, colPrice, colTotal and colMark.
            ' colArabicName is read only when the table has that column; otherwise the Arabic line
            ' is skipped.
            Dim r As DataRow = PrintItems.Rows(i)
            Dim itemName As String = r("colName").ToString()
            Dim itemArabic As String = If(PrintItems.Columns.Contains("colArabicName"), r("colArabicName").ToString(), "")

            Dim qty As Decimal = GetSafeDec(r("colQty"))
            Dim price As Decimal = GetSafeDec(r("colPrice"))
            Dim total As Decimal = GetSafeDec(r("colTotal"))
            ' colTotal is treated as VAT-inclusive at 5%, and the VAT share is what remains after
            ' dividing out 1.05. For example, a total of 21.00 gives 21.00 / 1.05 = 20.00 and VAT
            ' 1.00.
            Dim itemVat As Decimal = total - (total / 1.05)


            Dim szIName As SizeF = g.MeasureString(itemName, fontMeta, 270)
            ' The name wraps inside a 270-wide rectangle, so a long name takes several lines and
            ' currentY moves by its full measured height.
            g.DrawString(itemName, fontMeta, Brushes.Black, New RectangleF(5, currentY, 270, szIName.Height))


            ' A colMark of exactly "YES" marks the row. The name gets a 2-unit underline at the
            ' bottom of its measured box, spanning the measured width, and the quantity below gets
            ' a ring.
            If r("colMark").ToString() = "YES" Then
                Using p As New Pen(Color.Black, 2)
                    g.DrawLine(p, 5, currentY + CInt(szIName.Height), 5 + szIName.Width, currentY + CInt(szIName.Height))
                End Using
            End If

            ' Math.Ceiling rounds the fractional height up, so consecutive lines never overlap by
            ' part of a unit.
            currentY += CInt(Math.Ceiling(szIName.Height))

            If itemArabic <> "" Then
                Dim szIArb As SizeF = g.MeasureString(itemArabic, fontMeta, 270)
                g.DrawString(itemArabic, fontMeta, Brushes.Black, New RectangleF(5, currentY, 270, szIArb.Height))
                currentY += CInt(Math.Ceiling(szIArb.Height))
            End If
            currentY += 2

            ' "0.###" drops trailing zeros and keeps up to three decimals: 2 prints as "2", 1.50
            ' as "1.5" and 0.1234 as "0.123".
            Dim strQty As String = qty.ToString("0.###")
            If r("colMark").ToString() = "YES" Then

                Dim szQty = g.MeasureString(strQty, fontMeta)


                ' The ring is a circle whose side is the larger text dimension plus 4, centred on
                ' the quantity's box. A 10 x 14 quantity gives sMax = 18, x = 5 + (10 - 18) \ 2 =
                ' 1 and y = currentY + (14 - 18) \ 2 = currentY - 2.
                Dim sMax = Math.Max(CInt(szQty.Width), CInt(szQty.Height)) + 4
                Dim rect As New Rectangle(5 + (CInt(szQty.Width) - sMax) \ 2, currentY + (CInt(szQty.Height) - sMax) \ 2, sMax, sMax)


                ' The circle is stroked twice on the same rectangle, once with a 2.5-unit pen and
                ' once with the standard 1-unit pen.
                Using p As New Pen(Color.Black, 2.5F)
                    g.DrawEllipse(p, rect)
                End Using
                g.DrawEllipse(Pens.Black, rect)
            End If

            ' Quantity and price share one string separated by fixed spaces, so a longer quantity
            ' moves the price to the right.
            Dim qpLine As String = strQty & "          x   " & price.ToString("0.00")
            g.DrawString(qpLine, fontMeta, Brushes.Black, 5, currentY)

            ' VAT goes at x = 130 in the smaller font, and the right-aligned total ends at 270.
            g.DrawString(itemVat.ToString("0.00"), fontSmall, Brushes.Black, 130, currentY)
            g.DrawString(total.ToString("0.00"), fontHeaderSm, Brushes.Black, 270, currentY, sfRight)
            currentY += 18

            ' The index moves past the current item before the cut-off test, so the next page
            ' starts with the following item and nothing prints twice.
            m_ThermalItemIndex += 1
            ' The test also runs after the last item. When that item crosses the limit, the
            ' following page prints no items, only the totals and footer.
            If currentY > cutOffYLimit Then e.HasMorePages = True : Return
        Next

        ' =================================================
        '        TOTALS & FOOTER (WITH PRICE & ARABIC)
        ' =================================================
        currentY += 10
        ' Two rules 5 units apart divide the item list from the totals.
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5

        g.DrawString("Sub Total / المجموع الفرعي:", fontMeta, Brushes.Black, 5, currentY)

        ' Subtotal and VAT are printed exactly as the caller formatted them; only PrintTotal and
        ' PrintOtherCharges are parsed again below.
        g.DrawString(PrintSubTotal, fontMeta, Brushes.Black, 270, currentY, sfRight) : currentY += 15

        g.DrawString("VAT (5%) / ضريبة:", fontMeta, Brushes.Black, 5, currentY)

        g.DrawString(PrintVAT, fontMeta, Brushes.Black, 270, currentY, sfRight) : currentY += 15

        If PrintRoundOff <> "" AndAlso PrintRoundOff <> "0.00" Then
            g.DrawString("Round-Off / التقريب:", fontMeta, Brushes.Black, 5, currentY)
            g.DrawString(PrintRoundOff, fontMeta, Brushes.Black, 270, currentY, sfRight)
            currentY += 15
        End If
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5

        ' --- ALWAYS SHOW ORIGINAL TOTAL IF CHARGES EXIST ---
        Dim otherChargesAmt As Decimal = GetSafeDec(PrintOtherCharges)

        ' With other charges, PrintTotal is shown as a labelled original total in the normal font
        ' and the large figure moves to the final total. Without charges, PrintTotal is drawn
        ' large with no label.
        If otherChargesAmt > 0 Then
            g.DrawString("Original Total / المجموع الأصلي:", fontMeta, Brushes.Black, 5, currentY)
            g.DrawString(PrintTotal, fontMeta, Brushes.Black, 270, currentY, sfRight)
            currentY += 15
        Else
            g.DrawString(PrintTotal, fontTotal, Brushes.Black, 270, currentY, sfRight)
            currentY += 25
        End If

        If otherChargesAmt > 0 Then
            g.DrawString("Other Charges / رسوم أخرى:", fontMeta, Brushes.Black, 5, currentY)
            g.DrawString(otherChargesAmt.ToString("N2"), fontMeta, Brushes.Black, 270, currentY, sfRight)
            currentY += 15

            ' Example: PrintTotal "100.00" and PrintOtherCharges "15" give a final total of
            ' 115.00, printed with the group separators of the N2 format.
            Dim finalTotalDec As Decimal = GetSafeDec(PrintTotal) + otherChargesAmt
            g.DrawString("Final Total / الإجمالي النهائي:", fontTitle, Brushes.Black, 5, currentY)
            g.DrawString(finalTotalDec.ToString("N2"), fontTotal, Brushes.Black, 270, currentY, sfRight)
            currentY += 25
        End If
        ' -------------------------------------------------------------

        If frmPOS.FinalCashTendered > 0 Then
            ' Cash, card and change come from frmPOS rather than from the Print* fields, and each
            ' line is drawn only when its amount is above zero.
            g.DrawString("Cash Given / مبلغ المدفوع:", fontMeta, Brushes.Black, 5, currentY)
            g.DrawString(frmPOS.FinalCashTendered.ToString("N2"), fontMeta, Brushes.Black, 270, currentY, sfRight)
            currentY += 15
        End If

        If frmPOS.FinalCardTendered > 0 Then
            g.DrawString("Card Paid / مدفوع بالبطاقة:", fontMeta, Brushes.Black, 5, currentY)
            g.DrawString(frmPOS.FinalCardTendered.ToString("N2"), fontMeta, Brushes.Black, 270, currentY, sfRight)
            currentY += 15
        End If

        If frmPOS.FinalChangeAmount > 0 Then
            g.DrawString("Change / مبلغ المتبق:", fontHeaderSm, Brushes.Black, 5, currentY)
            g.DrawString(frmPOS.FinalChangeAmount.ToString("N2"), fontHeaderSm, Brushes.Black, 270, currentY, sfRight)
            currentY += 20
        End If

        ' --- TRUE CUSTOMER BALANCES ENGINE (WITH INV NO) ---
        Dim currentBillAmt As Decimal = GetSafeDec(PrintTotal)
        Dim trueOldBal As Decimal = 0, trueNewBal As Decimal = 0
        ' The balances are looked up in the database by invoice number. currentBillAmt is used
        ' only if that lookup throws, to derive the old balance from the new one.
        GetTrueCustomerBalances(PrintInvoiceNo, currentBillAmt, trueOldBal, trueNewBal)

        ' The balance block is hidden when the customer name contains "WALKING" or "CASH" in any
        ' letter case, for example "Walking Customer" or "Cash Sale". The lookup above still ran
        ' for names that contain only "WALKING".
        If Not PrintCustomer.ToUpper().Contains("WALKING") AndAlso Not PrintCustomer.ToUpper().Contains("CASH") Then
            g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5
            g.DrawString("Prev. Balance / الرصيد السابق:", fontMeta, Brushes.Black, 5, currentY)
            g.DrawString(trueOldBal.ToString("N2"), fontMeta, Brushes.Black, 280, currentY, sfRight)
            currentY += 18
            ' A light box 40 units tall holds the new balance in the larger font, and the 45-unit
            ' advance leaves 5 units under it.
            g.FillRectangle(Brushes.WhiteSmoke, 5, currentY, 275, 40)
            g.DrawString("New Balance / الرصيد الجديد:", fontMeta, Brushes.Black, 7, currentY + 10)
            g.DrawString(trueNewBal.ToString("N2"), fontCompArb, Brushes.Black, 275, currentY + 5, sfRight)
            currentY += 45
        End If

        ' This counts rows, not quantities: three rows of quantity 2 print "3 PRODUCTS".
        Dim totalItems As Integer = PrintItems.Rows.Count
        g.DrawString(totalItems & " PRODUCTS / منتجات", fontHeaderSm, Brushes.Black, xRight, currentY, sfCenter)
        currentY += 20

        If Not String.IsNullOrEmpty(PrintRemark) Then
            Dim noteText As String = "Note / ملاحظة: " & PrintRemark

            ' The note is measured at 270 wide before the black box is filled, so a multi-line
            ' note gets a box tall enough for all its white lines.
            Dim szNote As SizeF = g.MeasureString(noteText, fontHeaderSm, 270)
            g.FillRectangle(Brushes.Black, 5, currentY, 275, szNote.Height + 4)

            Dim noteRect As New RectangleF(7, currentY + 2, 280 - 9, szNote.Height)
            g.DrawString(noteText, fontHeaderSm, Brushes.White, noteRect)
            currentY += CInt(Math.Ceiling(szNote.Height)) + 10
        End If

        ' --- DYNAMIC FOOTER ---
        Dim footerText As String = If(GlobalFooter = "", "Thank You!", GlobalFooter)
        ' The footer wraps inside a 260 x 100 rectangle centred on the roll, and currentY advances
        ' a fixed 40 whatever height the wrapped footer takes.
        Dim fRect As New RectangleF(10, currentY, 260, 100)
        g.DrawString(footerText, fontMeta, Brushes.Black, fRect, sfCenter)
        currentY += 40

        Try
            If PrintInvoiceNo <> "" Then
                ' The invoice number is wrapped in asterisks, the Code 39 start and stop
                ' character, and drawn with the Code 39 font. If creating the font or drawing
                ' throws, the Catch prints the plain number instead.
                Dim barcodeFont As New Font("3 of 9 Barcode", 28, FontStyle.Regular)
                Dim barcodeString As String = "*" & PrintInvoiceNo & "*"
                g.DrawString(barcodeString, barcodeFont, Brushes.Black, New RectangleF(5, currentY, 270, 40), sfCenter)
                currentY += 40
            End If
        Catch ex As Exception
            g.DrawString(PrintInvoiceNo, fontHeaderSm, Brushes.Black, New RectangleF(5, currentY, 270, 20), sfCenter)
            currentY += 20
        End Try

        ' Clearing the index lets the next receipt start with the header, including any bitmap
        ' render that calls this handler directly.
        m_ThermalItemIndex = 0
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Calculates the exact final height of the receipt by running a dry-run
    ''' using the exact same physics as PrintPage_Thermal.
    ''' </summary>
    Private Function CalculateThermalHeight(g As Graphics) As Integer
        ' Runs the thermal layout without drawing and returns the final y, which SaveReceiptAsPNG
        ' uses to size its bitmap. Header texts, the customer box, item names and the note are
        ' measured as in PrintPage_Thermal; every other block adds a fixed allowance.
        Dim currentY As Integer = 10
        Dim fontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim fontCompArb As New Font("Arial", 13, FontStyle.Bold)
        Dim fontSmall As New Font("Arial", 9, FontStyle.Bold)
        Dim fontTiny As New Font("Arial", 8, FontStyle.Bold)
        Dim sfCenter As New StringFormat() With {.Alignment = StringAlignment.Center}

        ' 1. Logo
        If GlobalLogo IsNot Nothing Then
            Dim imgOriginalW = GlobalLogo.Width
            Dim imgOriginalH = GlobalLogo.Height
            Dim scaledW = Math.Min(imgOriginalW, 180)
            Dim scaledH As Integer = CInt((scaledW / imgOriginalW) * imgOriginalH)
            ' Uses the same scaling as the printed logo: a 400 x 200 logo adds 90 + 10 = 100.
            currentY += scaledH + 10
        End If

        ' 2. Names & Address
        Dim compNameToDraw As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim szComp As SizeF = g.MeasureString(compNameToDraw, fontTitle, 280, sfCenter)
        currentY += szComp.Height + 5

        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontCompArb, 280, sfCenter)
            currentY += szCompArb.Height + 5
        End If

        Dim addrToDraw As String = If(GlobalAddress = "", "Dubai, UAE", GlobalAddress)
        Dim szAddr As SizeF = g.MeasureString(addrToDraw, fontSmall, 280, sfCenter)
        currentY += szAddr.Height + 5

        If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
            Dim szAddrArb As SizeF = g.MeasureString(GlobalAddressArabic, fontSmall, 280, sfCenter)
            currentY += szAddrArb.Height + 5
        End If

        currentY += 25 ' TAX INVOICE
        If GlobalTRN <> "" Then
            currentY += 20
        End If

        ' 43 = 5 for the first rule, 15 for the invoice line, 18 for the date line and 5 for the
        ' second rule.
        currentY += 43 ' Line + INV + Line + DATE + Line

        ' 3. Customer Box Section
        Dim szCust As SizeF = g.MeasureString("Customer / العميل: " & PrintCustomer, fontTitle, 275)
        ' The box estimate adds the same parts as the printed box: the name height plus 2, 18 each
        ' for phone and TRN, and the measured address plus 5.
        Dim boxHeight As Integer = CInt(Math.Ceiling(szCust.Height)) + 2
        If Not String.IsNullOrEmpty(PrintCustPhone) Then boxHeight += 18
        If Not String.IsNullOrEmpty(PrintCustAddress) Then
            Dim szAddr_Cust = g.MeasureString("Address / العنوان: " & PrintCustAddress, fontSmall, 270)
            boxHeight += CInt(Math.Ceiling(szAddr_Cust.Height)) + 5
        End If
        If Not String.IsNullOrEmpty(PrintCustTRN) Then boxHeight += 18

        currentY += boxHeight + 10

        ' Mode of Payment
        If Not String.IsNullOrEmpty(PrintPaymentMode) Then currentY += 18

        currentY += 5 ' MOP spacing

        ' 35 covers the two heading rows at 15 each plus the 5 under the rule.
        currentY += 35 ' Header Row + Line + Spacing

        ' 4. Items
        For Each row As DataRow In PrintItems.Rows
            Dim itemName As String = row("colName").ToString()
            ' fontSmall here is Arial 9 bold, the same face and size as the fontMeta that draws
            ' item names, so wrapped heights measure the same as when printed.
            Dim szIName As SizeF = g.MeasureString(itemName, fontSmall, 270)
            currentY += CInt(Math.Ceiling(szIName.Height))

            If PrintItems.Columns.Contains("colArabicName") Then
                Dim itemArabic As String = row("colArabicName").ToString()
                If itemArabic <> "" Then
                    Dim szIArb As SizeF = g.MeasureString(itemArabic, fontSmall, 270)
                    currentY += CInt(Math.Ceiling(szIArb.Height))
                End If
            End If

            ' A fixed 20 is added per item for its quantity, rate, VAT and total line.
            currentY += 20 ' Item QPR line + extra padding
        Next

        currentY += 15 ' Final space before totals

        ' 5. Totals & Footer layout
        currentY += 35 ' Sub Total, VAT Lines and spacing
        ' Follows the printed receipt's rule: only a non-empty value other than "0.00" adds the
        ' round-off row.
        If PrintRoundOff <> "" AndAlso PrintRoundOff <> "0.00" Then currentY += 15
        currentY += 30 ' Line, Total, Arb, Line

        If GetSafeDec(PrintOtherCharges) > 0 Then currentY += 40
        If frmPOS.FinalCashTendered > 0 Then currentY += 15
        If frmPOS.FinalCardTendered > 0 Then currentY += 15
        If frmPOS.FinalChangeAmount > 0 Then currentY += 20

        If Not PrintCustomer.ToUpper().Contains("WALKING") AndAlso Not PrintCustomer.ToUpper().Contains("CASH") Then
            ' 68 = 5 after the rule + 18 for the previous balance + 45 for the new balance box,
            ' matching the printed block.
            currentY += 68
        End If

        currentY += 20 ' PRODUCTS space

        If Not String.IsNullOrEmpty(PrintRemark) Then
            Dim szNote As SizeF = g.MeasureString("Note / ملاحظة: " & PrintRemark, fontSmall, 270)
            currentY += CInt(Math.Ceiling(szNote.Height) + 10)
        End If

        ' 80 covers the footer's 40 and the barcode's 40.
        currentY += 80 ' Footer Text and Barcode

        Return currentY
    End Function

    ''' <summary>
    ''' Draws the whole A4 invoice on one page. The order is: company header, title, bill-to block
    ''' on the left with invoice details on the right, then the items table. Below the table, the
    ''' amount in words sits on the left while the summary rows start at the same y on the right.
    ''' HasMorePages is never set, so a long item list runs down a single page; SaveReceiptAsA4_PNG
    ''' makes its bitmap taller for lists over 30 rows.
    ''' </summary>
    Private Sub PrintPage_A4(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Variables visible in the summary row writer (Closure)
        Dim g As Graphics
        ' valColor is assigned only at the title and must be set before the table header fill and
        ' DrawSummaryRow use it. The lambda captures the variable itself, so it sees whatever
        ' brush the variable holds at call time.
        Dim valColor As SolidBrush
        Dim pageWidth As Integer
        ' --- FONTS ---
        Dim fontLogo As New Font("Segoe UI", 16, FontStyle.Bold)
        Dim fontBold As New Font("Segoe UI", 10, FontStyle.Bold)
        Dim fontNormal As New Font("Segoe UI", 10, FontStyle.Regular)
        Dim fontSmall As New Font("Segoe UI", 9, FontStyle.Regular)
        Dim borderPen As New Pen(Color.LightGray, 1)

        g = e.Graphics
        Dim leftMargin As Integer = 30
        Dim currentY As Integer = 30

        ' With leftMargin 30, contentWidth = 797 - 30 = 767 and colWidth = 767 \ 2 = 383.
        ' pageWidth is also the x of every right-aligned value.
        pageWidth = 797  ' Page Width

        Dim contentWidth As Integer = pageWidth - leftMargin
        Dim colWidth As Integer = contentWidth \ 2

        Dim stringFormatRight As New StringFormat() With {.Alignment = StringAlignment.Far}
        Dim stringFormatCenter As New StringFormat() With {.Alignment = StringAlignment.Center}

        ' --- COMPANY NAME (DYNAMIC) ---
        Dim compName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "SAMPLE STORE LTD", GlobalCompanyName)
        ' Measuring with the content width gives the wrapped height, so a company name that wraps
        ' pushes the address down.
        Dim szCompName As SizeF = g.MeasureString(compName, fontLogo, contentWidth)
        g.DrawString(compName, fontLogo, Brushes.Black, New RectangleF(leftMargin, currentY, contentWidth, szCompName.Height))
        currentY += CInt(szCompName.Height) + 5

        ' --- ADDRESS (DYNAMIC) ---
        Dim address As String = If(GlobalAddress, "Dubai, UAE")
        ' If(GlobalAddress, ...) falls back only when GlobalAddress is Nothing, so an empty string
        ' is drawn as it is. The thermal layout, by contrast, replaces an empty address.
        Dim szAddr As SizeF = g.MeasureString(address, fontNormal, contentWidth)
        g.DrawString(address, fontNormal, Brushes.Gray, New RectangleF(leftMargin, currentY, contentWidth, szAddr.Height))
        currentY += CInt(szAddr.Height) + 5

        ' --- ARABIC ADDRESS ---
        If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
            Dim szAddrArb As SizeF = g.MeasureString(GlobalAddressArabic, fontNormal, contentWidth)
            g.DrawString(GlobalAddressArabic, fontNormal, Brushes.Gray, New RectangleF(leftMargin, currentY, contentWidth, szAddrArb.Height))
            currentY += CInt(szAddrArb.Height) + 5
        End If

        If GlobalTRN <> "" Then
            g.DrawString("TRN: " & GlobalTRN, fontBold, Brushes.Black, leftMargin, currentY)
            currentY += 25
        End If
        g.DrawLine(borderPen, leftMargin, currentY, pageWidth, currentY) : currentY += 10

        ' --- TITLE ---
        valColor = New SolidBrush(Color.MediumPurple) ' Purple/Blue Color from ERP
        Dim titleText As String = If(IsReturnReceipt, "CREDIT NOTE / SALES RETURN", "Tax Invoice")
        ' A return uses a 24-point red title, while a sale uses an 18-point title in valColor.
        Dim fontTitle As Font = If(IsReturnReceipt, New Font("Segoe UI", 24, FontStyle.Bold), New Font("Segoe UI", 18, FontStyle.Bold))
        Dim titleBrush As Brush = If(IsReturnReceipt, New SolidBrush(Color.IndianRed), valColor)

        ' The title is centred at 30 + 767 / 2 = 413.5.
        g.DrawString(titleText, fontTitle, titleBrush, CSng(leftMargin + (contentWidth / 2)), currentY, stringFormatCenter)
        currentY += 40

        ' --- BILL TO & INVOICE DETAILS ---
        Dim billToY As Integer = currentY
        g.DrawString("Bill To", fontBold, Brushes.Black, leftMargin, billToY)
        g.DrawString("فاتورة ل", fontBold, Brushes.Black, leftMargin, billToY + 20) ' Bilingual

        Dim billToText As String = PrintCustomer
        If Not String.IsNullOrEmpty(PrintCustAddress) Then billToText &= vbCrLf & "Address / العنوان: " & PrintCustAddress
        If Not String.IsNullOrEmpty(PrintCustPhone) Then billToText &= vbCrLf & "Mobile / جوال: " & PrintCustPhone
        If Not String.IsNullOrEmpty(PrintCustTRN) Then billToText &= vbCrLf & "TRN / رقم الضريبي: " & PrintCustTRN

        ' The bill-to text wraps inside a rectangle 363 wide and 100 tall, starting 45 below the
        ' block's top; text beyond that rectangle is clipped.
        g.DrawString(billToText, fontNormal, Brushes.Black, New RectangleF(leftMargin, billToY + 45, colWidth - 20, 100))

        Dim invoiceY As Integer = billToY
        g.DrawString("Invoice Details", fontBold, Brushes.Black, pageWidth, invoiceY, stringFormatRight)
        g.DrawString("تفاصيل فاتورة", fontBold, Brushes.Black, pageWidth, invoiceY + 20, stringFormatRight)

        g.DrawString("Invoice No. / رقم الفاتورة: " & PrintInvoiceNo, fontNormal, Brushes.Black, pageWidth, invoiceY + 45, stringFormatRight)
        ' A PrintDate of the form "<date> <time>" prints its date part here and its time part
        ' below. With no space, the whole string is the date and the time line stays empty.
        g.DrawString("Date / التاريخ: " & PrintDate.Split(" "c)(0), fontNormal, Brushes.Black, pageWidth, invoiceY + 70, stringFormatRight)
        Dim timeStr As String = "" : If PrintDate.Contains(" ") Then timeStr = PrintDate.Split(" "c)(1)
        g.DrawString("Time / الوقت: " & timeStr, fontNormal, Brushes.Black, pageWidth, invoiceY + 95, stringFormatRight)
        ' The table starts a fixed 160 below the block's top, whatever height the bill-to text
        ' took.
        currentY = invoiceY + 160

        ' --- ITEMS TABLE ---
        g.FillRectangle(valColor, leftMargin, currentY, pageWidth - leftMargin, 30)
        ' The Qty, Rate and VAT headers are centred on each column's x plus 20, and Total is
        ' right-aligned 5 units inside the right edge.
        Dim xSNo As Integer = leftMargin + 5, xDesc As Integer = leftMargin + 40, xQty As Integer = 450, xRate As Integer = 540, xVat As Integer = 640
        g.DrawString("Description / الوصف", fontBold, Brushes.White, xDesc, currentY + 5)
        g.DrawString("Qty/كمية", fontBold, Brushes.White, xQty + 20, currentY + 5, stringFormatCenter)
        g.DrawString("Rate/سعر", fontBold, Brushes.White, xRate + 20, currentY + 5, stringFormatCenter)
        g.DrawString("VAT/ضريبة", fontBold, Brushes.White, xVat + 20, currentY + 5, stringFormatCenter)
        g.DrawString("Total/المجموع", fontBold, Brushes.White, pageWidth - 5, currentY + 5, stringFormatRight)
        currentY += 40

        Dim slNo As Integer = 1 : Dim totalQty As Decimal = 0 : Dim totalVat As Decimal = 0
        ' When PrintItems is Nothing, the table stays empty and totalQty and totalVat remain 0.
        If PrintItems IsNot Nothing Then
            For Each row As DataRow In PrintItems.Rows
                Dim itemName As String = row("colName").ToString() : Dim arabicName As String = "" : If PrintItems.Columns.Contains("colArabicName") Then arabicName = row("colArabicName").ToString()
                Dim qty As Decimal = GetSafeDec(row("colQty")) : Dim total As Decimal = GetSafeDec(row("colTotal")) : Dim price As Decimal = GetSafeDec(row("colPrice"))
                ' colBarcode is optional; when it is present and not empty, it adds a second line
                ' "BC: ..." under the description.
                Dim itemBarcode As String = "" : If PrintItems.Columns.Contains("colBarcode") Then itemBarcode = row("colBarcode").ToString()

                ' lineNet holds the amount without VAT and lineVat the VAT share, which is what the
                ' VAT column and totalVat receive. For example, a total of 52.50 gives lineNet
                ' 50.00 and lineVat 2.50.
                Dim lineNet As Decimal = total / 1.05 : Dim lineVat As Decimal = total - lineNet
                Dim descText As String = itemName & If(arabicName <> "", " | " & arabicName, "") : If itemBarcode <> "" Then descText &= vbCrLf & "BC: " & itemBarcode
                ' Descriptions over 80 characters are cut at 80. The count includes the Arabic
                ' part and the barcode line as well as the name.
                If descText.Length > 80 Then descText = descText.Substring(0, 80)

                totalQty += qty : totalVat += lineVat
                ' Each cell gets an 80-tall rectangle at the row's y, but only the description
                ' decides how far the row advances.
                Dim rectDesc As New RectangleF(xDesc, currentY, 380, 80)
                Dim rectQty As New RectangleF(xQty, currentY, 60, 80)
                Dim rectRate As New RectangleF(xRate, currentY, 70, 80)
                Dim rectVat As New RectangleF(xVat, currentY, 70, 80)
                Dim rectTotal As New RectangleF(pageWidth - 100, currentY, 100, 80)
                g.DrawString(descText, fontNormal, Brushes.Black, rectDesc)

                g.DrawString(qty.ToString("0.###"), fontNormal, Brushes.Black, rectQty, stringFormatCenter)

                ' --- DRAWING THE BLACK RING ---
                If row("colMark").ToString() = "YES" Then
                    Dim strQty As String = qty.ToString("0.###")
                    Dim sz = g.MeasureString(strQty, fontNormal)
                    Dim sX As Single = rectQty.Left + (rectQty.Width - sz.Width) / 2 ' Center in Qty column
                    ' Here the ring is an ellipse hugging the quantity text with 2 units of
                    ' margin, centred horizontally in the 60-wide Qty column, rather than a
                    ' circle.
                    Dim rect As New Rectangle(CInt(sX) - 2, CInt(rectQty.Top) - 2, CInt(sz.Width) + 4, CInt(sz.Height) + 4)

                    g.DrawEllipse(Pens.Black, rect)
                End If

                g.DrawString(price.ToString("N2"), fontNormal, Brushes.Black, rectRate, stringFormatCenter)
                g.DrawString(lineVat.ToString("N2"), fontNormal, Brushes.Black, rectVat, stringFormatCenter)
                g.DrawString(total.ToString("N2"), fontNormal, Brushes.Black, rectTotal, stringFormatRight)
                Dim descSize As SizeF = g.MeasureString(descText, fontNormal, 380)
                ' A row advances by its description's measured height plus 10, with a minimum of
                ' 25 for short descriptions.
                currentY += (Math.Max(25, CInt(descSize.Height) + 10)) : slNo += 1
            Next
        End If

        g.DrawLine(borderPen, leftMargin, currentY, pageWidth, currentY) : currentY += 5
        ' (Assume currency symbole is AED or similar)
        g.DrawString("Total  المجموع", fontBold, Brushes.Black, xSNo, currentY)
        g.DrawString(totalQty.ToString("0.###"), fontBold, Brushes.Black, xQty + 20, currentY, stringFormatCenter)
        g.DrawString(totalVat.ToString("N2"), fontBold, Brushes.Black, xVat + 20, currentY, stringFormatCenter)
        ' The grand total is parsed from PrintTotal after "AED" is removed. This figure also feeds
        ' the words, the summary and the balance fallback.
        Dim finalTotal As Decimal = GetSafeDec(PrintTotal.Replace("AED", "").Trim())
        g.DrawString(finalTotal.ToString("N2"), fontBold, Brushes.Black, pageWidth - 5, currentY, stringFormatRight)
        currentY += 25

        ' --- AMOUNT WORDS & FOOTER ---
        g.DrawLine(borderPen, leftMargin, currentY, pageWidth, currentY) : currentY += 10
        Dim startY_Words As Integer = currentY
        g.DrawString("Invoice Amount In Words / مبلغ الفاتورة بالكلمات", fontBold, Brushes.Black, leftMargin, currentY)
        ' The words line wraps within colWidth * 2 = 766 inside a 40-tall rectangle and combines
        ' NumberToWords with the N2 figure.
        g.DrawString("UAE Dirhams " & NumberToWords(finalTotal) & " (AED " & finalTotal.ToString("N2") & ")", fontNormal, Brushes.Gray, New RectangleF(leftMargin, currentY + 25, colWidth * 2, 40))

        g.DrawString("Terms and Conditions / الشروط والأحكام", fontBold, Brushes.Black, leftMargin, currentY + 70)
        g.DrawString(If(GlobalFooter = "", "Thanks for doing business with us!", GlobalFooter), fontNormal, Brushes.Gray, leftMargin, currentY + 95)

        Dim fontSummaryLabel As New Font("Segoe UI", 10, FontStyle.Bold)  ' For highlighted rows
        Dim labelX As Integer = xRate
        Dim DrawSummaryRow As Action(Of String, String, Boolean, Integer) =
            Sub(lbl, val, highlight, byValY)
                ' A highlighted row gets a valColor bar running from 10 left of labelX to 10 past
                ' the page edge, with label and value in bold white.
                If highlight Then g.FillRectangle(valColor, labelX - 10, byValY - 2, pageWidth - labelX + 15, 23)
                g.DrawString(lbl, If(highlight, fontSummaryLabel, fontNormal), If(highlight, Brushes.White, Brushes.Black), labelX, byValY)
                ' Every value gets " AED" appended, so the values passed in must be bare numbers.
                g.DrawString(val & " AED", If(highlight, fontSummaryLabel, fontNormal), If(highlight, Brushes.White, Brushes.Black), pageWidth - 5, byValY, stringFormatRight)
            End Sub

        ' The prefixes are removed so GetSafeDec sees only the number.
        Dim subStr As String = PrintSubTotal.Replace("AED", "").Replace("Sub:", "").Trim()
        Dim vatStr As String = PrintVAT.Replace("AED", "").Replace("VAT:", "").Replace("VAT (5%):", "").Trim()

        ' Print Dynamic Totals Logic
        DrawSummaryRow("Sub Total / المجموع الفرعي", GetSafeDec(subStr).ToString("N2"), False, startY_Words) : startY_Words += 25
        ' Summary rows begin at startY_Words, the same y as the words block, but at labelX = 540.
        ' They therefore sit to the right of the words and terms text, and each row takes 25.
        DrawSummaryRow("VAT@5% / إجمالي الضريبة", GetSafeDec(vatStr).ToString("N2"), False, startY_Words) : startY_Words += 25
        DrawSummaryRow("Total / الصافي", finalTotal.ToString("N2"), True, startY_Words) : startY_Words += 25

        ' --- OTHER CHARGES ROW IF EXISTS ---
        Dim otherChargesAmt As Decimal = GetSafeDec(PrintOtherCharges)
        ' As on the thermal receipt, other charges add a row plus a highlighted final total equal
        ' to finalTotal plus the charges.
        If otherChargesAmt > 0 Then
            DrawSummaryRow("Other Charges / رسوم أخرى", otherChargesAmt.ToString("N2"), False, startY_Words)
            startY_Words += 25

            Dim finalTotalDec As Decimal = finalTotal + otherChargesAmt
            DrawSummaryRow("Final Total / الإجمالي النهائي", finalTotalDec.ToString("N2"), True, startY_Words)
            startY_Words += 25
        End If
        ' -----------------------------------------------

        Dim recvAmount As Decimal = If(frmPOS.FinalCashTendered > 0, frmPOS.FinalCashTendered, 0D)
        ' Cash and card are summed into one Received row: 50.00 cash and 30.00 card print as
        ' 80.00.
        If frmPOS.FinalCardTendered > 0 Then recvAmount += frmPOS.FinalCardTendered

        If recvAmount > 0 Then DrawSummaryRow("Received / مستلم", recvAmount.ToString("N2"), False, startY_Words) : startY_Words += 25
        If frmPOS.FinalChangeAmount > 0 Then DrawSummaryRow("Change / باقي", frmPOS.FinalChangeAmount.ToString("N2"), False, startY_Words) : startY_Words += 25

        Dim trueOldBal As Decimal = 0, trueNewBal As Decimal = 0
        ' finalTotal is passed as the bill amount, which is used only if the balance lookup fails.
        GetTrueCustomerBalances(PrintInvoiceNo, finalTotal, trueOldBal, trueNewBal)

        ' Print balance rows if there is an actual balance
        If trueOldBal <> 0 OrElse trueNewBal <> 0 Then
            ' The thermal and dot-matrix layouts test the customer name, but here the balance rows
            ' appear whenever either balance is non-zero.
            startY_Words += 10
            DrawSummaryRow("Prev Balance / الرصيد السابق", trueOldBal.ToString("N2"), False, startY_Words)
            startY_Words += 25
            DrawSummaryRow("New Balance / الرصيد الجديد", trueNewBal.ToString("N2"), False, startY_Words)
            startY_Words += 25
        End If

        ' The note spans the full content width under the summary rows and advances by its
        ' measured height.
        If Not String.IsNullOrEmpty(PrintRemark) Then
            Dim noteText As String = "Note / ملاحظة: " & PrintRemark
            Dim szNote As SizeF = g.MeasureString(noteText, fontNormal, contentWidth)
            Dim noteRect As New RectangleF(leftMargin, startY_Words, contentWidth, szNote.Height)
            g.DrawString(noteText, fontNormal, Brushes.Black, noteRect)
            startY_Words += CInt(Math.Ceiling(szNote.Height)) + 10
        End If

        ' ==========================================================
        ' THE MATCHING BARCODE
        ' ==========================================================
        Try
            If PrintInvoiceNo <> "" Then
                ' The Code 39 barcode is drawn at the left margin under the summary. Any exception
                ' here is swallowed, so the rest of the invoice still prints.
                Dim barcodeFont As New Font("3 of 9 Barcode", 28, FontStyle.Regular)
                Dim barcodeString As String = "*" & PrintInvoiceNo & "*"
                g.DrawString(barcodeString, barcodeFont, Brushes.Black, leftMargin, startY_Words)
            End If
        Catch ex As Exception
            ' Fallback handled silently
        End Try
    End Sub

    ' ---------------------------------------------------------
    ' 9. DOT MATRIX PRINT LOGIC (PURCHASES & COMPANY INFO)
    ' ---------------------------------------------------------
    ' Description: Standard continuous stationery printing
    ' ---------------------------------------------------------
    Private Sub PrintPage_DotMatrix(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws a one-page invoice in Courier New, whose fixed-width characters let PadLeft align
        ' numbers in columns. Company details run down the left from y 40, while the title,
        ' invoice number and date sit at fixed positions on the right. Items take one 25-unit line
        ' each, and the footer is pinned at y 1000. HasMorePages is never set, so long lists stay
        ' on this single page.
        Dim g As Graphics = e.Graphics
        Dim fontReg As New Font("Courier New", 10, FontStyle.Regular)
        Dim fontBold As New Font("Courier New", 10, FontStyle.Bold)
        ' Column x values are: description 20, quantity 350, rate 420, VAT 550 and total 680.
        ' Rules run to 680 + 100 = 780.
        Dim x As Integer = 20 : Dim xQty As Integer = 350 : Dim xRate As Integer = 420 : Dim xVat As Integer = 550 : Dim xTot As Integer = 680 : Dim y As Integer = 40

        ' --- HEADER SECTION ---

        ' 1. Company Name (Always Print)
        ' Note: In typical account files, Company Name is usually English only for header.
        Dim szComp As SizeF = g.MeasureString(If(GlobalCompanyName, ""), fontBold, 300)
        ' If(GlobalCompanyName, "") replaces only Nothing. The name wraps inside 300 units, so it
        ' stays left of the fixed header on the right.
        g.DrawString(If(GlobalCompanyName, ""), fontBold, Brushes.Black, New RectangleF(x, y, 300, szComp.Height))
        ' y is an Integer, so the Single height added to it is rounded to a whole unit.
        y += szComp.Height + 5

        ' 2. Company Arabic Name
        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontBold, 300)
            g.DrawString(GlobalCompanyNameArabic, fontBold, Brushes.Black, New RectangleF(x, y, 300, szCompArb.Height))
            y += szCompArb.Height + 5
        End If

        ' 3. Address (Always Print)
        Dim szAddr As SizeF = g.MeasureString(If(GlobalAddress, ""), fontReg, 300)
        g.DrawString(If(GlobalAddress, ""), fontReg, Brushes.Black, New RectangleF(x, y, 300, szAddr.Height))
        y += szAddr.Height + 5

        ' 4. Arabic Address (Conditional)
        If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
            Dim szAddrArb As SizeF = g.MeasureString(GlobalAddressArabic, fontReg, 300)
            g.DrawString(GlobalAddressArabic, fontReg, Brushes.Black, New RectangleF(x, y, 300, szAddrArb.Height))
            y += szAddrArb.Height + 5
        End If

        ' 5. TRN
        If GlobalTRN <> "" Then
            g.DrawString("TRN / رقم ضريبة القيمة المضافة: " & GlobalTRN, fontBold, Brushes.Black, x, y)
            y += 30
        End If

        ' 6. Invoice Type & Meta
        Dim headerText As String = If(IsReturnReceipt, "SALES RETURN", "TAX INVOICE / فاتورة ضريبية")
        ' These three lines are drawn at fixed y values of 40, 70 and 90, independent of y, so
        ' they line up with the first lines of the company block on the left.
        g.DrawString(headerText, fontBold, Brushes.Black, xTot - 50, 40)
        g.DrawString("Inv No / رقم : " & PrintInvoiceNo, fontReg, Brushes.Black, xTot - 120, 70)
        g.DrawString("Date / التاريخ : " & PrintDate, fontReg, Brushes.Black, xTot - 120, 90)

        ' --- CUSTOMER SECTION ---
        g.DrawString("Customer / العميل: " & PrintCustomer, fontBold, Brushes.Black, x, y)
        y += 30
        g.DrawLine(Pens.Black, x, y, xTot + 100, y)
        y += 5

        ' --- ITEMS HEADER ---
        g.DrawString("ITEM DESCRIPTION / الوصف", fontBold, Brushes.Black, x, y)
        g.DrawString("QTY", fontBold, Brushes.Black, xQty, y)
        g.DrawString("RATE", fontBold, Brushes.Black, xRate, y)
        g.DrawString("VAT", fontBold, Brushes.Black, xVat, y)
        g.DrawString("TOTAL", fontBold, Brushes.Black, xTot, y)

        y += 20
        g.DrawLine(Pens.Black, x, y, xTot + 100, y)
        y += 10

        ' --- ITEMS LOOP ---
        For Each row As DataRow In PrintItems.Rows
            Dim itemName As String = row("colName").ToString()
            Dim itemArabic As String = ""
            If PrintItems.Columns.Contains("colArabicName") Then
                itemArabic = row("colArabicName").ToString()
            End If

            Dim fullDesc As String = itemName & If(itemArabic <> "", " | " & itemArabic, "")
            ' The combined English and Arabic description is cut to 35 characters so it ends
            ' before the quantity column at 350.
            If fullDesc.Length > 35 Then fullDesc = fullDesc.Substring(0, 35)

            Dim qty As Decimal = GetSafeDec(row("colQty"))
            Dim total As Decimal = GetSafeDec(row("colTotal"))
            Dim rate As Decimal = GetSafeDec(row("colPrice"))
            ' itemExVat holds the amount without VAT and itemVatAmt the VAT share, which is what the
            ' VAT column shows. For example, 52.50 gives 50.00 and 2.50.
            Dim itemExVat As Decimal = total / 1.05
            Dim itemVatAmt As Decimal = total - itemExVat

            g.DrawString(fullDesc, fontReg, Brushes.Black, x, y)

            ' --- DRAW RING FOR QTY ---
            Dim strQty As String = qty.ToString("0.###")
            g.DrawString(strQty, fontReg, Brushes.Black, xQty, y)

            If row("colMark").ToString() = "YES" Then
                ' Simple ellipse around qty column (using fixed width for Dot Matrix)
                Dim sz = g.MeasureString(strQty, fontReg)
                ' The ring is an ellipse around the quantity text, 2 units outside it on each
                ' side, anchored at the column's fixed x.
                Dim r As New Rectangle(xQty - 2, y - 2, CInt(sz.Width) + 4, CInt(sz.Height) + 4)
                g.DrawEllipse(Pens.Black, r)
            End If

            g.DrawString(rate.ToString("0.00"), fontReg, Brushes.Black, xRate, y)
            g.DrawString(itemVatAmt.ToString("0.00"), fontReg, Brushes.Black, xVat, y)
            g.DrawString(total.ToString("0.00"), fontReg, Brushes.Black, xTot, y)

            ' Each item takes a fixed 25 units because the description is drawn at a point without
            ' a width, so it never wraps.
            y += 25
        Next

        g.DrawLine(Pens.Black, x, y, xTot + 100, y)
        y += 10

        ' --- TOTALS SECTION ---
        Dim totLabelX As Integer = xVat - 100
        ' Labels start at 550 - 100 = 450 and values at 680, the total column's x.
        Dim totValX As Integer = xTot

        g.DrawString("Sub Total / المجموع الفرعي:", fontReg, Brushes.Black, totLabelX, y)
        ' In Courier New, PadLeft(10) right-aligns values of up to 10 characters. "125.50" gets
        ' four leading spaces, so its last digit lands where a 10-character value's would.
        g.DrawString(PrintSubTotal.PadLeft(10), fontReg, Brushes.Black, totValX, y)
        y += 20
        g.DrawString("Total VAT / إجمالي الضريبة:", fontReg, Brushes.Black, totLabelX, y)
        g.DrawString(PrintVAT.PadLeft(10), fontReg, Brushes.Black, totValX, y)
        y += 20
        ' The total is printed bold without a label, directly under the VAT line.
        g.DrawString(PrintTotal.PadLeft(10), fontBold, Brushes.Black, totValX, y)

        y += 30 ' Space before extra lines

        ' --- EXTRA CHARGES IF ANY ---
        Dim otherChargesAmt As Decimal = GetSafeDec(PrintOtherCharges)
        If otherChargesAmt > 0 Then
            g.DrawString("Other Charges / رسوم أخرى:", fontReg, Brushes.Black, totLabelX, y)
            g.DrawString(otherChargesAmt.ToString("N2").PadLeft(10), fontReg, Brushes.Black, totValX, y)
            y += 20

            ' Example: PrintTotal "200.00" and other charges of 25 print a final total of 225.00.
            Dim finalTotalDec As Decimal = GetSafeDec(PrintTotal) + otherChargesAmt
            g.DrawString("Final Total / الإجمالي النهائي:", fontBold, Brushes.Black, totLabelX, y)
            g.DrawString(finalTotalDec.ToString("N2").PadLeft(10), fontBold, Brushes.Black, totValX, y)
            y += 30
        End If
        ' ---------------------------------------------------------

        If frmPOS.FinalCashTendered > 0 Then
            g.DrawString("Cash Given:", fontReg, Brushes.Black, totLabelX, y)
            g.DrawString(frmPOS.FinalCashTendered.ToString("N2").PadLeft(10), fontReg, Brushes.Black, totValX, y)
            y += 20
        End If
        If frmPOS.FinalCardTendered > 0 Then
            g.DrawString("Card Paid:", fontReg, Brushes.Black, totLabelX, y)
            g.DrawString(frmPOS.FinalCardTendered.ToString("N2").PadLeft(10), fontReg, Brushes.Black, totValX, y)
            y += 20
        End If
        If frmPOS.FinalChangeAmount > 0 Then
            g.DrawString("Change Returned:", fontBold, Brushes.Black, totLabelX, y)
            g.DrawString(frmPOS.FinalChangeAmount.ToString("N2").PadLeft(10), fontBold, Brushes.Black, totValX, y)
            y += 30
        End If

        ' --- TRUE CUSTOMER BALANCES ENGINE (WITH INV NO) ---
        Dim currentBillAmt As Decimal = GetSafeDec(PrintTotal)
        Dim trueOldBal As Decimal = 0, trueNewBal As Decimal = 0
        GetTrueCustomerBalances(PrintInvoiceNo, currentBillAmt, trueOldBal, trueNewBal)

        ' As on the thermal receipt, names containing "WALKING" or "CASH" in any letter case hide
        ' the balance lines.
        If Not PrintCustomer.ToUpper().Contains("WALKING") AndAlso Not PrintCustomer.ToUpper().Contains("CASH") Then
            g.DrawString("Prev. Balance / الرصيد السابق:", fontReg, Brushes.Black, totLabelX, y)
            g.DrawString(trueOldBal.ToString("N2").PadLeft(10), fontReg, Brushes.Black, totValX, y)
            y += 20
            g.DrawString("New Balance / الرصيد الجديد:", fontBold, Brushes.Black, totLabelX, y)
            g.DrawString(trueNewBal.ToString("N2").PadLeft(10), fontBold, Brushes.Black, totValX, y)
            y += 20
        End If

        ' --- REMARK ---
        If Not String.IsNullOrEmpty(PrintRemark) Then
            Dim noteText As String = "Note: " & PrintRemark
            ' Measure the text to get the exact required height
            Dim szNote As SizeF = g.MeasureString(noteText, fontReg, (xTot - x) + 100)
            ' Define the precise rectangle
            Dim noteRect As New RectangleF(x, y, (xTot - x) + 100, szNote.Height)
            ' Draw the string
            g.DrawString(noteText, fontReg, Brushes.Black, noteRect)
            ' Move Y down based on the actual text height to avoid overlap
            y += CInt(Math.Ceiling(szNote.Height)) + 15
        End If

        ' --- FOOTER ---
        y = 1000 ' Footer fixed at bottom for continuous stationery
        ' The footer is always drawn at y 1000, whatever height the content above reached.
        ' If(GlobalFooter, ...) uses the default only when GlobalFooter is Nothing.
        Dim footerText As String = If(GlobalFooter, "Thank You!")
        g.DrawString(footerText, fontReg, Brushes.Black, x, y)
        g.DrawString("Auth. Signatory", fontReg, Brushes.Black, xTot, y)
    End Sub

    ' ---------------------------------------------------------
    ' 6. DAILY REPORT PRINT (SEPARATED LOGIC)
    ' ---------------------------------------------------------
    ' ***************************************************************
    '  DAILY REPORT LAYOUT (With Columns)
    ' ***************************************************************

    ' This dry run calculates the height to fit the ExpTable and contents.
    '
    Private Function CalculateDailyReportHeight(g As Graphics) As Integer
        ' Returns a fixed height for the daily report. The header and summary blocks add 10 + 55 +
        ' 138 + 66 + 74 = 343. When Rep_ExpTable has rows, it adds 23, plus 15 per expense row,
        ' plus 5. The footer adds 65. Three expense rows give 343 + 23 + 45 + 5 + 65 = 481; none
        ' give 408.
        Dim currentY As Integer = 10
        Dim fontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim fontBold As New Font("Consolas", 10, FontStyle.Bold)
        Dim fontNormal As New Font("Consolas", 9, FontStyle.Regular)

        ' Header Block
        currentY += 55

        currentY += 138
        currentY += 66
        currentY += 74

        ' Expense Breakdown Block (dynamic count)
        If Rep_ExpTable IsNot Nothing AndAlso Rep_ExpTable.Rows.Count > 0 Then
            currentY += 23 ' Title + Line + 5 space
            For Each r As DataRow In Rep_ExpTable.Rows
                ' Each row adds 15, the same step the report uses for each expense line.
                currentY += 15
            Next
            currentY += 5 ' extra margin padding
        End If

        ' Final Footer block
        currentY += 20 + 25 + 20

        Return currentY
    End Function

    ''' <summary>
    ''' Starts the printing process for the Daily Close Report using Thermal 80mm layout.
    ''' </summary>
    Public Sub PrintDailyReport()
        ' Starts the daily closing report on the thermal printer. The index is cleared before
        ' printing so the first page draws the header. PrintPage_DailyReport_Thermal then reads
        ' the Rep_* fields and Rep_ExpTable, which the caller must fill first.
        Try
            ' Reset index to 0
            m_DailyExpIndex = 0

            ' Initialize Print Document
            Dim pd As New Printing.PrintDocument()
            If UserPrinter <> "" Then pd.PrinterSettings.PrinterName = UserPrinter

            ' Hook the Report Render Handler
            AddHandler pd.PrintPage, AddressOf PrintPage_DailyReport_Thermal

            ' Start Print (This immediately queues the job in the Windows Print Queue)
            pd.Print()

        Catch ex As Exception
            ' Any failure ends the job with this message, including one thrown while drawing a
            ' page.
            MsgBox("Print Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' UI drawing routine for Daily Closing Report
    ''' </summary>
    Private Sub PrintPage_DailyReport_Thermal(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws one page of the daily closing report. The first page, when m_DailyExpIndex is 0,
        ' carries the title, the date and the sales, purchase and cash-movement blocks. Expense
        ' rows follow from the index until y passes 750, and the net cash footer is drawn only
        ' after the last expense row.
        Dim g = e.Graphics

        Dim fontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim fontBold As New Font("Consolas", 10, FontStyle.Bold)
        Dim fontNormal As New Font("Consolas", 9, FontStyle.Regular)

        Dim currentY As Integer = 10
        Dim sfCenter As New StringFormat() With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat() With {.Alignment = StringAlignment.Far}

        ' Values are right-aligned at paperWidth and labels start at 5, so each row spans the
        ' 280-unit roll.
        Dim paperWidth As Integer = 280 ' 80mm width Thermal limit
        Dim cutOffYLimit As Integer = 750

        ' --- HEADER (SHOW ONLY ON FIRST PAGE RUN) ---
        If m_DailyExpIndex = 0 Then
            g.DrawString("DAILY CLOSING REPORT", fontTitle, Brushes.Black, CSng(paperWidth / 2), currentY, sfCenter)
            currentY += 25
            g.DrawString("Date: " & ReportDate.ToString("dd-MMM-yyyy"), fontNormal, Brushes.Black, CSng(paperWidth / 2), currentY, sfCenter)
            currentY += 20
            g.DrawLine(Pens.Black, 0, currentY, paperWidth, currentY)
            currentY += 10

            ' --- SALES BLOCK ---
            g.DrawString("--- SALES ---", fontBold, Brushes.Black, 5, currentY)
            currentY += 20
            g.DrawString("Total Sales:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_Sales.ToString("N2"), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
            g.DrawString("Sales Returns:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_Return.ToString("N2"), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
            g.DrawString("Net Sales:", fontBold, Brushes.Black, 5, currentY)
            ' Net sales are computed here: 1,000.00 in sales and 150.00 in returns print 850.00.
            g.DrawString((Rep_Sales - Rep_Return).ToString("N2"), fontBold, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 20
            g.DrawString("Bills Count:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_CountSales.ToString(), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
            currentY += 10

            ' --- PURCHASE BLOCK ---
            g.DrawString("--- PURCHASE ---", fontBold, Brushes.Black, 5, currentY)
            currentY += 20
            g.DrawString("Total Purchase:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_Purch.ToString("N2"), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
            currentY += 10

            ' --- CASH MOVEMENT BLOCK ---
            g.DrawString("--- CASH MOVEMENT ---", fontBold, Brushes.Black, 5, currentY)
            currentY += 20
            g.DrawString("(+) Rec. from Cust:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_Rec.ToString("N2"), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
            g.DrawString("(-) Paid to Supp:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_Paid.ToString("N2"), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
            g.DrawString("(-) Expenses:", fontNormal, Brushes.Black, 5, currentY)
            g.DrawString(Rep_Exp.ToString("N2"), fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 18
        Else
            ' Continuation pages start at the top with only the remaining expense rows and the
            ' footer.
            currentY = 5
        End If

        ' --- EXPENSES BREAKDOWN ---
        If Rep_ExpTable IsNot Nothing AndAlso Rep_ExpTable.Rows.Count > 0 Then
            ' The breakdown title is drawn only on the page where the first expense row appears.
            If m_DailyExpIndex = 0 Then
                currentY += 5
                g.DrawString("- EXPENSE BREAKDOWN -", fontNormal, Brushes.Black, CSng(paperWidth / 2), currentY, sfCenter)
                currentY += 18
            End If

            For i As Integer = m_DailyExpIndex To Rep_ExpTable.Rows.Count - 1
                Dim r As DataRow = Rep_ExpTable.Rows(i)
                ' Each row reads cat_name, description and amount, and a non-empty description is
                ' added in brackets after the category, e.g. "  Fuel (delivery van)".
                Dim cat As String = "  " & r("cat_name").ToString()
                If r("description").ToString() <> "" Then cat &= " (" & r("description").ToString() & ")"
                ' Convert.ToDecimal throws on a DBNull amount, which ends the whole job in
                ' PrintDailyReport's message box.
                Dim val As String = Convert.ToDecimal(r("amount")).ToString("N2")

                g.DrawString(cat, fontNormal, Brushes.Black, 5, currentY)
                g.DrawString(val, fontNormal, Brushes.Black, paperWidth, currentY, sfRight)
                currentY += 15

                ' Track the row index for pagination state
                m_DailyExpIndex += 1

                ' As in the thermal receipt, the index already points past the drawn row, so the
                ' next page resumes with the following row. If the last row crosses the limit, the
                ' next page holds only the footer.
                If currentY > cutOffYLimit Then
                    e.HasMorePages = True
                    Return
                End If
            Next
        End If

        ' --- FOOTER BLOCK ---
        currentY += 10
        g.DrawLine(Pens.Black, 0, currentY, paperWidth, currentY)
        currentY += 5
        g.DrawString("NET CASH:", fontTitle, Brushes.Black, 5, currentY)
        g.DrawString(Rep_Net.ToString("N2"), fontTitle, Brushes.Black, paperWidth, currentY, sfRight)
        currentY += 30
        ' Only the hour and minute of printing are shown.
        g.DrawString("Generated: " & Now.ToString("HH:mm"), fontNormal, Brushes.Gray, CSng(paperWidth / 2), currentY, sfCenter)

        ' Reset the index after the report is printed
        m_DailyExpIndex = 0

        ' End Report Print Job
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Returns the customer's balance after the invoice invNo (trueNewBal) and before it
    ''' (trueOldBal), read from the database instead of from PrintOldBalance. The new balance is the
    ''' customer's current_balance. The old one removes the invoice's unpaid part, or adds it back
    ''' for a return. billAmount is used only when the lookup throws.
    ''' </summary>
    Public Sub GetTrueCustomerBalances(invNo As String, billAmount As Decimal, ByRef trueOldBal As Decimal, ByRef trueNewBal As Decimal)
        ' Both start at 0, so a skipped lookup, or an invoice with no matching row, returns 0 and
        ' 0.
        trueNewBal = 0 : trueOldBal = 0

        ' Names containing "CASH" in any letter case skip the database and return 0 and 0. OrElse
        ' keeps ToUpper from being called when PrintCustomer is Nothing, and in that case the
        ' lookup runs.
        If PrintCustomer Is Nothing OrElse Not PrintCustomer.ToUpper().Contains("CASH") Then
            ' If connecting, querying or converting throws, the Catch sets trueOldBal from
            ' billAmount and whatever trueNewBal already held. With a failure before any read, a
            ' 120.00 sale gives old -120.00 and new 0.
            Try
                ' An empty db_port setting falls back to a fixed default port; the other
                ' connection values come straight from the settings.
                Dim port = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)
                Dim connStr = $"Server={My.Settings.db_server};Port={port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};"

                Using c As New MySqlConnection(connStr)
                    c.Open()
                    ' The "True Current Balance" is the running total, minus any payments received for THIS specific invoice.
                    ' We query it directly so it instantly bypasses any image/status caching.
                    Dim query As String = "SELECT c.current_balance, s.grand_total, (SELECT COALESCE(SUM(credit), 0) FROM customer_ledger WHERE reference_no LIKE CONCAT(@inv, '-%') AND txn_type = 'Payment') as total_paid FROM customers c JOIN sales_header s ON c.cust_id = s.cust_id WHERE s.invoice_no = @inv"
                    ' The query joins the invoice's sales_header row with its customer. It also
                    ' sums the credit of every 'Payment' ledger row whose reference_no begins with
                    ' the invoice number and a dash, so payments recorded against the invoice reduce the
                    ' amount still due.
                    Using cmd As New MySqlCommand(query, c)
                        ' The same @inv value serves both the outer WHERE and the LIKE prefix.
                        cmd.Parameters.AddWithValue("@inv", invNo)
                        Using r = cmd.ExecuteReader()
                            ' When no invoice matches, both balances stay at 0, because no
                            ' exception reaches the fallback.
                            If r.Read() Then
                                trueNewBal = If(IsDBNull(r("current_balance")), 0, Convert.ToDecimal(r("current_balance")))
                                Dim grandT = If(IsDBNull(r("grand_total")), 0, Convert.ToDecimal(r("grand_total")))
                                Dim paid = If(IsDBNull(r("total_paid")), 0, Convert.ToDecimal(r("total_paid")))

                                ' Example: current_balance 500.00, grand_total 200.00 and 50.00
                                ' paid give netBillDue 150.00. A sale then shows old 350.00 and
                                ' new 500.00, while a return shows old 650.00.
                                Dim netBillDue As Decimal = grandT - paid

                                If IsReturnReceipt Then
                                    ' Returns increase the customer's final credit limit, so we add the net return back to actual balance!
                                    ' (a return's grand_total is stored negative, hence Abs)
                                    trueOldBal = trueNewBal + Math.Abs(netBillDue)
                                Else
                                    ' Sales reduce their balance
                                    trueOldBal = trueNewBal - netBillDue
                                End If
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Emergency fallback if DB is disconnected
                If IsReturnReceipt Then trueOldBal = trueNewBal + billAmount Else trueOldBal = trueNewBal - billAmount
            End Try
        End If
    End Sub

    ' ---------------------------------------------------------
    ' 7. SAVE RECEIPT AS PNG IMAGE (Dynamic Height & Clipboard)
    ' ---------------------------------------------------------
    Public Sub SaveReceiptAsPNG(ByVal filePath As String)
        ' Renders the thermal receipt into a 300-wide PNG instead of on paper, for sharing. The
        ' height is measured first with CalculateThermalHeight, and the bitmap is drawn by calling
        ' PrintPage_Thermal once. The image is then saved when filePath is set and copied to the
        ' clipboard.
        Try
            LoadGlobalCompanySettings()

            ' 1. DYNAMIC MEASUREMENT PHASE
            Dim tempHeight As Integer = 500 ' Default start
            ' Graphics.FromHwnd(IntPtr.Zero) gives a screen Graphics for measuring, so no printer
            ' or window is needed.
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                tempHeight = CalculateThermalHeight(g)
            End Using

            ' Add padding buffer so ending line separation is beautiful
            Dim finalHeight As Integer = tempHeight + 150

            ' 2. DRAWING PHASE
            Using bmp As New Bitmap(300, finalHeight)
                ' The bitmap is 300 wide, so the 280-unit layout leaves a blank strip on the
                ' right.
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

                    Dim dummyBounds As New Rectangle(0, 0, 300, finalHeight)
                    Dim marginsBounds As New Rectangle(0, 0, 300, finalHeight)
                    ' A PrintPageEventArgs built around the bitmap's Graphics lets the printer
                    ' handler draw into the image unchanged; the thermal handler reads neither the
                    ' bounds nor the page settings.
                    Dim ev As New PrintPageEventArgs(g, dummyBounds, marginsBounds, New PageSettings())

                    ' Bypass the printer cut line limit
                    Try
                        ' The handler is called only once. m_ThermalItemIndex is set to 0 first,
                        ' since a paper print stopped after a page leaves it further on, and the
                        ' raised cut-off set here draws every item in that one call.
                        IsWhatsAppSharing = True
                        m_ThermalItemIndex = 0
                        PrintPage_Thermal(Nothing, ev)
                    Finally
                        IsWhatsAppSharing = False
                    End Try
                End Using

                ' Save to disk only if requested (e.g. Settings)
                If filePath <> "" Then bmp.Save(filePath, Imaging.ImageFormat.Png)

                ' Copy to clipboard
                Try
                    ' Clipboard failures are ignored. An empty filePath means the image goes only
                    ' to the clipboard.
                    Clipboard.SetImage(bmp)
                Catch ex As Exception
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Error generating bill image: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Renders the A4 invoice into an 827-wide PNG by calling PrintPage_A4 once, then always saves
    ''' it to filePath and copies it to the clipboard.
    ''' </summary>
    Public Sub SaveReceiptAsA4_PNG(ByVal filePath As String)
        Try
            LoadGlobalCompanySettings()

            ' 1. DYNAMIC MEASUREMENT PHASE
            Dim finalHeight As Integer = 1169 ' Default height
            ' The base height of 1169 grows by 20 for each row beyond 30: 40 rows give 1169 + 10 *
            ' 20 = 1369.
            If PrintItems.Rows.Count > 30 Then
                finalHeight += (PrintItems.Rows.Count - 30) * 20
            End If

            ' 2. DRAWING PHASE (A4 at ~96 DPI)
            Using bmp As New Bitmap(827, finalHeight)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

                    Dim dummyBounds As New Rectangle(0, 0, 827, finalHeight)
                    Dim marginsBounds As New Rectangle(0, 0, 827, finalHeight)
                    Dim ev As New PrintPageEventArgs(g, dummyBounds, marginsBounds, New PageSettings())
                    PrintPage_A4(Nothing, ev)
                End Using

                ' Save to disk
                bmp.Save(filePath, Imaging.ImageFormat.Png)

                ' Copy to clipboard
                Try
                    ' The clipboard copy is reached only after Save succeeds. An empty or invalid
                    ' filePath throws in Save and goes straight to the message box, while
                    ' clipboard errors themselves are ignored.
                    Clipboard.SetImage(bmp)
                Catch ex As Exception
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Error generating A4 bill image: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ' ***************************************************************
    '  A4 LAYOUT FOR PAYMENTS (Formal Receipt)
    ' ***************************************************************
    Public Sub SavePaymentReceiptAsA4_PNG(ByVal receiptNo As String, ByVal custName As String, ByVal amount As String, ByVal pDate As DateTime, ByVal pMode As String, ByVal remarks As String)
        ' Draws a one-page A4 payment receipt onto a fixed 827 x 800 bitmap. It then saves the
        ' image into a folder named after the customer under the bill folder and copies it to the
        ' clipboard. The customer's address, phone and TRN come from the shared PrintCust* fields,
        ' not from the parameters, so the caller must set or clear those fields first.
        Try
            LoadGlobalCompanySettings()

            Dim finalHeight As Integer = 800
            Using bmp As New Bitmap(827, finalHeight)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

                    ' --- FONTS ---
                    Dim fontLandLogo As New Font("Segoe UI", 16, FontStyle.Bold)
                    Dim fontLandBold As New Font("Segoe UI", 12, FontStyle.Bold)
                    Dim fontLandSmall As New Font("Segoe UI", 12, FontStyle.Regular)
                    Dim borderPen As New Pen(Color.LightGray, 1)

                    ' --- COORDINATES ---
                    Dim leftMargin As Integer = 50
                    ' The text area runs from x 50 to 777, so contentWidth is 727 and the title is
                    ' centred at 727 / 2 + 50 = 413.5.
                    Dim rightAlignX As Integer = 777
                    Dim currentY As Integer = 50

                    ' ==========================================
                    ' 1. HEADER
                    ' ==========================================
                    Dim stringFormatRight As New StringFormat() With {.Alignment = StringAlignment.Far}
                    Dim stringFormatCenter As New StringFormat() With {.Alignment = StringAlignment.Center}

                    Dim contentWidth As Integer = rightAlignX - leftMargin

                    Dim compName As String = If(String.IsNullOrEmpty(GlobalCompanyName), "SAMPLE STORE LTD", GlobalCompanyName)
                    Dim szCompName As SizeF = g.MeasureString(compName, fontLandLogo, contentWidth)
                    g.DrawString(compName, fontLandLogo, Brushes.Black, New RectangleF(leftMargin, currentY, contentWidth, szCompName.Height))
                    currentY += CInt(szCompName.Height) + 5

                    ' Only Nothing triggers the default address; an empty GlobalAddress is drawn
                    ' as it is.
                    Dim address As String = If(GlobalAddress, "Dubai, UAE")
                    Dim szAddr As SizeF = g.MeasureString(address, fontLandSmall, contentWidth)
                    g.DrawString(address, fontLandSmall, Brushes.Gray, New RectangleF(leftMargin, currentY, contentWidth, szAddr.Height))
                    currentY += CInt(szAddr.Height) + 5

                    ' --- ARABIC ADDRESS ---
                    If Not String.IsNullOrEmpty(GlobalAddressArabic) Then
                        Dim szAddrArb As SizeF = g.MeasureString(GlobalAddressArabic, fontLandSmall, contentWidth)
                        g.DrawString(GlobalAddressArabic, fontLandSmall, Brushes.Gray, New RectangleF(leftMargin, currentY, contentWidth, szAddrArb.Height))
                        currentY += CInt(szAddrArb.Height) + 5
                    End If

                    If GlobalTRN <> "" Then
                        g.DrawString("TRN: " & GlobalTRN, fontLandBold, Brushes.Black, leftMargin, currentY)
                        currentY += 25
                    End If
                    g.DrawLine(borderPen, leftMargin, currentY, rightAlignX, currentY)
                    currentY += 20

                    ' ==========================================
                    ' 2. TITLE
                    ' ==========================================
                    Dim valColor As New SolidBrush(Color.MediumPurple)
                    g.DrawString("PAYMENT RECEIPT", New Font("Segoe UI", 20, FontStyle.Bold), valColor, CSng((rightAlignX - leftMargin) / 2 + leftMargin), currentY, stringFormatCenter)
                    currentY += 50

                    ' ==========================================
                    ' 3. CLIENT & RECEIPT DETAILS BLOCK
                    ' ==========================================
                    g.DrawString("Receipt No:", fontLandBold, Brushes.Black, leftMargin, currentY)
                    ' Values start a fixed 150 units from the left margin, so labels and values
                    ' form two columns.
                    g.DrawString(receiptNo, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                    currentY += 35

                    g.DrawString("Date:", fontLandBold, Brushes.Black, leftMargin, currentY)
                    g.DrawString(pDate.ToString("dd MMM yyyy"), fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                    currentY += 35

                    g.DrawString("Customer:", fontLandBold, Brushes.Black, leftMargin, currentY)
                    g.DrawString(custName, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                    currentY += 25

                    If PrintCustAddress <> "" Then
                        g.DrawString(PrintCustAddress, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                        currentY += 25
                    End If
                    If PrintCustPhone <> "" Then
                        g.DrawString("Mobile: " & PrintCustPhone, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                        currentY += 25
                    End If
                    If PrintCustTRN <> "" Then
                        g.DrawString("TRN: " & PrintCustTRN, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                        currentY += 25
                    End If
                    currentY += 10 ' Margin before next block

                    g.DrawString("Payment Mode:", fontLandBold, Brushes.Black, leftMargin, currentY)
                    g.DrawString(pMode, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                    currentY += 35

                    If remarks <> "" Then
                        g.DrawString("Remarks:", fontLandBold, Brushes.Black, leftMargin, currentY)
                        g.DrawString(remarks, fontLandSmall, Brushes.Black, leftMargin + 150, currentY)
                        currentY += 35
                    End If

                    currentY += 20
                    g.DrawLine(borderPen, leftMargin, currentY, rightAlignX, currentY)
                    currentY += 30

                    ' ==========================================
                    ' 4. AMOUNT (PROMINENT)
                    ' ==========================================
                    g.FillRectangle(valColor, leftMargin, currentY, rightAlignX - leftMargin, 60)
                    ' The amount band is 60 units tall and spans the text width in valColor, with
                    ' label and amount in white.
                    g.DrawString("AMOUNT RECEIVED", fontLandLogo, Brushes.White, leftMargin + 20, currentY + 15)
                    ' The amount string is parsed with GetSafeDec and reformatted to two decimals.
                    g.DrawString("AED " & GetSafeDec(amount).ToString("N2"), New Font("Segoe UI", 20, FontStyle.Bold), Brushes.White, rightAlignX - 20, currentY + 10, stringFormatRight)
                    currentY += 90

                    ' ==========================================
                    ' 5. WORDS & FOOTER
                    ' ==========================================
                    Dim finalTotal As Decimal = GetSafeDec(amount)
                    g.DrawString("Amount in Words:", fontLandBold, Brushes.Black, leftMargin, currentY)
                    ' The words are drawn at a point without a width, so they stay on one line.
                    g.DrawString("UAE Dirhams " & NumberToWords(finalTotal) & " (AED " & finalTotal.ToString("N2") & ")", fontLandSmall, Brushes.Gray, leftMargin + 150, currentY)
                    currentY += 80

                    g.DrawLine(borderPen, leftMargin, currentY, rightAlignX, currentY)
                    currentY += 20
                    ' Signatures & Footer
                    g.DrawString("Authorized Signatory", fontLandSmall, Brushes.Black, rightAlignX, currentY, stringFormatRight)
                    g.DrawString(If(GlobalFooter = "", "Thank You!", GlobalFooter), fontLandSmall, Brushes.Gray, leftMargin, currentY)
                End Using

                ' SAVE A4 RECEIPTS SPECIAL ROUTE
                Dim safeCompanyName As String = Regex.Replace(custName, "[\\/:*?""<>|]", "").Trim()

                ' Load the user's custom bill save folder
                Dim basePath As String = If(String.IsNullOrEmpty(My.Settings.BillSaveFolder), "C:\POS_Bills", My.Settings.BillSaveFolder)
                ' The customer folder name is the customer name with the characters \ / : * ? " <
                ' > | removed. It sits under BillSaveFolder, or under a fixed default when that
                ' setting is empty. TrimEnd avoids a doubled backslash when the base path already
                ' ends with one.
                Dim customerFolder As String = basePath.TrimEnd("\"c) & "\" & safeCompanyName

                ' Create Sub-Folder if it doesn't exist
                If Not Directory.Exists(customerFolder) Then
                    ' CreateDirectory also creates any missing parent folders, so a new base path
                    ' works on first use.
                    Directory.CreateDirectory(customerFolder)
                End If

                ' Save permanent customized A4 file
                Dim finalPngPath As String = customerFolder & "\" & receiptNo.Replace("RCP-", "Payment_") & ".png"
                ' The file name is receiptNo with "RCP-" replaced by "Payment_", so "RCP-15" saves
                ' as "Payment_15.png".
                bmp.Save(finalPngPath, System.Drawing.Imaging.ImageFormat.Png)

                ' Copy to clipboard
                Try
                    Clipboard.SetImage(bmp)
                Catch ex As Exception
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Error generating Payment A4 image: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ' ---------------------------------------------------------
    ' 8. BARCODE STICKER PRINTING (60x35mm) & NUMBER TO WORDS
    ' ---------------------------------------------------------
    Private BarcodeItemName As String = ""
    ''' <summary>
    ''' These fields hold the label values copied from PrintProductBarcode's arguments.
    ''' PrintPage_ProductBarcode receives only the event arguments, so it reads the values from
    ''' here.
    ''' </summary>
    Private BarcodeArabicName As String = ""
    Private BarcodeCode As String = ""
    Private BarcodePrice As String = ""
    Private BarcodeProdDate As String = ""
    Private BarcodeExpDate As String = ""
    Private BarcodeIncludePrice As Boolean = True

    ''' <summary>
    ''' Prints qty copies of a 60 x 35 mm product label on the barcode printer named in the
    ''' settings. The arguments are copied into the Barcode* fields and the paper size is set to the
    ''' label. The printer's own copy count then repeats the single page that
    ''' PrintPage_ProductBarcode draws.
    ''' </summary>
    Public Sub PrintProductBarcode(ByVal name As String, ByVal arName As String, ByVal bcode As String, ByVal price As String, ByVal qty As Integer, Optional ByVal prodDate As String = "", Optional ByVal expDate As String = "", Optional ByVal showPrice As Boolean = True)
        ' Check if a dedicated barcode printer is configured
        If String.IsNullOrEmpty(My.Settings.BarcodePrinter) Then
            MsgBox("Barcode printer is not configured. Please set it in Settings.", MsgBoxStyle.Exclamation)
            ' Without a configured barcode printer, nothing is printed and the fields keep their
            ' old values.
            Return
        End If

        ' The fields are filled before the barcode check, so they already hold this item's values
        ' even when the check below stops.
        BarcodeItemName = name : BarcodeArabicName = arName : BarcodeCode = bcode : BarcodePrice = price
        BarcodeProdDate = prodDate : BarcodeExpDate = expDate : BarcodeIncludePrice = showPrice

        ' A code made only of spaces also counts as missing.
        If String.IsNullOrWhiteSpace(bcode) Then
            MsgBox("Item does not have a barcode.", MsgBoxStyle.Exclamation)
            Return
        End If

        Try
            Dim pd As New PrintDocument()
            AddHandler pd.PrintPage, AddressOf PrintPage_ProductBarcode
            ' PaperSize takes hundredths of an inch, so 236 x 137 is 2.36 x 1.37 inches, close to
            ' 60 x 35 mm. The same 236 and 137 also bound the label layout.
            pd.DefaultPageSettings.PaperSize = New PaperSize("60x35", 236, 137)

            ' Set the print job to go directly to the barcode printer
            pd.PrinterSettings.PrinterName = My.Settings.BarcodePrinter

            ' CShort throws for quantities above 32767, which the Catch reports. Each copy is the
            ' same single-page label.
            pd.PrinterSettings.Copies = CShort(qty)
            pd.Print()
        Catch ex As Exception
            MsgBox("Error printing barcode: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the 60x35mm barcode label, vertically centred on the label.
    ''' </summary>
    ''' <param name="sender">The print document.</param>
    ''' <param name="e">Print page event arguments.</param>
    Private Sub PrintPage_ProductBarcode(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        ' Draws one label in two passes. First it adds up the heights of every line it will draw.
        ' It then starts at the y that centres that total in the 137-unit label height and draws
        ' the lines in the same order.
        Dim g As Graphics = e.Graphics

        ' Thermal printer quality settings
        g.SmoothingMode = Drawing2D.SmoothingMode.None
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' --- FONTS ---
        Dim fontName As New Font("Arial", 8, FontStyle.Bold)
        Dim fontArabic As New Font("Arial", 9, FontStyle.Bold)
        Dim fontCodeTxt As New Font("Arial", 8, FontStyle.Bold)
        Dim fontPriceSymb As New Font("Arial", 8, FontStyle.Bold)
        Dim fontPriceVal As New Font("Arial", 18, FontStyle.Bold)
        Dim fontDates As New Font("Arial", 7)
        ' w is the label width in the same units as the paper size, and every centred line uses it
        ' as its layout width.
        Dim w As Integer = 236
        Dim totalH As Single = 0
        Dim sf As New StringFormat() With {.Alignment = StringAlignment.Center}

        ' The name is trimmed and uppercased, while the Arabic text and the code are only trimmed.
        Dim iName As String = BarcodeItemName.Trim().ToUpper()
        Dim iArb As String = BarcodeArabicName.Trim()
        Dim iCode As String = BarcodeCode.Trim()

        ' Asterisks are the Code 39 start and stop character, which a scanner needs to read the
        ' font-drawn barcode.
        Dim bc As String = "*" & iCode & "*"
        Dim price As String = BarcodePrice.Trim()

        Dim szName As SizeF = g.MeasureString(iName, fontName, w)
        totalH += szName.Height
        Dim szArb As New SizeF(0, 0)
        If iArb <> "" Then
            szArb = g.MeasureString(iArb, fontArabic, w)
            totalH += szArb.Height + 1
        End If
        totalH += 2
        ' 35 units are reserved for the barcode, the same amount added after drawing it.
        totalH += 35 ' Barcode Height Block
        Dim szCodeTxt As SizeF = g.MeasureString(iCode, fontCodeTxt, w)
        totalH += szCodeTxt.Height
        Dim szProd As New SizeF(0, 0)
        If BarcodeProdDate <> "" Then
            szProd = g.MeasureString("PROD: " & BarcodeProdDate, fontDates, w)
            totalH += szProd.Height
        End If
        Dim szExp As New SizeF(0, 0)
        If BarcodeExpDate <> "" Then
            szExp = g.MeasureString("EXP: " & BarcodeExpDate, fontDates, w)
            totalH += szExp.Height
        End If
        Dim szPrice As New SizeF(0, 0)
        Dim szVat As New SizeF(0, 0)
        If BarcodeIncludePrice Then
            ' The price is measured without a width limit because it is drawn as one line.
            szPrice = g.MeasureString(price, fontPriceVal)
            totalH += szPrice.Height + 1
            szVat = g.MeasureString("(Inc. VAT)", fontDates, w)
            totalH += szVat.Height
        End If

        ' Example: content totalling 100 starts at (137 - 100) / 2 = 18.5. Content taller than 133
        ' is pinned at 2, so it runs past the bottom of the label rather than the top.
        Dim startY As Single = (137 - totalH) / 2
        If startY < 2 Then startY = 2

        g.DrawString(iName, fontName, Brushes.Black, New RectangleF(0, startY, w, szName.Height + 2), sf)
        startY += szName.Height

        If iArb <> "" Then
            g.DrawString(iArb, fontArabic, Brushes.Black, New RectangleF(0, startY, w, szArb.Height + 2), sf)
            startY += szArb.Height + 1
        End If

        startY += 2

        Try
            Dim bcFont As New Font("3 of 9 Barcode", 14, FontStyle.Regular)
            ' Save and Restore wrap the transforms, so only the barcode is scaled and everything
            ' after it draws unscaled.
            Dim gs As Drawing2D.GraphicsState = g.Save()
            Dim sz_bc = g.MeasureString(bc, bcFont)
            Dim desiredWidth As Single = w
            Dim scaleX As Single = 1
            ' Barcodes wider than the label are shrunk to fit. A 300-wide barcode gets scaleX =
            ' 236 / 300, about 0.787, while a narrower one keeps a scale of 1 and is centred by
            ' the translation.
            If sz_bc.Width > desiredWidth Then scaleX = desiredWidth / sz_bc.Width
            g.TranslateTransform((w - (sz_bc.Width * scaleX)) / 2, startY)
            ' The vertical factor of 2 makes the bars twice as tall as the 14-point font draws
            ' them.
            g.ScaleTransform(scaleX, 2)
            g.DrawString(bc, bcFont, Brushes.Black, 0, 0)
            g.Restore(gs)
            startY += 35
        Catch ex As Exception
            ' If the barcode font cannot be created or drawn, a text line of "BC: " plus the code
            ' takes 15 units in its place.
            g.DrawString("BC: " & iCode, fontCodeTxt, Brushes.Black, New RectangleF(0, startY, w, 15), sf)
            startY += 15
        End Try

        ' The readable code is also printed under the bars.
        g.DrawString(iCode, fontCodeTxt, Brushes.Black, New RectangleF(0, startY, w, szCodeTxt.Height), sf)
        startY += szCodeTxt.Height

        If BarcodeProdDate <> "" Then
            g.DrawString("PROD: " & BarcodeProdDate, fontDates, Brushes.Black, New RectangleF(0, startY, w, szProd.Height), sf)
            startY += szProd.Height
        End If
        If BarcodeExpDate <> "" Then
            g.DrawString("EXP: " & BarcodeExpDate, fontDates, Brushes.Black, New RectangleF(0, startY, w, szExp.Height), sf)
            startY += szExp.Height
        End If

        If BarcodeIncludePrice Then
            Dim szSymb As SizeF = g.MeasureString("AED", fontPriceSymb)
            Dim p = price
            Dim szVal As SizeF = g.MeasureString(p, fontPriceVal)
            ' The "AED" symbol and the price are centred together as one group, with the symbol
            ' placed 2 units left of the price.
            Dim totalPriceWidth As Single = szSymb.Width + 4 + szVal.Width
            Dim startX As Single = (w - totalPriceWidth) / 2

            ' The small symbol is lowered by the height difference minus 4, so it sits toward the
            ' lower part of the large price instead of at its top.
            g.DrawString("AED", fontPriceSymb, Brushes.Black, startX, startY + (szVal.Height - szSymb.Height - 4))
            g.DrawString(p, fontPriceVal, Brushes.Black, startX + szSymb.Width + 2, startY)
            startY += szVal.Height

            g.DrawString("(Inc. VAT)", fontDates, Brushes.Black, New RectangleF(0, startY, w, szVat.Height), sf)
        End If

        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Spells a decimal amount in English words, as whole units plus fils: 1234.56 gives "One
    ''' Thousand Two Hundred Thirty Four and Fifty Six Fils Only".
    ''' </summary>
    Public Function NumberToWords(ByVal number As Decimal) As String
        ' Exactly zero returns "Zero" without the " Only" suffix.
        If number = 0 Then Return "Zero"
        ' Negatives spell the absolute value with "Minus " in front.
        If number < 0 Then Return "Minus " & NumberToWords(Math.Abs(number))

        Dim words As String = ""
        Dim number_chars As Long = Convert.ToInt64(Math.Truncate(number))
        ' The fraction is scaled to hundredths and rounded with Decimal's default midpoint-to-even
        ' rule, so 0.125 becomes 12.5 and then 12.
        Dim fils As Integer = Convert.ToInt32(Math.Round((number - number_chars) * 100))

        If number_chars > 0 Then words = NumberToWordsInt(number_chars)
        If fils > 0 Then
            ' " and " is added only when there is also a whole part, so 0.50 gives "Fifty Fils
            ' Only".
            If words <> "" Then words &= " and "
            words &= NumberToWordsInt(fils) & " Fils"
        End If

        Return words & " Only"
    End Function

    ''' <summary>
    ''' Spells a whole number below one billion by splitting it into groups. 0 returns an empty
    ''' string so callers can skip absent groups.
    ''' </summary>
    Private Function NumberToWordsInt(ByVal number As Long) As String
        If number = 0 Then Return ""
        If number < 20 Then Return ({"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten", "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"})(CInt(number))
        ' Example: 47 gives tens[4] = "Forty" followed by the recursive "Seven".
        If number < 100 Then Return ({"", "Ten", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"})(CInt(number \ 10)) & If(number Mod 10 > 0, " " & NumberToWordsInt(number Mod 10), "")
        If number < 1000 Then Return NumberToWordsInt(number \ 100) & " Hundred" & If(number Mod 100 > 0, " " & NumberToWordsInt(number Mod 100), "")
        ' Example: 1234 gives "One" + " Thousand" + " " + "Two Hundred Thirty Four".
        If number < 1000000 Then Return NumberToWordsInt(number \ 1000) & " Thousand" & If(number Mod 1000 > 0, " " & NumberToWordsInt(number Mod 1000), "")
        If number < 1000000000 Then Return NumberToWordsInt(number \ 1000000) & " Million" & If(number Mod 1000000 > 0, " " & NumberToWordsInt(number Mod 1000000), "")
        ' Values of one billion and above return an empty string, so for such an amount without
        ' fils NumberToWords produces only " Only".
        Return ""
    End Function

    '==================================================================
    ' FINAL PAYMENT RECEIPT LOGIC (80mm Thermal standard shared globally)
    '==================================================================
    Public PayRec_No As String = ""
    ''' <summary>
    ''' The PayRec_* fields hold the payment receipt's values for PrintPage_Payment_Thermal, which
    ''' sees only the event arguments. ExecutePaymentThermalPrint fills all six before any
    ''' rendering.
    ''' </summary>
    Public PayRec_Date As DateTime = Now
    Public PayRec_CustName As String = ""
    Public PayRec_Amount As Decimal = 0D
    Public PayRec_Mode As String = ""
    Public PayRec_Remarks As String = ""

    ''' <summary>
    ''' Prints a payment receipt on the thermal roll, renders it to a PNG, or both. It stores the
    ''' arguments in PayRec_* and loads the company settings. For each requested output, it measures
    ''' the slip with CalculatePaymentSlipHeight and draws it with PrintPage_Payment_Thermal.
    ''' </summary>
    Public Sub ExecutePaymentThermalPrint(ByVal receiptNo As String, ByVal custName As String, ByVal amount As Decimal, ByVal pDate As DateTime, ByVal pMode As String, ByVal remarks As String, ByVal doPrint As Boolean, ByVal doShare As Boolean, ByVal filePath As String)
        ' 1. Set Global Parameters
        PayRec_No = receiptNo
        PayRec_Date = pDate
        PayRec_CustName = custName
        PayRec_Amount = amount
        PayRec_Mode = pMode
        PayRec_Remarks = remarks

        ' 2. Load settings so names & footer are available
        LoadGlobalCompanySettings()

        ' 3. HARDWARE PRINT (Continuous Thermal Roll)
        If doPrint Then
            Try
                Dim pd As New System.Drawing.Printing.PrintDocument()
                If UserPrinter <> "" Then pd.PrinterSettings.PrinterName = UserPrinter

                ' Set dynamic page size to fit the whole receipt
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    ' Measured with a screen Graphics, as the share branch below does.
                    ' The custom paper is 280 wide and the measured height plus 50 tall, so the
                    ' slip fits on one page.
                    Dim finalHeight As Integer = CalculatePaymentSlipHeight(g)
                    pd.DefaultPageSettings.PaperSize = New System.Drawing.Printing.PaperSize("Custom", 280, finalHeight + 50)
                End Using

                AddHandler pd.PrintPage, AddressOf PrintPage_Payment_Thermal
                pd.Print()
            Catch ex As Exception
                MsgBox("Printer Error: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If

        ' 4. WhatsApp Share / Save Picture Logic
        If doShare Then
            Try
                ' 500 is only a placeholder; the measured height replaces it before the bitmap is
                ' made.
                Dim tempHeight As Integer = 500
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    tempHeight = CalculatePaymentSlipHeight(g)
                End Using

                ' The bitmap is 300 wide and 50 units taller than the measured slip, the same
                ' margin used for the paper.
                Using bmp As New Bitmap(300, tempHeight + 50)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.White)
                        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

                        Dim dummyBounds As New Rectangle(0, 0, 300, tempHeight + 50)
                        Dim marginsBounds As New Rectangle(0, 0, 300, tempHeight + 50)
                        Dim ev As New PrintPageEventArgs(g, dummyBounds, marginsBounds, New PageSettings())

                        ' Render the same thermal receipt
                        PrintPage_Payment_Thermal(Nothing, ev)
                    End Using

                    ' Save PNG on disk if requested via settings
                    If filePath <> "" AndAlso My.Settings.SaveBillsLocally Then
                        ' The PNG is written only when a path is given and SaveBillsLocally is on,
                        ' but the clipboard copy below happens either way.
                        bmp.Save(filePath, Imaging.ImageFormat.Png)
                    End If

                    ' Copy to Clipboard directly
                    Try
                        ' Clipboard failures are ignored, so an image that rendered is not
                        ' reported as an error.
                        Clipboard.SetImage(bmp)
                    Catch cbEx As Exception
                    End Try
                End Using
            Catch ex As Exception
                MsgBox("Error generating WhatsApp image: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Evaluates the paper length requirement for the payment receipt.
    ''' </summary>
    Private Function CalculatePaymentSlipHeight(g As Graphics) As Integer
        ' Returns the payment slip height. The company name, Arabic name and address are measured,
        ' each plus 5, and fixed blocks of 65 + 120 + 30 + 50 + 60 = 325 cover the rest of the
        ' slip.
        Dim currentY As Integer = 10
        Dim fonts As New Font("Arial", 11, FontStyle.Bold) ' Company name
        Dim fontNormal As New Font("Consolas", 8, FontStyle.Regular)
        Dim fontBold As New Font("Arial", 14, FontStyle.Bold) ' Amount

        Dim sfCenter As New StringFormat() With {.Alignment = StringAlignment.Center}

        ' Calculation of Place Y space
        Dim companyName = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim szComp As SizeF = g.MeasureString(companyName, fonts, 280, sfCenter)
        currentY += szComp.Height + 5

        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim fontCompArb As New Font("Arial", 13, FontStyle.Bold)
            Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontCompArb, 280, sfCenter)
            currentY += szCompArb.Height + 5
        End If

        Dim address = If(GlobalAddress = "", "Dubai, UAE", GlobalAddress)
        Dim szAddr As SizeF = g.MeasureString(address, fontNormal, 280, sfCenter)
        currentY += szAddr.Height + 5

        ' Fixed Slot Space Blocks
        currentY += 65
        currentY += 120
        currentY += 30
        currentY += 50
        currentY += 60

        Return currentY
    End Function

    ''' <summary>
    ''' Draws the payment receipt on one page of the 280-unit roll. The order is: company header,
    ''' receipt number and time, customer and mode, the amount, previous and remaining balance,
    ''' signature and footer. It reads only PayRec_* and the Global* company fields. It queries the
    ''' customer's balance each time it runs, so printing and sharing each make their own query.
    ''' </summary>
    Private Sub PrintPage_Payment_Thermal(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics

        Dim fonts As New Font("Arial", 11, FontStyle.Bold)
        Dim fontCompArb As New Font("Arial", 13, FontStyle.Bold)
        Dim fontNormal As New Font("Consolas", 8, FontStyle.Regular)
        Dim fontBold As New Font("Consolas", 9, FontStyle.Bold)
        Dim fontTotal As New Font("Arial", 14, FontStyle.Bold)

        Dim currentY As Integer = 10
        Dim sfCenter As New StringFormat() With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat() With {.Alignment = StringAlignment.Far}

        ' HEADER BLOCK
        Dim companyName As String = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim szComp As SizeF = g.MeasureString(companyName, fonts, 280, sfCenter)
        g.DrawString(companyName, fonts, Brushes.Black, New RectangleF(0, currentY, 280, szComp.Height), sfCenter)
        currentY += CInt(szComp.Height) + 5

        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontCompArb, 280, sfCenter)
            g.DrawString(GlobalCompanyNameArabic, fontCompArb, Brushes.Black, New RectangleF(0, currentY, 280, szCompArb.Height), sfCenter)
            currentY += CInt(szCompArb.Height) + 5
        End If

        ' Centred on 140, half the roll width.
        g.DrawString("PAYMENT RECEIPT / سند قبض", fontBold, Brushes.Black, 140, currentY, sfCenter)
        currentY += 25
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5

        ' META INFO
        g.DrawString("Receipt No: " & PayRec_No, fontNormal, Brushes.Black, 5, currentY) : currentY += 15
        g.DrawString("Time Date: " & PayRec_Date.ToString("dd-MMM-yyyy HH:mm"), fontNormal, Brushes.Black, 5, currentY) : currentY += 18
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5

        ' CUSTOMER DETAILS
        g.DrawString("Customer / العميل:", fontNormal, Brushes.Black, 5, currentY) : currentY += 15
        g.DrawString(PayRec_CustName, fontBold, Brushes.Black, 5, currentY) : currentY += 20

        g.DrawString("Pay Mode / طريقة الدفع: " & PayRec_Mode, fontNormal, Brushes.Black, 5, currentY) : currentY += 20
        If PayRec_Remarks <> "" Then
            g.DrawString("Remarks: " & PayRec_Remarks, fontNormal, Brushes.Black, 5, currentY) : currentY += 20
        End If

        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 10

        ' FINANCIAL DISPLAY BOX
        g.DrawString("AMOUNT RECEIVED / المبلغ المستلم:", fontBold, Brushes.Black, 140, currentY, sfCenter)
        currentY += 20
        g.DrawString("AED " & PayRec_Amount.ToString("N2"), fontTotal, Brushes.Black, 140, currentY, sfCenter)
        currentY += 30

        ' Query true current balance directly into view metrics
        Dim trueCurrentBal As Decimal = 0D
        ' If the query fails, trueCurrentBal stays 0, so the slip shows a previous balance equal
        ' to the amount and a remaining balance of 0.
        Try
            Dim port = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)
            Dim connStr = $"Server={My.Settings.db_server};Port={port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};"
            Using c As New MySqlConnection(connStr)
                c.Open()
                ' The customer is matched by exact name; if several customers share that name,
                ' ExecuteScalar returns the first row's balance.
                Dim cCmd As New MySqlCommand("SELECT current_balance FROM customers WHERE name = @name", c)
                cCmd.Parameters.AddWithValue("@name", PayRec_CustName)
                Dim bal = cCmd.ExecuteScalar()
                If bal IsNot Nothing AndAlso Not IsDBNull(bal) Then trueCurrentBal = Convert.ToDecimal(bal)
            End Using
        Catch ex As Exception
        End Try

        ' The stored balance is taken as already reduced by this payment, so the amount is added
        ' back. A remaining 300.00 after a 200.00 payment shows a previous balance of 500.00.
        Dim prevBal As Decimal = trueCurrentBal + PayRec_Amount

        ' Balance metrics at bottom
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 5
        g.DrawString("Prev Balance / الرصيد السابق:", fontNormal, Brushes.Black, 5, currentY)
        g.DrawString(prevBal.ToString("N2"), fontNormal, Brushes.Black, 280, currentY, sfRight)
        currentY += 18

        g.DrawString("Remaining / الرصيد المتبقي:", fontBold, Brushes.Black, 5, currentY)
        g.DrawString(trueCurrentBal.ToString("N2"), fontBold, Brushes.Black, 280, currentY, sfRight)
        currentY += 25

        ' SIGNATURE BLOCK
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY) : currentY += 10
        g.DrawString("Authorized Signatory", fontNormal, Brushes.Black, 280, currentY, sfRight)
        currentY += 20

        ' FOOTER
        Dim footerText As String = If(GlobalFooter = "", "Thank You!", GlobalFooter)
        g.DrawString(footerText, fontNormal, Brushes.Black, New RectangleF(10, currentY, 260, 50), sfCenter)
    End Sub

    '==================================================================
    ' PAYMENT HISTORY THERMAL PRINTING
    '==================================================================
    Private PrintHist_From, PrintHist_To As DateTime
    ''' <summary>
    ''' The PrintHist_* fields hold the payment history request for the page handler. A
    ''' PrintHist_EntityID of 0 means rows for many customers or suppliers. Any other value is a
    ''' single entity whose balance is printed at the end.
    ''' </summary>
    Private PrintHist_EntityName As String
    Private PrintHist_EntityID As Integer
    Private PrintHist_Grid As DataGridView
    Private PrintHist_Type As String

    ''' <summary>
    ''' Returns a payment history height. It adds the measured company names, fixed steps of 25 + 40
    ''' + 20 for the title, entity and period lines, and 15 per grid row. A final 55 covers the
    ''' balance and footer.
    ''' </summary>
    Private Function CalculatePaymentHistoryHeight(g As Graphics) As Integer
        Dim currentY As Integer = 10
        Dim fontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim fontCons As New Font("Consolas", 9, FontStyle.Bold)
        Dim paperWidth As Integer = 280

        Dim companyName = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
        Dim szComp As SizeF = g.MeasureString(companyName, fontTitle, paperWidth)
        currentY += CInt(szComp.Height) + 5

        If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
            Dim fontCompArb2 As New Font("Arial", 13, FontStyle.Bold)
            Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontCompArb2, paperWidth)
            currentY += CInt(szCompArb.Height) + 5
        End If
        currentY += 25
        currentY += 40
        currentY += 20

        If PrintHist_Grid IsNot Nothing Then
            ' Every grid row counts here, including any new-row placeholder that the page handler
            ' skips.
            For r As Integer = 0 To PrintHist_Grid.Rows.Count - 1
                currentY += 15
            Next
        End If
        currentY += 55
        Return currentY
    End Function

    ''' <summary>
    ''' Takes the inputs and sets up the thermal print document for payment history statements.
    ''' Supports large record histories spanning multiple pages.
    ''' </summary>
    Public Sub PrintPaymentHistory_Thermal(ByVal FromD As DateTime, ByVal ToD As DateTime, ByVal EntName As String, ByVal EntID As Integer, ByVal Grid As DataGridView, ByVal pType As String)
        ' Stores the arguments for PrintPage_PaymentHistory_Thermal, which reads the rows straight
        ' from the given DataGridView, so the grid must keep its rows until Print returns.
        PrintHist_From = FromD : PrintHist_To = ToD : PrintHist_EntityName = EntName : PrintHist_EntityID = EntID : PrintHist_Grid = Grid : PrintHist_Type = pType
        ' Starting at 0 gives the first page its header and begins with the grid's first row.
        m_HistRowIndex = 0 ' Reset tracker properly

        LoadGlobalCompanySettings()
        Try
            Dim pd As New PrintDocument()
            If UserPrinter <> "" Then pd.PrinterSettings.PrinterName = UserPrinter
            AddHandler pd.PrintPage, AddressOf PrintPage_PaymentHistory_Thermal
            pd.Print()
        Catch ex As Exception
            MsgBox("Printer Error: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub


    ''' <summary>
    ''' Draws one page of a payment history from PrintHist_Grid. The company and entity header
    ''' appears only on the first page, and the column headings on every page. Rows follow from
    ''' m_HistRowIndex until y passes 750. The balance block and footer come after the last row, and
    ''' then the index is cleared for the next job.
    ''' </summary>
    Private Sub PrintPage_PaymentHistory_Thermal(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g As Graphics = e.Graphics

        ' Fonts, sizes & positions
        Dim fontTitle As New Font("Arial", 11, FontStyle.Bold)
        Dim fontCompArb As New Font("Arial", 13, FontStyle.Bold)
        Dim fontNorm As New Font("Consolas", 8, FontStyle.Regular)
        Dim fontBold As New Font("Consolas", 9, FontStyle.Bold)
        Dim fontSmall As New Font("Consolas", 7, FontStyle.Regular)

        Dim currentY As Integer = 10, xRight As Integer = 140, paperWidth As Integer = 280
        Dim sfCenter As New StringFormat() With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat() With {.Alignment = StringAlignment.Far}
        Dim yLimit As Integer = 750
        ' With all entities, the second column starts at 120 and holds the entity name. For one
        ' entity, it starts at 80 and holds "mode / reference".
        Dim nameLeft As Integer = If(PrintHist_EntityID = 0, 120, 80)

        ' Header Section
        If m_HistRowIndex = 0 Then
            Dim companyName = If(GlobalCompanyName = "", "POS System", GlobalCompanyName)
            Dim szComp As SizeF = g.MeasureString(companyName, fontTitle, paperWidth, sfCenter)
            g.DrawString(companyName, fontTitle, Brushes.Black, New RectangleF(0, currentY, paperWidth, szComp.Height), sfCenter)
            currentY += CInt(szComp.Height) + 5

            If Not String.IsNullOrEmpty(GlobalCompanyNameArabic) Then
                Dim szCompArb As SizeF = g.MeasureString(GlobalCompanyNameArabic, fontCompArb, paperWidth, sfCenter)
                g.DrawString(GlobalCompanyNameArabic, fontCompArb, Brushes.Black, New RectangleF(0, currentY, paperWidth, szCompArb.Height), sfCenter)
                currentY += CInt(szCompArb.Height) + 5
            End If

            Dim title As String = If(PrintHist_Type = "CUSTOMER", "CUSTOMER PAYMENT HISTORY", "SUPPLIER PAYMENT HISTORY")
            g.DrawString(title, fontBold, Brushes.Black, xRight, currentY, sfCenter) : currentY += 20
            g.DrawLine(Pens.Black, 5, currentY, paperWidth, currentY) : currentY += 5
            g.DrawString((If(PrintHist_Type = "CUSTOMER", "Customer: ", "Supplier: ")) & PrintHist_EntityName, fontBold, Brushes.Black, 5, currentY) : currentY += 15
            g.DrawString("Period: " & PrintHist_From.ToString("dd-MM-yyyy") & " to " & PrintHist_To.ToString("dd-MM-yyyy"), fontNorm, Brushes.Black, 5, currentY) : currentY += 20
            g.DrawLine(Pens.Black, 5, currentY, paperWidth, currentY) : currentY += 5
        Else
            currentY = 5
        End If

        ' Table Column Layout Headers
        g.DrawString("Date", fontBold, Brushes.Black, 5, currentY)
        ' Headings are redrawn on every page, so a continuation page still labels its columns.
        g.DrawString(If(PrintHist_EntityID = 0, "Name/Mode", "Mode/Ref"), fontBold, Brushes.Black, nameLeft, currentY)
        g.DrawString("Amount", fontBold, Brushes.Black, paperWidth - 5, currentY, sfRight)
        currentY += 15
        g.DrawLine(Pens.Black, 5, currentY, paperWidth, currentY) : currentY += 5

        ' Table Row Data Rendering Loop
        For i As Integer = m_HistRowIndex To PrintHist_Grid.Rows.Count - 1
            Dim r As DataGridViewRow = PrintHist_Grid.Rows(i)
            ' The grid's new-row placeholder holds no data. It is skipped but still counted, so
            ' the index keeps pace with the loop.
            If r.IsNewRow Then
                m_HistRowIndex += 1
                Continue For
            End If

            Dim dtVal = r.Cells("Date").Value
            ' Non-date values print an empty date, and real dates are shortened to day and month.
            Dim date_Str As String = If(IsDate(dtVal), Convert.ToDateTime(dtVal).ToString("dd-MMM"), "")
            Dim amount = r.Cells("Amount").Value
            ' Non-numeric amounts print as 0.00.
            Dim amount_Dec As Decimal = If(IsNumeric(amount), Convert.ToDecimal(amount), 0D)
            Dim modeStr As String = ""
            ' The empty Catch covers a missing Mode column or a Nothing value, leaving the mode
            ' empty.
            Try
                modeStr = r.Cells("Mode").Value.ToString()
            Catch : End Try

            Dim extra_Str As String = ""
            If PrintHist_EntityID = 0 Then
                Try
                    ' With all entities, the column read depends on the type: Customer for
                    ' "CUSTOMER" and Supplier otherwise. A failed read leaves an empty name.
                    extra_Str = r.Cells(If(PrintHist_Type = "CUSTOMER", "Customer", "Supplier")).Value.ToString()
                Catch : End Try
                ' Names are cut to 15 characters so they fit before the amount.
                If extra_Str.Length > 15 Then extra_Str = extra_Str.Substring(0, 15)
            Else
                Try
                    ' For one entity, the reference comes from "Rec #" and falls back to Remarks
                    ' when that is empty.
                    extra_Str = r.Cells("Rec #").Value.ToString()
                Catch : End Try
                If extra_Str = "" Then
                    Try
                        extra_Str = r.Cells("Remarks").Value.ToString()
                    Catch : End Try
                End If
                If extra_Str.Length > 15 Then extra_Str = extra_Str.Substring(0, 15)
                ' The mode goes in front, giving for example "Card / Advance". The reference was
                ' cut to 15 characters before this, so the mode adds to the final length.
                extra_Str = modeStr & " / " & extra_Str
            End If

            g.DrawString(date_Str, fontSmall, Brushes.Black, 5, currentY)
            g.DrawString(extra_Str, fontSmall, Brushes.Black, nameLeft, currentY)
            g.DrawString(amount_Dec.ToString("N2"), fontSmall, Brushes.Black, paperWidth - 5, currentY, sfRight)
            currentY += 15
            m_HistRowIndex += 1

            If currentY > yLimit Then
                e.HasMorePages = True
                Return
            End If
        Next

        ' Current balance block
        If PrintHist_EntityID > 0 Then
            ' For a single entity, the balance is read again from customers or suppliers at print
            ' time. If the query fails, 0.00 is printed.
            Dim balance As Decimal = 0D
            Try
                Dim port = If(String.IsNullOrEmpty(My.Settings.db_port), "3309", My.Settings.db_port)
                Dim connStr = $"Server={My.Settings.db_server};Port={port};Database={My.Settings.db_name};Uid={My.Settings.db_user};Pwd={My.Settings.db_pass};"
                Using c As New MySqlConnection(connStr)
                    c.Open()
                    Dim query As String = If(PrintHist_Type = "CUSTOMER",
                        "SELECT current_balance FROM customers WHERE cust_id = @id",
                        "SELECT balance FROM suppliers WHERE supp_id = @id")
                    Dim cmdO As New MySqlCommand(query, c)
                    cmdO.Parameters.AddWithValue("@id", PrintHist_EntityID)
                    Dim bal = cmdO.ExecuteScalar()
                    If bal IsNot Nothing AndAlso Not IsDBNull(bal) Then balance = Convert.ToDecimal(bal)
                End Using
            Catch : End Try

            g.DrawLine(Pens.Black, 5, currentY, paperWidth, currentY) : currentY += 5
            g.DrawString("CURRENT BALANCE:", fontBold, Brushes.Black, 5, currentY)
            g.DrawString(balance.ToString("N2"), fontBold, Brushes.Black, paperWidth, currentY, sfRight)
            currentY += 25
        End If

        ' Footer
        g.DrawString("Printed On: " & Now.ToString("dd-MMM-yyyy HH:mm"), fontSmall, Brushes.Black, xRight, currentY, sfCenter)
        ' Clearing the index lets the next history print start with the header.
        m_HistRowIndex = 0 ' Reset tracking index for next call
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Returns a fixed Z report height of 10 + 55 + 135 + 90 + 90 + 75 + 75 + 70 = 600, whatever
    ''' the figures.
    ''' </summary>
    Private Function CalculateZReportHeight(g As Graphics) As Integer
        Dim currentY As Integer = 10
        Dim fontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim fontBold As New Font("Arial", 9, FontStyle.Bold)

        ' Header
        currentY += 55 ' Title, Date, Line

        ' Sales Block
        currentY += 135

        ' Received Block
        currentY += 90

        ' Purchase Block
        currentY += 90

        ' Expenses Block
        currentY += 75

        ' Supplier Block
        currentY += 75

        ' Footer Block
        currentY += 70

        Return currentY
    End Function

    ''' <summary>
    ''' Starts the Z report, a single-page closing summary that PrintPage_ZReport_Thermal draws from
    ''' the Rep_* fields; the caller must fill them first.
    ''' </summary>
    Public Sub PrintZReport()
        Try
            m_ThermalItemIndex = 0
            LoadGlobalCompanySettings()
            Dim PrintDoc As New Printing.PrintDocument()
            If UserPrinter <> "" Then PrintDoc.PrinterSettings.PrinterName = UserPrinter

            AddHandler PrintDoc.PrintPage, AddressOf PrintPage_ZReport_Thermal

            PrintDoc.Print()
        Catch ex As Exception
            MsgBox("Printing Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the whole Z report on one page. It covers sales, customer receipts, purchases,
    ''' expenses and supplier payments, each with a large total plus its count and cash or card
    ''' split, then the day's cash and card totals and net cash. It has no cut-off, header condition
    ''' or index, so it always ends after this page.
    ''' </summary>
    Private Sub PrintPage_ZReport_Thermal(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        FixPrinterUnits(sender, e.Graphics)
        Dim g = e.Graphics

        ' --- THERMAL FONT SET ---
        Dim fontTitle As New Font("Arial", 12, FontStyle.Bold)
        Dim fontHeaderSm As New Font("Arial", 9, FontStyle.Bold)
        Dim fontRowNorm As New Font("Consolas", 8, FontStyle.Regular)
        Dim fontRowBold As New Font("Consolas", 8, FontStyle.Bold)
        Dim fontNetTotal As New Font("Consolas", 10, FontStyle.Bold)
        Dim fontSubTotal As New Font("Arial", 12, FontStyle.Bold)
        Dim fontSlogan As New Font("Consolas", 6, FontStyle.Regular)

        Dim currentY As Integer = 10
        ' 140 is half the 280-unit roll, so headings drawn with sfCenter at xRight are centred.
        Dim xRight As Integer = 140

        Dim sfCenter As New StringFormat() With {.Alignment = StringAlignment.Center}
        Dim sfRight As New StringFormat() With {.Alignment = StringAlignment.Far}

        ' --- DRAW SECTION 1: THERMAL RECEIPT STYLE ---

        ' 1. Centered Header
        g.DrawString("DAILY CLOSING REPORT", fontTitle, Brushes.Black, xRight, currentY, sfCenter)
        currentY += 25
        g.DrawString("Date: " & ReportDate.ToString("dd-MMM-yyyy"), fontHeaderSm, Brushes.Black, xRight, currentY, sfCenter)
        currentY += 25
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY)
        currentY += 5

        ' 2. Sales Block
        ' Helper function to format line: "Title:" ____ "Value"
        Dim DrawRowLeftRight As Action(Of String, String, Boolean) =
            Sub(title, val, isBold)
                ' The lambda captures currentY itself, not a copy, so each call draws at the
                ' current y and moves it down 15 for the code that follows.
                Dim f As Font = If(isBold, fontRowBold, fontRowNorm)
                ' Draw Label on Left
                g.DrawString(title, f, Brushes.Black, 5, currentY)
                ' Draw Value on Right
                g.DrawString(val, f, Brushes.Black, 275, currentY, sfRight)
                currentY += 15
            End Sub


        ' --- SALES SUB-TOTAL ---
        g.DrawString("--- SALES ---", fontHeaderSm, Brushes.Black, 5, currentY)
        currentY += 20

        ' Draw Total Sales (Large Font)
        g.DrawString("Total Sales:", fontNetTotal, Brushes.Black, 5, currentY)
        ' Values are right-aligned at 275, 5 units inside the roll's right edge, matching the
        ' labels' left margin of 5.
        g.DrawString(Rep_Sales.ToString("N2"), fontNetTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 18

        ' Other Rows
        DrawRowLeftRight("Sales Returns:", Rep_Return.ToString("N2"), False)
        ' Net Sales
        g.DrawString("Net Sales:", fontNetTotal, Brushes.Black, 5, currentY)
        g.DrawString((Rep_Sales - Rep_Return).ToString("N2"), fontNetTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 18

        DrawRowLeftRight("Bills Count:", Rep_CountSales.ToString(), False)
        DrawRowLeftRight("Credit Sales:", Rep_CreditSales.ToString("N2"), False)
        DrawRowLeftRight("Cash Sales:", Rep_CashSales.ToString("N2"), False)
        DrawRowLeftRight("Card Sale:", Rep_CardSales.ToString("N2"), False)
        currentY += 10


        ' --- PAYMENT RECEIVED BLOCK ---
        g.DrawString("---Payment Recieved From Cust--", fontHeaderSm, Brushes.Black, 5, currentY)
        currentY += 20
        g.DrawString("Total Recieved:", fontNetTotal, Brushes.Black, 5, currentY)
        g.DrawString(Rep_Rec.ToString("N2"), fontNetTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 18
        DrawRowLeftRight("Count:", Rep_CountRec.ToString(), False)
        DrawRowLeftRight("Cash Recieved:", Rep_CashRec.ToString("N2"), False)
        DrawRowLeftRight("Card Recieved:", Rep_CardRec.ToString("N2"), False)

        currentY += 10


        ' --- PURCHASE BLOCK ---
        g.DrawString("--- PURCHASE ---", fontHeaderSm, Brushes.Black, 5, currentY)
        currentY += 20
        g.DrawString("Total Purchase:", fontNetTotal, Brushes.Black, 5, currentY)
        g.DrawString(Rep_Purch.ToString("N2"), fontNetTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 18
        DrawRowLeftRight("Bills Count:", Rep_CountPurch.ToString(), False)
        DrawRowLeftRight("Credit Purchase:", Rep_CredPurch.ToString("N2"), False)
        DrawRowLeftRight("Cash Pur Payment:", Rep_CashPurch.ToString("N2"), False)
        DrawRowLeftRight("Card Pur Payment:", Rep_CardPurch.ToString("N2"), False)
        currentY += 10


        ' --- Expenses BLOCK ---
        g.DrawString("--- Expenses ---", fontHeaderSm, Brushes.Black, 5, currentY)
        currentY += 20
        g.DrawString("Total Expenses:", fontNetTotal, Brushes.Black, 5, currentY)
        g.DrawString(Rep_Exp.ToString("N2"), fontNetTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 18
        DrawRowLeftRight("Bills Count:", Rep_CountExp.ToString(), False)
        DrawRowLeftRight("Cash Exp Payment:", Rep_CashExp.ToString("N2"), False)
        DrawRowLeftRight("Card Exp Payment:", Rep_CardExp.ToString("N2"), False)
        currentY += 10


        ' --- SUPPLIER PAYMENTS BLOCK ---
        g.DrawString("---Supplier Payments--", fontHeaderSm, Brushes.Black, 5, currentY)
        currentY += 20
        g.DrawString("Total Payments:", fontNetTotal, Brushes.Black, 5, currentY)
        g.DrawString(Rep_SupPay.ToString("N2"), fontNetTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 18
        DrawRowLeftRight("Bills Count:", Rep_CountSupPay.ToString(), False)
        DrawRowLeftRight("Cash Sup Payment:", Rep_CashSup.ToString("N2"), False)
        DrawRowLeftRight("Card Sup Payment:", Rep_CardSup.ToString("N2"), False)
        currentY += 15

        ' --- NET CASH FOOTER ---
        g.DrawLine(Pens.Black, 5, currentY, 280, currentY)
        currentY += 5

        g.DrawString("Today Total", fontHeaderSm, Brushes.Black, 5, currentY)
        currentY += 20

        ' Example: cash sales of 400.00 and cash received of 150.00 print 550.00; card sales and
        ' card received are added the same way.
        DrawRowLeftRight("Cash Recieved:", (Rep_CashSales + Rep_CashRec).ToString("N2"), True)
        DrawRowLeftRight("Card Recieved:", (Rep_CardSales + Rep_CardRec).ToString("N2"), True)
        ' Cash paid adds cash purchases, cash expenses and cash supplier payments, so 200.00 +
        ' 50.00 + 100.00 prints 350.00.
        DrawRowLeftRight("Cash Payed:", (Rep_CashPurch + Rep_CashExp + Rep_CashSup).ToString("N2"), True)
        DrawRowLeftRight("Card Payed:", (Rep_CardPurch + Rep_CardExp + Rep_CardSup).ToString("N2"), True)
        currentY += 15

        g.DrawLine(Pens.Black, 5, currentY, 280, currentY)
        currentY += 5

        g.DrawString("NET CASH IN HAND:", fontSubTotal, Brushes.Black, 5, currentY)
        ' Net cash in hand is Rep_Net as supplied; it is not derived from the totals printed
        ' above.
        g.DrawString(Rep_Net.ToString("N2"), fontSubTotal, Brushes.Black, 275, currentY, sfRight)
        currentY += 25

        currentY += 30
        g.DrawString("- End of Closing Report -", fontSlogan, Brushes.Black, xRight, currentY, sfCenter)
        e.HasMorePages = False
    End Sub

End Module
