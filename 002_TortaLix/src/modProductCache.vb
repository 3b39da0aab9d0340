Module modProductCache
    ''' <summary>
    ''' Holds every active product row plus one extra row per packaging entry. GetFilteredProducts
    ''' only builds views over this table, so searches read memory, not the database.
    ''' </summary>
    Private dtCache As DataTable = Nothing
    ''' <summary>
    ''' InvalidateCache clears this flag but leaves dtCache in place, so the old table stays
    ''' available until a reload succeeds.
    ''' </summary>
    Private isCacheValid As Boolean = False

    ' Call this when a sale is made or stock is updated to force a fresh load
    Public Sub InvalidateCache()
        ' Only marks the cache stale. The next EnsureCacheLoaded or GetFilteredProducts call does
        ' the actual reload.
        isCacheValid = False
    End Sub

    ' Loads all active products and packaging into the cache
    Public Sub EnsureCacheLoaded()
        ' A reload happens when the cache was invalidated or never filled. If the reload fails,
        ' isCacheValid stays False and the previous table, if any, keeps being served.
        If isCacheValid AndAlso dtCache IsNot Nothing Then Return

        Try
            If ConnectDB() Then
                ' The first half gives one row per product at its sale price. The second half
                ' gives one row per packaging entry, with the pack barcode, the pack name as unit
                ' and the pack price, flagged is_packaging = 1. Both halves share prod_id.
                ' kitchen_id uses the product's own kitchen when it is above 0, else the
                ' category's.
                Dim sql As String = "SELECT p.prod_id, p.item_code, IFNULL(p.barcode, '') AS barcode, p.item_name, IFNULL(p.arabic_name, '') AS arabic_name, " &
                                    "IFNULL(p.cat_id, 0) AS cat_id, IFNULL(c.cat_name, 'General') AS category, IFNULL(u.unit_name, 'PCS') AS unit, " &
                                    "p.cost_price, p.sale_price, p.stock_qty, p.min_stock_alert, 0 AS is_packaging, p.prompt_notes, " &
                                    "IF(p.kitchen_id > 0, p.kitchen_id, IFNULL(c.kitchen_id, 0)) AS kitchen_id " &
                                    "FROM products p LEFT JOIN categories c ON p.cat_id = c.cat_id LEFT JOIN units u ON p.unit_id = u.unit_id " &
                                    "WHERE p.is_active = 1 " &
                                    "UNION " &
                                    "SELECT p.prod_id, p.item_code, pk.pack_barcode AS barcode, p.item_name, p.arabic_name, " &
                                    "IFNULL(p.cat_id, 0) AS cat_id, IFNULL(c.cat_name, 'General') AS category, pk.pack_name AS unit, " &
                                    "p.cost_price, pk.pack_price AS sale_price, p.stock_qty, p.min_stock_alert, 1 AS is_packaging, p.prompt_notes, " &
                                    "IF(p.kitchen_id > 0, p.kitchen_id, IFNULL(c.kitchen_id, 0)) AS kitchen_id " &
                                    "FROM product_packaging pk JOIN products p ON pk.prod_id = p.prod_id " &
                                    "LEFT JOIN categories c ON p.cat_id = c.cat_id WHERE p.is_active = 1 ORDER BY item_name"

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(sql, dbConn)
                Dim dt As New DataTable
                da.Fill(dt)
                ' The new table replaces dtCache only after Fill succeeds, so a failed query never
                ' leaves a half-filled cache.
                dtCache = dt
                isCacheValid = True
            End If
        Catch ex As Exception
            MsgBox("Error loading product cache: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' Runs even when ConnectDB returned False or Fill threw.
            DisconnectDB()
        End Try
    End Sub

    ' Retrieves filtered products from cache
    Public Function GetFilteredProducts(query As String, Optional onlyMainProducts As Boolean = False, Optional barcodeQuery As String = "", Optional exactProdId As Integer = 0, Optional catID As Integer = 0) As DataView
        ' Loads on demand, so callers need not call EnsureCacheLoaded first.
        EnsureCacheLoaded()
        ' Nothing here means no load has ever succeeded. The returned empty view has no columns.
        If dtCache Is Nothing Then Return New DataView(New DataTable())

        Dim filter As String = ""
        If onlyMainProducts Then filter = "is_packaging = 0"
        If catID > 0 Then filter &= If(filter = "", "", " AND ") & "cat_id = " & catID

        Dim conditions As New List(Of String)
        ' An exact product id overrides both text queries. With exactProdId 42 the filter is just
        ' prod_id = 42, which matches the main row and every packaging row of that product.
        If exactProdId > 0 Then
            conditions.Add("prod_id = " & exactProdId)
        Else
            If Not String.IsNullOrWhiteSpace(barcodeQuery) Then
                ' Doubling quotes keeps a typed apostrophe from ending the string literal in the
                ' DataView filter expression.
                Dim safeBarcodeQ As String = EscapeLikeValue(barcodeQuery)
                ' A numeric entry also matches prod_id exactly. For example, "105" finds barcodes
                ' or codes containing 105, plus the product whose id is 105.
                If IsNumeric(safeBarcodeQ) Then
                    conditions.Add(String.Format("(barcode LIKE '%{0}%' OR item_code LIKE '%{1}%' OR prod_id = {2})", safeBarcodeQ, safeBarcodeQ, safeBarcodeQ))
                Else
                    conditions.Add(String.Format("(barcode LIKE '%{0}%' OR item_code LIKE '%{1}%')", safeBarcodeQ, safeBarcodeQ))
                End If
            End If
            If Not String.IsNullOrWhiteSpace(query) Then
                Dim safeQ As String = EscapeLikeValue(query)
                ' When a barcode query is present it already searches the barcode column, so the
                ' name query checks only name and code.
                If String.IsNullOrWhiteSpace(barcodeQuery) Then
                    conditions.Add(String.Format("(item_name LIKE '%{0}%' OR item_code LIKE '%{1}%' OR barcode LIKE '%{2}%')", safeQ, safeQ, safeQ))
                Else
                    conditions.Add(String.Format("(item_name LIKE '%{0}%' OR item_code LIKE '%{1}%')", safeQ, safeQ))
                End If
            End If
        End If

        If conditions.Count > 0 Then
            ' Conditions are joined with AND, so when both queries are given a row must satisfy
            ' each one.
            Dim searchFilter = "(" & String.Join(" AND ", conditions) & ")"
            If filter <> "" Then
                filter = filter & " AND " & searchFilter
            Else
                filter = searchFilter
            End If
        End If

        Dim dv As New DataView(dtCache)
        dv.RowFilter = filter

        If Not String.IsNullOrWhiteSpace(query) Or Not String.IsNullOrWhiteSpace(barcodeQuery) Then
            Try
                Dim prevName = If(Not String.IsNullOrWhiteSpace(query), query.ToLower().Trim(), "")
                Dim prevBarcode = If(Not String.IsNullOrWhiteSpace(barcodeQuery), barcodeQuery.ToLower().Trim(), "")

                ' Rank 0 is an exact barcode match, 1 an exact item code, 2 a name starting with
                ' the query, 3 a name containing it, 4 a barcode or code starting with either
                ' query, and 5 anything else. Ties sort by name and only the first 200 rows are
                ' kept. For the query "cola", "Cola Can" ranks 2 and "Diet Cola" ranks 3.
                Dim sorted = dv.Cast(Of DataRowView)().
                    Select(Function(drv) drv.Row).
                    OrderBy(Function(row)
                                Dim itemName = (row.Field(Of String)("item_name") & "").ToLower()
                                Dim itemCode = (row.Field(Of String)("item_code") & "").ToLower()
                                Dim itemBarcode = (row.Field(Of String)("barcode") & "").ToLower()

                                ' Either query counts here, so a barcode typed into the name box
                                ' still ranks first.
                                If (prevBarcode <> "" AndAlso itemBarcode = prevBarcode) Or (prevName <> "" AndAlso itemBarcode = prevName) Then Return 0
                                If (prevBarcode <> "" AndAlso itemCode = prevBarcode) Or (prevName <> "" AndAlso itemCode = prevName) Then Return 1
                                If prevName <> "" AndAlso itemName.StartsWith(prevName) Then Return 2
                                If prevName <> "" AndAlso itemName.Contains(prevName) Then Return 3
                                If (prevName <> "" AndAlso (itemBarcode.StartsWith(prevName) Or itemCode.StartsWith(prevName))) OrElse
                                   (prevBarcode <> "" AndAlso (itemBarcode.StartsWith(prevBarcode) Or itemCode.StartsWith(prevBarcode))) Then Return 4
                                Return 5
                            End Function).
                    ThenBy(Function(row) row.Field(Of String)("item_name")).
                    Take(200)
                If sorted.Any() Then
                    Return New DataView(sorted.CopyToDataTable())
                Else
                    ' Cloning keeps the cache's columns with no rows, so callers get the same
                    ' columns when nothing matches.
                    Return New DataView(dtCache.Clone())
                End If
            Catch
                ' If ranking fails, the filtered view is returned unranked, sorted by name and not
                ' capped at 200.
                dv.Sort = "item_name"
                Return dv
            End Try
        Else
            dv.Sort = "item_name"
            ' Listings without search text are capped at 200 rows in name order. If the copy
            ' fails, the full sorted view is returned instead.
            If dv.Count > 200 Then
                Try
                    Return New DataView(dv.Cast(Of DataRowView)().Select(Function(drv) drv.Row).Take(200).CopyToDataTable())
                Catch
                    Return dv
                End Try
            End If
        End If

        ' Reached when there is no search text and 200 rows or fewer pass the filter.
        Return dv
    End Function

    ' Doubles quotes and brackets wildcard and bracket characters so the text matches literally in a LIKE.
    Private Function EscapeLikeValue(value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[").Append(ch).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function
End Module
